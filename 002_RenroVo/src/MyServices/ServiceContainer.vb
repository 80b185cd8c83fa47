Imports System.ServiceModel
Imports System.Threading
Imports RenleTro.Logger
Imports RenroVo.Mivivio.Core

Namespace MyServices

''' <summary>
''' The core service's container and its start: it loads the configuration, opens the WCF hosts of
''' the three services (endpoints in App.config), and starts SystemManager and the purge. Stop
''' ends them all.
''' </summary>
Public NotInheritable Class ServiceContainer

    Private Shared Hosts As New List(Of ServiceHost)
    Private Shared Purge As DBPurgeManager

    Public Shared ReadOnly Property Application As Microsoft.VisualBasic.ApplicationServices.ConsoleApplicationBase
        Get
            Return My.Application
        End Get
    End Property

    Public Shared Sub Main()
        Dim Stopped As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               Stopped.Set()
                                           End Sub
        Start()
        Console.WriteLine("RenroVo core service {0} running; Ctrl+C stops it.", Application.Info.Version)
        Stopped.WaitOne()
        [Stop]()
    End Sub

    Public Shared Sub Start()
        AppLogger.LogMsgUncond(LogLevel.Notice, "Core service starting; database {0}", App.Configuration.SQLRenroVoDataSource)
        SystemManager.Start()
        For Each ServiceType As Type In {GetType(RenroVoCoreService), GetType(RenroVoCoreUIService), GetType(RenroVoCoreServiceEmbedded)}
            Dim Host As New ServiceHost(ServiceType)
            Host.Open()
            Hosts.Add(Host)
        Next
        Purge = New DBPurgeManager()
        Purge.Start()
    End Sub

    Public Shared Sub [Stop]()
        If Purge IsNot Nothing Then Purge.Stop()
        Purge = Nothing
        For Each Host As ServiceHost In Hosts
            Try
                Host.Close()
            Catch ex As Exception
                Host.Abort()
            End Try
        Next
        Hosts.Clear()
        SystemManager.Stop()
        AppLogger.LogMsgUncond(LogLevel.Notice, "Core service stopped")
    End Sub

End Class

End Namespace
