' Stores and reads stations and their RFID antennas in the RenroVo database. Each shared method
' opens its own SqlConnection from the configured RenroVo connection string, runs one command text
' from mySQLCmds with named parameters, and turns any failure into False or Nothing plus an ERROR
' log entry. Every open goes through OpenConnection, which also records whether the RenroVo or
' customer datastore is reachable: it updates a shared ServiceStatus and raises
' StateChangedHandler only when the open state flips. Readers map rows through the
' SqlConnectionManager helpers, and writers report success only when exactly one row is affected.
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports RenleTro.Data
Imports RenleTro.Logger
Imports RenleTro.RenroVo.Mivivio.Core

Namespace RenroVo.Mivivio.Core

    Partial Public Class RenroVoCoreService
        Implements ICoreService

        ' Events list

        ' State change callback
        Private Shared StateChangedHandler As ServiceStateChangedDelegate


        ' Status of each of the services

#Region "datastore connections"
        ''' <summary>
        ''' Registers a callback in Subscribers under a lock on that same list, so any code that
        ''' enumerates Subscribers must take the same lock to avoid modifying the list while it is
        ''' being read.
        ''' </summary>
        Private Sub AddSubscriber(callback As ICoreServiceEvents)
            SyncLock Subscribers      ' SyncLock both reading and writing
                Subscribers.Add(callback)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes one station row using the mySQLCmds.AddModifyStation text. Returns True only when
        ''' the server reports exactly one affected row, so zero rows, several rows or -1 (as under
        ''' SET NOCOUNT ON) all yield False.
        ''' </summary>
        Friend Shared Function InsertStation(Station As StationMaster) As Boolean
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        Using OneCommand As New SqlCommand(mySQLCmds.AddModifyStation, OneConnection)
                            OneCommand.Parameters.AddWithValue("@stationName", Station.Name)
                            OneCommand.Parameters.AddWithValue("@stationtyp", Station.StationType)
                            OneCommand.Parameters.AddWithValue("@description", Station.Description)
                            ' The creation date is taken from this process's local clock at call
                            ' time, not from the Station object.
                            OneCommand.Parameters.AddWithValue("@createdate", Date.Now)
                            OneCommand.Parameters.AddWithValue("@activationkey", Station.ActivationKey)
                            OneCommand.Parameters.AddWithValue("@licensekey", Station.LicenseKey)
                            OneCommand.Parameters.AddWithValue("@TampDelay", Station.TampDelay)
                            OneCommand.Parameters.AddWithValue("@TagMgrTimeOut", Station.TagMgrTimeOut)
                            OneCommand.Parameters.AddWithValue("@TagMgrDupTime", Station.TagMgrDupTime)

                            ' Returning inside the Using blocks disposes the command and
                            ' connection, so the Close check below runs only after a failed open
                            ' or a caught exception.
                            Return OneCommand.ExecuteNonQuery() = 1
                        End Using
                    Catch ex As Exception
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Adding Station to database produced error: {0}", ex.Message)
                    End Try
                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    ' Reached only on the failure paths; Dispose at End Using would close the
                    ' connection anyway.
                    OneConnection.Close()
                End If
            End Using

            ' Reached when the open failed or the command threw, the error having been logged.
            Return False
        End Function

        ''' <summary>
        ''' Deletes a station by name using mySQLCmds.DeleteStation and follows the same pattern as
        ''' InsertStation: True only for exactly one affected row, and False after a failed open or
        ''' a logged exception.
        ''' </summary>
        Friend Shared Function DeleteStation(StationName As String) As Boolean
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        Using OneCommand As New SqlCommand(mySQLCmds.DeleteStation, OneConnection)
                            OneCommand.Parameters.Add(New SqlParameter("@stationName", StationName))

                            Return OneCommand.ExecuteNonQuery() = 1
                        End Using
                    Catch ex As Exception
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Deleting station failed with error: {0}", ex.Message)
                    End Try

                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using

            Return False

        End Function

#Region "Antenna Service Functions"
        ''' <summary>
        ''' Builds a text list of the antenna ids for a station and passes it back through
        ''' PortalList. The Boolean result reports whether the reader completed. If the open fails
        ''' or the query throws before the list is assigned, PortalList keeps the value the caller
        ''' passed in.
        ''' </summary>
        Friend Shared Function GetAntennaIdList(stationName As String, ByRef PortalList As String) As Boolean
            Dim RetVal As Boolean = False
            Dim SingleStationPortals As New System.Collections.Generic.List(Of String)
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        ' Get the list of active readers from the Stations table.
                        Dim PortalStrList As String = String.Empty

                        ' stationName is trimmed only for the debug log; the parameter itself is
                        ' sent untrimmed.
                        Using oneCmd As New SqlCommand(mySQLCmds.GetStationPortals, OneConnection)
                            oneCmd.Parameters.AddWithValue("@stationName", stationName)
                            AppLogger.LogMsg(LogLevel.DEBUG, "Station portal sql command name = {0}", stationName.Trim())

                            Using oneReader As SqlDataReader = oneCmd.ExecuteReader()
                                Dim onePortal As AntennaMaster
                                While oneReader.Read
                                    ' A throwaway AntennaMaster is used only to convert the id
                                    ' column, with 0 as the fallback argument; it is discarded at
                                    ' the end of each pass.
                                    onePortal = New AntennaMaster
                                    onePortal.AntennaID = SqlConnectionManager.GetIntegerValue(oneReader("rfidAntennaId"), 0)
                                    ' Every id is followed by " , ". Ids 3 and 5 therefore
                                    ' accumulate to "3 , 5 , ".
                                    PortalStrList += onePortal.AntennaID.ToString() + " " + "," + " "

                                    AppLogger.LogMsg(LogLevel.DEBUG, "Portal {0} with list of {1}", onePortal.AntennaID.ToString(), PortalStrList)
                                    onePortal = Nothing
                                End While

                                ' only if successfull reader variables set
                                RetVal = True
                            End Using
                        End Using
                        ' The two trims run in order: spaces first, then commas. "3 , 5 , "
                        ' becomes "3 , 5 ," and then "3 , 5 ", keeping the space that sat before
                        ' the last comma. With no rows the result is an empty string and the
                        ' method still returns True.
                        PortalStrList = PortalStrList.TrimEnd(New Char() {" "})
                        PortalStrList = PortalStrList.TrimEnd(New Char() {","})
                        PortalList = PortalStrList
                    Catch ex As Exception
                        ' An exception thrown after the reader completed, such as one in the
                        ' trims, also lands here and overrides the earlier True.
                        RetVal = False
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Retrieving station portals failed with error: {0}", ex.Message)
                    End Try
                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using
            AppLogger.LogMsg(LogLevel.DEBUG, "Station portal {0}, returning: {1}", PortalList)
            Return RetVal
        End Function


        ''' <summary>
        ''' Loads a single antenna identified by station name and numeric antenna id using
        ''' mySQLCmds.GetOnePortal. Returns Nothing when the open fails or any step throws.
        ''' </summary>
        Friend Shared Function GetAntenna(stationName As String, AntennaId As Integer) As AntennaMaster
            Dim RetVal As AntennaMaster = Nothing

            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        ' Get the list of active readers from the Stations table.
                        Using OneCommand As New SqlCommand(mySQLCmds.GetOnePortal, OneConnection)
                            OneCommand.Parameters.AddWithValue("@stationName", stationName)
                            OneCommand.Parameters.AddWithValue("@rfidAntennaId", AntennaId)

                            Using OneAntennaRdr As SqlDataReader = OneCommand.ExecuteReader()
                                ' The Read result is not checked. When no row matches, reading a
                                ' column throws on the empty reader, the catch logs it, and
                                ' Nothing is returned. When several rows match, only the first is
                                ' used.
                                OneAntennaRdr.Read()

                                ' rfidAntenna is read as a string and converted with CInt, so text
                                ' that is not numeric throws and also ends in Nothing. Enabled and
                                ' TimeStamp are not read here and keep AntennaMaster's defaults.
                                RetVal = New AntennaMaster With {
                                    .StationName = SqlConnectionManager.GetStringValue(OneAntennaRdr("stationName"), Nothing, False),
                                    .PortalName = SqlConnectionManager.GetStringValue(OneAntennaRdr("rfidAntennaName"), Nothing, False),
                                    .AntennaID = SqlConnectionManager.GetIntegerValue(OneAntennaRdr("rfidAntennaId"), 0),
                                    .RFIDAntenna = CInt(SqlConnectionManager.GetStringValue(OneAntennaRdr("rfidAntenna"), Nothing, False)),
                                    .TxPower = SqlConnectionManager.GetDoubleValue(OneAntennaRdr("txthreshold"), 0),
                                    .RxSensitivity = SqlConnectionManager.GetIntegerValue(OneAntennaRdr("rxthreshold"), 0)
                                        }
                            End Using
                        End Using
                    Catch ex As Exception
                        RetVal = Nothing
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Retrieving station portals failed with error: {0}", ex.Message)
                    End Try
                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using

            Return RetVal

        End Function
        ''' <summary>
        ''' Fills PortalStates with every antenna of a station, including its enabled flag and
        ''' timestamp, using mySQLCmds.GetStationPortalThresholds.
        ''' </summary>
        Friend Shared Function ListAntennasByStation(stationName As String, ByRef PortalStates As List(Of AntennaMaster)) As Boolean
            Dim RetVal As Boolean = False
            ' The output list is replaced before anything else, so callers always receive a list,
            ' never the one they passed in. It is empty when the open fails, and partly filled if
            ' a row throws midway, in which case the method returns False.
            PortalStates = New System.Collections.Generic.List(Of AntennaMaster)
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        ' Get the list of active readers from the Stations table.
                        Using OneCommand As New SqlCommand(mySQLCmds.GetStationPortalThresholds, OneConnection)
                            OneCommand.Parameters.AddWithValue("@stationName", stationName)

                            Using OneReader As SqlDataReader = OneCommand.ExecuteReader()
                                While OneReader.Read
                                    Dim onePortal As New AntennaMaster
                                    onePortal.StationName = SqlConnectionManager.GetStringValue(OneReader("stationName"), Nothing, False)
                                    onePortal.PortalName = SqlConnectionManager.GetStringValue(OneReader("rfidAntennaName"), Nothing, False)
                                    onePortal.AntennaID = SqlConnectionManager.GetIntegerValue(OneReader("rfidAntennaId"), 0)
                                    ' As in GetAntenna, rfidAntenna goes through string then CInt.
                                    ' A non-numeric value aborts the whole listing through the
                                    ' catch.
                                    onePortal.RFIDAntenna = CInt(SqlConnectionManager.GetStringValue(OneReader("rfidAntenna"), Nothing, False))
                                    onePortal.TxPower = SqlConnectionManager.GetDoubleValue(OneReader("txthreshold"), 0)
                                    onePortal.RxSensitivity = SqlConnectionManager.GetIntegerValue(OneReader("rxthreshold"), 0)
                                    onePortal.Enabled = SqlConnectionManager.GetBooleanValue(OneReader("isEnabled"), False)
                                    ' DateTime.MinValue is supplied as the fallback for the
                                    ' timestamp column, making it the default for rows without a
                                    ' usable value.
                                    onePortal.TimeStamp = SqlConnectionManager.GetDateValue(OneReader("timeStamp"), DateTime.MinValue)
                                    PortalStates.Add(onePortal)
                                End While

                                ' only if successfull reader variables set
                                RetVal = True
                            End Using

                        End Using
                    Catch ex As Exception
                        RetVal = False
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Retrieving station portals failed with error: {0}", ex.Message)
                    End Try
                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using

            Return RetVal
        End Function


        ''' <summary>
        ''' Writes an antenna's name, antenna number, thresholds and enabled flag using
        ''' mySQLCmds.UpdtOnePortal, addressed by station name and antenna id. True only when
        ''' exactly one row is affected.
        ''' </summary>
        Friend Shared Function UpdateAntenna(antenna As AntennaMaster) As Boolean
            Dim RetVal As Boolean = False

            Dim bEnabled As Short
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        Using OneCommand As SqlCommand = OneConnection.CreateCommand
                            OneCommand.CommandText = mySQLCmds.UpdtOnePortal

                            OneCommand.Parameters.AddWithValue("@rfidAntennaName", antenna.PortalName)
                            OneCommand.Parameters.AddWithValue("@rfidAntenna", antenna.RFIDAntenna)
                            OneCommand.Parameters.AddWithValue("@txthreshold", antenna.TxPower)
                            OneCommand.Parameters.AddWithValue("@rxthreshold", antenna.RxSensitivity)
                            ' The Boolean Enabled is sent as a Short: 1 for True and 0 for False.
                            bEnabled = 1
                            If (antenna.Enabled = False) Then
                                bEnabled = 0
                            End If
                            OneCommand.Parameters.AddWithValue("@isEnabled", bEnabled)
                            ' The stored timestamp is always the local time of this update, not
                            ' antenna.TimeStamp.
                            OneCommand.Parameters.AddWithValue("@timeStamp", DateAndTime.Now())

                            ' SqlClient binds these by name, so adding the station and id
                            ' parameters after the value parameters does not matter; each name
                            ' only has to match a placeholder in the command text.
                            OneCommand.Parameters.AddWithValue("@stationName", antenna.StationName)
                            OneCommand.Parameters.AddWithValue("@rfidAntennaId", antenna.AntennaID)

                            RetVal = OneCommand.ExecuteNonQuery() = 1
                        End Using
                    Catch ex As Exception
                        RetVal = False
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Unable to update portal status with error: {0}", ex.Message)
                    End Try
                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using

            Return RetVal
        End Function


        ''' <summary>
        ''' Removes one antenna of a station using mySQLCmds.DeleteOnePortal. True only for exactly
        ''' one affected row; any failure returns False after logging.
        ''' </summary>
        Friend Shared Function DeleteAntenna(stationName As String, portalId As Integer) As Boolean
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        Using OneCommand As New SqlCommand(mySQLCmds.DeleteOnePortal, OneConnection)
                            OneCommand.Parameters.Add(New SqlParameter("@stationName", stationName))
                            ' This parameter name is spelled differently from the @rfidAntennaId
                            ' used elsewhere, so it binds only if DeleteOnePortal uses this exact
                            ' spelling.
                            OneCommand.Parameters.Add(New SqlParameter("@rfid_antennaID", portalId))

                            Return OneCommand.ExecuteNonQuery() = 1
                        End Using
                    Catch ex As Exception
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Deleting individual portals failed with error: {0}", ex.Message)
                    End Try
                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using

            Return False


        End Function
#End Region
#End Region

        ''' <summary>
        ''' Writes an antenna row, including station name and antenna id, using
        ''' mySQLCmds.AddUpdtStationRdrState. True only when exactly one row is affected.
        ''' </summary>
        Friend Shared Function InsertAntenna(ByVal antenna As AntennaMaster) As Boolean
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        Using OneCommand As New SqlCommand(mySQLCmds.AddUpdtStationRdrState, OneConnection)
                            OneCommand.Parameters.AddWithValue("@stationName", antenna.StationName)
                            OneCommand.Parameters.AddWithValue("@rfidAntennaName", antenna.PortalName)
                            OneCommand.Parameters.AddWithValue("@rfidAntennaId", antenna.AntennaID)
                            OneCommand.Parameters.AddWithValue("@rfidAntenna", antenna.RFIDAntenna)
                            OneCommand.Parameters.AddWithValue("@txthreshold", antenna.TxPower)
                            OneCommand.Parameters.AddWithValue("@rxthreshold", antenna.RxSensitivity)
                            ' Enabled is mapped to 1 or 0, as in UpdateAntenna, and the timestamp
                            ' below is the local time of this call.
                            Dim bEnabled As Short = 1
                            If (antenna.Enabled = False) Then
                                bEnabled = 0
                            End If
                            OneCommand.Parameters.AddWithValue("@isEnabled", bEnabled)
                            OneCommand.Parameters.AddWithValue("@timeStamp", Date.Now)

                            Return OneCommand.ExecuteNonQuery() = 1
                        End Using
                    Catch ex As Exception
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Insert/Update auto creation of station portal data into database produced error: {0}", ex.Message)
                    End Try

                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using
            Return False
        End Function


        ''' <summary>
        ''' Fills PortalList with the rows that mySQLCmds.UpsertStationPortal returns for a station
        ''' and antenna name. The list is reset first, so an empty list with True means the command
        ''' ran and produced no rows.
        ''' </summary>
        Friend Shared Function ListAntennasByStationAndPortal(ByVal stationName As String, ByVal rfidAntennaName As String, ByRef PortalList As List(Of AntennaMaster)) As Boolean
            Dim RetVal As Boolean = False
            PortalList = New System.Collections.Generic.List(Of AntennaMaster)
            Using OneConnection As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                If OpenConnection(OneConnection) = True Then
                    Try
                        ' Determine if this reader name already exists
                        Using OneCommand As New SqlCommand(mySQLCmds.UpsertStationPortal, OneConnection)
                            OneCommand.Parameters.AddWithValue("@stationName", stationName)
                            OneCommand.Parameters.AddWithValue("@rfidAntennaName", rfidAntennaName)

                            Using OneReader As SqlDataReader = OneCommand.ExecuteReader()
                                While OneReader.Read
                                    ' Add portal detals to the list
                                    Dim onePortal As New AntennaMaster
                                    ' Only identity and threshold columns are mapped, so Enabled
                                    ' and TimeStamp keep AntennaMaster's defaults, unlike in
                                    ' ListAntennasByStation.
                                    onePortal.StationName = SqlConnectionManager.GetStringValue(OneReader("stationName"), Nothing, False)
                                    onePortal.PortalName = SqlConnectionManager.GetStringValue(OneReader("rfidAntennaName"), Nothing, False)
                                    onePortal.AntennaID = SqlConnectionManager.GetIntegerValue(OneReader("rfidAntennaId"), 0)
                                    onePortal.RFIDAntenna = CInt(SqlConnectionManager.GetStringValue(OneReader("rfidAntenna"), Nothing, False))
                                    onePortal.TxPower = SqlConnectionManager.GetDoubleValue(OneReader("txthreshold"), 0)
                                    onePortal.RxSensitivity = SqlConnectionManager.GetIntegerValue(OneReader("rxthreshold"), 0)
                                    PortalList.Add(onePortal)
                                End While

                                RetVal = True
                            End Using
                        End Using

                    Catch ex As Exception
                        RetVal = False
                        ' We can log this error.
                        AppLogger.LogMsg(LogLevel.ERROR, "Retrieving station portals failed with error: {0}", ex.Message)
                    End Try
                End If

                ' Close connection when leaving scope
                If OneConnection.State = ConnectionState.Open Then
                    OneConnection.Close()
                End If
            End Using

            Return RetVal
        End Function


#Region "Datastore Methods"

        ''' <summary>
        ''' Tries an arbitrary connection string rather than the configured one and returns the
        ''' outcome boxed as a Boolean. Because the open goes through OpenConnection, a string whose
        ''' database matches a configured catalog also updates that datastore's shared status.
        ''' </summary>
        Friend Shared Function TestConnection(connectString As String) As Object

            Dim result As Boolean = False
            Using oneConnection As New SqlConnection(connectString)
                result = OpenConnection(oneConnection)
                ' Closing a connection that never opened is harmless, so this runs whatever the
                ' open result.
                oneConnection.Close()
            End Using

            ' The Password keyword is removed from a copy of the string before logging, so the
            ' logged connection details leave out the password.
            Dim logConnect As New SqlConnectionStringBuilder(connectString)
            logConnect.Remove("Password")
            AppLogger.LogMsg(LogLevel.DEBUG, "Datastore connection {0} on open returned {1}", logConnect.ConnectionString, result.ToString())

            Return result

        End Function

        ''' <summary>
        ''' Copies the error message onto the status every time, but changes IsOpen and notifies
        ''' StateChangedHandler only when the new state differs. A run of failed opens therefore
        ''' raises a single event, while ErrMsg keeps the latest message.
        ''' </summary>
        Private Shared Sub SetServiceStatus(ByVal service As RenleTro.RenroVo.Mivivio.Core.ServiceStatus, ByVal state As Boolean, errMsg As String)
            service.ErrMsg = errMsg
            ' don't cause on changed event when the status has not changed. Becomes chatty.
            AppLogger.LogMsg(LogLevel.DEBUG, "Datastore {0}:  {1},  {2}", service.ServiceName, service.state.ToString(), service.IsOpen.ToString())

            ' Example: the status is open and an open fails, so IsOpen becomes False and the
            ' handler fires once. A later success flips it back and fires again. Repeated
            ' successes fire nothing.
            If service.IsOpen <> state Then

                service.IsOpen = state

                StateChangedHandler?.Invoke(service)
            End If


        End Sub

        ''' <summary>
        ''' Opens the given connection, reports success as a Boolean, and passes any exception
        ''' message back through response. It also feeds the result into the status of the matching
        ''' datastore.
        ''' </summary>
        Friend Shared Function OpenConnection(connection As SqlConnection, Optional ByRef response As String = "") As Boolean
            ' Attempt to open the connection
            Dim bConnection As Boolean = False
            Try
                connection.Open()
                bConnection = connection.State = ConnectionState.Open
            Catch ex As Exception
                bConnection = False
                ' On success response is left untouched. A caller that omits it passes the default
                ' empty text, so the status's ErrMsg is reset to empty after a successful open.
                response = ex.Message
                AppLogger.LogMsg(LogLevel.ERROR, "GetOpenDataStore failed with error: {0}", ex.Message)
            End Try


            ' SqlConnection.Database returns the configured database name even when the open
            ' failed, so a failure is still attributed to the right status. A database matching
            ' neither configured catalog updates no status at all.
            Select Case connection.Database
                Case App.Configuration.SQLRenroVoInitialCatalog
                    SetServiceStatus(RenroVoStatus, bConnection, response)
                Case App.Configuration.SQLCustomerInitialCatalog
                    SetServiceStatus(CustomerStatus, bConnection, response)
            End Select

            Return bConnection

        End Function

#End Region


#Region "Helper methods"

        ''' <summary>
        ''' Returns the remote address of the client calling the current WCF operation, read from
        ''' the RemoteEndpointMessageProperty of the incoming message. It depends on
        ''' OperationContext.Current, so it is only meaningful on a thread that is handling a
        ''' service call.
        ''' </summary>
        Friend Shared Function GetClientAddress() As String
            Dim prop As System.ServiceModel.Channels.RemoteEndpointMessageProperty = TryCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
            Return prop.Address
        End Function

#End Region

    End Class
End Namespace
