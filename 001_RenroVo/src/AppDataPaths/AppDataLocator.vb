' Returns the machine-wide data folder for the program: the common application data directory
' joined with the assembly's company name and then its product name.
Imports System.IO
Imports RenleTro.Logger
Imports System.Security
Imports System.ServiceProcess
Imports System.Management
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Net.NetworkInformation

Namespace AppDataPaths
Friend Module AppDataLocator

    Friend Function GetAppDataPath() As String

        ' Static keeps the value across calls, so the path is built on the first call only and
        ' reused afterwards.
        Static appDataPath As String = Nothing

        If appDataPath Is Nothing Then

            appDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            appDataPath = IO.Path.Combine(appDataPath, My.Application.Info.CompanyName.Trim(Path.GetInvalidPathChars))
            appDataPath = IO.Path.Combine(appDataPath, My.Application.Info.ProductName.Trim(Path.GetInvalidPathChars))

        End If

        Return appDataPath

    End Function

End Module
End Namespace
