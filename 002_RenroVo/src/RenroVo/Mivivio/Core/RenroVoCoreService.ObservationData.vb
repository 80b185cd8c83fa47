' Reads and writes RFID tag observations in the dbo.Observation table for the core service.
' LoadTagReads loads one station's reads as RFIDTagReadInfo objects. SaveObservation sends one
' Observation to a stored procedure, chosen by its type, through a command the caller supplies.
' The two LoadObservationLogs functions fill ObservationLog lists, either from a record id onward
' or for one EPC. Each function returns True only when it read at least one row or the procedure
' reported affected rows; exceptions are caught and logged, never rethrown. Only SaveObservation
' opens its connection, so callers of the three loaders must hand in a connection that is already
' open.
Imports System.ServiceModel

Imports RenleTro.Logger
Imports RenleTro.Data
Imports RenleTro.Utilities
Imports RenleTro.RenroVo.Mivivio.Core
Imports System.Data.SqlClient
Imports Westwind.Utilities

Imports RenleTro
Imports RenleTro.RFID
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS


Namespace RenroVo.Mivivio.Core

    ''' <summary>
    ''' This class implements the core services for RenroVo.
    ''' </summary>
    Partial Public Class RenroVoCoreService
        Implements ICoreService


#Region " Data Access Methods "

        ''' <summary>
        ''' Returns True only when at least one row matched, so an empty result and a failure both
        ''' give False. rTagList is replaced with a new list before the query runs, so the caller
        ''' always gets a list back. After a failure partway through, that list holds the rows read
        ''' before it.
        ''' </summary>
        Private Function LoadTagReads( _
                    ByVal rfidConn As System.Data.SqlClient.SqlConnection, _
                    ByVal stationName As String, _
                    ByRef rTagList As List(Of RFIDTagReadInfo)) As Boolean
            Dim r As Boolean = False

            rTagList = New List(Of RFIDTagReadInfo)

            Try
                Using cmd As SqlCommand = rfidConn.CreateCommand
                    ' Filters on the station's LocationName and sorts by ObsTime, so the list
                    ' comes back oldest read first.
                    cmd.CommandText = "select ObsTime, EPCData, SerializedTID, Portal, LocationName, Antenna, ObservationType, ErrorCode, Code1, PalletID from dbo.Observation where (LocationName = @LocationName) order by ObsTime;"
                    cmd.Parameters.AddWithValue("@LocationName", stationName)
                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        While rdr.Read
                            Dim tagRead As New RFIDTagReadInfo
                            ' The second argument of each Get...Value call is the fallback for
                            ' that column; here it is 1 Jan 1900. SerializedTID uses "-" and
                            ' EPCData uses "". Antenna and ErrorCode use -1, which keeps a missing
                            ' value apart from a real 0.
                            tagRead.ObservationTime = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr("ObsTime"), New Date(1900, 1, 1))

                            tagRead.EPCData = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("EPCData"), "", True)
                            tagRead.SerializedTID = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("SerializedTID"), "-", True)
                            ' A NULL or non-numeric portal name reads as portal 0.
                            tagRead.Portal = CInt(Val(RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Portal"), "", True)))
                            tagRead.StationName = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("LocationName"), "", True)

                            tagRead.Antenna = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("Antenna"), -1)

                            ' The observation type is stored as a string code, and SetObsType
                            ' turns it into the object's own representation.
                            tagRead.SetObsType(RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ObservationType"), "", True))
                            tagRead.ErrorCode = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("ErrorCode"), -1)
                            tagRead.Code1 = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Code1"), "", True)
                            ' The "0" fallback gives CULng something it can convert. A non-numeric
                            ' or negative PalletID throws, which the Catch below turns into a
                            ' warning and stops reading at that row.
                            tagRead.PalletId = CULng(RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("PalletID"), "0", True))

                            rTagList.Add(tagRead)
                            ' Set inside the loop, so r stays False when the reader returns no
                            ' rows.
                            r = True
                        End While ' loop thru records
                    End Using
                End Using

            Catch ex As Exception
                ' The exception is logged at warning level and swallowed. Only the message text is
                ' kept, and the caller sees nothing but the False return.
                AppLogger.LogMsg(LogLevel.Warning, "DA.GetTagObservations Error - Data Access Error. Error=@0", ex.Message)
            End Try

            Return r
        End Function

        ''' <summary>
        ''' Shared and stateless; all state lives in the caller's command object, which may be
        ''' reused across calls. Its parameters are cleared, its CommandText and CommandType are
        ''' overwritten, and CommandType is set back to Text after a successful execute. Either
        ''' decoded tag form may be Nothing, and its parameters are then sent as NULL.
        ''' ErrorMessageIfAny is written only on failure, so a caller reusing the variable should
        ''' clear it first.
        ''' </summary>
        Private Shared Function SaveObservation(ByVal rfidCmd As SqlClient.SqlCommand, _
                    ByVal ObsSGTIN96 As TDS.SGTIN96, _
                    ByVal Tag96SGTIN As Tag96SGTIN, _
                    ByVal rObs As Observation, _
                    ByRef ErrorMessageIfAny As String) As Boolean
            Dim r As Boolean = False

            Try
                AppLogger.LogMsg(LogLevel.Debug, "DA.InsertObservation calling SPROC with params...")

                ' Clearing is needed because the same command is reused; leftover parameters would
                ' be sent to the procedure again and it would reject the duplicates.
                rfidCmd.Parameters.Clear()
                ' NetPack observations go to bt.InsertOrUpdateLastSeenExistingAsset and every
                ' other type goes to bt.InsertObservation. Both receive the identical parameter
                ' list built below.
                If rObs.ObsType = Observation.ObservationType.NetPack Then
                    ' insert this as a standard asset,
                    ' but only update the 'Last Seen' Time
                    rfidCmd.CommandText = "bt.InsertOrUpdateLastSeenExistingAsset"

                Else
                    rfidCmd.CommandText = "bt.InsertObservation"

                End If

                ' Parameters
                If (ObsSGTIN96 IsNot Nothing) Then
                    ' FilterValue is narrowed with CUShort. A value outside 0 to 65535 would throw
                    ' OverflowException, which ends up in the Catch.
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@SGTINFilterValue", CUShort(ObsSGTIN96.FilterValue)))
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@CompanyPrefix", ObsSGTIN96.CompanyPrefix))
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ItemReference", ObsSGTIN96.ItemReference))
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@SerialNumber", ObsSGTIN96.SerialNumber))
                Else
                    ' Every parameter name is sent even when no SGTIN was decoded, with DBNull as
                    ' its value, so the procedure always receives the same parameter set.
                    rfidCmd.Parameters.AddWithValue("@SGTINFilterValue", DBNull.Value)
                    rfidCmd.Parameters.AddWithValue("@CompanyPrefix", DBNull.Value)
                    rfidCmd.Parameters.AddWithValue("@ItemReference", DBNull.Value)
                    rfidCmd.Parameters.AddWithValue("@SerialNumber", DBNull.Value)
                End If

                If (Tag96SGTIN IsNot Nothing) Then
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@AssetPlant", Tag96SGTIN.Plant))
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@AssetLine", Tag96SGTIN.Line))
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@AssetYear", Tag96SGTIN.Year))
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@AssetDOY", Tag96SGTIN.DOY))
                    rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@AssetReference", Tag96SGTIN.ReferenceNumber))
                Else
                    ' The asset fields are sent as NULL too when no Tag96SGTIN is given, keeping
                    ' the parameter list the same for both procedures.
                    rfidCmd.Parameters.AddWithValue("@AssetPlant", DBNull.Value)
                    rfidCmd.Parameters.AddWithValue("@AssetLine", DBNull.Value)
                    rfidCmd.Parameters.AddWithValue("@AssetYear", DBNull.Value)
                    rfidCmd.Parameters.AddWithValue("@AssetDOY", DBNull.Value)
                    rfidCmd.Parameters.AddWithValue("@AssetReference", DBNull.Value)
                End If

                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@EPC", rObs.PalletEPC, 37, True))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@PortalName", rObs.Portal, 18, True))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@LocationName", rObs.StationName, 20, False))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Antenna", rObs.Antenna))
                ' The type is sent in its code form (ObsTypeAsCode), the same string that
                ' LoadTagReads passes back into SetObsType.
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ObservationType", rObs.ObsTypeAsCode, 5, False))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ErrorCode", rObs.ErrorCode))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Code1", rObs.Code1, 50, True))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ObsTime", rObs.ObservationTime, False))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@EPCData", rObs.EPCData, 37, False))
                rfidCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@SerializedTID", rObs.SerializedTID, 50, True))
                ' CommandType must be StoredProcedure so that CommandText is treated as a
                ' procedure name and not as SQL text.
                rfidCmd.CommandType = CommandType.StoredProcedure

                Dim nReturnCode As Integer = 0

                ' ok...fix bug where we are closing the connection and don't reopen it
                If rfidCmd.Connection.State <> ConnectionState.Open Then
                    rfidCmd.Connection.Open()
                End If

                ' ExecuteNonQuery returns the number of rows affected. If the procedure suppresses
                ' row counts it returns -1, which the check below treats as failure, the same as
                ' 0. For example, 1 row inserted gives True; -1 or 0 gives False.
                nReturnCode = rfidCmd.ExecuteNonQuery
                ' Resets the command type so that a later plain-text query on this shared command
                ' is not run as a procedure name. This line is skipped when ExecuteNonQuery
                ' throws.
                rfidCmd.CommandType = CommandType.Text

                ' These debug lines use LogMsgUncond, unlike the LogMsg call at the start.
                AppLogger.LogMsgUncond(LogLevel.Debug, "DA.InsertObservation called SPROC with params...calling...@0", rfidCmd.CommandText)
                AppLogger.LogMsgUncond(LogLevel.Debug, "DA.InsertObservation called SPROC with params...rows affected: @0", nReturnCode.ToString)

                If nReturnCode > 0 Then
                    r = True
                    ' success
                End If

                AppLogger.LogMsgUncond(LogLevel.Debug, "DA.InsertObservation called SPROC with params...isOK: @0", r.ToString)

            Catch ex As Exception
                r = False
                ' The exception text goes back through the ByRef argument so the caller can report
                ' why the insert failed. The log line also includes the Observation's ToString
                ' output.
                ErrorMessageIfAny = ex.Message
                AppLogger.LogMsg(LogLevel.Error, "DA.InsertObservation Error - Data Access Error. Obs=@0 Error=@1", rObs.ToString, ex.Message)
            End Try

            Return r
        End Function

        ''' <summary>
        ''' Returns True only if at least one row has RecordId at or above fromRecordId. rObsList is
        ''' always replaced with a new list, and it may be partly filled if the read fails.
        ''' </summary>
        Private Shared Function LoadObservationLogsById( _
                    ByVal rfidConn As System.Data.SqlClient.SqlConnection, _
                    ByVal fromRecordId As Long, _
                    ByRef rErrorMessageIfAny As String, _
                    ByRef rObsList As List(Of ObservationLog)) As Boolean
            Dim r As Boolean = False

            rObsList = New List(Of ObservationLog)

            Try
                Using cmd As SqlCommand = rfidConn.CreateCommand
                    ' The bound is inclusive, so the row whose RecordId equals fromRecordId is
                    ' returned again. There is no ORDER BY, so rows come in whatever order the
                    ' server picks.
                    cmd.CommandText = "SELECT RecordId, ObsTime, EPCData, SerializedTID, SGTINFilterValue, CompanyPrefix, ItemReference, SerialNumber, AssetPlant, AssetLine, AssetYear, AssetDOY, AssetReference, LocationName, Antenna, ObservationType, ErrorCode, Code1, PalletEPC FROM dbo.Observation WHERE RecordId >= @recordid"
                    ' The bound is passed as a Long, but RecordId is read back below with
                    ' GetIntegerValue, so the value is stored on ObservationLog as an Integer.
                    cmd.Parameters.AddWithValue("@recordid", fromRecordId)

                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        While rdr.Read
                            Dim obsLog As New ObservationLog
                            ' A NULL RecordId falls back to 0, which would look like a real id to
                            ' a caller that pages by RecordId.
                            obsLog.RecordId = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("RecordId"), 0)
                            obsLog.ObservationTime = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr("ObsTime"), New Date(1900, 1, 1))
                            obsLog.RFIDEPC = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("EPCData"), "", True)
                            obsLog.SerializedTID = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("SerializedTID"), "-", True)
                            ' The SGTIN fields fall back to 0. The asset fields Plant, Line, Year,
                            ' DOY and ReferenceNbr fall back to -1, so a missing asset part can be
                            ' told apart from a real zero.
                            obsLog.TagFilterValue = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("SGTINFilterValue"), 0S)
                            obsLog.CompanyPrefix = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("CompanyPrefix"), 0L)
                            obsLog.ItemReference = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("ItemReference"), 0L)
                            obsLog.GS1SerialNumber = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("SerialNumber"), 0L)
                            obsLog.Plant = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetPlant"), -1S)
                            obsLog.Line = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetLine"), -1S)
                            obsLog.Year = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetYear"), -1S)
                            obsLog.DOY = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetDOY"), -1S)
                            obsLog.ReferenceNbr = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetReference"), -1S)
                            obsLog.StationName = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("LocationName"), "", True)
                            ' Antenna and ErrorCode fall back to 0 here, whereas LoadTagReads uses
                            ' -1 for the same columns. A 0 from this loader may therefore also
                            ' mean NULL.
                            obsLog.Antenna = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("Antenna"), 0S)
                            obsLog.ObsType = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ObservationType"), "", True)
                            obsLog.ErrorCode = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("ErrorCode"), 0S)
                            obsLog.Code1 = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Code1"), "", True)
                            obsLog.PalletEPC = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("PalletEPC"), "", True)

                            rObsList.Add(obsLog)
                            ' r becomes True on the first row read, so an id beyond the last
                            ' record gives False with an empty list.
                            r = True

                        End While ' loop thru records
                    End Using
                End Using

            Catch ex As Exception
                ' The error text is passed back by reference, and the exception itself is
                ' swallowed after a warning is logged.
                rErrorMessageIfAny = ex.Message
                AppLogger.LogMsg(LogLevel.Warning, "DA.GetTagObservations_Paged Error - Data Access Error. Error=@0", ex.Message)
            End Try

            Return r
        End Function

        ''' <summary>
        ''' Loads every stored observation for one EPC value, sorted by ObsTime. The
        ''' row-to-ObservationLog mapping repeats LoadObservationLogsById field for field, so a
        ''' column change has to be made in both loaders.
        ''' </summary>
        Private Shared Function LoadObservationLogsByEpc( _
                    ByVal rfidConn As System.Data.SqlClient.SqlConnection, _
                    ByVal epcData As String, _
                    ByRef rErrorMessageIfAny As String, _
                    ByRef rObsList As List(Of ObservationLog)) As Boolean
            Dim r As Boolean = False

            rObsList = New List(Of ObservationLog)

            Try
                Using cmd As SqlCommand = rfidConn.CreateCommand
                    ' The filter is an exact match on EPCData, so the EPC string must be given
                    ' exactly as it was stored (for example, with the same letter case and no
                    ' extra spaces).
                    cmd.CommandText = "SELECT RecordId, ObsTime, EPCData, SerializedTID, SGTINFilterValue, CompanyPrefix, ItemReference, SerialNumber, AssetPlant, AssetLine, AssetYear, AssetDOY, AssetReference, LocationName, Antenna, ObservationType, ErrorCode, Code1, PalletEPC FROM dbo.Observation WHERE EPCData = @EPCData order by ObsTime"
                    cmd.Parameters.AddWithValue("@EPCData", epcData)

                    Using rdr As SqlDataReader = cmd.ExecuteReader
                        While rdr.Read
                            Dim obsLog As New ObservationLog
                            obsLog.RecordId = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("RecordId"), 0)
                            obsLog.ObservationTime = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr("ObsTime"), New Date(1900, 1, 1))
                            obsLog.RFIDEPC = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("EPCData"), "", True)
                            obsLog.SerializedTID = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("SerializedTID"), "-", True)
                            obsLog.TagFilterValue = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("SGTINFilterValue"), 0S)
                            obsLog.CompanyPrefix = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("CompanyPrefix"), 0L)
                            obsLog.ItemReference = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("ItemReference"), 0L)
                            obsLog.GS1SerialNumber = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("SerialNumber"), 0L)
                            obsLog.Plant = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetPlant"), -1S)
                            obsLog.Line = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetLine"), -1S)
                            obsLog.Year = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetYear"), -1S)
                            obsLog.DOY = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetDOY"), -1S)
                            obsLog.ReferenceNbr = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("AssetReference"), -1S)
                            obsLog.StationName = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("LocationName"), "", True)
                            obsLog.Antenna = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("Antenna"), 0S)
                            obsLog.ObsType = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ObservationType"), "", True)
                            obsLog.ErrorCode = RenleTro.Data.SqlConnectionManager.GetShortValue(rdr("ErrorCode"), 0S)
                            obsLog.Code1 = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Code1"), "", True)
                            obsLog.PalletEPC = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("PalletEPC"), "", True)

                            rObsList.Add(obsLog)
                            ' As in the other loaders, r flips only when a row is read, so an
                            ' unknown EPC returns False with an empty list.
                            r = True

                        End While ' loop thru records
                    End Using
                End Using

            Catch ex As Exception
                ' The error text is returned to the caller, and a warning is logged; the list
                ' keeps any rows read before the failure.
                rErrorMessageIfAny = ex.Message
                AppLogger.LogMsg(LogLevel.Warning, "DA.GetTagObservationsForOneTag_Paged Error - Data Access Error. Error=@0", ex.Message)
            End Try

            ' True means at least one observation was found for the EPC; False covers both no
            ' match and a database error.
            Return r
        End Function

#End Region


    End Class

End Namespace
