Imports System.Data.SqlClient

Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal

Namespace RenroVo.Mivivio.Core
    Partial Public Class RenroVoCoreService
        Implements ICoreService

#Region "Pallet/Bundle Associations (RFID)"

        ''' <summary>
        ''' Process a single observation
        ''' </summary>
        ''' <param name="Obs">Observation tag</param>
        Friend Shared Function ProcessObservation(AuthToken As String, Obs As Observation) As CoreResponse
            Dim sw As Stopwatch = Stopwatch.StartNew()

            ' Resolved before the connection opens, so a database failure can still be logged with
            ' the caller.
            Dim CallerAddress As String = GetClientAddress()

            ' Every path that never calls ClearError or SetError returns this default. That
            ' includes a token with no station, and a tag that fails to parse.
            Dim Response As CoreResponse = New CoreResponse(ErrorCode.UNEXPECTED, "Unknown Error.")

            Dim sm As StationMaster = Nothing
            Dim goodToGo As Boolean = True

            Dim sErrMsg As String = String.Empty

            Using con As SqlConnection = New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())

                ' Open up connection to the DB
                Dim sErrMsg2 As String = ""
                If OpenConnection(con, sErrMsg2) Then

                    ' Create a new command object
                    Dim com As SqlCommand = con.CreateCommand()

                    ' Look at the Token - what client does it map to?
                    sm = FetchStation(con, AuthToken)
                    If sm IsNot Nothing Then

                        ' Check for any errors
                        If sm.IsError Then
                            Response.SetError(sm.ErrCode, sm.ErrMsg)
                        Else
                            ' Fire the Client Transaction Event
                            RaiseEvent ClientTransactionReceived(sm, "Log Observation")

                            Dim ObsSGTIN96 As TDS.SGTIN96 = Nothing
                            Dim ObsTag96SGTIN As Tag96SGTIN = Nothing
                            ' A bad tag is only logged. No transaction is opened and the response
                            ' keeps its default error.
                            Try
                                ObsSGTIN96 = Obs.SGTIN96Tag
                                ObsTag96SGTIN = New Tag96SGTIN(ObsSGTIN96)
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "{0}", ex.Message)
                            End Try

                            If ObsSGTIN96 IsNot Nothing AndAlso ObsTag96SGTIN IsNot Nothing Then
                                Dim newTrans As SqlTransaction = con.BeginTransaction("LOG_OBSERVATION")
                                com.Transaction = newTrans

                                ' Set station name
                                Obs.StationName = sm.Name

                                ' goodToGo is True on entry, so the save runs here, after the
                                ' station name has been copied onto the observation.
                                If goodToGo Then
                                    Response.ClearError()
                                    AppLogger.LogMsg(LogLevel.Debug, "Save observation")
                                    goodToGo = SaveObservation(com, ObsSGTIN96, ObsTag96SGTIN, Obs, sErrMsg)
                                Else
                                    Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, sErrMsg)
                                End If

                                ' Filter value 1 looks the tag up with TryGetBundleIdByEpc, and
                                ' filter value 6 with TryAddNewPallet. An id above zero means
                                ' the tag is already stored, so only a record is added; otherwise
                                ' a full insert runs. For 1 and 6 these steps run only after a
                                ' successful SaveObservation, and their result then replaces it in
                                ' goodToGo. Any other filter value keeps it.
                                If goodToGo AndAlso ObsSGTIN96 IsNot Nothing Then
                                    If ObsSGTIN96.FilterValue = 1 Then
                                        Dim SGTIN96TagId As Long = 0
                                        ' The hex string of the parsed tag is the lookup key. The
                                        ' id stays 0 when the lookup finds nothing.
                                        TryGetBundleIdByEpc(com, ObsSGTIN96.GetHexString(), sErrMsg, SGTIN96TagId)
                                        If SGTIN96TagId > 0 Then
                                            goodToGo = SaveObservationRecord(com, Obs, sErrMsg)
                                        Else
                                            goodToGo = InsertObservation(com, Obs, sErrMsg)
                                        End If
                                    ElseIf ObsSGTIN96.FilterValue = 6 Then
                                        Dim PalletTagId As Long = 0
                                        TryAddNewPallet(com, ObsSGTIN96.GetHexString(), sErrMsg, PalletTagId)
                                        If PalletTagId > 0 Then
                                            goodToGo = TryInsertRawObservation(com, Obs, sErrMsg)
                                        Else
                                            goodToGo = TryInsertObservation(com, Obs, sErrMsg)
                                        End If
                                    End If
                                Else
                                    goodToGo = False
                                End If

                                ' GoTo Tail after a commit, or after a failed commit, skips the
                                ' rollback block below. That block must therefore only be reached
                                ' when goodToGo is False.
                                If goodToGo Then
                                    Try
                                        newTrans.Commit()
                                        Response.ClearError()
                                        ' The stored read goes out to the stations subscribed through ICoreService.
                                        RaiseEvent RFIDTagRead(New RFIDTagReadInfo With {.ObservationTime = Obs.ObservationTime, .EPCData = Obs.EPCData, .SerializedTID = Obs.SerializedTID, .Portal = CInt(Val(Obs.Portal)),
                                            .StationName = Obs.StationName, .Antenna = Obs.Antenna, .ObsType = Obs.ObsType, .ErrorCode = Obs.ErrorCode, .Code1 = Obs.Code1})
                                        GoTo Tail
                                    Catch ex As Exception
                                        AppLogger.LogMsg(LogLevel.Error, "Commit Transaction Error ({0})", ex.Message)
                                        Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, ex.Message)
                                        Try
                                            goodToGo = False
                                            ' goodToGo is cleared before the rollback attempt, so
                                            ' it reads False even if the rollback itself throws.
                                            newTrans.Rollback()
                                        Catch ex2 As Exception
                                            AppLogger.LogMsg(LogLevel.Error, "Rollback Transaction Error ({0})", ex2.Message)
                                        End Try
                                        GoTo Tail
                                    End Try
                                End If

                                ' Reached only when a save step failed. The response carries the
                                ' step's message under NO_DATABASE_CONNECTION, and the transaction
                                ' is undone.
                                Try
                                    AppLogger.LogMsg(LogLevel.Debug, "Rolling back transaction")
                                    Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, sErrMsg)
                                    newTrans.Rollback()
                                Catch ex As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "Rollback Transaction Error ({0})", ex.Message)
                                End Try
                            End If
                        End If
                    End If
                Else
                    ' We have no connection to the DB, and should not proceed
                    Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, "No database connection")
                End If

' The label is inside the Using block, so every jump here still closes the connection and then
' disposes it.
Tail:
                ' Close the connection
                If con.State = ConnectionState.Open Then
                    con.Close()
                End If
            End Using

            sw.Stop()

            ' Logged on every path, including failures. The time covers opening the connection
            ' through to closing it.
            AppLogger.LogMsg(LogLevel.Debug, "[{0}] Log Pallet_Bundles, AuthToken: {1}, Method: {2}, Execution time: ({3} msec)", DateTime.Now.ToString(), AuthToken, CallerAddress, sw.ElapsedMilliseconds.ToString())

            ' Stamped on every response, whether it succeeded or failed.
            Response.CurrentTime = DateTime.Now

            Return Response
        End Function

        ''' <summary>
        ''' Log an initialization observation
        ''' </summary>
        ''' <param name="Obs">Observation tag</param>
        Public Function LogInitialization(AuthToken As String, Obs As Observation) As CoreResponse Implements ICoreService.LogInitialization
            ' Routes through ProcessObservation rather than InternalLogInitialization, so the
            ' filter-value handling there applies to initialization reads.
            Return ProcessObservation(AuthToken, Obs)
        End Function

        ''' <summary>
        ''' Initialization data
        ''' </summary>
        ''' <param name="Init">Observation tag</param>
        Public Function InternalLogInitialization(AuthToken As String, Init As Observation) As CoreResponse
            Dim sw As Stopwatch = Stopwatch.StartNew()

            ' Captured up front so that the closing log line can name the caller on every path.
            Dim CallerAddress As String = GetClientAddress()

            Dim Response As CoreResponse = New CoreResponse(ErrorCode.UNEXPECTED, "Unknown Error.")

            Dim sm As StationMaster = Nothing
            Dim goodToGo As Boolean = True

            ' Encapsulate nonPDO dB calls in a transaction
            Using con As SqlConnection = New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())

                ' Open up connection to the DB
                Dim sErrMsg As String = ""
                Dim dbOk = OpenConnection(con, sErrMsg)

                If Not dbOk Then
                    ' We have no connection to the DB, and should not proceed
                    ' Do not perform any processing/loggning    
                    Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, "No database connection")
                    ' Tail sits after End Using, so this jump leaves the Using block and the
                    ' connection is disposed on the way out.
                    GoTo Tail
                End If

                ' Create a new command object
                Dim com As SqlCommand = con.CreateCommand()

                ' Look at the Token - what client does it map to?
                sm = FetchStation(con, AuthToken)
                ' No station for the token leaves the default UNEXPECTED error in the response.
                If sm Is Nothing Then
                    GoTo Tail
                End If

                ' Check for any errors
                If sm.IsError Then
                    Response.SetError(sm.ErrCode, sm.ErrMsg)
                    GoTo Tail
                End If

                ' Fire the Client Transaction Event
                RaiseEvent ClientTransactionReceived(sm, "Log Initialization")

                ' Each of these opperations on the nonPDOs are done into a large transaction
                Dim newTrans As SqlTransaction = con.BeginTransaction("LOG_INITIALIZATION")
                ' Every command run through com after this point joins the transaction. Each
                ' command in the transaction must use this same com object.
                com.Transaction = newTrans

                ' Set station name
                Init.StationName = sm.Name

                ' (2) Try to update the station's tag info on the server
                If goodToGo Then
                    Response.ClearError()
                    AppLogger.LogMsg(LogLevel.Debug, "Set SGTIN data")
                    goodToGo = InsertObservation(com, Init, Response.ErrMsg)
                End If

                If goodToGo Then
                    Try
                        newTrans.Commit()
                        Response.ClearError()
                        GoTo Tail
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Error, "Commit Transaction Error ({0})", ex.Message)
                        Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, ex.Message)
                        Try
                            goodToGo = False
                            newTrans.Rollback()
                        Catch ex2 As Exception
                            AppLogger.LogMsg(LogLevel.Error, "Rollback Transaction Error ({0})", ex2.Message)
                        End Try
                        GoTo Tail
                    End Try
                End If

                ' Reached only when the insert step failed; a commit failure jumps past this
                ' line. The response carries the insert's message.
                Try
                    Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, Response.ErrMsg)
                    newTrans.Rollback()
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "Rollback Transaction Error ({0})", ex.Message)
                End Try
            End Using

Tail:

            sw.Stop()

            AppLogger.LogMsg(LogLevel.Debug, "[{0}] Log Initialization, AuthToken: {1}, Method: {2}, Execution time: ({3} msec)", DateTime.Now.ToString(), AuthToken, CallerAddress, sw.ElapsedMilliseconds.ToString())

            Response.CurrentTime = DateTime.Now

            Return Response
        End Function

        ''' <summary>
        ''' Associate Pallet with Bundles
        ''' </summary>
        Public Function PalletBundleAssocInsert(AuthToken As String, PalletBndls As Pallet_Bundles) As CoreResponse Implements ICoreService.PalletBundleAssocInsert
            Return InternalPalletBundleAssocInsert(AuthToken, PalletBndls)
        End Function

        ''' <summary>
        ''' Log the Pallet and its Bundles
        ''' </summary>
        ''' <param name="PalletBndls">Pallet with its bundle list</param>
        Public Function InternalPalletBundleAssocInsert(AuthToken As String, PalletBndls As Pallet_Bundles) As CoreResponse
            Dim sw As Stopwatch = Stopwatch.StartNew()

            Dim CallerAddress As String = GetClientAddress()

            Dim Response As CoreResponse = New CoreResponse(ErrorCode.UNEXPECTED, "Unknown Error.")

            Dim sm As StationMaster = Nothing
            Dim goodToGo As Boolean = True

            Dim sErrMsg As String = String.Empty

            ' Encapsulate nonPDO dB calls in a transaction
            Using con As SqlConnection = New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())

                ' Open up connection to the DB
                Dim sErrMsg3 As String = ""
                Dim dbOk = OpenConnection(con, sErrMsg3)

                If Not dbOk Then
                    ' We have no connection to the DB, and should not proceed
                    ' Do not perform any processing/loggning    
                    Response.SetError(ErrorCode.NO_DATABASE_CONNECTION, "No database connection")
                    GoTo Tail
                End If

                ' Create a new command object
                Dim com As SqlCommand = con.CreateCommand()

                ' Look at the Token - what client does it map to?
                sm = FetchStation(con, AuthToken)
                If sm Is Nothing Then
                    GoTo Tail
                End If

                ' Check for any errors
                If sm.IsError Then
                    Response.SetError(sm.ErrCode, sm.ErrMsg)
                    GoTo Tail
                End If

                ' Fire the Client Transaction Event
                RaiseEvent ClientTransactionReceived(sm, "Log Pallet BundleAssoc")

                ' Create the pallet Observation
                Dim PalletObs As Observation = Nothing
                Dim PalletSGTIN96 As RenleTro.RFID.EPCglobal.TDS.SGTIN96 = Nothing
                Dim PalletTag96SGTIN As Tag96SGTIN = Nothing
                Dim PalletEPC = String.Empty
                ' Any exception while building the pallet observation or parsing its tag clears
                ' goodToGo. The transaction below is still begun, and it is rolled back in the
                ' Else branch.
                Try
                    ' The value 1 passed here is the same one each bundle observation below is
                    ' given.
                    PalletObs = New Observation(PalletBndls.ThePallet.ObservationTime, PalletBndls.ThePallet.TagId, 1, PalletBndls.ThePallet.ObsType)
                    PalletObs.ObsType = PalletBndls.ThePallet.ObsType
                    PalletObs.StationName = sm.Name
                    PalletObs.Status = PalletBndls.ThePallet.Status
                    PalletObs.TagId = PalletBndls.ThePallet.TagId
                    PalletObs.Antenna = PalletBndls.ThePallet.Antenna
                    PalletObs.Code1 = PalletBndls.ThePallet.Code1
                    PalletObs.ErrorCode = PalletBndls.ThePallet.ErrorCode
                    PalletObs.Type = PalletBndls.ThePallet.Type
                    PalletObs.EPCData = PalletBndls.ThePallet.RFIDEPC
                    PalletObs.PalletEPC = PalletBndls.ThePallet.RFIDEPC

                    PalletObs.Portal = PalletBndls.ThePallet.Portal
                    PalletObs.SerializedTID = PalletBndls.ThePallet.RFIDTID

                    PalletSGTIN96 = PalletObs.SGTIN96Tag
                    PalletTag96SGTIN = New Tag96SGTIN(PalletSGTIN96)

                    PalletEPC = PalletBndls.ThePallet.RFIDEPC

                Catch ex As Exception
                    goodToGo = False
                    AppLogger.LogMsg(LogLevel.Error, "{0}", ex.Message)
                End Try

                ' Each of these opperations on the PDOs are done into a large transaction
                Dim newTrans As SqlTransaction = con.BeginTransaction("LOG_PALLET")
                com.Transaction = newTrans

                ' Set the Pallet Tag
                If goodToGo Then
                    goodToGo = SaveObservation(com, PalletSGTIN96, PalletTag96SGTIN, PalletObs, sErrMsg)

                    ' Check for EPC changes then published if needed
                    If goodToGo Then
                        ' An SGTIN-96 lookup finding an id above zero means the pallet tag is
                        ' already stored, so only the raw read is inserted. Otherwise the full
                        ' observation is inserted.
                        If Not PalletSGTIN96 Is Nothing Then
                            Dim SGTIN96TagId As Long = 0
                            TryAddNewPallet(com, PalletSGTIN96.GetHexString(), sErrMsg, SGTIN96TagId)
                            AppLogger.LogMsg(LogLevel.Debug, "The tagid: {0}", SGTIN96TagId.ToString())

                            If SGTIN96TagId > 0 Then
                                goodToGo = TryInsertRawObservation(com, PalletObs, sErrMsg)
                            Else
                                goodToGo = TryInsertObservation(com, PalletObs, sErrMsg)
                            End If
                        End If
                    Else
                        goodToGo = False
                    End If

                    ' Iterate through the bundles and log
                    If goodToGo Then
                        ' Each bundle's read is logged inside the pallet's transaction, so the
                        ' pallet and its bundles are committed together. Once goodToGo turns
                        ' False, later bundles are still walked but not logged. An empty
                        ' BundleList commits the pallet alone. BundleList must not be Nothing,
                        ' because this loop is outside any Try.
                        For Each aBundle In PalletBndls.BundleList
                            ' Create a new Observation for each bundle
                            Dim BundleObs As Observation = Nothing
                            Dim BundleSGTIN96 As TDS.SGTIN96 = Nothing
                            Dim SGTIN96TagId As Long = 0

                            ' Create the Observation and determine if we need to create a new SGTIN
                            Try
                                BundleObs = New Observation(aBundle.ObservationTime, aBundle.TagId, 1, aBundle.ObsType)
                                BundleObs.Antenna = aBundle.Antenna
                                BundleObs.Code1 = aBundle.Code1
                                BundleObs.EPCData = aBundle.RFIDEPC
                                BundleObs.ErrorCode = aBundle.ErrorCode
                                BundleObs.Portal = aBundle.Portal
                                BundleObs.SerializedTID = aBundle.RFIDTID
                                BundleObs.StationName = sm.Name
                                BundleObs.Type = aBundle.Type
                                BundleObs.Status = aBundle.Status
                                BundleObs.PalletEPC = PalletEPC ' The trick is that the bundle references it's parent pallet's EPC
                                BundleSGTIN96 = BundleObs.SGTIN96Tag
                                ' Built only inside the Try, so an exception from the Tag96SGTIN
                                ' constructor counts as a bad bundle.
                                Dim BundleTag96SGTIN As New Tag96SGTIN(BundleSGTIN96)

                            Catch ex As Exception
                                goodToGo = False
                                AppLogger.LogMsg(LogLevel.Error, "{0}", ex.Message)
                                Continue For
                            End Try

                            ' Log the Bundle Observation
                            If goodToGo Then
                                ' Get the TagId for this SGTIN96 tag (it may be the 1st time we've seen it)
                                TryGetBundleIdByEpc(com, BundleSGTIN96.GetHexString(), sErrMsg, SGTIN96TagId)
                                AppLogger.LogMsg(LogLevel.Debug, "The SGTIN96 TagId: {0}", SGTIN96TagId.ToString())

                                ' Known tag: only the observation record is added. Unknown tag:
                                ' the full insert also registers the tag.
                                If SGTIN96TagId > 0 Then ' This SGTIN96 EPCEncoding was known and added to the dB already
                                    goodToGo = SaveObservationRecord(com, BundleObs, sErrMsg)
                                Else
                                    goodToGo = InsertObservation(com, BundleObs, sErrMsg)
                                End If
                            End If

                        Next

                    End If

                    ' Only a successful commit clears the response. Every other outcome returns
                    ' the default UNEXPECTED error, and sErrMsg is never copied into the response.
                    If goodToGo Then
                        Try
                            newTrans.Commit()
                            Response.ClearError()
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.Error, "Commit Transaction Error ({0})", ex.Message)
                            Try
                                goodToGo = False
                                newTrans.Rollback()
                            Catch ex2 As Exception
                                AppLogger.LogMsg(LogLevel.Error, "Rollback Transaction Error ({0})", ex2.Message)
                            End Try
                        End Try
                    End If
                Else
                    Try
                        newTrans.Rollback()
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Error, "Rollback Transaction Error ({0})", ex.Message)
                    End Try
                End If

' Reached by the early exits and by falling through. Closing here is harmless, because the Using
' block also disposes the connection.
Tail:
                ' Close the connection
                If con.State = ConnectionState.Open Then con.Close()

            End Using

            sw.Stop()

            ' The execution time measured here includes every bundle, so it grows with the size of
            ' BundleList.
            AppLogger.LogMsg(LogLevel.Debug, "[{0}] Log Pallet_Bundles, AuthToken: {1}, Method: {2}, Execution time: ({3} msec)", DateTime.Now.ToString(), AuthToken, CallerAddress, sw.ElapsedMilliseconds.ToString())

            Response.CurrentTime = DateTime.Now

            Return Response
        End Function

        ''' <summary>
        ''' Update Pallet-Bundles
        ''' </summary>
        Public Function Bundles_UpdatePallets(AuthToken As String, pPalletBundles As Pallet_Bundles) As CoreResponse Implements ICoreService.Bundles_UpdatePallets
            Return InternalBundles_UpdatePallets(AuthToken, pPalletBundles)
        End Function

#End Region

    End Class

End Namespace
