Imports System.IO
Imports RenleTro.RenroVo.Mivivio.Core
Imports TagObservationStorage

''' <summary>
''' The local observation store, over the SQL Server Compact stand-in, in a folder of its own.
''' </summary>
Public Class ObservationStoreTests
    Implements IDisposable

    ''' <summary>
    ''' The same tag is the pallet's RFIDEPC and every bundle's PalletEPC, and the pallet test
    ''' expects the store to hand this value back as the pallet's key.
    ''' </summary>
    Private Const PalletTag As String = "3074257BF7194E4000001A85"
    ''' <summary>
    ''' The "N" format gives a GUID with no hyphens, so each instance gets its own empty folder;
    ''' xUnit builds a new instance for every test, so no test sees another's data.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "store" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Store As TagObservationStore

    Public Sub New()
        Store = New TagObservationStore(Folder)
        Store.OpenStore()
    End Sub

    ''' <summary>
    ''' The store is closed before its folder is deleted, so the reopen test must leave Store open
    ''' again for this close to act on an open store.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Store.CloseStore()
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' The fixed timestamp lets the round-trip test compare the stored time exactly, which Date.Now
    ''' would not allow.
    ''' </summary>
    Private Shared Function Read(ByVal epc As String) As Observation
        Return New Observation With {.ObservationTime = #12/15/2026 8:30:00 AM#, .EPCData = epc, .Portal = "1", .StationName = "ST1", .Antenna = 2,
            .ObsType = Observation.ObservationType.NetPack, .Type = "Read", .Status = "Seen"}
    End Function

    ''' <summary>
    ''' Each call builds new objects, so a test may change the bundle list without affecting later
    ''' calls; the Date.Now times are never asserted.
    ''' </summary>
    Private Shared Function PalletWithBundles() As Pallet_Bundles
        Dim pallet As New Pallet With {.ObservationTime = Date.Now, .RFIDEPC = PalletTag, .Portal = "1", .Type = "Pallet"}
        Return New Pallet_Bundles With {.ThePallet = pallet, .BundleList = New List(Of Bundle) From {
            New Bundle With {.ObservationTime = Date.Now, .RFIDEPC = "B1", .PalletEPC = PalletTag, .Portal = "1"},
            New Bundle With {.ObservationTime = Date.Now, .RFIDEPC = "B2", .PalletEPC = PalletTag, .Portal = "1"}}}
    End Function

    <Fact>
    Public Sub StoresReadsAndRemovesAnObservation()
        Store.AddObservationToLog(Read("E1"))
        Assert.Equal(1, Store.UploadQueue)
        ' WaitOne(0) checks the handle without blocking: it stays signalled while observations
        ' wait for upload and is expected to reset once the queue empties.
        Assert.True(Store.ObservationsAvailableHandle.WaitOne(0))

        Dim key As Integer
        Dim stored As Observation = Nothing
        ' The store fills key through the argument, and that key is then the only handle used to
        ' remove the entry.
        Assert.True(Store.TryGetObservation(key, stored))
        Assert.Equal("E1", stored.EPCData)
        Assert.Equal(#12/15/2026 8:30:00 AM#, stored.ObservationTime)
        Assert.Equal(Observation.ObservationType.NetPack, stored.ObsType)

        Store.RemoveObservation(key)
        Assert.True(Store.UploadQueueEmpty)
        Assert.False(Store.ObservationsAvailableHandle.WaitOne(0))
        Assert.False(Store.TryGetObservation(key, stored))
    End Sub

    <Fact>
    Public Sub StoresReadsAndRemovesAPalletWithItsBundles()
        Store.AddPalletBundles(PalletWithBundles())
        Assert.Equal(1, Store.PalletCount)

        Dim key As String = Nothing
        Dim stored As Pallet_Bundles = Nothing
        Assert.True(Store.TryGetPalletBundles(key, stored))
        Assert.Equal(PalletTag, key)
        Assert.Equal(PalletTag, stored.ThePallet.RFIDEPC)
        ' Bundles are sorted before comparing, because the test does not rely on the store
        ' returning them in any order.
        Assert.Equal({"B1", "B2"}, stored.BundleList.Select(Function(b) b.RFIDEPC).OrderBy(Function(e) e).ToArray())

        Store.RemovePallet(key)
        Assert.True(Store.HasNoPallets)
        Assert.False(Store.TryGetPalletBundles(key, stored))

        ' A pallet stored without bundles is removed as well.
        Dim alone As Pallet_Bundles = PalletWithBundles()
        alone.BundleList.Clear()
        Store.AddPalletBundles(alone)
        ' This call fills key again, so the removal below targets the bundle-less pallet.
        Assert.True(Store.TryGetPalletBundles(key, stored))
        Assert.Empty(stored.BundleList)
        Store.RemovePallet(key)
        Assert.True(Store.HasNoPallets)
        Assert.False(Store.TryGetPalletBundles(key, stored))
    End Sub

    <Fact>
    Public Sub APalletIsCountedOnlyOnceItsBundlesAreIn()
        Dim pair As Pallet_Bundles = PalletWithBundles()
        ' This adds B3 to B40, giving 40 bundles in all, so a pallet counted before its bundles
        ' were all written would show fewer.
        For i As Integer = 3 To 40
            pair.BundleList.Add(New Bundle With {.ObservationTime = Date.Now, .RFIDEPC = "B" & i, .PalletEPC = PalletTag, .Portal = "1"})
        Next
        ' An uploader that reads the pallet as soon as it is counted.
        Dim bundlesSeen As Integer = -1
        ' The thread spins until a pallet is counted or 20 seconds pass; bundlesSeen starts at -1,
        ' so a timeout or a failed read fails the assertion instead of passing by chance.
        Dim uploader As New Threading.Thread(
            Sub()
                Dim until As Date = Date.Now.AddSeconds(20)
                While Store.HasNoPallets AndAlso Date.Now < until
                End While
                Dim key As String = Nothing
                Dim stored As Pallet_Bundles = Nothing
                If Store.TryGetPalletBundles(key, stored) Then bundlesSeen = stored.BundleList.Count
            End Sub)
        ' The thread starts before the add, so it is already polling when the pallet first becomes
        ' visible.
        uploader.Start()
        Store.AddPalletBundles(pair)
        ' After Join returns, the thread's write to bundlesSeen is visible here.
        uploader.Join()
        Assert.Equal(40, bundlesSeen)
    End Sub

    <Fact>
    Public Sub CountsAreReadAgainWhenTheStoreIsOpenedAgain()
        Store.AddObservationToLog(Read("E1"))
        Store.AddObservationToLog(Read("E2"))
        Store.AddPalletBundles(PalletWithBundles())
        Store.CloseStore()

        ' A second instance on the same folder has no in-memory state, so its counts and signalled
        ' handle must come from what the first instance saved.
        Dim reopened As New TagObservationStore(Folder)
        reopened.OpenStore()
        Assert.Equal(2, reopened.UploadQueue)
        Assert.Equal(1, reopened.PalletCount)
        Assert.True(reopened.ObservationsAvailableHandle.WaitOne(0))
        reopened.CloseStore()
        ' This reopens Store so that Dispose can close it normally.
        Store.OpenStore()
    End Sub

    <Fact>
    Public Sub KeysThatAreNotThereChangeNothing()
        Store.AddObservationToLog(Read("E1"))
        ' Removing keys that are not present must throw nothing and leave both counts unchanged.
        Store.RemoveObservation(12345)
        Store.RemovePallet("no such pallet")
        Assert.Equal(1, Store.UploadQueue)
        Assert.True(Store.HasNoPallets)
    End Sub

    <Fact>
    Public Sub HasTagAnswersYesWhenItCannotCount()
        ' HasTag's query text is empty in the store, so the count fails and the store keeps to its
        ' rule of answering True unless the count is 0.
        Store.AddObservationToLog(Read("E1"))
        Assert.True(Store.HasTag("E1"))
        ' E9 was never added, so True here can only come from the failed count and not from a
        ' match.
        Assert.True(Store.HasTag("E9"))
    End Sub

End Class
