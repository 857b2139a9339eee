/*
 * Builds a throwaway environment per instance: a unique temporary folder holding the readings and
 * config SQLite databases with the program's tables, plus an eight-line analyser file and a
 * two-row sensor file. Tests reach the databases only through the Data and Config connection
 * strings, which Execute opens afresh for every statement. Import runs both sample files through
 * FileParser and RecordsImporter. Ticks and Line produce the times and lines that assertions
 * compare with, and Wait pumps Windows Forms messages so dialog jobs can finish.
 */
using System.Data.SQLite;
using System.Globalization;
using System.IO;

namespace HgLoggerPlusUtilities.Tests
{
    /// <summary>
    /// The program's two databases in a scratch folder, with sample files of an analyser and of
    /// the 1130/1135 sensors.
    /// </summary>
    public class TestDb
    {
        // The statements that 003_HgLoggerPlus/src/Db.vb runs (CreateTblReadings, CreateTblMeasurements,
        // CreateTblSensors, CreateTblSerialConnections), copied exactly: C# cannot call the VB program.
        private static readonly string[] DataSchema =
        {
            "CREATE TABLE IF NOT EXISTS Readings (ID Guid PRIMARY KEY,Name TEXT NOT NULL COLLATE NOCASE,InstrumentRxTimeLocal INTEGER,ComputerRxTimeLocal INTEGER,TransmissionLine TEXT,CONSTRAINT pkReadings UNIQUE (ID));",
            "CREATE INDEX IF NOT EXISTS idxReadingsInstrumentRxTimeLocal ON Readings(InstrumentRxTimeLocal)",
            "CREATE TABLE IF NOT EXISTS Measurements (ID Guid PRIMARY KEY,Name TEXT COLLATE NOCASE,Label TEXT COLLATE NOCASE,InstrumentTime INTEGER,InstrumentRxTimeLocal INTEGER,InstrumentRxTimeUTC INTEGER,InstrumentTimeUnix INTEGER,InstrumentRxTimeUnixLocal INTEGER,InstrumentRxTimeUnixUTC INTEGER,InstrumentActivity TEXT COLLATE NOCASE,InstrumentCartridge TEXT COLLATE NOCASE,InstrumentZeroSubtraction INTEGER,InstrumentDesorbtionFlag TEXT COLLATE NOCASE,InstrumentEventFlag INTEGER,InstrumentABCycle INTEGER,InstrumentSampleVolume REAL,InstrumentBaselineVoltage REAL,InstrumentBaselineStdDev REAL,InstrumentPeakMaxVoltage REAL,InstrumentPeakArea REAL,InstrumentConcentration REAL,CONSTRAINT pkMeasurements UNIQUE (ID) ON CONFLICT IGNORE);",
            "CREATE INDEX IF NOT EXISTS idxInstrumentRxTimeLocal ON Measurements(InstrumentRxTimeLocal)",
            "CREATE INDEX IF NOT EXISTS idxInstrumentTime ON Measurements(InstrumentTime)",
            "CREATE UNIQUE INDEX IF NOT EXISTS idxMeasurementUnique ON Measurements(Name, InstrumentTime, InstrumentActivity)",
            "CREATE TABLE IF NOT EXISTS Sensors (ID Guid PRIMARY KEY,Name TEXT NOT NULL COLLATE NOCASE,ComputerRxTimeLocal INTEGER,Denuder REAL,DenuderSp1 REAL,DenuderSp2 REAL,SampleLine REAL,SampleLineSp1 REAL,SampleLineSp2 REAL,ExternalHeater REAL,ExternalHeaterSp1 REAL,ExternalHeaterSp2 REAL,Case1130 REAL,Case1130Sp1 REAL,Case1130Sp2 REAL,SampleFlow REAL,Particulate REAL,ParticulateSp1 REAL,ParticulateSp2 REAL,Pyrolizer REAL,PyrolizerSp1 REAL,PyrolizerSp2 REAL,Case1135 REAL,Case1135Sp1 REAL,Case1135Sp2 REAL,IDMeasurement Guid,CONSTRAINT pkSensors UNIQUE (ID));",
            "CREATE UNIQUE INDEX IF NOT EXISTS idxSensorsUnique ON Sensors(Name,ComputerRxTimeLocal)",
            "CREATE INDEX IF NOT EXISTS idxSensorsTime ON Sensors(ComputerRxTimeLocal)"
        };

        /// <summary>
        /// The ALTER has no existence guard, so this schema runs only on a new database file, as
        /// each instance's fresh folder provides.
        /// </summary>
        private static readonly string[] ConfigSchema =
        {
            "CREATE TABLE IF NOT EXISTS SerialConnections (Name TEXT NOT NULL UNIQUE COLLATE NOCASE,Hardware INTEGER,Enabled INTEGER,Paused INTEGER,COMPort TEXT COLLATE NOCASE,Baudrate INTEGER,DataPath TEXT COLLATE NOCASE,FilePrefix TEXT COLLATE NOCASE,SensorFilePrefix TEXT COLLATE NOCASE,FileExtension TEXT COLLATE NOCASE,ExportInterval INTEGER,COMPort1130 TEXT COLLATE NOCASE,Has1135 INTEGER,IPAddress TEXT,TCPPort TEXT,CONSTRAINT pkSerialConnections PRIMARY KEY (Name));",
            "ALTER TABLE SerialConnections ADD COLUMN EnableDataComPlugin INTEGER DEFAULT 1"
        };

        /// <summary>
        /// The device name the samples are imported under; Count filters on it by default.
        /// </summary>
        public const string Device = "2537-1";

        /// <summary>
        /// A new Guid per instance keeps tests from sharing files.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "hglp-" + Guid.NewGuid().ToString("N"));
        public readonly string Data, Config, AnalyserFile, SensorFile;

        public TestDb()
        {
            Directory.CreateDirectory(Folder);
            // Create returns the connection string, not the file path.
            Data = Create("HgLoggerPlus.readings", DataSchema);
            Config = Create("HgLoggerPlus.config", ConfigSchema);

            AnalyserFile = Path.Combine(Folder, "analyser.dat");
            // Eight lines: a start line, a CALIBRATION line with the serial number, five
            // measurement lines (zero, span, three continuous) and a BlCorr line.
            File.WriteAllLines(AnalyserFile, new[]
            {
                "Start      : 24-06-01 11:49:00 warm up",
                "CALIBRATION: 24-06-01 11:52:00  S/N: 2537X-0042  H/W: 2.00  S/W: 2.07",
                Line("12:00:00", "ZERO", "A", 0.002, 0.0),
                Line("12:05:00", "SPAN", "B", 20.1, 12.0),
                Line("12:10:00", "CONT", "A", 14.733, 1.482),
                Line("12:15:00", "CONT", "B", 14.512, 1.461),
                "BlCorr                             0.012",
                Line("12:30:00", "CONT", "A", 15.204, 1.530)
            });

            SensorFile = Path.Combine(Folder, "sensors.sensor");
            // 22 values of 50.00 follow each stamp.
            string values = "," + string.Join(",", Enumerable.Repeat("50.00", 22));
            // Two rows, at 12:11 and 12:16, after the header.
            File.WriteAllLines(SensorFile, new[] { Constants.SensorsTextFileHeader, "2024-06-01 12:11:00" + values, "2024-06-01 12:16:00" + values });
        }

        /// <summary>
        ///     An 80-character measurement line of 2024-06-01 as the analyser sends it
        /// </summary>
        public static string Line(string time, string activity, string cartridge, double area, double concentration) =>
            string.Format(CultureInfo.InvariantCulture, "24-06-01 {0} {1} {2} OK  0   300   7.500 0.017 0.0008 0.412 {3,7:F3} {4,8:F3}", time, activity, cartridge, area, concentration);

        /// <summary>
        /// Parses the time on the sample day with the invariant culture and returns the ticks of a
        /// DateTime of unspecified kind; "12:10:00", for example, gives 12:10 on that day.
        /// </summary>
        public static long Ticks(string time) => DateTime.Parse("2024-06-01 " + time, CultureInfo.InvariantCulture).Ticks;

        private string Create(string file, string[] statements)
        {
            // BinaryGUID=False makes System.Data.SQLite store Guid columns as text rather than as
            // 16-byte blobs.
            string connectionString = $"Data Source={Path.Combine(Folder, file)};BinaryGUID=False";
            foreach (string sql in statements)
            {
                Execute(connectionString, sql);
            }
            return connectionString;
        }

        public static object Execute(string connectionString, string sql, params object[] values)
        {
            using var connection = new SQLiteConnection(connectionString);
            connection.Open();
            using var command = new SQLiteCommand(sql, connection);
            for (int i = 0; i < values.Length; i++)
            {
                // AddWithValue infers each parameter's type from its value, so long ticks bind as
                // integers.
                command.Parameters.AddWithValue("@p" + i, values[i]);
            }
            return command.ExecuteScalar();
        }

        /// <summary>
        /// The table name is interpolated, so only fixed table names are passed; the name match
        /// uses the columns' NOCASE collation.
        /// </summary>
        public long Count(string table, string name = Device) => (long)Execute(Data, $"SELECT COUNT(*) FROM {table} WHERE Name = @p0", name);

        /// <summary>
        ///     Both files read and imported as the maintenance dialog does it
        /// </summary>
        public void Import()
        {
            // The analyser file goes first, then the sensors, each with its own parser and
            // importer.
            foreach (string file in new[] { AnalyserFile, SensorFile })
            {
                var parser = new FileParser(Device);
                parser.Parse(file);
                var importer = new RecordsImporter(Data);
                importer.AddRecords(parser.Records);
                // The join relation check runs before importing starts.
                importer.CheckAndRebuildJoinRelation();
                importer.StartImporting();
            }
        }

        /// <summary>
        ///     Pumps the form's messages until done, at most 30 s.
        /// </summary>
        public static void Wait(Func<bool> done)
        {
            // One deadline for the whole wait, checked before each round.
            DateTime until = DateTime.Now.AddSeconds(30);
            while (!done())
            {
                Xunit.Assert.True(DateTime.Now < until, "timed out");
                // DoEvents lets the UI thread handle timers, button state and task continuations
                // between checks.
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }
    }
}
