Imports System.IO
Imports Westwind.Utilities.Configuration
Imports Westwind.Utilities
Imports RenleTro.Logger

Namespace RenroVo.Mivivio.CoreUI
Public Class App

    Public Shared Configuration As AppConfig

    ''' <summary>
    ''' Runs once, before the first use of Configuration, including the endpoint lookups in
    ''' DBManager.
    ''' </summary>
    Shared Sub New()

        Configuration = New AppConfig

        Try
            Configuration.Initialize(Nothing, Nothing, Nothing)
        Catch ex As Exception
            ' if we fail to load the file due to some configuration schema
            ' change create a new default object, and rename the file

            ' find the name and path of the config file
            Dim configFile As String = DirectCast(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile

            ' Move the old config file and retry
            Dim cfgRenamed As String = Path.Combine(Path.GetDirectoryName(configFile), String.Format("{0}.OLD.{1}", Path.GetFileNameWithoutExtension(configFile), Now.ToString("ddMMMyy_HHmmss")))
            ' The old file is moved aside so the second Initialize starts from defaults. The
            ' renamed file drops its extension. Errors from the move or the retry are not caught.
            IO.File.Move(configFile, cfgRenamed)
            Configuration = New AppConfig
            Configuration.Initialize(Nothing, Nothing, Nothing)
            AppLogger.LogMsgUncond(LogLevel.Debug, "New CoreUI Configuration is loaded with defaults. Old Configuration encountered with old version, renamed to : ", ex)
        End Try

    End Sub

End Class
End Namespace
