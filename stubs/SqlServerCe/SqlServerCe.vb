' STAND-IN for SQL Server Compact's ADO.NET provider: the members the local observation store
' calls, handed on to SQLite through Mono.Data.Sqlite. The .sdf file is a SQLite file. What SQLite
' lacks of SQL Compact's dialect is translated: TOP n, IDENTITY columns and
' information_schema.tables.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

''' <summary>
''' In SQL Compact an existing file raises SqlCeException; this stub throws
''' InvalidOperationException instead, so code that catches SqlCeException will not catch it here.
''' </summary>
Public Class SqlCeEngine
    Implements IDisposable

    Private ReadOnly m_ConnectionString As String

    Public Sub New(ByVal connectionString As String)
        m_ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' Creates the empty database file; an existing one is an error, as in SQL Compact.
    ''' </summary>
    Public Sub CreateDatabase()
        Dim file As String = New SqliteConnectionStringBuilder(m_ConnectionString).DataSource
        If IO.File.Exists(file) Then Throw New InvalidOperationException("The database file already exists: " & file)
        SqliteConnection.CreateFile(file)
    End Sub

    ''' <summary>
    ''' The engine holds nothing open between calls.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SqlCeConnection
    Implements IDisposable

    Friend ReadOnly Inner As SqliteConnection

    Public Sub New(ByVal connectionString As String)
        Inner = New SqliteConnection(connectionString)
    End Sub

    Public ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Sub Open()
        Inner.Open()
    End Sub

    Public Sub Close()
        Inner.Close()
    End Sub

    Public Function CreateCommand() As SqlCeCommand
        Return New SqlCeCommand With {.Connection = Me}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

Public Class SqlCeCommand
    Implements IDisposable

    Public Property CommandText As String
    Public Property Connection As SqlCeConnection

    ''' <summary>
    ''' The command text in SQLite's dialect.
    ''' </summary>
    Private Function Translated() As SqliteCommand
        Dim sql As String = CommandText
        ' Only a TOP at the very start of the text is rewritten into a LIMIT added at the end. SQL
        ' Compact accepts TOP elsewhere too, for example in subqueries, and such text reaches
        ' SQLite unchanged. 'SELECT TOP (5) Name FROM T ORDER BY Id' becomes 'SELECT  Name FROM T
        ' ORDER BY Id LIMIT 5'.
        Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
        If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        sql = Regex.Replace(sql, "information_schema\.tables", "(SELECT name AS table_name FROM sqlite_master WHERE type = 'table')", RegexOptions.IgnoreCase)
        ' The seed and increment of IDENTITY(seed, increment) are dropped, and SQLite's
        ' AUTOINCREMENT counts from 1 by 1. SQL Compact would honour both values.
        sql = Regex.Replace(sql, "(\w+)\s+(?:int|bigint)\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(?:\s+NOT\s+NULL)?(?:\s+PRIMARY\s+KEY)?", "$1 INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        Dim command As SqliteCommand = Connection.Inner.CreateCommand()
        command.CommandText = sql
        Return command
    End Function

    Public Function ExecuteNonQuery() As Integer
        Using command As SqliteCommand = Translated()
            Return command.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteScalar() As Object
        Using command As SqliteCommand = Translated()
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Function ExecuteReader() As SqlCeDataReader
        Return New SqlCeDataReader(Translated().ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' The rows of a query, read through SQLite's reader.
''' </summary>
Public Class SqlCeDataReader
    Inherits DbDataReader

    Private ReadOnly m_Inner As SqliteDataReader

    Friend Sub New(ByVal inner As SqliteDataReader)
        m_Inner = inner
    End Sub

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return m_Inner(name)
        End Get
    End Property
    Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
        Get
            Return m_Inner(ordinal)
        End Get
    End Property
    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return m_Inner.Depth
        End Get
    End Property
    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return m_Inner.FieldCount
        End Get
    End Property
    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return m_Inner.HasRows
        End Get
    End Property
    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return m_Inner.IsClosed
        End Get
    End Property
    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return m_Inner.RecordsAffected
        End Get
    End Property
    Public Overrides Function Read() As Boolean
        Return m_Inner.Read()
    End Function
    Public Overrides Function NextResult() As Boolean
        Return m_Inner.NextResult()
    End Function
    Public Overrides Sub Close()
        m_Inner.Close()
    End Sub
    Public Overrides Function GetName(ByVal ordinal As Integer) As String
        Return m_Inner.GetName(ordinal)
    End Function
    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return m_Inner.GetOrdinal(name)
    End Function
    Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
        Return m_Inner.GetDataTypeName(ordinal)
    End Function
    Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
        Return m_Inner.GetFieldType(ordinal)
    End Function
    Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
        Return m_Inner.GetValue(ordinal)
    End Function
    Public Overrides Function GetValues(ByVal values As Object()) As Integer
        Return m_Inner.GetValues(values)
    End Function
    Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
        Return m_Inner.IsDBNull(ordinal)
    End Function
    Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
        Return m_Inner.GetBoolean(ordinal)
    End Function
    Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
        Return m_Inner.GetByte(ordinal)
    End Function
    Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Byte(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return m_Inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function
    Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
        Return m_Inner.GetChar(ordinal)
    End Function
    Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Char(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return m_Inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function
    Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
        Return m_Inner.GetDateTime(ordinal)
    End Function
    Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
        Return m_Inner.GetDecimal(ordinal)
    End Function
    Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
        Return m_Inner.GetDouble(ordinal)
    End Function
    Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
        Return m_Inner.GetFloat(ordinal)
    End Function
    Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
        Return m_Inner.GetGuid(ordinal)
    End Function
    Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
        Return m_Inner.GetInt16(ordinal)
    End Function
    Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
        Return m_Inner.GetInt32(ordinal)
    End Function
    Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
        Return m_Inner.GetInt64(ordinal)
    End Function
    Public Overrides Function GetString(ByVal ordinal As Integer) As String
        Return m_Inner.GetString(ordinal)
    End Function
    Public Overrides Function GetEnumerator() As IEnumerator
        Return m_Inner.GetEnumerator()
    End Function
End Class

End Namespace
