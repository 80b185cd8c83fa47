Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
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
            For Each Endpoint As ServiceEndpoint In Host.Description.Endpoints
                Endpoint.Behaviors.Add(New ClientAddressBehavior(Endpoint.Address.Uri.Host))
            Next
            Host.Open()
            Hosts.Add(Host)
        Next
        ' Mono's ServiceHost.Open leaves an ambient transaction on the calling thread, which every
        ' later SqlConnection opened on it would enlist in.
        System.Transactions.Transaction.Current = Nothing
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

    ''' <summary>
    ''' The services read the caller's address from RemoteEndpointMessageProperty, which Mono's
    ''' net.tcp transport does not set. The endpoints listen on loopback only, so a message without
    ''' it is given the endpoint's own host.
    ''' </summary>
    Private Class ClientAddressBehavior
        Implements IEndpointBehavior, IDispatchMessageInspector

        Private ReadOnly Host As String

        Public Sub New(ByVal Host As String)
            Me.Host = Host
        End Sub

        Public Function AfterReceiveRequest(ByRef request As Message, channel As IClientChannel, instanceContext As InstanceContext) As Object Implements IDispatchMessageInspector.AfterReceiveRequest
            If Not request.Properties.ContainsKey(RemoteEndpointMessageProperty.Name) Then
                request.Properties.Add(RemoteEndpointMessageProperty.Name, New RemoteEndpointMessageProperty(Host, 0))
            End If
            Return Nothing
        End Function

        Public Sub BeforeSendReply(ByRef reply As Message, correlationState As Object) Implements IDispatchMessageInspector.BeforeSendReply
        End Sub

        Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
            endpointDispatcher.DispatchRuntime.MessageInspectors.Add(Me)
        End Sub

        Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
        End Sub

        Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
        End Sub
    End Class

End Class

End Namespace
