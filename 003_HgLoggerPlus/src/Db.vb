' Keeps two SQLite files open through the shared DbConfig and DbData connections: a configuration
' database and a data database. It creates and upgrades their tables, and offers helpers that turn
' values into SQL literals, run statements and read typed results back. InitializeDb must run
' first: it opens both connections, creates the Opt table, then every other table, and fills
' FieldMetadata. Callers that pass Nothing, or the other file's connection, are routed to the
' right database; off the UI thread, or while the shared connection holds a tracked transaction or
' open reader, a clone is used and later closed by CleanUpConnection or CleanupReader. Preset
' queries are stored as SQL text, parsed by Preset and SQLStatement for editing, and paged into a
' virtual-mode DataGridView by VirtualDbCache, which keeps two pages of rows in memory.
Imports System.ComponentModel
Imports System.Text
Imports HgLoggerPlus.Db
Imports HgLoggerPlus.uHgLoggerPlusGlobal
Imports System.Data.SQLite
Imports System.Collections.Concurrent

Public Module Db
#Region "Interfaces"
    ''' <summary> Interesting database tables. </summary>
    Public Const tblOpt As String = "Opt"
    Public Const tblSerialConnections As String = "SerialConnections"
    Public Const tblFilteredColumns As String = "FilteredColumns"
    ''' <summary>
    ''' GridPreset and GridPreset1130 hold grid queries for the two instrument kinds and ChartPreset
    ''' holds chart queries; LoadPreset, LoadPresets, PresetExists and Preset.Post choose among them
    ''' by PresetMode.
    ''' </summary>
    Public Const tblGridPreset As String = "GridPreset"
    Public Const tblGridPresetColumns As String = "GridPresetColumns"
    Public Const tblGridPreset1130 As String = "GridPreset1130"
    Public Const tblGridPresetColumns1130 As String = "GridPresetColumns1130"
    Public Const tblChartPreset As String = "ChartPreset"
    Public Const tblReadings As String = "Readings"
    Public Const tblMeasurements As String = "Measurements"
    Public Const tblSensors As String = "Sensors"
    Public Const tblXi As String = "Xi2537"

    '********************************************************************************
    '* Database version numbers:                                                    *
    '*                                                                              *
    '* - TCP/IP connection stores the IP address and port number.                   *
    '* - USB connection stores the COM port.                                        *
    '* Because the IP address and TCP port columns only exist in database version 2 *
    '* or higher, connecting a TCP/IP instrument requires DB version 2.             *
    '********************************************************************************

    ''' <summary> Latest appropriate database version for TCP/IP connectivity. </summary>
    Public Const AnalyzerTCPIPDBVersion As Integer = 2

    ''' <summary> Database connectivity for configuration queries. </summary>
    Public DbConfig As New SQLiteConnection
    ''' <summary> Database connectivity for data queries. </summary>
    Public DbData As New SQLiteConnection
    ''' <summary>
    ''' Maps each connection handed out by DbConnection or ForceDbConnection to its open
    ''' transaction, or to Nothing when none was started. A key here marks that connection busy for
    ''' IsConnectionBusy. CleanUpConnection or AbortConnection removes the key and commits or rolls
    ''' back.
    ''' </summary>
    Private ConnectionTransactionList As New ConcurrentDictionary(Of SQLiteConnection, SQLiteTransaction)
    ''' <summary>
    ''' Maps each reader returned by Query to the connection it runs on. CleanupReader uses this to
    ''' find and release that connection, and IsConnectionBusy uses it to see that a connection
    ''' still has a reader open.
    ''' </summary>
    Private ReaderConnectionList As New ConcurrentDictionary(Of SQLiteDataReader, SQLiteConnection)

    ''' <summary>
    ''' Filled by InitFields; ColumnByField and ColumnByHeader search it from the front and return
    ''' the first match, so a later entry with the same name is never found.
    ''' </summary>
    Public FieldMetadata As New List(Of FieldMetadataItem)
    ''' <summary>
    ''' Offered as the dropdown values for SQLCondition.Column by ColumnConverter;
    ''' ConditionSensorColumns is offered instead when frmPresetEdit.MixedMode() is true.
    ''' </summary>
    Public ConditionColumns As New List(Of String)
    Public ConditionSensorColumns As New List(Of String)

    ''' <summary>
    ''' Holds only the path, none of the builder options that CreateBaseConnection applies;
    ''' SetPreset passes it to DbGetDataCountFaster, which opens its own short-lived connection with
    ''' it.
    ''' </summary>
    Public ReadOnly Property DataConnectionString As String
        Get
            Return String.Format("Data Source={0}", DataPath)
        End Get
    End Property

    ''' <summary>
    ''' Same form as DataConnectionString, pointing at ConfigPath.
    ''' </summary>
    Public ReadOnly Property ConfigConnectionString As String
        Get
            Return String.Format("Data Source={0}", ConfigPath)
        End Get
    End Property
#End Region

#Region "Database streamlining code"
    ''' <summary> Creation of the database configuration / metadata </summary>
    Public Sub InitializeDb()
        ' Create connection.
        CreateBaseConnection(True)
        CreateBaseConnection(False)

        'Create Options Table
        CreateTblOpt(False)

        ' Opt is never recreated, so stored options survive; it must exist before this read. A
        ' missing or zero DBVersion makes ReadInteger return 0, which marks a new database: the
        ' version is written as 2 and every other table is dropped and built again with both
        ' TCP/IP columns already in place.
        Dim lToCreate As Boolean = (ReadInteger("DBVersion", 0) = 0)
        If lToCreate Then WriteInteger("DBVersion", AnalyzerTCPIPDBVersion)
        ' Each CreateTbl call below also runs DBVersionCheck; once version 2 is stored, those
        ' checks return at once.
        CreateTblSerialConnections(lToCreate)
        CreateTblFilteredColumns(lToCreate)
        CreateTblGridPreset(lToCreate)
        CreateTblGridPresetColumns(lToCreate)
        CreateTblGridPreset1130(lToCreate)
        CreateTblGridPresetColumns1130(lToCreate)
        CreateTblChartPreset(lToCreate)
        CreateTblReadings(lToCreate)
        CreateTblMeasurements(lToCreate)
        CreateTblSensors(lToCreate)
        ' Runs once here; a second call would append a second copy of every FieldMetadata entry.
        InitFields()
    End Sub

    ''' <summary> Existing datbase connections get the necessary tables if they don't have them </summary>
    Public Sub DBVersionCheck()
        ' ReadInteger yields 0 when the key is absent, so a database without a version counts as
        ' version 0 and is upgraded.
        Dim dbVersion As Integer = Db.ReadInteger("DBVersion", 0)
        If dbVersion >= AnalyzerTCPIPDBVersion Then
            Exit Sub
        End If

        'Need DB version 2 tables for IP stuff
        Dim sql As String = "Alter Table SerialConnections Add IPAddress TEXT"
        ' Needed for SerialConnections tables created before version 2, where CREATE TABLE IF NOT
        ' EXISTS left the old column set. ExecDb discards errors, so when the column already
        ' exists the ALTER fails quietly and the next step still runs.
        ExecDb(DbConfig, sql)

        sql = "Alter Table SerialConnections Add TCPPort TEXT"
        ExecDb(DbConfig, sql)

        'Update DB version information
        WriteInteger("DBVersion", AnalyzerTCPIPDBVersion)
    End Sub
    ''' <summary>
    ''' Key/Val store behind the Read* and Write* option helpers. Key is unique and
    ''' case-insensitive, which lets WriteString's REPLACE INTO overwrite an existing option instead
    ''' of adding a second row.
    ''' </summary>
    Public Sub CreateTblOpt(Recreate As Boolean)
        Dim tbl As String = tblOpt
        ' Recreate drops the table so the CREATE below builds it empty with the current column
        ' set. Without Recreate, CREATE TABLE IF NOT EXISTS leaves an existing table and its rows
        ' untouched; the other CreateTbl methods follow the same pattern.
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "Key TEXT NOT NULL UNIQUE COLLATE NOCASE," &
            "Val TEXT COLLATE NOCASE," &
             "CONSTRAINT pk" & tbl & " PRIMARY KEY (Key));"
        ExecDb(DbConfig, SQL)
    End Sub

    ''' <summary>
    ''' One row per configured instrument connection, keyed by Name. New tables get IPAddress and
    ''' TCPPort from the CREATE itself; older tables get them from DBVersionCheck.
    ''' </summary>
    Public Sub CreateTblSerialConnections(Recreate As Boolean)
        Dim tbl As String = tblSerialConnections
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")

        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "Name TEXT NOT NULL UNIQUE COLLATE NOCASE," &
            "Hardware INTEGER," &
            "Enabled INTEGER," &
            "Paused INTEGER," &
            "COMPort TEXT COLLATE NOCASE," &
            "Baudrate INTEGER," &
            "DataPath TEXT COLLATE NOCASE," &
            "FilePrefix TEXT COLLATE NOCASE," &
            "SensorFilePrefix TEXT COLLATE NOCASE," &
            "FileExtension TEXT COLLATE NOCASE," &
            "ExportInterval INTEGER," &
            "COMPort1130 TEXT COLLATE NOCASE," &
            "Has1135 INTEGER," &
            "IPAddress TEXT," &
            "TCPPort TEXT," &
            "CONSTRAINT pk" & tbl & " PRIMARY KEY (Name));"
        ExecDb(DbConfig, SQL)

        ' Runs on every start. Once EnableDataComPlugin exists, the ALTER fails inside ExecDb and
        ' is ignored, so existing rows keep their values and new tables get the column with
        ' default 1.
        Dim SQL2 As String = "ALTER TABLE " & tbl & " ADD COLUMN EnableDataComPlugin INTEGER DEFAULT 1"
        ExecDb(DbConfig, SQL2)

        ' Reads DBVersion from Opt, which InitializeDb creates before any of these methods run.
        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' One row per grid column index, with three integer flags; as an INTEGER PRIMARY KEY,
    ''' ColumnIndex is also the SQLite rowid.
    ''' </summary>
    Public Sub CreateTblFilteredColumns(Recreate As Boolean)
        Dim tbl As String = tblFilteredColumns
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "ColumnIndex INTEGER PRIMARY KEY," &
            "IsConc INTEGER," &
            "Cart INTEGER," &
            "EventSet INTEGER);"
        ExecDb(DbConfig, SQL)
        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' Holds named 2537 grid queries as SQL text. VirtualDbCache.SetPreset replaces the placeholder
    ''' [HgLoggerPlusConnectionName] with the quoted connection name before the query runs.
    ''' </summary>
    Public Sub CreateTblGridPreset(Recreate As Boolean)
        Dim tbl As String = tblGridPreset
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String

        ' Checked before the CREATE, because afterwards the table always exists. At that point a
        ' new table, which needs the default presets, could no longer be told from an existing
        ' one.
        Dim tableExists As Boolean = Db.TableExists(tbl, True)

        SQL = "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "Name TEXT NOT NULL UNIQUE COLLATE NOCASE," &
            "SQL TEXT NOT NULL," &
            "CONSTRAINT pk" & tbl & " PRIMARY KEY (Name));"
        ExecDb(DbConfig, SQL)

        'Create presets only if they didn't exist before
        If Not tableExists Then
            ' DbConnection with StartTransaction opens a transaction on the chosen config
            ' connection. PostConfig hands that same connection to ExecConfig unchanged, so all
            ' three REPLACE statements land in the transaction, and CleanUpConnection commits it.
            Dim connection As SQLiteConnection = DbConnection(True, True)
            PostConfig(connection, tbl, {"Name", "SQL"},
                "Transmission lines",
                "SELECT Readings.TransmissionLine " &
                "FROM Readings " &
                "WHERE Readings.Name=[HgLoggerPlusConnectionName] " &
                "ORDER BY Readings.InstrumentRxTimeLocal")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "Sample Measurements",
                "SELECT Measurements.InstrumentTime,Measurements.InstrumentActivity,Measurements.InstrumentCartridge,Measurements.InstrumentDesorbtionFlag,Measurements.InstrumentEventFlag,Measurements.InstrumentSampleVolume,Measurements.InstrumentPeakArea,Measurements.InstrumentConcentration " &
                "FROM Measurements " &
                "WHERE Measurements.Name=[HgLoggerPlusConnectionName] " &
                "ORDER BY Measurements.InstrumentTime")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "Stability",
                "SELECT Measurements.InstrumentTime,Measurements.InstrumentActivity,Measurements.InstrumentCartridge,Measurements.InstrumentDesorbtionFlag,Measurements.InstrumentEventFlag,Measurements.InstrumentBaselineStdDev,Measurements.InstrumentConcentration " &
                "FROM Measurements " &
                "WHERE Measurements.Name=[HgLoggerPlusConnectionName] " &
                "ORDER BY Measurements.InstrumentTime")
            CleanUpConnection(connection)
        Else
            ' Existing table: only the Transmission lines preset is written again. REPLACE INTO
            ' overwrites any stored row of that name, restoring its default SQL.
            Dim connection As SQLiteConnection = DbConnection(True, False)
            PostConfig(connection, tbl, {"Name", "SQL"},
                "Transmission lines",
                "SELECT Readings.TransmissionLine " &
                "FROM Readings " &
                "WHERE Readings.Name=[HgLoggerPlusConnectionName] " &
                "ORDER BY Readings.InstrumentRxTimeLocal")
            Dim cmd As SQLiteCommand = New SQLiteCommand(connection)
            ' Renames a preset stored as Activity to Sample Measurements and changes nothing when
            ' no such row exists. This command runs directly, so unlike ExecDb an SQL error here
            ' reaches the caller.
            cmd.CommandText = "Update GridPreset set Name = 'Sample Measurements' Where Name = 'Activity'"
            cmd.ExecuteNonQuery()
            CleanUpConnection(connection)
        End If

        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' Column widths per preset; the composite key allows one width per column index for each pair
    ''' of Name and Preset.
    ''' </summary>
    Public Sub CreateTblGridPresetColumns(Recreate As Boolean)
        Dim tbl As String = tblGridPresetColumns
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "Name TEXT NOT NULL COLLATE NOCASE," &
            "Preset TEXT NOT NULL COLLATE NOCASE," &
            "Idx INTEGER," &
            "Width INTEGER," &
            "CONSTRAINT pk" & tbl & " PRIMARY KEY (Name,Preset,Idx));"
        ExecDb(DbConfig, SQL)
        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' Same seeding pattern as CreateTblGridPreset, for the 1130 grids: defaults are inserted only
    ''' when the table did not exist beforehand.
    ''' </summary>
    Public Sub CreateTblGridPreset1130(Recreate As Boolean)
        Dim tbl As String = tblGridPreset1130
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String
        Dim tableExists As Boolean = Db.TableExists(tbl, True)
        SQL = "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "Name TEXT NOT NULL UNIQUE COLLATE NOCASE," &
            "SQL TEXT NOT NULL," &
             "CONSTRAINT pk" & tbl & " PRIMARY KEY (Name));"
        ExecDb(DbConfig, SQL)

        'Create presets only if they didn't exist before
        If Not tableExists Then
            Dim connection As SQLiteConnection = DbConnection(True, True)
            ' The SQL value [Sensor view] is a bracketed marker rather than a query; LoadPresets
            ' skips rows whose SQL starts with '[', and Preset.Parse leaves them unparsed.
            PostConfig(connection, tbl, {"Name", "SQL"}, "Sensor view", "[Sensor view]")
            PostConfig(connection, tblGridPreset1130, {"Name", "SQL"},
                       "Temperatures",
                       "SELECT Sensors.ComputerRxTimeLocal,Sensors.Denuder,Sensors.SampleLine,Sensors.ExternalHeater,Sensors.Particulate,Sensors.Pyrolizer " &
                       "FROM Sensors " &
                       "WHERE Sensors.Name=[HgLoggerPlusConnectionName] " &
                       "ORDER BY Sensors.ComputerRxTimeLocal")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "1130",
                "SELECT Sensors.ComputerRxTimeLocal,Sensors.Denuder,Sensors.SampleLine,Sensors.ExternalHeater,Sensors.SampleFlow " &
                "FROM Sensors " &
                "WHERE Sensors.Name=[HgLoggerPlusConnectionName] " &
                "ORDER BY Sensors.ComputerRxTimeLocal")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "1135",
                "SELECT Sensors.ComputerRxTimeLocal,Sensors.Particulate,Sensors.Pyrolizer " &
                "FROM Sensors " &
                "WHERE Sensors.Name=[HgLoggerPlusConnectionName] " &
                "ORDER BY Sensors.ComputerRxTimeLocal")
            CleanUpConnection(connection)
        End If
        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' Column widths for the 1130 grid presets, keyed the same way as GridPresetColumns.
    ''' </summary>
    Public Sub CreateTblGridPresetColumns1130(Recreate As Boolean)
        Dim tbl As String = tblGridPresetColumns1130
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "Name TEXT NOT NULL COLLATE NOCASE," &
            "Preset TEXT NOT NULL COLLATE NOCASE," &
            "Idx INTEGER," &
            "Width INTEGER," &
            "CONSTRAINT pk" & tbl & " PRIMARY KEY (Name,Preset,Idx));"
        ExecDb(DbConfig, SQL)
        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' Chart presets; a new table is seeded with six defaults. The last one joins Sensors to
    ''' Measurements through Sensors.IDMeasurement, so each sensor row carries the concentration of
    ''' its linked measurement, or NULL when none matches.
    ''' </summary>
    Public Sub CreateTblChartPreset(Recreate As Boolean)
        Dim tbl As String = tblChartPreset
        If Recreate Then ExecDb(DbConfig, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String
        Dim tableExists As Boolean = Db.TableExists(tbl, True)

        SQL =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "Name TEXT NOT NULL UNIQUE COLLATE NOCASE," &
            "SQL TEXT NOT NULL," &
             "CONSTRAINT pk" & tbl & " PRIMARY KEY (Name));"
        ExecDb(DbConfig, SQL)

        'Create presets only if they didn't exist before
        If Not tableExists Then
            Dim connection As SQLiteConnection = DbConnection(True, True)
            PostConfig(connection, tbl, {"Name", "SQL"},
                "Concentration",
                "SELECT Measurements.InstrumentTime,Measurements.InstrumentConcentration " &
                "FROM Measurements " &
                "WHERE Name=[HgLoggerPlusConnectionName] " &
                    "ORDER BY Measurements.InstrumentTime")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "2537 Stability",
                "SELECT Measurements.InstrumentTime,Measurements.InstrumentEventFlag,Measurements.InstrumentBaselineStdDev,Measurements.InstrumentConcentration " &
                "FROM Measurements " &
                "WHERE Measurements.Name=[HgLoggerPlusConnectionName] " &
                    "ORDER BY Measurements.InstrumentTime")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "Temperatures",
                "SELECT Sensors.ComputerRxTimeLocal,Sensors.Denuder,Sensors.SampleLine,Sensors.ExternalHeater,Sensors.Particulate,Sensors.Pyrolizer " &
                "FROM Sensors " &
                "WHERE Sensors.Name=[HgLoggerPlusConnectionName] " &
                    "ORDER BY Sensors.ComputerRxTimeLocal")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "1130",
                "SELECT Sensors.ComputerRxTimeLocal,Sensors.Denuder,Sensors.SampleLine,Sensors.ExternalHeater,Sensors.SampleFlow " &
                "FROM Sensors " &
                "WHERE Sensors.Name=[HgLoggerPlusConnectionName] " &
                    "ORDER BY Sensors.ComputerRxTimeLocal")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "1135",
                "SELECT Sensors.ComputerRxTimeLocal,Sensors.Particulate,Sensors.Pyrolizer " &
                "FROM Sensors " &
                "WHERE Sensors.Name=[HgLoggerPlusConnectionName] " &
                    "ORDER BY Sensors.ComputerRxTimeLocal")
            PostConfig(connection, tbl, {"Name", "SQL"},
                "External heater & Concentration",
                "SELECT Sensors.ComputerRxTimeLocal,Sensors.ExternalHeater,Measurements.InstrumentConcentration " &
                "FROM Sensors LEFT JOIN Measurements " &
                "ON Measurements.ID = Sensors.IDMeasurement " &
                "WHERE Sensors.Name=[HgLoggerPlusConnectionName] " &
                    "ORDER BY Sensors.ComputerRxTimeLocal")
            CleanUpConnection(connection)

            'Also create the presets' reduction tables now that we have defined them.
            CreateReductionTable(Nothing, tbl, "Concentration")
            CreateReductionTable(Nothing, tbl, "2537 Stability")
            CreateReductionTable(Nothing, tbl, "Temperatures")
            CreateReductionTable(Nothing, tbl, "1130")
            CreateReductionTable(Nothing, tbl, "1135")
            ' Unlike the other CreateTbl methods, this one runs the version check only when the
            ' table was new.
            DBVersionCheck()
        End If
    End Sub

    ''' <summary>
    ''' One row per received transmission line, in the data database; the index on
    ''' InstrumentRxTimeLocal serves the ORDER BY of the Transmission lines preset.
    ''' </summary>
    Public Sub CreateTblReadings(Recreate As Boolean)
        Dim tbl As String = tblReadings
        If Recreate Then ExecDb(DbData, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "ID Guid PRIMARY KEY," &
            "Name TEXT NOT NULL COLLATE NOCASE," &
            "InstrumentRxTimeLocal INTEGER," &
            "ComputerRxTimeLocal INTEGER," &
            "TransmissionLine TEXT," &
            "CONSTRAINT pk" & tbl & " UNIQUE (ID));"
        ExecDb(DbData, SQL)
        ExecDb(DbData, "CREATE INDEX IF NOT EXISTS idxReadingsInstrumentRxTimeLocal ON Readings(InstrumentRxTimeLocal)")
        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' ON CONFLICT IGNORE makes a plain INSERT with an already stored ID be skipped rather than
    ''' fail. The unique index on (Name, InstrumentTime, InstrumentActivity) has no conflict clause.
    ''' The REPLACE INTO that PostData issues overrides both, so a row repeating those three values,
    ''' or the ID, deletes the older row and stores the new one.
    ''' </summary>
    Public Sub CreateTblMeasurements(Recreate As Boolean)
        Dim tbl As String = tblMeasurements
        If Recreate Then ExecDb(DbData, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "ID Guid PRIMARY KEY," &
            "Name TEXT COLLATE NOCASE," &
            "Label TEXT COLLATE NOCASE," &
            "InstrumentTime INTEGER," &
            "InstrumentRxTimeLocal INTEGER," &
            "InstrumentRxTimeUTC INTEGER," &
            "InstrumentTimeUnix INTEGER," &
            "InstrumentRxTimeUnixLocal INTEGER," &
            "InstrumentRxTimeUnixUTC INTEGER," &
            "InstrumentActivity TEXT COLLATE NOCASE," &
            "InstrumentCartridge TEXT COLLATE NOCASE," &
            "InstrumentZeroSubtraction INTEGER," &
            "InstrumentDesorbtionFlag TEXT COLLATE NOCASE," &
            "InstrumentEventFlag INTEGER," &
            "InstrumentABCycle INTEGER," &
            "InstrumentSampleVolume REAL," &
            "InstrumentBaselineVoltage REAL," &
            "InstrumentBaselineStdDev REAL," &
            "InstrumentPeakMaxVoltage REAL," &
            "InstrumentPeakArea REAL," &
            "InstrumentConcentration REAL," &
            "CONSTRAINT pk" & tbl & " UNIQUE (ID) ON CONFLICT IGNORE);"
        ExecDb(DbData, SQL)
        ExecDb(DbData, "CREATE INDEX IF NOT EXISTS idxInstrumentRxTimeLocal ON Measurements(InstrumentRxTimeLocal)")
        ExecDb(DbData, "CREATE INDEX IF NOT EXISTS idxInstrumentTime ON Measurements(InstrumentTime)")
        ExecDb(DbData, "CREATE UNIQUE INDEX IF NOT EXISTS idxMeasurementUnique ON Measurements(Name, InstrumentTime, InstrumentActivity)")
        DBVersionCheck()
    End Sub

    ''' <summary>
    ''' Sensor snapshots, unique per (Name, ComputerRxTimeLocal), so a REPLACE INTO with the same
    ''' name and time overwrites the earlier row. IDMeasurement links a snapshot to Measurements.ID
    ''' for the joined chart preset.
    ''' </summary>
    Public Sub CreateTblSensors(Recreate As Boolean)
        Dim tbl As String = tblSensors
        If Recreate Then ExecDb(DbData, "DROP TABLE IF EXISTS " & tbl & ";")
        Dim SQL As String =
            "CREATE TABLE IF NOT EXISTS " & tbl & " (" &
            "ID Guid PRIMARY KEY," &
            "Name TEXT NOT NULL COLLATE NOCASE," &
            "ComputerRxTimeLocal INTEGER," &
            "Denuder REAL," &
            "DenuderSp1 REAL," &
            "DenuderSp2 REAL," &
            "SampleLine REAL," &
            "SampleLineSp1 REAL," &
            "SampleLineSp2 REAL," &
            "ExternalHeater REAL," &
            "ExternalHeaterSp1 REAL," &
            "ExternalHeaterSp2 REAL," &
            "Case1130 REAL," &
            "Case1130Sp1 REAL," &
            "Case1130Sp2 REAL," &
            "SampleFlow REAL," &
            "Particulate REAL," &
            "ParticulateSp1 REAL," &
            "ParticulateSp2 REAL," &
            "Pyrolizer REAL," &
            "PyrolizerSp1 REAL," &
            "PyrolizerSp2 REAL," &
            "Case1135 REAL," &
            "Case1135Sp1 REAL," &
            "Case1135Sp2 REAL," &
            "IDMeasurement Guid," &
            "CONSTRAINT pk" & tbl & " UNIQUE (ID));"
        ExecDb(DbData, SQL)
        ExecDb(DbData, "CREATE UNIQUE INDEX IF NOT EXISTS idxSensorsUnique ON Sensors(Name,ComputerRxTimeLocal)")
        ExecDb(DbData, "CREATE INDEX IF NOT EXISTS idxSensorsTime ON Sensors(ComputerRxTimeLocal)")
        DBVersionCheck()
    End Sub

    ''' <summary> Reads or creates the database configuration / metadata </summary>
    Public Sub CreateBaseConnection(IsConfig As Boolean)
        ' Configure initial connections.
        Dim builder As New SQLiteConnectionStringBuilder With {
            .FailIfMissing = False,
            .DefaultTimeout = 30, 'sec - wait no longer than 30 sec (too busy)
            .BinaryGUID = False,
            .DateTimeFormat = SQLiteDateFormats.Ticks,
            .ForeignKeys = True,
            .DateTimeKind = DateTimeKind.Local,
            .JournalMode = SQLiteJournalModeEnum.Wal,  'Write ahead logging: don't block data in and query out
            .LegacyFormat = False
        }

        ' Both connections share these options. A missing file is created, GUIDs are stored as
        ' text (which is why DBGuidDef reads them with GetString), and DateTime values are stored
        ' as ticks. WAL journaling lets reads proceed while a write is in progress, and
        ' DefaultTimeout bounds how long a command waits on a locked database.
        If IsConfig Then
            builder.DataSource = ConfigPath
            DbConfig.ConnectionString = builder.ConnectionString
            DbConfig.Open()
            ' case_sensitive_like=0 makes LIKE compare ASCII letters without regard to case on
            ' this connection.
            ExecPragma(DbConfig, "PRAGMA case_sensitive_like=0")
        Else
            builder.DataSource = DataPath
            DbData.ConnectionString = builder.ConnectionString
            DbData.Open()
            ExecPragma(DbData, "PRAGMA case_sensitive_like=0")
        End If
    End Sub
    ''' <summary> Safely closes the database(s). </summary>
    ''' <remarks> Near the program close, close the database connector. </remarks>
    Public Sub CloseDB()
        ' Only the two shared connections are closed here; clones handed out by DbConnection,
        ' ForceDbConnection or the Query helpers are closed by their own clean-up calls.
        DbConfig.Close()
        DbData.Close()
    End Sub

    ''' <summary>
    ''' Example: "1130" gives "_1130Reduced", "2537 Stability" "_2537_StabilityReduced". The prefix
    ''' and the underscores keep the name usable as an unquoted identifier.
    ''' </summary>
    Public Function ReductionTableName(APreset As String) As String
        Return "_" & APreset.Replace(" ", "_") & "Reduced"
    End Function

    ''' <summary> Automatically creates a reduction table based on an existing SQL preset. </summary>
    Public Sub CreateReductionTable(AConnection As SQLiteConnection, ATable As String, APreset As String)
        ' Requires the preset to exist with at least one column. An empty or missing SQL makes
        ' SQLColumns return an empty array, and the unguarded sqlColumns(0) below then throws.
        Dim sqlColumns As String() = Db.SQLColumns(PresetSQL(ATable, APreset))
        Dim sql As New StringBuilder

        sql.Append("CREATE TABLE IF NOT EXISTS ")
        sql.Append(ReductionTableName(APreset))
        sql.Append(" (")
        ' The first preset column becomes the INTEGER key of the reduction table, and every other
        ' column except ID becomes REAL. For the Concentration preset this gives one INTEGER
        ' column from InstrumentTime and one REAL column from InstrumentConcentration, followed by
        ' Name and Interval.
        sql.Append(PropertyOnly(sqlColumns(0)))
        sql.Append(" INTEGER")
        Dim column As String
        For i As Integer = 1 To sqlColumns.GetUpperBound(0)
            column = PropertyOnly(sqlColumns(i))
            If Not column.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                sql.Append(",")
                sql.Append(column)
                sql.Append(" REAL")
            End If
        Next
        ' Name and Interval are added to every reduction table. The unique index built next covers
        ' (Name, first column) only, so there is one row per connection name and time value
        ' regardless of Interval.
        sql.Append(",Name TEXT NOT NULL COLLATE NOCASE,Interval INTEGER);")
        ' ExecData treats Nothing, or a config connection, as a request for the data database.
        ExecData(AConnection, sql.ToString)

        sql.Clear()
        sql.Append("CREATE UNIQUE INDEX IF NOT EXISTS idx_")
        sql.Append(ReductionTableName(APreset))
        sql.Append("Unique ON ")
        sql.Append(ReductionTableName(APreset))
        sql.Append("(Name,")
        sql.Append(PropertyOnly(sqlColumns(0)))
        sql.Append(")")

        ExecData(AConnection, sql.ToString)
    End Sub

    ''' <summary> Gets a float number in the string format expected by SQLite. </summary>
    Public Function FloatToSQLite(AVal As Double) As String
        ' ToString follows the current culture, so a decimal comma must become a point for SQL:
        ' with ',' as separator, 3.5 first prints as 3,5 and is returned as 3.5.
        Dim Res As String = AVal.ToString
        Dim sep As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        If Not sep.Equals(".") Then Res = Res.Replace(sep, ".")
        Return Res
    End Function

    ''' <summary> Returns a default value if a database boolean is stored as NULL. </summary>
    ''' <param name="AReader"> SQLite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> Boolean value. </returns>
    Public Function DBBooleanDef(AReader As SQLiteDataReader, idx As Integer, Optional ADefault As Boolean = False) As Boolean
        ' -1 doubles as the marker for NULL or unreadable, so a stored -1 also yields ADefault;
        ' any other value is True unless it is 0.
        Dim lRes As Integer = DBInt32Def(AReader, idx, -1)
        Return (If(lRes = -1, ADefault, lRes <> 0))
    End Function

    ''' <summary> Returns a default value if a database double is stored as NULL. </summary>
    ''' <param name="Reader"> SQlite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> Double value. </returns>
    Public Function DBDoubleDef(Reader As SQLiteDataReader, idx As Integer, Optional ADefault As Double = Double.NaN) As Double
        Try
            ' GetDouble throws on a NULL column, as on values it cannot convert. Every exception
            ' maps to ADefault, so callers cannot tell NULL from a read error.
            Dim FResult As Double = Reader.GetDouble(idx)
            Return FResult
        Catch ex As Exception
            Return ADefault
        End Try
    End Function

    ''' <summary> Returns a default value if a database integer is stored as NULL. </summary>
    ''' <param name="Reader"> SQlite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> Integer value. </returns>
    Public Function DBInt32Def(Reader As SQLiteDataReader, idx As Integer, Optional ADefault As Integer = Integer.MinValue) As Integer
        Try
            ' Same pattern: any exception from GetInt32, a NULL column included, returns ADefault,
            ' which is Integer.MinValue unless the caller gives one.
            Dim FResult As Integer = Reader.GetInt32(idx)
            Return FResult
        Catch
            Return ADefault
        End Try
    End Function

    ''' <summary> Returns a default value if a database long is stored as NULL. </summary>
    ''' <param name="Reader"> SQlite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> Long value. </returns>
    Public Function DBLongDef(Reader As SQLiteDataReader, idx As Integer, Optional ADefault As Long = InvalidLong) As Long
        Try
            ' Same pattern with GetInt64; the default is InvalidLong.
            Dim FResult As Long = Reader.GetInt64(idx)
            Return FResult
        Catch
            Return ADefault
        End Try
    End Function

    ''' <summary> Returns a default value if a database string is stored as NULL. </summary>
    ''' <param name="Reader"> SQlite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> String value. </returns>
    Public Function DBStringDef(Reader As SQLiteDataReader, idx As Integer, Optional ADefault As String = "-") As String
        Try
            ' Defaults to '-', the placeholder ExportField and FormatField also use for missing
            ' values.
            Dim FResult As String = Reader.GetString(idx)
            Return FResult
        Catch
            Return ADefault
        End Try
    End Function

    ''' <summary> Returns a default value if a database datetime is stored as NULL. </summary>
    ''' <param name="Reader"> SQlite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> DateTime value. </returns>
    Public Function DBDateTimeDef(Reader As SQLiteDataReader, idx As Integer, Optional ADefault As Long = 0) As DateTime
        Try
            ' Values are stored as ticks, so the integer becomes a DateTime directly; the default
            ' 0 gives DateTime.MinValue.
            Dim FResult As New DateTime(Reader.GetInt64(idx))
            Return FResult
        Catch
            Return New DateTime(ADefault)
        End Try
    End Function

    ''' <summary> Returns a default value if a database time span is stored as NULL. </summary>
    ''' <param name="Reader"> SQlite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> Time span value. </returns>
    Public Function DBTimeSpanDef(Reader As SQLiteDataReader, idx As Integer, Optional ADefault As Long = InvalidTimeSpanTicks) As TimeSpan
        Try
            ' Same tick storage as DateTime; ADefault is a tick count, not a TimeSpan.
            Dim FResult As New TimeSpan(Reader.GetInt64(idx))
            Return FResult
        Catch
            Return New TimeSpan(ADefault)
        End Try
    End Function

    ''' <summary> Returns a default value if a database ID is stored as NULL. </summary>
    ''' <param name="Reader"> SQlite data reader. </param>
    ''' <param name="ADefault"> Default value. </param>
    ''' <returns> String value. </returns>
    Public Function DBGuidDef(Reader As SQLiteDataReader, idx As Integer, Optional ADefault As String = "{DF5CA164-2F0B-496C-97ED-4810196077BF}") As Guid
        Try
            ' GUIDs are stored as text because the connection sets BinaryGUID to False. A NULL or
            ' unparsable value yields a Guid built from ADefault, the same literal GuidToSQLite
            ' writes for a null Guid.
            Dim FResult As New Guid(Reader.GetString(idx))
            Return FResult
        Catch
            Return New Guid(ADefault)
        End Try
    End Function

    ''' <summary> Gets a boolean in the string format expected by SQLite. </summary>
    ''' <remarks> There is no actual type "boolean" in SQLite. </remarks>
    Public Function BooleanToSQLite(AVal As Boolean) As String
        ' Booleans become integer text through BooleanIntegerToString, and DBBooleanDef reads them
        ' back with GetInt32.
        Return BooleanIntegerToString(AVal)
    End Function

    ''' <summary> Gets an integer number in the string format expected by SQLite. </summary>
    Public Function IntegerToSQLite(AVal As Integer) As String
        ' Returns the literal NULL when IsNullInteger flags the value; otherwise the implicit
        ' conversion to the String return type writes the decimal digits. The Id, Index and Long
        ' variants below follow the same pattern.
        Return If(IsNullInteger(AVal), "NULL", AVal)
    End Function

    ''' <summary> Gets an ID value in the string format expected by SQLite. </summary>
    Public Function IDToSQLite(AVal As Integer) As String
        Return If(IsNullID(AVal), "NULL", AVal)
    End Function

    ''' <summary> Gets an index value in the string format expected by SQLite. </summary>
    Public Function IndexToSQLite(AVal As Integer) As String
        Return If(IsNullIndex(AVal), "NULL", AVal)
    End Function

    ''' <summary> Gets a long number in the string format expected by SQLite. </summary>
    Public Function LongToSQLite(AVal As Long) As String
        Return If(IsNullLong(AVal), "NULL", AVal)
    End Function

    ''' <summary> Gets a double in the string format expected by SQLite. </summary>
    Public Function DoubleToSQLite(AVal As Double) As String
        ' Doubles go through FloatToSQLite so the decimal separator is always a point; Singles
        ' below do the same.
        Return If(IsNullDouble(AVal), "NULL", FloatToSQLite(AVal))
    End Function

    ''' <summary> Gets a single in the string format expected by SQLite. </summary>
    Public Function SingleToSQLite(AVal As Single) As String
        Return If(IsNullSingle(AVal), "NULL", FloatToSQLite(AVal))
    End Function

    ''' <summary> Gets a string in the string format expected by SQLite. </summary>
    Public Function StringToSQLite(AVal As String) As String
        ' Quotes are doubled so the value stays one SQL string literal: it's becomes 'it''s'.
        Return If(IsNullString(AVal), "NULL", "'" & AVal.Replace("'", "''") & "'")
    End Function

    ''' <summary> Gets a datetime in the string format expected by SQLite. </summary>
    Public Function DateTimeToSQLite(AVal As DateTime) As String
        ' Written as the tick count, matching the Ticks date format of the connection and
        ' DBDateTimeDef.
        Return If(IsNullDateTime(AVal), "NULL", AVal.Ticks)
    End Function

    ''' <summary> Get timespan value to SQLite. </summary>
    Public Function TimeSpanToSQLite(AVal As TimeSpan) As String
        Return If(IsNullTimeSpan(AVal), "NULL", AVal.Ticks)
    End Function

    ''' <summary> Get ID value to SQLite. </summary>
    Public Function GuidToSQLite(AVal As Guid) As String
        ' The "N" format gives 32 hex digits without hyphens or braces, which the Guid(String)
        ' constructor in DBGuidDef accepts. A null Guid is written as the same fixed literal that
        ' DBGuidDef uses as its default.
        Return If(IsNullGuid(AVal), StringToSQLite("{DF5CA164-2F0B-496C-97ED-4810196077BF}"), StringToSQLite(AVal.ToString("N")))
    End Function

    ''' <summary> Gets an Object parsed to the type of object in the string format expected by SQLite. </summary>
    Public Function ObjectToSQLite(AVal As Object) As String

        If AVal Is Nothing Then
            Return "NULL"
        Else
            ' Type tests run in this order and the first match wins. An Enum that matches none of
            ' them is written as its Integer value, and anything else falls back to CStr without
            ' quoting.
            If IsBoolean(AVal) Then
                Return BooleanToSQLite(CBool(AVal))
            ElseIf IsInteger(AVal) Then
                Return IntegerToSQLite(CInt(AVal))
            ElseIf IsLong(AVal) Then
                Return LongToSQLite(CLng(AVal))
            ElseIf IsDouble(AVal) Then
                Return DoubleToSQLite(CDbl(AVal))
            ElseIf IsSingle(AVal) Then
                Return SingleToSQLite(CSng(AVal))
            ElseIf IsString(AVal) Then
                Return StringToSQLite(CStr(AVal))
            ElseIf IsDateTime(AVal) Then
                Return DateTimeToSQLite(CDate(AVal))
            ElseIf IsTimeSpan(AVal) Then
                Return TimeSpanToSQLite(CType(AVal, TimeSpan))
            ElseIf IsGUID(AVal) Then
                Return GuidToSQLite(CType(AVal, Guid))

            ElseIf AVal.GetType.IsEnum Then
                Return CStr(CInt(AVal))
            Else
                Return CStr(AVal)
            End If
        End If
    End Function

    ''' <summary> Generic query, no silent version is needed for unsilent version </summary>
    Public Sub ExecDb(AConnection As SQLiteConnection, SQL As String)

        ' Every exception is caught and dropped, so callers never learn whether the statement ran.
        ' Repeated ALTER TABLE statements, which fail once the column exists, are absorbed here.
        Using cmd As New SQLiteCommand(AConnection)
            Try
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
                Return
            Catch ex As Exception
                Dim ErrorMessage As String
                ErrorMessage = ex.Message
                Return
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Routes a statement to the config database. A connection that is Nothing or points at the
    ''' data file is replaced by DbConfig. A clone of DbConfig is used instead when the call comes
    ''' off the UI thread or DbConfig is busy; that clone is closed and disposed in Finally, while a
    ''' connection the caller passed is left open.
    ''' </summary>
    Public Sub ExecConfig(AConnection As SQLiteConnection, SQL As String)
        Dim mustClose As Boolean = False

        Try
            If AConnection Is Nothing OrElse IsDataConnection(AConnection) Then
                If frmHgLoggerPlus.InvokeRequired Or IsConnectionBusy(DbConfig) Then
                    AConnection = CType(DbConfig.Clone(), SQLiteConnection)
                    mustClose = True
                Else
                    AConnection = DbConfig
                End If
            End If

            ExecDb(AConnection, SQL)
        Finally
            If mustClose Then
                AConnection.Close()
                AConnection.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of ExecConfig for the data database: Nothing, or a config connection, is replaced by
    ''' DbData or by a clone of it.
    ''' </summary>
    Public Sub ExecData(AConnection As SQLiteConnection, SQL As String)
        Dim mustClose As Boolean = False

        Try
            If AConnection Is Nothing OrElse IsConfigConnection(AConnection) Then
                If frmHgLoggerPlus.InvokeRequired Or IsConnectionBusy(DbData) Then
                    AConnection = CType(DbData.Clone(), SQLiteConnection)
                    mustClose = True
                Else
                    AConnection = DbData
                End If
            End If

            ExecDb(AConnection, SQL)
        Finally
            If mustClose Then
                AConnection.Close()
                AConnection.Dispose()
            End If
        End Try
    End Sub

    ''' <summary> Used for inserting Config database table info </summary>
    Public Sub PostConfig(AConnection As SQLiteConnection, ATable As String, Columns As String(), ParamArray Params As Object())
        ' SQLReplace builds a REPLACE INTO, so a row whose unique key matches is replaced rather
        ' than duplicated.
        ExecConfig(AConnection, SQLReplace(ATable, Columns, Params))
    End Sub

    ''' <summary> Used for inserting Data database table info </summary>
    Public Sub PostData(AConnection As SQLiteConnection, ATable As String, Columns As String(), ParamArray Params As Object())
        ExecData(AConnection, SQLReplace(ATable, Columns, Params))
    End Sub

    ''' <summary>
    ''' Opens the connection if it is closed and registers the reader against it. The reader must be
    ''' released with CleanupReader to remove that registration; until then the connection counts as
    ''' busy. Any failure, or a Nothing connection, returns Nothing.
    ''' </summary>
    Public Function Query(AConnection As SQLiteConnection, SQL As String) As SQLiteDataReader
        Try
            If Not IsNothing(AConnection) Then
                If AConnection.State <> ConnectionState.Open Then AConnection.Open()
                Dim cmd As New SQLiteCommand(AConnection) With {
                        .CommandText = SQL
                        }
                Dim reader As SQLiteDataReader = cmd.ExecuteReader()
                ReaderConnectionList.TryAdd(reader, AConnection)
                Return reader
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A clone made here is not closed by this method. It travels with the reader in
    ''' ReaderConnectionList and is closed when the caller runs CleanupReader with IncludeConnection
    ''' True, which is why the scalar helpers pass AConnection Is Nothing.
    ''' </summary>
    Public Function QueryConfig(AConnection As SQLiteConnection, SQL As String) As SQLiteDataReader
        If AConnection Is Nothing OrElse IsDataConnection(AConnection) Then
            If frmHgLoggerPlus.InvokeRequired OrElse IsConnectionBusy(DbConfig) Then
                AConnection = CType(DbConfig.Clone(), SQLiteConnection)
            Else
                AConnection = DbConfig
            End If
        End If

        Return Query(AConnection, SQL)
    End Function

    ''' <summary>
    ''' Same routing as QueryConfig, for the data database.
    ''' </summary>
    Public Function QueryData(AConnection As SQLiteConnection, SQL As String) As SQLiteDataReader
        If AConnection Is Nothing OrElse IsConfigConnection(AConnection) Then
            If frmHgLoggerPlus.InvokeRequired Or IsConnectionBusy(DbData) Then
                AConnection = CType(DbData.Clone(), SQLiteConnection)
            Else
                AConnection = DbData
            End If
        End If

        Return Query(AConnection, SQL)
    End Function

    ''' <summary>
    ''' Appends one condition per key, joined by AND; each key must already carry its operator, as
    ''' in "Key=". Example: "SELECT Val FROM Opt" with key "Key=" and value "DBVersion" gives
    ''' "SELECT Val FROM Opt WHERE Key='DBVersion' ". With an ORDER BY the WHERE is spliced in
    ''' before it, so "SELECT a FROM t ORDER BY a" becomes "SELECT a FROM t WHERE Key='x' ORDER BY
    ''' a". The SQL must not already contain a WHERE, and Values needs one entry per key.
    ''' </summary>
    Public Function AddConditionToSQL(SQL As String, Keys As String(), ParamArray Values As Object()) As String
        Dim sqlindex As Integer = SQL.IndexOf("ORDER BY", StringComparison.OrdinalIgnoreCase)
        Dim preString As String
        Dim U As Integer = UBound(Keys)

        If IsNullIndex(sqlindex) Then 'Write original query, paste where and append ending bracket before closing the statement
            preString = SQL & " WHERE "

            For k As Integer = 0 To U
                preString = preString & Keys(k) & ObjectToSQLite(Values(k)) & If(k = U, Space(1), Space(1) & "AND" & Space(1))
            Next
            Return preString
        Else 'Insert WHERE before ORDER BY and end bracket before ORDER BY.
            preString = SQL.Substring(0, sqlindex) & "WHERE "
            Dim postString As String = SQL.Substring(sqlindex)

            For k As Integer = 0 To U
                preString = preString & Keys(k) & ObjectToSQLite(Values(k)) & If(k = U, Space(1), Space(1) & "AND" & Space(1))
            Next
            Return preString & postString
        End If
    End Function

    ''' <summary> Used for searching database table info </summary>
    Public Function QueryConfigWhere(AConnection As SQLiteConnection, SQL As String, Keys As String(), ParamArray Values As Object()) As SQLiteDataReader
        Return QueryConfig(AConnection, AddConditionToSQL(SQL, Keys, Values))
    End Function

    ''' <summary> Used for searching database table info </summary>
    Public Function QueryDataWhere(AConnection As SQLiteConnection, SQL As String, Keys As String(), ParamArray Values As Object()) As SQLiteDataReader
        Return QueryData(AConnection, AddConditionToSQL(SQL, Keys, Values))
    End Function

    Public Sub ExecPragma(AConnection As SQLiteConnection, SQL As String)
        ExecDb(AConnection, SQL)
    End Sub

    ''' <summary>
    ''' Example: table Opt, columns Key and Val, params "DBVersion" and "2" give REPLACE INTO Opt
    ''' (Key,Val) VALUES ('DBVersion','2');. Each value goes through ObjectToSQLite, so Params must
    ''' hold one value per column in the same order; nothing checks the counts.
    ''' </summary>
    Public Function SQLReplace(ATable As String, Columns As String(), ParamArray Params As Object()) As String
        Dim UParams As Integer = Params.Length - 1
        Dim sql As New StringBuilder

        sql.Append("REPLACE INTO ")
        sql.Append(ATable)
        sql.Append(" (")
        Dim cont As Boolean = True

        For Each Column As String In Columns
            If Not cont Then sql.Append(",")
            cont = False
            sql.Append(Column)
        Next
        sql.Append(") VALUES (")

        For i As Integer = 0 To UParams
            sql.Append(ObjectToSQLite(Params(i)))
            sql.Append(If(i = UParams, ");", ","))
        Next

        Return sql.ToString
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as an Integer: -1 when there is no row or the
    ''' query failed, Integer.MinValue when the value is NULL or not an integer. With AConnection
    ''' Nothing, the connection QueryConfig chose is released as well.
    ''' </summary>
    Public Function ConfigIntegerScalar(AConnection As SQLiteConnection, SQL As String) As Integer
        Dim Reader As SQLiteDataReader = QueryConfig(AConnection, SQL)

        If Not IsNothing(Reader) Then
            Try
                If Reader.Read() Then
                    Return DBInt32Def(Reader, 0, Integer.MinValue)
                Else
                    Return -1
                End If
            Catch ex As Exception
            Finally
                CleanupReader(Reader, AConnection Is Nothing)
            End Try
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Like ConfigIntegerScalar, except that a query that could not run (no reader) returns
    ''' Integer.MinValue rather than -1.
    ''' </summary>
    Public Function DataIntegerScalar(AConnection As SQLiteConnection, SQL As String) As Integer
        Dim Reader As SQLiteDataReader = QueryData(AConnection, SQL)

        If Not IsNothing(Reader) Then
            Try
                If Reader.Read() Then
                    Return DBInt32Def(Reader, 0, Integer.MinValue)
                Else
                    Return -1
                End If
            Catch
                Return -1
            Finally
                CleanupReader(Reader, AConnection Is Nothing)
            End Try
        Else
            Return Integer.MinValue
        End If
    End Function

    ''' <summary>
    ''' Returns InvalidLong for no reader, no row, a NULL value or a read error alike.
    ''' </summary>
    Public Function ConfigLongScalar(AConnection As SQLiteConnection, SQL As String) As Long
        Dim Reader As SQLiteDataReader = QueryConfig(AConnection, SQL)

        If Not IsNothing(Reader) Then
            Try
                If Reader.Read() Then
                    Return DBLongDef(Reader, 0, InvalidLong)
                End If
            Catch ex As Exception
            Finally
                CleanupReader(Reader, AConnection Is Nothing)
            End Try
        End If
        Return InvalidLong
    End Function

    ''' <summary>
    ''' Same as ConfigLongScalar, for the data database.
    ''' </summary>
    Public Function DataLongScalar(AConnection As SQLiteConnection, SQL As String) As Long
        Dim Reader As SQLiteDataReader = QueryData(AConnection, SQL)

        If Not IsNothing(Reader) Then
            Try
                If Reader.Read() Then
                    Return DBLongDef(Reader, 0, InvalidLong)
                Else
                    Return InvalidLong
                End If
            Catch
                Return InvalidLong
            Finally
                CleanupReader(Reader, AConnection Is Nothing)
            End Try
        End If

        Return InvalidLong
    End Function

    ''' <summary>
    ''' Advances the reader by one row and returns the value of the first column named ID, compared
    ''' without case. Returns InvalidGuid when there is no row or no ID column; the row read here is
    ''' consumed.
    ''' </summary>
    Public Function GetID(AReader As SQLiteDataReader) As Guid
        If AReader.Read() Then
            For idx As Integer = 0 To AReader.FieldCount - 1
                If AReader.GetName(idx).Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                    GetID = DBGuidDef(AReader, idx)
                    Exit Function
                End If
            Next
        End If

        Return InvalidGuid
    End Function
#End Region

#Region "Connection management code"
    ''' <summary>
    ''' Returns the stored SQL of one preset: empty when the name is not found or the query fails,
    ''' '-' when the SQL column is NULL. The connection QueryConfig chooses is released together
    ''' with the reader.
    ''' </summary>
    Public Function PresetSQL(ATable As String, APreset As String) As String
        Dim Reader As SQLiteDataReader = QueryConfigWhere(Nothing, "SELECT SQL FROM " & ATable, {"Name="}, APreset)

        If Not IsNothing(Reader) Then
            Try
                If Reader.Read() Then
                    Return DBStringDef(Reader, 0, "-")
                Else
                    Return String.Empty
                End If
            Catch
                Return String.Empty
            Finally
                CleanupReader(Reader, True)
            End Try
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' On the UI thread, and while that connection is not busy, hands out DbConfig or DbData
    ''' itself; otherwise it hands out a clone. Either way the connection is registered in
    ''' ConnectionTransactionList, with a new transaction when StartTransaction is set. The
    ''' registration marks it busy, so further calls get clones until CleanUpConnection or
    ''' AbortConnection removes it. The Finally block runs before the Return below leaves the
    ''' method.
    ''' </summary>
    Public Function DbConnection(IsConfig As Boolean, StartTransaction As Boolean) As SQLiteConnection
        Dim Connection As SQLiteConnection = Nothing

        Try
            If IsConfig Then
                If frmHgLoggerPlus.InvokeRequired OrElse IsConnectionBusy(DbConfig) Then
                    Connection = CType(DbConfig.Clone(), SQLiteConnection)
                Else
                    Connection = DbConfig
                End If
            Else
                If frmHgLoggerPlus.InvokeRequired OrElse IsConnectionBusy(DbData) Then
                    Connection = CType(DbData.Clone(), SQLiteConnection)
                Else
                    Connection = DbData
                End If
            End If

            Return Connection
        Catch ex As Exception
        Finally
            If StartTransaction Then
                Try
                    ' TryAdd leaves an existing entry for this connection in place. If starting
                    ' the transaction throws, the error is swallowed and the connection is not
                    ' registered.
                    ConnectionTransactionList.TryAdd(Connection, Connection.BeginTransaction)
                Catch ex As Exception
                End Try
            Else
                ConnectionTransactionList.TryAdd(Connection, Nothing)
            End If
        End Try

        Return Connection
    End Function

    ''' <summary>
    ''' Always clones, whatever the thread or busy state, and registers the clone like DbConnection
    ''' does; unlike DbConnection, an error while starting the transaction is not caught.
    ''' </summary>
    Public Function ForceDbConnection(IsConfig As Boolean, StartTransaction As Boolean) As SQLiteConnection
        Dim Connection As SQLiteConnection = Nothing

        Try
            If IsConfig Then
                Connection = CType(DbConfig.Clone(), SQLiteConnection)
            Else
                Connection = CType(DbData.Clone(), SQLiteConnection)
            End If
        Finally
            If StartTransaction Then
                ConnectionTransactionList.TryAdd(Connection, Connection.BeginTransaction)
            Else
                ConnectionTransactionList.TryAdd(Connection, Nothing)
            End If
        End Try

        Return Connection
    End Function

    ''' <summary>
    ''' Ends a DbConnection or ForceDbConnection session: removes the registration, commits any
    ''' transaction started with it, and closes and disposes the connection unless it is DbConfig or
    ''' DbData, which stay open until CloseDB. Nothing is ignored.
    ''' </summary>
    Public Sub CleanUpConnection(AConnection As SQLiteConnection)
        Dim transaction As SQLiteTransaction = Nothing

        If Not IsNothing(AConnection) Then
            Try
                ConnectionTransactionList.TryRemove(AConnection, transaction)
            Finally
                If transaction IsNot Nothing Then
                    transaction.Commit()
                    transaction.Dispose()
                End If

                If AConnection IsNot Nothing AndAlso NotSystemConnection(AConnection) Then
                    AConnection.Close()
                    AConnection.Dispose()
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of CleanUpConnection that rolls the transaction back instead of committing it.
    ''' </summary>
    Public Sub AbortConnection(AConnection As SQLiteConnection)
        Dim transaction As SQLiteTransaction = Nothing

        Try
            ConnectionTransactionList.TryRemove(AConnection, transaction)
        Finally
            If transaction IsNot Nothing Then
                transaction.Rollback()
                transaction.Dispose()
            End If

            If AConnection IsNot Nothing AndAlso NotSystemConnection(AConnection) Then
                AConnection.Close()
                AConnection.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes the reader's registration and closes and disposes the reader. With
    ''' IncludeConnection, it hands the registered connection to CleanUpConnection, which closes
    ''' clones but never the shared connections. A reader that Query never registered gives Nothing
    ''' as connection, which CleanUpConnection ignores.
    ''' </summary>
    Public Sub CleanupReader(AReader As SQLiteDataReader, IncludeConnection As Boolean)
        Dim connection As SQLiteConnection = Nothing

        Try
            If Not IsNothing(AReader) Then ReaderConnectionList.TryRemove(AReader, connection)
        Catch ex As Exception
        Finally
            If Not IsNothing(AReader) Then
                AReader.Close()
                AReader.Dispose()
            End If

            If IncludeConnection Then CleanUpConnection(connection)
        End Try
    End Sub

    Public Function IsSystemConnection(AConnection As SQLiteConnection) As Boolean
        Return AConnection Is DbConfig OrElse AConnection Is DbData
    End Function

    Public Function NotSystemConnection(AConnection As SQLiteConnection) As Boolean
        Return Not IsSystemConnection(AConnection)
    End Function

    ''' <summary>
    ''' Decided by whether the connection string contains ConfigPath; every other connection counts
    ''' as a data connection.
    ''' </summary>
    Public Function IsConfigConnection(AConnection As SQLiteConnection) As Boolean
        Return AConnection.ConnectionString.Contains(ConfigPath)
    End Function

    Public Function IsDataConnection(AConnection As SQLiteConnection) As Boolean
        Return Not IsConfigConnection(AConnection)
    End Function

    ''' <summary>
    ''' Busy means registered by DbConnection or ForceDbConnection and not yet cleaned up, or still
    ''' holding a reader from Query; the reader test scans the connections of all open readers.
    ''' </summary>
    Public Function IsConnectionBusy(AConnection As SQLiteConnection) As Boolean
        Return ConnectionTransactionList.ContainsKey(AConnection) OrElse
               ReaderConnectionList.Values.Contains(AConnection)
    End Function
#End Region

#Region "Code to handle the database files"
    ''' <summary>
    ''' The folder name starts with a space and carries the time to the second, so two backups
    ''' within the same second use the same folder. The -wal and -shm companions are copied with
    ''' each database because WAL journaling can keep committed pages in the -wal file until a
    ''' checkpoint.
    ''' </summary>
    Public Sub BackUpDb()
        Dim bckPath As String = IO.Path.Combine(BAKDir, Now.ToString(" yy-MM-dd, HH-mm-ss"))
        IO.Directory.CreateDirectory(bckPath)

        SilentCopy(ConfigPath, IO.Path.Combine(bckPath, IO.Path.GetFileName(ConfigPath)), True)
        SilentCopy(ConfigWALPath, IO.Path.Combine(bckPath, IO.Path.GetFileName(ConfigWALPath)), True)
        SilentCopy(ConfigSHMPath, IO.Path.Combine(bckPath, IO.Path.GetFileName(ConfigSHMPath)), True)
        SilentCopy(DataPath, IO.Path.Combine(bckPath, IO.Path.GetFileName(DataPath)), True)
        SilentCopy(DataWALPath, IO.Path.Combine(bckPath, IO.Path.GetFileName(DataWALPath)), True)
        SilentCopy(DataSHMPath, IO.Path.Combine(bckPath, IO.Path.GetFileName(DataSHMPath)), True)
    End Sub

    ''' <summary>
    ''' Looks the name up in sqlite_master of the chosen database, for example "SELECT name FROM
    ''' sqlite_master WHERE name='GridPreset' ". Indexes and views are matched as well as tables,
    ''' and the result is False when the query cannot run.
    ''' </summary>
    Public Function TableExists(AName As String, IsConfig As Boolean) As Boolean
        Dim Reader As SQLiteDataReader

        If IsConfig Then
            Reader = QueryConfigWhere(Nothing, "SELECT name FROM sqlite_master", {"name="}, AName)
        Else
            Reader = QueryDataWhere(Nothing, "SELECT name FROM sqlite_master", {"name="}, AName)
        End If

        If Not IsNothing(Reader) Then
            Try
                Return Reader.HasRows
            Finally
                CleanupReader(Reader, True)
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Wraps the query as a subquery, so any SELECT, ORDER BY included, can be counted as SELECT
    ''' COUNT(*) FROM (&lt;AnSQL&gt;).
    ''' </summary>
    Public Function DbGetDataCount(AConnection As SQLiteConnection, AnSQL As String) As Integer
        Return DataIntegerScalar(AConnection, "SELECT COUNT(*) FROM (" & AnSQL & ")")
    End Function

    ''' <summary>
    ''' Runs sql as given, so it must already be a counting query, on a new connection built from
    ''' connStr, and returns the first column of the first row. Returns -1 when the connection or
    ''' query fails or the value is NULL. It bypasses the shared connections and their busy
    ''' tracking.
    ''' </summary>
    Public Function DbGetDataCountFaster(connStr As String, sql As String) As Integer
        Dim count As Integer = -1

        Try
            Using conn As New SQLiteConnection(connStr)
                conn.Open()
                If Not IsNothing(conn) Then
                    Using rdr As SQLiteDataReader = New SQLiteCommand(sql, conn).ExecuteReader()
                        If Not IsNothing(rdr) Then
                            If rdr.Read() AndAlso Not rdr.IsDBNull(0) Then
                                count = rdr.GetInt32(0)
                            End If
                            rdr.Close()
                        End If
                    End Using
                    conn.Close()
                End If
            End Using
        Catch ex As Exception
        End Try

        Return count
    End Function
#End Region

#Region "SQL text helpers"
    ''' <summary>
    ''' Each helper in this region parses the text with SQLStatement and returns an empty value if
    ''' parsing or indexing throws. This one returns the first select column, qualified with its
    ''' table through SQLColumn.ToString.
    ''' </summary>
    Public Function FirstSQLColumn(SQL As String) As String
        Try
            Return New SQLStatement(SQL).Columns(0).ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function SQLTable(AnSQL As String) As String
        Try
            ' Returns the first table after FROM; a LEFT JOIN table is not included.
            Return New SQLStatement(AnSQL).Table()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function SQLColumns(AnSQL As String) As String()
        Try
            Return New SQLStatement(AnSQL).ColumnNames().ToArray()
        Catch ex As Exception
            Return New String() {}
        End Try
    End Function

    Public Function SQLOrderBy(AnSQL As String) As String
        Try
            ' Returns only the first ORDER BY column.
            Return New SQLStatement(AnSQL).OrderColumns(0).ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the statement without ORDER BY and DESC; a LIMIT, if present, stays in the rebuilt
    ''' text.
    ''' </summary>
    Public Function SQLWithoutOrderBy(AnSQL As String) As String
        Try
            Dim Stmt As New SQLStatement(AnSQL)
            Stmt.OrderColumns.Clear()
            Stmt.Desc = False
            Return Stmt.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function SQLOrderByRowID(AnSQL As String) As String
        Return SQLWithoutOrderBy(AnSQL) & "ORDER BY rowid"
    End Function

    Public Function SQLDescByRowID(AnSQL As String) As String
        Return SQLWithoutOrderBy(AnSQL) & "ORDER BY rowid DESC"
    End Function

    ''' <summary>
    ''' Returns the same query reduced to the row with the highest rowid.
    ''' </summary>
    Public Function SQLLatestRow(AnSQL As String) As String
        Return SQLWithoutOrderBy(AnSQL) & "ORDER BY rowid DESC LIMIT 1"
    End Function
#End Region

#Region "Options"
    ''' <summary>
    ''' Options live in the Opt table of the config database. A missing key or a failed query
    ''' returns ADefault, and a NULL Val returns '-'.
    ''' </summary>
    Public Function ReadString(AKey As String, Optional ADefault As String = "-") As String
        Dim Reader As SQLiteDataReader = QueryConfigWhere(Nothing, "SELECT Val FROM Opt", {"Key="}, AKey)

        If Not IsNothing(Reader) Then
            Try
                If Reader.Read() Then
                    Try
                        Return DBStringDef(Reader, 0, "-")
                    Catch ex2 As Exception
                    End Try
                End If
            Catch ex As Exception
            Finally
                CleanupReader(Reader, True)
            End Try
        End If

        Return ADefault
    End Function

    Public Function ReadInteger(AKey As String, Optional ADefault As Integer = Integer.MinValue) As Integer
        ' The default is turned into text and passed down, so a missing key parses back to
        ' ADefault; a stored value that is not an integer in the current culture also yields
        ' ADefault. This is how InitializeDb reads 0 for DBVersion on a new database.
        Dim S As String = ReadString(AKey, CStr(ADefault))
        Try
            Return Integer.Parse(S)
        Catch ex As Exception
            Return ADefault
        End Try
    End Function

    Public Function ReadDouble(AKey As String, Optional ADefault As Double = Double.NaN) As Double
        ' Double.Parse uses the current culture, the same culture WriteDouble's ToString writes
        ' with.
        Dim S As String = ReadString(AKey, CStr(ADefault))
        Try
            Return Double.Parse(S)
        Catch ex As Exception
            Return ADefault
        End Try
    End Function

    Public Function ReadDateTime(AKey As String, Optional ADefault As Long = 0) As DateTime
        ' Stored as ticks by WriteDateTime.
        Dim S As String = ReadString(AKey, CStr(ADefault))
        Try
            Return New DateTime(Long.Parse(S))
        Catch ex As Exception
            Return New DateTime(ADefault)
        End Try
    End Function

    Public Function ReadTimeSpan(AKey As String, Optional ADefault As Long = InvalidTimeSpanTicks) As TimeSpan
        Dim S As String = ReadString(AKey, CStr(ADefault))
        Try
            Return New TimeSpan(Long.Parse(S))
        Catch ex As Exception
            Return New TimeSpan(ADefault)
        End Try
    End Function

    Public Function ReadBoolean(AKey As String, Optional ADefault As Boolean = False) As Boolean
        ' The default is converted to an integer first, so a missing key comes back as that
        ' default; WriteBoolean writes with the "0,1" format for this integer read.
        Return IntegerToBoolean(ReadInteger(AKey, BooleanToInteger(ADefault)))
    End Function

    Public Function ReadGuid(AKey As String, Optional ADefault As Guid = Nothing) As Guid
        ' Unlike the other readers there is no catch: a stored value that is not a GUID, including
        ' the '-' returned for NULL, makes Guid.Parse throw. A missing key returns ADefault, which
        ' is Guid.Empty when omitted.
        Return Guid.Parse(ReadString(AKey, ADefault.ToString()))
    End Function

    Public Function ReadPoint(AKey As String, DefX As Integer, DefY As Integer) As Point
        ' Clamped to the primary screen with the left and top edges at most 40 pixels from its
        ' right and bottom borders: on a 1920-pixel-wide screen, a stored X of 2500 becomes 1880.
        Dim X As Integer = EnsureRange(ReadInteger(AKey & ".X", DefX), 0, Screen.PrimaryScreen.Bounds.Width - 40)
        Dim Y As Integer = EnsureRange(ReadInteger(AKey & ".Y", DefY), 0, Screen.PrimaryScreen.Bounds.Height - 40)
        Return New Point(X, Y)
    End Function

    Public Function ReadSize(AKey As String, DefW As Integer, DefH As Integer) As Size
        ' Width and height are kept between 100 pixels and the size of the primary screen.
        Dim W As Integer = EnsureRange(ReadInteger(AKey & ".W", DefW), 100, Screen.PrimaryScreen.Bounds.Width)
        Dim H As Integer = EnsureRange(ReadInteger(AKey & ".H", DefH), 100, Screen.PrimaryScreen.Bounds.Height)
        Return New Size(W, H)
    End Function

    Public Sub ReadForm(AForm As Form)
        ' Keys come from the form's Name with suffixes .X, .Y, .W and .H; the form's current
        ' position and size serve as defaults.
        Dim Location As Point = ReadPoint(AForm.Name, AForm.Location.X, AForm.Location.Y)
        Dim FormSize As Size = ReadSize(AForm.Name, AForm.Size.Width, AForm.Size.Height)
        AForm.Location = Location
        AForm.Size = FormSize
    End Sub

    Public Sub WriteString(AKey As String, AVal As String)
        ' REPLACE INTO on the unique Key overwrites an existing option; with Nothing as
        ' connection, ExecConfig uses DbConfig or a clone of it.
        PostConfig(Nothing, tblOpt, {"Key", "Val"}, AKey, AVal)
    End Sub

    Public Sub WriteInteger(AKey As String, AVal As Integer)
        WriteString(AKey, AVal.ToString)
    End Sub

    Public Sub WriteDouble(AKey As String, AVal As Double)
        WriteString(AKey, AVal.ToString)
    End Sub

    Public Sub WriteDateTime(AKey As String, AVal As DateTime)
        WriteString(AKey, AVal.Ticks.ToString)
    End Sub

    Public Sub WriteTimeSpan(AKey As String, AVal As TimeSpan)
        WriteString(AKey, AVal.Ticks.ToString)
    End Sub

    Public Sub WriteBoolean(AKey As String, AVal As Boolean)
        WriteString(AKey, BooleanToString(AVal, "0,1"))
    End Sub

    Public Sub WriteGuid(AKey As String, AVal As Guid)
        WriteString(AKey, AVal.ToString)
    End Sub

    Public Sub WritePoint(AKey As String, AVal As Point)
        ' Negative coordinates are saved as 0.
        WriteString(AKey & ".X", Math.Max(AVal.X, 0).ToString)
        WriteString(AKey & ".Y", Math.Max(AVal.Y, 0).ToString)
    End Sub

    Public Sub WriteSize(AKey As String, AVal As Size)
        WriteString(AKey & ".W", AVal.Width.ToString)
        WriteString(AKey & ".H", AVal.Height.ToString)
    End Sub

    Public Sub WriteForm(AVal As Form)
        Dim Key As String = AVal.Name
        WritePoint(Key, AVal.Location)
        WriteSize(Key, AVal.Size)
    End Sub
#End Region

#Region "Database metadata"
    ''' <summary>
    ''' Linear, case-insensitive search on Display. Two entries share the header "Comp. time", so
    ''' that header always resolves to InstrumentRxTimeLocal, the earlier one in InitFields.
    ''' </summary>
    Public Function ColumnByHeader(AHeader As String) As FieldMetadataItem
        For i As Integer = 0 To FieldMetadata.Count - 1
            If FieldMetadata(i).Display.Equals(AHeader, StringComparison.OrdinalIgnoreCase) Then Return FieldMetadata(i)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches on the column name without its table and returns Nothing for an unknown field.
    ''' </summary>
    Public Function ColumnByField(ACol As String) As FieldMetadataItem
        For i As Integer = 0 To FieldMetadata.Count - 1
            If FieldMetadata(i).Field.Equals(ACol, StringComparison.OrdinalIgnoreCase) Then Return FieldMetadata(i)
        Next

        Return Nothing
    End Function

    Public Function HeaderByField(AField As String) As String
        ' An unknown field makes ColumnByField return Nothing, and reading Display then throws
        ' NullReferenceException.
        Return ColumnByField(AField).Display
    End Function

    Public Function ExportField(AReader As SQLiteDataReader, AName As String, idx As Integer) As String
        ' The table prefix is cut off at the first dot, so "Measurements.InstrumentConcentration"
        ' is looked up as InstrumentConcentration. That is a Double with format F6, and
        ' Integer.Parse(Format.Substring(1)) turns F6 into 6 for DoubleToStringDef. An unknown
        ' field, or a type outside the five handled, such as ID declared as Long, gives "-".
        Dim P As Integer = AName.IndexOf(".")
        If P > -1 Then AName = AName.Substring(P + 1)
        Dim Item As FieldMetadataItem = ColumnByField(AName)

        Try
            Dim FieldType As Type = Item.FieldType
            If FieldType.Equals(GetType(Integer)) Then
                Return DBInt32Def(AReader, idx, Integer.MinValue).ToString
            ElseIf FieldType.Equals(GetType(Double)) Then
                Return DoubleToStringDef(DBDoubleDef(AReader, idx, Double.NaN), "-", Integer.Parse(Item.Format.Substring(1)))
            ElseIf FieldType.Equals(GetType(DateTime)) Then
                Return DateTimeToStringDef(DBDateTimeDef(AReader, idx, 0), "-")
            ElseIf FieldType.Equals(GetType(String)) Then
                Return DBStringDef(AReader, idx, "-")
            ElseIf FieldType.Equals(GetType(Boolean)) Then
                Return BooleanToString(DBBooleanDef(AReader, idx, False), Item.Format)
            End If
            Return "-"
        Catch ex As Exception
            Return "-"
        End Try
    End Function

    ''' <summary>
    ''' Same lookup and formatting as ExportField, applied to one cell of a loaded DataTable, with
    ''' the ObjectTo* converters in place of the reader accessors; VirtualDbCache uses it to turn
    ''' cached rows into grid text.
    ''' </summary>
    Public Function FormatField(ATable As DataTable, ACol As Integer, ARow As Integer) As String
        Dim Name As String = ATable.Columns(ACol).ColumnName
        Dim P As Integer = Name.IndexOf(".")
        If P > -1 Then Name = Name.Substring(P + 1)
        Dim Item As FieldMetadataItem = ColumnByField(Name)

        Try
            Dim FieldType As Type = Item.FieldType
            Dim Value As Object = ATable.Rows(ARow)(ACol)
            If FieldType.Equals(GetType(Integer)) Then
                Return ObjectToInt32(Value, Integer.MinValue).ToString
            ElseIf FieldType.Equals(GetType(Double)) Then
                Return DoubleToStringDef(ObjectToDouble(Value, Double.NaN), "-", Integer.Parse(Item.Format.Substring(1)))
            ElseIf FieldType.Equals(GetType(DateTime)) Then
                Return DateTimeToStringDef(ObjectToDateTime(Value, 0), "-")
            ElseIf FieldType.Equals(GetType(String)) Then
                Return ObjectToString(Value, "-")
            ElseIf FieldType.Equals(GetType(Boolean)) Then
                Return BooleanToString(ObjectToBoolean(Value, False), Item.Format)
            End If
            Return "-"
        Catch ex As Exception
            Return "-"
        End Try
    End Function

    ''' <summary>
    ''' Display becomes the grid header through HeaderByField. Format is read according to
    ''' FieldType: "Fn" gives n decimals for Doubles, and a comma-separated pair such as "Off,On"
    ''' goes to BooleanToString for Booleans.
    ''' </summary>
    Public Sub InitFields()
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "TransmissionLine", .FieldType = GetType(String), .Display = "Transmission line", .Table = tblReadings, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "ID", .FieldType = GetType(Long), .Display = "Key", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Name", .FieldType = GetType(String), .Display = "Hardware", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Label", .FieldType = GetType(String), .Display = "Label", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentTime", .FieldType = GetType(DateTime), .Display = "Inst. time", .Table = tblMeasurements, .Format = "yyyy-MM-dd HH:mm:ss"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentRxTimeLocal", .FieldType = GetType(DateTime), .Display = "Comp. time", .Table = tblMeasurements, .Format = "yyyy-MM-dd HH:mm:ss"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentActivity", .FieldType = GetType(String), .Display = "Activity", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentCartridge", .FieldType = GetType(String), .Display = "Cart.", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentZeroSubtraction", .FieldType = GetType(Boolean), .Display = "Zero sub.", .Table = tblMeasurements, .Format = "Off,On"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentDesorbtionFlag", .FieldType = GetType(String), .Display = "Flag", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentEventFlag", .FieldType = GetType(Integer), .Display = "Evt.", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentABCycle", .FieldType = GetType(Integer), .Display = "A/B cycle sec.", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentSampleVolume", .FieldType = GetType(Double), .Display = "Vol. L", .Table = tblMeasurements, .Format = "F3"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentBaselineVoltage", .FieldType = GetType(Double), .Display = "Baseline V", .Table = tblMeasurements, .Format = "F3"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentBaselineStdDev", .FieldType = GetType(Double), .Display = "Baseline dev.", .Table = tblMeasurements, .Format = "F3"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentPeakMaxVoltage", .FieldType = GetType(Double), .Display = "Max. V", .Table = tblMeasurements, .Format = "F3"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentPeakArea", .FieldType = GetType(Integer), .Display = "Area", .Table = tblMeasurements, .Format = ""})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "InstrumentConcentration", .FieldType = GetType(Double), .Display = "Conc. ng/m³", .Table = tblMeasurements, .Format = "F6"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "ComputerRxTimeLocal", .FieldType = GetType(Date), .Display = "Comp. time", .Table = tblSensors, .Format = "yyyy-MM-dd HH:mm:ss"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Denuder", .FieldType = GetType(Double), .Display = "Denuder °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "DenuderSp1", .FieldType = GetType(Double), .Display = "Denuder Sp1 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "DenuderSp2", .FieldType = GetType(Double), .Display = "Denuder Sp2 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "SampleLine", .FieldType = GetType(Double), .Display = "Sample line °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "SampleLineSp1", .FieldType = GetType(Double), .Display = "Sample line Sp1 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "SampleLineSp2", .FieldType = GetType(Double), .Display = "Sample line Sp2 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "ExternalHeater", .FieldType = GetType(Double), .Display = "Ext. htr. °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "ExternalHeaterSp1", .FieldType = GetType(Double), .Display = "Ext. htr. Sp1 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "ExternalHeaterSp2", .FieldType = GetType(Double), .Display = "Ext. htr. Sp2 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Case1130", .FieldType = GetType(Double), .Display = "1130 case °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Case1130Sp1", .FieldType = GetType(Double), .Display = "1130 case Sp1 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Case1130Sp2", .FieldType = GetType(Double), .Display = "1130 case Sp2 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "SampleFlow", .FieldType = GetType(Double), .Display = "Sample flow sL/min", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Particulate", .FieldType = GetType(Double), .Display = "Particulate °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "ParticulateSp1", .FieldType = GetType(Double), .Display = "Particulate Sp1 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "ParticulateSp2", .FieldType = GetType(Double), .Display = "Particulate Sp2 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Pyrolizer", .FieldType = GetType(Double), .Display = "Pyrolizer °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "PyrolizerSp1", .FieldType = GetType(Double), .Display = "Pyrolizer Sp1 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "PyrolizerSp2", .FieldType = GetType(Double), .Display = "Pyrolizer Sp2 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Case1135", .FieldType = GetType(Double), .Display = "1135 case °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Case1135Sp1", .FieldType = GetType(Double), .Display = "1135 case Sp1 °C", .Table = tblSensors, .Format = "F2"})
        FieldMetadata.Add(New FieldMetadataItem With {.Field = "Case1135Sp2", .FieldType = GetType(Double), .Display = "1135 case Sp2 °C", .Table = tblSensors, .Format = "F2"})
    End Sub

    ''' <summary>
    ''' One entry of FieldMetadata; Table records which table the field belongs to, while lookups go
    ''' by Field or Display alone.
    ''' </summary>
    Public Class FieldMetadataItem
        Public Field As String
        Public FieldType As Type
        Public Display As String
        Public Table As String
        Public Format As String
    End Class

#End Region

#Region "Presets"
    ''' <summary>
    ''' PresetMode selects GridPreset for 2537, GridPreset1130 for 1130 and ChartPreset for anything
    ''' else. Name is read from column 0 and SQL from column 1 of SELECT *, which depends on the
    ''' column order of the preset tables. Returns Nothing when no preset has that name; the
    ''' comparison follows the NOCASE collation of the Name column.
    ''' </summary>
    Public Function LoadPreset(AMode As PresetMode, AName As String) As Preset
        Dim Res As Preset = Nothing
        Dim Table As String
        Dim Reader As SQLiteDataReader

        Select Case AMode
            Case PresetMode.Mode2537
                Table = tblGridPreset
            Case PresetMode.Mode1130
                Table = tblGridPreset1130
            Case Else
                Table = tblChartPreset
        End Select

        ' StringToSQLite quotes the name, so names containing apostrophes still form one literal.
        Reader = QueryConfig(Nothing, "SELECT * FROM " & Table & " WHERE Name = " & StringToSQLite(AName))
        If Not IsNothing(Reader) Then
            If Reader.Read() Then
                Res = New Preset(Reader.GetString(0), AMode, Reader.GetString(1))
            End If
            CleanupReader(Reader, True)
        End If

        Return Res
    End Function

    Public Function LoadPresets(AMode As PresetMode) As List(Of Preset)
        Dim Res As New List(Of Preset)
        Dim Table As String
        Dim Reader As SQLiteDataReader

        Select Case AMode
            Case PresetMode.Mode2537
                Table = tblGridPreset
            Case PresetMode.Mode1130
                Table = tblGridPreset1130
            Case Else
                Table = tblChartPreset
        End Select

        Reader = QueryConfig(Nothing, "SELECT * FROM " & Table)
        If Not IsNothing(Reader) Then
            While Reader.Read()
                ' Rows whose SQL starts with '[' are markers such as [Sensor view], not queries,
                ' and are left out.
                If Not Reader.GetString(1).StartsWith("[") Then
                    Res.Add(New Preset(Reader.GetString(0), AMode, Reader.GetString(1)))
                End If
            End While
            CleanupReader(Reader, True)
        End If

        Return Res
    End Function

    Public Function PresetExists(AMode As PresetMode, AName As String) As Boolean
        Dim Table As String
        Dim Reader As SQLiteDataReader

        Select Case AMode
            Case PresetMode.Mode2537
                Table = tblGridPreset
            Case PresetMode.Mode1130
                Table = tblGridPreset1130
            Case Else
                Table = tblChartPreset
        End Select

        ' Reads every name and compares in .NET without case, rather than filtering in SQL.
        Reader = QueryConfig(Nothing, "SELECT Name FROM " & Table)
        If Not IsNothing(Reader) Then
            Try
                While Reader.Read()
                    If AName.Equals(Reader.GetString(0), StringComparison.OrdinalIgnoreCase) Then Return True
                End While
            Finally
                CleanupReader(Reader, True)
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Lists every chart preset; unlike LoadPresets, marker rows are not filtered, and a NULL name
    ''' shows as '-'.
    ''' </summary>
    Public Function ChartPresetNames() As String()
        Dim Res As New List(Of String)
        Dim Reader As SQLiteDataReader = QueryConfig(Nothing, "SELECT Name FROM ChartPreset")

        If Not IsNothing(Reader) Then
            While Reader.Read()
                Res.Add(DBStringDef(Reader, 0, "-"))
            End While
            CleanupReader(Reader, True)
        End If

        Return Res.ToArray
    End Function
#End Region

#Region "Database field classes, known presets and serial connections"
    ''' <summary>
    ''' Property-grid converter for SQLCondition.Column. Exclusive True makes the dropdown a closed
    ''' list, built from ConditionSensorColumns when frmPresetEdit is in mixed mode and from
    ''' ConditionColumns otherwise.
    ''' </summary>
    Public Class ColumnConverter
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection

            If frmPresetEdit.MixedMode() Then
                Return New StandardValuesCollection(ConditionSensorColumns)
            Else
                Return New StandardValuesCollection(ConditionColumns)
            End If

        End Function
    End Class
    ''' <summary>
    ''' Restricts SQLCondition.Condition to the six comparison operators.
    ''' </summary>
    Public Class ConditionConverter
        Inherits StringConverter
        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection

            Return New StandardValuesCollection({"=", "<>", ">", "<", ">=", "<="})
        End Function
    End Class
    ''' <summary>
    ''' Builds the Value dropdown from the column currently chosen in frmConditionEditor.Proxy.
    ''' There is no list when frmPresetEdit knows no such column, and the column's Allowed values
    ''' form a closed list when it has any. Otherwise the names of compatible columns are offered,
    ''' and free entry stays possible.
    ''' </summary>
    Public Class ConditionValueConverter
        Inherits StringConverter
        Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
            Return frmPresetEdit.ColumnByName(frmConditionEditor.Proxy.Column) IsNot Nothing
        End Function
        Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
            Dim PC As PresetEdit.PresetColumn = frmPresetEdit.ColumnByName(frmConditionEditor.Proxy.Column)
            Return PC IsNot Nothing AndAlso PC.Allowed.Count > 0
        End Function
        Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
            Dim PC As PresetEdit.PresetColumn = frmPresetEdit.ColumnByName(frmConditionEditor.Proxy.Column)
            If PC Is Nothing Then
                Return Nothing
            ElseIf PC.Allowed.Count = 0 Then
                Dim AllowedColumns As List(Of String) = frmPresetEdit.GetCompatibleColumnNames(PC)
                Return New StandardValuesCollection(AllowedColumns)
            Else
                Return New StandardValuesCollection(PC.Allowed)
            End If
        End Function
    End Class
    ''' <summary>
    ''' One WHERE condition of a preset, held as three strings. FProxy marks the instance being
    ''' edited in frmConditionEditor: changing its column clears the value and resets that editor,
    ''' so a value picked for the previous column is not kept.
    ''' </summary>
    Public Class SQLCondition
        Public FColumn As String
        Public FCondition As String = "="
        Public FValue As String
        Public FProxy As Boolean = False

        <TypeConverter(GetType(ColumnConverter))>
        <Description("Available database columns.")>
        Public Property Column() As String
            Get
                Return FColumn
            End Get
            Set(ANewColumn As String)
                FColumn = ANewColumn
                If FProxy Then
                    FValue = ""
                    frmConditionEditor.ResetObject()
                End If
            End Set
        End Property

        <TypeConverter(GetType(ConditionConverter))>
        <Description("Relationship operators.")>
        Public Property Condition() As String
            Get
                Return FCondition
            End Get
            Set(ANewCond As String)
                FCondition = ANewCond
            End Set
        End Property

        <TypeConverter(GetType(ConditionValueConverter))>
        <Description("Available values or database columns.")>
        Public Property Value() As String
            Get
                Return FValue
            End Get
            Set(ANewValue As String)
                FValue = ANewValue
            End Set
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Expects column, operator and value separated by spaces, as in "Measurements.Name =
        ''' [HgLoggerPlusConnectionName]". Tokens after the third are dropped, so a value containing
        ''' a space keeps only its first word, and fewer than three tokens throw
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public Sub New(ALine As String)
            Dim Cond As String() = ALine.Split({Space(1)}, StringSplitOptions.RemoveEmptyEntries)
            FColumn = Cond(0)
            FCondition = Cond(1)
            FValue = Cond(2)
        End Sub

        ''' <summary>
        ''' A bracketed value is a placeholder, such as [HgLoggerPlusConnectionName], that is
        ''' replaced before the query runs.
        ''' </summary>
        Public Function IsSilent() As Boolean
            Return FValue.StartsWith("[")
        End Function
        Public Overrides Function ToString() As String
            ' Produces the same space-separated form the constructor parses.
            Return FColumn & Space(1) & FCondition & Space(1) & FValue
        End Function
        Public Sub Assign(AClause As SQLCondition)
            FColumn = AClause.FColumn
            FCondition = AClause.FCondition
            FValue = AClause.FValue
        End Sub
    End Class

    ''' <summary>
    ''' A named preset and its SQL; Parse fills Columns and ConditionList for editing, and Post
    ''' turns them back into SQL and stores it.
    ''' </summary>
    Public Class Preset
        Public FName As String
        Public FMode As PresetMode
        Public FSQL As String
        Public Columns As New List(Of String)
        Public ConditionList As New BindingList(Of SQLCondition)

        Public Property Name() As String
            Get
                Return FName
            End Get
            Set(ANewName As String)
                FName = ANewName
            End Set
        End Property

        Public Property Mode As PresetMode
            Get
                Return FMode
            End Get
            Set(ANewMode As PresetMode)
                FMode = ANewMode
            End Set
        End Property

        Public Property SQL() As String
            Get
                Return FSQL
            End Get
            Set(ANewSQL As String)
                FSQL = ANewSQL
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(AName As String, AMode As PresetMode, AnSQL As String)
            FName = AName
            FMode = AMode
            FSQL = AnSQL
            Parse()
        End Sub

        ''' <summary>
        ''' Splits the trimmed SQL into select columns and WHERE conditions; Substring(7) skips
        ''' "SELECT ", and columns keep their table prefix as written. Example: the Sample
        ''' Measurements default yields eight columns and one condition, Measurements.Name =
        ''' [HgLoggerPlusConnectionName]. Marker SQL starting with '[' is left unparsed.
        ''' </summary>
        Public Sub Parse()
            SQL = SQL.Trim
            Columns.Clear()
            ConditionList.Clear()

            If Not SQL.StartsWith("[") Then
                Try
                    Dim S As String = SQL.Substring(7)
                    Dim P As Integer = S.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                    Dim Cols As String() = S.Substring(0, P).Split(","c)

                    For Each Col As String In Cols
                        Columns.Add(Col)
                    Next

                    ' This search is case-sensitive and needs spaces on both sides of WHERE.
                    P = SQL.IndexOf(" WHERE ")

                    If P > -1 Then
                        Dim Query As String = SQL.Substring(P + 7)
                        ' Conditions are read only up to " ORDER". Without it P is -1, Substring
                        ' throws, and the Catch leaves ConditionList empty while keeping the
                        ' columns already read.
                        P = Query.IndexOf(" ORDER")

                        ' Conditions are separated at " AND ", with at most 1000 pieces; a BETWEEN
                        ' ... AND ... range is not rejoined here, unlike in SQLStatement.SetSQL.
                        Dim Conds As String() = Query.Substring(0, P).Split({" AND "}, 1000, StringSplitOptions.None)

                        For Each Cond As String In Conds
                            ConditionList.Add(New SQLCondition(Cond))
                        Next
                    End If
                Catch ex As Exception
                    Dim Msg As String = ex.Message
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Prefix match, so a column written as "Sensors.Denuder" belongs to Sensors; columns
        ''' without a table prefix never match.
        ''' </summary>
        Public Function HasTable(AName As String) As Boolean
            For Each Col As String In Columns
                If Col.StartsWith(AName) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Rebuilds SQL from Columns and ConditionList and stores it under Name with REPLACE INTO,
        ''' overwriting any preset of that name. A chart preset with columns from both Measurements
        ''' and Sensors gets the Sensors LEFT JOIN of the seeded joined preset. Otherwise FROM is
        ''' Measurements if any column belongs to it, else Sensors.
        ''' </summary>
        Public Sub Post()
            Dim Special As Boolean = False
            Dim Table As String

            Select Case Mode
                Case PresetMode.Mode2537
                    Table = tblGridPreset
                Case PresetMode.Mode1130
                    Table = tblGridPreset1130
                Case Else
                    Table = tblChartPreset
                    Special = HasTable(tblMeasurements) AndAlso HasTable(tblSensors)
            End Select

            SQL = "SELECT "

            For i As Integer = 0 To Columns.Count - 1
                SQL &= Columns(i)
                If i = Columns.Count - 1 Then SQL &= Space(1) Else SQL &= ","
            Next

            SQL &= "FROM "

            If Special Then
                SQL &= "Sensors LEFT JOIN Measurements ON Measurements.ID = Sensors.IDMeasurement"
            Else
                If HasTable(tblMeasurements) Then SQL &= tblMeasurements Else SQL &= tblSensors
            End If

            SQL &= " WHERE "

            For i As Integer = 0 To ConditionList.Count - 1
                If i > 0 Then SQL &= " AND "

                SQL &= ConditionList(i).ToString
            Next

            ' FirstSQLColumn parses the statement built so far, so the first listed column becomes
            ' the sort column: InstrumentTime and InstrumentConcentration on Measurements give
            ' ORDER BY on the InstrumentTime column.
            SQL &= " ORDER BY " & FirstSQLColumn(SQL)

            PostConfig(Nothing, Table, {"Name", "SQL"}, Name, SQL)
        End Sub
    End Class
#End Region

#Region "In-line database helper classes and functions"
    ''' <summary>
    ''' Clause kinds NextSQLClause searches for; None means no clause token was found.
    ''' </summary>
    Public Enum SQLClause
        Columns
        Tables
        Join
        [On]
        Equ
        Where
        Order
        Desc
        Limit
        None
    End Enum

    ''' <summary>
    ''' Tokens carry surrounding spaces, so keywords are found only as separate words. Equ is a bare
    ''' '=' because NextSQLClause removes spaces with KillSpaces before searching for it.
    ''' </summary>
    Public Function SQLClauseToToken(AClause As SQLClause) As String
        Select Case AClause
            Case SQLClause.Columns
                SQLClauseToToken = "SELECT "
            Case SQLClause.Tables
                SQLClauseToToken = " FROM "
            Case SQLClause.Join
                SQLClauseToToken = " LEFT JOIN "
            Case SQLClause.On
                SQLClauseToToken = " ON "
            Case SQLClause.Equ
                SQLClauseToToken = "="
            Case SQLClause.Where
                SQLClauseToToken = " WHERE "
            Case SQLClause.Order
                SQLClauseToToken = " ORDER BY "
            Case SQLClause.Desc
                SQLClauseToToken = " DESC"
            Case SQLClause.Limit
                SQLClauseToToken = " LIMIT "
            Case Else
                SQLClauseToToken = String.Empty
        End Select
    End Function

    ''' <summary>
    ''' A select, order or condition column, split into table and column. When the text has no table
    ''' part, the owner's first table is used. During SetSQL no tables are parsed yet at that point,
    ''' so ForceTable fills the table in afterwards.
    ''' </summary>
    Public Class SQLColumn
        Public Owner As SQLStatement = Nothing
        Public Table As String = ""
        Public Column As String = ""

        Public Sub New(AnOwner As SQLStatement, AText As String)
            Owner = AnOwner
            Table = ObjectOnly(AText)
            Column = PropertyOnly(AText)
            If String.IsNullOrEmpty(Table) Then Table = Owner.Table()
        End Sub

        Public Sub New(AnOwner As SQLStatement, ATable As String, AColumn As String)
            Owner = AnOwner
            Table = ATable.Trim
            Column = AColumn.Trim
            If String.IsNullOrEmpty(Table) Then Table = Owner.Table()
        End Sub

        Public Overrides Function ToString() As String
            Return ToString(True)
        End Function

        Public Overloads Function ToString(IncludeTable As Boolean) As String
            ' '*' is returned bare, never qualified with a table.
            If Column.Equals("*") Then
                ToString = "*"
            ElseIf IncludeTable Then
                ToString = MakeObjectName(Table, Column)
            Else
                ToString = Column
            End If
        End Function

        Public Sub ForceTable()
            If String.IsNullOrEmpty(Table) Then Table = Owner.Table()
        End Sub
    End Class

    Public Enum WhereConditionOperator
        Equal
        Greater
        Less
        NotEqual
        GreaterOrEqual
        LessOrEqual
        Between
        [Like]
    End Enum

    ''' <summary>
    ''' One parsed WHERE condition of an SQLStatement. Value1 and Value2 keep their text as written,
    ''' quotes and placeholders included, and Value2 is used only by BETWEEN.
    ''' </summary>
    Public Class WhereCondition
        Public Column As SQLColumn = Nothing
        Public [Operator] As WhereConditionOperator
        Public Value1 As String = ""
        Public Value2 As String = ""

        Public Function OperatorToString() As String
            Select Case [Operator]
                Case WhereConditionOperator.Equal
                    OperatorToString = "="
                Case WhereConditionOperator.Greater
                    OperatorToString = ">"
                Case WhereConditionOperator.Less
                    OperatorToString = "<"
                Case WhereConditionOperator.NotEqual
                    OperatorToString = "<>"
                Case WhereConditionOperator.GreaterOrEqual
                    OperatorToString = ">="
                Case WhereConditionOperator.LessOrEqual
                    OperatorToString = "<="
                Case WhereConditionOperator.Between
                    OperatorToString = "BETWEEN"
                Case Else
                    OperatorToString = "LIKE"
            End Select
        End Function

        ' Parametrized condition? Such as "> [ParamName]"
        Public Function Abstract() As Boolean
            Return Value1.StartsWith("[")
        End Function

        Public Function MustPad() As Boolean
            ' BETWEEN and LIKE are always written with spaces around them, since as words they
            ' would otherwise merge with the column and the value.
            Return [Operator] = WhereConditionOperator.Between OrElse [Operator] = WhereConditionOperator.Like
        End Function

        Public Overrides Function ToString() As String
            Return ToString(True, True)
        End Function

        ''' <summary>
        ''' Example: a column with Equal and value 'x' gives &lt;column&gt;='x' without padding and
        ''' &lt;column&gt; = 'x' with it; BETWEEN with values 1 and 5 gives &lt;column&gt; BETWEEN 1
        ''' AND 5.
        ''' </summary>
        Public Overloads Function ToString(IncludeTable As Boolean, Pad As Boolean) As String
            Pad = Pad OrElse MustPad()
            ToString = Column.ToString(IncludeTable)
            If Pad Then ToString &= Space(1)
            ToString &= OperatorToString()
            If Pad Then ToString &= Space(1)
            ToString &= Value1
            If [Operator] = WhereConditionOperator.Between Then ToString &= " AND " & Value2
        End Function

        Public Sub New(AnOwner As SQLStatement, ByRef AText As String)
            ' Splits on the operator tokens to get column and values: "Sensors.Denuder >= 40"
            ' gives "Sensors.Denuder " and " 40", and "t BETWEEN 1 AND 5" gives t, 1 and 5. The
            ' operator is then found by testing "<>", "<=" and ">=" before the single characters
            ' they contain.
            Dim Vals As String() = AText.Split({"<>", "<=", ">=", " BETWEEN ", "=", "<", ">", " LIKE ", " AND "}, StringSplitOptions.RemoveEmptyEntries)
            Column = New SQLColumn(AnOwner, Vals(0).Trim)
            Value1 = Vals(1).Trim
            If Vals.Length > 2 Then Value2 = Vals(2)

            If AText.IndexOf("<>") > -1 Then
                [Operator] = WhereConditionOperator.NotEqual
            ElseIf AText.IndexOf("<=") > -1 Then
                [Operator] = WhereConditionOperator.LessOrEqual
            ElseIf AText.IndexOf(">=") > -1 Then
                [Operator] = WhereConditionOperator.GreaterOrEqual
            ElseIf AText.IndexOf(" BETWEEN ", StringComparison.OrdinalIgnoreCase) > -1 Then
                [Operator] = WhereConditionOperator.Between
            ElseIf AText.IndexOf("=") > -1 Then
                [Operator] = WhereConditionOperator.Equal
            ElseIf AText.IndexOf(">") > -1 Then
                [Operator] = WhereConditionOperator.Greater
            ElseIf AText.IndexOf("<") > -1 Then
                [Operator] = WhereConditionOperator.Less
            ElseIf AText.IndexOf(" LIKE ", StringComparison.OrdinalIgnoreCase) > -1 Then
                [Operator] = WhereConditionOperator.Like
            End If
        End Sub

        Public Sub New(AnOwner As SQLStatement, AColumn As String, AnOperator As WhereConditionOperator, AVal1 As String, AVal2 As String)
            Column = New SQLColumn(AnOwner, AColumn)
            [Operator] = AnOperator
            Value1 = AVal1
            Value2 = AVal2
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(CType(obj, WhereCondition))
        End Function

        ''' <summary>
        ''' Compares column, table and both values without case and the operator exactly;
        ''' AddCondition uses it to skip duplicates.
        ''' </summary>
        Public Overloads Function Equals(ACond As WhereCondition) As Boolean
            Return ACond.Column.Column.Equals(Column.Column, StringComparison.OrdinalIgnoreCase) AndAlso
                   ACond.Column.Table.Equals(Column.Table, StringComparison.OrdinalIgnoreCase) AndAlso
                   ACond.Operator = [Operator] AndAlso
                   ACond.Value1.Equals(Value1, StringComparison.OrdinalIgnoreCase) AndAlso
                   ACond.Value2.Equals(Value2, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' Parsed model of one SELECT: columns, FROM tables, at most one LEFT JOIN with an ON equality,
    ''' AND-joined WHERE conditions, ORDER BY columns with optional DESC, and LIMIT. Text keeps the
    ''' string given to SetSQL, while ToString rebuilds the SQL from the lists.
    ''' </summary>
    Public Class SQLStatement
        Public Text As String = ""
        Public Columns As New List(Of SQLColumn)
        Public Tables As New List(Of String)
        Public JoinedTable As String = ""
        Public LeftColumn As SQLColumn = Nothing
        Public RightColumn As SQLColumn = Nothing
        Public Conditions As New List(Of WhereCondition)
        Public OrderColumns As New List(Of SQLColumn)
        Public Desc As Boolean = False
        ''' <summary>
        ''' -1 means there is no LIMIT clause.
        ''' </summary>
        Public Limit As Integer = -1

        Public Function Table() As String
            If Tables.Count = 0 Then
                Table = String.Empty
            Else
                Table = Tables(0)
            End If
        End Function

        Public Function Joined() As Boolean
            Return Not String.IsNullOrEmpty(JoinedTable)
        End Function

        Public Sub New(AText As String)
            SetSQL(AText)
        End Sub

        Public Sub Clear()
            Text = ""
            Columns.Clear()
            Tables.Clear()
            JoinedTable = ""
            LeftColumn = Nothing
            RightColumn = Nothing
            Conditions.Clear()
            OrderColumns.Clear()
            Desc = False
            Limit = -1
        End Sub

        ''' <summary>
        ''' Searches AText for each clause token in the order given and takes the first one found
        ''' anywhere, not the earliest in the text. The part before the token goes to NextClause and
        ''' the part after it stays in AText, so callers list clauses in SQL order. When none is
        ''' found, all of AText goes to NextClause, AText is unchanged and None is returned.
        ''' </summary>
        Public Function NextSQLClause(ByRef AText As String, ByRef NextClause As String, Clauses As SQLClause()) As SQLClause
            Dim Res As SQLClause
            Dim Token As String
            Dim N As Integer

            ' For the ON equality the spaces are removed first, so "Measurements.ID =
            ' Sensors.IDMeasurement" splits cleanly at '='.
            If Clauses(0) = SQLClause.Equ Then AText = KillSpaces(AText)

            For Each Clause As SQLClause In Clauses
                Token = SQLClauseToToken(Clause)
                N = AText.IndexOf(Token, StringComparison.OrdinalIgnoreCase)
                If N > -1 Then
                    NextClause = AText.Substring(0, N)
                    AText = AText.Substring(N + Token.Length)
                    Return Clause
                End If
            Next

            NextClause = AText
            Res = SQLClause.None
            Return Res
        End Function

        Public Sub SetSQL(AText As String)
            Dim Clause As SQLClause
            Dim N As Integer
            Dim Text1 As String
            Dim Tokens As String()

            Clear()
            AText = AText.Trim
            Text = AText

            If Not String.IsNullOrEmpty(Text) Then
                ' Assumes the text begins with "SELECT " (7 characters) and contains " FROM ";
                ' anything else throws, and the module's SQL text helpers catch that.
                AText = AText.Substring(7)
                N = Trim(AText).IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                Text1 = AText.Substring(0, N)
                AText = AText.Substring(N + 6)
                Tokens = Text1.Split({","}, StringSplitOptions.RemoveEmptyEntries)
                For Each Token As String In Tokens
                    Columns.Add(New SQLColumn(Me, Token.Trim))
                Next

                ' Everything between FROM and the next clause is the table list, for example
                ' Sensors for the joined chart preset.
                Clause = NextSQLClause(AText, Text1, {SQLClause.Join, SQLClause.Where, SQLClause.Order, SQLClause.Limit})
                Tokens = Text1.Split({","}, StringSplitOptions.RemoveEmptyEntries)
                For Each Token As String In Tokens
                    Tables.Add(Token.Trim)
                Next
                ' Columns without a table prefix were created before Tables was filled; they now
                ' receive the first table.
                For Each Col As SQLColumn In Columns
                    Col.ForceTable()
                Next

                ' Trace for "FROM Sensors LEFT JOIN Measurements ON Measurements.ID =
                ' Sensors.IDMeasurement WHERE ...". The join text up to WHERE is split at ON,
                ' giving JoinedTable "Measurements", and then at '=', giving LeftColumn
                ' Measurements.ID and RightColumn Sensors.IDMeasurement.
                If Clause = SQLClause.Join Then
                    Clause = NextSQLClause(AText, Text1, {SQLClause.Where, SQLClause.Order, SQLClause.Limit})
                    Dim Text2 As String = ""
                    NextSQLClause(Text1, Text2, {SQLClause.[On]})
                    JoinedTable = Text2
                    NextSQLClause(Text1, Text2, {SQLClause.Equ})
                    LeftColumn = New SQLColumn(Me, Text2)
                    RightColumn = New SQLColumn(Me, Text1)
                End If

                If Clause = SQLClause.Where Then
                    Clause = NextSQLClause(AText, Text1, {SQLClause.Order, SQLClause.Limit})
                    ' Splitting at " AND " also cuts BETWEEN ranges apart, so the next token is
                    ' glued back on and then skipped: "t BETWEEN 1 AND 5 AND x=2" yields the
                    ' conditions "t BETWEEN 1 AND 5" and "x=2".
                    Tokens = Text1.Split({" AND "}, StringSplitOptions.RemoveEmptyEntries)
                    Dim UnknownBetween As Boolean = False
                    For i As Integer = 0 To Tokens.GetUpperBound(0)
                        If UnknownBetween Then
                            UnknownBetween = False
                        Else
                            Dim CondText As String = Tokens(i).Trim
                            If CondText.IndexOf(" BETWEEN ", StringComparison.OrdinalIgnoreCase) > -1 Then
                                UnknownBetween = True
                                CondText &= " AND " & Tokens(i + 1).Trim
                            End If
                            Conditions.Add(New WhereCondition(Me, CondText))
                        End If
                    Next
                End If

                If Clause = SQLClause.Order Then
                    ' DESC is searched before LIMIT, their order in SQL; here DESC applies to the
                    ' ORDER BY as a whole.
                    Clause = NextSQLClause(AText, Text1, {SQLClause.Desc, SQLClause.Limit})
                    Tokens = Text1.Split({","}, StringSplitOptions.RemoveEmptyEntries)
                    For Each Token As String In Tokens
                        OrderColumns.Add(New SQLColumn(Me, Token.Trim))
                    Next
                End If

                If Clause = SQLClause.Desc Then
                    Clause = NextSQLClause(AText, Text1, {SQLClause.Limit})
                    Desc = True
                End If

                ' Integer.Parse throws on anything but a plain number after LIMIT, such as the
                ' offset form "10,20".
                If Clause = SQLClause.Limit Then Limit = Integer.Parse(Text1)
            End If
        End Sub

        Public Overloads Overrides Function ToString() As String
            Return ToString(True)
        End Function

        ''' <summary>
        ''' Pad puts spaces around '=' in the ON clause and around operators in conditions, while
        ''' BETWEEN and LIKE are padded either way. Tables are joined by commas, and DESC is written
        ''' only together with ORDER BY columns.
        ''' </summary>
        Public Overloads Function ToString(Pad As Boolean) As String
            Dim Res As New StringBuilder
            Dim HasPreviousCondition As Boolean
            Dim HasPrevious As Boolean

            Res.Append("SELECT ")
            HasPrevious = False
            For Each Col As SQLColumn In Columns
                If HasPrevious Then Res.Append(",")
                HasPrevious = True
                Res.Append(Col.ToString)
            Next
            Res.Append(" FROM ")

            HasPrevious = False
            For Each Table As String In Tables
                If HasPrevious Then Res.Append(",")
                HasPrevious = True
                Res.Append(Table)
            Next

            If Joined() Then
                Res.Append(" LEFT JOIN ")
                Res.Append(JoinedTable)
                Res.Append(" ON ")
                Res.Append(LeftColumn.ToString)
                If Pad Then Res.Append(Space(1))
                Res.Append("=")
                If Pad Then Res.Append(Space(1))
                Res.Append(RightColumn.ToString)
            End If

            If Conditions.Count > 0 Then
                HasPreviousCondition = False
                Res.Append(" WHERE ")
                For Each Cond As WhereCondition In Conditions
                    If HasPreviousCondition Then Res.Append(" AND ")
                    HasPreviousCondition = True
                    Res.Append(Cond.ToString(True, Pad))
                Next
            End If

            If OrderColumns.Count > 0 Then
                Res.Append(" ORDER BY ")
                HasPrevious = False

                For Each Col As SQLColumn In OrderColumns
                    If HasPrevious Then Res.Append(",")
                    HasPrevious = True
                    Res.Append(Col.ToString)
                Next

                If Desc Then Res.Append(" DESC")
            End If

            If Limit > -1 Then
                Res.Append(" LIMIT ")
                Res.Append(CStr(Limit))
            End If
            Return Res.ToString
        End Function

        ''' <summary>
        ''' Re-parses Text, the string last given to SetSQL, so changes made to the lists
        ''' afterwards, by ChangeTable, AddColumn and the like, are not in the copy.
        ''' </summary>
        Public Function Clone() As SQLStatement
            Return New SQLStatement(Text)
        End Function

        Public Function ColumnNames() As List(Of String)
            Dim Res As New List(Of String)

            For Each Column As SQLColumn In Columns
                Res.Add(Column.ToString)
            Next

            Return Res
        End Function

        ''' <summary>
        ''' Substring test on the first table name, so Sensors matches.
        ''' </summary>
        Public Function IsSensor() As Boolean
            Return Table().IndexOf("Sensor", StringComparison.OrdinalIgnoreCase) > -1
        End Function

        ''' <summary>
        ''' Works on a clone, so this statement is unchanged; earlier ORDER BY columns are replaced
        ''' by rowid while DESC and LIMIT are kept.
        ''' </summary>
        Public Function SortByRowID() As String
            Dim Stmt As SQLStatement

            Stmt = Clone()
            Stmt.OrderColumns.Clear()
            Stmt.OrderColumns.Add(New SQLColumn(Me, "rowid"))

            Return Stmt.ToString()
        End Function

        ''' <summary>
        ''' Renames the first table equal to Old, ignoring case, and every reference to it in
        ''' columns, join, conditions and order columns. When the joined table is renamed,
        ''' LeftColumn's table follows it.
        ''' </summary>
        Public Sub ChangeTable(Old As String, Val As String)
            Old = Old.Trim
            Val = Val.Trim

            For i As Integer = 0 To Tables.Count - 1
                If Tables(i).Equals(Old, StringComparison.OrdinalIgnoreCase) Then
                    Tables(i) = Val

                    For Each Col As SQLColumn In Columns
                        If Col.Table.Equals(Old, StringComparison.OrdinalIgnoreCase) Then Col.Table = Val
                    Next

                    If Joined() Then
                        If JoinedTable.Equals(Old, StringComparison.OrdinalIgnoreCase) Then
                            JoinedTable = Val
                            LeftColumn.Table = Val
                        End If

                        If RightColumn.Table.Equals(Old, StringComparison.OrdinalIgnoreCase) Then RightColumn.Table = Val
                    End If

                    For Each Cond As WhereCondition In Conditions
                        If Cond.Column.Table.Equals(Old, StringComparison.OrdinalIgnoreCase) Then Cond.Column.Table = Val
                    Next

                    For Each Col As SQLColumn In OrderColumns
                        If Col.Table.Equals(Old, StringComparison.OrdinalIgnoreCase) Then Col.Table = Val
                    Next

                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Tables.Contains compares exactly, so a name that differs only in case is added as a
        ''' second table.
        ''' </summary>
        Public Sub AddTable(ATable As String)
            ATable = ATable.Trim
            If Not Tables.Contains(ATable) Then Tables.Add(ATable)
        End Sub

        ''' <summary>
        ''' Removing a table also removes every column, condition and order column that refers to
        ''' it, and the join when it is the joined table. The loops run backwards so RemoveAt does
        ''' not shift items still to be checked.
        ''' </summary>
        Public Sub RemoveTable(ATable As String)
            ATable = ATable.Trim

            For i As Integer = 0 To Tables.Count - 1
                If Tables(i).Equals(ATable, StringComparison.OrdinalIgnoreCase) Then
                    Tables.RemoveAt(i)

                    For j As Integer = Columns.Count - 1 To 0 Step -1
                        If Columns(j).Table.Equals(ATable, StringComparison.OrdinalIgnoreCase) Then Columns.RemoveAt(j)
                    Next

                    If JoinedTable.Equals(ATable, StringComparison.OrdinalIgnoreCase) Then
                        JoinedTable = String.Empty
                        LeftColumn = Nothing
                        RightColumn = Nothing
                    End If

                    For j As Integer = Conditions.Count - 1 To 0 Step -1
                        If Conditions(j).Column.Table.Equals(ATable, StringComparison.OrdinalIgnoreCase) Then Conditions.RemoveAt(j)
                    Next

                    For j As Integer = OrderColumns.Count - 1 To 0 Step -1
                        If OrderColumns(j).Table.Equals(ATable, StringComparison.OrdinalIgnoreCase) Then OrderColumns.RemoveAt(j)
                    Next

                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' A column text without a table part gets the first table through SQLColumn.
        ''' </summary>
        Public Sub AddColumn(ACol As String)
            ACol = ACol.Trim
            Columns.Add(New SQLColumn(Me, ACol))
        End Sub

        ''' <summary>
        ''' Matches by column name only, so columns of that name are removed from every table.
        ''' </summary>
        Public Sub RemoveColumn(ACol As String)

            For i As Integer = Columns.Count - 1 To 0 Step -1
                If Columns(i).Column.Equals(ACol, StringComparison.OrdinalIgnoreCase) Then Columns.RemoveAt(i)
            Next
        End Sub

        ''' <summary>
        ''' A condition equal to one already present (see WhereCondition.Equals) is not added twice.
        ''' </summary>
        Public Sub AddCondition(AColumn As String, AnOperator As WhereConditionOperator, AVal1 As String, AVal2 As String)
            Dim Cond As New WhereCondition(Me, AColumn, AnOperator, AVal1, AVal2)

            For Each wc As WhereCondition In Conditions
                If wc.Equals(Cond) Then Exit Sub
            Next

            Conditions.Add(Cond)
        End Sub
    End Class
#End Region

#Region "Virtual Db"
    ''' <summary>
    ''' One cached block of rows for VirtualDbCache, with bounds derived from the row and the page
    ''' size: with 500 rows per page, row 1234 lies in the page from 1000 to 1499.
    ''' </summary>
    Public Class VirtualDbPage
        Public FOwner As VirtualDbCache
        Public FTable As DataTable
        Public FLowIndex As Integer
        Public FHighIndex As Integer

        Public Sub New(AnOwner As VirtualDbCache, ATable As DataTable, ARow As Integer)
            FOwner = AnOwner
            FTable = ATable
            FLowIndex = LowIndex(FOwner.FRowsPerPage, ARow)
            FHighIndex = HighIndex(FOwner.FRowsPerPage, ARow)
        End Sub

        ''' <summary>
        ''' Integer division rounds down to the page start: (1234 \ 500) * 500 = 1000.
        ''' </summary>
        Public Shared Function LowIndex(ARowsPerPage As Integer, ARow As Integer) As Integer
            Return (ARow \ ARowsPerPage) * ARowsPerPage
        End Function

        Public Shared Function HighIndex(ARowsPerPage As Integer, ARow As Integer) As Integer
            Return LowIndex(ARowsPerPage, ARow) + ARowsPerPage - 1
        End Function
    End Class

    ''' <summary>
    ''' Serves a virtual-mode DataGridView from a preset query. It holds two pages of rows and, on a
    ''' miss, replaces the page farther from the requested row. FConnection is the connection name
    ''' substituted into the preset, not a database connection.
    ''' </summary>
    Public Class VirtualDbCache
        Public FConnection As String
        Public FGrid As DataGridView = Nothing
        Public FRowsPerPage As Integer = 500
        Public FPresetTable As String
        Public FPreset As String
        Public FSQL As String = ""
        Public FColumns As DataColumnCollection
        Public FPages As VirtualDbPage()
        ''' <summary>
        ''' Cloned from DbData when the cache is constructed, so CreateBaseConnection must already
        ''' have configured DbData; SetPreset reads the first row through this connection.
        ''' </summary>
        Public FDbConnection As SQLiteConnection = CType(DbData.Clone(), SQLiteConnection)
        ''' <summary>
        ''' First column of the query's first row, read as a Long by SetPreset; 0 when there is no
        ''' row.
        ''' </summary>
        Public FLastReading As Long = 0
        Public FTimeColumn As String = ""
        ''' <summary>
        ''' CreatePageTable compares requested rows with this value; it stays -1, which disables
        ''' that special case, unless it is assigned.
        ''' </summary>
        Public Property TotalRows As Integer = -1

        Public Sub New(AConnection As String, AGrid As DataGridView, APresetTable As String, ARowsPerPage As Integer)
            FConnection = AConnection
            FGrid = AGrid
            ' The grid's Tag points back to this cache, so grid handlers can reach the cache from
            ' the grid alone.
            FGrid.Tag = Me
            FRowsPerPage = ARowsPerPage
            FPresetTable = APresetTable
        End Sub

        ''' <summary>
        ''' Loads the preset and counts its rows, unless the caller supplies ARowCount; a count
        ''' found here is passed back through the ByRef argument. It then fills both cache pages,
        ''' rebuilds the grid columns with headers from FieldMetadata and sets RowCount. Errors
        ''' after the placeholder substitution end the method quietly.
        ''' </summary>
        Public Sub SetPreset(APreset As String, Optional ByRef ARowCount As Integer = -1)
            FSQL = PresetSQL(FPresetTable, APreset)
            If String.IsNullOrEmpty(FSQL) Then
                ' An empty or missing preset empties the grid; the later steps then throw inside
                ' the Try and are ignored.
                FGrid.RowCount = 0
            End If
            ' The placeholder becomes the connection name as a quoted SQL literal, so WHERE
            ' Measurements.Name=[HgLoggerPlusConnectionName] compares with that name.
            FSQL = Trim(FSQL.Replace("[HgLoggerPlusConnectionName]", StringToSQLite(FConnection)))
            FTimeColumn = FirstSQLColumn(FSQL)

            Try
                ' Everything from the first upper-case FROM onward is kept, ORDER BY included, and
                ' counted with COUNT().
                Dim sqlCount As String = "SELECT COUNT() " & FSQL.Substring(FSQL.IndexOf("FROM"))
                If ARowCount < 0 Then ARowCount = DbGetDataCountFaster(DataConnectionString, sqlCount)

                Using rdr As SQLiteDataReader = New SQLiteCommand(FSQL, FDbConnection).ExecuteReader()
                    If Not IsNothing(rdr) AndAlso rdr.Read() Then
                        FLastReading = DBLongDef(rdr, 0, 0)
                    Else
                        FLastReading = 0
                    End If
                    rdr.Close()
                End Using

                ' Initialize sets FColumns through CreatePageTable, and the column loop below
                ' needs it.
                Initialize()
                FGrid.Columns.Clear()
                Dim idx As Integer = 0
                If FGrid.Columns.Count = 1 Then
                    FGrid.Columns(0).Name = FColumns(0).ColumnName
                    FGrid.Columns(0).HeaderText = HeaderByField(FColumns(0).ColumnName)
                    idx = 1
                End If
                For idx = idx To FColumns.Count - 1
                    ' A column name without a FieldMetadata entry makes HeaderByField throw, which
                    ' ends the method through the Catch.
                    FGrid.Columns.Add(FColumns(idx).ColumnName, HeaderByField(FColumns(idx).ColumnName))
                Next

                FGrid.VirtualMode = True
                FGrid.RowCount = ARowCount
                ' Follows the newest rows: a grid scrolled to within the visible rows plus 10 of
                ' the end, or one at the top, jumps to the last row. Example: 1000 rows with 20
                ' visible give a margin of 30, so a first displayed row of 975 (more than 970)
                ' moves to row 999, while 500 stays where it is.
                If FGrid.FirstDisplayedScrollingRowIndex > 0 Then
                    Dim NewDisplayed As Integer = FGrid.DisplayedRowCount(False) + 10
                    If FGrid.FirstDisplayedScrollingRowIndex > ARowCount - NewDisplayed AndAlso FGrid.RowCount > 0 Then
                        FGrid.FirstDisplayedScrollingRowIndex = FGrid.RowCount - 1
                    End If
                Else
                    If FGrid.RowCount > 0 Then
                        FGrid.FirstDisplayedScrollingRowIndex = FGrid.RowCount - 1
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Called per cell. Returns the formatted text from a cached page, or loads the page
        ''' containing the row and tries again. Returns Nothing when the row lies beyond the query's
        ''' rows or loading fails.
        ''' </summary>
        Public Function RetrieveElement(ACol As Integer, ARow As Integer) As Object
            Dim Element As Object = Nothing

            Try
                If SetElementIfCached(ACol, ARow, Element) Then Return Element
                RetrieveData(ACol, ARow)
                If SetElementIfCached(ACol, ARow, Element) Then Return Element
            Catch ex As Exception
                Dim Msg As String = ex.Message
            End Try

            Return Nothing
        End Function

        Private Function SetElementIfCached(ACol As Integer, ARow As Integer, ByRef Element As Object) As Boolean
            For i As Integer = 0 To 1
                ' The second test covers a short last page: with 500 rows per page and 1203 rows,
                ' the page from 1000 holds 203 rows, so row 1250 is within its bounds but not
                ' present.
                If IsRowCachedInPage(i, ARow) AndAlso ARow Mod FRowsPerPage < FPages(i).FTable.Rows.Count Then
                    Element = FormatField(FPages(i).FTable, ACol, ARow Mod FRowsPerPage)
                    Return True
                End If
            Next

            Return False
        End Function

        Private Sub Initialize()
            ' Starts with the first two pages, rows 0 to twice FRowsPerPage minus 1, already
            ' loaded.
            FPages = {New VirtualDbPage(Me, CreatePageTable(VirtualDbPage.LowIndex(FRowsPerPage, 0)), 0),
                      New VirtualDbPage(Me, CreatePageTable(VirtualDbPage.LowIndex(FRowsPerPage, FRowsPerPage)), FRowsPerPage)}
        End Sub

        Private Function RetrieveData(ACol As Integer, ARow As Integer) As Object
            ' Loads the page containing ARow and stores it in the slot UnusedPage picks, replacing
            ' the page there; the value returned is not used by RetrieveElement.
            Dim Table As DataTable = CreatePageTable(VirtualDbPage.LowIndex(FRowsPerPage, ARow), ARow)
            Dim Page As Integer = UnusedPage(ARow)
            Dim RowIndex As Integer

            FPages(Page) = New VirtualDbPage(Me, Table, ARow)
            RowIndex = ARow Mod FRowsPerPage

            If RowIndex > FPages(Page).FTable.Rows.Count - 1 Then
                Return Nothing
            Else
                Return FPages(Page).FTable.Rows(RowIndex)(ACol)
            End If
        End Function

        Private Function UnusedPage(ARow As Integer) As Integer
            Dim Dist1, Dist2 As Integer

            ' Chooses the page farther from ARow for replacement, measured from the high ends when
            ' ARow lies above both pages and from the low ends otherwise. Example with pages 0-499
            ' and 500-999 and row 1700: distances 1201 and 701, so page 0 is replaced and 500-999
            ' is kept.
            If ARow > FPages(0).FHighIndex AndAlso ARow > FPages(1).FHighIndex Then
                Dist1 = ARow - FPages(0).FHighIndex
                Dist2 = ARow - FPages(1).FHighIndex
            Else
                Dist1 = FPages(0).FLowIndex - ARow
                Dist2 = FPages(1).FLowIndex - ARow
            End If
            Return CInt(IIf(Dist1 < Dist2, 1, 0))
        End Function

        Private Function UsedPage(ARow As Integer) As Integer
            Return CInt(IIf(UnusedPage(ARow) = 0, 1, 0))
        End Function

        Private Function IsRowCachedInPage(APage As Integer, ARow As Integer) As Boolean
            Return InRange(ARow, FPages(APage).FLowIndex, FPages(APage).FHighIndex)
        End Function

        Public Function CreatePageTable(ALowIndex As Integer, Optional RequestedRowIndex As Integer = -1) As DataTable
            ' Fetches one page by offset and count: for low index 1000 and 500 rows per page,
            ' SELECT * FROM (<preset SQL>) LIMIT 1000,500.
            Dim sql As String = "SELECT * FROM (" & FSQL & ") LIMIT " & ALowIndex & "," & FRowsPerPage
            'Change the query if last row is requested
            If RequestedRowIndex <> -1 AndAlso RequestedRowIndex + 1 = TotalRows Then
                sql = FSQL & " DESC LIMIT 1"
            End If
            ' A fresh connection per page keeps page loads apart from the shared DbData and its
            ' busy tracking; Finally closes it.
            Dim Connection As New SQLiteConnection(DbData.ConnectionString)
            Connection.Open()
            Dim Reader As SQLiteDataReader = New SQLiteCommand(sql, Connection).ExecuteReader()
            Dim FTable As New DataTable

            Try
                FTable.Locale = System.Globalization.CultureInfo.InvariantCulture
                FTable.CaseSensitive = False
                Try
                    ' A load error is swallowed and the table is returned as it stands.
                    FTable.Load(Reader)
                Catch ex As Exception
                    Dim Msg As String = ex.Message
                End Try

                Return FTable
            Finally
                ' Query never registered this reader, so only the reader itself is closed here.
                CleanupReader(Reader, False)

                Connection.Close()
                Connection.Dispose()
                ' FColumns comes from the last table built; SetPreset reads the grid's column
                ' names from it.
                FColumns = FTable.Columns
            End Try
        End Function
    End Class
#End Region
End Module
