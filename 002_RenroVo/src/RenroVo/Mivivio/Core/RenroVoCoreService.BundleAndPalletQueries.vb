' Serves bundle and pallet requests for the core service: one call attaches a pallet's bundles,
' one deletes a bundle record, and several read bundles or pallets by key, pallet EPC or creation
' date range. Each public contract method forwards to an Internal counterpart, which opens its own
' SQL connection, resolves the calling station from the auth token with FetchStation, raises
' ClientTransactionReceived, and then does the work. The two write methods run their database
' calls in a local SqlTransaction and commit only when every step succeeded; the readers fill the
' response list through TryLoad helpers. Every path jumps to an EndSub label that stops the timer,
' logs and returns the response.
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports RenleTro.RenroVo
Imports RenleTro.RenroVo.Mivivio
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger
Imports RenleTro.Logger.AppLogger

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
    Implements ICoreService

#Region "Bundles"

    ''' <summary>
    ''' Attaches each bundle in pPalletBundles.BundleList to ThePallet by calling SaveTagRecord with
    ''' the pallet's RecordId (as a string) and the bundle's RFIDEPC, all inside one transaction, so
    ''' either every save commits or none do. A Nothing argument, a Nothing pallet or an empty list
    ''' saves nothing yet still commits and returns a cleared error. Example: with three bundles
    ''' where the second save fails, the first save is rolled back, the third is skipped, and the
    ''' response carries GeneralDatabaseError with the message SaveTagRecord left in _ErrMsg.
    ''' </summary>
    Public Function InternalBundles_UpdatePallets(AuthToken As String, pPalletBundles As RenleTro.RenroVo.Mivivio.Core.Pallet_Bundles) As CoreResponse
        Dim _timer As Stopwatch = System.Diagnostics.Stopwatch.StartNew
        Dim _callerName As String = GetClientAddress()
        ' The response starts as a general client error with the unknown-client message; only
        ' ClearError on a success path changes that, so an early exit such as FetchStation
        ' returning Nothing hands back this default.
        Dim _RetVal As New CoreResponse(ErrorCode.GeneralClientError, cERR_CLIENT_UNKNOWN)
        Dim resStationObj As RenleTro.RenroVo.Mivivio.Core.StationMaster = Nothing
        Dim _Success As Boolean = True
        Dim _ErrMsg As String = String.Empty

        ' A GoTo EndSub from inside this Using leaves the block, and the language still disposes
        ' the connection on the way out, so every exit closes it.
        Using cn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim sqlCommand As String = ""

            If OpenConnection(cn, sqlCommand) Then
                Dim _cmd As SqlCommand = cn.CreateCommand
                Dim _trans As SqlTransaction

                'get the assocated stationID data to write to the transaction log
                resStationObj = FetchStation(cn, AuthToken)
                ' A Nothing station leaves the default client error in place; an errored station
                ' copies its code and message into the response. Only a valid station raises
                ' ClientTransactionReceived, before any data is touched.
                If resStationObj Is Nothing Then
                    GoTo EndSub
                ElseIf resStationObj.IsError = True Then
                    _RetVal.SetError(resStationObj.ErrCode, resStationObj.ErrMsg)
                    GoTo EndSub
                Else
                    ' The event carries the station and the command constant, and it fires before
                    ' the transaction starts, so it is raised even for requests that later roll
                    ' back.
                    RaiseEvent ClientTransactionReceived(resStationObj, cCmd_Bundles_UpdatePallets)
                End If

                ' start a local transaction
                _trans = cn.BeginTransaction(cCmd_Bundles_UpdatePallets)

                ' Must assign both transaction object and connection to Command object for a pending local transaction
                _cmd.Transaction = _trans

                ' Clearing the default error here means a request with nothing to save ends as
                ' success once the empty transaction commits.
                If _Success = True Then
                    _RetVal.ClearError()
                    LogMsg(LogLevel.Debug, "Attempting to search for bundles.")
                    If pPalletBundles IsNot Nothing AndAlso pPalletBundles.ThePallet IsNot Nothing Then
                        If pPalletBundles.BundleList IsNot Nothing AndAlso pPalletBundles.BundleList.Count > 0 Then
                            ' Once a save fails, _Success stays False and the remaining bundles
                            ' are skipped rather than saved, though the loop still runs to the end
                            ' of the list.
                            For Each itm As Bundle In pPalletBundles.BundleList
                                If _Success = True Then
                                    ' Every call shares _cmd and so the pending transaction; the
                                    ' value of _ErrMsg after a failed call becomes the response's
                                    ' error message.
                                    _Success = SaveTagRecord(_cmd, CStr(pPalletBundles.ThePallet.RecordId), itm.RFIDEPC, _ErrMsg)
                                    If _Success = False Then
                                        ' The error is set before rolling back so the response
                                        ' reports the save failure even if Rollback itself throws;
                                        ' that exception is only logged.
                                        Try
                                            ' Rollback
                                            _RetVal.SetError(ErrorCode.GeneralDatabaseError, _ErrMsg)
                                            _trans.Rollback()
                                        Catch ex As Exception
                                            LogMsg(LogLevel.Error, "Source: CTlAndroid - tblBundles_GetByRFIDEPC - Problem Rolling back Bundles table Insert Command: {0}", ex.Message)
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                    End If

                End If

                ' True here only when every save returned True, or when there was nothing to save.
                If _Success = True Then
                    Try
                        ' Commit changes.
                        _trans.Commit()
                        _RetVal.ClearError()
                        GoTo EndSub
                    Catch ex As Exception
                        ' If Commit throws, the response reports it and a rollback is attempted;
                        ' a failed rollback is only logged.
                        LogMsg(LogLevel.Error, "Source: interinternalTblStationDepartmentBundles_Update - Problem Commiting on tblStationDepartmentBundles table Insert Command: {0}", ex.Message)
                        _RetVal.SetError(ErrorCode.GeneralDatabaseError, ex.Message)
                        Try
                            ' Rollback
                            _Success = False
                            _trans.Rollback()
                        Catch exRollback As Exception
                            LogMsg(LogLevel.Error, "Source: interinternalTblStationDepartmentBundles_Update - Problem Rolling back on tblStationDepartmentBundles table Insert Command: {0}", exRollback.Message)
                        End Try
                        GoTo EndSub
                    End Try
                End If

                ' Only a failed save reaches this point, because both the commit success and
                ' commit failure paths jump to EndSub first; the error already in _RetVal is left
                ' as it is, and any exception from this rollback is only logged.
                Try
                    ' Rollback
                    _trans.Rollback()
                    GoTo EndSub
                Catch ex As Exception
                    LogMsg(LogLevel.Error, "Source: interinternalTblStationDepartmentBundles_Update - Problem Rolling back on tblStationDepartmentBundles table Insert Command: {0}", ex.Message)
                    GoTo EndSub
                End Try

                '' End Transaction code.
            Else
                ' When OpenConnection fails, no station lookup, event or transaction happens and
                ' the response reports cERR_DB_PROBLEM_CONNECTING.
                _RetVal.SetError(ErrorCode.GeneralDatabaseError, cERR_DB_PROBLEM_CONNECTING)
            End If

        End Using

' Shared exit for all paths, including jumps from inside the Using: stops the timer, writes a
' debug log with the caller address and elapsed milliseconds, masks the auth token as "***"
' instead of logging it, stamps CurrentTime and returns.
EndSub:
        _timer.Stop()
        LogMsg(LogLevel.Debug, "{0} - Params: ' auth={1}' returned in '{2}' secs.",
                           Date.Now.ToString(), "***", _callerName,
                           _timer.ElapsedMilliseconds.ToString())

        _RetVal.CurrentTime = Date.Now

        Return _RetVal
    End Function

    ''' <summary>
    ''' Contract entry for deleting a bundle; forwards its arguments unchanged.
    ''' </summary>
    Public Function Bundles_Delete(ByVal AuthToken As String, ByVal pRecordId As ULong) As CoreResponse Implements ICoreService.Bundles_Delete
        Return InternalBundles_Delete(AuthToken, pRecordId)
    End Function

    ''' <summary>
    ''' Same transaction shape as InternalBundles_UpdatePallets with a single step: RemoveRecordById
    ''' with pRecordId inside a transaction named after cCmd_Bundles_Delete. If that returns False
    ''' the response gets GeneralDatabaseError with its message and the transaction is rolled back;
    ''' otherwise the delete is committed, and a commit failure is reported with the exception
    ''' message and triggers a rollback attempt.
    ''' </summary>
    Public Function InternalBundles_Delete(ByVal AuthToken As String, ByVal pRecordId As ULong) As CoreResponse
        Dim _timer As Stopwatch = System.Diagnostics.Stopwatch.StartNew
        Dim _callerName As String = GetClientAddress()
        Dim _RetVal As New CoreResponse(ErrorCode.GeneralClientError, cERR_CLIENT_UNKNOWN)
        Dim resStationObj As RenleTro.RenroVo.Mivivio.Core.StationMaster = Nothing
        Dim _Success As Boolean = True
        Dim _ErrMsg As String = String.Empty

        Using cn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim sqlCommand As String = ""

            If OpenConnection(cn, sqlCommand) Then
                Dim _cmd As SqlCommand = cn.CreateCommand
                Dim _trans As SqlTransaction

                'get the assocated stationID data to write to the transaction log
                resStationObj = FetchStation(cn, AuthToken)
                If resStationObj Is Nothing Then
                    GoTo EndSub
                ElseIf resStationObj.IsError = True Then
                    _RetVal.SetError(resStationObj.ErrCode, resStationObj.ErrMsg)
                    GoTo EndSub
                Else
                    RaiseEvent ClientTransactionReceived(resStationObj, cCmd_Bundles_Delete)
                End If

                ' start a local transaction
                _trans = cn.BeginTransaction(cCmd_Bundles_Delete)

                ' Must assign both transaction object and connection to Command object for a pending local transaction
                _cmd.Transaction = _trans

                If _Success = True Then
                    _RetVal.ClearError()
                    LogMsg(LogLevel.Debug, "Attempting to search for bundles.")

                    ' The command already carries the transaction, so the delete becomes permanent
                    ' only at the Commit below.
                    _Success = RemoveRecordById(_cmd, pRecordId, _ErrMsg)
                    If _Success = False Then
                        Try
                            ' Rollback
                            _RetVal.SetError(ErrorCode.GeneralDatabaseError, _ErrMsg)
                            _trans.Rollback()
                        Catch ex As Exception
                            LogMsg(LogLevel.Error, "Source: interinternalTblStationDepartmentBundles_Update - Problem Rolling back on tblStationDepartmentBundles table Insert Command: {0}", ex.Message)
                        End Try
                    End If

                End If

                If _Success = True Then
                    Try
                        ' Commit changes.
                        _trans.Commit()
                        _RetVal.ClearError()
                        GoTo EndSub
                    Catch ex As Exception
                        LogMsg(LogLevel.Error, "Source: interinternalTblStationDepartmentBundles_Update - Problem Commiting on tblStationDepartmentBundles table Insert Command: {0}", ex.Message)
                        _RetVal.SetError(ErrorCode.GeneralDatabaseError, ex.Message)
                        Try
                            ' Rollback
                            _Success = False
                            _trans.Rollback()
                        Catch exRollback As Exception
                            LogMsg(LogLevel.Error, "Source: interinternalTblStationDepartmentBundles_Update - Problem Rolling back on tblStationDepartmentBundles table Insert Command: {0}", exRollback.Message)
                        End Try
                        GoTo EndSub
                    End Try
                End If

                ' Only a failed RemoveRecordById reaches here, since both commit outcomes jump to
                ' EndSub; a rollback exception is logged and the earlier error stays in the
                ' response.
                Try
                    ' Rollback
                    _trans.Rollback()
                    GoTo EndSub
                Catch ex As Exception
                    LogMsg(LogLevel.Error, "Source: interinternalTblStationDepartmentBundles_Update - Problem Rolling back on tblStationDepartmentBundles table Insert Command: {0}", ex.Message)
                    GoTo EndSub
                End Try

                '' End Transaction code.
            Else
                _RetVal.SetError(ErrorCode.GeneralDatabaseError, cERR_DB_PROBLEM_CONNECTING)
            End If

        End Using

' Same exit as the update method: the timer and debug log cover the whole call, and CurrentTime is
' stamped on every outcome.
EndSub:
        _timer.Stop()
        LogMsg(LogLevel.Debug, "{0} - Params: ' auth={1}' returned in '{2}' secs.",
                           Date.Now.ToString(), "***", _callerName,
                           _timer.ElapsedMilliseconds.ToString())

        _RetVal.CurrentTime = Date.Now

        Return _RetVal

    End Function

    Public Function Bundles_GetByByRecordId(ByVal AuthToken As String, ByVal BundleKey As Long) As CoreBundleResponse Implements ICoreService.Bundles_GetByByRecordId
        Return InternalBundles_GetByByRecordId(AuthToken, BundleKey)
    End Function

    ''' <summary>
    ''' Reads bundles matching BundleKey into _RetVal.BundlesList via TryLoadBundlesById, with no
    ''' transaction. A load failure gives GeneralDatabaseError, an empty list gives
    ''' DatabaseNoMatchingRecord, and only a non-empty list clears the error.
    ''' </summary>
    Public Function InternalBundles_GetByByRecordId(ByVal AuthToken As String, ByVal BundleKey As Long) As CoreBundleResponse
        Dim _timer As Stopwatch = System.Diagnostics.Stopwatch.StartNew
        Dim _callerName As String = GetClientAddress()
        Dim _RetVal As New CoreBundleResponse(ErrorCode.GeneralClientError, cERR_CLIENT_UNKNOWN)
        Dim resStationObj As RenleTro.RenroVo.Mivivio.Core.StationMaster = Nothing
        Dim _ErrMsg As String = String.Empty

        Using cn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim sqlCommand As String = ""

            If OpenConnection(cn, sqlCommand) Then

                'get the assocated stationID data
                resStationObj = FetchStation(cn, AuthToken)
                If resStationObj Is Nothing Then
                    GoTo EndSub
                ElseIf resStationObj.IsError = True Then
                    _RetVal.SetError(resStationObj.ErrCode, resStationObj.ErrMsg)
                    GoTo EndSub
                Else
                    RaiseEvent ClientTransactionReceived(resStationObj, cCmd_Bundles_GetByByRecordId)
                End If

                ' CInt narrows the Long key, so a key outside the Int32 range raises
                ' OverflowException here, which this method does not catch. BundlesList is passed
                ' so the helper fills the response's own list.
                If TryLoadBundlesById(cn, CInt(BundleKey), _ErrMsg, _RetVal.BundlesList) = False Then
                    _RetVal.SetError(ErrorCode.GeneralDatabaseError, _ErrMsg)
                    GoTo EndSub
                Else
                    ' Example: a key that matches no rows makes the load return True with Count 0,
                    ' and the caller gets DatabaseNoMatchingRecord rather than an empty success.
                    If _RetVal.BundlesList.Count < 1 Then
                        _RetVal.SetError(ErrorCode.DatabaseNoMatchingRecord, cERR_BUNDLES_NO_MATCHES_DB)
                        GoTo EndSub
                    Else

                        _RetVal.ClearError()

                    End If
                End If
            Else
                _RetVal.SetError(ErrorCode.GeneralDatabaseError, cERR_DB_PROBLEM_CONNECTING)
            End If

        End Using

' Unlike the two write methods, the readers return without setting CurrentTime.
EndSub:
        _timer.Stop()
        LogMsg(LogLevel.Debug, "{0}  returned in '{1}' secs.",
                           _callerName,
                           _timer.ElapsedMilliseconds.ToString())

        Return _RetVal
    End Function

    Public Function Bundles_GetByByPalletEPC(ByVal AuthToken As String, ByVal PalletEPC As String) As CoreBundleResponse Implements ICoreService.Bundles_GetByByPalletEPC
        Return InternalBundles_GetByByPalletEPC(AuthToken, PalletEPC)
    End Function

    ''' <summary>
    ''' Same flow as InternalBundles_GetByByRecordId, but the bundles are loaded by PalletEPC
    ''' through TryLoadBundlesByCode; the string is passed as given, with no Nothing or empty check
    ''' in this method.
    ''' </summary>
    Public Function InternalBundles_GetByByPalletEPC(ByVal AuthToken As String, ByVal PalletEPC As String) As CoreBundleResponse
        Dim _timer As Stopwatch = System.Diagnostics.Stopwatch.StartNew
        Dim _callerName As String = GetClientAddress()
        Dim _RetVal As New CoreBundleResponse(ErrorCode.GeneralClientError, cERR_CLIENT_UNKNOWN)
        Dim resStationObj As RenleTro.RenroVo.Mivivio.Core.StationMaster = Nothing
        Dim _ErrMsg As String = String.Empty

        Using cn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim sqlCommand As String = ""

            If OpenConnection(cn, sqlCommand) Then

                'get the assocated stationID data
                resStationObj = FetchStation(cn, AuthToken)
                If resStationObj Is Nothing Then
                    GoTo EndSub
                ElseIf resStationObj.IsError = True Then
                    _RetVal.SetError(resStationObj.ErrCode, resStationObj.ErrMsg)
                    GoTo EndSub
                Else
                    RaiseEvent ClientTransactionReceived(resStationObj, cCmd_Bundles_GetByByPalletEPC)
                End If

                ' A False result means the query itself failed, which is kept apart from an empty
                ' match below so callers can tell a database error from no bundles on the pallet.
                If TryLoadBundlesByCode(cn, PalletEPC, _ErrMsg, _RetVal.BundlesList) = False Then
                    _RetVal.SetError(ErrorCode.GeneralDatabaseError, _ErrMsg)
                    GoTo EndSub
                Else
                    If _RetVal.BundlesList.Count < 1 Then
                        _RetVal.SetError(ErrorCode.DatabaseNoMatchingRecord, cERR_BUNDLES_NO_MATCHES_DB)
                        GoTo EndSub
                    Else
                        _RetVal.ClearError()
                    End If
                End If
            Else
                _RetVal.SetError(ErrorCode.GeneralDatabaseError, cERR_DB_PROBLEM_CONNECTING)
            End If

        End Using

EndSub:
        _timer.Stop()
        LogMsg(LogLevel.Debug, "{0} returned in '{1}' secs.",
                           _callerName,
                           _timer.ElapsedMilliseconds.ToString())

        Return _RetVal
    End Function

    Public Function Bundles_GetByCreation(ByVal AuthToken As String, ByVal StartDte As Date, ByVal EndDte As Date) As CoreBundleResponse Implements ICoreService.Bundles_GetByCreation
        Return InternalBundles_GetByCreation(AuthToken, StartDte, EndDte)
    End Function

    ''' <summary>
    ''' Loads bundles created between StartDte and EndDte via TryLoadBundlesByDateRange; both dates
    ''' are passed as given, so whether the ends are inclusive, and what a reversed range returns,
    ''' is decided by that helper.
    ''' </summary>
    Public Function InternalBundles_GetByCreation(ByVal AuthToken As String, ByVal StartDte As Date, ByVal EndDte As Date) As CoreBundleResponse
        Dim _timer As Stopwatch = System.Diagnostics.Stopwatch.StartNew
        Dim _callerName As String = GetClientAddress()
        Dim _RetVal As New CoreBundleResponse(ErrorCode.GeneralClientError, cERR_CLIENT_UNKNOWN)
        Dim resStationObj As RenleTro.RenroVo.Mivivio.Core.StationMaster = Nothing
        Dim _ErrMsg As String = String.Empty

        Using cn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim sqlCommand As String = ""

            If OpenConnection(cn, sqlCommand) Then

                'get the assocated stationID data
                resStationObj = FetchStation(cn, AuthToken)
                If resStationObj Is Nothing Then
                    GoTo EndSub
                ElseIf resStationObj.IsError = True Then
                    _RetVal.SetError(resStationObj.ErrCode, resStationObj.ErrMsg)
                    GoTo EndSub
                Else
                    RaiseEvent ClientTransactionReceived(resStationObj, cCmd_Bundles_GetByCreation)
                End If

                If TryLoadBundlesByDateRange(cn, StartDte, EndDte, _ErrMsg, _RetVal.BundlesList) = False Then
                    _RetVal.SetError(ErrorCode.GeneralDatabaseError, _ErrMsg)
                    GoTo EndSub
                Else
                    ' An empty range is reported as DatabaseNoMatchingRecord, the same code a
                    ' missing key produces.
                    If _RetVal.BundlesList.Count < 1 Then
                        _RetVal.SetError(ErrorCode.DatabaseNoMatchingRecord, cERR_BUNDLES_NO_MATCHES_DB)
                        GoTo EndSub
                    Else

                        _RetVal.ClearError()

                    End If
                End If
            Else
                _RetVal.SetError(ErrorCode.GeneralDatabaseError, cERR_DB_PROBLEM_CONNECTING)
            End If

        End Using

EndSub:
        _timer.Stop()
        LogMsg(LogLevel.Debug, "{0} returned in '{1}' secs.",
                           _callerName,
                           _timer.ElapsedMilliseconds.ToString())

        Return _RetVal
    End Function

#End Region

#Region "Pallets"

    ''' <summary>
    ''' Service contract entry point; all the work is done in InternalPallets_GetByRecordId.
    ''' </summary>
    Public Function Pallets_GetByRecordId(ByVal AuthToken As String, ByVal PalletKey As Long) As CorePalletResponse Implements ICoreService.Pallets_GetByRecordId
        Return InternalPallets_GetByRecordId(AuthToken, PalletKey)
    End Function

    ''' <summary>
    ''' Pallet counterpart of InternalBundles_GetByByRecordId: loads into PalletsList with
    ''' TryLoadPallets and reports no match with cERR_PALLETS_NO_MATCHES_DB instead of the bundle
    ''' message.
    ''' </summary>
    Public Function InternalPallets_GetByRecordId(ByVal AuthToken As String, ByVal PalletKey As Long) As CorePalletResponse
        Dim _timer As Stopwatch = System.Diagnostics.Stopwatch.StartNew
        Dim _callerName As String = GetClientAddress()
        Dim _RetVal As New CorePalletResponse(ErrorCode.GeneralClientError, cERR_CLIENT_UNKNOWN)
        Dim resStationObj As RenleTro.RenroVo.Mivivio.Core.StationMaster = Nothing
        Dim _ErrMsg As String = String.Empty

        Using cn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            Dim sqlCommand As String = ""

            If OpenConnection(cn, sqlCommand) Then

                'get the assocated stationID data
                resStationObj = FetchStation(cn, AuthToken)
                If resStationObj Is Nothing Then
                    GoTo EndSub
                ElseIf resStationObj.IsError = True Then
                    _RetVal.SetError(resStationObj.ErrCode, resStationObj.ErrMsg)
                    GoTo EndSub
                Else
                    RaiseEvent ClientTransactionReceived(resStationObj, cCmd_Pallets_GetByByRecordId)
                End If

                ' The same CInt narrowing applies: a PalletKey beyond the Int32 range raises
                ' OverflowException before any query runs.
                If TryLoadPallets(cn, CInt(PalletKey), _ErrMsg, _RetVal.PalletsList) = False Then
                    _RetVal.SetError(ErrorCode.GeneralDatabaseError, _ErrMsg)
                    GoTo EndSub
                Else
                    ' Only a non-empty PalletsList clears the default error; a failed load or no
                    ' match leaves an error code set.
                    If _RetVal.PalletsList.Count < 1 Then
                        _RetVal.SetError(ErrorCode.DatabaseNoMatchingRecord, cERR_PALLETS_NO_MATCHES_DB)
                        GoTo EndSub
                    Else
                        _RetVal.ClearError()
                    End If
                End If
            Else
                _RetVal.SetError(ErrorCode.GeneralDatabaseError, cERR_DB_PROBLEM_CONNECTING)
            End If

        End Using

EndSub:
        _timer.Stop()
        LogMsg(LogLevel.Debug, "{0} - Params: 'PalletRecId =  returned in '{1}' secs.",
                           _callerName,
                           _timer.ElapsedMilliseconds.ToString())

        Return _RetVal
    End Function

    ''' <summary>
    ''' Contract entry for pallet lookup by EPC; forwards to InternalPallets_GetByEPC with the
    ''' arguments unchanged.
    ''' </summary>
    Public Function Pallets_GetByEPC(ByVal AuthToken As String, ByVal EPC As String) As CorePalletResponse Implements ICoreService.Pallets_GetByEPC
        Return InternalPallets_GetByEPC(AuthToken, EPC)
    End Function

#End Region

End Class
End Namespace
