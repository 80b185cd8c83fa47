Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.Xml.Linq
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenroVo.Mivivio.Core

''' <summary>
''' Starts the SQL Server stand-in unless it is running, points the core service's configuration at
''' a new catalog in it with SQL authentication, and starts the service in this process through its
''' own start. Tests begin behind the licence checks (LicenceGate).
''' </summary>
Public Class CoreServiceFixture
    Implements IDisposable

    Public ReadOnly Port As String
    Public ReadOnly ConnectionString As String
    Private ReadOnly m_StandIn As Process

    Public Sub New()
        LicenceGate.Open()
        Dim standIn As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/SqlServer/bin/Debug/net48/SqlServer.Stub.exe"))
        Dim settings = XDocument.Load(standIn & ".config").Descendants("add").ToDictionary(Function(e) e.Attribute("key").Value, Function(e) e.Attribute("value").Value)
        Port = settings("Port")
        If Not Listening() Then
            m_StandIn = Process.Start(New ProcessStartInfo("mono", """" & standIn & """") With {.UseShellExecute = False})
            Dim started As Date = Date.Now
            While Not Listening() AndAlso Date.Now - started < TimeSpan.FromSeconds(30)
                Threading.Thread.Sleep(200)
            End While
        End If
        Dim catalog As String = "RenroVoTest" & Guid.NewGuid().ToString("N")
        With App.Configuration
            .SQLRenroVoDataSource = "127.0.0.1," & Port
            .SQLRenroVoInitialCatalog = catalog
            .SQLRenroVoIntegratedSecurity = False
            .SQLRenroVoUser = settings("User")
            .SQLRenroVoPassword = settings("Password")
            .SQLCustomerDataSource = .SQLRenroVoDataSource
            .SQLCustomerInitialCatalog = catalog
            .SQLCustomerIntegratedSecurity = False
            .SQLCustomerUser = .SQLRenroVoUser
            .SQLCustomerPassword = .SQLRenroVoPassword
        End With
        ConnectionString = New SqlConnectionStringBuilder With {.DataSource = "127.0.0.1," & Port, .InitialCatalog = catalog,
            .UserID = settings("User"), .Password = settings("Password"), .Enlist = False}.ConnectionString
        ' Started on a thread of its own: a host opened under the test runner's synchronization
        ' context would dispatch every call onto it.
        Dim starter As New Threading.Thread(AddressOf MyServices.ServiceContainer.Start)
        starter.Start()
        starter.Join()
    End Sub

    Private Function Listening() As Boolean
        Try
            Using probe As New TcpClient("127.0.0.1", CInt(Port))
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs SQL in the test catalog with its values as parameters @p0, @p1, ... It takes no part
    ''' in the ambient transaction that Mono's WCF client calls leave on the calling thread.
    ''' </summary>
    Public Function Execute(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A station row holding an AuthToken, as AuthenticateStation would have left it.
    ''' </summary>
    Public Function AddStation(ByVal name As String, Optional ByVal activationKey As String = Nothing, Optional ByVal licenseKey As String = Nothing) As String
        Dim token As String = Guid.NewGuid().ToString()
        Execute("INSERT INTO StationMaster (Name, StationType, Description, CreationDate, ActivationKey, IPAddress, AuthToken, AuthTimestamp, LicenseKey, TampDelay, TagMgrTimeOut, TagMgrDupTime) " &
                "VALUES (@p0, 'Portal', 'test station', @p1, @p2, '127.0.0.1', @p3, @p1, @p4, 1, 2, 3)", name, Date.Now, activationKey, token, licenseKey)
        Return token
    End Function

    Public Function StationService(ByVal callback As Object) As ICoreService
        Return New DuplexChannelFactory(Of ICoreService)(New InstanceContext(callback), "CoreService").CreateChannel()
    End Function

    ''' <summary>
    ''' Mono's duplex channels take a minute to close, so the tests abort them.
    ''' </summary>
    Public Shared Sub Abort(ByVal channel As Object)
        CType(channel, ICommunicationObject).Abort()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MyServices.ServiceContainer.Stop()
        If m_StandIn IsNot Nothing AndAlso Not m_StandIn.HasExited Then m_StandIn.Kill()
    End Sub

End Class

<CollectionDefinition("Core service")>
Public Class CoreServiceCollection
    Implements ICollectionFixture(Of CoreServiceFixture)
End Class

''' <summary>
''' Records the RFIDTagRead callbacks of a station subscribed through ICoreService.
''' </summary>
Public Class TagReadRecorder
    Implements ICoreServiceEvents

    Public ReadOnly Reads As New List(Of RFIDTagReadInfo)
    Public ReadOnly Arrived As New Threading.ManualResetEvent(False)

    Public Sub RFIDTagRead(ByVal TagInfo As RFIDTagReadInfo) Implements ICoreServiceEvents.RFIDTagRead
        Reads.Add(TagInfo)
        Arrived.Set()
    End Sub
End Class
