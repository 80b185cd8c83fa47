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

    ''' <summary>
    ''' Builds CommonApplicationData\Company\Product once per process and caches it in the Static
    ''' local. Invalid path characters are trimmed from the ends of each name only.
    ''' </summary>
    Friend Function GetAppDataPath() As String

        Static m_logBasePath As String = Nothing

        If m_logBasePath Is Nothing Then

            m_logBasePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            m_logBasePath = IO.Path.Combine(m_logBasePath, My.Application.Info.CompanyName.Trim(Path.GetInvalidPathChars))
            m_logBasePath = IO.Path.Combine(m_logBasePath, My.Application.Info.ProductName.Trim(Path.GetInvalidPathChars))

        End If

        Return m_logBasePath

    End Function

End Module
End Namespace
