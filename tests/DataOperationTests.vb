Imports System.Data.SqlClient
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenroVo.Mivivio.Core

''' <summary>
''' The core service's data operations through ICoreService's endpoint, with a station's AuthToken
''' written into the database.
''' </summary>
<Collection("Core service")>
Public Class DataOperationTests
    Implements IDisposable

    ' One tag with the filter values the service tells apart: 3 (plain), 1 and 6.
    Private Const Tag3 As String = "3074257BF7194E4000001A85"
    Private Const Tag1 As String = "3034257BF7194E4000001A85"
    Private Const Tag6 As String = "30D4257BF7194E4000001A85"

    Private ReadOnly Db As CoreServiceFixture
    Private ReadOnly Recorder As New TagReadRecorder()
    Private ReadOnly Station As ICoreService
    Private ReadOnly Token As String
    Private ReadOnly Name As String = "D" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(ByVal fixture As CoreServiceFixture)
        Db = fixture
        Token = Db.AddStation(Name)
        Station = Db.StationService(Recorder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CoreServiceFixture.Abort(Station)
    End Sub

    Private Function Read(ByVal epc As String) As Observation
        Return New Observation(Date.Now, New SGTIN96(epc), 1, Observation.ObservationType.NetPack) With {.EPCData = epc, .Portal = "1", .Type = "Read", .Status = "Seen", .Code1 = "C1"}
    End Function

    Private Function Count(ByVal sql As String, ByVal ParamArray values As Object()) As Integer
        Return CInt(Db.Execute(sql, values))
    End Function

    <Fact>
    Public Sub LogsObservationsWithTheirTagFieldsAndTellsSubscribers()
        Station.Subscribe()
        Assert.False(Station.LogObservation(Token, Read(Tag3)).IsError)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Observation WHERE LocationName = @p0 AND CompanyPrefix = 614141 AND ItemReference = 812345 AND SerialNumber = 6789 AND AssetDOY = 1 AND AssetReference = 2693", Name))
        Assert.True(Recorder.Arrived.WaitOne(10000))
        Assert.Equal(Tag3, Recorder.Reads.Last().EPCData)
        Station.Unsubscribe()
        ' A NetPack read of an asset already seen here only moves its 'last seen' time.
        Dim again As Observation = Read(Tag3)
        again.ObservationTime = Date.Now.AddMinutes(5)
        Assert.False(Station.LogInitialization(Token, again).IsError)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Observation WHERE LocationName = @p0", Name))
        Assert.Equal(again.ObservationTime.ToString("s"), CDate(Db.Execute("SELECT ObsTime FROM Observation WHERE LocationName = @p0", Name)).ToString("s"))
    End Sub

    <Fact>
    Public Sub FilterValueOneAddsTheReadToTheLogOrToTheKnownBundlesRecords()
        Assert.False(Station.LogObservation(Token, Read(Tag1)).IsError)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblphysicalobservationlog WHERE epc_data = @p0", Tag1))
        Db.Execute("INSERT INTO Bundle (epc) VALUES (@p0)", Tag1)
        Assert.False(Station.LogObservation(Token, Read(Tag1)).IsError)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblobservationrecords WHERE epc_data = @p0", Tag1))
        Dim palletRead As Observation = Read(Tag1)
        palletRead.ObsType = Observation.ObservationType.Pallet
        Assert.False(Station.LogObservation(Token, palletRead).IsError)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblpalletobservationrecords WHERE epc_data = @p0", Tag1))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblobservationrecords WHERE epc_data = @p0", Tag1))
        Db.Execute("DELETE FROM Bundle WHERE epc = @p0", Tag1)
    End Sub

    <Fact>
    Public Sub FilterValueSixRegistersThePalletTagAndLogsItsRead()
        Assert.False(Station.LogObservation(Token, Read(Tag6)).IsError)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Observation WHERE EPCData = @p0 AND LocationName = @p1", Tag6, Name))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Pallet WHERE RFIDTID = @p0", Tag6))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM OBSERVATIONS WHERE RFID_EPC = @p0 AND STATUS = 'Seen'", Tag6))
    End Sub

    <Fact>
    Public Sub BadReadsAndUnknownTokensAreRefused()
        Dim notATag As Observation = Read(Tag3)
        notATag.EPCData = "1234"
        Assert.Equal(ErrorCode.UNEXPECTED, Station.LogObservation(Token, notATag).ErrCode)
        Assert.Equal(ErrorCode.PartNotFound, Station.LogObservation("no-such-token", Read(Tag3)).ErrCode)
    End Sub

    <Fact>
    Public Sub StoresAPalletWithItsBundlesTogether()
        Const PalletTag As String = "30D4257BF7194E4000001A86"
        Const BundleTag As String = "3034257BF7194E4000001A86"
        Dim bundle As New Bundle With {.ObservationTime = Date.Now, .RFIDEPC = BundleTag, .Portal = "1"}
        Dim pallet As New Pallet With {.ObservationTime = Date.Now, .RFIDEPC = PalletTag, .Portal = "1"}
        Dim pair As New Pallet_Bundles With {.ThePallet = pallet, .BundleList = New List(Of Bundle) From {bundle}}
        Assert.False(Station.PalletBundleAssocInsert(Token, pair).IsError)
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Observation WHERE EPCData = @p0", PalletTag))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM OBSERVATIONS WHERE RFID_EPC = @p0", PalletTag))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblphysicalobservationlog WHERE epc_data = @p0", BundleTag))
    End Sub

    <Fact>
    Public Sub UpdatesAndDeletesBundleRecords()
        Dim pair As New Pallet_Bundles With {.ThePallet = New Pallet With {.RecordId = 77},
            .BundleList = New List(Of Bundle) From {New Bundle With {.RFIDEPC = "B77-1"}, New Bundle With {.RFIDEPC = "B77-2"}}}
        Assert.False(Station.Bundles_UpdatePallets(Token, pair).IsError)
        Assert.Equal(2, Count("SELECT COUNT(*) FROM tblreadtrackrecords WHERE tracknumber = '77'"))
        Dim key As Long = CLng(Db.Execute("INSERT INTO tblreadlinkrecords (epc_data, linkid) VALUES ('B77-1', 'L77'); SELECT MAX([key]) FROM tblreadlinkrecords"))
        Assert.False(Station.Bundles_Delete(Token, CULng(key)).IsError)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM tblreadlinkrecords WHERE [key] = @p0", key))
        Assert.Equal(ErrorCode.GeneralDatabaseError, Station.Bundles_Delete(Token, CULng(key)).ErrCode)
    End Sub

    <Fact>
    Public Sub FindsBundlesByFeedPalletCodeAndCreation()
        Dim palletId As Long = CLng(Db.Execute("INSERT INTO pallets (palletepc, palletcode) VALUES ('PE-1', 'PC-1'); SELECT palletid FROM pallets WHERE palletcode = 'PC-1'"))
        Db.Execute("INSERT INTO pallet_feeds (feedid, palletid) VALUES (41, @p0)", palletId)
        Dim bundleId As Long = CLng(Db.Execute("INSERT INTO Bundle (palletid, observationtime, status, rfidepc, rfidtid) VALUES (@p0, @p1, 'Packed', 'BE-1', 'BT-1'); SELECT bundleid FROM Bundle WHERE rfidepc = 'BE-1'", palletId, Date.Now))
        Db.Execute("INSERT INTO pickeducbundleversions (id, palletid, timestamp, status, rfidepc, rfidtid) VALUES (@p0, @p1, @p2, 'Packed', 'BE-1', 'BT-1')", bundleId, palletId, Date.Now)

        Assert.Equal("PE-1", Station.Bundles_GetByByRecordId(Token, 41).BundlesList.Single().PalletEPC)
        Assert.Equal("BE-1", Station.Bundles_GetByByPalletEPC(Token, "PC-1").BundlesList.Single().RFIDEPC)
        Assert.Equal(bundleId, Station.Bundles_GetByCreation(Token, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1)).BundlesList.Single().RecordId)
        ' The loaders count an empty result as failed, so no match is an error too.
        Assert.Empty(Station.Bundles_GetByByPalletEPC(Token, "no such pallet").BundlesList)
    End Sub

    <Fact>
    Public Sub FindsPalletsByRecordIdAndEpc()
        Dim id As Long = CLng(Db.Execute("INSERT INTO Pallet (ObservationTime, Type, Status, RFIDEPC, RFIDTID) VALUES (@p0, 'Wood', 'Full', 'PALLET-EPC-1', 'TID-1'); SELECT RecordSurrogateID FROM Pallet WHERE RFIDEPC = 'PALLET-EPC-1'", Date.Now))
        Assert.Equal("PALLET-EPC-1", Station.Pallets_GetByRecordId(Token, id).PalletsList.Single().RFIDEPC)
        Assert.Equal(CInt(id), Station.Pallets_GetByEPC(Token, "PALLET-EPC-1").PalletsList.Single().RecordId)
        Assert.True(Station.Pallets_GetByEPC(Token, "none").IsError)
    End Sub

    <Fact>
    Public Sub StoresUpdatesAndFindsProducts()
        Dim gtin As Long = 90000000000000L + CLng(New Random().Next(1000000))
        ' A ten-digit company prefix, beyond the Integer range.
        Dim product As New Product(3000000000L, gtin, 0, 0, "Widget", "SKU-" & gtin) With {.DateAvailableforReuse = Date.Today, .LastModifiedDate = Date.Today, .Height = 1.25D, .IsVariable = "N"c}
        Assert.False(Station.Product_Insert(Token, product).IsError)
        Dim stored As Product = Station.Products_GetByGTIN(Token, gtin).ProductList.Single()
        Assert.Equal(1.25D, stored.Height)
        Assert.Equal(3000000000L, stored.CompanyPrefix)
        Assert.Equal(stored.RecordId, Station.Products_GetBySKU(Token, "SKU-" & gtin).ProductList.Single().RecordId)
        stored.ProductDescription = "Better widget"
        Assert.False(Station.Product_Update(Token, stored).IsError)
        Assert.Equal("Better widget", Station.Products_GetByRecordId(Token, stored.RecordId).ProductList.Single().ProductDescription)
        Assert.Contains(Station.Products_GetALL(Token).ProductList, Function(p) p.GTIN = gtin AndAlso p.CompanyPrefix = 3000000000L)
        ' Without its dates the product can't be stored: the insert is rolled back and says so.
        Assert.True(Station.Product_Insert(Token, New Product(614141, gtin + 1, 0, 0, "No dates", "SKU-X")).IsError)
        Assert.Equal(0, Count("SELECT COUNT(*) FROM Product WHERE GTIN = @p0", gtin + 1))
    End Sub

    <Fact>
    Public Sub KeepsTheTableMaster()
        Dim first As New TableMaster("Colours", "Red", "a colour", "A") With {.TimeStamp = Date.Now}
        Assert.False(Station.TableMaster_Insert(Token, first).IsError)
        Assert.False(Station.InternalTableMaster_Insert(Token, New TableMaster("Colours", "Blue", "another", "A")).IsError)
        Dim all As List(Of TableMaster) = Station.TableMaster_GetAll(Token).TableMasterList
        Dim red As TableMaster = all.Single(Function(t) t.TableEntry = "Red")
        Assert.Equal("Blue", Station.TableMaster_GetByRecordId(Token, CInt(red.RecordId)).TableMasterList.Single().TableEntry)
        red.Status = "X"
        Assert.False(Station.TableMaster_Update(Token, red).IsError)
        Assert.Contains(Station.TableMaster_GetByTableName(Token, "Colours").TableMasterList, Function(t) t.TableEntry = "Red" AndAlso t.Status = "X")
        Assert.True(Station.InternalTableMaster_GetByTableName(Token, "Sizes").IsError)
        red.TimeStamp = Date.MinValue
        Assert.Equal(ErrorCode.InternalError, Station.TableMaster_Update(Token, red).ErrCode)
    End Sub

    <Fact>
    Public Sub QueriesTheObservationLogs()
        Assert.False(Station.LogObservation(Token, Read(Tag3)).IsError)
        Dim id As Integer = CInt(Db.Execute("SELECT MAX(RecordId) FROM Observation WHERE LocationName = @p0", Name))
        Assert.Equal(Name, Station.ObservationLog_GetByRecordId(Token, id).ObservationLogList.Single().StationName)
        Assert.Contains(Station.ObservationLog_GetByRFIDEPC(Token, Tag3).ObservationLogList, Function(l) l.RecordId = id AndAlso l.CompanyPrefix = 614141)
        Db.Execute("INSERT INTO tblobservationlog (obstime, rfidepc, [1serialnumber], stationname, obs) VALUES (@p0, @p1, 6789, @p2, 'Read')", Date.Now, Tag3, Name)
        Assert.Contains(Station.ObservationLog_GetByDate(Token, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1)).ObservationLogList, Function(l) l.StationName = Name AndAlso l.GS1SerialNumber = 6789)
        Assert.True(Station.InternalObservationLog_GetByDate(Token, #1/1/2001#, #1/2/2001#).IsError)
    End Sub

    <Fact>
    Public Sub NextReferenceNumberFailsWithoutHarm()
        ' Its SQL lives in the hidden string table, so the query can't run.
        Assert.Equal(ErrorCode.DatabaseError, Station.NextRefResponse(Token).ErrCode)
        Assert.False(Station.SetStationStatus(Token, New StationStatus()).IsError)
    End Sub

    <Fact>
    Public Sub PurgeDeletesOldObservationLogRowsInBatches()
        Dim sql As String = CStr(GetType(DBPurgeManager).GetField("PurgeSql", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        Dim cutoff As Date = Date.Now.AddDays(-App.Configuration.ObservationLogPurgeDays)
        For i As Integer = 1 To 5
            Db.Execute("INSERT INTO ObservationLog (ObservationTime, RFIDEPC) VALUES (@p0, 'old')", cutoff.AddDays(-i))
        Next
        Db.Execute("INSERT INTO ObservationLog (ObservationTime, RFIDEPC) VALUES (@p0, 'recent')", cutoff.AddDays(1))
        Using connection As New SqlConnection(Db.ConnectionString)
            Assert.True(DBPurgeManager.PurgeTable(connection, sql, 2, cutoff))
        End Using
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ObservationLog WHERE RFIDEPC = 'old'"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ObservationLog WHERE RFIDEPC = 'recent'"))

        ' The service's own purge, woken as its timer would, runs whatever the log level.
        Db.Execute("INSERT INTO ObservationLog (ObservationTime, RFIDEPC) VALUES (@p0, 'old')", cutoff.AddDays(-1))
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim purge As Object = GetType(MyServices.ServiceContainer).GetField("Purge", flags).GetValue(Nothing)
        Dim threshold As RenleTro.Logger.LogLevel = RenleTro.Logger.AppLogger.Threshold
        RenleTro.Logger.AppLogger.Threshold = RenleTro.Logger.LogLevel.Warning
        Try
            CType(GetType(DBPurgeManager).GetField("PurgeSignal", flags).GetValue(purge), Threading.AutoResetEvent).Set()
            Dim until As Date = Date.Now.AddSeconds(10)
            While Count("SELECT COUNT(*) FROM ObservationLog WHERE RFIDEPC = 'old'") > 0 AndAlso Date.Now < until
                Threading.Thread.Sleep(100)
            End While
        Finally
            RenleTro.Logger.AppLogger.Threshold = threshold
        End Try
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ObservationLog WHERE RFIDEPC = 'old'"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM ObservationLog WHERE RFIDEPC = 'recent'"))
    End Sub

End Class
