Imports RenleTro.Watchtower
Imports RenleTro.Logger
Imports RenleTro.RenroVo.Mivivio.Core
Imports System.ServiceModel
Imports System.Web.Services
Imports System.ServiceModel.Discovery
Imports System.Data.SqlClient
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.Classes
Imports Westwind.Utilities
Imports System.Runtime.CompilerServices

Namespace RenroVo.Mivivio.Core

Partial Public Class RenroVoCoreService
    Implements ICoreService

#Region " TableMaster "

    ''' <summary>
    ''' Inserts pTableMaster inside a transaction named after the operation, but only after the
    ''' station token check passes. It commits only when InsertTableMaster returns True and rolls
    ''' back otherwise. CurrentTime is stamped on every return, including failures.
    ''' </summary>
    Public Function InternalTableMaster_Insert(ByVal AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse Implements ICoreService.InternalTableMaster_Insert
        'common initialization for a transaction
        Dim sw As Stopwatch = Stopwatch.StartNew
        ' The client address is used only to tag the timing log entry.
        Dim tid As String = GetClientAddress()

        ' The response starts as InternalError so that any path that neither sets nor clears the
        ' error, such as a Nothing station, still reports failure.
        Dim ret As New CoreResponse(ErrorCode.InternalError, CoreConstants.UnknownErrMsg)
        Dim sm As StationMaster = Nothing

        ' This starts True, so the insert step always runs. Afterwards it holds the step's result
        ' and selects commit or rollback.
        Dim successful As Boolean = True

        'create the Sql connection
        Using dbcn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            ' Whatever OpenConnection reports here is not put in the response; callers see only
            ' CantConnect.
            Dim connErr As String = ""

            'open the database connection           
            If OpenConnection(dbcn, connErr) = True Then
                Dim dbcmd As SqlCommand = dbcn.CreateCommand

                'verify the authentication token and get the module
                sm = FetchStation(dbcn, AuthToken)
                ' When FetchStation returns Nothing, no event is raised and no transaction begins.
                ' The response keeps the InternalError it was constructed with.
                If sm Is Nothing Then
                    'do not set the error. If it is already set then the result of database utility is desired.
                Else
                    'verify there is no error with the authentication check
                    If sm.IsError = True Then
                        'internal error search procedure failure
                        ret.SetError(sm.ErrCode, sm.ErrMsg)
                    Else
                        'raise an informative event
                        RaiseEvent ClientTransactionReceived(sm, CoreConstants.GlxTrk.Operations.InternalTableMaster_Insert)
                        'begin transaction
                        Dim dbtrans As SqlTransaction = dbcn.BeginTransaction(CoreConstants.GlxTrk.Operations.InternalTableMaster_Insert)
                        ' The command must carry the transaction. SqlClient refuses to run a
                        ' command on a connection that has a pending local transaction unless the
                        ' command is enlisted in it.
                        dbcmd.Transaction = dbtrans
                        'valid authentication, begin processing

                        If successful Then
                            ret.ClearError()
                            AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.Db.CallToDbUtil)
                            ' The Boolean result of this step alone decides between commit and
                            ' rollback below.
                            successful = InsertTableMaster(dbcmd, pTableMaster, ret.ErrMsg)
                        End If
                        If successful Then
                            'successful, commit the transaction
                            Try
                                ' If Commit throws, the response reports it and a rollback is
                                ' attempted. Neither failure is rethrown to the caller.
                                dbtrans.Commit()
                                ret.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, CoreConstants.GlxTrk.Db.UnableToCommitTrans, ex.Message)
                                ret.SetError(ErrorCode.InternalError, ex.Message)
                                Try
                                    successful = False
                                    dbtrans.Rollback()
                                Catch exIgnore As Exception
                                    AppLogger.LogMsg(LogLevel.Error, CoreConstants.GlxTrk.Db.UnableToRollbackTrans, exIgnore.Message)
                                End Try
                            End Try
                        Else
                            'unsuccessful, rollback the transaction
                            Try
                                ' A rollback failure is logged and swallowed; the response reports
                                ' the insert step's message either way.
                                ret.SetError(ErrorCode.InternalError, ret.ErrMsg)
                                dbtrans.Rollback()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, CoreConstants.GlxTrk.Db.UnableToRollbackTrans, ex.Message)
                            End Try
                        End If
                    End If
                End If
            Else
                ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.CantConnect)
            End If
            ' Leaving the Using block disposes the connection on every path, including exceptions,
            ' so this Close covers only the normal path.
            If dbcn.State = System.Data.ConnectionState.Open Then dbcn.Close()

        End Using

        'time info            
        sw.Stop()

        ' The token value is never logged. The field is "****" when a token was sent and empty
        ' when none was, so the log shows only whether one was present.
        AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.TransactionProc, DateTime.Now.ToString(), If(String.IsNullOrEmpty(AuthToken), String.Empty, "****"), tid, sw.ElapsedMilliseconds.ToString())

        ' The time is stamped after the timing log, on every path including failed connections and
        ' failed authentication.
        ret.CurrentTime = DateTime.Now
        Return ret
    End Function

    ''' <summary>
    ''' This is the public entry point; all work is done by InternalTableMaster_Update with the same
    ''' arguments.
    ''' </summary>
    Public Function TableMaster_Update(ByVal AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Update
        Return InternalTableMaster_Update(AuthToken, pTableMaster)
    End Function

    ''' <summary>
    ''' This follows the same flow as InternalTableMaster_Insert, with UpdateTableMaster as the step
    ''' run inside the transaction.
    ''' </summary>
    Public Function InternalTableMaster_Update(ByVal AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse Implements ICoreService.InternalTableMaster_Update
        'common initialization for a transaction
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim tid As String = GetClientAddress()

        Dim ret As New CoreResponse(ErrorCode.InternalError, CoreConstants.UnknownErrMsg)
        Dim sm As StationMaster = Nothing

        Dim successful As Boolean = True

        'create the Sql connection
        Using dbcn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim connErr As String = ""

            'open the database connection           
            If OpenConnection(dbcn, connErr) = True Then
                Dim dbcmd As SqlCommand = dbcn.CreateCommand

                'verify the authentication token and get the module
                sm = FetchStation(dbcn, AuthToken)
                If sm Is Nothing Then
                    'do not set the error. If it is already set then the result of database utility is desired.
                Else
                    'verify there is no error with the authentication check
                    If sm.IsError = True Then
                        'internal error search procedure failure
                        ret.SetError(sm.ErrCode, sm.ErrMsg)
                    Else
                        'raise an informative event
                        RaiseEvent ClientTransactionReceived(sm, CoreConstants.GlxTrk.Operations.InternalTableMaster_Update)
                        'begin transaction
                        Dim dbtrans As SqlTransaction = dbcn.BeginTransaction(CoreConstants.GlxTrk.Operations.InternalTableMaster_Update)
                        ' The command is enlisted for the same reason as in the insert. Without
                        ' it, UpdateTableMaster's command would fail while the transaction is
                        ' open.
                        dbcmd.Transaction = dbtrans
                        'valid authentication, begin processing

                        If successful Then
                            ret.ClearError()
                            AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.Db.CallToDbUtil)
                            ' The outcome of the update decides commit versus rollback, as in the
                            ' insert.
                            successful = UpdateTableMaster(dbcmd, pTableMaster, ret.ErrMsg)
                        End If
                        If successful Then
                            'successful, commit the transaction
                            Try
                                dbtrans.Commit()
                                ret.ClearError()
                            Catch ex As Exception
                                ' A commit failure is handled as in the insert: the response
                                ' reports it and a rollback is tried.
                                AppLogger.LogMsg(LogLevel.Error, CoreConstants.GlxTrk.Db.UnableToCommitTrans, ex.Message)
                                ret.SetError(ErrorCode.InternalError, ex.Message)
                                Try
                                    successful = False
                                    dbtrans.Rollback()
                                Catch exIgnore As Exception
                                    AppLogger.LogMsg(LogLevel.Error, CoreConstants.GlxTrk.Db.UnableToRollbackTrans, exIgnore.Message)
                                End Try
                            End Try
                        Else
                            'unsuccessful, rollback the transaction
                            Try
                                ret.SetError(ErrorCode.InternalError, ret.ErrMsg)
                                dbtrans.Rollback()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, CoreConstants.GlxTrk.Db.UnableToRollbackTrans, ex.Message)
                            End Try
                        End If
                    End If
                End If
            Else
                ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.CantConnect)
            End If
            If dbcn.State = System.Data.ConnectionState.Open Then dbcn.Close()

        End Using

        'time info            
        sw.Stop()

        ' As in the insert, only a token marker is logged, never the token.
        AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.TransactionProc, DateTime.Now.ToString(), If(String.IsNullOrEmpty(AuthToken), String.Empty, "****"), tid, sw.ElapsedMilliseconds.ToString())

        ret.CurrentTime = DateTime.Now
        Return ret
    End Function

    ''' <summary>
    ''' Get a single TableMaster entry given record id.
    ''' </summary>
    ''' <returns>
    ''' CoreTableMasterResponse.ErrCode will give error codes:
    '''     InternalError (255) = Unknown
    '''     NeedDbConnection (4) = Unable to open database connection 
    '''     NotAuthorized (2) = NotAuthorized
    ''' </returns>
    Public Function TableMaster_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Integer) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByRecordId
        ' This is a thin wrapper; behavior and error codes come from
        ' InternalTableMaster_GetByRecordId.
        Return InternalTableMaster_GetByRecordId(AuthToken, RecordId)
    End Function

    ''' <summary>
    ''' This is a read-only path, so there is no command object and no transaction. The lookup runs
    ''' directly on the open connection.
    ''' </summary>
    Public Function InternalTableMaster_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Integer) As CoreTableMasterResponse Implements ICoreService.InternalTableMaster_GetByRecordId
        'common initialization for a transaction
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim tid As String = GetClientAddress()

        Dim ret As New CoreTableMasterResponse(ErrorCode.InternalError, CoreConstants.UnknownErrMsg)
        Dim sm As StationMaster = Nothing

        ' This receives detail from the database routine, but it never reaches the response or the
        ' log.
        Dim dbProcRet As String = String.Empty

        'create the Sql connection
        Using dbcn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim connErr As String = ""

            'open the database connection           
            If OpenConnection(dbcn, connErr) = True Then

                'verify the authentication token and get the module
                sm = FetchStation(dbcn, AuthToken)
                If sm Is Nothing Then
                    'do not set the error. If it is already set then the result of database utility is desired.
                Else
                    'verify there is no error with the authentication check
                    If sm.IsError = True Then
                        'internal error search procedure failure
                        ret.SetError(sm.ErrCode, sm.ErrMsg)
                    Else
                        'raise an informative event
                        RaiseEvent ClientTransactionReceived(sm, CoreConstants.GlxTrk.Operations.InternalTableMaster_GetByRecordId)
                        'valid authentication, begin processing

                        If GetTableMastersById(dbcn, RecordId, dbProcRet, ret.TableMasterList) = False Then
                            ' A failed query is reported under NeedDbConnection, the same code as
                            ' a failed open. Only the message, UnableToExecuteMsg or CantConnect,
                            ' tells the two apart, and dbProcRet is not copied into the response.
                            ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.UnableToExecuteMsg)
                        Else
                            'assuming everything went fine from the database utility routine then sanity check the response
                            If ret.TableMasterList.Count < 1 Then
                                ' An empty result counts as an error. Callers get DbNoRecord, a
                                ' code not listed in the summary, whenever the id matches nothing.
                                ret.SetError(ErrorCode.DbNoRecord, CoreConstants.GlxTrk.Db.NoRecord)
                            Else
                                ret.ClearError()
                            End If
                        End If
                    End If
                End If
            Else
                ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.CantConnect)
            End If
        End Using

        ' The stopwatch stops after the Using block, so the measured time includes disposing the
        ' connection.
        sw.Stop()

        ' Unlike the write methods, this log carries neither the token marker nor a timestamp, and
        ' the response gets no CurrentTime.
        AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.Db.QueryProc, tid, sw.ElapsedMilliseconds.ToString())

        Return ret
    End Function

    ''' <summary>
    ''' Get a single TableMaster entry given table name.
    ''' </summary>
    ''' <returns>
    ''' CoreTableMasterResponse.ErrCode will give error codes:
    '''     InternalError (255) = Unknown
    '''     NeedDbConnection (4) = Unable to open database connection 
    '''     NotAuthorized (2) = NotAuthorized
    ''' </returns>
    Public Function TableMaster_GetByTableName(ByVal AuthToken As String, ByVal TableName As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByTableName
        Return InternalTableMaster_GetByTableName(AuthToken, TableName)
    End Function

    ''' <summary>
    ''' This follows the same flow as InternalTableMaster_GetByRecordId. TableName is passed on
    ''' unchanged, so null or empty names are left to GetTableMastersByName.
    ''' </summary>
    Public Function InternalTableMaster_GetByTableName(ByVal AuthToken As String, ByVal TableName As String) As CoreTableMasterResponse Implements ICoreService.InternalTableMaster_GetByTableName
        'common initialization for a transaction
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim tid As String = GetClientAddress()

        Dim ret As New CoreTableMasterResponse(ErrorCode.InternalError, CoreConstants.UnknownErrMsg)
        Dim sm As StationMaster = Nothing

        Dim dbProcRet As String = String.Empty

        'create the Sql connection
        Using dbcn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim connErr As String = ""

            'open the database connection           
            If OpenConnection(dbcn, connErr) = True Then

                'verify the authentication token and get the module
                sm = FetchStation(dbcn, AuthToken)
                If sm Is Nothing Then
                    'do not set the error. If it is already set then the result of database utility is desired.
                Else
                    'verify there is no error with the authentication check
                    If sm.IsError = True Then
                        'internal error search procedure failure
                        ret.SetError(sm.ErrCode, sm.ErrMsg)
                    Else
                        'raise an informative event
                        RaiseEvent ClientTransactionReceived(sm, CoreConstants.GlxTrk.Operations.InternalTableMaster_GetByTableName)
                        'valid authentication, begin processing

                        If GetTableMastersByName(dbcn, TableName, dbProcRet, ret.TableMasterList) = False Then
                            ' As with the id lookup, a query failure shares the NeedDbConnection
                            ' code with a failed open.
                            ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.UnableToExecuteMsg)
                        Else
                            'assuming everything went fine from the database utility routine then sanity check the response
                            If ret.TableMasterList.Count < 1 Then
                                ' When no table has this name, the caller gets DbNoRecord.
                                ret.SetError(ErrorCode.DbNoRecord, CoreConstants.GlxTrk.Db.NoRecord)
                            Else
                                ret.ClearError()
                            End If
                        End If
                    End If
                End If
            Else
                ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.CantConnect)
            End If
        End Using

        sw.Stop()

        AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.Db.QueryProc, tid, sw.ElapsedMilliseconds.ToString())

        Return ret
    End Function

    ''' <summary>
    ''' Get all TableMaster entry
    ''' </summary>
    ''' <returns>
    ''' CoreTableMasterResponse.ErrCode will give error codes:
    '''     InternalError (255) = Unknown
    '''     NeedDbConnection (4) = Unable to open database connection 
    '''     NotAuthorized (2) = NotAuthorized
    ''' </returns>
    Public Function TableMaster_GetAll(ByVal AuthToken As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetAll
        Return InternalTableMaster_GetAll(AuthToken)
    End Function

    ''' <summary>
    ''' Loads every TableMaster. An empty table yields DbNoRecord rather than an empty successful
    ''' list.
    ''' </summary>
    Public Function InternalTableMaster_GetAll(ByVal AuthToken As String) As CoreTableMasterResponse Implements ICoreService.InternalTableMaster_GetAll
        'common initialization for a transaction
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim tid As String = GetClientAddress()

        Dim ret As New CoreTableMasterResponse(ErrorCode.InternalError, CoreConstants.UnknownErrMsg)
        Dim sm As StationMaster = Nothing

        Dim dbProcRet As String = String.Empty

        'create the Sql connection
        Using dbcn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim connErr As String = ""

            'open the database connection           
            If OpenConnection(dbcn, connErr) = True Then

                'verify the authentication token and get the module
                sm = FetchStation(dbcn, AuthToken)
                If sm Is Nothing Then
                    'do not set the error. If it is already set then the result of database utility is desired.
                Else
                    'verify there is no error with the authentication check
                    If sm.IsError = True Then
                        'internal error search procedure failure
                        ret.SetError(sm.ErrCode, sm.ErrMsg)
                    Else
                        'raise an informative event
                        RaiseEvent ClientTransactionReceived(sm, CoreConstants.GlxTrk.Operations.InternalTableMaster_GetAll)
                        'valid authentication, begin processing

                        If LoadTableMasters(dbcn, dbProcRet, ret.TableMasterList) = False Then
                            ' A load failure is reported with NeedDbConnection and
                            ' UnableToExecuteMsg, as in the other lookups.
                            ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.UnableToExecuteMsg)
                        Else
                            'assuming everything went fine from the database utility routine then sanity check the response
                            If ret.TableMasterList.Count < 1 Then
                                ret.SetError(ErrorCode.DbNoRecord, CoreConstants.GlxTrk.Db.NoRecord)
                            Else
                                ret.ClearError()
                            End If
                        End If
                    End If
                End If
            Else
                ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.CantConnect)
            End If
        End Using

        sw.Stop()

        AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.Db.QueryProc, tid, sw.ElapsedMilliseconds.ToString())

        Return ret
    End Function

#End Region

#Region " Observation Log "

    ''' <summary>
    ''' Get an ObservationLog (Observation Log) entry.
    ''' </summary>
    ''' <returns>
    ''' CoreObservationLogResponse.ErrCode will give the error codes:
    '''     InternalError (255) = Unknown
    '''     NeedDbConnection (4) = Unable to open database connection 
    '''     NotAuthorized (2) = NotAuthorized
    ''' </returns>
    Public Function ObservationLog_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Long) As CoreObservationLogResponse Implements ICoreService.ObservationLog_GetByRecordId
        Return InternalObservationLog_GetByRecordId(AuthToken, RecordId)
    End Function

    ''' <summary>
    ''' RecordId is a Long here, unlike the Integer id used by the TableMaster lookups.
    ''' </summary>
    Public Function InternalObservationLog_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Long) As CoreObservationLogResponse Implements ICoreService.InternalObservationLog_GetByRecordId
        'common initialization for a transaction
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim tid As String = GetClientAddress()

        Dim ret As New CoreObservationLogResponse(ErrorCode.InternalError, CoreConstants.UnknownErrMsg)
        Dim sm As StationMaster = Nothing

        Dim dbProcRet As String = String.Empty

        'create the Sql connection
        Using dbcn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim connErr As String = ""

            'open the database connection           
            If OpenConnection(dbcn, connErr) = True Then

                'verify the authentication token and get the module
                sm = FetchStation(dbcn, AuthToken)
                If sm Is Nothing Then
                    'do not set the error. If it is already set then the result of database utility is desired.
                Else
                    'verify there is no error with the authentication check
                    If sm.IsError = True Then
                        'internal error search procedure failure
                        ret.SetError(sm.ErrCode, sm.ErrMsg)
                    Else
                        'raise an informative event
                        RaiseEvent ClientTransactionReceived(sm, CoreConstants.GlxTrk.Operations.InternalObservationLog_GetByRecordId)
                        'valid authentication, begin processing

                        If LoadObservationLogsById(dbcn, RecordId, dbProcRet, ret.ObservationLogList) = False Then
                            ' A query failure shares NeedDbConnection with a failed open; only the
                            ' message differs.
                            ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.UnableToExecuteMsg)
                        Else
                            'assuming everything went fine from the database utility routine then sanity check the response
                            If ret.ObservationLogList.Count < 1 Then
                                ' When no entry has this id, the caller gets DbNoRecord.
                                ret.SetError(ErrorCode.DbNoRecord, CoreConstants.GlxTrk.Db.NoRecord)
                            Else
                                ret.ClearError()
                            End If
                        End If
                    End If
                End If
            Else
                ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.CantConnect)
            End If
        End Using

        sw.Stop()

        AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.Db.QueryProc, tid, sw.ElapsedMilliseconds.ToString())

        Return ret
    End Function

    ''' <summary>
    ''' Get an ObservationLog (Observation Log) entry.
    ''' </summary>
    ''' <returns>
    ''' CoreObservationLogResponse.ErrCode will give the error codes:
    '''     InternalError (255) = Unknown
    '''     NeedDbConnection (4) = Unable to open database connection 
    '''     NotAuthorized (2) = NotAuthorized
    ''' </returns>
    Public Function ObservationLog_GetByRFIDEPC(ByVal AuthToken As String, ByVal RFIDEPC As String) As CoreObservationLogResponse Implements ICoreService.ObservationLog_GetByRFIDEPC
        Return InternalObservationLog_GetByRFIDEPC(AuthToken, RFIDEPC)
    End Function

    ''' <summary>
    ''' RFIDEPC is passed on exactly as given. No parsing or validation of the tag code happens in
    ''' this method.
    ''' </summary>
    Public Function InternalObservationLog_GetByRFIDEPC(ByVal AuthToken As String, ByVal RFIDEPC As String) As CoreObservationLogResponse Implements ICoreService.InternalObservationLog_GetByRFIDEPC
        'common initialization for a transaction
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim tid As String = GetClientAddress()

        Dim ret As New CoreObservationLogResponse(ErrorCode.InternalError, CoreConstants.UnknownErrMsg)
        Dim sm As StationMaster = Nothing

        Dim dbProcRet As String = String.Empty

        'create the Sql connection
        Using dbcn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim connErr As String = ""

            'open the database connection           
            If OpenConnection(dbcn, connErr) = True Then

                'verify the authentication token and get the module
                sm = FetchStation(dbcn, AuthToken)
                If sm Is Nothing Then
                    'do not set the error. If it is already set then the result of database utility is desired.
                Else
                    'verify there is no error with the authentication check
                    If sm.IsError = True Then
                        'internal error search procedure failure
                        ret.SetError(sm.ErrCode, sm.ErrMsg)
                    Else
                        'raise an informative event
                        RaiseEvent ClientTransactionReceived(sm, CoreConstants.GlxTrk.Operations.InternalObservationLog_GetByRFIDEPC)
                        'valid authentication, begin processing

                        If LoadObservationLogsByEpc(dbcn, RFIDEPC, dbProcRet, ret.ObservationLogList) = False Then
                            ' A query failure is reported the same way as in the id lookup.
                            ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.UnableToExecuteMsg)
                        Else
                            'assuming everything went fine from the database utility routine then sanity check the response
                            If ret.ObservationLogList.Count < 1 Then
                                ' A tag with no observations yields DbNoRecord rather than an
                                ' empty successful list.
                                ret.SetError(ErrorCode.DbNoRecord, CoreConstants.GlxTrk.Db.NoRecord)
                            Else
                                ret.ClearError()
                            End If
                        End If
                    End If
                End If
            Else
                ret.SetError(ErrorCode.NeedDbConnection, CoreConstants.GlxTrk.Db.CantConnect)
            End If
        End Using

        sw.Stop()

        AppLogger.LogMsg(LogLevel.Information, CoreConstants.GlxTrk.Db.QueryProc, tid, sw.ElapsedMilliseconds.ToString())

        Return ret
    End Function

    ''' <summary>
    ''' Get ObservationLog (Observation Log) entries within a date range.
    ''' </summary>
    ''' <returns>
    ''' CoreObservationLogResponse.ErrCode will give the error codes:
    '''     InternalError (255) = Unknown
    '''     NeedDbConnection (4) = Unable to open database connection 
    '''     NotAuthorized (2) = NotAuthorized
    ''' </returns>
    Public Function ObservationLog_GetByDate(ByVal AuthToken As String, ByVal BeginDte As Date, ByVal EndDte As Date) As CoreObservationLogResponse Implements ICoreService.ObservationLog_GetByDate
        ' The dates are forwarded unchanged, and nothing here checks that BeginDte comes before
        ' EndDte.
        Return InternalObservationLog_GetByDate(AuthToken, BeginDte, EndDte)
    End Function

#End Region

End Class

End Namespace
