' Station-facing service operations that each authenticate the caller by token, carry out one
' database task or notification, and return a response object holding an error code and message.
' Each public operation, directly or through its shared core, follows the same path: start a
' stopwatch, build a response preset to UnknownError, open a SQL connection, resolve the calling
' station with FetchStation, then either copy that station's error or do the work. Two operations
' forward to Friend Shared cores so other code can call them without a service instance. Reference
' numbering relies on TryIncrementNextRef reading a maximum and writing it back, incremented, on
' the same connection.
Imports System.Data.SqlClient
Imports RenleTro.Data
Imports RenleTro.Data.SqlConnectionManager
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger
Imports RenleTro.Logger.AppLogger
Imports System.ServiceModel
Imports StringResources.StringTable
Imports ConnectionConfig.DataPathProvider

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
    Implements ICoreService

#Region "External Services"

    ''' <summary>
    ''' Declared Shared, so handlers attach to the class as a whole rather than to one service
    ''' instance.
    ''' </summary>
    Private Shared Event ClientStatusUpdated As ClientStatusUpdatedDelegate

#End Region

    ''' <summary>
    ''' Fills the response's observation log list for the given date range. A helper failure is
    ''' reported as DatabaseError, and an empty result as NoRecordsFound.
    ''' </summary>
    Public Function InternalObservationLog_GetByDate(ByVal AuthToken As String, BeginDte As DateTime, EndDte As DateTime) As CoreObservationLogResponse Implements ICoreService.InternalObservationLog_GetByDate
        Dim Timer As Stopwatch = Stopwatch.StartNew
        Dim CallerAddress As String = GetClientAddress()
        ' The UnknownError preset is what the caller receives if no later branch sets or clears
        ' the error.
        Dim Response As New CoreObservationLogResponse(ErrorCode.UnknownError, GetString(1466))
        Dim Station As StationMaster = Nothing
        Dim ReturnMessage As String = String.Empty

        ' The Using block disposes the connection on every path, including when a helper or event
        ' handler throws.
        Using conn As New SqlConnection(GetRenroVoConnectionString())
            If OpenConnection(conn, "") Then
                Station = FetchStation(conn, AuthToken)

                ' When FetchStation returns Nothing, no branch touches the response, so it goes
                ' back with its UnknownError preset.
                If Station Is Nothing Then
                ElseIf Station.IsError Then
                    Response.SetError(Station.ErrCode, Station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(Station, GetString(12230))

                    ' The list's count is checked right after this call, so success with zero rows
                    ' still ends as NoRecordsFound rather than success.
                    If Not GetObservationLogs(conn, BeginDte, EndDte, ReturnMessage, Response.ObservationLogList) Then
                        Response.SetError(ErrorCode.DatabaseError, GetString(12298))
                    ElseIf (Response.ObservationLogList.Count < 1) Then
                        Response.SetError(ErrorCode.NoRecordsFound, GetString(11790))
                    Else
                        Response.ClearError()
                    End If
                End If
            Else
                Response.SetError(ErrorCode.DatabaseError, GetString(7394))
            End If
        End Using
        ' The timing log sits outside the Using block, so it is written whatever the outcome,
        ' including a failed connection.
        Timer.Stop()
        LogMsg(LogLevel.Information, GetString(12400), CallerAddress, Timer.ElapsedMilliseconds.ToString)

        Return Response
    End Function

    ''' <summary>
    ''' Delegates to the shared core so that the same logic serves both the service contract and
    ''' Friend callers.
    ''' </summary>
    Public Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Return RenroVoCoreService.SetStationStatusCore(AuthToken, Status)
    End Function

    ''' <summary>
    ''' No database write happens here. Once the station is validated, the status is passed to
    ''' ClientStatusUpdate handlers. CurrentTime is stamped with local time on every path, including
    ''' the error paths.
    ''' </summary>
    Friend Shared Function SetStationStatusCore(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse
        Dim Timer As Stopwatch = Stopwatch.StartNew
        Dim CallerAddress As String = GetClientAddress()
        Dim Response As New CoreResponse(ErrorCode.UnknownError, GetString(1466))
        Dim Station As StationMaster
        Using conn As New SqlConnection(GetRenroVoConnectionString())
            If OpenConnection(conn, "") Then
                Station = FetchStation(conn, AuthToken)

                If Station Is Nothing Then
                ElseIf Station.IsError Then
                    Response.SetError(Station.ErrCode, Station.ErrMsg)
                Else
                    ' The error is cleared before the event is raised, so success does not depend
                    ' on what the handlers do. A handler exception would still escape this method.
                    Response.ClearError()
                    RaiseEvent ClientStatusUpdate(Station, Status)
                End If
            Else
                Response.SetError(ErrorCode.DatabaseError, GetString(3008))
            End If
        End Using

        Timer.Stop()
        Response.CurrentTime = DateTime.Now

        Return Response
    End Function

    ''' <summary>
    ''' Hands out the next reference number. For example, if the stored maximum is 41, the caller
    ''' receives 42. A value below 1 is treated as no record rather than as success.
    ''' </summary>
    Public Function NextRefResponse(ByVal AuthToken As String) As NextRefResponse Implements ICoreService.NextRefResponse
        Dim Timer As Stopwatch = Stopwatch.StartNew
        Dim CallerAddress As String = GetClientAddress()
        Dim Response As New NextRefResponse(ErrorCode.UnknownError, GetString(1466))
        Dim Station As StationMaster = Nothing

        Using conn As New SqlConnection(GetRenroVoConnectionString())
            If OpenConnection(conn, "") Then
                Station = FetchStation(conn, AuthToken)

                If Station Is Nothing Then
                ElseIf Station.IsError Then
                    Response.SetError(Station.ErrCode, Station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(Station, GetString(12494))

                    ' TryIncrementNextRef writes into Response.NextRefNbr even when its update
                    ' fails, but that path replaces success with DatabaseError.
                    If Not TryIncrementNextRef(conn, Response.NextRefNbr) Then
                        Response.SetError(ErrorCode.DatabaseError, GetString(12526))
                    ElseIf (Response.NextRefNbr < 1) Then
                        Response.SetError(ErrorCode.NoRecordsFound, GetString(12588))
                    Else
                        Response.ClearError()
                    End If
                End If
            Else
                Response.SetError(ErrorCode.DatabaseError, GetString(7394))
            End If
        End Using
        Timer.Stop()
        LogMsg(LogLevel.Information, GetString(12642), CallerAddress, Timer.ElapsedMilliseconds.ToString)

        Return Response
    End Function

    Public Function GetAntennaMaster(ByVal AuthToken As String, ByVal AntennaId As Integer) As AntennaMaster Implements ICoreService.GetAntennaMaster
        Return RenroVoCoreService.GetAntennaMasterCore(AuthToken, AntennaId)
    End Function

    ''' <summary>
    ''' Looks up one antenna by the authenticated station's name and the given id, and returns that
    ''' antenna object itself as the response.
    ''' </summary>
    Friend Shared Function GetAntennaMasterCore(ByVal AuthToken As String, ByVal AntennaId As Integer) As AntennaMaster
        LogMsg(LogLevel.Information, GetString(12698), AntennaId.ToString)
        Dim Timer As Stopwatch = Stopwatch.StartNew
        Dim CallerAddress As String = GetClientAddress()
        Dim Response As New AntennaMaster(ErrorCode.UnknownError, GetString(1466))
        Dim Master As StationMaster = Nothing
        Dim FoundOne As Boolean = False

        Using conn As New SqlConnection(GetRenroVoConnectionString())
            LogMsg(LogLevel.Information, GetString(12776))

            If OpenConnection(conn, "") Then
                LogMsg(LogLevel.Information, GetString(12866))
                Master = FetchStation(conn, AuthToken)

                ' Here a Nothing station likewise leaves the UnknownError preset in place.
                If Master Is Nothing Then
                ElseIf Master.IsError Then
                    Response.SetError(Master.ErrCode, Master.ErrMsg)
                Else
                    ' This replaces the whole response with the object from GetAntenna, or an
                    ' error when it finds none, so the UnknownError default no longer applies.
                    Response = If(GetAntenna(Master.Name, AntennaId), New AntennaMaster(ErrorCode.NoRecordsFound, GetString(13146)))

                    If Not Response.IsError Then
                        FoundOne = True
                    End If

                    LogMsg(LogLevel.Information, GetString(12954), Response.PortalName, FoundOne.ToString, Response.RFIDAntenna.ToString)

                    ' Any error on the antenna result, including the not-found placeholder, is
                    ' rewritten below as DatabaseError with the same message.
                    If Not Response.IsError Then
                        FoundOne = True
                        Response.ClearError()
                    Else
                        Response.SetError(ErrorCode.DatabaseError, GetString(13146))
                    End If
                End If
            Else
                Response.SetError(ErrorCode.DatabaseError, GetString(7394))
            End If
        End Using

        Timer.Stop()
        LogMsg(LogLevel.Information, GetString(13212), CallerAddress, Timer.ElapsedMilliseconds.ToString)

        Return Response
    End Function

#Region "Activity Queries"
    ''' <summary>
    ''' Station names the station whose tag reads are loaded, and it can differ from the
    ''' authenticated Caller. LoadTagReads' Boolean result and the list count together decide the
    ''' outcome.
    ''' </summary>
    Public Function GetStationActivity(ByVal AuthToken As String, Station As String) As RFIDTagReadInfoResponse Implements ICoreService.GetStationActivity
        Dim Timer As Stopwatch = Stopwatch.StartNew
        Dim CallerAddress As String = GetClientAddress()
        Dim Response As New RFIDTagReadInfoResponse(ErrorCode.UnknownError, GetString(1466))
        Dim Caller As StationMaster = Nothing
        Dim FoundOne As Boolean = False

        Using conn As New SqlConnection(GetRenroVoConnectionString())
            If OpenConnection(conn, "") Then
                Caller = FetchStation(conn, AuthToken)

                If Caller Is Nothing Then
                ElseIf Caller.IsError Then
                    Response.SetError(Caller.ErrCode, Caller.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(Caller, GetString(13262))

                    FoundOne = LoadTagReads(conn, Station, Response.RFIDTagReadInfoList)
                    ' Count and result are logged before they are classified, so the log also
                    ' shows failed or empty loads.
                    LogMsg(LogLevel.Information, GetString(13314), Response.RFIDTagReadInfoList.Count.ToString, FoundOne.ToString)

                    If Not FoundOne Then ' we didn't find it
                        Response.SetError(ErrorCode.DatabaseError, GetString(13474))
                    ElseIf (Response.RFIDTagReadInfoList.Count < 1) Then
                        Response.SetError(ErrorCode.NoRecordsFound, GetString(13552))
                    Else
                        Response.ClearError()
                    End If
                End If
            Else
                Response.SetError(ErrorCode.DatabaseError, GetString(7394))
            End If
        End Using
        Timer.Stop()
        LogMsg(LogLevel.Information, GetString(13610), CallerAddress, Timer.ElapsedMilliseconds.ToString)

        Return Response
    End Function

#End Region
#Region "Helper Procedures"

    ''' <summary>
    ''' Reads the current maximum with a scalar query and sets NextRefNbr to that maximum plus one.
    ''' If the query returns no row, it uses 0 and runs the command meant for the first value;
    ''' otherwise it runs the update command. Both commands take NextRefNbr as a parameter.
    ''' </summary>
    Private Function TryIncrementNextRef(ByVal conn As SqlConnection, ByRef NextRefNbr As Integer) As Boolean
        Dim Result As Boolean = False
        Dim MaxRef As Object = Nothing

        Try
            Dim MaxVal As Integer

            Using cmd As SqlCommand = conn.CreateCommand
                cmd.CommandText = GetString(13676)
                MaxRef = cmd.ExecuteScalar()

                ' ExecuteScalar returns Nothing only when no row comes back. A NULL column arrives
                ' as DBNull, and CInt then throws into the Catch below.
                If MaxRef IsNot Nothing Then
                    LogMsg(LogLevel.Information, GetString(13762), MaxRef.ToString, cmd.CommandText)
                    MaxVal = CInt(MaxRef)
                Else
                    MaxVal = 0
                End If

                ' The ByRef output is set before the write runs. For example, a maximum of 41
                ' makes the caller see 42 even if the update then fails.
                NextRefNbr = MaxVal + 1
            End Using

            Using update As SqlCommand = conn.CreateCommand
                ' Decided from MaxRef rather than MaxVal, so an existing row holding 0 still gets
                ' the update command.
                If MaxRef Is Nothing Then
                    update.CommandText = GetString(13886)
                    LogMsg(LogLevel.Information, GetString(14034), update.CommandText)
                Else
                    update.CommandText = GetString(14142)
                    LogMsg(LogLevel.Information, GetString(13762), NextRefNbr.ToString, update.CommandText)
                End If

                update.Parameters.AddWithValue(GetString(14270), NextRefNbr)
                ' Succeeds only when exactly one row is affected; zero or several rows both count
                ' as failure.
                Result = update.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            ' Any exception from either command or from the cast yields False, and only the
            ' exception message is logged.
            Result = False
            LogMsg(LogLevel.Error, GetString(14302), ex.Message)
        End Try

        Return Result
    End Function

#End Region


End Class
End Namespace
