' STAND-IN for LogicNP.CryptoLicensing, which is not served here: only the members the core
' service calls. It has no verification key, so it never finds a licence valid.

Namespace LogicNP.CryptoLicensing

Public Class CryptoLicense

    Private ReadOnly m_LicenseCode As String

    Public Sub New(ByVal licenseCode As String, ByVal validationKey As String)
        m_LicenseCode = licenseCode
    End Sub

    ''' <summary>
    ''' A licence that cannot be verified yields no machine code. The value given instead starts
    ''' with U+0000, which no activation key sent in a WCF message can hold, so it equals none of
    ''' them, the empty one included.
    ''' </summary>
    Public ReadOnly Property MachineCodeAsString As String
        Get
            Return ChrW(0) & Guid.NewGuid().ToString()
        End Get
    End Property

End Class

End Namespace
