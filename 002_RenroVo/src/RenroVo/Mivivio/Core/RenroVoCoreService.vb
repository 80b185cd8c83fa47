' Implements the WCF core service that client stations call to authenticate, log off, report
' observations and register for callbacks. Registered callback channels are kept in a shared list,
' and each RFID tag read is pushed to every one of them. A channel whose push fails is removed.
' Authentication looks up the station by activation key, checks the key against the stored
' license, then saves a new auth token with the client IP. The auth token issued at login is what
' log-off and observation calls pass back. Login and log-off results are raised as the shared
' ClientConnectionChanged event.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Discovery

Imports System.Web
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.ServiceProcess
Imports Microsoft.Win32

Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Logger.AppLogger
Imports ConnectionConfig

Namespace RenroVo.Mivivio.Core

  Partial Public Class RenroVoCoreService
    Implements ICoreService

#Region "Events Subscribers"

    ''' <summary>
    ''' Shared by all service instances, so every connected client receives tag reads whichever
    ''' instance it subscribed through. OnRfidTagRead reads it under SyncLock.
    ''' </summary>
    Private Shared Subscribers As New List(Of ICoreServiceEvents)
    Private Const EncodedPayload As String = "AAACgACFwd3VrzEhE1BjT0jvTvTdUm4/tf+z2W58Vzbyh+ZBCm1qjVqzH6KjUBqf+ZpMXkpfXMnYz043I3PMCeoH2Y7uQ2CWnsEZwWIknjejpSmTTgtEuu4ImhiB6NcpzGF5n6C/jKreGIphnMfw+S79AIaeAjVbn2Fdch3JCQ6w9FPCKQMAAQAB"
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate
    Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate
    Public Shared Event DBConnectionStateChange As ServiceStateChangedDelegate
    Public Shared Event RFIDTagRead As RFIDTagReadDelegate

    Private Shared RenroVoStatus As New ServiceStatus("", False, "")
    Private Shared CustomerStatus As New ServiceStatus("", False, "")

    Protected DefaultDate As New DateTime(1901, 1, 1)

    ''' <summary>
    ''' Hooks OnRfidTagRead to the shared RFIDTagRead event, so raising that event fans the tag out
    ''' to subscribers. Database state changes reported through StateChangedHandler are re-raised as
    ''' DBConnectionStateChange.
    ''' </summary>
    Shared Sub New()
      AddHandler RFIDTagRead, AddressOf OnRfidTagRead
      StateChangedHandler = Sub(Status) RaiseEvent DBConnectionStateChange(Status)
    End Sub

    ''' <summary>
    ''' Lets other code in the assembly raise this event, since Visual Basic only allows RaiseEvent
    ''' inside the declaring class.
    ''' </summary>
    Friend Shared Sub RaiseClientConnectionChanged(Antenna As StationMaster, LoggedOn As Boolean)
      RaiseEvent ClientConnectionChanged(Antenna, LoggedOn)
    End Sub

    'Simple Subscribe/Unsubscribe methods to maintain a list of connected clients
    Public Function GetVersion() As String Implements ICoreService.GetVersion
      ' Returns the version of the hosting assembly.
      Return My.Application.Info.Version.ToString
    End Function

    Public Sub Subscribe() Implements ICoreService.Subscribe
      ' Needs a live WCF operation, because OperationContext.Current supplies the callback channel
      ' of the calling client.
      AddSubscriber(OperationContext.Current.GetCallbackChannel(Of ICoreServiceEvents)())
    End Sub

    Public Sub Unsubscribe() Implements ICoreService.Unsubscribe
      RemoveSubscriber(OperationContext.Current.GetCallbackChannel(Of ICoreServiceEvents)())
    End Sub

    Private Shared Sub OnRfidTagRead(TagInfo As RFIDTagReadInfo)
      LogMsg(LogLevel.Notice, "Received RFIDTagRead Notification {0}", TagInfo.EPCData)

      ' Failed clients are collected rather than removed inside the loop, because changing the
      ' list during For Each would throw.
      Dim ErrClnts As New List(Of ICoreServiceEvents)
      SyncLock Subscribers
        For Each client As ICoreServiceEvents In Subscribers
          Try
            client.RFIDTagRead(TagInfo)
          Catch cex As System.ServiceModel.CommunicationException
            ErrClnts.Add(client)
            LogMsg(LogLevel.Notice, "Client error during RFIDTagRead Notification: " & cex.Message & cex.StackTrace)
          Catch ex As Exception
            ErrClnts.Add(client)
            LogMsg(LogLevel.Warning, "Client error during RFIDTagRead Notification: {0}", ex.ToString)
          End Try
        Next
      End SyncLock
      ' Removal runs after the lock is released and only covers clients whose callback threw.
      RemoveAllServiceSubscribers(ErrClnts)
    End Sub
#End Region

#Region "Client Authentication and station management"

    Public Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse Implements ICoreService.AuthenticateStation

      ' The work is in a shared method so it can also be called without a service instance.
      Return AuthenticateStationCore(ActivationKey)

    End Function

    ''' <summary>
    ''' Setup a license for the client.
    ''' </summary>
    ''' <param name="ActivationKey">Activation Key to check</param>
    Friend Shared Function AuthenticateStationCore(ActivationKey As String) As CoreAuthResponse
      Dim sw As New Stopwatch : sw.Start()
      Dim IP As String = GetClientAddress()

      ' The response starts as an error, and only ClearError marks success. Any path that does not
      ' reach that call returns an error, such as a missing license or a failed database update.
      Dim Response As New CoreAuthResponse(ErrorCode.Exception, "Unhandled exception during license validation")

      Dim Antenna As StationMaster = Nothing
      Dim AntennaNames As String = ""
      Dim dbConn As New SqlConnection(DataPathProvider.GetRenroVoConnectionString())

      Try

        With dbConn

          If OpenConnection(dbConn, "") Then
            Antenna = FindStation(dbConn, ActivationKey)

            'Reset the response error values to that of the response from the database lookup
            If Antenna.IsError Then
              ' The lookup's row-count mismatch is reported to the client as an unrecognised
              ' activation code.
              If Antenna.ErrCode = ErrorCode.DependantRowCountMismatch Then
                Response.SetError(ErrorCode.InvalidARMLicense, "The activation code is not recognized")
                LogMsg(LogLevel.Warning, "Client attempted to login from {0} with invalid Antenna Activation Key {1}", IP, ActivationKey)
              Else
                Response.SetError(Antenna.ErrCode, Antenna.ErrMsg)
              End If
            Else

              'the request was successful but we need to check the license on the machine first
              'before providing a token back to the client
              If String.IsNullOrEmpty(Antenna.LicenseKey) Then
                Response.SetError(ErrorCode.InvalidARMLicense, "The activation code is not recognized")
              Else

                Dim lnpHostLic As New LogicNP.CryptoLicensing.CryptoLicense(Antenna.LicenseKey, "<LICENSE_VERIFICATION_KEY>")

                ' Succeeds only when the activation key sent by the client equals the machine code
                ' held in the station's stored license. A different machine code is reported as
                ' the serial already being in use.
                If (ActivationKey = lnpHostLic.MachineCodeAsString) Then

                  LogMsg(LogLevel.Notice, "License validation for {0} with valid Activation Key {1}  and License Key {2}", IP, ActivationKey, Antenna.LicenseKey)

                  Response.ClearError()
                  ' A fresh GUID is issued on every login. After it is saved, log-off and
                  ' observation calls locate the station by it.
                  Response.AuthToken = Guid.NewGuid.ToString

                  Dim AntennaList As String = ""
                  ' The antenna list is filled before the database update, so it is still returned
                  ' if that update fails, alongside the error.
                  GetAntennaIdList(Antenna.Name, AntennaList)
                  Response.Antennas = AntennaList

                  Response.StationType = Antenna.StationType
                  Response.TampDelay = Antenna.TampDelay
                  Response.TagMgrTimeOut = Antenna.TagMgrTimeOut
                  Response.TagMgrDupTime = Antenna.TagMgrDupTime

                  '' save the security token to the database
                  Antenna.AuthTimestamp = Date.Now
                  Antenna.IPAddress = IP
                  Antenna.AuthToken = Response.AuthToken

                  LogMsg(LogLevel.Notice, "Security token generated for {0}", Antenna.Name)

                  ' Persists the timestamp, IP and token together. If this fails, the client gets
                  ' an error even though a token was generated.
                  If UpdateStationAuth(dbConn, Antenna) = False Then
                    Response.SetError(ErrorCode.DatabaseFailure, "Antenna update (auth credentials) failed")
                  Else

                    LogMsg(LogLevel.Notice, "Calling LoadStationData for antenna {0}", Antenna.Name)

                    ' Replaces the earlier list only when the second lookup reports success.
                    If GetAntennaIdList(Antenna.Name, AntennaNames) Then
                      Response.Antennas = AntennaNames
                    End If

                  End If
                Else
                  LogMsg(LogLevel.Warning, "Client attempted to login with invalid License Key (ARM: {0}) MachineCode: {1} License: {2}", IP, ActivationKey, Antenna.LicenseKey)
                  Response.SetError(ErrorCode.AntennaSerialInUse, "The antenna serial is already in use")
                End If
              End If
            End If
            LogMsg(LogLevel.Notice, "Client {0} is Error: {1}", Antenna.Name, Antenna.IsError.ToString())
            ' Raised for both success and failure, with LoggedOn False when the station was
            ' refused. It is not raised when the database connection cannot be opened.
            RaiseEvent ClientConnectionChanged(Antenna, Not Response.IsError)

          Else

            ' No connection event is raised on this path.
            Response.SetError(ErrorCode.DatabaseFailure, "Connection to database failed")
          End If
        End With

      Finally
        ' Runs on every path, including exceptions, so the connection is always released.
        If dbConn IsNot Nothing Then CType(dbConn, IDisposable).Dispose()
      End Try

      sw.Stop()

      ' The elapsed time covers the whole call, including the database work and license check.
      LogMsg(LogLevel.Notice, "Client License Validated for station on IP {0} and ID {1} in {2} milliseconds", IP, ActivationKey, sw.ElapsedMilliseconds.ToString)

      LogMsg(LogLevel.Notice, "GetAntennas returning {0}", Response.Antennas)

      Return Response

    End Function

    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff
      ' The caller's callback channel is dropped before the token is cleared, so it receives no
      ' further tag reads even if the database log-off fails.
      Unsubscribe()
      LogOffStationCore(AuthToken)
    End Sub

    Friend Shared Sub LogOffStationCore(AuthToken As String)

      Dim IP As String = GetClientAddress()

      Dim Antenna As StationMaster = Nothing

      Using dbConn As New SqlConnection(DataPathProvider.GetRenroVoConnectionString())

        With dbConn

          If OpenConnection(dbConn, "") Then

            ' The station is looked up by the auth token issued at login, not by activation key.
            Antenna = FetchStation(dbConn, AuthToken)

            ' Leaving early inside Using still disposes the connection.
            If Antenna Is Nothing Then Exit Sub
            If Antenna.IsError Then Exit Sub

            ' A failed token update is only logged, and the disconnect event below is still
            ' raised.
            If (Not UpdateAuthToken(dbConn, Antenna)) Then

              LogMsg(LogLevel.Info, "Antenna error during DB logoff {0}", Antenna.ToString)

            End If
            RaiseEvent ClientConnectionChanged(Antenna, False)

          End If

        End With
      End Using

    End Sub
#End Region

#Region "Logging Transaction Information"

    Public Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse Implements ICoreService.LogObservation

      ' The auth token is passed through with the observation, and the result comes from
      ' ProcessObservation.
      Return ProcessObservation(AuthToken, Obs)

    End Function

#End Region

  End Class
End Namespace
