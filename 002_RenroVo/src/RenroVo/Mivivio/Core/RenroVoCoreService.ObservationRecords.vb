' Reads observation rows for a time window from SQL Server into ObservationLog objects, and writes
' observation, pallet, EPC-to-TID link and track records; it also deletes link records by key.
' Every method is Shared and works through a connection or SqlCommand that the caller supplies, so
' one command can be reused across calls. Each writer clears its parameters, sets its statement,
' binds values, opens the connection if it is not open, runs the statement and reports success
' only when at least one row was affected. No method lets an exception escape: each catches it,
' copies its message into errMsg, logs it and returns False. Only InsertEpcTid closes the
' connection afterwards; the other writers leave it open.
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports Westwind.Utilities
Imports System.Data.SqlClient
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.Data

Namespace RenroVo.Mivivio.Core

    Partial Public Class RenroVoCoreService
        Implements RenleTro.RenroVo.Mivivio.Core.ICoreService

#Region "Core observation log"

#Region "Methods"

        ''' <summary>
        ''' Fetches the observations for a given time window
        ''' </summary>
        ''' <param name="timeFrom">First time in window</param>
        ''' <param name="timeTo">Last time in window</param>
        ''' <param name="errMsg">
        ''' If an error occurs, write the exception msg to 
        ''' this variable
        ''' </param>
        ''' <param name="obsList">
        ''' The observations found; an empty list if there are none
        ''' </param>
        ''' <returns>
        ''' Returns TRUE if at least one observation was found.
        ''' If exception occurs return FALSE and exception message in errMsg
        ''' </returns>
        Private Shared Function GetObservationLogs(ByVal dbConnx As System.Data.SqlClient.SqlConnection, ByVal timeFrom As DateTime, ByVal timeTo As DateTime, ByRef errMsg As String, ByRef obsList As List(Of ObservationLog)) As Boolean
            ' Stays False until the first row is read, so an empty window and a failure both
            ' return False. Only errMsg tells them apart, because it is written only when an
            ' exception occurs.
            Dim bReturnVal As Boolean = False
            ' A new list is assigned before the query, so callers never receive Nothing. If an
            ' exception occurs partway through reading, the rows added before it stay in the list.
            obsList = New List(Of ObservationLog)
            Try
                ' The connection is used as given and is not opened here. If it is closed,
                ' ExecuteReader throws and the method returns False with that message.
                Using sqlcmd As SqlCommand = dbConnx.CreateCommand()
                    ' Both bounds are inclusive: for a window from 08:00 to 09:00, a row stamped
                    ' exactly 09:00 is returned. If timeFrom is later than timeTo, no row matches
                    ' and the result is False.
                    sqlcmd.CommandText = "SELECT * FROM tblobservationlog WHERE obstime >= @timefrom AND obstime <= @timeto"
                    ' The window times are bound as parameters and are never spliced into the SQL
                    ' text.
                    sqlcmd.Parameters.AddWithValue("@timefrom", timeFrom)
                    sqlcmd.Parameters.AddWithValue("@timeto", timeTo)
                    Using sqlrdr As SqlDataReader = sqlcmd.ExecuteReader()
                        While sqlrdr.Read()
                            ' Each column is read through a SqlConnectionManager getter whose
                            ' second argument is the value used when the column has no usable
                            ' value.
                            Dim obs As New ObservationLog()
                            'parse the record
                            obs.RecordId = SqlConnectionManager.GetIntegerValue(sqlrdr("id"), 0)
                            ' A missing observation time comes back as 1 January 1900, not
                            ' DateTime.MinValue, so callers that filter on time must recognise
                            ' that date.
                            obs.ObservationTime = SqlConnectionManager.GetDateValue(sqlrdr("obstime"), #1/1/1900#)
                            obs.RFIDEPC = SqlConnectionManager.GetStringValue(sqlrdr("rfidepc"), "", True)
                            ' A missing serialized TID falls back to the text form of Guid.Empty,
                            ' while the other string columns fall back to an empty string.
                            obs.SerializedTID = SqlConnectionManager.GetStringValue(sqlrdr("serialized_TID"), Guid.Empty.ToString(), True)
                            obs.TagFilterValue = SqlConnectionManager.GetShortValue(sqlrdr("tagfiltervalue"), 0)
                            obs.CompanyPrefix = SqlConnectionManager.GetLongValue(sqlrdr("companyprefix"), 0)
                            obs.ItemReference = SqlConnectionManager.GetLongValue(sqlrdr("itemreference"), 0)
                            obs.GS1SerialNumber = SqlConnectionManager.GetLongValue(sqlrdr("1serialnumber"), 0)
                            ' Plant, line, year, day-of-year and reference number fall back to -1,
                            ' while filter value, antenna and error code fall back to 0. For these
                            ' five fields a stored 0 can therefore be told apart from a missing
                            ' value.
                            obs.Plant = SqlConnectionManager.GetShortValue(sqlrdr("plant"), -1)
                            obs.Line = SqlConnectionManager.GetShortValue(sqlrdr("line"), -1)
                            obs.Year = SqlConnectionManager.GetShortValue(sqlrdr("lyear"), -1)
                            obs.DOY = SqlConnectionManager.GetShortValue(sqlrdr("doy"), -1)
                            obs.ReferenceNbr = SqlConnectionManager.GetShortValue(sqlrdr("referencenumber"), -1)
                            obs.StationName = SqlConnectionManager.GetStringValue(sqlrdr("stationname"), "", True)
                            obs.Antenna = SqlConnectionManager.GetShortValue(sqlrdr("antenna"), 0)
                            obs.ObsType = SqlConnectionManager.GetStringValue(sqlrdr("obs"), "", True)
                            obs.ErrorCode = SqlConnectionManager.GetShortValue(sqlrdr("errorcode"), 0)
                            obs.Code1 = SqlConnectionManager.GetStringValue(sqlrdr("code1"), "", True)
                            obs.PalletEPC = SqlConnectionManager.GetStringValue(sqlrdr("pallet_epc"), "", True)
                            obsList.Add(obs)
                            ' Set on every row, but only the first assignment changes anything.
                            bReturnVal = True
                        End While
                    End Using
                End Using
            Catch ex As Exception
                ' errMsg is written only here; on success it keeps whatever value the caller
                ' passed in.
                errMsg = ex.Message
                AppLogger.LogMsg(LogLevel.ERR, "Exception fetching observations: {0}", ex.Message)
            End Try
            Return bReturnVal
        End Function
#End Region

#End Region


#Region "Physical observation log"

#Region "Methods"

        ''' <summary>
        ''' Add an observation to the database
        ''' </summary>
        ''' <param name="cmd">SqlCommand object</param>
        ''' <param name="obs">Observation to add</param>
        ''' <param name="errMsg">Return exceptions here</param>
        ''' <returns>TRUE if successful, FALSE otherwise. 
        ''' If exception occurs write message to errMsg</returns>
        Private Shared Function InsertObservation(cmd As System.Data.SqlClient.SqlCommand, ByVal obs As Observation, ByRef errMsg As String) As Boolean
            ' Becomes True only when the insert reports at least one affected row.
            Dim bReturnVal As Boolean = False
            Try

                AppLogger.LogMsg(LogLevel.DEBUG, "Inside AddLogSQL: ")
                ' The command may be shared with the other writers in this class, so parameters
                ' left from a previous call are removed before new ones are bound.
                cmd.Parameters.Clear()
                cmd.CommandText = "INSERT INTO tblphysicalobservationlog " +
                        "(midprocid, obstime, obs, status, " +
                        "epc_data, zserialized_tid, zdbupdtime, pallet_epc) " +
                        "VALUES " +
                        "(@midprocid, @obstime, @obs, @status, " +
                        "@epc_data, @zserialized_tid, @zdbupdtime, @pallet_epc) "

                ' Both stay Nothing if decoding fails. If SGTIN96Tag succeeds but the Tag96SGTIN
                ' constructor throws, sgtin96 is set while tag is Nothing, which is why the two
                ' are tested separately below.
                Dim sgtin96 As SGTIN96 = Nothing
                Dim tag As Tag96SGTIN = Nothing
                Try
                    sgtin96 = obs.SGTIN96Tag()
                    tag = New Tag96SGTIN(sgtin96)
                Catch ex As Exception
                    'ignore exceptions, and just use 'null' values 
                    AppLogger.LogMsg(LogLevel.ERR, "Exception decoding SGTIN-96 tag: {0}", ex.Message)
                End Try

                ' Without a decoded SGTIN-96, the four EPC fields are bound as DBNull, so the same
                ' parameter names exist either way.
                If sgtin96 IsNot Nothing Then
                    ' The filter value is converted with CUShort before it is bound.
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_filtervalue", CUShort(sgtin96.FilterValue)))
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_companyprefix", sgtin96.CompanyPrefix))
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_itemreference", sgtin96.ItemReference))
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_serialnumber", sgtin96.SerialNumber))
                Else
                    cmd.Parameters.AddWithValue("@epc_filtervalue", Convert.DBNull)
                    cmd.Parameters.AddWithValue("@epc_companyprefix", Convert.DBNull)
                    cmd.Parameters.AddWithValue("@epc_itemreference", Convert.DBNull)
                    cmd.Parameters.AddWithValue("@epc_serialnumber", Convert.DBNull)
                End If

                ' Plant, line, year, day-of-year and reference number come from the Tag96SGTIN
                ' wrapper. Like the EPC fields, they fall back to DBNull when the wrapper could
                ' not be built.
                If tag IsNot Nothing Then
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@plant", tag.Plant))
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@line", tag.Line))
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@lyear", tag.Year))
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@doy", tag.DOY))
                    cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@referencenumber", tag.ReferenceNumber))
                Else
                    cmd.Parameters.AddWithValue("@plant", Convert.DBNull)
                    cmd.Parameters.AddWithValue("@line", Convert.DBNull)
                    cmd.Parameters.AddWithValue("@lyear", Convert.DBNull)
                    cmd.Parameters.AddWithValue("@doy", Convert.DBNull)
                    cmd.Parameters.AddWithValue("@referencenumber", Convert.DBNull)
                End If

                ' midprocid is always written as 0; SaveObservationRecord does the same.
                cmd.Parameters.AddWithValue("@midprocid", 0)
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@pallet_epc", obs.PalletEPC, 37, True))
                ' obstime takes the observation's own time, while zdbupdtime below takes the local
                ' clock at the moment of insert. The two values differ by however long the
                ' observation waited before being written.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@obstime", obs.ObservationTime, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@obs", obs.Type, 50, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@status", obs.Status, 50, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_data", obs.EPCData, 37, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@zserialized_tid", obs.SerializedTID, 50, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@zdbupdtime", DateAndTime.Now, False))

                cmd.CommandText = "INSERT INTO tblphysicalobservationlog " +
                        "(midprocid, obstime, obs, status, " +
                        "epc_data, zserialized_tid, zdbupdtime, pallet_epc) " +
                        "VALUES " +
                        "(@midprocid, @obstime, @obs, @status, " +
                        "@epc_data, @zserialized_tid, @zdbupdtime, @pallet_epc) "

                Dim nRowsAffected As Integer = 0
                ' Opens the connection only if it is not already open, and never closes it, so
                ' after return the connection stays open for the caller or the next writer.
                If cmd.Connection.State <> Data.ConnectionState.Open Then
                    cmd.Connection.Open()
                End If
                ' ExecuteNonQuery returns the affected row count. Any SQL error jumps to the Catch
                ' block, and the result is False.
                nRowsAffected = cmd.ExecuteNonQuery()

                ' These LogMsgUncond calls come after the insert, so the query text is logged only
                ' when execution did not throw.
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "AddLogSQL, SQL query string: {0}", cmd.CommandText)
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "AddLogSQL, rows affected: {0}", nRowsAffected.ToString())
                If nRowsAffected > 0 Then
                    bReturnVal = True
                End If

                AppLogger.LogMsgUncond(LogLevel.DEBUG, "Successful insert into tblphysicalobservationlog: {0}", bReturnVal.ToString())

            Catch ex As Exception
                bReturnVal = False
                errMsg = ex.Message
                ' The observation's ToString is logged with the exception message, so the record
                ' that failed can be identified.
                AppLogger.LogMsg(LogLevel.WARN, "Error inserting observation: {0}, exc-msg:{1}", obs.ToString(), ex.Message)
            End Try
            Return bReturnVal
        End Function

        ''' <summary>
        ''' Insert an EPC and its serialized TID into the database
        ''' </summary>
        ''' <param name="cmd">SqlCommand object</param>
        ''' <param name="strEpc">RFID EPC</param>
        ''' <param name="strLinkID">Serialized TID</param>
        ''' <param name="errMsg">Return exceptions here</param>
        ''' <returns>TRUE if successful, FALSE otherwise. 
        ''' If exception occurs write message to errMsg</returns>
        Private Shared Function InsertEpcTid(cmd As System.Data.SqlClient.SqlCommand, strEpc As String, strLinkID As String, ByRef errMsg As String) As Boolean
            Dim bReturnVal As Boolean = False
            Try
                AppLogger.LogMsg(LogLevel.DEBUG, "Entering MarkLinkRecordAsRead()")
                cmd.Parameters.Clear()
                cmd.CommandText = "INSERT INTO tblreadlinkrecords " +
                        " (epc_data, linkid, last_read_time) " +
                        " VALUES " +
                        " (@epc_data, @linkid, @last_read_time) "

                AppLogger.LogMsg(LogLevel.DEBUG, "MarkLinkRecordAsRead, EPC Data: {0}", strEpc)
                AppLogger.LogMsg(LogLevel.DEBUG, "MarkLinkRecordAsRead, LinkId: {0}", strLinkID)

                ' Each call inserts a new row stamped with the current local time as
                ' last_read_time. The statement never updates an existing EPC and link ID pair.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_data", strEpc, 37, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@linkid", strLinkID, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@last_read_time", DateAndTime.Now, False))

                cmd.CommandText = "INSERT INTO tblreadlinkrecords " +
                        " (epc_data, linkid, last_read_time) " +
                        " VALUES " +
                        " (@epc_data, @linkid, @last_read_time) "

                Dim nRowsAffected As Integer = 0
                ' Opens the connection if needed; unlike the other writers, this method closes it
                ' again in its Finally block.
                If cmd.Connection.State <> Data.ConnectionState.Open Then
                    cmd.Connection.Open()
                End If
                nRowsAffected = cmd.ExecuteNonQuery()

                AppLogger.LogMsgUncond(LogLevel.DEBUG, "MarkLinkRecordAsRead, SQL query string: {0}", cmd.CommandText)
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "MarkLinkRecordAsRead, rows affected: {0}", nRowsAffected.ToString())
                If nRowsAffected > 0 Then
                    bReturnVal = True
                End If
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "Successful insert into tblreadlinkrecords: {0}", bReturnVal.ToString())
            Catch ex As Exception
                bReturnVal = False
                errMsg = ex.Message
                AppLogger.LogMsg(LogLevel.WARN, "Error inserting observation: {0}, exc-msg:{1}", strEpc, ex.Message)
            Finally
                ' Runs on success and on failure, so the connection is closed after this method
                ' even if it was open when the method was called. A later writer sharing the
                ' command reopens it itself.
                If cmd.Connection.State = Data.ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
            End Try
            Return bReturnVal
        End Function

        ''' <summary>
        ''' Save an observation record to the database
        ''' </summary>
        ''' <param name="cmd">SqlCommand object</param>
        ''' <param name="obs">Observation to save</param>
        ''' <param name="errMsg">Return exceptions here</param>
        ''' <returns>TRUE if successful, FALSE otherwise. 
        ''' If exception occurs write message to errMsg</returns>
        Private Shared Function SaveObservationRecord(cmd As System.Data.SqlClient.SqlCommand, ByVal obs As Observation, ByRef errMsg As String) As Boolean
            ' Becomes True only when the insert affects at least one row.
            Dim bReturnVal As Boolean = False
            Try
                AppLogger.LogMsg(LogLevel.DEBUG, "Entering SaveObservationRecord()")
                cmd.Parameters.Clear()
                ' Pallet observations go to tblpalletobservationrecords and all other types go to
                ' tblobservationrecords. Both statements list the same seven columns, so only the
                ' table name changes.
                If obs.ObsType = Observation.ObservationType.Pallet Then
                    cmd.CommandText = "INSERT INTO tblpalletobservationrecords " +
                            "(midprocid, obs, status, epc_data, zserialized_tid, zdbupdtime, pallet_epc) " +
                            "VALUES " +
                            "(@midprocid, @obs, @status, @epc_data, @zserialized_tid, @zdbupdtime, @pallet_epc) "
                Else
                    cmd.CommandText = "INSERT INTO tblobservationrecords " +
                            "(midprocid, obs, status, epc_data, zserialized_tid, zdbupdtime, pallet_epc) " +
                            "VALUES " +
                            "(@midprocid, @obs, @status, @epc_data, @zserialized_tid, @zdbupdtime, @pallet_epc) "
                End If

                Dim sgtin96 As SGTIN96 = Nothing
                Dim tag As Tag96SGTIN = Nothing
                ' A decode failure here is only logged; the insert below still runs.
                Try
                    sgtin96 = obs.SGTIN96Tag
                    tag = New Tag96SGTIN(sgtin96)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERR, "SaveObservationRecord, exception decoding SGTIN-96 tag: {0}", ex.Message)
                End Try

                cmd.Parameters.AddWithValue("@midprocid", 0)
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@pallet_epc", obs.PalletEPC, 37, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@obs", obs.Type, 50, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@status", obs.Status, 50, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_data", obs.EPCData, 37, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@zserialized_tid", obs.SerializedTID, 50, True))
                ' Unlike InsertObservation, zdbupdtime here receives the observation's own time
                ' rather than the current clock, and no obstime column is written.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@zdbupdtime", obs.ObservationTime, False))

                Dim nRowsAffected As Integer = 0
                ' The connection is opened if needed and left open on return.
                If cmd.Connection.State <> Data.ConnectionState.Open Then
                    cmd.Connection.Open()
                End If
                nRowsAffected = cmd.ExecuteNonQuery()

                AppLogger.LogMsgUncond(LogLevel.DEBUG, "SaveObservationRecord, SQL query string: {0}", cmd.CommandText)
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "SaveObservationRecord, rows affected: {0}", nRowsAffected.ToString())
                If nRowsAffected > 0 Then
                    bReturnVal = True
                End If

                AppLogger.LogMsgUncond(LogLevel.DEBUG, "Successful SaveObservationRecord: {0}", bReturnVal.ToString())
            Catch ex As Exception
                bReturnVal = False
                errMsg = ex.Message
                ' On failure, the observation's ToString and the exception message are logged as a
                ' warning, and False is returned.
                AppLogger.LogMsg(LogLevel.WARN, "Error inserting observation: {0}, exc-msg:{1}", obs.ToString(), ex.Message)
            End Try
            Return bReturnVal
        End Function

        ''' <summary>
        ''' Save a tag record to the database
        ''' </summary>
        ''' <param name="cmd">SqlCommand object</param>
        ''' <param name="strEpc">Value stored as the record's track number</param>
        ''' <param name="strNbr">RFID EPC</param>
        ''' <param name="errMsg">Return exceptions here</param>
        ''' <returns>TRUE if successful, FALSE otherwise. 
        ''' If exception occurs write message to errMsg</returns>
        Private Shared Function SaveTagRecord(cmd As System.Data.SqlClient.SqlCommand, strEpc As String, strNbr As String, ByRef errMsg As String) As Boolean
            Dim bReturnVal As Boolean = False
            Try
                ' Starts from an empty parameter set, because the caller supplies the command and
                ' it may carry parameters from an earlier call.
                cmd.Parameters.Clear()
                cmd.CommandText = "INSERT INTO tblreadtrackrecords " +
                        " (epc_data, tracknumber, last_read_time) " +
                        " VALUES " +
                        " (@epc_data, @tracknumber, @last_read_time) "

                ' SqlClient binds these parameters by name, so the order in which they are added
                ' does not need to match the column order in the statement.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@tracknumber", strEpc, 37, True))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@epc_data", strNbr, 37, False))
                ' last_read_time is the local clock at insert time, not the time the tag was read.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@last_read_time", DateAndTime.Now, False))

                cmd.CommandText = "INSERT INTO tblreadtrackrecords " +
                        " (epc_data, tracknumber, last_read_time) " +
                        " VALUES " +
                        " (@epc_data, @tracknumber, @last_read_time) "

                Dim nRowsAffected As Integer = 0
                ' As in the other writers except InsertEpcTid, the connection is opened if needed
                ' and left open afterwards.
                If cmd.Connection.State <> Data.ConnectionState.Open Then
                    cmd.Connection.Open()
                End If
                nRowsAffected = cmd.ExecuteNonQuery()

                AppLogger.LogMsgUncond(LogLevel.DEBUG, "MarkTrackRecordAsRead, SQL query string: {0}", cmd.CommandText)
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "MarkTrackRecordAsRead, rows affected: {0}", nRowsAffected.ToString())
                ' A statement that affects no row leaves the result False without setting errMsg.
                If nRowsAffected > 0 Then
                    bReturnVal = True
                End If
            Catch ex As Exception
                bReturnVal = False
                errMsg = ex.Message
                AppLogger.LogMsg(LogLevel.WARN, "Error inserting tblreadtrackrecords: {0}, exc-msg:{1}", strNbr, ex.Message)
            End Try
            Return bReturnVal
        End Function

        ''' <summary>
        ''' Deletes the tblreadlinkrecords row whose key column equals nKey, and returns True only
        ''' if at least one row was removed. A key with no matching row, for example one already
        ''' deleted, gives False without setting errMsg. An exception gives False with its message
        ''' in errMsg.
        ''' </summary>
        Private Shared Function RemoveRecordById(cmd As System.Data.SqlClient.SqlCommand, ByVal nKey As ULong, ByRef errMsg As String) As Boolean
            Dim bReturnVal As Boolean = False
            Try
                cmd.Parameters.Clear()
                ' The column name is bracketed because KEY is a reserved word in Transact-SQL.
                cmd.CommandText = "DELETE FROM tblreadlinkrecords WHERE [key]=@key"
                ' nKey is a ULong; SqlConnectionManager.AsSqlParameter decides which SQL type it
                ' is bound as.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@key", nKey))
                Dim nRows As Integer = 0
                ' The connection is opened if needed and is not closed afterwards, so it stays
                ' open for the caller.
                If cmd.Connection.State <> Data.ConnectionState.Open Then
                    cmd.Connection.Open()
                End If
                nRows = cmd.ExecuteNonQuery()
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "RemoveRecordById, SQL query string: {0}", cmd.CommandText)
                AppLogger.LogMsgUncond(LogLevel.DEBUG, "RemoveRecordById, rows affected: {0}", nRows.ToString())
                ' More than one matching row would also give True, because the test is only for a
                ' positive count.
                If nRows > 0 Then
                    bReturnVal = True
                End If
            Catch ex As Exception
                bReturnVal = False
                errMsg = ex.Message
                AppLogger.LogMsg(LogLevel.WARN, "Error inserting tblreadtrackrecords: {0}, exc-msg:{1}", nKey.ToString(), ex.Message)
            End Try
            Return bReturnVal
        End Function

#End Region

#End Region


    End Class

End Namespace
