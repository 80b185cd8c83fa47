Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.RFID.EPCglobal.Version1

Namespace RenroVo.Mivivio.Core
''' <summary>
''' Thin facade for stations. Every call goes to a shared method of RenroVoCoreService, so
''' stations and the other service classes work on the same shared state.
''' </summary>
Public Class RenroVoCoreServiceEmbedded
    Implements ICoreServiceEmbedded

    ''' <summary>
    ''' A public parameterless constructor lets WCF create the service instance without a custom
    ''' instance provider.
    ''' </summary>
    Sub New()
    End Sub
#Region "Version"

    Public Function GetVersion() As String Implements ICoreServiceEmbedded.GetVersion
        ' Reports the application version from the service container, not a version of the
        ' ICoreServiceEmbedded contract.
        Return MyServices.ServiceContainer.Application.Info.Version.ToString
    End Function

#End Region

    ''' <summary>
    ''' Returns information about a specific antenna
    ''' </summary>
    ''' <param name="AuthToken">Authentication token obtained from the AuthenticateHost method</param>
    ''' <param name="AntennaId">The id of the antenna to return information for</param>
    ''' <returns>Returns an AntennaMaster class containing details about the requested antenna</returns>
    ''' <remarks></remarks>
    Public Function GetAntennaMaster(ByVal AuthToken As String, ByVal AntennaId As Integer) As AntennaMaster Implements ICoreServiceEmbedded.GetAntennaMaster
        ' AuthToken is passed on unchanged. This layer does no token check of its own.
        Return RenroVoCoreService.GetAntennaMasterCore(AuthToken, AntennaId)
    End Function

    ''' <summary>
    ''' Authenticate a new host computer with this service
    ''' </summary>
    ''' <param name="ActivationKey">Activation Key for this host</param>
    ''' <returns>Returns a CoreAuthResponse containing a Token to identify our host and it's associated StationId</returns>
    ''' <remarks>This method will always return a success and StationId = 0 if the system has not yet been configured.</remarks>
    Public Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse Implements ICoreServiceEmbedded.AuthenticateStation
        Return RenroVoCoreService.AuthenticateStationCore(ActivationKey)
    End Function

    ''' <summary>
    ''' Logoff a station and deallocate the authentication token for it
    ''' </summary>
    ''' <param name="AuthToken">Authentication token obtained from the AuthenticateHost method</param>
    ''' <remarks>Preferences can be saved and events can be logged for this device</remarks>
    Public Sub StationLogOff(ByVal AuthToken As String) Implements ICoreServiceEmbedded.StationLogOff
        ' This is a Sub, so the station gets no result back to show whether the logoff succeeded.
        RenroVoCoreService.LogOffStationCore(AuthToken)
    End Sub

    ''' <summary>
    ''' Persist an observed asset to the database
    ''' </summary>
    ''' <param name="AuthToken">Authentication token obtained from the AuthenticateHost method</param>
    ''' <param name="Obs">An observation class containing details about an observed asset</param>
    ''' <returns>Returns a reponse object indicating success</returns>
    ''' <remarks></remarks>
    Public Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse Implements ICoreServiceEmbedded.LogObservation
        Return RenroVoCoreService.ProcessObservation(AuthToken, Obs)
    End Function

    ''' <summary>
    ''' Set the current status of a station
    ''' </summary>
    ''' <param name="AuthToken">Authentication token obtained from the AuthenticateHost method</param>
    ''' <param name="Status">Instance of StationStatus contains status to be updated</param>
    ''' <returns></returns>
    ''' <remarks>Can be used as a KeepAlive and also can be recognised by the UI as a command to perform an action.</remarks>
    Public Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse Implements ICoreServiceEmbedded.SetStationStatus
        Return RenroVoCoreService.SetStationStatusCore(AuthToken, Status)
    End Function

    ''' <summary>
    ''' Returns product information given a particulut GTIN
    ''' </summary>
    ''' <param name="AuthToken">Station Token</param>
    ''' <param name="GTIN">Valid GTIN to use for lookup</param>
    ''' <returns>Returns a CoreResponse containing the product item (if exists)</returns>
    ''' <remarks></remarks>
    Public Function Products_GetByGTIN(ByVal AuthToken As String, ByVal GTIN As Long) As CoreProductResponse Implements ICoreServiceEmbedded.Products_GetByGTIN
        ' The GTIN arrives as a Long, so leading zeros are lost. For example "00012345678905"
        ' arrives as 12345678905, and the lookup must match on the numeric value.
        Return RenroVoCoreService.InternalProducts_GetByGTIN(AuthToken, GTIN)
    End Function

End Class

End Namespace
