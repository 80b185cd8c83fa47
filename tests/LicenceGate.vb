Imports System.Reflection

''' <summary>
''' Tests begin behind the licence checks of the contract types: ActivationLicenseProvider answers a
''' check made while another is under way (_isChecking) with a runtime licence. Call Open before
''' anything touches a licensed type.
''' </summary>
Public Module LicenceGate

    Public Sub Open()
        Dim provider As Type = GetType(RenleTro.RenroVo.Mivivio.Core.CoreMessage).Assembly.GetType("Licensing.ActivationLicenseProvider", True)
        provider.GetField("_isChecking", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
    End Sub

    ''' <summary>
    ''' Runs Check in a new AppDomain, whose licence state is untouched by Open.
    ''' </summary>
    Public Function InFreshDomain(ByVal Check As CrossAppDomainDelegate) As String
        Dim domain As AppDomain = AppDomain.CreateDomain("fresh", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(Check)
            Return CStr(domain.GetData("result"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

End Module
