' Builds the machine-wide data folder path and the two SQL Server connection strings the program
' uses. The folder path is computed once and cached, and AppConfig's provider keeps its JSON file
' there. Both public connection-string functions read the shared App.Configuration and pass its
' values to one private builder, so both strings get the same application name and timeout rules.
Imports System.IO
Namespace ConnectionConfig
Friend Module DataPathProvider
    ''' <summary>
    ''' Targeted at windows servers: %commonapplicationdata%\CompanyName\ProductName
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetAppDataFolder() As String
        ' Static keeps the computed path across calls, so the environment and assembly info are
        ' read only on the first call.
        Static appDataFolder As String = Nothing
        If appDataFolder Is Nothing Then
            appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' Trim strips invalid path characters only from the ends of the names, giving
            ' CommonApplicationData\CompanyName\ProductName.
            appDataFolder = Path.Combine(appDataFolder, My.Application.Info.CompanyName.Trim(Path.GetInvalidPathChars))
            appDataFolder = Path.Combine(appDataFolder, My.Application.Info.ProductName.Trim(Path.GetInvalidPathChars))
        End If
        Return appDataFolder
    End Function

    Friend Function GetRenroVoConnectionString() As String
        ' Reading App.Configuration runs App's shared constructor first, which loads the config
        ' file.
        Return GetSQLConnString(RenroVo.Mivivio.Core.App.Configuration.SQLRenroVoDataSource,
                                RenroVo.Mivivio.Core.App.Configuration.SQLRenroVoInitialCatalog,
                                 RenroVo.Mivivio.Core.App.Configuration.SQLRenroVoIntegratedSecurity,
                                 RenroVo.Mivivio.Core.App.Configuration.SQLRenroVoUser,
                                 RenroVo.Mivivio.Core.App.Configuration.SQLRenroVoPassword)

    End Function

    Friend Function GetCustomerConnectionString() As String
        Return GetSQLConnString(RenroVo.Mivivio.Core.App.Configuration.SQLCustomerDataSource,
                                RenroVo.Mivivio.Core.App.Configuration.SQLCustomerInitialCatalog,
                                 RenroVo.Mivivio.Core.App.Configuration.SQLCustomerIntegratedSecurity,
                                 RenroVo.Mivivio.Core.App.Configuration.SQLCustomerUser,
                                 RenroVo.Mivivio.Core.App.Configuration.SQLCustomerPassword)
    End Function

    Private Function GetSQLConnString(ds As String, ic As String, integrated As Boolean, usr As String, pwd As String) As String
        Dim cb As New SqlClient.SqlConnectionStringBuilder
        cb.ApplicationName = My.Application.Info.ProductName
        cb.ConnectTimeout = 5
        cb.DataSource = ds
        cb.InitialCatalog = ic
        ' With integrated security on, usr and pwd are ignored and no credentials go into the
        ' string.
        If integrated Then
            cb.IntegratedSecurity = True
        Else
            cb.IntegratedSecurity = False
            cb.UserID = usr
            cb.Password = pwd
        End If
        Return cb.ConnectionString
    End Function

End Module
End Namespace
