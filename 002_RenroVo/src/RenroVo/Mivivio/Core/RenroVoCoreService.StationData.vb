' Reads and writes station records, plus a table-master list, through SQL Server stored
' procedures, mapping each result column through SqlConnectionManager getters. Some helpers work
' on a connection the caller has already opened and never open or close it themselves. The others
' build their own connection from ConnectionConfig, open it with OpenConnection and close it
' before returning. Query exceptions are caught and logged through AppLogger rather than thrown.
' Lookups report failure as an error code on the returned StationMaster, while updates report it
' as a False result.
Imports System.ServiceModel

Imports RenleTro
Imports RenleTro.Data
Imports RenleTro.Logger

Imports RenleTro.RenroVo.Mivivio.Core

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
	Implements ICoreService

	''' <summary>
	''' Fills tempRecList with every table-master row on the caller's open connection. It returns
	''' True only when at least one row was read. An empty result and a failure both return False,
	''' so a caller cannot tell them apart from the return value alone.
	''' </summary>
	Private Shared Function LoadTableMasters(ByVal dbconn As SqlClient.SqlConnection, ByRef strErrorMsg As String, ByRef tempRecList As List(Of TableMaster)) As Boolean
		LoadTableMasters = False
		' The list is replaced before the query runs, so the caller never gets back the list it
		' passed in.
		tempRecList = New List(Of TableMaster)
		Try
			Using cmd As SqlClient.SqlCommand = dbconn.CreateCommand()
				' CommandType is left at its default, Text, unlike the station commands below that
				' set StoredProcedure.
				cmd.CommandText = "EmptyTableMaster_DataSet"
				Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
					While dr.Read
						Dim myRecord As New TableMaster()
						With myRecord
							.RecordId = SqlConnectionManager.GetIntegerValue(dr.Item("RecordId"))
							.TableName = SqlConnectionManager.GetStringValue(dr.Item("TableName"), "", True)
							.TableEntry = SqlConnectionManager.GetStringValue(dr.Item("TableEntry"), "", True)
							.Description = SqlConnectionManager.GetStringValue(dr.Item("Description"), "", True)
							.Status = SqlConnectionManager.GetStringValue(dr.Item("Status"), "", True)
							' 1/1/1900 is passed as the fallback date, where the station readers
							' below pass none.
							.TimeStamp = SqlConnectionManager.GetDateValue(dr.Item("TimeStamp"), #1/1/1900#)
						End With
						tempRecList.Add(myRecord)
						' Set inside the loop, so the result only turns True once a row has been
						' added.
						LoadTableMasters = True
					End While
				End Using
			End Using
		Catch ex As Exception
			' On an exception, any rows already added stay in tempRecList while the result stays
			' False. strErrorMsg is never assigned anywhere in this method.
			AppLogger.LogMsg(LogLevel.TechnicalError, "SP_EmptyTableMasterDataSetSQL caught exception: {0}", ex.Message)
		End Try
	End Function

#Region "Station Interface"
	''' <summary>
	''' Looks up one station by activation key on the caller's open connection. It always returns a
	''' StationMaster, and the caller must check its error state: ParameterError is preset,
	''' PartNotFound is set when no row matches, and SQLError is set on an exception.
	''' </summary>
	Friend Shared Function FindStation(ByVal dbconn As SqlClient.SqlConnection, ByVal ActivationKey As String) As StationMaster
		' Starts out in an error state, so the record stays flagged unless a row is actually read.
		Dim FunctionReturnValue As New StationMaster(ErrorCode.ParameterError, "SP_GetStationMasterByNameSQL(): Parameter Error")
		Try
			Using cmd As SqlClient.SqlCommand = dbconn.CreateCommand()
				cmd.CommandText = "GetStationMasterByName"
				cmd.CommandType = CommandType.StoredProcedure
				cmd.Parameters.AddWithValue("@varActivationKey", ActivationKey)
				Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
					If dr.Read Then
						' Clearing the preset error before filling fields is what marks a found
						' station as valid. Only the first row is read, so any duplicate keys
						' beyond it are ignored.
						FunctionReturnValue.ClearError()
						FunctionReturnValue.Name = SqlConnectionManager.GetStringValue(dr.Item("Name"))
						FunctionReturnValue.StationType = SqlConnectionManager.GetStringValue(dr.Item("StationType"))
						FunctionReturnValue.Description = SqlConnectionManager.GetStringValue(dr.Item("Description"))
						FunctionReturnValue.CreationDate = SqlConnectionManager.GetDateValue(dr.Item("CreationDate"))
						FunctionReturnValue.ActivationKey = SqlConnectionManager.GetStringValue(dr.Item("ActivationKey"))
						FunctionReturnValue.IPAddress = SqlConnectionManager.GetStringValue(dr.Item("IPAddress"))
						FunctionReturnValue.AuthToken = SqlConnectionManager.GetStringValue(dr.Item("AuthToken"))
						FunctionReturnValue.AuthTimestamp = SqlConnectionManager.GetDateValue(dr.Item("AuthTimestamp"))
						FunctionReturnValue.LicenseKey = SqlConnectionManager.GetStringValue(dr.Item("LicenseKey"))
						FunctionReturnValue.TampDelay = SqlConnectionManager.GetIntegerValue(dr.Item("TampDelay"))
						FunctionReturnValue.TagMgrTimeOut = SqlConnectionManager.GetIntegerValue(dr.Item("TagMgrTimeOut"))
						FunctionReturnValue.TagMgrDupTime = SqlConnectionManager.GetIntegerValue(dr.Item("TagMgrDupTime"))
					Else
						FunctionReturnValue.SetError(ErrorCode.PartNotFound, "No such station")
					End If
				End Using
			End Using
		Catch ex As Exception
			' The whole exception is logged here, while only its message is stored on the returned
			' record.
			AppLogger.LogMsg(LogLevel.TechnicalError, "SP_GetStationMasterByNameSQL() caught exception: {0}", ex)
			FunctionReturnValue.SetError(ErrorCode.SQLError, ex.Message)
		End Try
		Return FunctionReturnValue
	End Function

	Private Shared Function FetchStation(ByVal dbconn As SqlClient.SqlConnection, ByVal AuthToken As String) As StationMaster
		' A query that throws is reported as SQLError, as in FindStation, even when a row was
		' already read into the record.
		Dim FunctionReturnValue As New StationMaster(ErrorCode.ParameterError, "SP_GetStationMasterByNameSQL(): Parameter Error")
		Try
			Using cmd As SqlClient.SqlCommand = dbconn.CreateCommand()
				cmd.CommandText = "GetStationMasterByIPAddress"
				cmd.CommandType = CommandType.StoredProcedure
				cmd.Parameters.AddWithValue("@varAuthToken", AuthToken)
				Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
					If dr.Read Then
						' Swapping in a new record drops the preset ParameterError instead of
						' calling ClearError.
						FunctionReturnValue = New StationMaster()
						FunctionReturnValue.Name = SqlConnectionManager.GetStringValue(dr.Item("Name"))
						FunctionReturnValue.StationType = SqlConnectionManager.GetStringValue(dr.Item("StationType"))
						FunctionReturnValue.Description = SqlConnectionManager.GetStringValue(dr.Item("Description"))
						FunctionReturnValue.CreationDate = SqlConnectionManager.GetDateValue(dr.Item("CreationDate"))
						FunctionReturnValue.ActivationKey = SqlConnectionManager.GetStringValue(dr.Item("ActivationKey"))
						FunctionReturnValue.IPAddress = SqlConnectionManager.GetStringValue(dr.Item("IPAddress"))
						FunctionReturnValue.AuthToken = SqlConnectionManager.GetStringValue(dr.Item("AuthToken"))
						FunctionReturnValue.AuthTimestamp = SqlConnectionManager.GetDateValue(dr.Item("AuthTimestamp"))
						FunctionReturnValue.LicenseKey = SqlConnectionManager.GetStringValue(dr.Item("LicenseKey"))
						FunctionReturnValue.TampDelay = SqlConnectionManager.GetIntegerValue(dr.Item("TampDelay"))
						FunctionReturnValue.TagMgrTimeOut = SqlConnectionManager.GetIntegerValue(dr.Item("TagMgrTimeOut"))
						FunctionReturnValue.TagMgrDupTime = SqlConnectionManager.GetIntegerValue(dr.Item("TagMgrDupTime"))
					Else
						' A miss replaces the record with a PartNotFound one, whose message
						' mentions IPAddress even though the lookup key is the auth token.
						FunctionReturnValue = New StationMaster(ErrorCode.PartNotFound, "SP_GetStationMasterByIPAddressSQL(): IPAddress not found")
					End If
				End Using
			End Using
		Catch ex As Exception
			AppLogger.LogMsg(LogLevel.TechnicalError, "SP_GetStationMasterByIPAddressSQL() caught exception: {0}", ex)
			FunctionReturnValue.SetError(ErrorCode.SQLError, ex.Message)
		End Try
		Return FunctionReturnValue
	End Function

	''' <summary>
	''' Clears the station's login. Before touching the database, it sets AuthToken to Nothing and
	''' AuthTimestamp to now on the caller's object, passed ByRef. Those in-memory changes stay even
	''' when the update fails. Only the timestamp and name are sent, so the stored procedure is
	''' expected to clear the token itself.
	''' </summary>
	Private Shared Function UpdateAuthToken(ByVal dbconn As SqlClient.SqlConnection, ByRef myStationRecord As StationMaster) As Boolean
		UpdateAuthToken = False
		myStationRecord.AuthToken = Nothing
		myStationRecord.AuthTimestamp = DateTime.Now
		Try
			Using cmd As SqlClient.SqlCommand = dbconn.CreateCommand()
				cmd.CommandText = "LogoutStationMaster"
				cmd.CommandType = CommandType.StoredProcedure
				cmd.Parameters.AddWithValue("@varAuthTimestamp", myStationRecord.AuthTimestamp)
				cmd.Parameters.AddWithValue("@varName", myStationRecord.Name)
				' Name is the key, and True means exactly one row was changed. Zero rows (unknown
				' name) and several rows (duplicate names) both give False.
				UpdateAuthToken = (cmd.ExecuteNonQuery() = 1)
			End Using
		Catch ex As Exception
			UpdateAuthToken = False
			AppLogger.LogMsg(LogLevel.TechnicalError, "SP_ClearStationAuthenticationSQL() caught Exception for {0}: {1}", myStationRecord.ToString, ex.Message)
		End Try
	End Function

	''' <summary>
	''' Writes a station's IP address, auth token and auth timestamp, keyed by Name, on the caller's
	''' open connection. It succeeds only when exactly one row is affected.
	''' </summary>
	Friend Shared Function UpdateStationAuth(ByVal dbconn As SqlClient.SqlConnection, ByVal myRecord As StationMaster) As Boolean
		UpdateStationAuth = False
		Try
			Using cmd As SqlClient.SqlCommand = dbconn.CreateCommand()
				cmd.CommandText = "UpdateStationMaster"
				cmd.CommandType = CommandType.StoredProcedure
				cmd.Parameters.AddWithValue("@varIPAddress", myRecord.IPAddress)
				cmd.Parameters.AddWithValue("@varAuthToken", myRecord.AuthToken)
				cmd.Parameters.AddWithValue("@varAuthTimestamp", myRecord.AuthTimestamp)
				cmd.Parameters.AddWithValue("@varName", myRecord.Name)
				UpdateStationAuth = (cmd.ExecuteNonQuery() = 1)
			End Using
			' Logged whenever no exception was thrown, even when the row count made the result
			' False.
			AppLogger.LogMsg(LogLevel.Debug, "SP_UpdateStationMasterLogin() Update str")
		Catch ex As Exception
			UpdateStationAuth = False
			AppLogger.LogMsg(LogLevel.TechnicalError, "SP_UpdateStationMasterSQL() caught exception {0}", ex.Message)
		End Try
	End Function

	''' <summary>
	''' Opens its own connection and runs UpdateAuthToken, so this clears the station's token and
	''' stamps the current time rather than issuing a new token. It returns False if the connection
	''' cannot be opened.
	''' </summary>
	Friend Shared Function RefreshStationAuth(ByVal Station As StationMaster) As Boolean
		Dim FunctionReturnValue As Boolean = False
		Try
			Using dbconn As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
				Dim errMsg As String = ""
				If OpenConnection(dbconn, errMsg) Then
					FunctionReturnValue = UpdateAuthToken(dbconn, Station)
				End If
				If (dbconn.State = ConnectionState.Open) Then dbconn.Close()
			End Using
		Catch ex As Exception
			FunctionReturnValue = False
			AppLogger.LogMsg(LogLevel.TechnicalError, "SP_AuthenticateStation() caught exception {0}", ex)
		End Try
		Return FunctionReturnValue
	End Function

	''' <summary>
	''' Runs the token-clearing command for all stations at once, through a SqlCommand built with
	''' the default Text command type. It returns True as soon as the command runs without an
	''' exception, whatever the number of rows affected.
	''' </summary>
	Friend Shared Function SP_ClearStationAuthorization() As Boolean
		Dim FunctionReturnValue As Boolean = False
		Try
			Using dbconn As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
				Dim errMsg As String = ""
				If OpenConnection(dbconn, errMsg) Then
					Using cmd As New SqlClient.SqlCommand("ClearStationMasterAuthToken_SP", dbconn)
						cmd.ExecuteNonQuery()
						FunctionReturnValue = True
					End Using
				End If
				If (dbconn.State = ConnectionState.Open) Then dbconn.Close()
			End Using
		Catch ex As Exception
			' Logged as Fatal, while the per-station helpers above log failures as TechnicalError.
			AppLogger.LogMsg(LogLevel.Fatal, "SP_ClearStationAuthorization() throws Error: {0}", ex)
			FunctionReturnValue = False
		End Try
		Return FunctionReturnValue
	End Function

	''' <summary>
	''' Reloads every station into a new tempRecList using its own connection. The Try covers only
	''' the query, so an error while creating the connection reaches the caller, and a failed open
	''' returns False with an empty list.
	''' </summary>
	Friend Shared Function LoadAllStations(ByRef tempRecList As List(Of StationMaster)) As Boolean
		LoadAllStations = False
		tempRecList = New List(Of StationMaster)
		Using dbconn As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
			Dim strErrorMsg As String = ""
			If OpenConnection(dbconn, strErrorMsg) Then
				Try
					Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("GetStationMasters", dbconn)
						Using drFoundRecords As SqlClient.SqlDataReader = cmd.ExecuteReader()
							While drFoundRecords.Read
								Dim myRecord As New StationMaster()
								With myRecord
									.Name = SqlConnectionManager.GetStringValue(drFoundRecords.Item("Name"))
									.StationType = SqlConnectionManager.GetStringValue(drFoundRecords.Item("StationType"))
									.Description = SqlConnectionManager.GetStringValue(drFoundRecords.Item("Description"))
									.CreationDate = SqlConnectionManager.GetDateValue(drFoundRecords.Item("CreationDate"))
									.ActivationKey = SqlConnectionManager.GetStringValue(drFoundRecords.Item("ActivationKey"))
									.IPAddress = SqlConnectionManager.GetStringValue(drFoundRecords.Item("IPAddress"))
									' AuthToken alone is read with Nothing as its fallback, so a
									' station with no stored token keeps Nothing here.
									.AuthToken = SqlConnectionManager.GetStringValue(drFoundRecords.Item("AuthToken"), Nothing, True)
									.AuthTimestamp = SqlConnectionManager.GetDateValue(drFoundRecords.Item("AuthTimestamp"))
									.LicenseKey = SqlConnectionManager.GetStringValue(drFoundRecords.Item("LicenseKey"))
									.TampDelay = SqlConnectionManager.GetIntegerValue(drFoundRecords.Item("TampDelay"))
									.TagMgrTimeOut = SqlConnectionManager.GetIntegerValue(drFoundRecords.Item("TagMgrTimeOut"))
									.TagMgrDupTime = SqlConnectionManager.GetIntegerValue(drFoundRecords.Item("TagMgrDupTime"))
								End With
								tempRecList.Add(myRecord)
							End While
							' Set once the reader is exhausted, so an empty table still returns
							' True, unlike LoadTableMasters.
							LoadAllStations = True
						End Using
					End Using
				Catch ex As Exception
					' An exception partway through keeps the rows already read in tempRecList
					' while returning False.
					LoadAllStations = False
					AppLogger.LogMsg(LogLevel.TechnicalError, "SP_GetStationMastersSQL() caught exception: {0}", ex.Message)
				End Try
			End If
			If (dbconn.State = ConnectionState.Open) Then dbconn.Close()
		End Using
	End Function

	''' <summary>
	''' Saves a station's editable settings, keyed by Name, through its own connection. IP address,
	''' auth token, auth timestamp and creation date are not sent, so login state is written only by
	''' the auth helpers above. It returns True only when exactly one row is updated.
	''' </summary>
	Friend Shared Function SaveStation(ByVal myUpdateRecord As StationMaster) As Boolean
		SaveStation = False
		Using dbconn As New SqlClient.SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
			Dim strErrorMsg = ""
			If OpenConnection(dbconn, strErrorMsg) Then
				Try
					Using cmd As SqlClient.SqlCommand = dbconn.CreateCommand()
						cmd.CommandText = "UpdateStationMasterByName"
						cmd.CommandType = CommandType.StoredProcedure
						cmd.Parameters.AddWithValue("@varStationType", myUpdateRecord.StationType)
						cmd.Parameters.AddWithValue("@varDescription", myUpdateRecord.Description)
						cmd.Parameters.AddWithValue("@varActivationKey", myUpdateRecord.ActivationKey)
						cmd.Parameters.AddWithValue("@varLicenseKey", myUpdateRecord.LicenseKey)
						cmd.Parameters.AddWithValue("@varTampDelay", myUpdateRecord.TampDelay)
						cmd.Parameters.AddWithValue("@varTagMgrTimeOut", myUpdateRecord.TagMgrTimeOut)
						cmd.Parameters.AddWithValue("@varTagMgrDupTime", myUpdateRecord.TagMgrDupTime)
						' Name selects the row and is not itself updated, so renaming a station is
						' not possible through this method.
						cmd.Parameters.AddWithValue("@varName", myUpdateRecord.Name)
						SaveStation = (cmd.ExecuteNonQuery() = 1)
					End Using
				Catch ex As Exception
					SaveStation = False
					AppLogger.LogMsg(LogLevel.TechnicalError, "SP_UpdateStationMasterByName() caught exception {0}", ex.Message)
				End Try
			End If
			If (dbconn.State = ConnectionState.Open) Then dbconn.Close()
		End Using
	End Function
#End Region

End Class
End Namespace
