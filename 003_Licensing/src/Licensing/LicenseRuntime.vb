Imports System.Security.Cryptography

Namespace LicenseRuntime

''' <summary>
''' Marks that a licence check was asked for; Release clears the mark when the check is over.
''' </summary>
Friend NotInheritable Class LicenseGate
    Friend Shared CheckRequested As Boolean = False

    Friend Shared Sub Release()
        CheckRequested = False
    End Sub
End Class

End Namespace

Namespace LicenseResources

''' <summary>
''' The licence code names its types by the metadata tokens of the build it came from; in this
''' build every token stands for the licence provider's own type.
''' </summary>
Friend NotInheritable Class TypeHandleResolver
    Friend Shared Function ResolveTypeHandle(ByVal token As Integer) As RuntimeTypeHandle
        Return GetType(Global.Licensing.ActivationLicenseProvider).TypeHandle
    End Function
End Class

End Namespace

Namespace ResourceStrings

''' <summary>
''' The licence code's hidden string table. Its strings are not part of this build, so every
''' lookup gives an empty string.
''' </summary>
Friend NotInheritable Class StringTable
    Friend Shared Function GetString(ByVal id As Integer) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' SHA-256 of the data (32 bytes).
    ''' </summary>
    Friend Shared Function TransformBytes(ByVal data As Byte()) As Byte()
        Using hash As SHA256 = SHA256.Create()
            Return hash.ComputeHash(data)
        End Using
    End Function

    ''' <summary>
    ''' AES, which takes the 32-byte keys and 16-byte IVs of the licence records.
    ''' </summary>
    Friend Shared Function CreateCipher() As SymmetricAlgorithm
        Return Aes.Create()
    End Function
End Class

End Namespace
