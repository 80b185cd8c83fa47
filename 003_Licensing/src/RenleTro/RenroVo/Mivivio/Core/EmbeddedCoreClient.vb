' Proxy for the embedded service contract: every member passes its arguments straight to the WCF
' channel and returns the service's result unchanged. Apart from GetVersion and
' AuthenticateStation, each call carries an AuthToken string along with its data.
Imports System.ComponentModel

Namespace RenleTro.RenroVo.Mivivio.Core

<System.Diagnostics.DebuggerStepThroughAttribute(), _
System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
Public Class EmbeddedCoreClient
    Inherits System.ServiceModel.ClientBase(Of ICoreServiceEmbedded)
    Implements ICoreServiceEmbedded

    Shared Sub New()
        LicenseManager.Validate(GetType(EmbeddedCoreClient))
    End Sub

    ''' <summary>
    ''' With no arguments, ClientBase uses this contract's endpoint from configuration; the other
    ''' constructors select the endpoint by name, by name with an overriding address, or from an
    ''' explicit binding and address.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' The first call opens the client if it is not open yet; channel faults and timeouts surface
    ''' as exceptions, while a CoreResponse result carries the service's own ErrCode and ErrMsg.
    ''' </summary>
    Public Function GetVersion() As String Implements ICoreServiceEmbedded.GetVersion
        Return MyBase.Channel.GetVersion()
    End Function

    Public Sub StationLogOff(ByVal AuthToken As String) Implements ICoreServiceEmbedded.StationLogOff
        MyBase.Channel.StationLogOff(AuthToken)
    End Sub

    Public Function GetAntennaMaster(ByVal AuthToken As String, ByVal AntennaId As Integer) As AntennaMaster Implements ICoreServiceEmbedded.GetAntennaMaster
        Return MyBase.Channel.GetAntennaMaster(AuthToken, AntennaId)
    End Function

    ''' <summary>
    ''' This call takes only the activation key, with no AuthToken.
    ''' </summary>
    Public Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse Implements ICoreServiceEmbedded.AuthenticateStation
        Return MyBase.Channel.AuthenticateStation(ActivationKey)
    End Function

    Public Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse Implements ICoreServiceEmbedded.LogObservation
        Return MyBase.Channel.LogObservation(AuthToken, Obs)
    End Function

    Public Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse Implements ICoreServiceEmbedded.SetStationStatus
        Return MyBase.Channel.SetStationStatus(AuthToken, Status)
    End Function

    ''' <summary>
    ''' The GTIN is passed as a Long.
    ''' </summary>
    Public Function Products_GetByGTIN(ByVal AuthToken As String, ByVal GTIN As Long) As CoreProductResponse Implements ICoreServiceEmbedded.Products_GetByGTIN
        Return MyBase.Channel.Products_GetByGTIN(AuthToken, GTIN)
    End Function

End Class

End Namespace
