Imports System.ServiceModel
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenroVo.Mivivio.Core

<Collection("Core service")>
Public Class CoreServiceTests

    Private ReadOnly Db As CoreServiceFixture

    Public Sub New(ByVal fixture As CoreServiceFixture)
        Db = fixture
    End Sub

    Private Shared Function UiClient() As CoreUIClient
        Return New CoreUIClient(New InstanceContext(New CoreUICallbackHandler()), "TCPCoreUIService")
    End Function

    <Fact>
    Public Sub AnswersGetVersionOnEachEndpoint()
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
        Db.AddStation("AUTH1", "ACT-AUTH1", "LICENCE-AUTH1")
        Db.AddStation("AUTH2", "ACT-AUTH2", Nothing)
        Using embedded As New EmbeddedCoreClient()
            Assert.Equal(ErrorCode.AntennaSerialInUse, embedded.AuthenticateStation("ACT-AUTH1").ErrCode)
            Assert.Equal(ErrorCode.InvalidARMLicense, embedded.AuthenticateStation("ACT-AUTH2").ErrCode)
            Assert.Equal(ErrorCode.PartNotFound, embedded.AuthenticateStation("NO-SUCH-KEY").ErrCode)
            Assert.Equal(ErrorCode.PartNotFound, embedded.AuthenticateStation("").ErrCode)
        End Using
        Assert.Null(Db.Execute("SELECT IPAddress FROM StationMaster WHERE Name = @p0 AND AuthToken IS NULL", "AUTH1"))
    End Sub

    <Fact>
    Public Sub StationOperationsAnswerFromTheDatabase()
        Dim token As String = Db.AddStation("OPS1")
        Db.Execute("INSERT INTO AntennaMaster (stationName, rfidAntennaId, rfidAntennaName, rfidAntenna, txthreshold, rxthreshold, isEnabled, timeStamp) VALUES (@p0, 2, 'Dock door', '3', 27.5, -70, 1, @p1)", "OPS1", Date.Now)
        Db.Execute("INSERT INTO Observation (ObsTime, EPCData, Portal, LocationName, Antenna, ObservationType, ErrorCode) VALUES (@p0, '3074257BF7194E4000001A85', '1', 'OPS1', 2, '1', 0)", Date.Now)
        Dim station As ICoreService = Db.StationService(New TagReadRecorder())
        Using embedded As New EmbeddedCoreClient()
            Dim status As CoreResponse = station.SetStationStatus(token, New StationStatus With {.Status = "Reading"})
            Assert.False(status.IsError, status.ToString())
            Assert.Contains(SystemManager.GetAllStations(), Function(s) s.Name = "OPS1" AndAlso s.Status = "Reading")

            Dim antenna As AntennaMaster = embedded.GetAntennaMaster(token, 2)
            Assert.False(antenna.IsError, antenna.ToString())
            Assert.Equal("Dock door", antenna.PortalName)
            Assert.Equal(3, antenna.RFIDAntenna)
            Assert.Equal(27.5, antenna.TxPower)
            Assert.Equal(ErrorCode.DatabaseError, embedded.GetAntennaMaster(token, 9).ErrCode)

            Dim activity As RFIDTagReadInfoResponse = station.GetStationActivity(token, "OPS1")
            Assert.False(activity.IsError, activity.ErrMsg)
            Assert.Equal("3074257BF7194E4000001A85", activity.RFIDTagReadInfoList.Single().EPCData)

            station.StationLogOff(token)
            Assert.Equal(0, CInt(Db.Execute("SELECT COUNT(*) FROM StationMaster WHERE Name = 'OPS1' AND AuthToken IS NOT NULL")))
            Assert.Equal(ErrorCode.PartNotFound, embedded.SetStationStatus(token, New StationStatus()).ErrCode)
        End Using
        CoreServiceFixture.Abort(station)
    End Sub

    <Fact>
    Public Sub UnknownTokensAreRefused()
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
        created.Description = "changed"
        Assert.True(ui.UpdateStation(created))
        Assert.Equal("changed", ui.GetStationList().Single(Function(s) s.Name = "UI1").Description)

        Dim antenna As New AntennaMaster With {.StationName = "UI1", .AntennaID = 1, .PortalName = "Gate", .RFIDAntenna = 1, .TxPower = 30, .RxSensitivity = -60, .Enabled = True}
        Assert.True(ui.InsertAntennaMaster(antenna))
        antenna.PortalName = "Gate 2"
        antenna.Enabled = False
        Assert.True(ui.UpdateAntennaMaster(antenna))
        Dim stored As AntennaMaster = ui.GetAntennaMasterList("UI1").Single()
        Assert.Equal("Gate 2", stored.PortalName)
        Assert.False(stored.Enabled)
        Assert.True(ui.DeleteAntennaMaster("UI1", 1))
        Assert.Empty(ui.GetAntennaMasterList("UI1"))

        Assert.True(ui.DeleteStation("UI1"))
        Assert.False(ui.DeleteStation("UI1"))
        Assert.DoesNotContain(ui.GetStationList(), Function(s) s.Name = "UI1")
        ui.Abort()
    End Sub

    <Fact>
    Public Sub UiServiceAnswersFromSystemManager()
        Dim token As String = Db.AddStation("SM1")
        Dim ui As CoreUIClient = UiClient()
        Using embedded As New EmbeddedCoreClient()
            embedded.SetStationStatus(token, New StationStatus With {.Status = "Idle"})
        End Using
        Assert.Contains(ui.GetAllStations(), Function(s) s.Name = "SM1" AndAlso s.Status = "Idle")
        Assert.Contains(ui.GetServiceStatuses(), Function(s) s.IsOpen)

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

End Class
