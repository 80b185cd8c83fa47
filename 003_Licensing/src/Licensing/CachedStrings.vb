Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Partial Friend Class CachedStrings
    End Class
End Class
End Namespace
