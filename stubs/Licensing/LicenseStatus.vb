' STAND-IN for the enums of IntelliLock.Licensing that the core service's licence provider names;
' the library is not served here.

Namespace IntelliLock.Licensing

Public Enum LicenseStatus
    EvaluationExpired = 0
    FullVersionExpired = 2
    FloatingLicenseServerError = 3
    FloatingLicenseUserExceeded = 4
    FloatingLicenseServerTimeout = 5
End Enum

Public Enum LicenseLocation
    HDD = 0
    ExternalAssembly = 1
End Enum

End Namespace
