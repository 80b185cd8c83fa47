' Starts the program as a Windows Forms application. Main validates the license, stores the
' application object in a shared field and runs the framework loop. That loop then calls the
' overrides, which name the UI thread, pin the process to one processor and create the main form.
' No splash screen is ever created. GetInstance and CloseSplashScreen rely on Main having set the
' shared field.
Imports RenleTro.Logger
Imports Westwind.Utilities.Configuration
Imports System.Windows.Forms
Imports System.Threading
Imports System.ComponentModel
Imports System.Timers
Namespace AppStartup

<LicenseProvider(GetType(LicenseStorage.LicenseStore))>
Friend Class StartupApplication
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Private Shared m_instance As StartupApplication

    ''' <summary>
    ''' Runs before any shared member, including Main, so a missing or invalid license throws before
    ''' the application object exists.
    ''' </summary>
    Shared Sub New()

        LicenseManager.Validate(GetType(StartupApplication))

    End Sub

    <STAThread>
    Public Shared Sub Main(ByVal args As String())

        LicenseManager.Validate(GetType(StartupApplication))
        m_instance = New StartupApplication()
        m_instance.Run(args)

    End Sub

    Public Shared Function GetInstance() As StartupApplication

        Return m_instance

    End Function

    Public Sub New()
        MyBase.New(Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)

        EnableVisualStyles = True
        ' A second launch does not start a new process instance; the framework hands its arguments
        ' to the running one.
        IsSingleInstance = True
        SaveMySettingsOnExit = True
        ShutdownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses

    End Sub

    Public Shared Sub CloseSplashScreen()

        If m_instance.SplashScreen IsNot Nothing Then

            ' The splash form runs on its own thread, so a call from another thread re-enters this
            ' method through Invoke to close it on that thread.
            If m_instance.SplashScreen.InvokeRequired Then
                m_instance.SplashScreen.Invoke(New MethodInvoker(AddressOf CloseSplashScreen))
            Else
                m_instance.SplashScreen.Close()
            End If
        End If

    End Sub

    Public Shared Function Is64BitProcess() As Boolean

        Return IntPtr.Size = 8

    End Function

    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = New RenroVo.Mivivio.CoreUI.frmMain
    End Sub

    Protected Overrides Sub OnCreateSplashScreen()

        Return

    End Sub

    Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean

        Thread.CurrentThread.Name = "Core UI"
        ' Affinity mask 1 restricts the whole process to the first logical processor.
        Diagnostics.Process.GetCurrentProcess.ProcessorAffinity = New IntPtr(1)
        Return MyBase.OnInitialize(commandLineArgs)

    End Function

    Protected Overrides Function OnStartup(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean

        Return MyBase.OnStartup(e)


    End Function


    Protected Overrides Function OnUnhandledException(ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) As Boolean

        MessageBox.Show("Application Failure Condition Encountered. Check logs for Details: " & e.Exception.Message, "Fatal Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return MyBase.OnUnhandledException(e)


    End Function


End Class
End Namespace
