' Holds the program's single shared AppConfig and loads it when the class is first touched. If
' loading fails, the file is renamed aside and defaults are loaded instead.
Imports System.IO

Imports Westwind.Utilities.Configuration
Imports RenroVo.Mivivio.Core.AppConfig
Imports RenleTro.Logger
Namespace RenroVo.Mivivio.Core

Public Class App

    Public Shared Configuration As AppConfig

    Shared Sub New()
        ' With a debugger attached nothing is loaded and Configuration stays Nothing.
        If System.Diagnostics.Debugger.IsAttached Then
        Else
            Configuration = New AppConfig()
            Try
                Configuration.Initialize()
            Catch ex As Exception
                ' The cast matches the provider type AppConfig.OnCreateDefaultProvider creates;
                ' the renamed file stays in the same folder as AppConfig_broken_ plus a
                ' yyMMddhhmmss timestamp.
                Dim configFileName = CType(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
                Dim newConfigFileName = Path.Combine(
                    Path.GetDirectoryName(configFileName),
                    $"{NameOf(AppConfig)}_broken_{Now.ToString("yyMMddhhmmss")}.json")
                File.Move(configFileName, newConfigFileName)
                Configuration = New AppConfig()
                Configuration.Initialize()
                AppLogger.LogMsgUncond(LogLevel.Info, "Existing configuration failed, reloading defaults. Broken config moved to {0}.", newConfigFileName, ex)
            End Try

        End If
    End Sub

End Class
End Namespace
