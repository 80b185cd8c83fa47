' STAND-IN for SQL Server (see Program.vb): part of its TDS listener over SQLite.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Namespace SqlServerStub

''' <summary>
''' One client connection: reads TDS messages and answers them.
''' </summary>
Friend Class TdsSession

    Private Const TypePrelogin As Byte = &H12, TypeLogin As Byte = &H10, TypeBatch As Byte = &H1
    Private Const TypeRpc As Byte = &H3, TypeAttention As Byte = &H6, TypeTransaction As Byte = &HE
    Private Const TypeReply As Byte = &H4
    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttention As Integer = &H20
    Private Const TokenDone As Byte = &HFD, TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF

    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Spid As Integer
    Private ReadOnly m_Schema As Schema
    Private ReadOnly m_DataFolder As String
    Private ReadOnly m_User As String
    Private ReadOnly m_Password As String
    Private m_Stream As NetworkStream
    Private m_PacketSize As Integer = 4096
    Private m_Db As SqliteConnection
    Private m_Engine As SqlEngine
    Private m_TransactionId As Long = 0
    Private Shared s_LastTransactionId As Long = 0

    Public Sub New(ByVal client As TcpClient, ByVal spid As Integer, ByVal schema As Schema, ByVal dataFolder As String, ByVal user As String, ByVal password As String)
        m_Client = client
        m_Spid = spid
        m_Schema = schema
        m_DataFolder = dataFolder
        m_User = user
        m_Password = password
    End Sub

    Public Sub Run()
        Try
            m_Stream = m_Client.GetStream()
            Do
                Dim status As Byte
                Dim type As Byte
                Dim payload As Byte() = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                ' A pooled connection handed out again (reset, not keeping its transaction): undo
                ' what its last user left open.
                If (status And &H8) <> 0 AndAlso m_TransactionId <> 0 Then EndTransaction("ROLLBACK")
                Select Case type
                    Case TypePrelogin : SendPrelogin()
                    Case TypeLogin : If Not Login(payload) Then Exit Do
                    Case TypeBatch : Batch(payload)
                    Case TypeRpc : Rpc(payload)
                    Case TypeTransaction : TransactionRequest(payload)
                    ' Requests are handled one at a time here, so an attention only gets its
                    ' acknowledging DONE, whereas SQL Server would also cancel the request it
                    ' interrupts.
                    Case TypeAttention : SendDone(New TdsWriter(), TokenDone, DoneAttention, 0, 0)
                    Case Else : Throw New NotSupportedException(String.Format("TDS message type {0}", type))
                End Select
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine("Session {0}: {1}", m_Spid, ex)
        Finally
            If m_Db IsNot Nothing Then
                If m_TransactionId <> 0 Then m_Engine.ExecuteDirect("ROLLBACK")
                m_Db.Close()
            End If
            m_Client.Close()
        End Try
    End Sub

#Region "Packets"

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim offset As Integer = 0
        While offset < count
            Dim read As Integer = m_Stream.Read(data, offset, count - offset)
            If read = 0 Then Return Nothing
            offset += read
        End While
        Return data
    End Function

    ''' <summary>
    ''' The payload of the next message, its packets joined; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef firstStatus As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim first As Boolean = True
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then
                type = header(0)
                firstStatus = header(1)
                first = False
            End If
            Dim body As Byte() = ReadExactly(((CInt(header(2)) << 8) Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And &H1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Sub Send(ByVal w As TdsWriter)
        Dim payload As Byte() = w.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(m_PacketSize - 8, payload.Length - offset)
            Dim last As Boolean = offset + size >= payload.Length
            Dim packet(size + 7) As Byte
            packet(0) = TypeReply
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(4) = CByte(m_Spid >> 8)
            packet(5) = CByte(m_Spid And &HFF)
            packet(6) = CByte(packetId And &HFF)
            Array.Copy(payload, offset, packet, 8, size)
            m_Stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
            If last Then Exit Do
        Loop
    End Sub

#End Region

#Region "Tokens"

    Private Shared Sub WriteDone(ByVal w As TdsWriter, ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.WriteByte(token)
        w.WriteUInt16(status)
        w.WriteUInt16(command)
        w.WriteInt64(count)
    End Sub

    Private Sub SendDone(ByVal w As TdsWriter, ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        WriteDone(w, token, status, command, count)
        Send(w)
    End Sub

    Private Shared Sub WriteEnvChange(ByVal w As TdsWriter, ByVal type As Integer, ByVal newValue As Byte(), ByVal oldValue As Byte())
        w.WriteByte(&HE3)
        w.WriteUInt16(3 + newValue.Length + oldValue.Length)
        w.WriteByte(type)
        w.WriteByte(newValue.Length \ If(type = 7 OrElse type >= 8, 1, 2))
        w.WriteBytes(newValue)
        w.WriteByte(oldValue.Length \ If(type = 7 OrElse type >= 8, 1, 2))
        w.WriteBytes(oldValue)
    End Sub

    Private Shared Sub WriteError(ByVal w As TdsWriter, ByVal e As SqlServerError)
        Dim body As New TdsWriter()
        body.WriteInt32(e.Number)
        body.WriteByte(1)
        body.WriteByte(e.Class)
        body.WriteUsVarchar(e.Message)
        ' The server name is fixed and the line number is always 1, whereas SQL Server names
        ' itself and reports the line of the failing statement.
        body.WriteBVarchar("SQLSTUB")
        body.WriteBVarchar("")
        body.WriteInt32(1)
        w.WriteByte(&HAA)
        w.WriteUInt16(body.Length)
        w.WriteBytes(body.ToArray())
    End Sub

    Private Shared Sub WriteOutcome(ByVal w As TdsWriter, ByVal o As Outcome, ByVal doneToken As Byte)
        If o.Result IsNot Nothing Then
            w.WriteByte(&H81)
            w.WriteUInt16(o.Result.Names.Count)
            For c As Integer = 0 To o.Result.Names.Count - 1
                w.WriteInt32(0)
                w.WriteUInt16(&H1)
                o.Result.Types(c).WriteInfo(w)
                w.WriteBVarchar(o.Result.Names(c))
            Next
            For Each row As Object() In o.Result.Rows
                w.WriteByte(&HD1)
                For c As Integer = 0 To row.Length - 1
                    o.Result.Types(c).WriteValue(w, row(c))
                Next
            Next
        End If
        WriteDone(w, doneToken, DoneMore Or DoneCount, o.Command, o.RowCount)
    End Sub

#End Region

#Region "Messages"

    ''' <summary>
    ''' Version 15.0, encryption not supported, no instance, no MARS.
    ''' </summary>
    Private Sub SendPrelogin()
        ' The client's PRELOGIN payload is never read, so this same answer goes to every client
        ' whatever it offered.
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim w As New TdsWriter()
        Dim offset As Integer = options.Length * 5 + 1
        For k As Integer = 0 To options.Length - 1
            w.WriteByte(k)
            w.WriteByte(offset >> 8)
            w.WriteByte(offset And &HFF)
            w.WriteByte(0)
            w.WriteByte(options(k).Length)
            offset += options(k).Length
        Next
        w.WriteByte(&HFF)
        For Each value As Byte() In options
            w.WriteBytes(value)
        Next
        Send(w)
    End Sub

    Private Shared Function LoginString(ByVal payload As Byte(), ByVal at As Integer, Optional ByVal password As Boolean = False) As String
        Dim offset As Integer = BitConverter.ToUInt16(payload, at)
        Dim chars As Integer = BitConverter.ToUInt16(payload, at + 2)
        Dim bytes(chars * 2 - 1) As Byte
        Array.Copy(payload, offset, bytes, 0, bytes.Length)
        If password Then
            For k As Integer = 0 To bytes.Length - 1
                Dim b As Integer = bytes(k) Xor &HA5
                bytes(k) = CByte(((b << 4) And &HF0) Or (b >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    ''' <summary>
    ''' LOGIN7 with SQL authentication; the catalog's file is opened, or created, on success.
    ''' </summary>
    Private Function Login(ByVal payload As Byte()) As Boolean
        Dim w As New TdsWriter()
        Dim user As String = LoginString(payload, 40)
        Dim password As String = LoginString(payload, 44, True)
        Dim catalog As String = LoginString(payload, 68)
        If catalog.Length = 0 Then catalog = "master"
        If user <> m_User OrElse password <> m_Password OrElse catalog.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            WriteError(w, New SqlServerError(18456, String.Format("Login failed for user '{0}'.", user), 14))
            SendDone(w, TokenDone, DoneError, 0, 0)
            Return False
        End If
        ' A catalog with no file yet is created, whereas SQL Server refuses a login to a database
        ' that doesn't exist.
        m_Db = m_Schema.OpenCatalog(Path.Combine(m_DataFolder, catalog & ".db"))
        m_Engine = New SqlEngine(m_Db, m_Schema)
        m_PacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(payload, 8)))

        WriteEnvChange(w, 1, Encoding.Unicode.GetBytes(catalog), Encoding.Unicode.GetBytes("master"))
        WriteEnvChange(w, 7, TdsType.DefaultCollation, New Byte() {})
        WriteEnvChange(w, 2, Encoding.Unicode.GetBytes("us_english"), New Byte() {})
        WriteEnvChange(w, 4, Encoding.Unicode.GetBytes(m_PacketSize.ToString()), Encoding.Unicode.GetBytes("4096"))
        Dim program As String = "Microsoft SQL Server"
        w.WriteByte(&HAD)
        w.WriteUInt16(10 + program.Length * 2)
        w.WriteByte(1)
        ' The same TDS version is acknowledged whatever version the client's LOGIN7 asked for,
        ' whereas SQL Server answers with a version both sides support.
        w.WriteBytes(New Byte() {&H74, 0, 0, 4})
        w.WriteBVarchar(program)
        w.WriteBytes(New Byte() {15, 0, 7, 208})
        SendDone(w, TokenDone, 0, 0, 0)
        Return True
    End Function

    Private Shared Function SkipHeaders(ByVal payload As Byte()) As TdsReader
        ' The ALL_HEADERS block is skipped unread, so its transaction descriptor is never checked
        ' against the session's transaction as SQL Server checks it.
        Return New TdsReader(payload, BitConverter.ToInt32(payload, 0))
    End Function

    Private Sub Batch(ByVal payload As Byte())
        Dim r As TdsReader = SkipHeaders(payload)
        Dim sql As String = r.ReadUcs2(r.Remaining \ 2)
        Dim w As New TdsWriter()
        Dim outcomes As New List(Of Outcome)
        Dim failure As SqlServerError = Nothing
        Try
            m_Engine.Run(SqlEngine.Split(SqlEngine.Tokenize(sql)), SqlEngine.NewVariables(), outcomes)
        Catch ex As SqlServerError
            failure = ex
        End Try
        For Each o As Outcome In outcomes
            WriteOutcome(w, o, TokenDone)
        Next
        If failure IsNot Nothing Then WriteError(w, failure)
        SendDone(w, TokenDone, If(failure Is Nothing, 0, DoneError), 0, 0)
    End Sub

    ''' <summary>
    ''' A procedure call, or sp_executesql (procedure id 10) with its statement and parameters.
    ''' </summary>
    Private Sub Rpc(ByVal payload As Byte())
        Dim r As TdsReader = SkipHeaders(payload)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim name As String = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), r.ReadUcs2(nameLength))
        r.ReadUInt16()
        Dim args As New List(Of Argument)
        While r.Remaining > 0
            Dim arg As New Argument With {.Name = r.ReadBVarchar()}
            arg.IsOutput = (r.ReadByte() And &H1) <> 0
            arg.Type = TdsType.ReadInfo(r)
            arg.Value = arg.Type.ReadValue(r)
            args.Add(arg)
        End While

        Dim w As New TdsWriter()
        Dim outcomes As New List(Of Outcome)
        Dim failure As SqlServerError = Nothing
        Dim values As Dictionary(Of String, Object) = Nothing
        Try
            If name = "#10" OrElse String.Equals(name, "sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                values = SqlEngine.NewVariables()
                For Each arg As Argument In args.Skip(2)
                    values(arg.Name) = arg.Value
                Next
                m_Engine.Run(SqlEngine.Split(SqlEngine.Tokenize(CStr(args(0).Value))), values, outcomes)
            Else
                values = m_Engine.RunProcedure(name, args, outcomes)
            End If
        Catch ex As SqlServerError
            failure = ex
        End Try
        For Each o As Outcome In outcomes
            WriteOutcome(w, o, TokenDoneInProc)
        Next
        If failure Is Nothing Then
            w.WriteByte(&H79)
            ' The return status is always 0 here, whereas SQL Server sends the value the procedure
            ' returned.
            w.WriteInt32(0)
            For k As Integer = 0 To args.Count - 1
                If Not args(k).IsOutput Then Continue For
                w.WriteByte(&HAC)
                w.WriteUInt16(k)
                w.WriteBVarchar(args(k).Name)
                w.WriteByte(1)
                w.WriteInt32(0)
                w.WriteUInt16(0)
                args(k).Type.WriteInfo(w)
                args(k).Type.WriteValue(w, If(values.ContainsKey(args(k).Name), values(args(k).Name), args(k).Value))
            Next
        Else
            WriteError(w, failure)
        End If
        SendDone(w, TokenDoneProc, If(failure Is Nothing, 0, DoneError), 0, 0)
    End Sub

    ''' <summary>
    ''' Begin (5), commit (7) and roll back (8) of the session's transaction, with its name.
    ''' </summary>
    Private Sub TransactionRequest(ByVal payload As Byte())
        Dim r As TdsReader = SkipHeaders(payload)
        ' Only the request code is read: the transaction name and isolation level in a begin
        ' request are ignored, unlike SQL Server, which applies the isolation level. A savepoint
        ' request falls to the error below.
        Dim request As Integer = r.ReadUInt16()
        Dim w As New TdsWriter()
        Select Case request
            Case 5
                m_Engine.ExecuteDirect("BEGIN")
                m_TransactionId = Threading.Interlocked.Increment(s_LastTransactionId)
                WriteEnvChange(w, 8, BitConverter.GetBytes(m_TransactionId), New Byte() {})
            Case 7, 8
                Dim id As Long = m_TransactionId
                EndTransaction(If(request = 7, "COMMIT", "ROLLBACK"))
                WriteEnvChange(w, If(request = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(id))
            Case Else
                WriteError(w, New SqlServerError(50000, String.Format("Transaction request {0} is not supported.", request)))
                SendDone(w, TokenDone, DoneError, 0, 0)
                Return
        End Select
        SendDone(w, TokenDone, 0, 0, 0)
    End Sub

    Private Sub EndTransaction(ByVal sql As String)
        m_TransactionId = 0
        m_Engine.ExecuteDirect(sql)
    End Sub

#End Region

End Class

End Namespace
