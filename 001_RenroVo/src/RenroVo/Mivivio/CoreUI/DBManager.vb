' Wraps each station and antenna operation on the core service in a shared method. Each method
' opens a fresh CoreUIClient for the endpoint named in App.Configuration, makes one call and
' closes the client. All clients share one InstanceContext, so callbacks from the service reach a
' single CoreUICallbackHandler. On an exception the client is aborted and the error is logged at
' debug level instead of rethrown, so callers see False, an empty list or Nothing rather than an
' exception.
Imports RenleTro.RenroVo.Mivivio.Core
Imports System.ServiceModel
Imports RenleTro.Logger


Namespace RenroVo.Mivivio.CoreUI
Public Class DBManager

    Private Shared instanceContext As New InstanceContext(New CoreUICallbackHandler())

    Public Shared Function GetStationList() As List(Of StationMaster)

        Dim StationList As New List(Of StationMaster)
        ' Declared outside the Try so the Catch can abort a client created before the failure; it
        ' stays Nothing if the constructor itself threw.
        Dim cuic As CoreUIClient = Nothing

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            StationList = cuic.GetStationList()

            ' Close shuts the channel down gracefully and can itself throw, for example on a
            ' faulted channel; that exception lands in the Catch below.
            cuic.Close()

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Debug, "GetStationList Station List For UI Error: ", ex)
            ' Abort tears the channel down without the graceful handshake, so it does not throw
            ' again inside the handler.
            If cuic IsNot Nothing Then cuic.Abort()
            ' Failure is reported as Nothing, not an empty list, so callers must check for Nothing
            ' before iterating; this also discards a list already received if only Close failed.
            StationList = Nothing

        End Try

        Return StationList

    End Function


    Public Shared Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean

        Dim cuic As CoreUIClient = Nothing
        Dim ret As Boolean = False

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            ret = cuic.UpdateStation(StnMaster)

            ' If Close throws after the service call returned True, ret keeps True even though the
            ' Catch runs, so the result reflects the call, not the cleanup.
            cuic.Close()


        Catch ex As Exception

            If cuic IsNot Nothing Then cuic.Abort()
            AppLogger.LogMsg(LogLevel.Debug, "UpdateStation Error: ", ex)

        End Try

        Return ret

    End Function


    Private Shared Function InsertStation(ByVal StnMaster As StationMaster) As Boolean

        Dim ret As Boolean = False
        Dim cuic As CoreUIClient = Nothing

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            ret = cuic.InsertStation(StnMaster)

            cuic.Close()

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Debug, "InsertStationError: ", ex)
            If cuic IsNot Nothing Then cuic.Abort()

        End Try

        Return ret

    End Function

    Public Shared Function DeleteStation(ByVal StationName As String) As Boolean

        Dim cuic As CoreUIClient = Nothing
        Dim ret As Boolean = False

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            ' The station to delete is identified by its name.
            ret = cuic.DeleteStation(StationName)

            cuic.Close()

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Debug, "DeleteStation Error: ", ex)
            If cuic IsNot Nothing Then cuic.Abort()

        End Try

        Return ret

    End Function


    ''' <summary>
    ''' Passes StnMaster to the private InsertStation and returns its result.
    ''' </summary>
    Public Shared Function AddStation(ByVal StnMaster As StationMaster, ByVal SeqNum As Integer) As Boolean

        Return InsertStation(StnMaster)

    End Function


    Public Shared Function GetAntennaMasterList(ByVal StnName As String) As List(Of AntennaMaster)

        ' Starts as an empty list, so a failure before the service answers returns an empty list
        ' rather than Nothing, unlike GetStationList.
        Dim AntList As New List(Of AntennaMaster)
        Dim cuic As CoreUIClient = Nothing

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            AntList = cuic.GetAntennaMasterList(StnName)

            cuic.Close()

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Debug, "GetAntennaMasterList Antenna Master List Error: ", ex)
            If cuic IsNot Nothing Then cuic.Abort()

        End Try

        Return AntList

    End Function

    Public Shared Function UpdateAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean

        Dim cuic As CoreUIClient = Nothing
        Dim ret As Boolean = False

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            ret = cuic.UpdateAntennaMaster(AntMstr)

            cuic.Close()


        Catch ex As Exception

            If cuic IsNot Nothing Then cuic.Abort()
            AppLogger.LogMsg(LogLevel.Debug, "UpdateStation Error: ", ex)

        End Try

        Return ret

    End Function


    Public Shared Function InsertAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean

        Dim ret As Boolean = False
        Dim cuic As CoreUIClient = Nothing

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            ret = cuic.InsertAntennaMaster(AntMstr)

            cuic.Close()

        Catch ex As Exception

            If cuic IsNot Nothing Then cuic.Abort()
            AppLogger.LogMsg(LogLevel.Debug, "UpdateStation Error: ", ex)

        End Try

        Return ret

    End Function

    Public Shared Function DeleteAntennaMaster(ByVal StnName As String, ByVal AntId As Integer) As Boolean

        Dim cuic As CoreUIClient = Nothing
        Dim ret As Boolean = False

        Try

            cuic = New CoreUIClient(instanceContext, App.Configuration.CoreEndpointName)
            ' The antenna to delete is identified by the station name together with its id.
            ret = cuic.DeleteAntennaMaster(StnName, AntId)

            cuic.Close()

        Catch ex As Exception

            AppLogger.LogMsg(LogLevel.Debug, "InsertStationError: ", ex)
            If cuic IsNot Nothing Then cuic.Abort()

        End Try

        Return ret

    End Function

End Class
End Namespace
