' Keeps RFID tag observations, and pallets with their bundles, in a local SQL Server Compact file
' until an uploader takes them out. Reader threads store rows with AddObservationToLog or
' AddPalletBundles. A consumer waits on ObservationsAvailableHandle, reads one record with
' TryGetObservation or TryGetPalletBundles, and deletes it with RemoveObservation or RemovePallet.
' The private ObservationQueue and PalletQueue counts track the row counts and set or reset a
' ManualResetEvent on every change. OpenStore must run first: it creates the file and tables when
' missing, adds any absent table, and seeds both counts from the rows found.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports RenleTro.Data
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal.TDS

Namespace TagObservationStorage

    ''' <summary>
    ''' Owns one connection manager and two cached counts. Calls that change rows take m_QueueLock;
    ''' the read calls and the count properties do not.
    ''' </summary>
    Friend Class TagObservationStore

        ''' <summary>
        ''' Written to the .ver file beside the database when OpenStore creates a new database file.
        ''' </summary>
        Private Const LATEST_VERSION As String = "1.0"
        Private Const VERSION_PROPERTY As String = "DBVersion"
        ''' <summary>
        ''' Joined onto the folder given to New; the .ver file and the connection string are both
        ''' derived from the resulting path.
        ''' </summary>
        Private Const DB_FILENAME As String = "TagObservationStore.sdf"

        ''' <summary>
        ''' One row per tag read. IdentKey is the identity value that ReadObservation hands back and
        ''' DeleteObservation deletes by. Each column width matches the length InsertTagObservation
        ''' passes to AsValueString, e.g. 60 for TagEPC, 18 for Portal and 5 for ObsType.
        ''' </summary>
        Private Const TABLE_TAG_OBSERVATIONS As String =
            "CREATE TABLE TagObservationLog (" &
                " Timestamp datetime NOT NULL," &
                " TagEPC nvarchar(60) NOT NULL," &
                " TagTID nvarchar(60) NULL, " &
                " Type nvarchar(50) NULL," &
                " Status nvarchar(50) NULL," &
                " Portal nvarchar(18) NULL, " &
                " StationName nvarchar(20) NOT NULL," &
                " Antenna int NOT NULL," &
                " ObsType nvarchar(5) NOT NULL," &
                " ErrorCode int NULL," &
                " Code1 nvarchar(30) NULL," &
                " PalletEPC nvarchar(60) NULL, " &
                " IdentKey int IDENTITY(1,1) PRIMARY KEY" &
            " )"

        ' We detect a pallet observation and insert and use the identity value as the PalletId for the bundle records

        Private Const TABLE_PALLET_LOG As String =
            "CREATE TABLE PalletLog ( " &
                 " Timestamp datetime NOT NULL," &
                 " Type nvarchar(50) NULL," &
                 " Status nvarchar(50) NULL," &
                 " TagEPC nvarchar(60) NOT NULL," &
                 " TagTID nvarchar(60) NULL, " &
                 " Portal nvarchar(18) NULL, " &
                 " RecordId bigint IDENTITY(1,1) NOT NULL" &
            " )"

        ''' <summary>
        ''' A bundle row refers to its pallet twice: by PalletId, which holds PalletLog's RecordId,
        ''' and by PalletEPC. ReadBundles and DeleteBundles match on PalletEPC only.
        ''' </summary>
        Private Const TABLE_BUNDLE_LOG As String =
            "CREATE TABLE BundleLog (" &
                " PalletId bigint NULL," &
                " Timestamp datetime NOT NULL," &
                " Type nvarchar(50) NULL," &
                " Status nvarchar(50) NULL," &
                " TagEPC nvarchar(60) NOT NULL," &
                " TagTID nvarchar(60) NULL, " &
                " PalletEPC nvarchar(60) NULL, " &
                " Portal nvarchar(18) NULL, " &
                " RecordId bigint IDENTITY(1,1) NOT NULL" &
            " )"

        ''' <summary>
        ''' Maps table name to CREATE statement, sorted by key, so CreateAllTables and EnsureSchema
        ''' visit BundleLog, PalletLog, then TagObservationLog. Each key must equal the table_name
        ''' that ListTables returns, because EnsureSchema finds existing tables with List.Contains.
        ''' </summary>
        Private Shared K_NAMED_DDL As SortedList(Of String, String)
        Private m_strDBPath As String
        ''' <summary>
        ''' ChangeExtension swaps .sdf for .ver, so a folder Data gives Data\TagObservationStore.ver
        ''' next to the database file.
        ''' </summary>
        Private m_strVersionFilename As String
        ''' <summary>
        ''' Only the data source is set; the same string serves SqlCeEngine, the connection that
        ''' builds the tables and OpenDatabase.
        ''' </summary>
        Private m_strConnectionString As String
        ''' <summary>
        ''' Becomes True once EnsureSchema succeeds, so later OpenStore calls skip the schema check.
        ''' CloseStore clears it, so the next open checks the tables again.
        ''' </summary>
        Private m_fGotVersion As Boolean = False

        ''' <summary>
        ''' The single connection manager behind every query the outer class runs.
        ''' </summary>
        Private m_clsDatabase As SqlCeDatabase

        ''' <summary>
        ''' Signaled while ObservationQueue is above zero. It starts unsignaled, so waiters block
        ''' until OpenStore or an insert raises the count.
        ''' </summary>
        Private m_csObservationsUnlock As New ManualResetEvent(False)
        ''' <summary>
        ''' Signaled while PalletQueue is above zero. It is kept in step by the PalletQueue setter
        ''' the same way as the observation event.
        ''' </summary>
        Private m_csReadyUnlock As ManualResetEvent
        ''' <summary>
        ''' Backing value of ObservationQueue. Assign it through the property, because only the
        ''' setter keeps the event in step.
        ''' </summary>
        Private m_lngUploadQueue As Integer = 0
        ''' <summary>
        ''' Backing value of PalletQueue, likewise changed only through its property.
        ''' </summary>
        Private m_lngReadyQueue As Integer = 0
        ' Held while a reader thread or the uploader changes the store and its counts, so no
        ' change to a count is lost and each event stays in step with its rows.
        Private ReadOnly m_QueueLock As New Object

        ''' <summary>
        ''' The store keeps its file, TagObservationStore.sdf, and a file with its version in
        ''' strFolder; OpenStore creates them when they are missing.
        ''' </summary>
        Public Sub New(ByVal strFolder As String)
            m_strDBPath = Path.Combine(strFolder, DB_FILENAME)
            ' Every path is fixed here, but nothing is opened; OpenStore must follow before any
            ' read or write.
            m_strVersionFilename = Path.ChangeExtension(m_strDBPath, "ver")
            m_strConnectionString = "Data Source=" & m_strDBPath
            m_csReadyUnlock = New ManualResetEvent(False)
            m_clsDatabase = New SqlCeDatabase()
        End Sub

        ''' <summary>
        ''' The tables by name, as information_schema reports them.
        ''' </summary>
        Shared Sub New()
            K_NAMED_DDL = New SortedList(Of String, String) From {{"BundleLog", TABLE_BUNDLE_LOG}, {"PalletLog", TABLE_PALLET_LOG}, {"TagObservationLog", TABLE_TAG_OBSERVATIONS}}
        End Sub

        ''' <summary>
        ''' Returns the cached count, not a database query, and reads it without taking m_QueueLock.
        ''' </summary>
        Public ReadOnly Property UploadQueue As Integer
            Get
                Return ObservationQueue
            End Get
        End Property
        ''' <summary>
        ''' True when the cached observation count is zero; a negative count would read as not
        ''' empty.
        ''' </summary>
        Public ReadOnly Property UploadQueueEmpty As Boolean
            Get
                Return (ObservationQueue = 0)
            End Get
        End Property
        ''' <summary>
        ''' Cached number of PalletLog rows; bundle rows do not add to it.
        ''' </summary>
        Public ReadOnly Property PalletCount As Integer
            Get
                Return PalletQueue
            End Get
        End Property
        Public ReadOnly Property HasNoPallets As Boolean
            Get
                Return (PalletQueue = 0)
            End Get
        End Property

        ''' <summary>
        ''' Consumers wait on this handle. Being a ManualResetEvent, it stays signaled while rows
        ''' remain, so every waiter returns, and it is reset only when the count is set to zero or
        ''' below.
        ''' </summary>
        Public ReadOnly Property ObservationsAvailableHandle As WaitHandle
            Get
                Return m_csObservationsUnlock
            End Get
        End Property

        ''' <summary>
        ''' Must precede every other call. The steps run in order: create a missing file, open it,
        ''' fill in missing tables, then load both counts.
        ''' </summary>
        Public Sub OpenStore()
            ' A new file gets its tables from CreateDatabase, and the .ver file is written after
            ' that.
            If Not m_clsDatabase.DatabaseFileExists(m_strDBPath) Then
                m_clsDatabase.CreateDatabase(m_strDBPath, m_strConnectionString)
                Call WriteVersion(LATEST_VERSION)
            End If

            ' When the open fails, IsOpen is False and both counts become zero, which resets both
            ' events so waiters keep blocking.
            m_clsDatabase.OpenDatabase(m_strConnectionString)
            If m_clsDatabase.IsOpen Then
                ' On an existing file, EnsureSchema adds any table that is absent. It runs only
                ' while m_fGotVersion is still False.
                Call CheckVersion()
                If Not m_fGotVersion Then
                    m_fGotVersion = m_clsDatabase.EnsureSchema()
                End If
                ' Rows left from earlier runs are counted here. For example, 4 stored observations
                ' set ObservationQueue to 4, which signals the event at once.
                ObservationQueue = m_clsDatabase.CountObservations()
                PalletQueue = m_clsDatabase.CountPallets()
            Else
                ObservationQueue = 0
                PalletQueue = 0
            End If
        End Sub

        Private Sub WriteVersion(ByVal strValue As String)
            ' Append is False, so an existing .ver file is replaced by one UTF-8 line.
            Using writer As New StreamWriter(m_strVersionFilename, False, Encoding.UTF8)
                writer.WriteLine(LATEST_VERSION)
            End Using
        End Sub

        Private Sub CheckVersion()
            If File.Exists(m_strVersionFilename) Then
                Using reader As New StreamReader(m_strVersionFilename)
                    reader.ReadLine()
                End Using
            End If
            Return
        End Sub

        ''' <summary>
        ''' Clears m_fGotVersion so the next OpenStore checks the schema again. The cached counts
        ''' and the events keep their values.
        ''' </summary>
        Public Sub CloseStore()
            m_clsDatabase.CloseDatabase()
            m_fGotVersion = False
        End Sub

        ''' <summary>
        ''' Runs under m_QueueLock, so the insert and the count change happen as one step against
        ''' RemoveObservation.
        ''' </summary>
        Public Sub AddObservationToLog(tagObservation As Observation)
            SyncLock m_QueueLock
                If m_clsDatabase.InsertTagObservation(tagObservation) Then
                    AppLogger.LogMsg(LogLevel.DEBUG, "Stored observation")
                    ' For example, going from 0 to 1 sets the observations event and wakes a
                    ' waiting uploader.
                    ObservationQueue += 1
                Else
                    AppLogger.LogMsg(LogLevel.ERROR, "Failed to insert observation: {0}", tagObservation)
                    ' After a failed insert the count is reloaded from the table instead of
                    ' trusting the cached value, so the two cannot drift apart.
                    ObservationQueue = m_clsDatabase.CountObservations()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Inserts the pallet row, reads back its identity RecordId by EPC, stamps that value on
        ''' each bundle, and then inserts the bundles, all under m_QueueLock.
        ''' </summary>
        Public Sub AddPalletBundles(observation As Pallet_Bundles)
            Dim palletId As Long
            SyncLock m_QueueLock
                If m_clsDatabase.InsertPallet(observation.ThePallet) Then
                    ' The RecordId is looked up by the pallet's EPC. If several PalletLog rows
                    ' share that EPC, the first row the query returns is used.
                    Call m_clsDatabase.TryGetPalletId(observation.ThePallet.RFIDEPC, palletId)
                    AppLogger.LogMsg(LogLevel.DEBUG, "")
                    AppLogger.LogMsg(LogLevel.DEBUG, "Inserted pallet observation with Id {0}", palletId.ToString)
                    For Each objBundle As Bundle In observation.BundleList
                        objBundle.PalletId = palletId
                        ' A bundle whose insert fails is logged inside InsertBundle, and the loop
                        ' goes on with the remaining bundles.
                        Call m_clsDatabase.InsertBundle(objBundle)
                    Next
                    ' The pallet count rises, and the ready event is set, only once its bundle rows
                    ' are in, so the uploader never reads a pallet without them.
                    PalletQueue += 1
                Else
                    AppLogger.LogMsg(LogLevel.DEBUG, "Failed to insert pallet observation: {0}", observation.ThePallet.RFIDEPC)
                    ' After a failed pallet insert, the count is reloaded from PalletLog so it
                    ' keeps matching the rows.
                    PalletQueue = m_clsDatabase.CountPallets()
                End If
            End SyncLock
        End Sub

        Public Function HasTag(ByVal strTag As String) As Boolean
            Return m_clsDatabase.TagExists(strTag)
        End Function

        ''' <summary>
        ''' The value passed in identKey is ignored. On success it receives the key of the oldest
        ''' row. The row stays in the table until RemoveObservation is called with that key, so
        ''' repeated calls return the same row.
        ''' </summary>
        Public Function TryGetObservation(ByRef identKey As Integer, ByRef tagObservation As Observation) As Boolean
            Return m_clsDatabase.ReadObservation(identKey, tagObservation)
        End Function

        ''' <summary>
        ''' Reads the first PalletLog row and copies it into a new Pallet_Bundles, then loads the
        ''' bundles by the pallet's EPC. Returns True only when both reads succeed. If ReadBundles
        ''' fails, observation is already assigned but BundleList is not. On success, palletIdentKey
        ''' receives the EPC that RemovePallet expects.
        ''' </summary>
        Public Function TryGetPalletBundles(ByRef palletIdentKey As String, ByRef observation As Pallet_Bundles) As Boolean
            Dim palletObservation As Pallet = Nothing
            Dim fOK As Boolean = False
            Dim bundleObservations As New List(Of Bundle)
            Dim strKey As String = String.Empty

            fOK = m_clsDatabase.ReadPallet(strKey, palletObservation)
            If fOK Then
                observation = New Pallet_Bundles
                observation.ThePallet = New Pallet
                With observation.ThePallet
                    .ErrorCode = palletObservation.ErrorCode
                    .Antenna = palletObservation.Antenna
                    .Code1 = palletObservation.Code1
                    .ObservationTime = palletObservation.ObservationTime
                    .ObsType = palletObservation.ObsType
                    .Portal = palletObservation.Portal
                    .RecordId = palletObservation.RecordId
                    .RFIDEPC = palletObservation.SGTIN96Tag.GetHexString()
                    .RFIDTID = palletObservation.RFIDTID
                    .StationName = palletObservation.StationName
                    .Status = palletObservation.Status
                    .Type = palletObservation.Type
                    palletIdentKey = palletObservation.RFIDEPC
                    AppLogger.LogMsg(LogLevel.DEBUG, "Pallet Observation {0}", .RFIDEPC)
                End With
                ' Bundles are found only when their PalletEPC column equals the pallet's TagEPC,
                ' so AddPalletBundles callers must set PalletEPC on each bundle.
                fOK = m_clsDatabase.ReadBundles(palletObservation.RFIDEPC, bundleObservations)
                If fOK Then
                    observation.BundleList = bundleObservations
                End If
            End If
            Return fOK
        End Function

        ''' <summary>
        ''' DeleteObservation succeeds only when exactly one row goes. For example, a key that is
        ''' already deleted affects 0 rows, so the count is reloaded rather than lowered again.
        ''' </summary>
        Public Sub RemoveObservation(identKey As Integer)
            SyncLock m_QueueLock
                If m_clsDatabase.DeleteObservation(identKey) Then
                    ' When this reaches 0, the setter resets the event and the uploader blocks
                    ' until the next insert.
                    ObservationQueue -= 1
                Else
                    AppLogger.LogMsg(LogLevel.ERROR, "Failed to delete observation: {0}", identKey)
                    ObservationQueue = m_clsDatabase.CountObservations()
                End If
            End SyncLock
        End Sub

        Public Sub RemovePallet(strPalletEPC As String)
            Dim fOK As Boolean = False
            ' Bundles are deleted before their pallet, so no BundleLog rows are left behind for a
            ' pallet that is already gone. DeleteBundles succeeds when its statement runs, also
            ' for a pallet with no bundle rows; only then is the pallet deleted.
            SyncLock m_QueueLock
                fOK = m_clsDatabase.DeleteBundles(strPalletEPC)
                ' DeletePallet needs exactly one deleted row. If two PalletLog rows share the EPC,
                ' both are deleted, 2 is returned, fOK is False, and the recount below gives the
                ' correct number.
                If fOK Then fOK = m_clsDatabase.DeletePallet(strPalletEPC)
                If fOK Then
                    PalletQueue -= 1
                Else
                    AppLogger.LogMsg(LogLevel.ERROR, "Failed to delete pallet: {0}", strPalletEPC)
                    PalletQueue = m_clsDatabase.CountPallets()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Every assignment sets the event when the value is above zero and resets it otherwise.
        ''' All writers except OpenStore hold m_QueueLock while assigning.
        ''' </summary>
        Private Property ObservationQueue As Integer
            Get
                Return m_lngUploadQueue
            End Get
            Set(value As Integer)
                m_lngUploadQueue = value
                If m_lngUploadQueue > 0 Then
                    m_csObservationsUnlock.Set()
                Else
                    m_csObservationsUnlock.Reset()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mirrors ObservationQueue for PalletLog rows, driving m_csReadyUnlock instead.
        ''' </summary>
        Private Property PalletQueue As Integer
            Get
                Return m_lngReadyQueue
            End Get
            Set(value As Integer)
                m_lngReadyQueue = value
                If m_lngReadyQueue > 0 Then
                    m_csReadyUnlock.Set()
                Else
                    m_csReadyUnlock.Reset()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Holds all SQL for the store on top of the connection manager it inherits, which supplies
        ''' ExecuteQuery, ExecuteNonQuery, IsOpen and AsValueString. Statements are built as text
        ''' from values formatted by AsValueString. Most methods catch exceptions, log them and
        ''' report failure through their return value.
        ''' </summary>
        Private Class SqlCeDatabase
            Inherits SqlCeConnectionManager

            ''' <summary>
            ''' Builds nothing; the connection is opened later through OpenDatabase.
            ''' </summary>
            Public Sub New()

            End Sub

            ''' <summary>
            ''' Tests only for the file; it does not check the file's content or tables.
            ''' </summary>
            Public Function DatabaseFileExists(ByVal strPath As String) As Boolean
                Return System.IO.File.Exists(strPath)
            End Function

            ''' <summary>
            ''' Fills strTables with every table name in the open database, sorted by name. If an
            ''' exception occurs, the result is False and strTables may hold only part of the names.
            ''' </summary>
            Public Function ListTables(ByRef strTables As List(Of String)) As Boolean
                strTables = Nothing
                Try
                    strTables = New List(Of String)
                    Using tableList As IDataReader = Me.ExecuteQuery("SELECT table_name FROM information_schema.tables ORDER BY table_name")
                        Do While tableList.Read()
                            ' Returns the table name
                            strTables.Add(SqlConnectionManager.GetStringValue(tableList("table_name"), "", True))
                        Loop
                    End Using
                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return False
            End Function

            Public Function TryGetColumnNames(ByVal strTable As String, ByRef strColumns As List(Of String)) As Boolean
                strColumns = Nothing
                Try
                    strColumns = New List(Of String)
                    Dim columnList As IDataReader = Me.ExecuteQuery(String.Format("", SqlConnectionManager.AsValueString(strTable, 128, False)))
                    Do While columnList.Read()
                        strColumns.Add(SqlConnectionManager.GetStringValue(columnList(""), "", True))
                    Loop
                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Returns False when the database is closed or the tables cannot be listed. Otherwise
            ''' it creates each missing table. A failed CREATE makes the result False, but the loop
            ''' still tries the others, and OpenStore repeats the check on its next call.
            ''' </summary>
            Public Function EnsureSchema() As Boolean
                Dim fOK As Boolean = False
                Dim strTables As List(Of String) = Nothing
                If Not Me.IsOpen Then Return False
                If Me.ListTables(strTables) Then
                    fOK = True
                    For Each strItem As KeyValuePair(Of String, String) In K_NAMED_DDL
                        ' For example, a file holding only TagObservationLog gets BundleLog and
                        ' PalletLog created here.
                        If Not strTables.Contains(strItem.Key) Then
                            AppLogger.LogMsg(LogLevel.DEBUG, "", strItem.Key)
                            Try
                                Me.ExecuteNonQuery(strItem.Value)
                                AppLogger.LogMsg(LogLevel.DEBUG, "Inserted table {0} into the TagObservationStore.sdf database", strItem.Key)
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.WARN, "", ex)
                                fOK = False
                            End Try
                        End If
                    Next
                End If
                Return fOK
            End Function

            ''' <summary>
            ''' Creates any missing folder, an empty database file through SqlCeEngine, and then the
            ''' tables. Any exception is logged and yields False.
            ''' </summary>
            Public Function CreateDatabase(ByVal strPath As String, ByVal strConnectionString As String) As Boolean
                Try

                    Dim folder As String = Path.GetDirectoryName(strPath)
                    ' CreateDirectory also builds any missing parent folders of the path.
                    If Not Directory.Exists(folder) Then
                        Directory.CreateDirectory(folder)
                    End If

                    Using engine As New SqlServerCe.SqlCeEngine(strConnectionString)
                        ' SqlCeEngine.CreateDatabase fails when the file already exists, which is
                        ' why OpenStore calls this only after DatabaseFileExists returns False.
                        engine.CreateDatabase()
                    End Using

                    ' Tables are built on a separate connection, which is closed before OpenStore
                    ' opens the store through m_clsDatabase, also when building them fails.
                    Using connection As New SqlServerCe.SqlCeConnection(strConnectionString)
                        connection.Open()

                        CreateAllTables(connection)

                        connection.Close()
                    End Using

                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' Each CREATE runs in its own Try, so one failing statement is logged and the rest
            ''' still run. The outer result is True whenever the loop finishes.
            ''' </summary>
            Private Function CreateAllTables(ByVal connection As SqlServerCe.SqlCeConnection) As Boolean
                Try
                    For Each strItem As String In K_NAMED_DDL.Values
                        Try
                            Using command As SqlServerCe.SqlCeCommand = connection.CreateCommand
                                command.CommandText = strItem
                                command.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                        End Try
                    Next
                    Return True
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' The count behind ObservationQueue. It has no Try of its own, unlike the insert and
            ''' delete methods.
            ''' </summary>
            Public Function CountObservations() As Integer
                Return Me.ExecuteSingleIntegerQuery("SELECT COUNT(*) FROM TagObservationLog")
            End Function

            ''' <summary>
            ''' The result is True only when exactly one row is inserted. Exceptions, such as a
            ''' value the column rejects, are logged and give False.
            ''' </summary>
            Public Function InsertTagObservation(ByVal tagObservation As Observation) As Boolean
                Try
                    AppLogger.LogMsg(LogLevel.DEBUG, "[LocalDataStore - InsertTagObservation] OBSTYPEASCODE: {0}", tagObservation.ObsTypeAsCode)

                    Dim strSQL As String =
                        String.Format( _
                            "INSERT INTO TagObservationLog (Timestamp, TagEPC, TagTID, Type, Status, Portal, StationName, Antenna, ObsType, ErrorCode, Code1, PalletEPC) VALUES ({0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11})", _
                                    AsValueString(tagObservation.ObservationTime, SqlCeConnectionManager.K_DATE_FORMAT_UTC), _
                                    AsValueString(tagObservation.EPCData, 60, False), _
                                    AsValueString(tagObservation.SerializedTID, 60, True), _
                                    AsValueString(tagObservation.Type, 50, True), _
                                    AsValueString(tagObservation.Status, 50, True), _
                                    AsValueString(tagObservation.Portal, 18, False), _
                                    AsValueString(tagObservation.StationName, 20, False), _
                                    AsValueString(tagObservation.Antenna), _
                                    AsValueString(tagObservation.ObsTypeAsCode, 5, False), _
                                    AsValueString(tagObservation.ErrorCode), _
                                    AsValueString(tagObservation.Code1, 30, True), _
                                    AsValueString(tagObservation.PalletEPC, 60, True))

                    Return (Me.ExecuteNonQuery(strSQL) = 1)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "Error occurred writing observation to log: {0}", ex.Message)
                End Try
                Return False
            End Function

            Public Function ReadObservation(ByRef lngIdentKey As Integer, ByRef tagObservation As Observation) As Boolean
                Dim blnOK As Boolean = False
                Dim reader As SqlServerCe.SqlCeDataReader = Nothing
                Try
                    ' Oldest row first by Timestamp. Rows with equal timestamps come back in
                    ' whatever order the engine picks.
                    Dim strSQL As String = "SELECT TOP 1 * FROM TagObservationLog ORDER BY Timestamp ASC"
                    reader = Me.ExecuteQuery(strSQL)
                    ' An empty table returns False and leaves both ByRef outputs as they were.
                    If reader IsNot Nothing Then
                        Try
                            If reader.Read Then
                                ' This key is what the caller later passes to RemoveObservation.
                                lngIdentKey = reader("IdentKey")

                                tagObservation = New Observation()
                                tagObservation.ObservationTime = GetDateValue(reader("Timestamp"), Date.MinValue)
                                tagObservation.EPCData = GetStringValue(reader("TagEPC"), "")
                                tagObservation.SerializedTID = GetStringValue(reader("TagTID"), "")
                                tagObservation.Type = GetStringValue(reader("Type"), "")
                                tagObservation.Status = GetStringValue(reader("Status"), "")
                                tagObservation.Portal = GetStringValue(reader("Portal"), "")
                                tagObservation.StationName = GetStringValue(reader("StationName"), "")
                                ' Missing numeric columns read as -1 for Antenna and 0 for
                                ' ErrorCode; a missing Timestamp reads as Date.MinValue.
                                tagObservation.Antenna = GetIntegerValue(reader("Antenna"), -1)
                                tagObservation.SetObsType(GetStringValue(reader("ObsType"), ""))
                                tagObservation.ErrorCode = GetIntegerValue(reader("ErrorCode"), 0)
                                tagObservation.Code1 = GetStringValue(reader("Code1"), "")
                                tagObservation.PalletEPC = GetStringValue(reader("PalletEPC"), "")

                                AppLogger.LogMsg(LogLevel.DEBUG, "Got observation for {0}", tagObservation.EPCData)
                                AppLogger.LogMsg(LogLevel.DEBUG, "ObsTypeAsCode: {0}", tagObservation.ObsTypeAsCode)

                                blnOK = True
                            End If
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                            blnOK = False
                        Finally
                            ' The reader is closed in Finally, also when mapping a column throws.
                            reader.Close()
                        End Try
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return blnOK
            End Function

            ''' <summary>
            ''' Starts from True, so only a count of exactly zero reports the tag as absent. An
            ''' exception is logged and still returns True.
            ''' </summary>
            Public Function TagExists(ByVal strTag As String) As Boolean
                Dim fExists As Boolean = True
                Try
                    Dim strSQL As String = String.Format("", AsValueString(strTag, 60, False))
                    If Me.ExecuteCountQuery(strSQL) = 0 Then
                        fExists = False
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex.Message)
                End Try
                Return fExists
            End Function

            ''' <summary>
            ''' True only when exactly one row is deleted; a missing key gives False.
            ''' </summary>
            Public Function DeleteObservation(ByVal lngIdentKey As Integer) As Boolean
                Try
                    Dim strSQL As String = String.Format("DELETE FROM TagObservationLog WHERE IdentKey = {0}", AsValueString(lngIdentKey))
                    Return (Me.ExecuteNonQuery(strSQL) = 1)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return False
            End Function

            Public Function CountBundles() As Integer
                Return Me.ExecuteSingleIntegerQuery("")
            End Function

            ' Does not insert the Tag Observation (NOT the pallet TId read but the pallet tag's TId)
            Public Function InsertBundle(ByVal observation As Bundle) As Boolean
                ' Built only for the error log if the insert fails; it is not part of the SQL.
                Dim strValueList As String = String.Empty
                Try
                    Dim strSQL As String
                    With observation
                        strValueList = .PalletId.ToString &
                        "," & .ObservationTime.ToString &
                        "," & .Type & "," & .Status &
                        "," & .RFIDEPC & "," & .RFIDTID &
                        "," & .ObsTypeAsCode &
                        "," & .PalletEPC
                    End With
                    ' BundleLog has no ObsType column, so ObsTypeAsCode goes only to the log text.
                    ' The PalletEPC written here is the value ReadBundles and DeleteBundles later
                    ' match on.
                    strSQL =
                        String.Format(
                            "INSERT INTO BundleLog (PalletId, Timestamp, Type, Status, TagEPC, TagTID, PalletEPC, Portal) VALUES ({0},{1},{2},{3},{4},{5},{6},{7})",
                                    AsValueString(observation.PalletId),
                                    AsValueString(observation.ObservationTime, SqlCeConnectionManager.K_DATE_FORMAT_UTC),
                                    AsValueString(observation.Type, 50, True),
                                    AsValueString(observation.Status, 50, True),
                                    AsValueString(observation.RFIDEPC, 60, False),
                                    AsValueString(observation.RFIDTID, 60, True),
                                    AsValueString(observation.PalletEPC, 60, True),
                                    AsValueString(observation.Portal, 18, False))

                    ' True only when exactly one row is inserted.
                    Return (Me.ExecuteNonQuery(strSQL) = 1)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "Error occurred writing Bundle observation(s) to log: {0}", ex.Message)
                    AppLogger.LogMsg(LogLevel.ERROR, "Bundle values: {0}", strValueList)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' The list is created before the query runs, so a pallet with no bundle rows returns
            ''' True with an empty list. The rows come back in no fixed order.
            ''' </summary>
            Public Function ReadBundles(ByVal strPalletEPC As String, ByRef colBundleObservations As List(Of Bundle)) As Boolean
                Dim blnOK As Boolean = False
                Try
                    Dim strSQL As String = String.Format("SELECT * FROM BundleLog WHERE PalletEPC = {0}", AsValueString(strPalletEPC, 60, True))
                    colBundleObservations = New List(Of Bundle)
                    Dim reader As SqlServerCe.SqlCeDataReader = Me.ExecuteQuery(strSQL)
                    If reader IsNot Nothing Then
                        Try
                            Do While reader.Read()
                                Dim bundleObservation As New Bundle
                                bundleObservation.RecordId = reader("RecordId")
                                bundleObservation.PalletId = GetIntegerValue(reader("PalletId"), -1)
                                bundleObservation.ObservationTime = GetDateValue(reader("Timestamp"), Date.MinValue)
                                bundleObservation.Type = GetStringValue(reader("Type"), "")
                                bundleObservation.Status = GetStringValue(reader("Status"), "")
                                bundleObservation.RFIDEPC = GetStringValue(reader("TagEPC"), "", True)
                                AppLogger.LogMsg(LogLevel.DEBUG, "Got bundle observation for {0}", bundleObservation.RFIDEPC)
                                bundleObservation.RFIDTID = GetStringValue(reader("TagTID"), "")
                                bundleObservation.PalletEPC = GetStringValue(reader("PalletEPC"), "")
                                bundleObservation.Portal = GetStringValue(reader("Portal"), "")
                                colBundleObservations.Add(bundleObservation)
                            Loop
                            blnOK = True
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                            blnOK = False
                        Finally
                            reader.Close()
                        End Try
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return blnOK
            End Function

            ''' <summary>
            ''' Reads one BundleLog row without ORDER BY, so which row comes back is up to the
            ''' engine. lngIdentKey receives that row's RecordId.
            ''' </summary>
            Public Function ReadBundle(ByRef lngIdentKey As Integer, ByRef observation As Bundle) As Boolean
                Dim blnOK As Boolean = False
                Dim reader As SqlServerCe.SqlCeDataReader = Nothing
                Try
                    Dim strSQL As String = "SELECT TOP 1 * FROM BundleLog"
                    reader = Me.ExecuteQuery(strSQL)
                    If reader IsNot Nothing Then
                        Try
                            If reader.Read() Then
                                observation = New Bundle
                                lngIdentKey = reader("RecordId")
                                observation.PalletId = GetIntegerValue(reader("PalletId"), -1)
                                observation.ObservationTime = GetDateValue(reader("Timestamp"), Date.MinValue)
                                observation.Type = GetStringValue(reader("Type"), "")
                                observation.Status = GetStringValue(reader("Status"), "")
                                Dim tagIdentifier As String = GetStringValue(reader("TagEPC"), Nothing)
                                ' The stored TagEPC text is parsed into TagId; the parse result
                                ' itself is not checked.
                                EPCEncodingFactory.TryParse(tagIdentifier, observation.TagId)
                                observation.RFIDTID = GetStringValue(reader("TagTID"), "")
                                observation.PalletEPC = GetStringValue(reader("PalletEPC"), "")
                                observation.Portal = GetStringValue(reader("Portal"), "")
                                blnOK = True
                                AppLogger.LogMsg(LogLevel.DEBUG, "Got bundle observation for {0}", observation.RFIDEPC)
                            End If
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                            blnOK = False
                        Finally
                            reader.Close()
                        End Try
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return blnOK
            End Function

            Public Function BundleTagExists(ByVal strTag As String) As Boolean
                Dim fExists As Boolean = True
                Try
                    Dim strSQL As String = String.Format("", AsValueString(strTag, 60, False))
                    If Me.ExecuteCountQuery(strSQL) = 0 Then
                        fExists = False
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex.Message)
                End Try
                Return fExists
            End Function

            Public Function DeleteBundles(ByVal strPalletEPC As String) As Boolean
                Try
                    Dim strSQL As String = String.Format("DELETE FROM BundleLog WHERE PalletEPC = {0}", AsValueString(strPalletEPC, 60, True))
                    ' Success needs the statement to run, not a deleted row: a pallet whose bundles
                    ' are already gone, or that had none, returns True.
                    Return (Me.ExecuteNonQuery(strSQL) >= 0)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return False
            End Function

            ''' <summary>
            ''' The count behind PalletQueue; it counts pallets only, never their bundles.
            ''' </summary>
            Public Function CountPallets() As Integer
                Return Me.ExecuteSingleIntegerQuery("SELECT COUNT(*) FROM PalletLog")
            End Function

            ''' <summary>
            ''' Stores six columns; RecordId is filled by the identity, and AddPalletBundles reads
            ''' it back through TryGetPalletId right after the insert.
            ''' </summary>
            Public Function InsertPallet(ByVal observation As Pallet) As Boolean
                Try
                    Dim strSQL As String =
                        String.Format(
                            "INSERT INTO PalletLog (Timestamp, Type, Status, TagEPC, TagTID, Portal) VALUES ({0},{1},{2},{3},{4},{5})",
                                    AsValueString(observation.ObservationTime, SqlCeConnectionManager.K_DATE_FORMAT_UTC),
                                    AsValueString(observation.Type, 50, True),
                                    AsValueString(observation.Status, 50, True),
                                    AsValueString(observation.RFIDEPC, 60, False),
                                    AsValueString(observation.RFIDTID, 60, True),
                                    AsValueString(observation.Portal, 18, False))
                    Return (Me.ExecuteNonQuery(strSQL) = 1)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "Error occurred writing pallet observation to log: {0}", ex.Message)
                End Try
                Return False
            End Function

            ' Does not check if reading epc available (Tag TId must be)
            Public Function TryGetPalletId(ByVal strPalletEPC As String, ByRef palletId As ULong) As Boolean
                Dim blnOK As Boolean = False
                Dim reader As SqlServerCe.SqlCeDataReader = Nothing
                Try
                    ' Matches on TagEPC with no ORDER BY; if the EPC has no row, the result is
                    ' False and palletId is left unchanged.
                    Dim strSQL As String = String.Format("SELECT RecordId FROM PalletLog WHERE TagEPC = {0}", AsValueString(strPalletEPC, 60, False))
                    reader = Me.ExecuteQuery(strSQL)
                    If reader IsNot Nothing Then
                        Try
                            If reader.Read() Then
                                ' CInt narrows the bigint RecordId. A value above Integer.MaxValue
                                ' throws an OverflowException, which is caught below and gives
                                ' False.
                                palletId = CInt(reader("RecordId"))
                                blnOK = True
                            End If
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                            blnOK = False
                        Finally
                            reader.Close()
                        End Try
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex.Message)
                End Try
                Return blnOK
            End Function

            ''' <summary>
            ''' Reads the first PalletLog row with no ORDER BY; lngIdentKey receives the pallet's
            ''' EPC, not its RecordId. Pallet fields that PalletLog has no column for keep the
            ''' values a new Pallet starts with.
            ''' </summary>
            Public Function ReadPallet(ByRef lngIdentKey As String, ByRef observation As Pallet) As Boolean
                Dim blnOK As Boolean = False
                Dim reader As SqlServerCe.SqlCeDataReader = Nothing
                Try
                    Dim strSQL As String = "SELECT TOP 1 * FROM PalletLog"
                    reader = Me.ExecuteQuery(strSQL)
                    If reader IsNot Nothing Then
                        Try
                            If reader.Read() Then
                                observation = New Pallet
                                observation.RecordId = reader("RecordId")
                                observation.ObservationTime = GetDateValue(reader("Timestamp"), Date.MinValue)
                                observation.Type = GetStringValue(reader("Type"), "")
                                observation.Status = GetStringValue(reader("Status"), "")
                                ' This EPC is the key that RemovePallet and DeleteBundles later
                                ' use.
                                observation.RFIDEPC = GetStringValue(reader("TagEPC"), "", True)
                                AppLogger.LogMsg(LogLevel.DEBUG, "Got Pallet observation for {0}", observation.RFIDEPC)
                                observation.RFIDTID = GetStringValue(reader("TagTID"), "")
                                observation.Portal = GetStringValue(reader("Portal"), "")
                                lngIdentKey = observation.RFIDEPC
                                blnOK = True
                            End If
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                            blnOK = False
                        Finally
                            reader.Close()
                        End Try
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return blnOK
            End Function

            Public Function PalletTagExists(ByVal strTag As String) As Boolean
                Dim fExists As Boolean = True
                Try
                    Dim strSQL As String = String.Format("", AsValueString(strTag, 60, False))
                    If Me.ExecuteCountQuery(strSQL) = 0 Then
                        fExists = False
                    End If
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex.Message)
                End Try
                Return fExists
            End Function

            ''' <summary>
            ''' True only when exactly one row is deleted; an EPC shared by several rows deletes
            ''' them all but returns False.
            ''' </summary>
            Public Function DeletePallet(ByVal strPalletEPC As String) As Boolean
                Try
                    Dim strSQL As String = String.Format("DELETE FROM PalletLog WHERE TagEPC = {0}", AsValueString(strPalletEPC, 60, False))
                    Return (Me.ExecuteNonQuery(strSQL) = 1)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.ERROR, "", ex)
                End Try
                Return False
            End Function

        End Class

    End Class
End Namespace
