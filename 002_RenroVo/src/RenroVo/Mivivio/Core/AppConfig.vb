' Defines the program's settings object, stored as JSON through the Westwind AppConfiguration base
' class: two purge periods, a verbose-logging switch and two sets of SQL Server connection
' settings. The constructor fills every property from the constants below. Initialize, called by
' App, then gets its provider from OnCreateDefaultProvider and loads the file values over them.
' DataPathProvider turns the SQL properties into connection strings, and its folder helper also
' decides where the file lives.
Imports Westwind.Utilities.Configuration
Imports System.IO
Imports ConnectionConfig


Namespace RenroVo.Mivivio.Core

''' <summary>
''' Configuration objects for RenroVo, based on the Westwind AppConfiguration class.
''' 
''' Note that Application-wide settings are stored in the application-wide shared directory. See GetAppDataFolder for further info.
'''
''' Note that some parameters are explicitly set here - these can be changed within the Config file, located in the shared application data folder.
''' </summary>
Public Class AppConfig
    Inherits AppConfiguration

    Friend Const CoreNamespace As String = "RenroVo.Mivivio.Core"

    ''' <summary>
    ''' These defaults are applied by SetDefaults, and the two purge periods are whole days, so 180
    ''' covers roughly six months.
    ''' </summary>
    Private Const VERBOSE_DEFAULT As Boolean = False
    Private Const PORTALPURGE_DEFAULT As Integer = 180
    Private Const OBSLOGPURGE_DEFAULT As Integer = 180

    ''' <summary>
    ''' The RenroVo and Customer defaults name the same server and catalog with integrated security,
    ''' so both connection strings match until the config file sets them apart.
    ''' </summary>
    Private Const SQLGTDATASOURCE_DEFAULT As String = "SQLHOST01\SQLEXPRESS2017"
    Private Const SQLGTINITIALCATALOG_DEFAULT As String = "RenroVo_Mivivio"
    Private Const SQLGTINTEGRATEDSECURITY_DEFAULT As Boolean = True
    Private Const SQLGTUSER_DEFAULT As String = ""
    Private Const SQLGTPASSWORD_DEFAULT As String = ""

    Private Const SQLCustDATASOURCE_DEFAULT As String = "SQLHOST01\SQLEXPRESS2017"
    Private Const SQLCustINITIALCATALOG_DEFAULT As String = "RenroVo_Mivivio"
    Private Const SQLCustINTEGRATEDSECURITY_DEFAULT As Boolean = True
    Private Const SQLCustUSER_DEFAULT As String = ""
    Private Const SQLCustPASSWORD_DEFAULT As String = ""

    ''' <summary>
    ''' Each setting has a private backing field behind a public property, and the public read-write
    ''' properties are what the base class serializes to and from the file.
    ''' </summary>
    Private _verboseLoggingEnabled As Boolean

    Private _portalObservationsPurgeDays As Integer
    Private _observationLogPurgeDays As Integer

    Public Property VerboseLoggingEnabled As Boolean
        Get
            Return _verboseLoggingEnabled
        End Get
        Set(value As Boolean)
            _verboseLoggingEnabled = value
        End Set
    End Property

    Public Property PortalObservationsPurgeDays As Integer
        Get
            Return _portalObservationsPurgeDays
        End Get
        Set(value As Integer)
            _portalObservationsPurgeDays = value
        End Set
    End Property

    Public Property ObservationLogPurgeDays As Integer
        Get
            Return _observationLogPurgeDays
        End Get
        Set(value As Integer)
            _observationLogPurgeDays = value
        End Set
    End Property

    ''' <summary>
    ''' When SQLRenroVoIntegratedSecurity is true, GetSQLConnString does not use SQLRenroVoUser or
    ''' SQLRenroVoPassword.
    ''' </summary>
    Private _SQLRenroVoDataSource As String
    Public Property SQLRenroVoDataSource As String
        Get
            Return _SQLRenroVoDataSource
        End Get
        Set(value As String)
            _SQLRenroVoDataSource = value
        End Set
    End Property
    Private _SQLRenroVoInitialCatalog As String
    Public Property SQLRenroVoInitialCatalog As String
        Get
            Return _SQLRenroVoInitialCatalog
        End Get
        Set(value As String)
            _SQLRenroVoInitialCatalog = value
        End Set
    End Property
    Private _SQLRenroVoIntegratedSecurity As Boolean
    Public Property SQLRenroVoIntegratedSecurity As Boolean
        Get
            Return _SQLRenroVoIntegratedSecurity
        End Get
        Set(value As Boolean)
            _SQLRenroVoIntegratedSecurity = value
        End Set
    End Property
    Private _SQLRenroVoUser As String
    Public Property SQLRenroVoUser As String
        Get
            Return _SQLRenroVoUser
        End Get
        Set(value As String)
            _SQLRenroVoUser = value
        End Set
    End Property
    Private _SQLRenroVoPassword As String
    Public Property SQLRenroVoPassword As String
        Get
            Return _SQLRenroVoPassword
        End Get
        Set(value As String)
            _SQLRenroVoPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The Customer settings mirror the RenroVo block and feed GetCustomerConnectionString the same
    ''' way.
    ''' </summary>
    Private _SQLCustomerDataSource As String
    Public Property SQLCustomerDataSource As String
        Get
            Return _SQLCustomerDataSource
        End Get
        Set(value As String)
            _SQLCustomerDataSource = value
        End Set
    End Property
    Private _SQLCustomerInitialCatalog As String
    Public Property SQLCustomerInitialCatalog As String
        Get
            Return _SQLCustomerInitialCatalog
        End Get
        Set(value As String)
            _SQLCustomerInitialCatalog = value
        End Set
    End Property
    Private _SQLCustomerIntegratedSecurity As Boolean
    Public Property SQLCustomerIntegratedSecurity As Boolean
        Get
            Return _SQLCustomerIntegratedSecurity
        End Get
        Set(value As Boolean)
            _SQLCustomerIntegratedSecurity = value
        End Set
    End Property
    Private _SQLCustomerUser As String
    Public Property SQLCustomerUser As String
        Get
            Return _SQLCustomerUser
        End Get
        Set(value As String)
            _SQLCustomerUser = value
        End Set
    End Property
    Private _SQLCustomerPassword As String
    Public Property SQLCustomerPassword As String
        Get
            Return _SQLCustomerPassword
        End Get
        Set(value As String)
            _SQLCustomerPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Intentionally left public so the service/UI can call this to revert back to original.
    ''' </summary>
    Public Sub SetDefaults()
        ' Overwrites every setting with its constant, including the SQL credentials, so any values
        ' loaded from the file are replaced in memory until they are read again.
        PortalObservationsPurgeDays = PORTALPURGE_DEFAULT
        ObservationLogPurgeDays = OBSLOGPURGE_DEFAULT
        SQLRenroVoDataSource = SQLGTDATASOURCE_DEFAULT
        SQLRenroVoInitialCatalog = SQLGTINITIALCATALOG_DEFAULT
        SQLRenroVoIntegratedSecurity = SQLGTINTEGRATEDSECURITY_DEFAULT
        SQLRenroVoUser = SQLGTUSER_DEFAULT
        SQLRenroVoPassword = SQLGTPASSWORD_DEFAULT

        SQLCustomerDataSource = SQLCustDATASOURCE_DEFAULT
        SQLCustomerInitialCatalog = SQLCustINITIALCATALOG_DEFAULT
        SQLCustomerIntegratedSecurity = SQLCustINTEGRATEDSECURITY_DEFAULT
        SQLCustomerUser = SQLCustUSER_DEFAULT
        SQLCustomerPassword = SQLCustPASSWORD_DEFAULT

        VerboseLoggingEnabled = VERBOSE_DEFAULT
    End Sub

    ''' <summary>
    ''' Every instance starts from the defaults, including the fresh one App builds after moving a
    ''' broken file aside.
    ''' </summary>
    Public Sub New()
        SetDefaults()
    End Sub

    ''' <summary>
    ''' The base class calls this when Initialize gets no provider, and it decides where and how
    ''' settings are stored.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, ByVal configData As Object) As IConfigurationProvider
        ' The folder must exist before the provider reads or writes the file, and CreateDirectory
        ' also makes any missing parent levels.
        If Not Directory.Exists(GetAppDataFolder()) Then
            Directory.CreateDirectory(GetAppDataFolder())
        End If

        Dim provider As New ConfigurationFileConfigurationProvider(Of AppConfig)()
        ' sectionName comes from the base class and is passed through unchanged.
        provider.ConfigurationSection = sectionName

        ' The file sits at CommonApplicationData\CompanyName\ProductName\config.json, the same
        ' path App renames when loading fails.
        provider.ConfigurationFile = Path.Combine(GetAppDataFolder(), "config.json")
        ' The key applies only to the properties listed in PropertiesToEncrypt.
        provider.EncryptionKey = "LO,9393; LOUD0"
        provider.PropertiesToEncrypt = ""  ' comma delimited property list

        Return provider
    End Function
End Class
End Namespace
