Imports System.ServiceModel
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenroVo.Mivivio.Core

''' <summary>
''' This class shares the one CoreServiceFixture of the "Core service" collection with
''' CoreServiceEventTests, so every test here works in the same in-process service and catalog. Rows
''' pile up across tests, which is why each test uses station names of its own.
''' </summary>
<Collection("Core service")>
Public Class CoreServiceTests

    Private ReadOnly Db As CoreServiceFixture

    Public Sub New(ByVal fixture As CoreServiceFixture)
        Db = fixture
    End Sub

    ''' <summary>
    ''' Each call builds a fresh UI client on the TCPCoreUIService endpoint with its own callback
    ''' handler. Tests abort it at the end, as they do the station channels.
    ''' </summary>
    Private Shared Function UiClient() As CoreUIClient
        Return New CoreUIClient(New InstanceContext(New CoreUICallbackHandler()), "TCPCoreUIService")
    End Function

    <Fact>
    Public Sub AnswersGetVersionOnEachEndpoint()
        ' The station channel, the UI client and the embedded client must all return the same
        ' non-empty version string.
        Dim station As ICoreService = Db.StationService(New TagReadRecorder())
        Dim ui As CoreUIClient = UiClient()
        Using embedded As New EmbeddedCoreClient()
            Dim version As String = station.GetVersion()
            Assert.False(String.IsNullOrEmpty(version))
            Assert.Equal(version, ui.GetVersion())
            Assert.Equal(version, embedded.GetVersion())
        End Using
        CoreServiceFixture.Abort(station)
        ui.Abort()
    End Sub

    <Fact>
    Public Sub AuthenticateStationRefusesWithoutAValidLicence()
        ' AUTH1 carries a licence key and AUTH2 carries none. AddStation leaves both holding an
        ' AuthToken already.
        Db.AddStation("AUTH1", "ACT-AUTH1", "LICENCE-AUTH1")
        Db.AddStation("AUTH2", "ACT-AUTH2", Nothing)
        Using embedded As New EmbeddedCoreClient()
            ' Each activation key gets a distinct expected code: AUTH1's key gives
            ' AntennaSerialInUse, the unlicensed AUTH2 gives InvalidARMLicense, and an unknown or
            ' empty key gives PartNotFound.
            Assert.Equal(ErrorCode.AntennaSerialInUse, embedded.AuthenticateStation("ACT-AUTH1").ErrCode)
            Assert.Equal(ErrorCode.InvalidARMLicense, embedded.AuthenticateStation("ACT-AUTH2").ErrCode)
            Assert.Equal(ErrorCode.PartNotFound, embedded.AuthenticateStation("NO-SUCH-KEY").ErrCode)
            Assert.Equal(ErrorCode.PartNotFound, embedded.AuthenticateStation("").ErrCode)
        End Using
        ' The refused attempts must not clear AUTH1's token. No row matches, so ExecuteScalar
        ' yields Nothing.
        Assert.Null(Db.Execute("SELECT IPAddress FROM StationMaster WHERE Name = @p0 AND AuthToken IS NULL", "AUTH1"))
    End Sub

    <Fact>
    Public Sub StationOperationsAnswerFromTheDatabase()
        Dim token As String = Db.AddStation("OPS1")
        Db.Execute("INSERT INTO AntennaMaster (stationName, rfidAntennaId, rfidAntennaName, rfidAntenna, txthreshold, rxthreshold, isEnabled, timeStamp) VALUES (@p0, 2, 'Dock door', '3', 27.5, -70, 1, @p1)", "OPS1", Date.Now)
        Db.Execute("INSERT INTO Observation (ObsTime, EPCData, Portal, LocationName, Antenna, ObservationType, ErrorCode) VALUES (@p0, '3074257BF7194E4000001A85', '1', 'OPS1', 2, '1', 0)", Date.Now)
        ' A later read whose portal was not recorded.
        Db.Execute("INSERT INTO Observation (ObsTime, EPCData, Portal, LocationName, Antenna, ObservationType, ErrorCode) VALUES (@p0, '3074257BF7194E4000001A86', NULL, 'OPS1', 2, '1', 0)", Date.Now.AddMinutes(1))
        Dim station As ICoreService = Db.StationService(New TagReadRecorder())
        Using embedded As New EmbeddedCoreClient()
            ' SystemManager is read directly in this process, so the status sent through the
            ' channel must already be in its station list.
            Dim status As CoreResponse = station.SetStationStatus(token, New StationStatus With {.Status = "Reading"})
            Assert.False(status.IsError, status.ToString())
            Assert.Contains(SystemManager.GetAllStations(), Function(s) s.Name = "OPS1" AndAlso s.Status = "Reading")

            Dim antenna As AntennaMaster = embedded.GetAntennaMaster(token, 2)
            Assert.False(antenna.IsError, antenna.ToString())
            Assert.Equal("Dock door", antenna.PortalName)
            Assert.Equal(3, antenna.RFIDAntenna)
            Assert.Equal(27.5, antenna.TxPower)
            ' No antenna 9 exists for OPS1, and the expected code is DatabaseError. PartNotFound
            ' is reserved for unknown tokens.
            Assert.Equal(ErrorCode.DatabaseError, embedded.GetAntennaMaster(token, 9).ErrCode)

            Dim activity As RFIDTagReadInfoResponse = station.GetStationActivity(token, "OPS1")
            Assert.False(activity.IsError, activity.ErrMsg)
            Assert.Equal({"3074257BF7194E4000001A85", "3074257BF7194E4000001A86"}, activity.RFIDTagReadInfoList.Select(Function(r) r.EPCData).ToArray())
            ' The NULL Portal of the second read must come back as 0.
            Assert.Equal(0, activity.RFIDTagReadInfoList(1).Portal)

            ' After log-off the station row must lose its AuthToken. The old token is then refused
            ' with PartNotFound, even through the embedded client.
            station.StationLogOff(token)
            Assert.Equal(0, CInt(Db.Execute("SELECT COUNT(*) FROM StationMaster WHERE Name = 'OPS1' AND AuthToken IS NOT NULL")))
            Assert.Equal(ErrorCode.PartNotFound, embedded.SetStationStatus(token, New StationStatus()).ErrCode)
        End Using
        CoreServiceFixture.Abort(station)
    End Sub

    <Fact>
    Public Sub UnknownTokensAreRefused()
        ' A token that AddStation never issued is refused with PartNotFound by each of these three
        ' operations.
        Dim station As ICoreService = Db.StationService(New TagReadRecorder())
        Assert.Equal(ErrorCode.PartNotFound, station.SetStationStatus("no-such-token", New StationStatus()).ErrCode)
        Assert.Equal(ErrorCode.PartNotFound, station.GetAntennaMaster("no-such-token", 1).ErrCode)
        Assert.Equal(ErrorCode.PartNotFound, station.GetStationActivity("no-such-token", "X").ErrCode)
        CoreServiceFixture.Abort(station)
    End Sub

    <Fact>
    Public Sub UiServiceManagesStationsAndAntennasInTheDatabase()
        Dim ui As CoreUIClient = UiClient()
        Dim created As New StationMaster With {.Name = "UI1", .StationType = "Portal", .Description = "new", .ActivationKey = "ACT-UI1", .TampDelay = 4}
        Assert.True(ui.InsertStation(created))
        ' The same object is sent again with only its Description changed, and the list must show
        ' the change.
        created.Description = "changed"
        Assert.True(ui.UpdateStation(created))
        Assert.Equal("changed", ui.GetStationList().Single(Function(s) s.Name = "UI1").Description)

        Dim antenna As New AntennaMaster With {.StationName = "UI1", .AntennaID = 1, .PortalName = "Gate", .RFIDAntenna = 1, .TxPower = 30, .RxSensitivity = -60, .Enabled = True}
        Assert.True(ui.InsertAntennaMaster(antenna))
        antenna.PortalName = "Gate 2"
        antenna.Enabled = False
        Assert.True(ui.UpdateAntennaMaster(antenna))
        ' Single also checks that UI1 has exactly one antenna after the update.
        Dim stored As AntennaMaster = ui.GetAntennaMasterList("UI1").Single()
        Assert.Equal("Gate 2", stored.PortalName)
        Assert.False(stored.Enabled)
        Assert.True(ui.DeleteAntennaMaster("UI1", 1))
        Assert.Empty(ui.GetAntennaMasterList("UI1"))

        Assert.True(ui.DeleteStation("UI1"))
        ' Once the row is gone, a second delete of the same name must return False.
        Assert.False(ui.DeleteStation("UI1"))
        Assert.DoesNotContain(ui.GetStationList(), Function(s) s.Name = "UI1")
        ui.Abort()
    End Sub

    <Fact>
    Public Sub UiServiceAnswersFromSystemManager()
        Dim token As String = Db.AddStation("SM1")
        Dim ui As CoreUIClient = UiClient()
        Using embedded As New EmbeddedCoreClient()
            ' The status is set through the embedded client and must then be visible through the
            ' UI client.
            embedded.SetStationStatus(token, New StationStatus With {.Status = "Idle"})
        End Using
        Assert.Contains(ui.GetAllStations(), Function(s) s.Name = "SM1" AndAlso s.Status = "Idle")
        Assert.Contains(ui.GetServiceStatuses(), Function(s) s.IsOpen)

        ' A zero StationTimeout makes SM1 time out at once, so UpdateStationList must drop it. The
        ' old value is restored in Finally because SystemManager is shared by every test of the
        ' collection.
        Dim timeout As TimeSpan = SystemManager.StationTimeout
        SystemManager.StationTimeout = TimeSpan.Zero
        Try
            Assert.True(ui.UpdateStationList())
        Finally
            SystemManager.StationTimeout = timeout
        End Try
        Assert.DoesNotContain(ui.GetAllStations(), Function(s) s.Name = "SM1")
        ui.Abort()
    End Sub

    <Fact>
    Public Sub EmbeddedFacadeServesStations()
        Dim token As String = Db.AddStation("EMB1")
        Db.Execute("INSERT INTO AntennaMaster (stationName, rfidAntennaId, rfidAntennaName, rfidAntenna, txthreshold, rxthreshold, isEnabled, timeStamp) VALUES (@p0, 1, 'Lane', '1', 20, -50, 1, @p1)", "EMB1", Date.Now)
        Db.Execute("INSERT INTO Product (CompanyPrefix, GTIN, SKU, ProductDescription) VALUES (614141, @p0, 'SKU-1', 'Widget')", 80614141123458L)
        Dim obs As New Observation(Date.Now, New RenleTro.RFID.EPCglobal.TDS.SGTIN96("3074257BF7194E4000001A85"), 1, Observation.ObservationType.NetPack) With {.Portal = "1", .Type = "Read", .Status = "Seen"}
        Using embedded As New EmbeddedCoreClient()
            Assert.Equal("Lane", embedded.GetAntennaMaster(token, 1).PortalName)
            Dim logged As CoreResponse = embedded.LogObservation(token, obs)
            Assert.False(logged.IsError, logged.ToString())
            ' The expected value is a boxed Long, so the CompanyPrefix column must come back as a
            ' 64-bit integer for Equal to pass.
            Assert.Equal(614141L, Db.Execute("SELECT CompanyPrefix FROM Observation WHERE LocationName = 'EMB1'"))
            Assert.Equal("SKU-1", embedded.Products_GetByGTIN(token, 80614141123458L).ProductList.Single().SKU)
            Assert.False(embedded.SetStationStatus(token, New StationStatus()).IsError)
            embedded.StationLogOff(token)
            ' After log-off the same token can no longer log observations.
            Assert.Equal(ErrorCode.PartNotFound, embedded.LogObservation(token, obs).ErrCode)
        End Using
    End Sub

    ''' <summary>
    ''' The loaded data source goes into the current app domain's "result" slot rather than being
    ''' returned, since a Sub is what WithBrokenConfiguration takes.
    ''' </summary>
    Private Shared Sub LoadBrokenConfiguration()
        AppDomain.CurrentDomain.SetData("result", App.Configuration.SQLRenroVoDataSource)
    End Sub

    <Fact>
    Public Sub BrokenConfigurationIsMovedAsideAndDefaultsLoad()
        ' The cast assumes App.Configuration uses a file provider. Any other provider type would
        ' fail the test here.
        Dim file As String = CType(App.Configuration.Provider, Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
        ' The broken settings supply "elsewhere" as the data source and a non-numeric purge-day
        ' count. The value expected back is SQLHOST01\SQLEXPRESS2017, and the file pattern
        ' AppConfig_broken_*.json is passed along.
        Assert.Equal("SQLHOST01\SQLEXPRESS2017", LicenceGate.WithBrokenConfiguration(file,
            "<add key=""SQLRenroVoDataSource"" value=""elsewhere"" /><add key=""ObservationLogPurgeDays"" value=""many"" />", "AppConfig_broken_*.json", AddressOf LoadBrokenConfiguration))
    End Sub

End Class

''' <summary>
''' These tests are in the same collection, so they use the same service and catalog as
''' CoreServiceTests.
''' </summary>
<Collection("Core service")>
Public Class CoreServiceEventTests

    Private ReadOnly Db As CoreServiceFixture
    ''' <summary>
    ''' Callbacks add to Heard from other threads while HasHeard reads it, so every access is inside
    ''' SyncLock.
    ''' </summary>
    Private ReadOnly Heard As New List(Of String)

    Public Sub New(ByVal fixture As CoreServiceFixture)
        Db = fixture
    End Sub

    Private Sub OnStation(ByVal EventType As StationEventType, ByVal Info As StationInfo)
        SyncLock Heard
            Heard.Add(Info.Name & " " & EventType.ToString())
        End SyncLock
    End Sub

    Private Sub OnService(ByVal Status As ServiceStatus)
        SyncLock Heard
            Heard.Add("database " & Status.State.ToString())
        End SyncLock
    End Sub

    ''' <summary>
    ''' This polls every 50 ms for up to 10 seconds and gives False once the time runs out.
    ''' </summary>
    Private Function HasHeard(ByVal what As String) As Boolean
        Dim until As Date = Date.Now.AddSeconds(10)
        Do
            SyncLock Heard
                If Heard.Contains(what) Then Return True
            End SyncLock
            Threading.Thread.Sleep(50)
        Loop While Date.Now < until
        Return False
    End Function

    <Fact>
    Public Sub SubscribedUiClientHearsStationAndDatabaseChanges()
        ' These are Shared events, so the handlers are removed in Finally. Otherwise later tests
        ' would keep feeding this instance's list.
        AddHandler CoreUICallbackHandler.StationEvent, AddressOf OnStation
        AddHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf OnService
        Dim ui As New CoreUIClient(New InstanceContext(New CoreUICallbackHandler()), "TCPCoreUIService")
        Try
            ui.Subscribe()
            Dim token As String = Db.AddStation("EV1")
            Using embedded As New EmbeddedCoreClient()
                embedded.StationLogOff(token)
                Assert.True(HasHeard("EV1 LoggedOff"))

                Dim source As String = App.Configuration.SQLRenroVoDataSource
                ' Port 1 on the local host makes the next database call fail. That failure should
                ' produce DatabaseError and a "database Closed" notice.
                App.Configuration.SQLRenroVoDataSource = "127.0.0.1,1"
                Try
                    Assert.Equal(ErrorCode.DatabaseError, embedded.SetStationStatus(token, New StationStatus()).ErrCode)
                Finally
                    App.Configuration.SQLRenroVoDataSource = source
                End Try
                Assert.True(HasHeard("database Closed"))
                ' The answer is ignored. With the data source restored, this call only serves to
                ' reach the database again and raise "database Open".
                embedded.SetStationStatus(token, New StationStatus())
                Assert.True(HasHeard("database Open"))
            End Using
            ui.Unsubscribe()
        Finally
            RemoveHandler CoreUICallbackHandler.StationEvent, AddressOf OnStation
            RemoveHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf OnService
            ui.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub StationsSubscribeThroughTheCoreService()
        Dim station As ICoreService = Db.StationService(New TagReadRecorder())
        ' Subscribe and Unsubscribe go over the duplex station channel, which must still answer
        ' GetVersion afterwards.
        station.Subscribe()
        station.Unsubscribe()
        Assert.False(String.IsNullOrEmpty(station.GetVersion()))
        CoreServiceFixture.Abort(station)
    End Sub

End Class
