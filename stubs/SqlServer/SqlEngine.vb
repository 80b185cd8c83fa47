' STAND-IN for SQL Server (see Program.vb): part of its TDS listener over SQLite.
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

Namespace SqlServerStub

Friend Enum TokenKind
    Word
    Bracket
    Str
    Num
    Var
    Punct
    Space
End Enum

Friend Class Token
    Public Kind As TokenKind
    Public Text As String

    Public Sub New(ByVal kind As TokenKind, ByVal text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function [Is](ByVal word As String) As Boolean
        Return Kind = TokenKind.Word AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function IsPunct(ByVal text As String) As Boolean
        Return Kind = TokenKind.Punct AndAlso Me.Text = text
    End Function
End Class

''' <summary>
''' An error as SQL Server would report it.
''' </summary>
Friend Class SqlServerError
    Inherits Exception

    Public ReadOnly Number As Integer
    Public ReadOnly [Class] As Byte

    Public Sub New(ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Class = severity
    End Sub
End Class

Friend Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of TdsType)
    Public Rows As New List(Of Object())
End Class

''' <summary>
''' What one statement did: its DONE command code (SELECT 0xC1, INSERT 0xC3, DELETE 0xC4, UPDATE
''' 0xC5), its row count and, for a query, its rows.
''' </summary>
Friend Class Outcome
    Public Command As Integer
    Public RowCount As Long
    Public Result As ResultSet
End Class

Friend Class Argument
    Public Name As String
    Public Value As Object
    Public Type As TdsType
    Public IsOutput As Boolean
End Class

''' <summary>
''' Runs T-SQL on one session's SQLite connection. It reads the T-SQL as it stands and translates
''' only what SQLite lacks: schema prefixes (dbo., bt.), GETDATE(), @@ROWCOUNT, SCOPE_IDENTITY(),
''' TOP, DELETE without FROM, N'' literals and variable assignment; and it refuses an unbracketed
''' reserved word as SQL Server does.
''' </summary>
Friend Class SqlEngine

    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Shared ReadOnly SchemaPrefixes As String() = {"dbo", "bt"}
    ' Reserved in T-SQL but taken as names by SQLite.
    Private Shared ReadOnly ReservedWords As String() = {"KEY", "FILE", "PERCENT", "PLAN", "RULE", "USER"}

    Private ReadOnly m_Db As SqliteConnection
    Private ReadOnly m_Schema As Schema
    Private m_LastRowCount As Long

    Public Sub New(ByVal db As SqliteConnection, ByVal schema As Schema)
        m_Db = db
        m_Schema = schema
    End Sub

#Region "Tokens"

    Public Shared Function Tokenize(ByVal sql As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim start As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i))
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                i = sql.IndexOf("*/", i + 2)
                i = If(i < 0, sql.Length, i + 2)
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                start = i
                i += 1
                While i < sql.Length
                    If sql(i) = "'"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                            i += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    i += 1
                End While
                i += 1
                tokens.Add(New Token(TokenKind.Str, sql.Substring(start, Math.Min(i, sql.Length) - start)))
            ElseIf c = "["c OrElse c = """"c Then
                i = sql.IndexOf(If(c = "["c, "]"c, """"c), i + 1) + 1
                If i = 0 Then i = sql.Length
                tokens.Add(New Token(TokenKind.Bracket, sql.Substring(start, i - start)))
            ElseIf c = "@"c Then
                i += 1
                While i < sql.Length AndAlso (sql(i) = "@"c OrElse Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Var, sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) Then
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Num, sql.Substring(start, i - start)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c)
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
            Else
                i += 1
                If i < sql.Length AndAlso "<>!=|".IndexOf(c) >= 0 AndAlso "=>|".IndexOf(sql(i)) >= 0 Then i += 1
                tokens.Add(New Token(TokenKind.Punct, sql.Substring(start, i - start)))
            End If
        End While
        Return tokens
    End Function

    Private Shared Function Significant(ByVal tokens As List(Of Token)) As List(Of Token)
        Return tokens.Where(Function(t) t.Kind <> TokenKind.Space).ToList()
    End Function

    ''' <summary>
    ''' Splits a batch into statements at semicolons and where a new statement begins without one
    ''' (as in "DELETE ... SELECT @n = @@ROWCOUNT").
    ''' </summary>
    Public Shared Function Split(ByVal tokens As List(Of Token)) As List(Of List(Of Token))
        Dim statements As New List(Of List(Of Token))
        Dim current As New List(Of Token)
        Dim depth As Integer = 0
        Dim first As String = Nothing
        Dim previous As Token = Nothing
        For Each t As Token In tokens
            If t.IsPunct("(") Then depth += 1
            If t.IsPunct(")") Then depth -= 1
            If depth = 0 AndAlso t.IsPunct(";") Then
                If first IsNot Nothing Then statements.Add(current)
                current = New List(Of Token)
                first = Nothing
                previous = Nothing
                Continue For
            End If
            If depth = 0 AndAlso t.Kind = TokenKind.Word AndAlso first IsNot Nothing Then
                Dim word As String = t.Text.ToUpperInvariant()
                Dim startsNew As Boolean
                Select Case word
                    Case "INSERT", "DELETE", "DECLARE", "RETURN", "EXEC", "EXECUTE", "PRINT"
                        startsNew = previous Is Nothing OrElse Not previous.Is("ON")
                    Case "UPDATE"
                        startsNew = previous Is Nothing OrElse Not (previous.Is("ON") OrElse previous.Is("FOR"))
                    Case "SET"
                        startsNew = first <> "UPDATE"
                    Case "SELECT"
                        startsNew = first <> "INSERT" AndAlso Not (previous.Is("UNION") OrElse previous.Is("ALL") OrElse previous.Is("EXCEPT") OrElse previous.Is("INTERSECT"))
                End Select
                If startsNew Then
                    statements.Add(current)
                    current = New List(Of Token)
                    first = Nothing
                End If
            End If
            current.Add(t)
            If t.Kind <> TokenKind.Space Then
                If first Is Nothing Then first = t.Text.ToUpperInvariant()
                previous = t
            End If
        Next
        If first IsNot Nothing Then statements.Add(current)
        Return statements
    End Function

    ''' <summary>
    ''' The name without a dbo. or bt. prefix and brackets.
    ''' </summary>
    Public Shared Function PlainName(ByVal name As String) As String
        Dim parts As String() = name.Split("."c)
        Return parts(parts.Length - 1).Trim("["c, "]"c)
    End Function

    Private Shared Function Rebuild(ByVal tokens As IEnumerable(Of Token)) As String
        Dim text As New StringBuilder()
        For Each t As Token In tokens
            text.Append(t.Text)
        Next
        Return text.ToString()
    End Function

#End Region

#Region "Translation"

    ''' <summary>
    ''' The statement in SQLite's dialect.
    ''' </summary>
    Private Function Translate(ByVal statement As List(Of Token)) As String
        Dim t As List(Of Token) = Significant(statement)
        Dim i As Integer = 0
        While i < t.Count
            Dim tok As Token = t(i)
            If SchemaPrefixes.Any(Function(p) tok.Is(p)) AndAlso i + 1 < t.Count AndAlso t(i + 1).IsPunct(".") Then
                t.RemoveRange(i, 2)
                Continue While
            End If
            If i + 2 < t.Count AndAlso t(i + 1).IsPunct("(") AndAlso t(i + 2).IsPunct(")") Then
                If tok.Is("GETDATE") OrElse tok.Is("SYSDATETIME") Then
                    t(i) = New Token(TokenKind.Word, "strftime('%Y-%m-%d %H:%M:%f','now','localtime')")
                    t.RemoveRange(i + 1, 2)
                ElseIf tok.Is("SCOPE_IDENTITY") Then
                    t(i) = New Token(TokenKind.Word, "last_insert_rowid()")
                    t.RemoveRange(i + 1, 2)
                End If
            End If
            If tok.Kind = TokenKind.Var AndAlso tok.Text.StartsWith("@@") Then
                Select Case tok.Text.ToUpperInvariant()
                    Case "@@ROWCOUNT" : t(i) = New Token(TokenKind.Num, m_LastRowCount.ToString(CultureInfo.InvariantCulture))
                    Case "@@IDENTITY" : t(i) = New Token(TokenKind.Word, "last_insert_rowid()")
                End Select
            End If
            If tok.Is("ISNULL") Then t(i) = New Token(TokenKind.Word, "ifnull")
            If tok.Is("LEN") Then t(i) = New Token(TokenKind.Word, "length")
            If tok.Kind = TokenKind.Word AndAlso ReservedWords.Any(Function(w) tok.Is(w)) AndAlso Not (i > 0 AndAlso (t(i - 1).Is("PRIMARY") OrElse t(i - 1).Is("FOREIGN"))) Then
                Throw New SqlServerError(156, String.Format("Incorrect syntax near the keyword '{0}'.", tok.Text), 15)
            End If
            i += 1
        End While

        If t(0).Is("SELECT") Then
            Dim topAt As Integer = If(t.Count > 1 AndAlso t(1).Is("DISTINCT"), 2, 1)
            If topAt < t.Count AndAlso t(topAt).Is("TOP") Then
                Dim count As List(Of Token) = TakeTopCount(t, topAt)
                Return Join(t) & " LIMIT " & Join(count)
            End If
        ElseIf t(0).Is("DELETE") Then
            Dim count As List(Of Token) = Nothing
            If t(1).Is("TOP") Then count = TakeTopCount(t, 1)
            If Not t(1).Is("FROM") Then t.Insert(1, New Token(TokenKind.Word, "FROM"))
            If count IsNot Nothing Then
                Dim table As String = t(2).Text
                Dim rest As String = Join(t.Skip(3))
                Return String.Format("DELETE FROM {0} WHERE rowid IN (SELECT rowid FROM {0} {1} LIMIT {2})", table, rest, Join(count))
            End If
        End If
        Return Join(t)
    End Function

    ''' <summary>
    ''' Removes TOP n or TOP (n) at position at and gives n.
    ''' </summary>
    Private Shared Function TakeTopCount(ByVal t As List(Of Token), ByVal at As Integer) As List(Of Token)
        Dim count As New List(Of Token)
        Dim last As Integer = at + 1
        If t(last).IsPunct("(") Then
            Dim depth As Integer = 0
            Do
                If t(last).IsPunct("(") Then depth += 1
                If t(last).IsPunct(")") Then depth -= 1
                count.Add(t(last))
                last += 1
            Loop While depth > 0
        Else
            count.Add(t(last))
            last += 1
        End If
        t.RemoveRange(at, last - at)
        Return count
    End Function

    Private Shared Function Join(ByVal tokens As IEnumerable(Of Token)) As String
        Return String.Join(" ", tokens.Select(Function(x) x.Text))
    End Function

#End Region

#Region "Execution"

    Private Shared Function ToSqlite(ByVal value As Object) As Object
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return DBNull.Value
        If TypeOf value Is Date Then Return CDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        ' Decimal values go to SQLite as Double, so they lose the exact precision SQL Server
        ' keeps. Dates are passed as text in DateFormat, and Booleans as 1 or 0.
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function

    Private Function Command(ByVal sql As String, ByVal variables As Dictionary(Of String, Object)) As SqliteCommand
        Dim cmd As SqliteCommand = m_Db.CreateCommand()
        cmd.CommandText = sql
        For Each name As String In Tokenize(sql).Where(Function(t) t.Kind = TokenKind.Var).Select(Function(t) t.Text).Distinct()
            If Not variables.ContainsKey(name) Then Throw New SqlServerError(137, String.Format("Must declare the scalar variable ""{0}"".", name), 15)
            cmd.Parameters.Add(New SqliteParameter(name, ToSqlite(variables(name))))
        Next
        Return cmd
    End Function

    Private Function Query(ByVal sql As String, ByVal variables As Dictionary(Of String, Object)) As ResultSet
        Dim result As New ResultSet()
        Dim declared As New List(Of String)
        Using cmd As SqliteCommand = Command(sql, variables)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                For c As Integer = 0 To reader.FieldCount - 1
                    result.Names.Add(reader.GetName(c))
                    declared.Add(reader.GetDataTypeName(c))
                Next
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    result.Rows.Add(row)
                End While
            End Using
        End Using
        For c As Integer = 0 To declared.Count - 1
            Dim index As Integer = c
            Dim sample As Object = result.Rows.Select(Function(r) r(index)).FirstOrDefault(Function(v) Not Convert.IsDBNull(v))
            result.Types.Add(TdsType.ForColumn(declared(c), sample))
        Next
        Return result
    End Function

    Private Function Scalar(ByVal expression As IEnumerable(Of Token), ByVal variables As Dictionary(Of String, Object)) As Object
        Dim tokens As New List(Of Token) From {New Token(TokenKind.Word, "SELECT"), New Token(TokenKind.Space, " ")}
        tokens.AddRange(expression)
        Dim result As ResultSet = Query(Translate(tokens), variables)
        Return If(result.Rows.Count > 0, result.Rows(0)(0), DBNull.Value)
    End Function

    Public Shared Function NewVariables() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Runs the statements in order with the given variables; an error stops the run and is
    ''' thrown with the outcomes so far in outcomes.
    ''' </summary>
    Public Sub Run(ByVal statements As List(Of List(Of Token)), ByVal variables As Dictionary(Of String, Object), ByVal outcomes As List(Of Outcome))
        For Each statement As List(Of Token) In statements
            Dim t As List(Of Token) = Significant(statement)
            ' RETURN stops this batch or procedure body, and any value after it is dropped, so a
            ' caller gets no return status as it would from SQL Server.
            If t(0).Is("RETURN") Then Exit For
            Try
                Dim done As Outcome = RunOne(t, statement, variables, outcomes)
                If done IsNot Nothing Then
                    ' Only statements that give an outcome set the count that @@ROWCOUNT is later
                    ' replaced with. SET, DECLARE, PRINT and EXEC leave it unchanged, whereas SQL
                    ' Server sets @@ROWCOUNT to 1 after a simple variable assignment and to 0
                    ' after PRINT.
                    m_LastRowCount = done.RowCount
                    outcomes.Add(done)
                End If
            Catch ex As SqliteException
                Throw Translated(ex)
            End Try
        Next
    End Sub

    Private Function RunOne(ByVal t As List(Of Token), ByVal statement As List(Of Token), ByVal variables As Dictionary(Of String, Object), ByVal outcomes As List(Of Outcome)) As Outcome
        Select Case t(0).Text.ToUpperInvariant()
            ' Only "SET @var = expression" is carried out. Any other SET, such as a session
            ' option, is accepted and ignored, whereas SQL Server would apply it.
            Case "SET"
                If t.Count > 2 AndAlso t(1).Kind = TokenKind.Var AndAlso t(2).IsPunct("=") Then
                    variables(t(1).Text) = Scalar(t.Skip(3), variables)
                End If
                Return Nothing
            ' PRINT sends no message to the client, unlike SQL Server. BEGIN and END are skipped,
            ' and IF, WHILE and other control-flow keywords are not run: they end in the syntax
            ' error below or are looked up as a procedure name.
            Case "PRINT", "BEGIN", "END"
                Return Nothing
            Case "DECLARE"
                For Each declaration As List(Of Token) In SplitAtCommas(t.Skip(1).ToList())
                    Dim assign As Integer = declaration.FindIndex(Function(x) x.IsPunct("="))
                    ' The declared type is ignored, so the variable holds whatever value the
                    ' expression gave. SQL Server would convert that value to the declared type,
                    ' for example '5' to 5 for an int.
                    variables(declaration(0).Text) = If(assign > 0, Scalar(declaration.Skip(assign + 1), variables), DBNull.Value)
                Next
                Return Nothing
            Case "EXEC", "EXECUTE"
                Return CallFromBatch(t.Skip(1).ToList(), variables, outcomes)
            Case "SELECT"
                If t.Count > 2 AndAlso t(1).Kind = TokenKind.Var AndAlso t(2).IsPunct("=") Then Return AssignFromSelect(t, variables)
                Dim result As ResultSet = Query(Translate(statement), variables)
                Return New Outcome With {.Command = &HC1, .RowCount = result.Rows.Count, .Result = result}
            Case "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER"
                Using cmd As SqliteCommand = Command(Translate(statement), variables)
                    Dim count As Integer = cmd.ExecuteNonQuery()
                    Dim code As Integer = If(t(0).Is("INSERT"), &HC3, If(t(0).Is("DELETE"), &HC4, If(t(0).Is("UPDATE"), &HC5, 0)))
                    Return New Outcome With {.Command = code, .RowCount = count}
                End Using
        End Select
        If t(0).Kind = TokenKind.Word AndAlso outcomes.Count = 0 Then Return CallFromBatch(t, variables, outcomes)
        Throw New SqlServerError(102, String.Format("Incorrect syntax near '{0}'.", t(0).Text), 15)
    End Function

    ''' <summary>
    ''' SELECT @a = x, @b = y [FROM ...]: the values of the last row go into the variables.
    ''' </summary>
    Private Function AssignFromSelect(ByVal t As List(Of Token), ByVal variables As Dictionary(Of String, Object)) As Outcome
        Dim fromAt As Integer = t.Count
        Dim depth As Integer = 0
        For k As Integer = 1 To t.Count - 1
            If t(k).IsPunct("(") Then depth += 1
            If t(k).IsPunct(")") Then depth -= 1
            If depth = 0 AndAlso t(k).Is("FROM") Then
                fromAt = k
                Exit For
            End If
        Next
        Dim targets As New List(Of String)
        Dim selectList As New List(Of Token) From {New Token(TokenKind.Word, "SELECT")}
        For Each item As List(Of Token) In SplitAtCommas(t.Skip(1).Take(fromAt - 1).ToList())
            If selectList.Count > 1 Then selectList.Add(New Token(TokenKind.Punct, ","))
            targets.Add(item(0).Text)
            selectList.AddRange(item.Skip(2))
        Next
        selectList.AddRange(t.Skip(fromAt))
        Dim result As ResultSet = Query(Translate(selectList), variables)
        If result.Rows.Count > 0 Then
            For k As Integer = 0 To targets.Count - 1
                variables(targets(k)) = result.Rows(result.Rows.Count - 1)(k)
            Next
        End If
        Return New Outcome With {.Command = &HC1, .RowCount = result.Rows.Count}
    End Function

    Friend Shared Function SplitAtCommas(ByVal t As List(Of Token)) As List(Of List(Of Token))
        Dim parts As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim depth As Integer = 0
        For Each x As Token In t
            If x.IsPunct("(") Then depth += 1
            If x.IsPunct(")") Then depth -= 1
            If depth = 0 AndAlso x.IsPunct(",") Then
                parts.Add(New List(Of Token))
            Else
                parts(parts.Count - 1).Add(x)
            End If
        Next
        Return parts.Where(Function(p) p.Count > 0).ToList()
    End Function

    ''' <summary>
    ''' EXEC name [@p = value | value, ...], or a batch that begins with a procedure's name.
    ''' </summary>
    Private Function CallFromBatch(ByVal t As List(Of Token), ByVal variables As Dictionary(Of String, Object), ByVal outcomes As List(Of Outcome)) As Outcome
        Dim nameEnd As Integer = 1
        While nameEnd + 1 < t.Count AndAlso t(nameEnd).IsPunct(".")
            nameEnd += 2
        End While
        Dim args As New List(Of Argument)
        For Each item As List(Of Token) In SplitAtCommas(t.Skip(nameEnd).ToList())
            Dim named As Boolean = item.Count > 2 AndAlso item(0).Kind = TokenKind.Var AndAlso item(1).IsPunct("=")
            Dim isOutput As Boolean = item(item.Count - 1).Is("OUTPUT") OrElse item(item.Count - 1).Is("OUT")
            Dim valueTokens = item.Skip(If(named, 2, 0)).Take(item.Count - If(named, 2, 0) - If(isOutput, 1, 0))
            args.Add(New Argument With {.Name = If(named, item(0).Text, ""), .Value = Scalar(valueTokens, variables)})
        Next
        ' The parameter values that RunProcedure gives back are discarded here. So in a batch,
        ' EXEC proc @x = @v OUTPUT leaves @v unchanged, whereas SQL Server would copy the output
        ' value into it.
        RunProcedure(Rebuild(t.Take(nameEnd)), args, outcomes)
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs a procedure of the schema with its parameters bound; gives the final values of its
    ''' parameters.
    ''' </summary>
    Public Function RunProcedure(ByVal name As String, ByVal args As List(Of Argument), ByVal outcomes As List(Of Outcome)) As Dictionary(Of String, Object)
        Dim proc As ProcedureDefinition = Nothing
        If Not m_Schema.Procedures.TryGetValue(PlainName(name), proc) Then
            Throw New SqlServerError(2812, String.Format("Could not find stored procedure '{0}'.", name))
        End If
        Dim variables As Dictionary(Of String, Object) = NewVariables()
        Dim positional As Queue(Of Argument) = New Queue(Of Argument)(args.Where(Function(a) String.IsNullOrEmpty(a.Name)))
        For Each arg As Argument In args.Where(Function(a) Not String.IsNullOrEmpty(a.Name))
            If Not proc.Parameters.Any(Function(p) String.Equals(p.Name, arg.Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlServerError(8145, String.Format("{0} is not a parameter for procedure {1}.", arg.Name, proc.Name))
            End If
        Next
        For Each param As ParameterDefinition In proc.Parameters
            Dim arg As Argument = args.FirstOrDefault(Function(a) String.Equals(a.Name, param.Name, StringComparison.OrdinalIgnoreCase))
            If arg Is Nothing AndAlso positional.Count > 0 Then arg = positional.Dequeue()
            If arg IsNot Nothing Then
                variables(param.Name) = arg.Value
            ElseIf param.DefaultValue IsNot Nothing Then
                variables(param.Name) = Scalar(param.DefaultValue, variables)
            Else
                Throw New SqlServerError(201, String.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", proc.Name, param.Name))
            End If
        Next
        Run(proc.Body, variables, outcomes)
        Return variables
    End Function

    ''' <summary>
    ''' Errors are mapped by matching SQLite's message text. The message keeps SQLite's wording
    ''' instead of SQL Server's, and any unmatched error becomes number 50000 at severity 16.
    ''' </summary>
    Private Shared Function Translated(ByVal ex As SqliteException) As SqlServerError
        Dim message As String = ex.Message
        If message.Contains("no such table") Then Return New SqlServerError(208, "Invalid object name: " & message)
        If message.Contains("no such column") Then Return New SqlServerError(207, "Invalid column name: " & message)
        If message.Contains("syntax error") Then Return New SqlServerError(102, "Incorrect syntax: " & message, 15)
        If message.Contains("UNIQUE constraint") Then Return New SqlServerError(2627, "Violation of PRIMARY KEY or UNIQUE constraint: " & message, 14)
        If message.Contains("NOT NULL constraint") Then Return New SqlServerError(515, "Cannot insert the value NULL: " & message)
        Return New SqlServerError(50000, message)
    End Function

    Public Sub ExecuteDirect(ByVal sql As String)
        Using cmd As SqliteCommand = m_Db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

End Class

End Namespace
