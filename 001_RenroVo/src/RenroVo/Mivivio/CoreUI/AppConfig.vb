Imports AppDataPaths
Imports Westwind.Utilities.Configuration

Namespace RenroVo.Mivivio.CoreUI
  ''' <summary>
  ''' These are the client's persisted settings. Each property is backed by a private field whose
  ''' default comes from the matching constant above.
  ''' </summary>
  Public Class AppConfig
    Inherits  AppConfiguration
    
    Friend Const CoreUINamespace        As String = "RenroVo.Mivivio.CoreUI"
    Private Const g_DefaultPathTV      As String = "C:\Mellelio\TightVNC\tvnviewer.exe"
    Private Const g_DefaultStationSort As String = ""
    ''' <summary>
    ''' Rectangle is a structure, and Visual Basic allows no Const of a structure type, so this
    ''' default is a ReadOnly field. The window bounds default to a rectangle of zero position and
    ''' size.
    ''' </summary>
    Private ReadOnly g_DefaultForm         As Drawing.Rectangle = New Drawing.Rectangle(0,0,0,0)
    Private Const g_DefaultWindowState As FormWindowState = Windows.Forms.FormWindowState.Normal
    Private Const g_DefaultKeepWindowOnTop As Boolean    = False 
    Private Const g_DefaultMinimizeToSysTray As Boolean = False
    Private Const g_DefaultCoreEndpointName As String = "netPipe_CoreUI"
    Private Const g_DefaultServiceNameHost As String  = "RenroVo-Mivivio"
    Private Const g_DefaultSQLRenroVoDataSource As String     = "sqlhost01.example\SQLEXPRESS2017"
    Private Const g_DefaultSQLRenroVoInitialCatalog As String = "RenroVo_Mivivio"
    ''' <summary>
    ''' With integrated security on, SQL Server takes the Windows identity and ignores the user and
    ''' password, so the empty defaults below are not needed.
    ''' </summary>
    Private Const g_DefaultSQLRenroVoIntegratedSecurity As Boolean = True
    Private Const g_DefaultSQLRenroVoUser As String          = ""
    Private Const g_DefaultSQLRenroVoPassword As String      = ""
    Private Const g_DefaultSQLCustomerDataSource As String     = "sqlhost01.example\SQLEXPRESS2017"
    Private Const g_DefaultSQLCustomerInitialCatalog As String = "RenroVo_Mivivio"
    ''' <summary>
    ''' The customer connection defaults to the same server and catalog as the RenroVo
    ''' connection, as separate values so each can be changed alone.
    ''' </summary>
    Private Const g_DefaultSQLCustomerIntegratedSecurity As Boolean = True
    Private Const g_DefaultSQLCustomerUser As String          = ""
    Private Const g_DefaultSQLCustomerPassword As String      = ""
    
    Private g_PathToTVNC    As String
    Private g_StationSort   As String
    Private g_bounds        As Drawing.Rectangle
    Private g_windowstate   As FormWindowState
    Private g_KeepOnTop     As Boolean
    Private g_MinimizeSysTray As Boolean
    Private g_CoreEndpointName As String
    Private g_ServiceNameHost As String
    Private g_SQLRenroVoDataSource      As String
    Private g_SQLRenroVoInitialCatalog  As String
    Private g_SQLRenroVoIntegratedSecurity As Boolean
    Private g_SQLRenroVoUser            As String
    Private g_SQLRenroVoPassword        As String
    Private g_SQLCustomerDataSource         As String
    Private g_SQLCustomerInitialCatalog     As String
    Private g_SQLCustomerIntegratedSecurity As Boolean
    Private g_SQLCustomerUser               As String
    Private g_SQLCustomerPassword           As String
    
    
    Public Property PathToTVNC As String
    Get
        Return g_PathToTVNC
    End Get
    Set 
        g_PathToTVNC = value
    End Set
    End Property

    Public Property StationViewOrder As String
    Get
        Return g_StationSort
    End Get
    Set 
        g_StationSort = Value  
    End Set
    End Property

    Public Property Bounds As Drawing.Rectangle
    Get
        Return g_bounds
    End Get
    Set 
        g_bounds = value
    End Set
    End Property
    
    Public Property WindowState As FormWindowState 
    Get
        Return g_windowstate
    End Get
    Set
        g_windowstate = Value
    End Set
    End Property

Public Property KeepWindowOnTop As Boolean 
    Get
        Return g_KeepOnTop
    End Get
    Set 
        g_KeepOnTop = Value
    End Set
    End Property

    Public Property MinimizeToSysTray As Boolean 
    Get
        Return g_MinimizeSysTray
    End Get
    Set 
        g_MinimizeSysTray = Value
    End Set
    End Property

    Public Property CoreEndpointName As String
    Get
        Return g_CoreEndpointName
    End Get
    Set
        g_CoreEndpointName = value
    End Set
    End Property

    Public Property ServiceNameHost As String
    Get
        Return g_ServiceNameHost
    End Get
    Set 
        g_ServiceNameHost = value    
    End Set
    End Property
    
    Public Property SQLRenroVoDataSource As String
    Get
        Return g_SQLRenroVoDataSource
    End Get
    Set 
        g_SQLRenroVoDataSource = value
    End Set
    End Property
    
    Public Property SQLRenroVoInitialCatalog As String
    Get
        Return g_SQLRenroVoInitialCatalog
    End Get
    Set 
        g_SQLRenroVoInitialCatalog = value
    End Set
    End Property
    
    Public Property SQLRenroVoIntegratedSecurity As Boolean
    Get
        Return g_SQLRenroVoIntegratedSecurity
    End Get
    Set 
        g_SQLRenroVoIntegratedSecurity = value
    End Set
    End Property
    
    Public Property SQLRenroVoUser As String
    Get
        Return g_SQLRenroVoUser
    End Get
    Set 
        g_SQLRenroVoUser = value
    End Set
    End Property
    
    Public Property SQLRenroVoPassword As String
    Get
        Return g_SQLRenroVoPassword
    End Get
    Set 
        g_SQLRenroVoPassword = value
    End Set
    End Property
    
    Public Property SQLCustomerDataSource As String
    Get
        Return g_SQLCustomerDataSource
    End Get
    Set 
        g_SQLCustomerDataSource = value
    End Set
    End Property
    
    Public Property SQLCustomerInitialCatalog As String
    Get
        Return g_SQLCustomerInitialCatalog
    End Get
    Set 
        g_SQLCustomerInitialCatalog = value
    End Set
    End Property
    
    Public Property SQLCustomerIntegratedSecurity As Boolean
    Get
        Return g_SQLCustomerIntegratedSecurity
    End Get
    Set 
        g_SQLCustomerIntegratedSecurity = value
    End Set
    End Property
    
    Public Property SQLCustomerUser As String
    Get
        Return g_SQLCustomerUser
    End Get
    Set 
        g_SQLCustomerUser = value
    End Set
    End Property
    
    Public Property SQLCustomerPassword As String
    Get
        Return g_SQLCustomerPassword
    End Get
    Set 
        g_SQLCustomerPassword = value
    End Set
    End Property
    
    ''' <summary>
    ''' This overwrites all eighteen settings at once, including any already loaded, so calling it
    ''' after a load drops the user's values from memory.
    ''' </summary>
    Public Sub SetDefaults()
        If True Then
            PathToTVNC = g_DefaultPathTV
            StationViewOrder  = g_DefaultStationSort
            Bounds = g_DefaultForm
            WindowState = g_DefaultWindowState
            KeepWindowOnTop = g_DefaultKeepWindowOnTop
            MinimizeToSysTray = g_DefaultMinimizeToSysTray
            CoreEndpointName = g_DefaultCoreEndpointName
            ServiceNameHost = g_DefaultServiceNameHost
            SQLRenroVoDataSource = g_DefaultSQLRenroVoDataSource 
            SQLRenroVoInitialCatalog = g_DefaultSQLRenroVoInitialCatalog
            SQLRenroVoIntegratedSecurity = g_DefaultSQLRenroVoIntegratedSecurity
            SQLRenroVoUser = g_DefaultSQLRenroVoUser
            SQLRenroVoPassword = g_DefaultSQLRenroVoPassword
            SQLCustomerDataSource = g_DefaultSQLCustomerDataSource 
            SQLCustomerInitialCatalog = g_DefaultSQLCustomerInitialCatalog
            SQLCustomerIntegratedSecurity = g_DefaultSQLCustomerIntegratedSecurity
            SQLCustomerUser = g_DefaultSQLCustomerUser
            SQLCustomerPassword = g_DefaultSQLCustomerPassword
        End If
    End Sub
    
    ''' <summary>
    ''' Filling every field before anything else runs means no String setting starts as Nothing, and
    ''' any setting the file lacks keeps its default.
    ''' </summary>
    Public Sub New()
        SetDefaults()
    End Sub
    
    ''' <summary>
    ''' The base class calls this to get the store for its settings. It points that store at
    ''' config.xml in the user's application-data folder, under the given section name.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider (sectionName As String, ConfigData As Object ) As IConfigurationProvider
        ' Create the folder first: writing config.xml into a folder that does not exist would
        ' throw.
        If Not IO.Directory.Exists(AppDataLocator.GetAppDataPath()) Then
            IO.Directory.CreateDirectory(AppDataLocator.GetAppDataPath())
        End If
        
        ' The type argument must be this class so the XML is read back into AppConfig and its
        ' properties.
        Dim provider As New ConfigurationFileConfigurationProvider(Of AppConfig)
        provider.ConfigurationSection = sectionName
        provider.ConfigurationFile = System.IO.Path.Combine(AppDataLocator.GetAppDataPath(),"config.xml")
        provider.EncryptionKey = "::::::::::"  ' to encrypt data file
        
        provider.PropertiesToEncrypt = ""
        
        Return provider
    End Function

  End Class
End Namespace
