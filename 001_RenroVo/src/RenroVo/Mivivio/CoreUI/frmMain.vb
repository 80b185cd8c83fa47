Imports RenleTro.Logger
Imports RenleTro.RenroVo.Mivivio.Core

Namespace RenroVo.Mivivio.CoreUI

''' <summary>
''' The main window: the stations and the selected station's antennas, kept through DBManager, and
''' the live link to the core service (CoreUIClientControl) with the stations online and the
''' databases' states.
''' </summary>
Public Class frmMain
    Inherits Form

    Private ReadOnly Stations As New DataGridView With {.Name = "Stations", .Dock = DockStyle.Fill, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly Antennas As New DataGridView With {.Name = "Antennas", .Dock = DockStyle.Fill, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly Online As New ListBox With {.Name = "Online", .Dock = DockStyle.Fill}
    Private ReadOnly Connection As New ToolStripStatusLabel("Disconnected") With {.Name = "Connection"}
    Private ReadOnly Databases As New ToolStripStatusLabel() With {.Name = "Databases"}
    Private ReadOnly Notice As New ToolStripStatusLabel() With {.Name = "Notice"}
    Private Live As CoreUIClientControl
    Private AntennasOf As String

    Public Sub New()
        Text = "RenroVo Mivivio"
        Size = New Size(900, 650)
        ' One column and five rows, filled in the order the controls are added below: stations
        ' toolbar (auto height), stations grid (45%), antennas toolbar (auto height), antennas
        ' grid (35%), online list (20%).
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5}
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 45))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 35))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 20))
        layout.Controls.Add(Buttons("Stations", "SaveStation", "Save station", AddressOf SaveStation, "DeleteStation", "Delete station", AddressOf DeleteStation))
        layout.Controls.Add(Stations)
        layout.Controls.Add(Buttons("Antennas", "SaveAntenna", "Save antenna", AddressOf SaveAntenna, "DeleteAntenna", "Delete antenna", AddressOf DeleteAntenna))
        layout.Controls.Add(Antennas)
        layout.Controls.Add(Online)
        Dim status As New StatusStrip()
        status.Items.AddRange(New ToolStripItem() {Connection, Databases, Notice})
        Controls.Add(layout)
        ' The status strip is added after the layout, so it is docked to the bottom edge first and
        ' the Fill layout takes the space that is left.
        Controls.Add(status)

        ' The column names are also the cell keys that SaveStation reads, and their order must
        ' match the order of the values passed to Rows.Add in LoadStations.
        For Each column As String In {"Name", "StationType", "Description", "ActivationKey", "LicenseKey", "TampDelay", "TagMgrTimeOut", "TagMgrDupTime"}
            Stations.Columns.Add(column, column)
        Next
        For Each column As String In {"AntennaID", "PortalName", "RFIDAntenna", "TxPower", "RxSensitivity"}
            Antennas.Columns.Add(column, column)
        Next
        ' Enabled is a check box column added after the others, so it takes the sixth value of the
        ' Rows.Add call in LoadAntennas.
        Antennas.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Enabled", .HeaderText = "Enabled"})
        ' SelectionChanged also fires while LoadStations clears and refills the grid, and
        ' LoadAntennas skips the reload when the station has not changed.
        AddHandler Stations.SelectionChanged, Sub() LoadAntennas()
    End Sub

    Private Shared Function Buttons(ByVal title As String, ByVal saveName As String, ByVal saveText As String, ByVal save As EventHandler,
                                    ByVal deleteName As String, ByVal deleteText As String, ByVal delete As EventHandler) As Control
        Dim row As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Fill}
        ' The 6-pixel top padding moves the title down beside the buttons' text.
        row.Controls.Add(New Label With {.Text = title, .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
        Dim saveButton As New Button With {.Name = saveName, .Text = saveText, .AutoSize = True}
        Dim deleteButton As New Button With {.Name = deleteName, .Text = deleteText, .AutoSize = True}
        AddHandler saveButton.Click, save
        AddHandler deleteButton.Click, delete
        row.Controls.AddRange(New Control() {saveButton, deleteButton})
        Return row
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Empty bounds mean nothing was saved, so the form keeps the 900x650 size set in the
        ' constructor.
        If Not App.Configuration.Bounds.IsEmpty Then Bounds = App.Configuration.Bounds
        WindowState = App.Configuration.WindowState
        TopMost = App.Configuration.KeepWindowOnTop
        LoadStations()

        ' The callback handlers are attached before the link starts, so no event raised once it
        ' runs is missed.
        AddHandler CoreUICallbackHandler.StationEvent, AddressOf OnStationEvent
        AddHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf OnServiceState
        Live = New CoreUIClientControl("TCPCoreUIService")
        ' This handler is also attached before Start, so the first connection change reaches the
        ' status bar.
        AddHandler Live.ConnectionStatusChanged, AddressOf OnConnectionStatusChanged
        Live.Start()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' These are shared events, so the handlers must be removed here; otherwise the closed
        ' window would still receive callbacks and call BeginInvoke on them.
        RemoveHandler CoreUICallbackHandler.StationEvent, AddressOf OnStationEvent
        RemoveHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf OnServiceState
        ' The link's thread ends on its own; the window does not wait for its channel to close.
        If Live IsNot Nothing Then Live.Stop(2000)
        ' When the window is maximized or minimized, RestoreBounds is saved instead, so the next
        ' OnLoad restores the normal-size rectangle before applying the saved WindowState.
        App.Configuration.Bounds = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        App.Configuration.WindowState = WindowState
        App.Configuration.KeepWindowOnTop = TopMost
        App.Configuration.Write()
        MyBase.OnFormClosing(e)
    End Sub

#Region "Stations and antennas"

    ''' <summary>
    ''' DBManager catches its own failures, but under Mono its Abort of a client that never reached
    ''' the service throws again from inside that Catch.
    ''' </summary>
    Private Shared Function Guarded(Of T)(ByVal action As Func(Of T), ByVal failed As T) As T
        Try
            Return action()
        Catch ex As Exception
            ' Only the message is logged, and the caller gets its own failed value, so a failure
            ' is never rethrown from a button or load handler.
            AppLogger.LogMsg(LogLevel.Warning, "Core service call failed: {0}", ex.Message)
            Return failed
        End Try
    End Function

    Private Sub LoadStations()
        Stations.Rows.Clear()
        ' Nothing marks a failed load, which differs from an empty list: an empty list clears the
        ' notice and leaves an empty grid.
        Dim list As List(Of StationMaster) = Guarded(Function() DBManager.GetStationList(), Nothing)
        Notice.Text = If(list Is Nothing, "Stations could not be loaded", "")
        If list Is Nothing Then Return
        For Each s As StationMaster In list
            Dim index As Integer = Stations.Rows.Add(s.Name, s.StationType, s.Description, s.ActivationKey, s.LicenseKey, s.TampDelay, s.TagMgrTimeOut, s.TagMgrDupTime)
            ' The Tag marks the row as stored, so SaveStation updates it instead of adding it
            ' again.
            Stations.Rows(index).Tag = s
        Next
    End Sub

    Private Function SelectedStation() As String
        If Stations.CurrentRow Is Nothing Then Return Nothing
        Return CStr(Stations.CurrentRow.Cells("Name").Value)
    End Function

    ''' <summary>
    ''' The antennas of the selected station, read again only when another station is selected.
    ''' </summary>
    Private Sub LoadAntennas()
        Dim station As String = SelectedStation()
        ' VB's = treats Nothing and "" as equal for strings. With no selection, the first call has
        ' station and AntennasOf both Nothing and returns at once, leaving the grid empty.
        If station = AntennasOf Then Return
        AntennasOf = station
        Antennas.Rows.Clear()
        ' A new row without a name clears the antennas and loads nothing.
        If String.IsNullOrEmpty(station) Then Return
        ' If the call fails, an empty list comes back, so the grid simply stays empty and no
        ' notice is shown.
        For Each a As AntennaMaster In Guarded(Function() DBManager.GetAntennaMasterList(station), New List(Of AntennaMaster))
            Dim index As Integer = Antennas.Rows.Add(a.AntennaID, a.PortalName, a.RFIDAntenna, a.TxPower, a.RxSensitivity, a.Enabled)
            Antennas.Rows(index).Tag = a
        Next
    End Sub

    ''' <summary>
    ''' Adds the current row as a new station, or saves the changes to one that was loaded; a saved
    ''' row is then marked as stored.
    ''' </summary>
    Private Sub SaveStation(ByVal sender As Object, ByVal e As EventArgs)
        Dim row As DataGridViewRow = Stations.CurrentRow
        ' A row without a name is ignored and no message is shown.
        If row Is Nothing OrElse String.IsNullOrEmpty(CStr(row.Cells("Name").Value)) Then Return
        ' Val reads the leading number of the cell, so "15s" gives 15 and text with no leading
        ' digits gives 0. CInt then rounds, so "2.5" gives 2.
        Dim s As New StationMaster With {.Name = CStr(row.Cells("Name").Value), .StationType = CStr(row.Cells("StationType").Value),
            .Description = CStr(row.Cells("Description").Value), .ActivationKey = CStr(row.Cells("ActivationKey").Value),
            .LicenseKey = CStr(row.Cells("LicenseKey").Value), .TampDelay = CInt(Val(row.Cells("TampDelay").Value)),
            .TagMgrTimeOut = CInt(Val(row.Cells("TagMgrTimeOut").Value)), .TagMgrDupTime = CInt(Val(row.Cells("TagMgrDupTime").Value))}
        ' A row with no Tag was never stored, so it is added with its grid index; a row with a Tag
        ' is updated.
        Dim saved As Boolean = Guarded(Function() If(row.Tag Is Nothing, DBManager.AddStation(s, row.Index), DBManager.UpdateStation(s)), False)
        ' Setting the Tag after a save means a second Save on the same row updates it instead of
        ' adding a duplicate.
        If saved Then row.Tag = s Else MessageBox.Show(Me, "The station was not saved.", Text)
    End Sub

    Private Sub DeleteStation(ByVal sender As Object, ByVal e As EventArgs)
        Dim station As String = SelectedStation()
        If String.IsNullOrEmpty(station) Then Return
        ' The row is removed from the grid only when the delete succeeds.
        If Guarded(Function() DBManager.DeleteStation(station), False) Then Stations.Rows.Remove(Stations.CurrentRow) Else MessageBox.Show(Me, "The station was not deleted.", Text)
    End Sub

    Private Sub SaveAntenna(ByVal sender As Object, ByVal e As EventArgs)
        Dim row As DataGridViewRow = Antennas.CurrentRow
        Dim station As String = SelectedStation()
        ' An antenna needs a selected station and an ID; otherwise Save does nothing.
        If row Is Nothing OrElse String.IsNullOrEmpty(station) OrElse row.Cells("AntennaID").Value Is Nothing Then Return
        Dim a As New AntennaMaster With {.StationName = station, .AntennaID = CInt(Val(row.Cells("AntennaID").Value)),
            .PortalName = CStr(row.Cells("PortalName").Value), .RFIDAntenna = CInt(Val(row.Cells("RFIDAntenna").Value)),
            .TxPower = Val(row.Cells("TxPower").Value), .RxSensitivity = CInt(Val(row.Cells("RxSensitivity").Value)),
            .Enabled = CBool(If(row.Cells("Enabled").Value, False))}
        Dim saved As Boolean = Guarded(Function() If(row.Tag Is Nothing, DBManager.InsertAntennaMaster(a), DBManager.UpdateAntennaMaster(a)), False)
        If saved Then row.Tag = a Else MessageBox.Show(Me, "The antenna was not saved.", Text)
    End Sub

    Private Sub DeleteAntenna(ByVal sender As Object, ByVal e As EventArgs)
        Dim row As DataGridViewRow = Antennas.CurrentRow
        ' Only stored rows can be deleted. The ID comes from the Tag, not the cell, so an edited
        ' but unsaved ID still deletes the stored antenna.
        If row Is Nothing OrElse row.Tag Is Nothing Then Return
        If Guarded(Function() DBManager.DeleteAntennaMaster(SelectedStation(), CType(row.Tag, AntennaMaster).AntennaID), False) Then Antennas.Rows.Remove(row) Else MessageBox.Show(Me, "The antenna was not deleted.", Text)
    End Sub

#End Region

#Region "Live link"

    ' The link and the service's callbacks report on other threads; the window updates on its own.
    Private Sub OnConnectionStatusChanged(ByVal UI As CoreUIClientControl, ByVal Connected As Boolean)
        ' BeginInvoke queues the update on the window's thread and does not block the thread that
        ' reported it.
        BeginInvoke(New MethodInvoker(Sub()
                                          Connection.Text = If(Connected, "Connected", "Disconnected")
                                          RefreshLive()
                                      End Sub))
    End Sub

    Private Sub OnStationEvent(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
        ' The event's data is not used; the whole live view is rebuilt.
        BeginInvoke(New MethodInvoker(AddressOf RefreshLive))
    End Sub

    Private Sub OnServiceState(ByVal DBStatus As ServiceStatus)
        BeginInvoke(New MethodInvoker(AddressOf RefreshLive))
    End Sub

    ''' <summary>
    ''' The stations online and the databases' states, as the service knows them.
    ''' </summary>
    Private Sub RefreshLive()
        Online.Items.Clear()
        For Each info As StationInfo In Live.GetAllStations()
            ' {3:T} is the current culture's long time pattern, so a line reads like "Dock1
            ' (address) Online 14:05:09".
            Online.Items.Add(String.Format("{0} ({1}) {2} {3:T}", info.Name, info.IPAddress, info.Status, info.LastSeen))
        Next
        Dim statuses As List(Of ServiceStatus) = Live.GetServiceStatuses()
        ' Nothing leaves the label blank. Otherwise each status becomes "Database <state>", with
        ' ": <message>" added when ErrMsg is not empty, and the parts are joined with ", ". For
        ' example: "Database Running, Database Stopped: timeout".
        Databases.Text = If(statuses Is Nothing, "", String.Join(", ", statuses.Select(Function(s) String.Format("Database {0}{1}", s.State, If(String.IsNullOrEmpty(s.ErrMsg), "", ": " & s.ErrMsg)))))
        ' The count is read after the list is refilled, so it matches what is shown.
        AppLogger.LogMsg(LogLevel.Debug, "{0} stations online", Online.Items.Count)
    End Sub

#End Region

End Class

End Namespace
