' Relays system events to connected UI clients and passes UI requests through to SystemManager and
' RenroVoCoreService. A shared list holds the callback channel of each client that calls
' Subscribe. The shared constructor hooks two SystemManager events, and their handlers push each
' event to every listed channel. Any channel whose call throws is collected and removed once the
' list lock is released. Because the list is shared, every instance of this service class sees the
' same subscribers.
Imports System.ServiceModel
Imports RenleTro.Logger
Imports RenleTro.RenroVo.Mivivio.Core
Imports Westwind.Utilities

Namespace RenroVo.Mivivio.Core
Public Class RenroVoCoreUIService
    Implements ICoreUIService

#Region "Client Event Subscriber List"

    ''' <summary>
    ''' Guarded by SyncLock on the list itself. Entries are not checked for duplicates, so a channel
    ''' subscribed twice receives each event twice and needs two removals.
    ''' </summary>
    Shared _clEvents As New List(Of ICoreUIServiceEvents)

    ''' <summary>
    ''' Runs once, before the class is first used, so the two handlers are attached only once
    ''' however many service instances are created. Events raised before that point are not relayed.
    ''' </summary>
    Shared Sub New()
        AddHandler SystemManager.StationChanged, AddressOf classEventStationStatusChanged
        AddHandler SystemManager.DatabaseConnectionStateChanged, AddressOf classEventConnectionStatusChanged
    End Sub

    ''' <summary>
    ''' Failed clients go into a separate list instead of being removed inside the For Each, since
    ''' changing _clEvents while it is enumerated would throw InvalidOperationException.
    ''' </summary>
    Private Shared Sub classEventStationStatusChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
        If True Then
            Dim failedClients As New List(Of ICoreUIServiceEvents)

            SyncLock _clEvents
                For Each ClientEvent As ICoreUIServiceEvents In _clEvents
                    Try
                        ClientEvent.StationChanged(EventType, StnInfo)
                    Catch ex As CommunicationException
                        ' Both exception branches drop the client. A CommunicationException is
                        ' logged at the Why level and anything else at the Oops level.
                        failedClients.Add(ClientEvent)
                        AppLogger.LogMsg(LogLevel.Why, "StationChanged: Unable to post to client" & ex.Message & ex.StackTrace)
                    Catch ex As Exception
                        failedClients.Add(ClientEvent)
                        AppLogger.LogMsg(LogLevel.Oops, "Unable to post {0} to client", ex.ToString)
                    End Try
                Next
                'Remove rejects from list
            End SyncLock
            ' Runs after the lock is released. ClientsRemove takes the lock again for each failed
            ' client.
            EventClientsClear(failedClients)
        End If
    End Sub

    ''' <summary>
    ''' Same broadcast-and-prune pattern as the station handler, but it relays a service status
    ''' change.
    ''' </summary>
    Private Shared Sub classEventConnectionStatusChanged(ByVal Status As ServiceStatus)
        If True Then
            Dim failedClients As New List(Of ICoreUIServiceEvents)

            SyncLock _clEvents
                For Each ClientEvent As ICoreUIServiceEvents In _clEvents
                    ' Logged inside the loop, so the message appears once per subscriber and not
                    ' at all when no client is subscribed.
                    AppLogger.LogMsg(LogLevel.Why, "Service {0} changed to {1} IsOpen:{2}", Status.ServiceName, Status.state.ToString, Status.IsOpen.ToString)
                    Try
                        ClientEvent.ServiceStateChanged(Status)
                    Catch ex As CommunicationException
                        failedClients.Add(ClientEvent)
                        AppLogger.LogMsg(LogLevel.Why, "classEventConnectionStatusChanged: Unable to post to client {0} {1}", ex.Message, ex.StackTrace)
                    Catch ex As Exception
                        failedClients.Add(ClientEvent)
                        AppLogger.LogMsg(LogLevel.Oops, "Unable to post {0} to client", ex.ToString)
                    End Try
                Next
            End SyncLock

            EventClientsClear(failedClients)
        End If
    End Sub

#End Region

#Region "ICoreUIService interface"

    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return MyServices.ServiceContainer.Application.Info.Version.ToString
    End Function

    '''<summary>
    '''Subscribe to core service events
    '''</summary>
    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        ' Gets the callback channel of the calling client from the current WCF operation context,
        ' so this only works inside a call made over the duplex contract.
        Dim currentUIConnection As ICoreUIServiceEvents = OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents)()
        ClientsSubscribe(currentUIConnection)
    End Sub

    '''<summary>
    '''Unsubscribes from getting any more events
    '''</summary>
    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        ' The channel is looked up again from the current call, so a client can only unsubscribe
        ' its own channel.
        Dim currentUIConnection As ICoreUIServiceEvents = OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents)()

        ClientsRemove(currentUIConnection)
    End Sub

    '''<summary>
    '''Return a list of all registed stations online
    '''</summary>
    Public Function GetAllStations() As System.Collections.Generic.List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return SystemManager.GetAllStations
    End Function

    '''<summary>
    '''Update the CurrentStations list to account for timed out stations
    '''</summary>
    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return SystemManager.UpdateStationList
    End Function

    '''<summary>
    '''Returns Connection status information for all services
    '''</summary>
    Public Function GetServiceStatuses() As System.Collections.Generic.List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return SystemManager.GetDatabaseStatus
    End Function

    '''<summary>
    '''Returns a list of stations currently registered with the service
    '''</summary>
    Public Function GetStationList() As System.Collections.Generic.List(Of StationMaster) Implements ICoreUIService.GetStationList
        Dim result As List(Of StationMaster) = Nothing

        ' When the load reports failure, the caller gets Nothing instead of whatever the call left
        ' in result.
        If Not RenroVoCoreService.LoadAllStations(result) Then result = Nothing

        Return result
    End Function

    '''<summary>
    '''Inserts new station configuration record into the StationMaster table
    '''</summary>
    Public Function InsertStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        Return RenroVoCoreService.InsertStation(StnMaster)
    End Function

    '''<summary>
    '''Updates an existing station configuration record in the StationMaster table
    '''</summary>
    Public Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Return RenroVoCoreService.SaveStation(StnMaster)
    End Function

    '''<summary>
    '''Delete an existing station from the StationMaster database
    '''</summary>
    Public Function DeleteStation(ByVal StationName As String) As Boolean Implements ICoreUIService.DeleteStation
        Return RenroVoCoreService.DeleteStation(StationName)
    End Function

    '''<summary>
    '''Returns a list Antenna Configurations for all antennae on this station
    '''</summary>
    Public Function GetAntennaMasterList(ByVal StationName As String) As List(Of AntennaMaster) Implements ICoreUIService.GetAntennaMasterList
        Dim result As List(Of AntennaMaster) = Nothing

        ' Same pattern as GetStationList: a False return from the lookup is turned into a Nothing
        ' result.
        If Not RenroVoCoreService.ListAntennasByStation(StationName, result) Then result = Nothing

        Return result
    End Function

    '''<summary>
    '''Updates an existing antenna in the AntennaMaster table
    '''</summary>
    Public Function UpdateAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean Implements ICoreUIService.UpdateAntennaMaster
        Return RenroVoCoreService.UpdateAntenna(AntMstr)
    End Function

    '''<summary>
    '''Inserts a new antenna into the AntennaMaster table
    '''</summary>
    Public Function InsertAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean Implements ICoreUIService.InsertAntennaMaster
        Return RenroVoCoreService.InsertAntenna(AntMstr)
    End Function

    '''<summary>
    '''Remove an existing antenna from the AntennaMaster table
    '''</summary>
    Public Function DeleteAntennaMaster(ByVal StnName As String, ByVal AntId As Integer) As Boolean Implements ICoreUIService.DeleteAntennaMaster
        Return RenroVoCoreService.DeleteAntenna(StnName, AntId)
    End Function

#End Region

#Region "Client Event Subscriber handler Methods"

    ''' <summary>
    ''' Instance method that still writes to the shared list, so a subscription outlives the service
    ''' instance that received it. A Nothing channel is ignored.
    ''' </summary>
    Private Sub ClientsSubscribe(ByVal e As ICoreUIServiceEvents)
        SyncLock _clEvents
            If Not (e Is Nothing) Then
                _clEvents.Add(e)
            End If
        End SyncLock
    End Sub

    Private Shared Sub ClientsRemove(ByVal e As ICoreUIServiceEvents)
        SyncLock _clEvents
            Try
                ' List.Remove removes only the first matching entry and returns False, rather than
                ' throwing, when the channel is absent.
                _clEvents.Remove(e)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes each listed channel from the shared subscriber list and then empties the list it was
    ''' given. An empty list is left untouched.
    ''' </summary>
    Private Shared Sub EventClientsClear(ByVal Events As List(Of ICoreUIServiceEvents))
        If Events.Count > 0 Then
            For Each ClientEvent As ICoreUIServiceEvents In Events
                Try
                    ClientsRemove(ClientEvent)
                Catch ex As Exception
                End Try
            Next

            Events.Clear()
        End If
    End Sub

#End Region

End Class
End Namespace
