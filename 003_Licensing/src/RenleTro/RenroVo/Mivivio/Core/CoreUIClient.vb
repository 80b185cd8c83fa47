' Keeps a duplex service connection alive on a background thread and passes the service's
' callbacks on to listeners. CoreUIClient is a thin proxy that forwards every operation straight
' to its channel. CoreUICallbackHandler receives the service's callbacks and re-raises them as
' shared events. CoreUIClientControl owns one callback context and builds a new CoreUIClient
' whenever the link drops. Its ThreadMain loop connects by calling Subscribe and probes an open
' link with GetVersion after each idle wait. The Reconnect event, set at the end of Disconnect,
' tells the loop to discard the client and build a fresh one, and ConnectionStatusChanged reports
' each change.
Imports System.ComponentModel
Imports RenleTro.Logger

Namespace RenleTro.RenroVo.Mivivio.Core

<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
Public Class CoreUIClient

    Inherits System.ServiceModel.DuplexClientBase(Of ICoreUIService)
    Implements ICoreUIService

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreUIClient))
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext)
        MyBase.New(callbackInstance)
    End Sub

    Public Sub New(ByVal callbackInstance As System.ServiceModel.InstanceContext, ByVal endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String, remoteAddress As String)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, binding As System.ServiceModel.Channels.Binding, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Under Mono the Close of an opened duplex channel waits on a receive loop that never ends it,
    ''' until the close timeout throws; there the channel is aborted, which ends the session at once.
    ''' </summary>
    Public Shadows Sub Close()
        ' Shadows hides Close rather than overriding it, so this branch runs only when Close is
        ' called through a CoreUIClient-typed reference; a call through a ClientBase or
        ' ICommunicationObject reference gets the base Close.
        If OnMono Then MyBase.Abort() Else MyBase.Close()
    End Sub

    ''' <summary>
    ''' Evaluated once when the type is initialized; the Mono.Runtime type resolves only when
    ''' running under Mono.
    ''' </summary>
    Friend Shared ReadOnly OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>
    ''' Each operation forwards to Channel; ClientBase opens the client on the first call if it is
    ''' not open yet, and a communication failure reaches the caller as an exception.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        MyBase.Channel.Subscribe()
    End Sub

    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        MyBase.Channel.Unsubscribe()
    End Sub

    Public Function DeleteStation(ByVal StationName As String) As Boolean Implements ICoreUIService.DeleteStation
        Return MyBase.Channel.DeleteStation(StationName)
    End Function

    Public Function GetAllStations() As System.Collections.Generic.List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return MyBase.Channel.GetAllStations()
    End Function

    Public Function GetServiceStatuses() As System.Collections.Generic.List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return MyBase.Channel.GetServiceStatuses()
    End Function

    Public Function GetStationList() As System.Collections.Generic.List(Of StationMaster) Implements ICoreUIService.GetStationList
        Return MyBase.Channel.GetStationList()
    End Function

    Public Function GetAntennaMasterList(ByVal StationName As String) As System.Collections.Generic.List(Of AntennaMaster) Implements ICoreUIService.GetAntennaMasterList
        Return MyBase.Channel.GetAntennaMasterList(StationName)
    End Function

    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return MyBase.Channel.GetVersion()
    End Function

    Public Function InsertStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        Return MyBase.Channel.InsertStation(StnMaster)
    End Function

    Public Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Return MyBase.Channel.UpdateStation(StnMaster)
    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return MyBase.Channel.UpdateStationList()
    End Function

    Public Function UpdateAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean Implements ICoreUIService.UpdateAntennaMaster
        Return MyBase.Channel.UpdateAntennaMaster(AntMstr)
    End Function

    Public Function InsertAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean Implements ICoreUIService.InsertAntennaMaster
        Return MyBase.Channel.InsertAntennaMaster(AntMstr)
    End Function

    Public Function DeleteAntennaMaster(ByVal StnName As String, ByVal AntId As Integer) As Boolean Implements ICoreUIService.DeleteAntennaMaster
        Return MyBase.Channel.DeleteAntennaMaster(StnName, AntId)
    End Function
End Class

<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
Public Class CoreUICallbackHandler
    Implements ICoreUIServiceEvents

    ''' <summary>
    ''' The events are Shared, so every handler instance raises the same events and a subscriber
    ''' hears callbacks from every connection in the process, on whatever thread delivers the
    ''' service callback.
    ''' </summary>
    Public Shared Event ServiceStateStateChanged As ServiceStateChangedDelegate
    Public Shared Event StationEvent As StationChangedDelegate

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreUICallbackHandler))
    End Sub

    Public Sub ServiceStateChanged(DBStatus As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        RaiseEvent ServiceStateStateChanged(DBStatus)
    End Sub

    Public Sub StationChanged(EventType As StationEventType, StnInfo As StationInfo) Implements ICoreUIServiceEvents.StationChanged
        RaiseEvent StationEvent(EventType, StnInfo)
    End Sub
End Class

<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
Public Class CoreUIClientControl
    Inherits RenleTro.Threading.ThreadManager

    ''' <summary>
    ''' The constructor replaces this default with the endpoint configuration name it is given.
    ''' </summary>
    Private ServiceName As String = "TCPCoreUIService"
    ''' <summary>
    ''' The wait between keep-alive probes once connected, and under Mono also the operation
    ''' timeout.
    ''' </summary>
    Const PollMs As Integer = 15000
    Const DisconOffline As Integer = 5000
    Const LogOneHour As Integer = 3600000
    Const LogOneDay As Integer = 86400000
    ''' <summary>
    ''' ThreadMain resets this to 1, so the first connect attempt runs once just over 1 ms of
    ''' offline time has passed.
    ''' </summary>
    Dim CurrentPoll As Integer = DisconOffline

    Private Reconnect As New System.Threading.ManualResetEvent(False)
    Private ReconnectLog As System.Threading.ManualResetEvent
    Private UserManualDisconnect As System.Threading.ManualResetEvent
    Private Holder As System.ServiceModel.InstanceContext
    Private ServiceUri As Uri

    Private RemoteService As CoreUIClient

    Private LastServiceName As String
    Private RemoteStationMaster As StationMaster

    Private ConnectionError As ErrorCode = ErrorCode.Success
    Private LastConnectionError As String = ""
    Private LastReconnectErrorLogged As DateTime
    Private LastLogDisconnectError As DateTime

    Public Delegate Sub ConnectionStatusChangedDelegate(UI As CoreUIClientControl, Connected As Boolean)

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreUIClientControl))
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Core Service Client"
        End Get
    End Property
    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Only the Opened state counts; Created (not yet opened), Faulted and Closed all read
            ' as disconnected, and a Nothing client reads as False.
            Return RemoteService IsNot Nothing AndAlso RemoteService.State = System.ServiceModel.CommunicationState.Opened
        End Get
    End Property


    Public Sub New(ByVal EndPointName As String)

        ServiceName = EndPointName
        ReconnectLog = New System.Threading.ManualResetEvent(False)
        UserManualDisconnect = New System.Threading.ManualResetEvent(False)

        ' This one InstanceContext is reused by every CoreUIClient the loop builds, so callbacks
        ' always reach the same handler; the client built here stays unopened until TryConnect
        ' calls Subscribe.
        Holder = New System.ServiceModel.InstanceContext(New CoreUICallbackHandler)
        RemoteService = New CoreUIClient(Holder, ServiceName)
    End Sub

    Protected Sub Connect()


    End Sub

    ''' <summary>
    ''' Returns an empty list when offline or on any failure, whereas GetServiceStatuses returns
    ''' Nothing in both cases; errors are swallowed and do not start a reconnect, which is left to
    ''' the loop's keep-alive.
    ''' </summary>
    Public Function GetAllStations() As List(Of StationInfo)
        Try
            If IsConnected Then
                Return RemoteService.GetAllStations
            End If
        Catch ex As Exception
        End Try
        Return New List(Of StationInfo)
    End Function
    Public Sub UpdateStationList()
        Try
            If IsConnected Then
                RemoteService.UpdateStationList()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Function GetServiceStatuses() As List(Of ServiceStatus)
        Try
            If IsConnected Then
                Return RemoteService.GetServiceStatuses()
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each pass waits up to 100 ms for shutdown, rebuilds the client if Reconnect is set, tries to
    ''' connect once the offline timer passes CurrentPoll, and then waits up to
    ''' LostConnectionHoldoff on the three handles. Handlers of ConnectionStatusChanged run on this
    ''' thread.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        'Main Request loop 
        LastReconnectErrorLogged = DateTime.Now
        LastLogDisconnectError = DateTime.Now.Subtract(New TimeSpan(0, 0, 10))
        Dim WaitHandles() As System.Threading.WaitHandle = {UserManualDisconnect, Reconnect, ShutdownEvent}
        Dim Shutdown As Boolean = False
        Dim SessionFault As Boolean = False
        ' While the link has never been up, passes are 5000 ms apart; once connected, the wait
        ' becomes PollMs (15000).
        Dim LostConnectionHoldoff As Integer = DisconOffline

        Dim OfflineTiming As New Stopwatch()

        CurrentPoll = 1
        OfflineTiming.Start()

        Do
            Try

                If ShutdownEvent.WaitOne(100, False) Then
                    Shutdown = True
                Else

                    ' Disconnect itself sets Reconnect, so Reset has to come after it, or the flag
                    ' would stay set and the client would be rebuilt on every pass; RemoteService
                    ' is usually already Nothing here, so Disconnect mostly just re-sets the flag.
                    If Reconnect.WaitOne(0, False) Then
                        Disconnect()
                        Reconnect.Reset()
                        RaiseEvent ConnectionStatusChanged(Me, False)
                        RemoteService = New CoreUIClient(Holder, ServiceName)
                        OfflineTiming = Stopwatch.StartNew()
                    End If

                    If Not IsConnected Then
                        ' SessionFault is set on every successful connect, so the first pass that
                        ' finds the link down restarts the offline timer and reports False;
                        ' together with the Reconnect branch, one drop can report False twice, so
                        ' handlers should tolerate repeated False.
                        If SessionFault Then
                            OfflineTiming = Stopwatch.StartNew()
                            RaiseEvent ConnectionStatusChanged(Me, False)
                            SessionFault = False
                        End If
                        ' Example: after a failed TryConnect, Disconnect sets Reconnect, so
                        ' WaitAny returns at once. The next pass builds a new client and restarts
                        ' the timer, which is still under 1 ms, so that pass waits the full
                        ' holdoff. The pass after it tries again, which gives retries about 5.1 s
                        ' apart before the first connection and about 15.1 s apart after it.
                        If OfflineTiming.ElapsedMilliseconds > CurrentPoll Then
                            OfflineTiming.Reset()
                            If Not TryConnect() Then
                                OfflineTiming = Stopwatch.StartNew()
                            Else
                                SessionFault = True
                                RaiseEvent ConnectionStatusChanged(Me, True)
                            End If
                        End If
                    Else
                        LostConnectionHoldoff = PollMs
                    End If

                    ' A channel no longer Opened is treated as a drop on the next pass.
                    If System.Threading.WaitHandle.WaitAny(WaitHandles, LostConnectionHoldoff, False) = System.Threading.WaitHandle.WaitTimeout Then
                        ' Reaching here means the wait timed out with no handle set; if Reconnect
                        ' or shutdown fired instead, the probe is skipped and the next pass
                        ' handles the signal.
                        If IsConnected Then
                            ' Under Mono a channel whose transport has failed stays Opened, so a
                            ' failed keep-alive counts as a drop.
                            Try
                                RemoteService.GetVersion()
                            Catch ex As Exception
                                ' Disconnect sets Reconnect, so the next pass discards this client
                                ' and builds a new one.
                                Disconnect()
                            End Try
                        End If

                    End If
                End If
            Catch ex As Exception
                ' The error is logged and the loop carries on, so a failing pass never ends the
                ' thread.
                AppLogger.LogMsg(LogLevel.Exception, "Unhandled Loop Error", ex)
            End Try
        Loop Until Shutdown
        ' After shutdown the current client is unsubscribed and closed, or aborted if it is
        ' faulted.
        Disconnect()

    End Sub

    ''' <summary>
    ''' Subscribe both opens the channel and registers the callback with the service, so True means
    ''' both steps succeeded.
    ''' </summary>
    Private Function TryConnect() As Boolean
        Try
            ' Under Mono a call over a channel whose service has gone waits out the whole send
            ' timeout, so the link's calls, the keep-alive among them, get one poll.
            If CoreUIClient.OnMono Then RemoteService.InnerChannel.OperationTimeout = TimeSpan.FromMilliseconds(PollMs)
            RemoteService.Subscribe()

            Return True
        Catch ex As Exception
            ' A client that failed to open is faulted and cannot be reopened, so it is discarded
            ' and Reconnect is set to obtain a fresh one.
            Disconnect()
        End Try
        Return False

    End Function
    Private Sub Disconnect()

        Try
            If RemoteService IsNot Nothing Then
                ' Close throws on a Faulted communication object, so a faulted client is aborted
                ' instead; Unsubscribe is attempted only over an Opened channel.
                If RemoteService.State <> System.ServiceModel.CommunicationState.Faulted Then
                    If IsConnected Then
                        RemoteService.Unsubscribe()
                    End If
                    ' RemoteService is typed as CoreUIClient, so this reaches the shadowing Close,
                    ' which aborts under Mono.
                    RemoteService.Close()
                Else
                    RemoteService.Abort()
                End If
            End If
        Catch ex As Exception
            RemoteService.Abort()
        Finally
            ' Clearing the field keeps IsConnected False until the loop builds a new client.
            RemoteService = Nothing
        End Try
        ' Because Reconnect is one of the handles in WaitAny, setting it also cuts the loop's
        ' current wait short.
        Reconnect.Set()

    End Sub
End Class

End Namespace
