Imports System.Data.SqlServerCe

Namespace RenleTro.Data

''' <summary>
''' One open connection to a SQL Server Compact file and the plain SQL run on it. The value
''' readers and AsValueString come from SqlConnectionManager.
''' </summary>
Public Class SqlCeConnectionManager
    Inherits SqlConnectionManager

    ''' <summary>
    ''' The layout of the date literals AsValueString writes.
    ''' </summary>
    Public Shared ReadOnly K_DATE_FORMAT_UTC As String = "yyyy-MM-dd HH:mm:ss"

    Private m_Connection As SqlCeConnection

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return m_Connection IsNot Nothing AndAlso m_Connection.State = ConnectionState.Open
        End Get
    End Property

    Public Function OpenDatabase(ByVal connectionString As String) As Boolean
        CloseDatabase()
        m_Connection = New SqlCeConnection(connectionString)
        m_Connection.Open()
        Return IsOpen
    End Function

    Public Sub CloseDatabase()
        If m_Connection IsNot Nothing Then m_Connection.Close()
        m_Connection = Nothing
    End Sub

    Private Function Command(ByVal sql As String) As SqlCeCommand
        Dim cmd As SqlCeCommand = m_Connection.CreateCommand()
        cmd.CommandText = sql
        Return cmd
    End Function

    Public Function ExecuteQuery(ByVal sql As String) As SqlCeDataReader
        Return Command(sql).ExecuteReader()
    End Function

    Public Function ExecuteNonQuery(ByVal sql As String) As Integer
        Return Command(sql).ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' The first column of the first row as an Integer; 0 when there is none.
    ''' </summary>
    Public Function ExecuteSingleIntegerQuery(ByVal sql As String) As Integer
        Return GetIntegerValue(Command(sql).ExecuteScalar(), 0)
    End Function

    ''' <summary>
    ''' The count a SELECT COUNT(*) query gives.
    ''' </summary>
    Public Function ExecuteCountQuery(ByVal sql As String) As Integer
        Return ExecuteSingleIntegerQuery(sql)
    End Function

End Class

End Namespace
