' Runs a background thread that periodically deletes old rows from the ObservationLog table in
' batches. The thread waits on three handles: shutdown, a config-reload signal and a purge signal.
' A one-shot timer sets the purge signal, so each purge runs on the manager thread rather than on
' the timer's thread. The first purge runs one minute after start, and each later purge is
' scheduled for the next 03:00. On shutdown, the thread waits until any purge in progress has
' signalled that it is done.
Imports RenleTro.Data
Imports RenleTro.Logger
Imports System.Threading
Imports System.Timers
Imports System.Data.SqlClient
Imports RenroVo.Mivivio.Core

Namespace RenroVo.Mivivio.Core

    Public Class DBPurgeManager
        Inherits RenleTro.Threading.ThreadManager

        Private PurgeTimer As System.Timers.Timer

        Private IsPurging As Boolean = False

        Private PurgeDoneSignal As ManualResetEvent
        Private ReloadConfigSignal As AutoResetEvent = New AutoResetEvent(False)
        Private PurgeSignal As AutoResetEvent = New AutoResetEvent(False)

        Private PurgeTables As SortedList(Of String, Integer) = New SortedList(Of String, Integer)

        Public Overrides ReadOnly Property Name As String
            Get
                Return "DBPurge"
            End Get
        End Property

        Protected Overrides Sub ThreadMain()
            InitManager()

            Dim SignalArray(2) As WaitHandle
            Dim Idx As Integer = WaitHandle.WaitTimeout

            SignalArray(0) = Me.ShutdownEvent
            SignalArray(1) = Me.ReloadConfigSignal
            SignalArray(2) = Me.PurgeSignal

            ' Case 0 loops back so that the shutdown check at the top ends the loop. Only one
            ' purge or reload runs at a time because all of them share this thread.
            Do
                If (Me.ShutdownEvent.WaitOne(0, False) = True) Then
                    Exit Do
                End If
                Idx = WaitHandle.WaitAny(SignalArray)
                Select Case Idx
                    Case 0
                        Continue Do
                    Case 1
                        Call LoadPurgeTables()
                    Case 2
                        Call RunPurge()
                End Select
            Loop
            ShutdownManager()
        End Sub

        Protected Sub InitManager()
            AppLogger.LogMsgUncond(LogLevel.Default, "DBPurgeManager - Init Enter")

            ' This runs before the timer is started, so the first purge already sees the
            ' configured tables.
            Call LoadPurgeTables()

            ' The event starts signalled, so a shutdown before any purge does not block.
            PurgeDoneSignal = New ManualResetEvent(True)

            PurgeTimer = New System.Timers.Timer(60000)
            ' AutoReset is off, so the timer fires once. RunPurge re-arms it with a new interval
            ' after each run.
            PurgeTimer.AutoReset = False
            AddHandler PurgeTimer.Elapsed, AddressOf PurgeTimer_Elapsed

            PurgeTimer.Enabled = True
        End Sub

        Protected Sub ShutdownManager()

            AppLogger.LogMsgUncond(LogLevel.Default, "DBPurgeManager - Shutdown Enter")

            PurgeDoneSignal.WaitOne()
        End Sub

        Private Sub LoadPurgeTables()
            PurgeTables.Clear()
            ' A retention of 30 days or fewer leaves the list empty. The purge then deletes
            ' nothing but still reschedules itself.
            If (App.Configuration.ObservationLogPurgeDays > 30) Then
                PurgeTables.Add("ObservationLog", App.Configuration.ObservationLogPurgeDays)
            End If
        End Sub

        Private Sub RunPurge()

            If (Not IsPurging) Then
                PurgeDoneSignal.Reset()
                IsPurging = True
                Using oConn = New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                    ' PurgeTable closes the shared connection when it finishes, and the next call
                    ' opens it again because its state is Closed.
                    For Each Row In PurgeTables
                        DBPurgeManager.PurgeTable(oConn, PurgeSql, 1000, Now.AddDays(-Row.Value))
                    Next
                End Using
                Dim NextRunTime = System.DateTime.Now
                ' If it is 03:00 or later, the next run is tomorrow at 03:00; otherwise it is
                ' today at 03:00. For example, at 14:20 the interval is about 12h40m, and at 01:00
                ' it is 2h.
                If (System.DateTime.Now.TimeOfDay.CompareTo(New TimeSpan(3, 0, 0)) >= 0) Then
                    NextRunTime = System.DateTime.Now.AddDays(1).Date.AddHours(3)

                Else
                    NextRunTime = System.DateTime.Now.Date.AddHours(3)
                End If


                PurgeTimer.Interval = NextRunTime.Subtract(DateTime.Now).TotalMilliseconds
                PurgeTimer.Enabled = True
                PurgeDoneSignal.Set()
                IsPurging = False
            End If
        End Sub

        ''' <summary>
        ''' This handler only sets the signal, which moves the purge work onto the manager thread.
        ''' </summary>
        Private Sub PurgeTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
            PurgeSignal.Set()
        End Sub
        Private Const PurgeSql As String = "DELETE TOP (@batch) ObservationLog WHERE ObservationTime < @purgeDate SELECT @rowCnt=@@ROWCOUNT"
        Public Shared Function PurgeTable(Source As IDbConnection, DeleteSqlCmd As String, BatchCount As Integer, PurgeDate As Date) As Boolean


            Dim Purged As Boolean = False
            Try
                If (Source.State = ConnectionState.Closed) Then
                    Source.Open()
                End If
                Dim oCmd As IDbCommand = Source.CreateCommand()

                oCmd.CommandText = DeleteSqlCmd

                Dim batchCountParam As IDbDataParameter = oCmd.CreateParameter()
                batchCountParam.ParameterName = "batch"
                batchCountParam.Value = BatchCount
                Dim purgeParam As IDbDataParameter = oCmd.CreateParameter()
                purgeParam.ParameterName = "purgeDate"
                purgeParam.DbType = System.Data.DbType.DateTime
                purgeParam.Value = PurgeDate
                Dim rowCntParam As IDbDataParameter = oCmd.CreateParameter()
                rowCntParam.ParameterName = "rowCnt"
                rowCntParam.Direction = System.Data.ParameterDirection.Output
                rowCntParam.Value = BatchCount
                oCmd.Parameters.Add(batchCountParam)
                oCmd.Parameters.Add(purgeParam)
                oCmd.Parameters.Add(rowCntParam)

                Dim delCount As Integer = BatchCount

                Dim oTx As IDbTransaction = Source.BeginTransaction()
                Try
                    oCmd.Transaction = oTx
                    ' The loop repeats while a full batch was deleted. With 2,500 old rows and a
                    ' batch of 1,000, the counts are 1000, 1000, 500, and the loop stops. With
                    ' exactly 2,000 rows, a third pass deletes 0 and ends the loop.
                    While BatchCount = delCount
                        oCmd.ExecuteNonQuery()
                        ' The row count is read from the output parameter, with 0 passed as the
                        ' fallback value.
                        delCount = SqlConnectionManager.GetIntegerValue(CType(oCmd.Parameters("rowCnt"), System.Data.IDbDataParameter).Value, 0)
                    End While
                    ' All batches commit together in one transaction. Any failure rolls back every
                    ' batch, and the function returns False.
                    oTx.Commit()

                    Purged = True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "DBPurgeManager.PurgeTable", ex)
                    Try
                        oTx.Rollback()
                    Catch ex2 As Exception
                        AppLogger.LogMsg(LogLevel.Error, "DBPurgeManager.PurgeTable", ex2)
                    End Try
                End Try

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "DBPurgeManager.PurgeTable", ex)
            Finally
                ' The connection is closed whether the purge succeeded or failed.
                Source.Close()
            End Try
            Return Purged
        End Function
    End Class
End Namespace
