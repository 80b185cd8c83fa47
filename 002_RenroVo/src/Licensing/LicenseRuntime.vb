Imports System.Security.Cryptography
Imports IntelliLock.Licensing

Namespace StringResources

''' <summary>
''' The licence code's hidden string tables. Their strings are not part of this build, so every
''' lookup gives an empty string.
''' </summary>
Friend NotInheritable Class StringTable
    Friend Shared Function GetString(ByVal id As Integer) As String
        Return String.Empty
    End Function

    Friend Shared Function SxZTqGok87(ByVal id As Integer) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' SHA-256 of the data (32 bytes).
    ''' </summary>
    Friend Shared Function HashBytes(ByVal data As Byte()) As Byte()
        Using hash As SHA256 = SHA256.Create()
            Return hash.ComputeHash(data)
        End Using
    End Function

    Friend Shared Function DE3qzOwbGw(ByVal data As Byte()) As Byte()
        Return HashBytes(data)
    End Function

    ''' <summary>
    ''' AES, which takes the 32-byte keys and 16-byte IVs of the licence records.
    ''' </summary>
    Friend Shared Function CreateSymmetricAlgorithm() As SymmetricAlgorithm
        Return Aes.Create()
    End Function

    Friend Shared Function GetAssemblyLocation(ByVal owner As Reflection.Assembly) As String
        Return owner.Location
    End Function
End Class

End Namespace

Namespace ResourceTokens

''' <summary>
''' The licence code names its types by the metadata tokens of the build it came from; in this
''' build every token stands for the licence provider's own type.
''' </summary>
Friend NotInheritable Class TokenResolver
    Friend Shared Function ResolveTypeHandle(ByVal token As Integer) As RuntimeTypeHandle
        Return GetType(Global.Licensing.FloatingLicenseProvider).TypeHandle
    End Function
End Class

End Namespace

Namespace LicenseContext2

''' <summary>
''' The state of the licence checks: whether one is under way, its status and where the licence
''' lives (on disk).
''' </summary>
Friend NotInheritable Class LicenseCheckEvents
    Friend Delegate Sub LicenseCheckHandler()

    Friend Shared Event LicenseCheckFinishedHID As LicenseCheckHandler
    Friend Shared Event StatusChanged As LicenseCheckHandler

    Friend Shared CheckRequested As Boolean = False

    Private Shared ReadOnly Current As New LicenseCheckEvents()

    Friend Status As LicenseStatus = LicenseStatus.EvaluationExpired

    Friend Shared Function GetCurrent() As LicenseCheckEvents
        Return Current
    End Function

    Friend Shared Sub RaiseCheckCompleted()
        CheckRequested = False
        RaiseEvent LicenseCheckFinishedHID()
    End Sub

    Friend Shared Sub RaiseStatusChanged()
        RaiseEvent StatusChanged()
    End Sub

    Friend Shared Sub UnregisterClient(ByVal clientId As String)
        Global.Licensing.FloatingLicenseProvider.FloatingLicenseClient.RemoveClient(clientId)
    End Sub

    Friend ReadOnly Property IsLoading As Boolean
        Get
            Return CheckRequested
        End Get
    End Property

    Friend Function GetLicenseLocation() As LicenseLocation
        Return LicenseLocation.HDD
    End Function

    Friend Function GetStatus() As LicenseStatus
        Return Status
    End Function

    Friend Sub SetStatus(ByVal value As LicenseStatus)
        Status = value
    End Sub

    Friend Sub SaveStatusToFile(ByVal value As LicenseStatus)
        Status = value
    End Sub

    Friend Sub SaveStatusToAssembly(ByVal value As LicenseStatus)
        Status = value
    End Sub
End Class

End Namespace
