' STAND-IN for SQL Server (see Program.vb): part of its TDS listener over SQLite.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerStub

Friend Class ParameterDefinition
    Public Name As String
    Public DefaultValue As List(Of Token)
    Public IsOutput As Boolean
End Class

Friend Class ProcedureDefinition
    Public Name As String
    Public Parameters As New List(Of ParameterDefinition)
    Public Body As List(Of List(Of Token))
End Class

''' <summary>
''' The schema file: its tables (run on every new catalog) and its procedures (run from here).
''' Batches are separated by GO lines.
''' </summary>
Friend Class Schema

    Public ReadOnly Procedures As New Dictionary(Of String, ProcedureDefinition)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Tables As New List(Of List(Of Token))
    Private ReadOnly m_CreateLock As New Object

    Public Sub New(ByVal text As String)
        For Each batch As String In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim tokens As List(Of Token) = SqlEngine.Tokenize(batch)
            Dim words As List(Of Token) = tokens.Where(Function(t) t.Kind <> TokenKind.Space).ToList()
            If words.Count = 0 Then Continue For
            If words(0).Is("CREATE") AndAlso (words(1).Is("PROCEDURE") OrElse words(1).Is("PROC")) Then
                AddProcedure(words)
            ElseIf Not (words(0).Is("CREATE") AndAlso words(1).Is("SCHEMA")) Then
                For Each statement As List(Of Token) In SqlEngine.Split(tokens)
                    m_Tables.Add(WithIdentity(statement))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' CREATE PROCEDURE name @p type [= default] [OUTPUT], ... AS [BEGIN] body [END]
    ''' </summary>
    Private Sub AddProcedure(ByVal words As List(Of Token))
        Dim proc As New ProcedureDefinition()
        Dim i As Integer = 3
        While words(i).IsPunct(".")
            i += 2
        End While
        proc.Name = SqlEngine.PlainName(words(i - 1).Text)
        Dim asAt As Integer = words.FindIndex(i, Function(t) t.Is("AS"))
        Dim declarations As List(Of Token) = words.Skip(i).Take(asAt - i).ToList()
        If declarations.Count > 0 AndAlso declarations(0).IsPunct("(") Then declarations = declarations.Skip(1).Take(declarations.Count - 2).ToList()
        For Each declaration As List(Of Token) In SqlEngine.SplitAtCommas(declarations)
            Dim param As New ParameterDefinition With {.Name = declaration(0).Text}
            param.IsOutput = declaration.Last().Is("OUTPUT") OrElse declaration.Last().Is("OUT")
            Dim assign As Integer = declaration.FindIndex(Function(t) t.IsPunct("="))
            If assign > 0 Then param.DefaultValue = declaration.Skip(assign + 1).Take(declaration.Count - assign - 1 - If(param.IsOutput, 1, 0)).ToList()
            proc.Parameters.Add(param)
        Next
        i = asAt
        Dim body As List(Of Token) = words.Skip(i + 1).ToList()
        If body.First().Is("BEGIN") AndAlso body.Last().Is("END") Then body = body.Skip(1).Take(body.Count - 2).ToList()
        proc.Body = SqlEngine.Split(body.SelectMany(Function(t) {t, New Token(TokenKind.Space, " ")}).ToList())
        Procedures(proc.Name) = proc
    End Sub

    ''' <summary>
    ''' A column "name int|bigint IDENTITY(1,1) ..." becomes SQLite's "name INTEGER PRIMARY KEY
    ''' AUTOINCREMENT".
    ''' </summary>
    Private Shared Function WithIdentity(ByVal statement As List(Of Token)) As List(Of Token)
        Dim t As List(Of Token) = statement.Where(Function(x) x.Kind <> TokenKind.Space).ToList()
        Dim at As Integer = t.FindIndex(Function(x) x.Is("IDENTITY"))
        If at < 0 Then Return statement
        Dim start As Integer = at
        While Not (t(start - 1).IsPunct(",") OrElse t(start - 1).IsPunct("("))
            start -= 1
        End While
        Dim finish As Integer = at
        Dim depth As Integer = 0
        While True
            If t(finish).IsPunct("(") Then depth += 1
            If t(finish).IsPunct(")") Then
                If depth = 0 Then Exit While
                depth -= 1
            End If
            If depth = 0 AndAlso t(finish).IsPunct(",") Then Exit While
            finish += 1
        End While
        Dim name As Token = t(start)
        t.RemoveRange(start, finish - start)
        t.Insert(start, New Token(TokenKind.Word, name.Text & " INTEGER PRIMARY KEY AUTOINCREMENT"))
        Return t.SelectMany(Function(x) {x, New Token(TokenKind.Space, " ")}).ToList()
    End Function

    ''' <summary>
    ''' Opens the catalog's file, creating its tables first when the file is new.
    ''' </summary>
    Public Function OpenCatalog(ByVal file As String) As SqliteConnection
        SyncLock m_CreateLock
            Dim isNew As Boolean = Not IO.File.Exists(file)
            ' WAL lets readers go on while a session's transaction writes; a writer waits up to
            ' ten seconds for another's transaction to end.
            Dim db As New SqliteConnection("Data Source=" & file & ";Journal Mode=Wal;Default Timeout=10;Pooling=False")
            db.Open()
            Dim engine As New SqlEngine(db, Me)
            If isNew Then
                Dim outcomes As New List(Of Outcome)
                engine.Run(m_Tables, SqlEngine.NewVariables(), outcomes)
            End If
            Return db
        End SyncLock
    End Function

End Class

End Namespace
