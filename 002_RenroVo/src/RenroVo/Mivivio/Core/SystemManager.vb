Imports RenleTro.Logger
Imports RenleTro.RenroVo.Mivivio.Core

Namespace RenroVo.Mivivio.Core

''' <summary>
''' What the service knows of its stations and databases, fed by RenroVoCoreService's events while
''' started, and told on to the UI service through StationChanged and
''' DatabaseConnectionStateChanged.
''' </summary>
Public NotInheritable Class SystemManager

    ''' <summary>
    ''' A station that has sent nothing for this long is dropped by UpdateStationList.
    ''' </summary>
    Public Shared StationTimeout As TimeSpan = TimeSpan.FromMinutes(10)

    ''' <summary>
    ''' Every handler raises StationChanged only after leaving SyncLock Stations, so subscribers run
    ''' without the lock held and may call GetAllStations.
    ''' </summary>
    Public Shared Event StationChanged As StationChangedDelegate
    Public Shared Event DatabaseConnectionStateChanged As ServiceStateChangedDelegate

    ''' <summary>
    ''' Keyed by station name, so a known name reported from a new IP address updates its existing
    ''' entry rather than adding a second one.
    ''' </summary>
    Private Shared ReadOnly Stations As New Dictionary(Of String, StationInfo)
    ''' <summary>
    ''' Each distinct ServiceStatus is kept once, by Contains and so by Equals; entries are only
    ''' ever added, and Stop leaves them in place.
    ''' </summary>
    Private Shared ReadOnly Databases As New List(Of ServiceStatus)

    ''' <summary>
    ''' AddHandler does not check for an existing registration, so calling Start twice makes each
    ''' core event run its handler twice.
    ''' </summary>
    Public Shared Sub Start()
        AddHandler RenroVoCoreService.ClientConnectionChanged, AddressOf OnClientConnectionChanged
        AddHandler RenroVoCoreService.ClientStatusUpdate, AddressOf OnClientStatusUpdate
        AddHandler RenroVoCoreService.DBConnectionStateChange, AddressOf OnDatabaseStateChanged
    End Sub

    Public Shared Sub [Stop]()
        RemoveHandler RenroVoCoreService.ClientConnectionChanged, AddressOf OnClientConnectionChanged
        RemoveHandler RenroVoCoreService.ClientStatusUpdate, AddressOf OnClientStatusUpdate
        RemoveHandler RenroVoCoreService.DBConnectionStateChange, AddressOf OnDatabaseStateChanged
        SyncLock Stations
            Stations.Clear()
        End SyncLock
    End Sub

    Public Shared Function GetAllStations() As List(Of StationInfo)
        SyncLock Stations
            ' The list is a snapshot, safe to enumerate while handlers change the dictionary, but
            ' its StationInfo objects are shared and Touch keeps updating them.
            Return Stations.Values.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Drops the stations not seen within StationTimeout; True when any was dropped.
    ''' </summary>
    Public Shared Function UpdateStationList() As Boolean
        Dim Stale As List(Of StationInfo)
        SyncLock Stations
            ' The test is strictly greater: with the default ten minutes, a station seen eleven
            ' minutes ago is dropped, one seen exactly ten minutes ago is kept.
            Stale = Stations.Values.Where(Function(s) Date.Now - s.LastSeen > StationTimeout).ToList()
            For Each Info As StationInfo In Stale
                Stations.Remove(Info.Name)
            Next
        End SyncLock
        ' Logging and raising happen after the lock is released, so other threads are not held up
        ' while subscribers run.
        For Each Info As StationInfo In Stale
            AppLogger.LogMsg(LogLevel.Notice, "Station {0} timed out", Info.Name)
            RaiseEvent StationChanged(StationEventType.TimedOut, Info)
        Next
        Return Stale.Count > 0
    End Function

    Public Shared Function GetDatabaseStatus() As List(Of ServiceStatus)
        SyncLock Databases
            Return New List(Of ServiceStatus)(Databases)
        End SyncLock
    End Function

    ''' <summary>
    ''' Creates the entry the first time a name is seen; every call refreshes IPAddress and
    ''' LastSeen, which is what keeps a station out of UpdateStationList's stale set.
    ''' </summary>
    Private Shared Function Touch(ByVal Station As StationMaster) As StationInfo
        Dim Info As StationInfo = Nothing
        SyncLock Stations
            If Not Stations.TryGetValue(Station.Name, Info) Then
                Info = New StationInfo With {.Name = Station.Name}
                Stations.Add(Station.Name, Info)
            End If
            Info.IPAddress = Station.IPAddress
            Info.LastSeen = Date.Now
        End SyncLock
        Return Info
    End Function

    Private Shared Sub OnClientConnectionChanged(ByVal StnMaster As StationMaster, ByVal IsLoggedOn As Boolean)
        ' Name is the dictionary key, so a message without one is ignored.
        If StnMaster Is Nothing OrElse StnMaster.Name Is Nothing Then Return
        Dim Info As StationInfo
        If IsLoggedOn Then
            Info = Touch(StnMaster)
            RaiseEvent StationChanged(StationEventType.LoggedOn, Info)
        Else
            SyncLock Stations
                ' A log-off for an unknown station still yields a StationInfo built from the
                ' message, so subscribers always get LoggedOff with a name.
                If Not Stations.TryGetValue(StnMaster.Name, Info) Then Info = New StationInfo With {.Name = StnMaster.Name, .IPAddress = StnMaster.IPAddress, .LastSeen = Date.Now}
                Stations.Remove(StnMaster.Name)
            End SyncLock
            RaiseEvent StationChanged(StationEventType.LoggedOff, Info)
        End If
    End Sub

    Private Shared Sub OnClientStatusUpdate(ByVal StnMaster As StationMaster, ByVal StnStatus As StationStatus)
        ' Any status message counts as a sighting; when StnStatus is Nothing the previous Status
        ' is kept.
        Dim Info As StationInfo = Touch(StnMaster)
        If StnStatus IsNot Nothing Then Info.Status = StnStatus.Status
        RaiseEvent StationChanged(StationEventType.StatusUpdated, Info)
    End Sub

    Private Shared Sub OnDatabaseStateChanged(ByVal Status As ServiceStatus)
        SyncLock Databases
            If Not Databases.Contains(Status) Then Databases.Add(Status)
        End SyncLock
        ' Raised for every state change, including one already in the list.
        RaiseEvent DatabaseConnectionStateChanged(Status)
    End Sub

End Class

End Namespace
