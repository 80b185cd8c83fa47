Imports System.ServiceModel
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger
Imports System.Management
Imports Westwind.Utilities
Imports System.Linq
Imports System.Data.SqlClient
Imports LogicNP.CryptoLicensing
Imports RenleTro.RFID.EPCglobal.Standard
Imports System.Runtime.Remoting.Messaging

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
    Implements RenleTro.RenroVo.Mivivio.Core.ICoreService

    '**************Pallets Services
#Region " Pallet Services "
    ''' <summary>
    ''' Looks up pallets by tag for an authorised station. An empty result is reported as
    ''' Internal_NoResults and a failed load as Internal_SP_ResultError.
    ''' </summary>
    Public Function InternalPallets_GetByEPC(ByVal AuthToken As String, ByVal EPC As String) As CorePalletResponse

        'this code MUST be entirely transaction safe- the core service may be used in a 'fast lane' process which can be called on from many different threads, on the same piece of hardware

        Dim lnsw As Stopwatch = Stopwatch.StartNew
        'the log message mark will be put first so all logs in this call stack can be easily related, even when the call is repeated by a client and logs become interweaved
        Dim msgMark As String = GetClientAddress()
        'create the default return value
        Dim retval As New CorePalletResponse(ErrorCode.Undefined_Unknown, msgNoDBConnection)
        'init objects
        Dim MyStation As StationMaster = Nothing
        Dim pcnt As String = String.Empty
        'create, open a transactionless sql connection to use for all the operations
        Using tSQL As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            'check connection
            If OpenConnection(tSQL, "") = False Then
                retval.SetError(ErrorCode.Internal_SP_ResultError, msgNoDBConnection)
            Else
                'check valid input values
                MyStation = FetchStation(tSQL, AuthToken)
                ' When FetchStation returns Nothing, no error is set here, so the caller gets the
                ' default Undefined_Unknown code with the no-connection message.
                If MyStation Is Nothing = True Then
                    'no station
                    'return error, invalid service token
                Else
                    ' A station that is found but flagged as errored passes its own code and
                    ' message straight through, and no event is raised for it.
                    If MyStation.IsError = True Then
                        retval.SetError(MyStation.ErrCode, MyStation.ErrMsg)
                    Else
                        'station is authorised
                        RaiseEvent ClientTransactionReceived(MyStation, "InternalPallets_GetByEPC")

                        ' A False result means the load itself failed. True with an empty list is
                        ' reported separately as Internal_NoResults, so clients can tell a
                        ' database error from a missing tag.
                        If TryLoadPalletsByKey(tSQL, EPC, pcnt, retval.PalletsList) = False Then
                            retval.SetError(ErrorCode.Internal_SP_ResultError, msgErrorGettingDBData)
                        Else
                            If retval.PalletsList.Count < 1 Then
                                retval.SetError(ErrorCode.Internal_NoResults, "No Results.")
                            Else
                                ' Only this branch clears the default error, so a successful
                                ' response always carries at least one pallet.
                                retval.ClearError()
                            End If
                        End If
                    End If
                End If
            End If
        End Using


        ' Timing covers the whole call, including the connection open and station lookup, and is
        ' logged on every path, including failures.
        lnsw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "{0}: InternalPallets_GetByEPC() execution took {1}ms ", msgMark, lnsw.ElapsedMilliseconds.ToString)


        Return retval
    End Function
#End Region


#Region " Product "

    ''' <summary>
    ''' Contract entry point. All logic is in the public Internal method, which can also be called
    ''' in process without WCF.
    ''' </summary>
    Public Function Product_Insert(AuthToken As String, Prod As Product) As CoreResponse Implements ICoreService.Product_Insert
        Return InternalProduct_Insert(AuthToken, Prod)
    End Function

    ''' <summary>
    ''' Saves a product inside a named transaction on a connection of its own. Commit happens only
    ''' when TrySaveProduct returns True, and every other outcome attempts a rollback.
    ''' </summary>
    Public Function InternalProduct_Insert(AuthToken As String, Prod As Product) As CoreResponse

        'this code MUST be entirely transaction safe- the core service may be used in a 'fast lane' process which can be called on from many different threads, on the same piece of hardware

        Dim lnsw As Stopwatch = Stopwatch.StartNew
        'the log message mark will be put first so all logs in this call stack can be easily related, even when the call is repeated by a client and logs become interweaved
        Dim msgMark As String = GetClientAddress()
        ' The response starts as an error and is cleared only once the station is authorised, so
        ' any early exit reports failure.
        Dim retval As New CoreResponse(ErrorCode.Undefined_Unknown, msgNoDBConnection)
        Dim MyStation As StationMaster = Nothing
        Dim bOK As Boolean = True

        Using tSQL As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            ' Each call opens its own connection, so concurrent calls share no connection or
            ' transaction state.
            If OpenConnection(tSQL, "") = True Then
                Dim tSQLCommand As SqlClient.SqlCommand = tSQL.CreateCommand
                MyStation = FetchStation(tSQL, AuthToken)
                If MyStation Is Nothing = True Then
                Else
                    If MyStation.IsError = True Then
                        retval.SetError(MyStation.ErrCode, MyStation.ErrMsg)
                    Else
                        Dim tSQLTransaction As SqlClient.SqlTransaction
                        ' The event is raised before the transaction begins, so listeners are told
                        ' about the call even when the save later fails and is rolled back.
                        RaiseEvent ClientTransactionReceived(MyStation, SqlTransactionName)
                        ' The transaction is attached to the command on the next line. SqlClient
                        ' refuses to run a command on a connection with a pending local
                        ' transaction unless the command's Transaction is set.
                        tSQLTransaction = tSQL.BeginTransaction(SqlTransactionName)

                        tSQLCommand.Transaction = tSQLTransaction
                        ' bOK is True on entry, so the save always runs. The flag then carries the
                        ' save result into the commit or rollback decision.
                        If bOK = True Then
                            retval.ClearError()
                            AppLogger.LogMsg(LogLevel.Debug, "InternalProduct_Insert() Calling Insert Function...")
                            bOK = TrySaveProduct(tSQLCommand, Prod, retval.ErrMsg)
                        End If
                        If bOK = True Then
                            Try
                                ' If the commit throws, the response reports it and a rollback is
                                ' attempted. A failed rollback is only logged.
                                tSQLTransaction.Commit()
                                retval.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "InternalProduct_Insert() ERROR during 'COMMIT' data to table 'Product': {0}", ex.Message)
                                retval.SetError(ErrorCode.Internal_SP_ResultError, ex.Message)
                                Try
                                    bOK = False
                                    tSQLTransaction.Rollback()
                                Catch exRB As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "InternalProduct_Insert() ERROR trying to 'Roll Back' data changess: {0}", exRB.Message)
                                End Try
                            End Try
                        Else
                            Try
                                retval.SetError(ErrorCode.Internal_SP_ResultError, retval.ErrMsg)
                                tSQLTransaction.Rollback()
                            Catch exRB As Exception
                                AppLogger.LogMsg(LogLevel.Error, "InternalProduct_Insert() ERROR trying to 'Roll Back' data changess: {0}", exRB.Message)
                            End Try
                        End If
                    End If
                End If
            Else
                ' Reached only when the connection cannot be opened. No station check or event
                ' happens in that case.
                retval.SetError(ErrorCode.Internal_SP_ResultError, msgNoDBConnection)
            End If
            ' The connection is closed explicitly here. The Using block still disposes it on every
            ' path, including when an exception escapes.
            If tSQL.State = ConnectionState.Open Then
                tSQL.Close()
            End If
        End Using

        lnsw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "{2}----: InternalProduct_Insert() execution took {3}ms ", DateTime.Now.ToString, "***", msgMark, lnsw.ElapsedMilliseconds.ToString)
        ' CurrentTime is stamped after the transaction has finished, so it is the server time at
        ' reply, not at request.
        retval.CurrentTime = DateTime.Now
        Return retval
    End Function

    ''' <summary>
    ''' Contract entry point. It delegates directly to the Internal method.
    ''' </summary>
    Public Function Product_Update(AuthToken As String, Prod As Product) As CoreResponse Implements ICoreService.Product_Update
        Return InternalProduct_Update(AuthToken, Prod)
    End Function

    ''' <summary>
    ''' Same flow as the insert, except that the save message is collected in sErrMsg and is copied
    ''' into the response only on the rollback path.
    ''' </summary>
    Public Function InternalProduct_Update(AuthToken As String, Prod As Product) As CoreResponse

        'this code MUST be entirely transaction safe- the core service may be used in a 'fast lane' process which can be called on from many different threads, on the same piece of hardware

        Dim lnsw As Stopwatch = Stopwatch.StartNew
        'the log message mark will be put first so all logs in this call stack can be easily related, even when the call is repeated by a client and logs become interweaved
        Dim msgMark As String = GetClientAddress()
        Dim retval As New CoreResponse(ErrorCode.Undefined_Unknown, msgNoDBConnection)
        Dim MyStation As StationMaster = Nothing
        Dim bOK As Boolean = True
        ' sErrMsg holds the save message apart from the response, which was already cleared before
        ' the save.
        Dim sErrMsg As String = ""
        Using tSQL As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            ' Each call opens its own connection, so concurrent calls share no connection or
            ' transaction state.
            If OpenConnection(tSQL, "") = True Then
                Dim tSQLCommand As SqlClient.SqlCommand = tSQL.CreateCommand
                MyStation = FetchStation(tSQL, AuthToken)
                If MyStation Is Nothing = True Then
                Else
                    If MyStation.IsError = True Then
                        retval.SetError(MyStation.ErrCode, MyStation.ErrMsg)
                    Else
                        Dim tSQLTransaction As SqlClient.SqlTransaction
                        RaiseEvent ClientTransactionReceived(MyStation, SqlTransactionName)
                        tSQLTransaction = tSQL.BeginTransaction(SqlTransactionName)

                        tSQLCommand.Transaction = tSQLTransaction
                        If bOK = True Then
                            retval.ClearError()
                            AppLogger.LogMsg(LogLevel.Debug, "InternalProduct_Update() Calling Update Function...")
                            bOK = TryUpdateProduct(tSQLCommand, Prod, sErrMsg)
                        End If
                        If bOK = True Then
                            Try
                                tSQLTransaction.Commit()
                                retval.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "InternalProduct_Update() ERROR during 'COMMIT' data to table 'Product': {0}", ex.Message)
                                retval.SetError(ErrorCode.Internal_SP_ResultError, ex.Message)
                                Try
                                    bOK = False
                                    tSQLTransaction.Rollback()
                                Catch exRB As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "InternalProduct_Update() ERROR trying to 'Roll Back' data changess: {0}", exRB.Message)
                                End Try
                            End Try
                        Else
                            Try
                                ' Set before the rollback, so a rollback that throws still leaves
                                ' the error in the response.
                                retval.SetError(ErrorCode.Internal_SP_ResultError, sErrMsg)
                                tSQLTransaction.Rollback()
                            Catch exRB As Exception
                                AppLogger.LogMsg(LogLevel.Error, "InternalProduct_Update() ERROR trying to 'Roll Back' data changess: {0}", exRB.Message)
                            End Try
                        End If
                    End If
                End If
            Else
                retval.SetError(ErrorCode.Internal_SP_ResultError, msgNoDBConnection)
            End If
            If tSQL.State = ConnectionState.Open Then
                tSQL.Close()
            End If
        End Using

        lnsw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "{2}----: InternalProduct_Update() execution took {3}ms ", DateTime.Now.ToString, "***", msgMark, lnsw.ElapsedMilliseconds.ToString)
        retval.CurrentTime = DateTime.Now
        Return retval
    End Function


    ''' <summary>
    ''' Contract entry point. It delegates directly to the Internal method.
    ''' </summary>
    Public Function Products_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreProductResponse Implements ICoreService.Products_GetByRecordId
        Return InternalProducts_GetByRecordId(AuthToken, RecordId)
    End Function

    ''' <summary>
    ''' Same result rules as the pallet lookup: a load failure, an empty list and a found record
    ''' each give a distinct code.
    ''' </summary>
    Public Function InternalProducts_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreProductResponse

        'this code MUST be entirely transaction safe- the core service may be used in a 'fast lane' process which can be called on from many different threads, on the same piece of hardware

        Dim lnsw As Stopwatch = Stopwatch.StartNew
        'the log message mark will be put first so all logs in this call stack can be easily related, even when the call is repeated by a client and logs become interweaved
        Dim msgMark As String = GetClientAddress()
        'create the default return value
        Dim retval As New CoreProductResponse(ErrorCode.Undefined_Unknown, msgNoDBConnection)
        'init objects
        Dim MyStation As StationMaster = Nothing
        Dim pcnt As String = String.Empty
        'create, open a transactionless sql connection to use for all the operations
        Using tSQL As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            'check connection
            If OpenConnection(tSQL, "") = False Then
                retval.SetError(ErrorCode.Internal_SP_ResultError, msgNoDBConnection)
            Else
                'check valid input values
                MyStation = FetchStation(tSQL, AuthToken)
                If MyStation Is Nothing = True Then
                    'no station
                    'return error, invalid service token
                Else
                    If MyStation.IsError = True Then
                        retval.SetError(MyStation.ErrCode, MyStation.ErrMsg)
                    Else
                        'station is authorised
                        RaiseEvent ClientTransactionReceived(MyStation, "Products_GetByRecordId")

                        ' The record id is passed straight to the loader, and the list is filled
                        ' in place on the response object.
                        If TryLoadProducts(tSQL, RecordId, pcnt, retval.ProductList) = False Then
                            retval.SetError(ErrorCode.Internal_SP_ResultError, msgErrorGettingDBData)
                        Else
                            If retval.ProductList.Count < 1 Then
                                retval.SetError(ErrorCode.Internal_NoResults, "No Results.")
                            Else
                                retval.ClearError()
                            End If
                        End If
                    End If
                End If
            End If
        End Using
        lnsw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "{0}----: InternalProducts_GetByRecordId() execution took {1}ms ", msgMark, lnsw.ElapsedMilliseconds.ToString)


        Return retval
    End Function

    ''' <summary>
    ''' Contract entry point. It delegates directly to the Internal method.
    ''' </summary>
    Public Function Products_GetBySKU(AuthToken As String, SKU As String) As CoreProductResponse Implements ICoreService.Products_GetBySKU
        Return InternalProducts_GetBySKU(AuthToken, SKU)
    End Function


    ''' <summary>
    ''' Same flow as the record id lookup, keyed on the product code string.
    ''' </summary>
    Public Function InternalProducts_GetBySKU(AuthToken As String, SKU As String) As CoreProductResponse

        Dim lnsw As Stopwatch = Stopwatch.StartNew
        'the log message mark will be put first so all logs in this call stack can be easily related, even when the call is repeated by a client and logs become interweaved
        Dim msgMark As String = GetClientAddress()
        'create the default return value
        Dim retval As New CoreProductResponse(ErrorCode.Undefined_Unknown, msgNoDBConnection)
        'init objects
        Dim MyStation As StationMaster = Nothing
        Dim pcnt As String = String.Empty
        'create, open a transactionless sql connection to use for all the operations
        Using tSQL As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            'check connection
            If OpenConnection(tSQL, "") = False Then
                retval.SetError(ErrorCode.Internal_SP_ResultError, msgNoDBConnection)
            Else
                'check valid input values
                MyStation = FetchStation(tSQL, AuthToken)
                If MyStation Is Nothing = True Then
                    'no station
                    'return error, invalid service token
                Else
                    If MyStation.IsError = True Then
                        retval.SetError(MyStation.ErrCode, MyStation.ErrMsg)
                    Else
                        'station is authorised
                        RaiseEvent ClientTransactionReceived(MyStation, "Products_GetBySKU")

                        ' A False result means a load failure, and True with no rows means no
                        ' product matched this code.
                        If LoadProductsByCode(tSQL, SKU, pcnt, retval.ProductList) = False Then
                            retval.SetError(ErrorCode.Internal_SP_ResultError, msgErrorGettingDBData)
                        Else
                            If retval.ProductList.Count < 1 Then
                                retval.SetError(ErrorCode.Internal_NoResults, "No Results.")
                            Else
                                retval.ClearError()
                            End If
                        End If
                    End If
                End If
            End If
        End Using

        lnsw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "{0}----: InternalProducts_GetBySKU() execution took {1}ms ", msgMark, lnsw.ElapsedMilliseconds.ToString)

        Return retval
    End Function

    ''' <summary>
    ''' Contract entry point. It delegates to the Shared Internal method.
    ''' </summary>
    Public Function Products_GetByGTIN(AuthToken As String, GTIN As Long) As CoreProductResponse Implements ICoreService.Products_GetByGTIN
        Return InternalProducts_GetByGTIN(AuthToken, GTIN)
    End Function

    ''' <summary>
    ''' Declared Shared, so it runs without a service instance. Everything it calls unqualified,
    ''' including GetClientAddress, FetchStation, OpenConnection, LoadProductsById and the
    ''' ClientTransactionReceived event, must be Shared as well.
    ''' </summary>
    Public Shared Function InternalProducts_GetByGTIN(AuthToken As String, GTIN As Long) As CoreProductResponse

        Dim lnsw As Stopwatch = Stopwatch.StartNew
        'the log message mark will be put first so all logs in this call stack can be easily related, even when the call is repeated by a client and logs become interweaved
        Dim msgMark As String = GetClientAddress()
        'create the default return value
        Dim retval As New CoreProductResponse(ErrorCode.Undefined_Unknown, msgNoDBConnection)
        'init objects
        Dim MyStation As StationMaster = Nothing
        Dim pcnt As String = String.Empty
        'create, open a transactionless sql connection to use for all the operations
        Using tSQL As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            'check connection
            If OpenConnection(tSQL, "") = False Then
                retval.SetError(ErrorCode.Internal_SP_ResultError, msgNoDBConnection)
            Else
                'check valid input values
                MyStation = FetchStation(tSQL, AuthToken)
                If MyStation Is Nothing = True Then
                    'no station
                    'return error, invalid service token
                Else
                    If MyStation.IsError = True Then
                        retval.SetError(MyStation.ErrCode, MyStation.ErrMsg)
                    Else
                        'station is authorised
                        RaiseEvent ClientTransactionReceived(MyStation, "Products_GetByGTIN")

                        ' GTIN arrives as a Long, so a 14 digit GTIN fits well under
                        ' Long.MaxValue, but leading zeros are gone: 00012345678905 arrives here
                        ' as 12345678905.
                        If LoadProductsById(tSQL, GTIN, pcnt, retval.ProductList) = False Then
                            retval.SetError(ErrorCode.Internal_SP_ResultError, msgErrorGettingDBData)
                        Else
                            If retval.ProductList.Count < 1 Then
                                retval.SetError(ErrorCode.Internal_NoResults, "No Results.")
                            Else
                                retval.ClearError()
                            End If
                        End If
                    End If
                End If
            End If
        End Using

        lnsw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "{0}----: InternalProducts_GetByGTIN() execution took {1}ms ", msgMark, lnsw.ElapsedMilliseconds.ToString)

        Return retval
    End Function

    ''' <summary>
    ''' Contract entry point. It delegates directly to the Internal method.
    ''' </summary>
    Public Function Products_GetALL(AuthToken As String) As CoreProductResponse Implements ICoreService.Products_GetALL
        Return InternalProducts_GetALL(AuthToken)
    End Function

    ''' <summary>
    ''' Returns every product. An empty table is reported as Internal_NoResults rather than as an
    ''' empty success.
    ''' </summary>
    Public Function InternalProducts_GetALL(AuthToken As String) As CoreProductResponse

        Dim lnsw As Stopwatch = Stopwatch.StartNew
        'the log message mark will be put first so all logs in this call stack can be easily related, even when the call is repeated by a client and logs become interweaved
        Dim msgMark As String = GetClientAddress()
        'create the default return value
        Dim retval As New CoreProductResponse(ErrorCode.Undefined_Unknown, msgNoDBConnection)
        'init objects
        Dim MyStation As StationMaster = Nothing
        Dim pcnt As String = String.Empty
        'create, open a transactionless sql connection to use for all the operations
        Using tSQL As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
            'check connection
            If OpenConnection(tSQL, "") = False Then
                retval.SetError(ErrorCode.Internal_SP_ResultError, msgNoDBConnection)
            Else
                'check valid input values
                MyStation = FetchStation(tSQL, AuthToken)
                If MyStation Is Nothing = True Then
                    'no station
                    'return error, invalid service token
                Else
                    If MyStation.IsError = True Then
                        retval.SetError(MyStation.ErrCode, MyStation.ErrMsg)
                    Else
                        'station is authorised
                        RaiseEvent ClientTransactionReceived(MyStation, "Products_GetAll")

                        ' LoadProducts takes no filter or limit argument, and the list is filled
                        ' in place on the response.
                        If LoadProducts(tSQL, pcnt, retval.ProductList) = False Then
                            retval.SetError(ErrorCode.Internal_SP_ResultError, msgErrorGettingDBData)
                        Else
                            If retval.ProductList.Count < 1 Then
                                retval.SetError(ErrorCode.Internal_NoResults, "No Results.")
                            Else
                                retval.ClearError()
                            End If
                        End If
                    End If
                End If
            End If
        End Using

        lnsw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "{0}----: InternalProducts_GetAll() execution took {1}ms ", msgMark, lnsw.ElapsedMilliseconds.ToString)

        Return retval
    End Function

#End Region

#Region " TableMaster "

    ''' <summary>
    ''' Contract entry point. It delegates directly to the Internal method.
    ''' </summary>
    Public Function TableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Insert
        Return InternalTableMaster_Insert(AuthToken, pTableMaster)
    End Function

#End Region


End Class
End Namespace
