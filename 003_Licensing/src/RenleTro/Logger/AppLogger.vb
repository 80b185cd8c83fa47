Namespace RenleTro.Logger

''' <summary>
''' Severity of a log line; names that mean the same share a value.
''' </summary>
Public Enum LogLevel
    Verbose = 0
    Debug = 1
    Why = 2
    Information = 3
    Info = 3
    Notice = 4
    [Default] = 4
    Warning = 5
    Warn = 5
    Oops = 6
    [Error] = 7
    Err = 7
    TechnicalError = 7
    Exception = 8
    Critical = 9
    Fatal = 10
End Enum

''' <summary>
''' Writes log lines to standard error. LogMsg drops lines below Threshold; LogMsgUncond never
''' does. Exceptions among the arguments are appended, and logging never throws.
''' </summary>
Public Class AppLogger

    Public Shared Threshold As LogLevel = LogLevel.Information

    Private Shared ReadOnly SyncRoot As New Object

    Public Shared Function WillLog(ByVal Level As LogLevel) As Boolean
        Return Level >= Threshold
    End Function

    Public Shared Sub LogMsg(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args As Object())
        If WillLog(Level) Then Write(Level, Format, Args)
    End Sub

    Public Shared Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args As Object())
        Write(Level, Format, Args)
    End Sub

    Private Shared Sub Write(ByVal Level As LogLevel, ByVal Format As String, ByVal Args As Object())
        Try
            Dim Text As String
            Try
                Text = String.Format(If(Format, ""), Args)
            Catch ex As FormatException
                Text = If(Format, "") & " " & String.Join(" ", Args)
            End Try
            For Each Arg As Object In Args
                If TypeOf Arg Is System.Exception Then Text &= " " & CType(Arg, System.Exception).Message
            Next
            SyncLock SyncRoot
                Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", DateTime.Now, Level, Text)
            End SyncLock
        Catch
        End Try
    End Sub

End Class

End Namespace
