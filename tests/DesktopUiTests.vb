Imports System.Threading
Imports System.Windows.Forms
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenroVo.Mivivio.CoreUI

''' <summary>
''' The desktop UI under Xvfb, with the core service and the SQL Server stand-in running.
''' </summary>
<Collection("Core service")>
Public Class DesktopUiTests

    Private ReadOnly Db As CoreServiceFixture

    Public Sub New(ByVal fixture As CoreServiceFixture)
        Db = fixture
    End Sub

    ''' <summary>
    ''' frmMain shown on a thread of its own, as the application shows it once its start has passed
    ''' the licence check.
    ''' </summary>
    Private Class Window
        Implements IDisposable

        Public Form As frmMain
        Private ReadOnly UiThread As Thread

        Public Sub New()
            Dim shown As New ManualResetEvent(False)
            UiThread = New Thread(Sub()
                                      Form = New frmMain()
                                      AddHandler Form.Shown, Sub() shown.Set()
                                      Application.Run(Form)
                                  End Sub)
            UiThread.SetApartmentState(ApartmentState.STA)
            UiThread.Start()
            Assert.True(shown.WaitOne(TimeSpan.FromMinutes(1)), "the window did not show")
        End Sub

        Public Function Act(Of T)(ByVal action As Func(Of T)) As T
            Return CType(Form.Invoke(action), T)
        End Function

        Public Function Grid(ByVal name As String) As DataGridView
            Return CType(Form.Controls.Find(name, True).Single(), DataGridView)
        End Function

        ''' <summary>
        ''' One column of the grid's rows, the new row left out.
        ''' </summary>
        Public Function Rows(ByVal grid As String, ByVal column As String) As List(Of String)
            Return Act(Function() Me.Grid(grid).Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells(column).Value)).ToList())
        End Function

        Public Function Online() As List(Of String)
            Return Act(Function() Form.Controls.Find("Online", True).OfType(Of ListBox)().Single().Items.Cast(Of String)().ToList())
        End Function

        Public Function Status(ByVal name As String) As String
            Return Act(Function() Form.Controls.OfType(Of StatusStrip)().Single().Items(name).Text)
        End Function

        Public Sub Click(ByVal button As String)
            Act(Function()
                    CType(Form.Controls.Find(button, True).Single(), Button).PerformClick()
                    Return True
                End Function)
        End Sub

        ''' <summary>
        ''' A new row in the grid, made current.
        ''' </summary>
        Public Sub Enter(ByVal grid As String, ByVal ParamArray values As Object())
            Act(Function()
                    Dim view As DataGridView = Me.Grid(grid)
                    Dim index As Integer = view.Rows.Add(values)
                    view.CurrentCell = view.Rows(index).Cells(0)
                    Return True
                End Function)
        End Sub

        Public Function Eventually(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
            Dim until As Date = Date.Now.AddSeconds(seconds)
            Do
                If Act(condition) Then Return True
                Thread.Sleep(200)
            Loop While Date.Now < until
            Return False
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Act(Function()
                    Form.Close()
                    Return True
                End Function)
            UiThread.Join(TimeSpan.FromSeconds(30))
        End Sub
    End Class

    Private Shared Sub RunTheApplication()
        Try
            Dim start As Type = GetType(frmMain).Assembly.GetType("AppStartup.StartupApplication", True)
            start.GetMethod("Main").Invoke(Nothing, New Object() {New String() {}})
            AppDomain.CurrentDomain.SetData("result", "started")
        Catch ex As Exception
            While ex.InnerException IsNot Nothing
                ex = ex.InnerException
            End While
            AppDomain.CurrentDomain.SetData("result", ex.GetType().Name)
        End Try
    End Sub

    <Fact>
    Public Sub StartRefusesWithoutALicence()
        Assert.Equal(GetType(System.ComponentModel.LicenseException).Name, LicenceGate.InFreshDomain(AddressOf RunTheApplication))
    End Sub

    <Fact>
    Public Sub MainWindowListsAndKeepsStationsAndAntennasAndShowsTheLink()
        Dim token As String = Db.AddStation("UIWIN1")
        Db.Execute("INSERT INTO AntennaMaster (stationName, rfidAntennaId, rfidAntennaName, rfidAntenna, txthreshold, rxthreshold, isEnabled) VALUES ('UIWIN1', 1, 'Dock', '1', 30, -60, 1)")
        Using embedded As New EmbeddedCoreClient()
            embedded.SetStationStatus(token, New StationStatus With {.Status = "Ready"})
        End Using
        Dim opened As Stopwatch = Stopwatch.StartNew()
        Using w As New Window()
            Assert.InRange(opened.Elapsed.TotalSeconds, 0, 20)
            Dim listed As List(Of String) = w.Rows("Stations", "Name")
            Assert.Equal(CInt(Db.Execute("SELECT COUNT(*) FROM StationMaster")), listed.Count)
            Assert.Contains("UIWIN1", listed)
            w.Act(Function()
                      Dim view As DataGridView = w.Grid("Stations")
                      view.CurrentCell = view.Rows(listed.IndexOf("UIWIN1")).Cells(0)
                      Return True
                  End Function)
            Assert.Equal({"Dock"}, w.Rows("Antennas", "PortalName"))

            Assert.True(w.Eventually(Function() w.Status("Connection") = "Connected"))
            Assert.True(w.Eventually(Function() w.Online().Any(Function(s) s.StartsWith("UIWIN1"))))
            Assert.StartsWith("Database Open", w.Status("Databases"))

            w.Enter("Stations", "UIWIN2", "Portal", "from the window", "ACT-UIWIN2", "", 1, 2, 3)
            w.Click("SaveStation")
            Assert.Equal("from the window", Db.Execute("SELECT Description FROM StationMaster WHERE Name = 'UIWIN2'"))

            w.Enter("Antennas", 4, "Gate", 2, 30.5, -60, True)
            w.Click("SaveAntenna")
            Assert.Equal("Gate", Db.Execute("SELECT rfidAntennaName FROM AntennaMaster WHERE stationName = 'UIWIN2' AND rfidAntennaId = 4"))

            w.Click("DeleteAntenna")
            Assert.Empty(w.Rows("Antennas", "PortalName"))
            Assert.Equal(0, CInt(Db.Execute("SELECT COUNT(*) FROM AntennaMaster WHERE stationName = 'UIWIN2'")))
            w.Click("DeleteStation")
            Assert.DoesNotContain("UIWIN2", w.Rows("Stations", "Name"))
            Assert.Equal(0, CInt(Db.Execute("SELECT COUNT(*) FROM StationMaster WHERE Name = 'UIWIN2'")))
        End Using
    End Sub

    <Fact>
    Public Sub TheLinkNoticesTheServiceGoingAndComingBack()
        Dim token As String = Db.AddStation("UIBACK")
        Using w As New Window()
            Assert.True(w.Eventually(Function() w.Status("Connection") = "Connected"))
            ' The link polls every 15 s and its calls get as long under Mono.
            MyServices.ServiceContainer.Stop()
            Try
                Assert.True(w.Eventually(Function() w.Status("Connection") = "Disconnected", 35))
            Finally
                Dim starter As New Thread(AddressOf MyServices.ServiceContainer.Start)
                starter.Start()
                starter.Join()
            End Try
            Assert.True(w.Eventually(Function() w.Status("Connection") = "Connected", 35))
            Using embedded As New EmbeddedCoreClient()
                embedded.SetStationStatus(token, New StationStatus With {.Status = "Back"})
            End Using
            Assert.True(w.Eventually(Function() w.Online().Any(Function(s) s.StartsWith("UIBACK") AndAlso s.Contains("Back"))))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheServiceTheWindowShowsItIsDisconnected()
        MyServices.ServiceContainer.Stop()
        Try
            Using w As New Window()
                Assert.Equal("Stations could not be loaded", w.Status("Notice"))
                Thread.Sleep(2000)
                Assert.Equal("Disconnected", w.Status("Connection"))
                Assert.Empty(w.Rows("Stations", "Name"))
            End Using
        Finally
            Dim starter As New Thread(AddressOf MyServices.ServiceContainer.Start)
            starter.Start()
            starter.Join()
        End Try
    End Sub

    Private Shared Sub LoadTheUiConfiguration()
        AppDomain.CurrentDomain.SetData("result", App.Configuration.CoreEndpointName)
    End Sub

    <Fact>
    Public Sub BrokenConfigXmlIsMovedAsideAndDefaultsLoad()
        Dim file As String = CType(App.Configuration.Provider, Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
        Assert.Equal("netPipe_CoreUI", LicenceGate.WithBrokenConfiguration(file,
            "<add key=""CoreEndpointName"" value=""elsewhere"" /><add key=""WindowState"" value=""sideways"" />", "config.OLD.*", AddressOf LoadTheUiConfiguration))
    End Sub

End Class
