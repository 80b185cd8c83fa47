' Reads bundle records from SQL Server and writes RFID tag observation rows for the core service.
' Each Try function returns True on success and reports failure through the ByRef msg instead of
' throwing: exceptions are caught, logged and their message copied into msg. The four bundle
' loaders share one row-to-Bundle mapping, and each creates its own command on a connection the
' caller supplies. The EPC lookup and the two inserts reuse a command the caller supplies,
' clearing its parameters first and opening its connection only when it is not already open, then
' leaving it open.
Imports System.ServiceModel
Imports RenleTro.Data
Imports RenleTro.Data.SqlConnectionManager
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Logger
Imports System.Data.SqlClient
Imports RenleTro.UtilitiesAll
Imports RenleTro.RenroVo.Mivivio.Core

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
    Implements RenleTro.RenroVo.Mivivio.Core.ICoreService


	''' <summary>
	''' Looks up a bundle id by the bundle's own EPC. The -1 sentinel tells "no row" apart from a
	''' found id. If no row matches or the query throws, it returns False and BundleId keeps the
	''' caller's value; msg is set only when the query throws.
	''' </summary>
	Private Shared Function TryGetBundleIdByEpc(cmd As SqlClient.SqlCommand, Epc As String, ByRef msg As String, ByRef BundleId As Long) As Boolean
		TryGetBundleIdByEpc = False
		Dim bundleIdTmp As Long = -1
		Try
			' The command is shared with other helpers, so parameters left from an earlier
			' statement would otherwise be sent along with this query.
			cmd.Parameters.Clear()
			cmd.CommandText = "SELECT bundleid FROM Bundle WHERE epc = @rfid_epc"

			cmd.Parameters.AddWithValue("@rfid_epc", Epc)
			' The connection is opened here but never closed, so after the call it stays open for
			' the caller's later commands on it.
			If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
			AppLogger.LogMsg(LogLevel.Debug, "Querying bundle for EPC {0}", Epc)
			Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
				' If several bundles share the EPC, each row overwrites the previous one, so the
				' id from the last row read is the one returned.
				Do While reader.Read
					' A NULL bundleid maps to 0 rather than -1, so it still counts as found and
					' the function returns 0 with True.
					bundleIdTmp = GetLongValue(reader("bundleid"), 0)
				Loop
			End Using
			AppLogger.LogMsg(LogLevel.Debug, "Select bundle ID was {0}", bundleIdTmp.ToString)

		Catch ex As Exception
			AppLogger.LogMsg(LogLevel.Error, "GetBundleIDFromEPC caught unexpected exception {0}", ex.Message + "  " + ex.ToString)
			msg = ex.Message
		End Try
		' Example: no rows leaves bundleIdTmp at -1, so the result stays False; a row with
		' bundleid 42 gives True and BundleId = 42.
		If bundleIdTmp > -1 Then
			TryGetBundleIdByEpc = True
			BundleId = bundleIdTmp
		End If
	End Function

    ''' <summary>
    ''' Loads every bundle on the pallets linked to a feed, ordered by observation time. The inner
    ''' join to pickeducbundleversions drops bundles that have no version row. The connection must
    ''' already be open: ExecuteReader throws on a closed connection, and that exception is caught
    ''' and returned as False.
    ''' </summary>
    Private Shared Function TryLoadBundlesById(ByVal conn As SqlClient.SqlConnection, ByVal FeedId As Integer, ByRef msg As String, ByRef bundles As List(Of Bundle)) As Boolean
		TryLoadBundlesById = False
		' The list is replaced before the query, so the ByRef argument is never Nothing, even when
		' the query throws.
		bundles = New List(Of Bundle)
		Try
			Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
				cmd.CommandText = "SELECT bundleid, pallets.palletid, observationtime, bundle.status, bundle.rfidepc, bundle.rfidtid, pallets.palletepc " +
				  "FROM pallet_feeds inner join pallets on pallet_feeds.palletid = pallets.palletid " +
				  "inner join bundle on bundle.palletid = pallets.palletid " +
				  "inner join pickeducbundleversions on bundle.bundleid = pickeducbundleversions.id " +
				  "WHERE feedid= @feedid " +
				  "ORDER BY OBSERVATIONTIME;"

				cmd.Parameters.AddWithValue("@feedid", FeedId)
				Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
					Do While reader.Read
						' Need to create a bundle here
						Dim b As New Bundle
						' Each NULL column falls back to a fixed default: 0 for the ids, 1 Jan
						' 1900 for the time and an empty string for most text columns. RecordId is
						' read as an Integer and PalletId as a Long.
						b.RecordId = GetIntegerValue(reader("bundleid"), 0)
						b.PalletId = GetLongValue(reader("palletid"), 0)
						b.ObservationTime = GetDateValue(reader("observationtime"), #1/1/1900#)
						b.Type = GetStringValue(reader("status"), "", True)
						b.Status = GetStringValue(reader("status"), "", True)
						b.RFIDEPC = GetStringValue(reader("rfidepc"), "", True)
						b.RFIDTID = GetStringValue(reader("rfidtid"), "x2000300", True)
						b.PalletEPC = GetStringValue(reader("palletepc"), "", True)
						bundles.Add(b)
						' The result becomes True only once a row has been read, so an empty
						' result returns False with msg unchanged. Callers tell "nothing found"
						' from "query failed" only by whether msg was set.
						TryLoadBundlesById = True
					Loop
				End Using
			End Using
		Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "GetBundlesByPhone caught unexpected exception {0}", ex.Message)
			msg = ex.Message
		End Try
	End Function

	''' <summary>
	''' Despite the parameter name, it matches the pallet's EPC, not the bundle's, and returns every
	''' bundle on that pallet. The query has no ORDER BY, so the row order is not fixed. As with the
	''' other loaders, the connection must already be open.
	''' </summary>
	Private Shared Function TryLoadBundlesByEpc(ByVal conn As SqlClient.SqlConnection, ByVal Epc As String, ByRef msg As String, ByRef bundles As List(Of Bundle)) As Boolean
		TryLoadBundlesByEpc = False
		bundles = New List(Of Bundle)
		Try
			Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
				cmd.CommandText = "SELECT bundleid, bundle.palletid, bundle.observationtime, bundle.status, bundle.rfidepc, bundle.rfidtid, pallets.palletepc " + _
				  "FROM Bundle inner join pallets on pallets.palletid = bundle.palletid WHERE pallets.palletepc= @rfid_epc ;"

				cmd.Parameters.AddWithValue("@rfid_epc", Epc)
				Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
					Do While reader.Read
						' Need to create a bundle here
						Dim b As New Bundle
						b.RecordId = GetIntegerValue(reader("bundleid"), 0)
						b.PalletId = GetLongValue(reader("palletid"), 0)
						b.ObservationTime = GetDateValue(reader("observationtime"), #1/1/1900#)
						b.Type = GetStringValue(reader("status"), "", True)
						b.Status = GetStringValue(reader("status"), "", True)
						b.RFIDEPC = GetStringValue(reader("rfidepc"), "", True)
						b.RFIDTID = GetStringValue(reader("rfidtid"), "x2000300", True)
						b.PalletEPC = GetStringValue(reader("palletepc"), "", True)
						bundles.Add(b)
						TryLoadBundlesByEpc = True
					Loop
				End Using
			End Using
		Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "GetBundles caught unexpected exception {0}", ex.Message)
			msg = ex.Message
		End Try
	End Function

	''' <summary>
	''' Like the EPC loader, but it selects the pallet by its palletcode column and returns all
	''' bundles on the matching pallets, again with no fixed order.
	''' </summary>
	Private Shared Function TryLoadBundlesByCode(ByVal conn As SqlClient.SqlConnection, ByVal Code As String, ByRef msg As String, ByRef bundles As List(Of Bundle)) As Boolean
		TryLoadBundlesByCode = False
		bundles = New List(Of Bundle)
		Try
			Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
				cmd.CommandText = "SELECT bundleid, bundle.palletid, bundle.observationtime, bundle.status, bundle.rfidepc, bundle.rfidtid, pallets.palletepc " + _
				  "FROM Bundle inner join pallets on pallets.palletid = bundle.palletid WHERE pallets.palletcode= @code ;"

				cmd.Parameters.AddWithValue("@code", Code)
				Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
					Do While reader.Read
						' Need to create a bundle here
						Dim b As New Bundle
						b.RecordId = GetIntegerValue(reader("bundleid"), 0)
						b.PalletId = GetLongValue(reader("palletid"), 0)
						b.ObservationTime = GetDateValue(reader("observationtime"), #1/1/1900#)
						b.Type = GetStringValue(reader("status"), "", True)
						b.Status = GetStringValue(reader("status"), "", True)
						b.RFIDEPC = GetStringValue(reader("rfidepc"), "", True)
						b.RFIDTID = GetStringValue(reader("rfidtid"), "x2000300", True)
						b.PalletEPC = GetStringValue(reader("palletepc"), "", True)
						bundles.Add(b)
						TryLoadBundlesByCode = True
					Loop
				End Using
			End Using
		Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "GetBundles caught unexpected exception {0}", ex.Message)
			msg = ex.Message
		End Try
	End Function

	''' <summary>
	''' Reads bundle versions whose timestamp falls strictly inside the range. Example: StartTime
	''' 08:00 and EndTime 09:00 exclude a row stamped exactly 08:00 or 09:00.
	''' </summary>
	Private Shared Function TryLoadBundlesByDateRange(ByVal conn As SqlClient.SqlConnection, ByVal StartTime As DateTime, ByVal EndTime As DateTime, ByRef msg As String, ByRef bundles As List(Of Bundle)) As Boolean
		TryLoadBundlesByDateRange = False
		bundles = New List(Of Bundle)
		Try
			Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
				' The id and timestamp columns are aliased to bundleid and observationtime, so the
				' shared mapping below can read them by the same names. The left join keeps
				' versions with no pallet row; for those, palletepc comes back NULL and maps to an
				' empty string.
				cmd.CommandText = "SELECT pickeducbundleversions.id AS bundleid, pickeducbundleversions.palletid, timestamp AS observationtime, pickeducbundleversions.status, pickeducbundleversions.rfidepc, pickeducbundleversions.rfidtid, pallets.palletepc " +
				  "FROM pickeducbundleversions " +
				  "left Join pallets On pickeducbundleversions.palletid = pallets.palletid " +
				  "WHERE timestamp > @StartTime AND " +
				  "timestamp < @EndTime " +
				  "ORDER BY timestamp"
				cmd.Parameters.AddWithValue("@StartTime", StartTime)
				cmd.Parameters.AddWithValue("@EndTime", EndTime)

				Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
					Do While reader.Read
						' Need to create a bundle here
						Dim b As New Bundle
						b.RecordId = GetIntegerValue(reader("bundleid"), 0)
						b.PalletId = GetLongValue(reader("palletid"), 0)
						b.ObservationTime = GetDateValue(reader("observationtime"), #1/1/1900#)
						b.Type = GetStringValue(reader("status"), "", True)
						b.Status = GetStringValue(reader("status"), "", True)
						b.RFIDEPC = GetStringValue(reader("rfidepc"), "", True)
						b.RFIDTID = GetStringValue(reader("rfidtid"), "x2000300", True)
						b.PalletEPC = GetStringValue(reader("palletepc"), "", True)
						bundles.Add(b)
						TryLoadBundlesByDateRange = True
					Loop
				End Using
			End Using
		Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "GetBundles caught unexpected exception {0}", ex.Message)
			msg = ex.Message
		End Try
	End Function

	''' <summary>
	''' Inserts one fully decoded tag observation. A decode failure is logged but does not stop the
	''' insert: the affected columns are written as NULL instead.
	''' </summary>
	Private Shared Function TryInsertObservation(cmd As SqlClient.SqlCommand, ByVal obs As Observation, ByRef msg As String) As Boolean
		TryInsertObservation = False
		Dim SGTIN As SGTIN96 = Nothing
		Dim Decoded As Tag96SGTIN = Nothing
		Try
			AppLogger.LogMsg(LogLevel.Debug, "Adding tag observation")

			cmd.Parameters.Clear()
			cmd.CommandText = "INSERT INTO OBSERVATIONS (FILTER, COMPANY_PREFIX, ITEM_REFERENCE, SERIAL_NUMBER, PLANT, LINE, YEAR, DOY, REFERENCE_NUMBER, OBSERVATIONTIME, TYPE, STATUS, RFID_EPC, RFID_TID, APPLICATIONTIME) " +
			  "VALUES (@Filter, @Company_Prefix, @Item_Reference, @Serial_Number, @Plant, @Line, @Year, @Doy, @Reference_Number, @ObservationTime, @Type, @Status, @rfid_epc, @rfid_tid, @ApplicationTime)"

			Dim Rows As Integer
			' The decode happens in two stages. If obs.SGTIN96Tag succeeds but the Tag96SGTIN
			' constructor throws, the SGTIN fields are still written and only the plant, line,
			' year, day-of-year and reference columns become NULL.
			Try
				SGTIN = obs.SGTIN96Tag
				Decoded = New Tag96SGTIN(SGTIN)
			Catch e As Exception
				AppLogger.LogMsg(LogLevel.Error, "Exception while trying to decode tag: {0}", e.Message)
			End Try
			If SGTIN IsNot Nothing Then
				' FilterValue is converted to an unsigned 16-bit value before it becomes a
				' parameter.
				cmd.Parameters.Add(AsSqlParameter("@Filter", CUShort(SGTIN.FilterValue)))
				cmd.Parameters.Add(AsSqlParameter("@Company_Prefix", SGTIN.CompanyPrefix))
				cmd.Parameters.Add(AsSqlParameter("@Item_Reference", SGTIN.ItemReference))
				cmd.Parameters.Add(AsSqlParameter("@Serial_Number", SGTIN.SerialNumber))
			Else
				' DBNull.Value is needed because ADO.NET omits a parameter whose value is Nothing,
				' and the statement would then fail for lack of that named variable.
				cmd.Parameters.AddWithValue("@Filter", DBNull.Value)
				cmd.Parameters.AddWithValue("@Company_Prefix", DBNull.Value)
				cmd.Parameters.AddWithValue("@Item_Reference", DBNull.Value)
				cmd.Parameters.AddWithValue("@Serial_Number", DBNull.Value)
			End If
			If Decoded IsNot Nothing Then
				cmd.Parameters.Add(AsSqlParameter("@Plant", Decoded.Plant))
				cmd.Parameters.Add(AsSqlParameter("@Line", Decoded.Line))
				cmd.Parameters.Add(AsSqlParameter("@Year", Decoded.Year))
				cmd.Parameters.Add(AsSqlParameter("@Doy", Decoded.DOY))
				cmd.Parameters.Add(AsSqlParameter("@Reference_Number", Decoded.ReferenceNumber))
			Else
				cmd.Parameters.AddWithValue("@Plant", DBNull.Value)
				cmd.Parameters.AddWithValue("@Line", DBNull.Value)
				cmd.Parameters.AddWithValue("@Year", DBNull.Value)
				cmd.Parameters.AddWithValue("@Doy", DBNull.Value)
				cmd.Parameters.AddWithValue("@Reference_Number", DBNull.Value)
			End If
			cmd.Parameters.Add(AsSqlParameter("@ObservationTime", obs.ObservationTime, False))
			cmd.Parameters.Add(AsSqlParameter("@Type", obs.Type, 50, True))
			cmd.Parameters.Add(AsSqlParameter("@Status", obs.Status, 50, True))
			cmd.Parameters.Add(AsSqlParameter("@rfid_epc", obs.EPCData, 37, False))
			cmd.Parameters.Add(AsSqlParameter("@rfid_tid", obs.SerializedTID, 50, True))
			' ApplicationTime is the local clock at insert time. It is kept separate from the
			' observation time the tag supplies.
			cmd.Parameters.Add(AsSqlParameter("@ApplicationTime", Now, False))

			cmd.CommandText = "INSERT INTO OBSERVATIONS (FILTER, COMPANY_PREFIX, ITEM_REFERENCE, SERIAL_NUMBER, PLANT, LINE, YEAR, DOY, REFERENCE_NUMBER, OBSERVATIONTIME, TYPE, STATUS, RFID_EPC, RFID_TID, APPLICATIONTIME) " +
			  "VALUES (@Filter, @Company_Prefix, @Item_Reference, @Serial_Number, @Plant, @Line, @Year, @Doy, @Reference_Number, @ObservationTime, @Type, @Status, @rfid_epc, @rfid_tid, @ApplicationTime)"
			Rows = 0
			If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
			' ExecuteNonQuery returns the number of rows the INSERT affected, so success means at
			' least one row was written.
			Rows = cmd.ExecuteNonQuery
			AppLogger.LogMsgUncond(LogLevel.Debug, "Tag observation SQL Statement {0}", cmd.CommandText)
			AppLogger.LogMsgUncond(LogLevel.Debug, "Rows updated is {0}", Rows.ToString())

			If Rows > 0 Then TryInsertObservation = True
			AppLogger.LogMsgUncond(LogLevel.Debug, "Rows updated good = {0}", TryInsertObservation.ToString())

		Catch ex As Exception
			' The result is reset here so that a failure raised late in the method cannot leave a
			' True result.
			TryInsertObservation = False
			msg = ex.Message
			' Decoded may be Nothing if decoding failed, so an empty string is logged in its place
			' to avoid a second exception inside the handler.
			AppLogger.LogMsg(LogLevel.Critical, "Unable to add tag observation {0} : {1}", If(Decoded Is Nothing, "", Decoded.ToString), ex.Message)
		End Try
	End Function

	''' <summary>
	''' Inserts a minimal observation row that holds only the EPC, type, status and insert time. All
	''' other columns of the row are not supplied by this statement. It follows the same success
	''' rule as the full insert: True only when at least one row was written.
	''' </summary>
	Private Shared Function TryInsertRawObservation(cmd As SqlClient.SqlCommand, ByVal obs As Observation, ByRef msg As String) As Boolean
		TryInsertRawObservation = False

		Try
			AppLogger.LogMsg(LogLevel.Debug, "Adding top observation")

			cmd.Parameters.Clear()
			cmd.CommandText = "INSERT INTO OBSERVATIONS (RFID_EPC, TYPE, STATUS, APPLICATIONTIME) VALUES (@rfid_epc, @Type, @Status, @ApplicationTime)"

			Dim SGTIN As SGTIN96 = Nothing
			Dim Decoded As Tag96SGTIN = Nothing
			Dim Rows As Integer
			Try
				SGTIN = obs.SGTIN96Tag
				Decoded = New Tag96SGTIN(SGTIN)
			Catch e As Exception
				AppLogger.LogMsg(LogLevel.Error, "Exception while trying to decode tag: {0}", e.Message)
			End Try
			' The EPC is sent as stored on the observation, whether or not the tag decoded.
			cmd.Parameters.Add(AsSqlParameter("@rfid_epc", obs.EPCData, 37, False))
			cmd.Parameters.Add(AsSqlParameter("@Type", obs.Type, 50, True))
			cmd.Parameters.Add(AsSqlParameter("@Status", obs.Status, 50, True))
			cmd.Parameters.Add(AsSqlParameter("@ApplicationTime", Now, False))

			cmd.CommandText = "INSERT INTO OBSERVATIONS (RFID_EPC, TYPE, STATUS, APPLICATIONTIME) VALUES (@rfid_epc, @Type, @Status, @ApplicationTime)"
			Rows = 0
			If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
			Rows = cmd.ExecuteNonQuery
			AppLogger.LogMsgUncond(LogLevel.Debug, "Tag observation SQL Statement {0}", cmd.CommandText)
			AppLogger.LogMsgUncond(LogLevel.Debug, "Rows updated is {0}", Rows.ToString())

			If Rows > 0 Then TryInsertRawObservation = True
			AppLogger.LogMsgUncond(LogLevel.Debug, "Rows updated good = {0}", TryInsertRawObservation.ToString())
		Catch ex As Exception
			TryInsertRawObservation = False
			msg = ex.Message
			' The observation's own ToString is logged here, because the fully decoded tag is not
			' used by this insert.
			AppLogger.LogMsg(LogLevel.Critical, "Unable to add tag observation {0} : {1}", obs.ToString(), ex.Message)
		End Try
	End Function
End Class
End Namespace
