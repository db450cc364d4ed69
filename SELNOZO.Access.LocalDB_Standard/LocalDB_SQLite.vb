Imports lantavel.selnozo.access.TransObjects

Imports System.Data
Imports System.Data.Common

Imports Microsoft.Data.Sqlite

''' <summary>
''' LocalDB class using SqlLite file storage.
''' </summary>
Partial Public Class LocalDB_SQLite
    Inherits LocalDB_Base

    ''' <summary>
    ''' Creates the store without opening any file; Init must be called afterwards before the
    ''' connection and commands exist.
    ''' </summary>
    Sub New(ByVal terminalNo As Integer)
        MyBase.New(False, terminalNo)
    End Sub

    ''' <summary>
    ''' Passes the settings' terminal number to the base and then opens or creates the DB through
    ''' Init, so exceptions from Init surface from this constructor.
    ''' </summary>
    Sub New(dbSettings As LocalStoreSettings, logDelegate As ClientSession.LogDelegate)
        MyBase.New(False, dbSettings.TerminalNo)
        Call Init(dbSettings, logDelegate)
    End Sub

    ''' <summary>
    ''' Same as the settings constructor but takes loose values; useSharedCaches is always False for
    ''' this class.
    ''' </summary>
    Sub New(domainID As Integer, terminalNr As Integer, dbPath As String, logDelegate As ClientSession.LogDelegate, systemGUIDString As String, enableEntryStatsCache As Boolean, mediaPath As String, dbOptimizationGrade As Integer)
        MyBase.New(useSharedCaches:=False, terminalNo:=terminalNr)
        Call Init(domainID, dbPath, logDelegate, systemGUIDString, enableEntryStatsCache, mediaPath, dbOptimizationGrade)
    End Sub

    ''' <summary>
    ''' Has no effect for the SQLite store; the given batch count is ignored.
    ''' </summary>
    Public Overrides Sub SetInitialTicketInsertBatchCount(initialBatchCount As Integer)
    End Sub

    ''' <summary>
    ''' Differentiate based on LocalDB format, Binaries in Blob (false) or on Filesystem (true)
    ''' </summary>
    Public Property UseFileSystemForAdditionalData As Boolean


    ''' <summary>
    ''' Unpacks the settings object into the full Init overload; dbSettings must not be Nothing.
    ''' </summary>
    Public Sub Init(dbSettings As LocalStoreSettings, logDelegate As ClientSession.LogDelegate)
        Call Init(dbSettings.DomainID, dbSettings.DbPath, logDelegate, dbSettings.SystemGUIDString, dbSettings.EnableEntryStatsCache, dbSettings.MediaPath, dbSettings.DbOptimizationGrade)
    End Sub

    ''' <summary>
    ''' Initializes the LocalDB_SQLite using the provided values. Ingredient for all properly initialized local DBs
    ''' </summary>
    ''' <param name="dbOptimizationGrade">Based on enum eDbOptimizationGrade</param>
    Public Sub Init(domainID As Integer, dbPath As String, logDelegate As ClientSession.LogDelegate, systemGUIDString As String, enableEntryStatsCache As Boolean, mediaPath As String, dbOptimizationGrade As Integer)
        ' Everything here, including the domainID check, runs while holding System ownership. The
        ' Finally returns ownership even when Init throws, and the exception is logged before it
        ' is rethrown.
        Try
            Call RequestOwnership(eDBContextOwner.System)

            _dbPath = dbPath
            _logDelegate = logDelegate
            _domainID = domainID
            _systemGUIDString = systemGUIDString
            ' A new MediaHandler is created on every Init; it is later used to delete media and
            ' key files under _mediaPath.
            _MediaHandler = New MediaHandler
            _mediaPath = mediaPath
            _DBOptimizationGrade = dbOptimizationGrade

            Me.EnableEntryStatsCache = enableEntryStatsCache
            ' The check comes after the fields are assigned, so a zero domainID leaves them set
            ' but never opens the database.
            If domainID = 0 Then
                Throw New ApplicationException("Please specify a domainID")
            End If

            '' ensure that DB file does not contain .sdf  remove to allow pre-existing path with .sdf within
            If _dbPath.EndsWith(".sdf") Then
                ' Example: "C:\db\local.sdf" becomes "C:\db\local" here and "C:\db\local.sqlite"
                ' below, while a path already ending in ".sqlite" is kept as it is.
                _dbPath = _dbPath.Replace(".sdf", "")
            End If

            '' ensure that DB file DOES contain .sqlite extension
            If Not _dbPath.EndsWith(".sqlite") Then
                _dbPath &= ".sqlite"
            End If

            ' Order matters. The DB and its parameter commands must exist before the stored
            ' environment can be read, and the comparison must run before
            ' PersistCurrentEnvironment overwrites the stored values.
            Call OpenOrCreateDBAndInitialize()
            Call ResetDBOnChangedEnvironment()
            Call PersistCurrentEnvironment()

        Catch ex As Exception
            Log(ex)
            Throw ex
        Finally
            Call GiveBackOwnership(eDBContextOwner.System)
        End Try

    End Sub

    ''' <summary>
    ''' Extends to do disconnect of DB before initializing it
    ''' </summary>
    Protected Overrides Sub DeInitializeCommandsAndClose()
        ' Failures while tearing down the prepared commands are logged and skipped, so the
        ' connection is still closed, and ownership is returned in the Finally either way.
        RequestOwnership(eDBContextOwner.System)
        Try
            '' deinit prepared commands
            Try
                DeInitializePreloadedCommands()
            Catch ex As Exception
                Log("DeInitialization commands failed, continuing: " & ex.ToString)
            End Try

            '' deinit connection
            Log("Disconnecting...")
            Internal_DisconnectFromDB()

        Finally
            GiveBackOwnership(eDBContextOwner.System)
        End Try
    End Sub

    ''' <summary>
    ''' Completely wipes DB File
    ''' </summary>
    Private Sub CloseDBAndDelete()
        '' if a DB exists, disconnect and delete it
        Log("Trying to deinitialize DB")
        ' The connection is closed and disposed before File.Delete, since an open SQLite file may
        ' not be deletable.
        Call DeInitializeCommandsAndClose()

        Try
            Log("Trying to delete DB")
            ' Deletion runs in the order DB file, media files, public keys. The first failure is
            ' logged and rethrown, so the later steps are skipped.
            System.IO.File.Delete(Me._dbPath)
        Catch ex As Exception
            Log("Deleting DB failed: " & ex.ToString)
            Throw ex
        End Try
        Try
            Log("Trying to delete Media Files")
            _MediaHandler.DeleteAllBinaryFiles(_mediaPath)
        Catch ex As Exception
            Log("Deleting Media Files failed: " & ex.ToString)
            Throw ex
        End Try
        Try
            Log("Trying to delete GPPKs")
            _MediaHandler.DeleteAllPublicKeys(_mediaPath)
        Catch ex As Exception
            Log("Deleting GPPKs failed: " & ex.ToString)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Opens the DB and creates it if it does not exist yet. Initializes all commands necessary to interface with the DB
    ''' </summary>
    Private Sub OpenOrCreateDBAndInitialize()
        Try
            '' check if a DB exists. this value can change when deleting/recreating the local DB. everything that follows depends on it.
            If System.IO.File.Exists(Me._dbPath) Then
                ' A matching version keeps the existing data and returns early. A mismatch deletes
                ' the file and falls through to create a fresh one at the same path.
                If Internal_OpenDBAndCheckVersion() Then
                    Exit Sub
                Else
                    Call CloseDBAndDelete()
                End If
            End If

            '' create a new DB with current format
            '' ensure a connection
            Internal_ConnectToDB()
            Try
                Internal_ApplyDBOptions()
            Catch ex As Exception
                Log("Applying DB options failed, continuing: " & ex.ToString)
            End Try
            ' Creates the tables and seeds EvacParam, including the DatabaseVersion row that
            ' Internal_OpenDBAndCheckVersion compares on the next start.
            ExecuteCreateScripts()

            '' once DB exists, initialize basic commands
            InitializeParameterCommands()

            '' initialize common commands
            InitializeCommands()

        Catch ex As Exception
            ' Failures are logged and rethrown; Init then logs them again and releases ownership.
            Log("Opening or (re)creating DB failed: " & ex.ToString)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Check if terminal number, system GUID or media path changed. In that case, reset ticket and scan data.
    ''' </summary>
    Private Sub ResetDBOnChangedEnvironment()

        ' On a freshly created DB the seeded LastTerminalNo is 0, so for any nonzero terminal this
        ' test is true and the still-empty tables are cleared once before the real values are
        ' stored. Example: stored terminal 3 and current terminal 5 lead to Refresh with
        ' TicketAndScanData.
        If Me(eDBParameter.LastTerminalNo) <> TerminalNo OrElse Me.StringParameter(eDBParameter.LastSystemGUID) <> Me._systemGUIDString OrElse Me.StringParameter(eDBParameter.MediaPath) <> _mediaPath Then
            Log("Local DB Environment changed: Stored Terminal " & Me(eDBParameter.LastTerminalNo) & " != " & TerminalNo & ",  SystemGUID " & Me.StringParameter(eDBParameter.LastSystemGUID) & " != " & Me._systemGUIDString & ", MediaPath " & Me.StringParameter(eDBParameter.MediaPath) & " != " & _mediaPath)
            ' domainID 0 is passed; Refresh as written here does not read its domainID argument.
            Refresh(domainID:=0, refreshLevel:=eRefreshLevel.TicketAndScanData)
        End If

    End Sub

    ''' <summary>
    ''' To be executed after the DB environment was changed, store new params
    ''' </summary>
    Private Sub PersistCurrentEnvironment()
        ' These values are what ResetDBOnChangedEnvironment compares against at the next Init; the
        ' rows they are stored in are seeded by ExecuteCreateScripts.
        Me(eDBParameter.LastTerminalNo) = TerminalNo
        Me.StringParameter(eDBParameter.LastSystemGUID) = Me._systemGUIDString
        Me.StringParameter(eDBParameter.MediaPath) = _mediaPath
    End Sub

    ''' <summary>
    ''' opens an existing connection. The connection will stay open during regular scanning operations.
    ''' Only close it at termination or when wiping the DB    
    ''' </summary>
    Private Sub Internal_ConnectToDB()

        ' The connection object is created once and reused; later calls only reopen it when it is
        ' not open, so this can be called repeatedly.
        If _conn Is Nothing Then

            'initialize SqliteConnection
            SQLitePCL.Batteries.Init()
            ' Only DataSource is set, so other options keep their Microsoft.Data.Sqlite defaults;
            ' for example, the file is created if it is missing when opened.
            Dim cb As New SqliteConnectionStringBuilder()
            cb.DataSource = _dbPath
            _conn = New SqliteConnection(cb.ConnectionString)

            Log("Connected to Database")

        End If

        If _conn.State <> ConnectionState.Open Then

            _conn.Open()
            Log("Connected to Database")

        End If

    End Sub

    ''' <summary>
    ''' Closes and disposes DB connection
    ''' </summary>
    Private Sub Internal_DisconnectFromDB()
        ' Does nothing when no connection exists, so a second call has no effect.
        If _conn IsNot Nothing Then

            If _conn.State = ConnectionState.Open Then
                Try
                    _conn.Close()
                    Log("Closed DB Connection")
                Catch ex As Exception
                    Log("DB: Issuing close failed: " & ex.ToString)
                End Try
            End If

            ' A full collection and a wait for pending finalizers run before Dispose, so objects
            ' still holding on to the connection are finalized first; CloseDBAndDelete deletes the
            ' file right after this path.
            Call GC.Collect()
            Call GC.WaitForPendingFinalizers()

            Try
                _conn.Dispose()
                Log("Disposed DB Connection")
            Catch ex As Exception
                Log("DB: Issuing dispose failed, continuing: " & ex.ToString)
            End Try

            ' Clearing the field makes the next Internal_ConnectToDB build a new connection
            ' object.
            _conn = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets different pragmas in order to optimize DB performance while maintaining integrity
    ''' </summary>
    Private Sub Internal_ApplyDBOptions()

        ' Values of 1024 and above are read as a set of eDbOptimizationGrade flags; values below
        ' that select a fixed preset by range.
        If Me._DBOptimizationGrade >= 1024 Then
            '' supersede any defaults with project leader request - overwrite flags with given option


            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.enableJournalWal) = eDbOptimizationGrade.enableJournalWal) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA journal_mode = WAL; "
                myCmd.ExecuteNonQuery()
            End If

            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.enableJournalMemory) = eDbOptimizationGrade.enableJournalMemory) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA journal_mode = MEMORY; "
                myCmd.ExecuteNonQuery()
            End If

            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.exclusiveLockingMode) = eDbOptimizationGrade.exclusiveLockingMode) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA locking_mode = EXCLUSIVE; "
                myCmd.ExecuteNonQuery()
            End If

            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.enableTempStoreMemory) = eDbOptimizationGrade.enableTempStoreMemory) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA temp_store = MEMORY; "
                myCmd.ExecuteNonQuery()
            End If

            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.enableSyncExtra) = eDbOptimizationGrade.enableSyncExtra) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA synchronous=2; "
                myCmd.ExecuteNonQuery()
            End If

            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.enableSyncNormal) = eDbOptimizationGrade.enableSyncNormal) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA synchronous=1; "
                myCmd.ExecuteNonQuery()
            End If

            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.enableSyncOff) = eDbOptimizationGrade.enableSyncOff) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA synchronous=0; "
                myCmd.ExecuteNonQuery()
            End If

            If ((Me._DBOptimizationGrade And eDbOptimizationGrade.enableOptimize) = eDbOptimizationGrade.enableOptimize) Then
                Dim myCmd As SqliteCommand = Me._conn.CreateCommand
                myCmd.CommandText = "PRAGMA optimize; "
                myCmd.ExecuteNonQuery()
            End If

        Else
            '' defaults determined in testing of: 
            '' PRAGMA journal_mode = WAL;
            '' PRAGMA locking_mode = EXCLUSIVE;
            '' PRAGMA synchronous=1;
            '' PRAGMA optimize;
            '' PRAGMA temp_store = MEMORY;

            If Me._DBOptimizationGrade > 0 Then
                '' apply WAL
                Dim myCmd_Wal As SqliteCommand = Me._conn.CreateCommand
                myCmd_Wal.CommandText = "PRAGMA journal_mode = WAL;"
                myCmd_Wal.ExecuteNonQuery()

                '' less than 10 is no change
                If Me._DBOptimizationGrade >= 10 And Me._DBOptimizationGrade < 100 Then
                    ' Grades 10 to 99 add exclusive locking and synchronous=2, while grades 1 to 9
                    ' keep only WAL plus optimize. Example: grade 50 gives WAL, EXCLUSIVE,
                    ' synchronous=2 and optimize.
                    Dim myCmd_B As SqliteCommand = Me._conn.CreateCommand
                    myCmd_B.CommandText = "PRAGMA locking_mode = EXCLUSIVE; "
                    myCmd_B.ExecuteNonQuery()

                    Dim myCmd_C As SqliteCommand = Me._conn.CreateCommand
                    myCmd_C.CommandText = "PRAGMA synchronous=2;"
                    myCmd_C.ExecuteNonQuery()

                ElseIf Me._DBOptimizationGrade >= 100 AndAlso Me._DBOptimizationGrade < 200 Then
                    ' Grades 100 to 199 keep temp tables in memory and use synchronous=1. Example:
                    ' grade 150 gives WAL, temp_store MEMORY, synchronous=1 and optimize.
                    Dim myCmd_A As SqliteCommand = Me._conn.CreateCommand
                    myCmd_A.CommandText = "PRAGMA temp_store = MEMORY;"
                    myCmd_A.ExecuteNonQuery()

                    Dim myCmd_B As SqliteCommand = Me._conn.CreateCommand
                    myCmd_B.CommandText = "PRAGMA synchronous=1;"
                    myCmd_B.ExecuteNonQuery()

                ElseIf Me._DBOptimizationGrade >= 200 AndAlso Me._DBOptimizationGrade < 300 Then
                    ' Grades 200 to 299 are the same as the 100 range but turn syncing off with
                    ' synchronous=0.
                    Dim myCmd_A As SqliteCommand = Me._conn.CreateCommand
                    myCmd_A.CommandText = "PRAGMA temp_store = MEMORY;"
                    myCmd_A.ExecuteNonQuery()

                    Dim myCmd_B As SqliteCommand = Me._conn.CreateCommand
                    myCmd_B.CommandText = "PRAGMA synchronous=0;"
                    myCmd_B.ExecuteNonQuery()
                ElseIf Me._DBOptimizationGrade >= 300 Then
                    ' Grades 300 to 1023 replace the WAL journal set above with an in-memory
                    ' journal, together with temp_store MEMORY and synchronous=0.
                    Dim myCmd_A As SqliteCommand = Me._conn.CreateCommand
                    myCmd_A.CommandText = "PRAGMA journal_mode = MEMORY;"
                    myCmd_A.ExecuteNonQuery()

                    Dim myCmd_B As SqliteCommand = Me._conn.CreateCommand
                    myCmd_B.CommandText = "PRAGMA temp_store = MEMORY;"
                    myCmd_B.ExecuteNonQuery()

                    Dim myCmd_C As SqliteCommand = Me._conn.CreateCommand
                    myCmd_C.CommandText = "PRAGMA synchronous=0;"
                    myCmd_C.ExecuteNonQuery()
                End If

                Dim myCmd_Opti As SqliteCommand = Me._conn.CreateCommand
                myCmd_Opti.CommandText = "PRAGMA optimize;"
                myCmd_Opti.ExecuteNonQuery()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Connects to an existing DB and checks if it's version matches that of the current EvacDB implementation
    ''' </summary>
    Private Function Internal_OpenDBAndCheckVersion() As Boolean
        Log("DBInit: Trying to open existing DB file at " & _dbPath)
        '' try to open or create the DB

        '' ensure a connection
        Try
            ' Reuses the connection if it is already open; connection failures are rethrown to
            ' OpenOrCreateDBAndInitialize.
            Internal_ConnectToDB()
            Log("Connection to DB established")
        Catch ex As Exception
            Log("Connection to DB failed: " & ex.ToString)
            Throw ex
        End Try

        Try
            ' Option failures are tolerated here just as when creating a new DB.
            Internal_ApplyDBOptions()
            Log("DB options applied successfully")
        Catch ex As Exception
            Log("Error applying DB Options, continuing: " & ex.ToString)
        End Try

        '' once DB exists, initialize basic commands
        Try
            ' Unlike option failures, a failure to prepare the parameter commands is rethrown and
            ' aborts opening.
            InitializeParameterCommands()
            Log("DB parameter commands initialized successfully")
        Catch ex As Exception
            Log("Error initializing parameter commands: " & ex.ToString)
            Throw ex
        End Try

        '' test by reading the databaseversion
        Dim curDbVersion As Integer
        Try
            ' If this read fails, curDbVersion keeps its default of 0. The check below then fails
            ' unless _CURDBVERSION is 0, and the caller deletes and recreates the file.
            curDbVersion = Me(eDBParameter.DatabaseVersion)
            Log("Parameter Table exists, DBVersion " & curDbVersion & " detected")
        Catch ex As Exception
            Log("Error fetching DBVersion from DB, continuing: " & ex.ToString)
        End Try

        '' check DB version
        If curDbVersion <> _CURDBVERSION Then
            ' A mismatch returns with the connection still open and the common commands not
            ' initialized; CloseDBAndDelete closes the connection before deleting the file.
            Return False
        Else
            '' db version matches the expected version
            Log("DB OK. Current DB File version: " & curDbVersion & ", needed DB Version: " & _CURDBVERSION & ".")

            '' once DB exists, initialize common commands
            Try
                ' Common commands are prepared only after the version matches, so they are not
                ' built against a schema with a different version.
                InitializeCommands()
                Log("DB commands initialized successfully")
            Catch ex As Exception
                Log("Error initializing commands: " & ex.ToString)
                Throw ex
            End Try

            Return True
        End If

    End Function

    ''' <summary>
    ''' Each level first clears data, then resets the event list hash in slot 0, reloads the event
    ''' cache from the DB and clears the entry stats cache. Any failure is logged and rethrown.
    ''' </summary>
    Public Overrides Sub Refresh(domainID As Integer, refreshLevel As eRefreshLevel)
        Log("DB refresh requested with refreshLevel " & refreshLevel.ToString)

        Try
            Select Case refreshLevel
                ' Scan rows are kept at this level, so the scan history survives a ticket reload.
                Case eRefreshLevel.TicketdataOnly
                    '' Resets the SyncIDs, leaves the scan data untouched, and deletes all local tickets to force reload from server
                    Me(eDBParameter.LastSyncID) = 0
                    Using myCmd As SqliteCommand = _conn.CreateCommand
                        ' Five tables are emptied by one command text; SQLite table names are
                        ' case-insensitive, so BARCODE refers to the Barcode table.
                        myCmd.CommandText = "DELETE FROM BARCODE; DELETE FROM AdditionalData; DELETE FROM AdvancedRuleData; DELETE FROM Ticket; DELETE FROM Event; "
                        myCmd.ExecuteNonQuery()
                    End Using

                    '' clear a number of files on the filesystem
                    _MediaHandler.DeleteAllBinaryFiles(_mediaPath)
                ' Deletes the same ticket tables as TicketdataOnly plus Scan; the media files
                ' under _mediaPath are not deleted at this level.
                Case eRefreshLevel.TicketAndScanData
                    '' Resets the Scan data and deletes all local tickets
                    Me(eDBParameter.LastSyncID) = 0
                    Using myCmd As SqliteCommand = _conn.CreateCommand
                        myCmd.CommandText = "DELETE FROM BARCODE; DELETE FROM AdditionalData; DELETE FROM AdvancedRuleData; DELETE FROM Ticket; DELETE FROM Event; "
                        myCmd.ExecuteNonQuery()
                    End Using
                    Using myCmd As SqliteCommand = _conn.CreateCommand
                        myCmd.CommandText = "DELETE FROM Scan; "
                        myCmd.ExecuteNonQuery()
                    End Using
                Case eRefreshLevel.WipeDBFile
                    '' Simply wipes everything, corrupt DB file will be overwritten
                    _LastDBRefreshUTC = Date.UtcNow
                    Call CloseDBAndDelete()
                    ' The rebuilt file holds only the seeded EvacParam rows. LastSyncID is
                    ' therefore 0, and the stored environment values stay at their seeded contents
                    ' until PersistCurrentEnvironment runs again.
                    Call OpenOrCreateDBAndInitialize()
            End Select
            Me.StoredEventListHash(0) = ""
            Call Me.RefreshEventCacheFromDB()
            Call Me.ClearEntryStatsCacheAfterDBRefresh()

            Log("DB refresh succesful with refreshLevel " & refreshLevel.ToString)
        Catch ex As Exception
            Log("DB refresh failed with refreshLevel " & refreshLevel.ToString & ": " & ex.ToString)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Initial DB creation.
    ''' </summary>
    Private Sub ExecuteCreateScripts()
        ' One command object is reused for every statement, each executed separately; any failure
        ' aborts creation and propagates to OpenOrCreateDBAndInitialize.
        Using myCmd As SqliteCommand = _conn.CreateCommand

            '' See Version history. Current Version must be noted with any change
            myCmd.CommandText = "CREATE TABLE Ticket (   RowID INTEGER PRIMARY KEY AUTOINCREMENT , ServerTicketID int NOT NULL, ServerEventID int NOT NULL, CurAreaID int NOT NULL, ScanText nvarchar(50), AreaChangeID int NOT NULL, TSSeatInfo nvarchar(20), TSEntryText nvarchar(20), TSAreaText nvarchar(20), TSRow nvarchar(4), TSSeat nvarchar(4), OKImageMediaID int, OKSoundMediaID int, OKSpecialRGB int, NOKImageMediaID int, NOKSoundMediaID int, NOKSpecialRGB int, PriceLevel int, LastEntryArea1UTC BIGINT, LastEntryArea2UTC BIGINT, Flags int NOT NULL, SyncElementID int NOT NULL, ServerTicketUpdateDateUTC BIGINT, ValidInTimeOfDayIntervalArea1 int, ValidInTimeOfDayIntervalArea2 int, LocalEventID int NOT NULL, LastScanInfo varbinary(100), TFCustomerData varbinary(100), Initials nvarchar(20), PersonalizationStatus int, PersonalizationSettings int, GreenPassStatus int, GreenPassSettings int, GreenPassDetails varbinary(64));"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE TABLE AdvancedRuleData (   RowID INTEGER PRIMARY KEY AUTOINCREMENT , LocalTicketID int NOT NULL, EntriesInArea1 int NOT NULL, EntryHistoryArea1 varbinary(100), AllowedFromArea1UTC BIGINT, AllowedUntilArea1UTC BIGINT, MaxTotalScansArea1 int, MaxScansPerIntervalArea1 int, ValidAfterFirstScanArea1_min int, ScanIntervalArea1 int, ScanIntervalUnitArea1 int, EntriesInArea2 int NOT NULL, EntryHistoryArea2 varbinary(100), AllowedFromArea2UTC BIGINT, AllowedUntilArea2UTC BIGINT, MaxTotalScansArea2 int, MaxScansPerIntervalArea2 int, ValidAfterFirstScanArea2_min int, ScanIntervalArea2 int, ScanIntervalUnitArea2 int, FirstEntryArea1UTC BIGINT, FirstEntryArea2UTC BIGINT , LocalEventID int NOT NULL);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE TABLE AdditionalData (   RowID INTEGER PRIMARY KEY AUTOINCREMENT , ServerTicketID int NOT NULL, OwnerPublicKeyLength int, AdditionalDataLength int, OwnerPublicKey image , AdditionalData image);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE TABLE Barcode (RowID INTEGER PRIMARY KEY AUTOINCREMENT, LocalTicketID int NOT NULL, Barcode nvarchar(100) NOT NULL, AreaChangeID int NOT NULL, Type int NOT NULL, LocalEventID int NOT NULL);"
            myCmd.ExecuteNonQuery()

            '' Recreate Indexes on the table
            myCmd.CommandText = "CREATE INDEX IX_Barcode_AreaChangeID ON Barcode (Barcode, AreaChangeID);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE INDEX IX_LocalTicketID ON Barcode (LocalTicketID);"
            myCmd.ExecuteNonQuery()

            '' Index to speed blockwise delete when renewing/deleting events
            myCmd.CommandText = "CREATE INDEX CI_BC_Deleter_LocalEventID_RowID ON Barcode (LocalEventID, RowID);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE INDEX IX_ServerTicketID_AreaChangeID ON Ticket (ServerTicketID, AreaChangeID);"
            myCmd.ExecuteNonQuery()

            '' Index to speed blockwise delete when renewing/deleting events
            myCmd.CommandText = "CREATE INDEX CI_Ticket_Deleter_LocalEventID_RowID ON Ticket (LocalEventID, RowID);"
            myCmd.ExecuteNonQuery()

            '' Index applied in SI 3.24, recreate because server version has it
            myCmd.CommandText = "CREATE INDEX IX_AreaChangeIDLocalEventIDFlags ON Ticket (AreaChangeID, LocalEventID, Flags);"
            myCmd.ExecuteNonQuery()

            '' Index to speed blockwise delete when renewing/deleting events
            myCmd.CommandText = "CREATE INDEX CI_ARD_Deleter_LocalTicketID ON AdvancedRuleData (LocalTicketID, RowID);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE INDEX IX_AdvancedRuleData_LocalEventID_RowID ON AdvancedRuleData (LocalEventID, RowID);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE INDEX IX_ServerTicketID ON AdditionalData (ServerTicketID, RowID);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE TABLE Event (LocalEventID INTEGER PRIMARY KEY AUTOINCREMENT , ServerEventID int NOT NULL, IsActive bit NOT NULL, EventUUID nvarchar(50), IsUpgradeEvent bit NOT NULL, UpgradeEventID int, ActiveFromUTC BIGINT, ActiveToUTC BIGINT, EventTitle nvarchar(200), EventDateUTC BIGINT, MinSyncElementID int, OwnerPublicKeyLength int, AdditionalDataLength int, OwnerPublicKey image, AdditionalData image, TFKIdentifier int);"
            myCmd.ExecuteNonQuery()

            '' v194 additions: ScanDuration_ms (AddColumn), Index on ScanResult (Feature: Scan stats for events)
            myCmd.CommandText = "CREATE TABLE Scan (RowID INTEGER PRIMARY KEY AUTOINCREMENT , ServerTicketID int NOT NULL, ServerEventID int NOT NULL, LastKnownPositionAreaID int NOT NULL, Barcode nvarchar(100) NOT NULL, InsertDateUTC BIGINT NOT NULL, WantedSourceAreaID int NOT NULL, WantedTargetAreaID int NOT NULL, ScanResult int NOT NULL, ScanText nvarchar(50), AreaChangeID int NOT NULL, ScanDuration_ms int, PersonalizationBC nvarchar(2048), PersonalizationResult int, GreenPassResult int, GreenPassData nvarchar(2048))"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE INDEX IX_ScanResult ON Scan (ScanResult);"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "CREATE TABLE EvacParam (RowID INTEGER PRIMARY KEY AUTOINCREMENT , Parameter nvarchar(50) NOT NULL, StringParameter nvarchar(250), IntParameter int, DateParameter BIGINT, BitParameter bit)"
            myCmd.ExecuteNonQuery()

            'Initial Parameters
            myCmd.CommandText = "INSERT INTO EvacParam (Parameter, IntParameter) VALUES ('" & eDBParameter.LastSyncID.ToString & "', 0)"
            ' Parameter rows are keyed by the eDBParameter member names via ToString, so renaming
            ' a member would stop it matching the rows in existing files.
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "INSERT INTO EvacParam (Parameter, IntParameter) VALUES ('" & eDBParameter.LastTerminalNo.ToString & "', 0)"
            myCmd.ExecuteNonQuery()

            ' DatabaseVersion is seeded with the current version, which lets
            ' Internal_OpenDBAndCheckVersion accept this file on the next start.
            myCmd.CommandText = "INSERT INTO EvacParam (Parameter, IntParameter) VALUES ('" & eDBParameter.DatabaseVersion.ToString & "', " & _CURDBVERSION & ")"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "INSERT INTO EvacParam (Parameter, IntParameter) VALUES ('" & eDBParameter.LastSystemGUID.ToString & "', 0)"
            ' LastSystemGUID and MediaPath hold string values but are seeded with only an
            ' IntParameter, so their StringParameter stays NULL until PersistCurrentEnvironment
            ' sets it.
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "INSERT INTO EvacParam (Parameter, IntParameter) VALUES ('" & eDBParameter.MediaPath.ToString & "', 0)"
            myCmd.ExecuteNonQuery()

        End Using
    End Sub

    ''' <summary>
    ''' Load parameter query commands early into memory in order to minimize latencies during the scanning operations
    ''' </summary>
    Private Sub InitializeParameterCommands()
        ' Each command is created only while its field is Nothing, so repeated calls from the open
        ' path and the create path keep the first instances, bound to the connection they were
        ' created on.
        If _SetIntParam Is Nothing Then
            _SetIntParam = _conn.CreateCommand
            _SetIntParam.CommandText = "UPDATE EvacParam SET IntParameter=@Value WHERE Parameter=@Parameter"
            ' The parameter values are placeholders; each use of a command must set @Parameter,
            ' and @Value for the setters, before executing.
            _SetIntParam.Parameters.Add(New SqliteParameter("@Value", 0))
            _SetIntParam.Parameters.Add(New SqliteParameter("@Parameter", ""))
        End If

        If _GetIntParam Is Nothing Then
            _GetIntParam = _conn.CreateCommand
            _GetIntParam.CommandText = "SELECT IntParameter FROM EvacParam WHERE Parameter=@Parameter"
            _GetIntParam.Parameters.Add(New SqliteParameter("@Parameter", ""))
        End If

        If _SetStringParam Is Nothing Then
            _SetStringParam = _conn.CreateCommand
            _SetStringParam.CommandText = "UPDATE EvacParam SET StringParameter=@Value WHERE Parameter=@Parameter"
            _SetStringParam.Parameters.Add(New SqliteParameter("@Value", ""))
            _SetStringParam.Parameters.Add(New SqliteParameter("@Parameter", ""))
        End If

        If _GetStringParam Is Nothing Then
            _GetStringParam = _conn.CreateCommand
            _GetStringParam.CommandText = "SELECT StringParameter FROM EvacParam WHERE Parameter=@Parameter"
            _GetStringParam.Parameters.Add(New SqliteParameter("@Parameter", ""))
        End If

        ' Set only after all four parameter commands exist.
        _ParametercommandsInitialized = True
    End Sub

End Class
