/*
 * Runs one device's database maintenance window: it imports data files and purges that device's
 * rows by time range, one background task at a time. An import sorts the chosen files and parses
 * each one. It drops records whose time key was already seen in this run and queues one importer
 * per file. It then imports transmission-line importers before sensor importers and reports the
 * inserted count through OnDataRowsHaveBeenChanged. A purge reads the stored time range to seed a
 * date-time picker, asks for confirmation and hands a tick-based condition to a PurgeDataTable,
 * whose finish events end the task. All tasks share one CancellationTokenSource that TaskPreInit
 * creates and TaskPostCleanup disposes, and InitShow must run before any button is used because it
 * supplies the connection strings and builds the PurgeDataTable.
 */
using System.Data.SQLite;
using HgLoggerPlusUtilities.Forms;
using WelmeTia.Utilities;

namespace HgLoggerPlusUtilities
{
    public partial class FormDatabaseMaintenance : Form
    {
        #region Constants

        /// <summary>
        /// Table names used in the purge queries, the time-range lookups and the log messages; each
        /// purge passes one of them to PurgeDataTable.PurgeAsync.
        /// </summary>
        private const string SensorsTableName = "Sensors";
        private const string MeasurementsTableName = "Measurements";
        /// <summary>
        /// Transmission lines are stored in the table named Readings, so this constant, not the
        /// button text, decides which table a transmission-line purge touches.
        /// </summary>
        private const string TransmissionLinesTableName = "Readings";
        #endregion

        #region Members and properties

        /// <summary>
        /// One picker instance is reused by all three time-range purges, so each call to
        /// ShowDateTimePicker reinitialises it with that purge's own bounds.
        /// </summary>
        private readonly FormDateTimePicker frmDateTimePicker = new FormDateTimePicker();

        /// <summary>
        /// Each entry holds the records of one parsed file, in sorted file order. Both lists are
        /// emptied at the start of every import run, so importers never carry over between runs.
        /// </summary>
        private readonly List<RecordsImporter> ListOfTransmissionLinesRecords = new List<RecordsImporter>();
        private readonly List<RecordsImporter> ListOfSensorsRecords = new List<RecordsImporter>();

        /// <summary> For data replication due to the reason that analyzer can set last-trial time before start-trial time !!!
        /// This must be cleared after every data processing. Otherwise, newly imported data would be filtered out !!!</summary>
        private Dictionary<long, RecordAbstract>? preSelfDuplicationCheckOfMeasurements;
        /// <summary>
        /// Keyed by InstrumentRxTimeLocal of RecordReading records. Like the other two maps, it is
        /// null until ClearProgress first runs, and PreSelfDuplicationCheck relies on that having
        /// happened.
        /// </summary>
        private Dictionary<long, RecordAbstract>? preSelfDuplicationCheckOfTransmissionLines;
        /// <summary>
        /// Keyed by ComputerRxTimeLocal of RecordSensor records, which is the same column the
        /// sensor purge filters on.
        /// </summary>
        private Dictionary<long, RecordAbstract>? preSelfDuplicationCheckOfSensprs;


        /// <summary>
        /// Backing fields are only written through the four properties below, so the label text and
        /// the bar always move together.
        /// </summary>
        int _ValueOfImportingDataProgress = 0;
        protected int ValueOfImportingDataProgress
        {
            get => _ValueOfImportingDataProgress;
            set
            {
                // Negative values are ignored and leave the old value and display in place. Zero
                // is accepted, which is how ClearProgress resets the display to "0/0".
                if (value > -1)
                {
                    _ValueOfImportingDataProgress = value;
                    // The label shows the current value over the current maximum; for example,
                    // value 3 with maximum 10 shows "3/10", and the bar gets the same pair.
                    WinFormsUITools.ChangeLabelText(labelImportingDataProgress, $"{_ValueOfImportingDataProgress}/{_MaximumOfImportingDataProgress}");
                    WinFormsUITools.UpdateProgressBar(progressBarImportingData, _ValueOfImportingDataProgress, _MaximumOfImportingDataProgress);
                }
            }
        }

        int _MaximumOfImportingDataProgress = 0;
        protected int MaximumOfImportingDataProgress
        {
            get => _MaximumOfImportingDataProgress;
            set
            {
                // Setting the maximum also redraws with the existing value. ClearProgress sets the
                // value to 0 first, so the label briefly reads "0/old maximum" before becoming
                // "0/0".
                if (value > -1)
                {
                    _MaximumOfImportingDataProgress = value;
                    WinFormsUITools.ChangeLabelText(labelImportingDataProgress, $"{_ValueOfImportingDataProgress}/{_MaximumOfImportingDataProgress}");
                    WinFormsUITools.UpdateProgressBar(progressBarImportingData, _ValueOfImportingDataProgress, _MaximumOfImportingDataProgress);
                }
            }
        }

        int _ValueOfProcessingFilesProgress = 0;
        protected int ValueOfProcessingFilesProgress
        {
            get => _ValueOfProcessingFilesProgress;
            set
            {
                // Same guard as the importing-data progress: a negative value is silently dropped.
                if (value > -1)
                {
                    _ValueOfProcessingFilesProgress = value;
                    WinFormsUITools.ChangeLabelText(labelProcessingFilesProgress, $"{_ValueOfProcessingFilesProgress}/{_MaximumOfProcessingFilesProgress}");
                    WinFormsUITools.UpdateProgressBar(progressBarProcessingFiles, _ValueOfProcessingFilesProgress, _MaximumOfProcessingFilesProgress);
                }
            }
        }

        int _MaximumOfProcessingFilesProgress = 0;
        /// <summary>
        /// This drives the processing-files label and bar, the same way
        /// MaximumOfImportingDataProgress drives the importing-data pair.
        /// </summary>
        protected int MaximumOfProcessingFilesDataProgress
        {
            get => _MaximumOfProcessingFilesProgress;
            set
            {
                if (value > -1)
                {
                    _MaximumOfProcessingFilesProgress = value;
                    WinFormsUITools.ChangeLabelText(labelProcessingFilesProgress, $"{_ValueOfProcessingFilesProgress}/{_MaximumOfProcessingFilesProgress}");
                    WinFormsUITools.UpdateProgressBar(progressBarProcessingFiles, _ValueOfProcessingFilesProgress, _MaximumOfProcessingFilesProgress);
                }
            }
        }
        #endregion Progress properties

        #region Delegate event

        /// <summary>
        /// Raised with the number of inserted rows after an import and with a negative count after
        /// a time-range purge. The unreachable-data purge does not raise it.
        /// </summary>
        public event EventArgsDataRowsHaveBeenChanged.OnDataRowsHaveBeenChangedDelegate? OnDataRowsHaveBeenChanged;

        #endregion

        #region Task related members and properties

        /// <summary>
        /// True from TaskPreInit until TaskPostCleanup, so it also reads true while a cancelled
        /// task is still winding down.
        /// </summary>
        public bool IsATaskRunning => TokenSource != null;
        private CancellationTokenSource? TokenSource;

        private void TaskPreInit()
        {
            // Must run before the Task.Run that starts the work, because each task lambda reads
            // TokenSource!.Token when it begins on the worker thread.
            TokenSource = new CancellationTokenSource();
            SwitchButtons(true);
        }

        private void TaskPostCleanup()
        {
            SwitchButtons(false);
            // Disposing and nulling the source is what makes IsATaskRunning false again and lets
            // ButtonCancel_Click take its no-task path.
            TokenSource?.Dispose();
            TokenSource = null;
        }

        /// <summary>
        /// A task that throws ends here: its error goes to the log and the buttons come back.
        /// </summary>
        private void TaskFailed(Task task)
        {
            // The continuation is registered with OnlyOnFaulted, so Exception is set here.
            // GetBaseException unwraps the AggregateException to report the innermost error
            // message.
            AppendLog("Failed: " + task.Exception!.GetBaseException().Message, 2);
            TaskPostCleanup();
        }

        private void SwitchButtons(bool startTask)
        {
            // While a task runs, every action button is disabled and only Cancel is enabled. Hide,
            // Clear Log and Copy to Clipboard stay usable in both states.
            WinFormsUITools.SwitchButtonEnable(buttonPurgeMeasurements, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonPurgeSensorsData, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonPurgeTransmissionLine, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonPurgeUnreachableData, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonImportData, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonCancel, startTask);
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Set by InitShow; the null-forgiving uses elsewhere assume InitShow has run before any
        /// button is clicked.
        /// </summary>
        private string? DataConnectionString;
        private string? ConfigConnectionString;


        /// <summary>
        /// Connection name of logger device.
        /// </summary>
        private string? ConnectionName;

        /// <summary>
        /// These strings serve both as tooltips and as text in the confirmation boxes, so editing
        /// one changes both places.
        /// </summary>
        private const string FormTitleBase = "Database Maintenance for";
        private const string PurgingSensorsInformation = "Purge 1130/1135 Sensors data.\n\nYou could use it to purge unimportant periods of 1130/1135 sensors data \nto improve system performance.";
        private const string PurgingUnreachableDataInformation = "Purge possible unreachable data caused by unsuccessful data import or other reasons.\n\nThis is a safe operation, it will only purge unreachable data.";
        private const string ImportDataInformation = "Import analyzer transmisson lines and/or 1130/1135 sensors data files.";
        private const string CancelOperationInformation = "Cancel current task.";
        private const string PurgingMeasurementsWarning = "You DON'T normally need to purge Measurements data !!!";
        private const string PurgingTransmissionLineWarning = "You DON'T normally need to purge Transmisson Lines !!!";




        #region Tooltips

        private readonly ToolTip toolTipPurgingSensorsInformation = new ToolTip();
        private readonly ToolTip toolTipPurgingUnreachableData = new ToolTip();
        private readonly ToolTip toolTipImportDataInformation = new ToolTip();
        private readonly ToolTip toolTipCancelOperationInformation = new ToolTip();
        private readonly ToolTip toolTipPurgingMeasurementsWarning = new ToolTip();
        private readonly ToolTip toolTipPurgingTransmissionLinesWarning = new ToolTip();

        #endregion Tooltips


        /// <summary>
        /// Builds the designer controls, attaches the tooltips and wires the click handlers. No
        /// database work happens until InitShow.
        /// </summary>
        public FormDatabaseMaintenance()
        {
            InitializeComponent();

            // No task exists yet, so Cancel starts disabled to match the state that
            // SwitchButtons(false) would produce.
            buttonCancel.Enabled = false;

            toolTipPurgingMeasurementsWarning.SetToolTip(buttonPurgeMeasurements, PurgingMeasurementsWarning);
            toolTipPurgingTransmissionLinesWarning.SetToolTip(buttonPurgeTransmissionLine, PurgingTransmissionLineWarning);
            toolTipPurgingSensorsInformation.SetToolTip(buttonPurgeSensorsData, PurgingSensorsInformation);
            toolTipPurgingUnreachableData.SetToolTip(buttonPurgeUnreachableData, PurgingUnreachableDataInformation);
            toolTipImportDataInformation.SetToolTip(buttonImportData, ImportDataInformation);
            toolTipCancelOperationInformation.SetToolTip(buttonCancel, CancelOperationInformation);

            DefineUIEventsHandlers();
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Stores the device name and both connection strings, titles the window with the device
        /// name, then shows the form and brings it to the front.
        /// </summary>
        public void InitShow(string connectionName, string dataConnectionString, string configCOnnectionString)
        {
            ConnectionName = connectionName;
            DataConnectionString = dataConnectionString;
            ConfigConnectionString = configCOnnectionString;

            this.Text = FormTitleBase + " Device '" + ConnectionName + "'";

            labelCurrentDeviceName.Text = ConnectionName;

            // The PurgeDataTable is built only on the first call. Later calls update the strings
            // this form uses but keep the object created from the first call's strings, and they
            // do not attach its event handlers a second time.
            if (PurgeDataTableObject == null)
            {
                PurgeDataTableObject = new PurgeDataTable(ConfigConnectionString, DataConnectionString);
                PurgeDataTableObject.PurgeFinishedEvent += PurgeDataTableObject_PurgeFinishedEvent;
                PurgeDataTableObject.PurgeUnreachableRowsFinishedEvent += PurgeDataTableObject_PurgeUnreachableRowsFinishedEvent;
            }

            Show();
            BringToFront();
        }
        #endregion

        #region Event handlers

        /// <summary>
        /// Show file selection dialog to select one or more 112x data file(s) to process.
        /// </summary>
        private void ButtonImportData_Click(object? sender, EventArgs e)
        {
            using OpenFileDialog fileDialog = new OpenFileDialog();

            // Allow multi-selection.
            fileDialog.Multiselect = true;

            // No filter is set, so any file can be chosen; files that are not recognised are
            // counted and logged during parsing.
            fileDialog.Title = "Select Data Files";

            // Show the Dialog and get result.
            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                string[] fileNames = fileDialog.FileNames;
                if (fileNames.Length > 0)
                {
                    // Runs on the UI thread; ProcessDataFiles itself returns at once after queuing
                    // the background task.
                    ProcessDataFiles(fileNames);
                }
            }
        }

        /// <summary>
        /// Resets progress and the duplicate-key maps, locks the buttons, clears the queued
        /// importers, then starts parsing and importing on a worker thread. A faulted run goes to
        /// TaskFailed.
        /// </summary>
        private void ProcessDataFiles(string[] fileNames)
        {
            ClearProgress();

            if (fileNames != null && fileNames.Length > 0)
            {
                TaskPreInit();

                // Clear pending import list.
                ClearListOfAllImportingRecords();

                // Sort FileName array to import earlier period data first.
                List<string> sortedFileNameList = new List<string>();
                // List.Sort uses the default string comparer on full paths, so the order follows
                // the path names and not anything read from the files.
                sortedFileNameList.AddRange(fileNames);
                sortedFileNameList.Sort();

                // The returned task is discarded, and only its faulted outcome is observed. The
                // cancelled and completed paths end in ProcessImportDataAsync instead.
                _ = Task.Run(() => ProcessDataFilesAsync(sortedFileNameList.ToArray(), TokenSource!.Token)).ContinueWith(TaskFailed, TaskContinuationOptions.OnlyOnFaulted);
            }
        }

        /// <summary>
        /// Parses files one at a time, routes each file's records to the transmission-line or
        /// sensor list, logs a summary unless cancelled, then always calls ProcessImportDataAsync
        /// and raises OnDataRowsHaveBeenChanged with its count.
        /// </summary>
        private async Task ProcessDataFilesAsync(string[] fileNames, CancellationToken token)
        {
            AppendLog("Start parsing data file...", 2);

            // Resets both processing-files properties at the start. The maximum is then raised to
            // the file count, for example 5 files gives "0/5".
            MaximumOfProcessingFilesDataProgress = 0;
            ValueOfProcessingFilesProgress = 0;

            int wrongFormatFiles = 0;

            if (fileNames != null && fileNames.Length > 0)
            {
                MaximumOfProcessingFilesDataProgress = fileNames.Length;

                foreach (string fname in fileNames)
                {
                    if (token.IsCancellationRequested)
                    {
                        AppendLog("Importing data has been cancelled.", 2);
                        // Collapses the maximum onto the files already done so the bar reads full.
                        // For example, cancelling after 4 of 10 files shows "4/4".
                        MaximumOfProcessingFilesDataProgress = ValueOfProcessingFilesProgress;
                        break;
                    }

                    // A fresh parser is created for each file, so CurrentFileType and Records
                    // always describe only the file just parsed.
                    FileParser fileParser = new FileParser(ConnectionName!);

                    if (await fileParser.ParseAsync(fname))
                    {
                        if (fileParser.CurrentFileType == DefinitionsAndTypes.RecordFileType.TransmissionLine)
                        {
                            // Create new importer for this data file.
                            RecordsImporter importer = new RecordsImporter(DataConnectionString!);

                            // Records in one file may have duplication cause records already has set a last retry time that is late than the time was just imported.
                            PreSelfDuplicationCheck(fileParser.Records);

                            // Add this file records into importer.
                            importer.AddRecords(fileParser.Records);

                            // Add this import to import list.
                            ListOfTransmissionLinesRecords.Add(importer);
                        }
                        else if (fileParser.CurrentFileType == DefinitionsAndTypes.RecordFileType.Sensors)
                        {
                            // Create new importer for this sensor data file.
                            RecordsImporter importer = new RecordsImporter(DataConnectionString!);

                            // Duplicate records are removed from this list in place before it is
                            // handed to the importer, so the importer only receives keys not yet
                            // seen in this run.
                            PreSelfDuplicationCheck(fileParser.Records);

                            // Add this file records into importer.
                            importer.AddRecords(fileParser.Records);

                            // Add this import to import list.
                            ListOfSensorsRecords.Add(importer);
                        }
                        else
                        { // File not supported.
                            // A file that parses but has neither recognised type counts as invalid
                            // in the same way as a file that fails to parse.
                            wrongFormatFiles++;
                            AppendLog(fname + " is not a valid data file.", 2);
                        }
                    }
                    else
                    {
                        // File not supported.
                        wrongFormatFiles++;
                        AppendLog(fname + " is not a valid data file.", 2);
                    }

                    // No matter if parse completed or errors occurred, sensor file or measurement file, increase the progress.
                    ValueOfProcessingFilesProgress += 1;
                }
            }

            // After a cancellation the parse summary is skipped. ProcessImportDataAsync still
            // runs, sees the token and imports nothing.
            if (!token.IsCancellationRequested)
            {
                if (wrongFormatFiles > 0)
                {
                    AppendLog($"{wrongFormatFiles} data file(s) are not valid.", 1);
                    // The counter is incremented for every file, valid or not, so subtracting the
                    // invalid ones gives the parsed count; for example, 5 files with 2 invalid
                    // logs 2 invalid and 3 parsed.
                    AppendLog($"Succeeded to parse {ValueOfProcessingFilesProgress - wrongFormatFiles} data file(s).", 2);
                }
                else
                {
                    AppendLog($"Succeeded to parse {ValueOfProcessingFilesProgress} data file(s).", 2);
                }
            }

            // This call also ends the task through TaskPostCleanup, so by the time the event below
            // fires, the buttons are already re-enabled.
            int recordsInsertedTotalCount = await ProcessImportDataAsync(token);

            OnDataRowsHaveBeenChanged?.Invoke(this, new EventArgsDataRowsHaveBeenChanged { RowsHaveBeenChanged = recordsInsertedTotalCount });
        }

        /// <summary>
        /// Imports every queued importer, transmission lines first and then sensors, and returns
        /// the total number of inserted rows. The progress maximum is the number of importers, not
        /// the number of records.
        /// </summary>
        private async Task<int> ProcessImportDataAsync(CancellationToken token)
        {
            int totalInsertedRecords = 0;

            if (!token.IsCancellationRequested)
            {
                // For example, 3 transmission-line files and 2 sensor files give a maximum of 5,
                // advanced by one per finished importer.
                MaximumOfImportingDataProgress = ListOfTransmissionLinesRecords.Count + ListOfSensorsRecords.Count;
                ValueOfImportingDataProgress = 0;

                foreach (RecordsImporter importer in ListOfTransmissionLinesRecords)
                {
                    if (token.IsCancellationRequested)
                    {
                        AppendLog("Importing Measurements data has been cancelled.", 2);
                        // As with file processing, the maximum collapses onto the count already
                        // done so the bar reads full after a cancel.
                        MaximumOfImportingDataProgress = ValueOfImportingDataProgress;
                        break;
                    }

                    // Remove duplication using analyzer serial numbers, instrument time, transmission line etc.
                    await importer.CheckRecordsDuplicationAsync(token);

                    // Check and rebuild join relation according to device configuration hashtable before importing to database.
                    await importer.CheckAndRebuildJoinRelationAsync(token);

                    // Start to import.
                    totalInsertedRecords += await importer.StartImportingAsync(token);
                    ValueOfImportingDataProgress++;
                }

                foreach (RecordsImporter importer in ListOfSensorsRecords)
                {
                    if (token.IsCancellationRequested)
                    {
                        AppendLog("Importingn 1130/1135 Sensors data has been cancelled.", 2);
                        // This cancel path in the sensor loop logs and stops but leaves the
                        // importing-data maximum unchanged.
                        break;
                    }

                    // Remove duplication including extern serial numbers and instrument time etc.
                    await importer.CheckRecordsDuplicationAsync(token);

                    // Check and rebuild join relation according to device configuration hashtable before importing to database.
                    await importer.CheckAndRebuildJoinRelationAsync(token);

                    // Start to import.
                    totalInsertedRecords += await importer.StartImportingAsync(token);
                    ValueOfImportingDataProgress++;
                }


            }

            // Also logged after a cancel, showing whatever was inserted before the stop, or 0 if
            // the import phase never started.
            AppendLog($"Succeeded to import {totalInsertedRecords} rows of records.", 2);

            // This ends an import task on both the cancelled and the completed paths; one that
            // throws ends in TaskFailed.
            TaskPostCleanup();

            // The same total is passed by the caller to OnDataRowsHaveBeenChanged as a positive
            // row count.
            return totalInsertedRecords;
        }

        /// <summary>
        /// Drops records whose time key was already seen in this run, keyed per record type:
        /// InstrumentTime for measurements, InstrumentRxTimeLocal for readings and
        /// ComputerRxTimeLocal for sensors. Records of any other type pass through untouched.
        /// </summary>
        private void PreSelfDuplicationCheck(List<RecordAbstract> records)
        {
            if (records == null || records.Count < 1)
            {
                return;
            }

            RecordAbstract recordAbstract;
            // Walking backwards lets RemoveAt(i) run without shifting entries that are still to be
            // visited. Within one file, the last occurrence of a key is kept and earlier ones are
            // removed.
            for (int i = records.Count - 1; i > -1; i--)
            {
                recordAbstract = records[i];

                if (recordAbstract is RecordMeasurement)
                {
                    // The maps persist across all files of one run, and files are processed in
                    // sorted order, so a key already taken by an earlier file causes this later
                    // record to be dropped.
                    if (preSelfDuplicationCheckOfMeasurements!.ContainsKey(((RecordMeasurement)recordAbstract).InstrumentTime))
                    {
                        records.RemoveAt(i);
                    }
                    else
                    {
                        // The first record seen with a key becomes the stored entry, and every
                        // later record with that key in this run is removed.
                        preSelfDuplicationCheckOfMeasurements!.Add(((RecordMeasurement)recordAbstract).InstrumentTime, recordAbstract);
                    }
                }
                else if (recordAbstract is RecordReading)
                {
                    if (preSelfDuplicationCheckOfTransmissionLines!.ContainsKey(((RecordReading)recordAbstract).InstrumentRxTimeLocal))
                    {
                        records.RemoveAt(i);
                    }
                    else
                    {
                        preSelfDuplicationCheckOfTransmissionLines!.Add(((RecordReading)recordAbstract).InstrumentRxTimeLocal, recordAbstract);
                    }

                }
                else if (recordAbstract is RecordSensor)
                {
                    if (preSelfDuplicationCheckOfSensprs!.ContainsKey(((RecordSensor)recordAbstract).ComputerRxTimeLocal))
                    {
                        records.RemoveAt(i);
                    }
                    else
                    {
                        preSelfDuplicationCheckOfSensprs!.Add(((RecordSensor)recordAbstract).ComputerRxTimeLocal, recordAbstract);
                    }
                }
            }
        }

        /// <summary>
        /// Must run before each import, because it zeroes both progress displays and gives the
        /// duplicate check empty maps. Keys left from an earlier run would otherwise filter out new
        /// records.
        /// </summary>
        private void ClearProgress()
        {
            ValueOfImportingDataProgress = 0;
            MaximumOfImportingDataProgress = 0;
            ValueOfProcessingFilesProgress = 0;
            MaximumOfProcessingFilesDataProgress = 0;

            if (preSelfDuplicationCheckOfMeasurements != null) { preSelfDuplicationCheckOfMeasurements.Clear(); }
            if (preSelfDuplicationCheckOfSensprs != null) { preSelfDuplicationCheckOfSensprs.Clear(); }
            if (preSelfDuplicationCheckOfTransmissionLines != null) { preSelfDuplicationCheckOfTransmissionLines.Clear(); }

            // Fresh maps replace the cleared ones, which also creates them on the first run when
            // the fields are still null.
            preSelfDuplicationCheckOfMeasurements = new Dictionary<long, RecordAbstract>();
            preSelfDuplicationCheckOfSensprs = new Dictionary<long, RecordAbstract>();
            preSelfDuplicationCheckOfTransmissionLines = new Dictionary<long, RecordAbstract>();
        }

        /// <summary>
        /// Drops the importers left from the previous run so a new run only imports its own files.
        /// </summary>
        private void ClearListOfAllImportingRecords()
        {
            ListOfSensorsRecords.Clear();

            ListOfTransmissionLinesRecords.Clear();
        }
        #endregion

        #region Define event handlers

        /// <summary>
        /// All click handlers are attached here once, from the constructor. The designer file
        /// itself attaches none.
        /// </summary>
        private void DefineUIEventsHandlers()
        {
            buttonHide.Click += ButtonHide_Click;

            buttonCancel.Click += ButtonCancel_Click;
            buttonClearLog.Click += ButtonClearLog_Click;
            buttonCopyToClipboard.Click += ButtonCopyToClipboard_Click;

            buttonPurgeMeasurements.Click += ButtonPurgeMeasurements_Click;
            buttonPurgeUnreachableData.Click += ButtonPurgeUnreachableData_Click;
            buttonPurgeSensorsData.Click += ButtonPurgeSensorsData_Click;
            buttonPurgeTransmissionLine.Click += ButtonPurgeTransmissionLine_Click;

            buttonImportData.Click += ButtonImportData_Click;
        }
        #endregion

        #region Database maintenance

        private PurgeDataTable? PurgeDataTableObject;

        /// <summary>
        /// Asks twice, once before and once after choosing the range, with the second box
        /// defaulting to No. It reads the device's earliest and latest InstrumentTime to seed the
        /// picker, falling back to the current time when none is found.
        /// </summary>
        private void ButtonPurgeMeasurements_Click(object? sender, EventArgs e)
        {
            var dr = MessageBox.Show($"Are you sure to DELETE data from table {MeasurementsTableName}? " + "\n\n" + PurgingMeasurementsWarning, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);
            if (dr == DialogResult.Yes)
            {
                // Get first and last instrument time to set DateTimePicker's initial value.
                string firstDTSQL = $"SELECT InstrumentTime FROM {MeasurementsTableName} WHERE Name = @name ORDER BY InstrumentTime ASC LIMIT 1";
                string lastDTSQL = $"SELECT InstrumentTime FROM {MeasurementsTableName} WHERE Name = @name ORDER BY InstrumentTime DESC LIMIT 1";
                // A false result can mean no rows for this device or a boundary too close to the
                // DateTime limits; both cases seed the picker with the current time.
                if (!GetFirstAndLastDateTime(DataConnectionString!, firstDTSQL, lastDTSQL, out DateTime firstDT, out DateTime lastDT))
                {
                    firstDT = DateTime.Now;
                    lastDT = DateTime.Now;
                }

                var dialogResult = ShowDateTimePicker("Purge Measurements data: " + " (You DON'T normally need to purge Measurements data !!!) ", firstDT, lastDT, out DateTime beginDT, out DateTime endDT);

                if (dialogResult == DialogResult.OK)
                {
                    dr = MessageBox.Show($"Are you sure to DELETE data from table {MeasurementsTableName} " + $"\nfrom {SystemTools.LogTime(beginDT, true)} to {SystemTools.LogTime(endDT, true)}? " + "\n\n" + PurgingMeasurementsWarning, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);
                    if (dr == DialogResult.Yes)
                    {
                        TaskPreInit();
                        AppendLog($"Purging data from table {MeasurementsTableName}...", 2);

                        // Both bounds are inclusive and compared as DateTime ticks, the unit the
                        // time columns are read in. How far cancellation reaches is up to
                        // PurgeAsync. The buttons come back in
                        // PurgeDataTableObject_PurgeFinishedEvent, or in TaskFailed.
                        _ = Task.Run(() => PurgeDataTableObject!.PurgeAsync(MeasurementsTableName, ConnectionName!, $" InstrumentTime >= {beginDT.Ticks} AND InstrumentTime <= {endDT.Ticks}",
                            TokenSource!.Token)).ContinueWith(TaskFailed, TaskContinuationOptions.OnlyOnFaulted);
                    }
                }
            }
        }

        /// <summary>
        /// Unlike the other two range purges, this one asks for confirmation only once, after the
        /// range is picked. It filters on ComputerRxTimeLocal in ticks, with both bounds inclusive.
        /// </summary>
        private void ButtonPurgeSensorsData_Click(object? sender, EventArgs e)
        {

            // Get first and last instrument time to set DateTimePicker's initial value.
            string firstDTSQL = $"SELECT ComputerRxTimeLocal FROM {SensorsTableName} WHERE Name = @name ORDER BY ComputerRxTimeLocal ASC LIMIT 1";
            string lastDTSQL = $"SELECT ComputerRxTimeLocal FROM {SensorsTableName} WHERE Name = @name ORDER BY ComputerRxTimeLocal DESC LIMIT 1";
            // The bounds come from ComputerRxTimeLocal, the same column the purge condition below
            // filters on.
            if (!GetFirstAndLastDateTime(DataConnectionString!, firstDTSQL, lastDTSQL, out DateTime firstDT, out DateTime lastDT))
            {
                firstDT = DateTime.Now;
                lastDT = DateTime.Now;
            }

            var dialogResult = ShowDateTimePicker("Purge 1130/1135 Sensors data: ", firstDT, lastDT, out DateTime beginDT, out DateTime endDT);

            if (dialogResult == DialogResult.OK)
            {

                var dr = MessageBox.Show($"Are you sure to DELETE 1130/1135 Sensors data from table {SensorsTableName} " + $"\nfrom {SystemTools.LogTime(beginDT, true)} to {SystemTools.LogTime(endDT, true)}?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);
                if (dr == DialogResult.Yes)
                {
                    TaskPreInit();
                    AppendLog($"Purging data from table {SensorsTableName} (1130/1135)...", 2);

                    // The condition compares ComputerRxTimeLocal ticks, inclusive at both ends;
                    // PurgeDataTableObject_PurgeFinishedEvent or TaskFailed ends the task.
                    _ = Task.Run(() => PurgeDataTableObject!.PurgeAsync(SensorsTableName, ConnectionName!, $" ComputerRxTimeLocal >= {beginDT.Ticks} AND ComputerRxTimeLocal <= {endDT.Ticks}",
                        TokenSource!.Token)).ContinueWith(TaskFailed, TaskContinuationOptions.OnlyOnFaulted);
                }
            }
        }

        /// <summary>
        /// Same two-step confirmation as the measurements purge, but reading and filtering on
        /// InstrumentRxTimeLocal in the Readings table.
        /// </summary>
        private void ButtonPurgeTransmissionLine_Click(object? sender, EventArgs e)
        {
            var dr = MessageBox.Show("Are you sure to DELETE Transmission Lines? " + "\n\n" + PurgingTransmissionLineWarning, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);
            if (dr == DialogResult.Yes)
            {
                string firstDTSQL = $"SELECT InstrumentRxTimeLocal FROM {TransmissionLinesTableName} WHERE Name = @name ORDER BY InstrumentRxTimeLocal ASC LIMIT 1";
                string lastDTSQL = $"SELECT InstrumentRxTimeLocal FROM {TransmissionLinesTableName} WHERE Name = @name ORDER BY InstrumentRxTimeLocal DESC LIMIT 1";
                if (!GetFirstAndLastDateTime(DataConnectionString!, firstDTSQL, lastDTSQL, out DateTime firstDT, out DateTime lastDT))
                {
                    firstDT = DateTime.Now;
                    lastDT = DateTime.Now;
                }

                var dialogResult = ShowDateTimePicker("Purge transmission lines data: " + " (You DON'T normally need to purge Transmisson Lines !!!)", firstDT, lastDT, out DateTime beginDT, out DateTime endDT);

                if (dialogResult == DialogResult.OK)
                {
                    dr = MessageBox.Show($"Are you sure to DELETE transmission lines " + $"\nfrom {SystemTools.LogTime(beginDT, true)} to {SystemTools.LogTime(endDT, true)}? " + "\n\n" + PurgingTransmissionLineWarning, "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2);
                    if (dr == DialogResult.Yes)
                    {
                        TaskPreInit();
                        AppendLog($"Purging data from table {TransmissionLinesTableName} (Transmission Lines)...", 2);

                        // For example, a chosen range with begin ticks B and end ticks E removes
                        // only rows whose InstrumentRxTimeLocal lies between B and E, inclusive.
                        _ = Task.Run(() => PurgeDataTableObject!.PurgeAsync(TransmissionLinesTableName, ConnectionName!, $" InstrumentRxTimeLocal >= {beginDT.Ticks} AND InstrumentRxTimeLocal <= {endDT.Ticks}",
                            TokenSource!.Token)).ContinueWith(TaskFailed, TaskContinuationOptions.OnlyOnFaulted);
                    }
                }
            }
        }

        private void ButtonPurgeUnreachableData_Click(object? sender, EventArgs e)
        {
            // Starts without a confirmation or a time range. The buttons come back in
            // PurgeDataTableObject_PurgeUnreachableRowsFinishedEvent, or in TaskFailed.
            TaskPreInit();

            // Writes to the log directly rather than through AppendLog, with the same two-line
            // spacing.
            WinFormsUITools.AppendTextBoxWithTimeStamp(textBoxTransactionLog, "Purging unreachable data...", 2);

            // The result is reported by PurgeUnreachableRowsFinishedEvent, which ends the task
            // without raising OnDataRowsHaveBeenChanged.
            _ = Task.Run(() => PurgeDataTableObject!.PurgeUnreachableRecordsAsync(TokenSource!.Token)).ContinueWith(TaskFailed, TaskContinuationOptions.OnlyOnFaulted);
        }

        protected DialogResult ShowDateTimePicker(string customizedInfo, DateTime setBeginDT, DateTime setEndDT, out DateTime beginDT, out DateTime endDT)
        {
            // The shared picker fills both out values and returns the dialog result; callers act
            // only on OK.
            return frmDateTimePicker.InitShow(customizedInfo, setBeginDT, setEndDT, out beginDT, out endDT);
        }

        /// <summary>
        /// Read the first and last time of the current device's rows; the queries take the device name as parameter @name.
        /// </summary>
        protected bool GetFirstAndLastDateTime(string connStr, string firstDTSQL, string lastDTSQL, out DateTime firstDT, out DateTime lastDT)
        {
            // Both outputs start as the current time and are replaced only as each step succeeds.
            // On any false result the callers overwrite both with the current time anyway.
            bool succeeded = false;
            firstDT = DateTime.Now;
            lastDT = DateTime.Now;

            using SQLiteConnection connection = new SQLiteConnection(connStr);
            // Opened synchronously on the calling thread, which is the UI thread for every purge
            // button.
            connection.Open();

            using SQLiteCommand firstCommand = new SQLiteCommand(firstDTSQL, connection);
            firstCommand.Parameters.AddWithValue("@name", ConnectionName);
            using SQLiteDataReader firstReader = firstCommand.ExecuteReader();
            if (firstReader.Read())
            {
                // A NULL first value is replaced by DateTime.MinValue plus 1000 days, so it still
                // passes the range check below and the call succeeds.
                long firstTicks = !firstReader.IsDBNull(0) ? firstReader.GetInt64(0) : DateTime.MinValue.AddDays(1000).Ticks;
                // One second is taken off the earliest time so the picker's start lies just before
                // the oldest row; since TicksPerSecond is 10,000,000, the value drops by that many
                // ticks.
                firstTicks -= TimeSpan.TicksPerSecond;

                // A stored value under one second, such as 0 ticks, goes negative here and makes
                // the method return false.
                if (firstTicks > DateTime.MinValue.Ticks)
                {
                    firstDT = new DateTime(firstTicks);

                    using SQLiteCommand lastCommand = new SQLiteCommand(lastDTSQL, connection);
                    lastCommand.Parameters.AddWithValue("@name", ConnectionName);
                    using SQLiteDataReader lastReader = lastCommand.ExecuteReader();
                    if (lastReader.Read())
                    {
                        // A NULL last value is replaced by DateTime.MaxValue minus 1000 days,
                        // mirroring the handling of the first value.
                        long lastTicks = !lastReader.IsDBNull(0) ? lastReader.GetInt64(0) : DateTime.MaxValue.AddDays(-1000).Ticks;
                        // One second is added so the end bound lies just after the newest row. A
                        // value within one second of DateTime.MaxValue fails the check below.
                        lastTicks += TimeSpan.TicksPerSecond;

                        if (lastTicks < DateTime.MaxValue.Ticks)
                        {
                            lastDT = new DateTime(lastTicks);
                            // Success requires both queries to return a row and both adjusted
                            // values to stay inside the DateTime range.
                            succeeded = true;
                        }
                    }
                }
            }

            return succeeded;
        }
        #endregion

        #region Long strings handlers

        private void ButtonClearLog_Click(object? sender, EventArgs e)
        {
            ClearLog();
        }

        private void ButtonCopyToClipboard_Click(object? sender, EventArgs e)
        {
            // Copies the whole log as plain text; the log box is read-only, so this is the way to
            // take its contents out.
            System.Windows.Forms.Clipboard.SetData(DataFormats.Text, textBoxTransactionLog.Text);
        }

        private void ClearLog()
        {
            textBoxTransactionLog.Clear();
        }

        private void AppendLog(string log, int countOfCRLF)
        {
            // The log text and the count of line breaks are passed straight through to
            // WinFormsUITools.AppendTextBoxWithTimeStamp.
            WinFormsUITools.AppendTextBoxWithTimeStamp(textBoxTransactionLog, log, countOfCRLF);
        }
        #endregion

        #region Exit event handlers

        private void ButtonHide_Click(object? sender, EventArgs e)
        {
            // Only hides the window, so its state, the PurgeDataTable and any running task all
            // survive until it is shown again.
            this.Hide();
        }

        private void ButtonCancel_Click(object? sender, EventArgs e)
        {
            // The prompt defaults to No. Choosing Yes only requests cancellation; the task keeps
            // the buttons locked until its own cleanup runs.
            var dr = MessageBox.Show("Are you sure to cancel current task?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);

            if (dr == DialogResult.Yes)
            {
                WinFormsUITools.AppendTextBoxWithTimeStamp(textBoxTransactionLog, "Trying to cancel current task...", 2);
                if (TokenSource != null)
                {
                    // Passing true makes the first exception thrown by a registered callback
                    // propagate out of Cancel at once, here on the UI thread.
                    TokenSource.Cancel(true);
                }
                else
                {
                    // With no source there is nothing to cancel, so cleanup only resets the
                    // buttons to their idle state.
                    TaskPostCleanup();
                }
            }
        }
        #endregion

        #region Events from PurgeDataTable

        /// <summary>
        /// Ends an unreachable-data purge by logging the message supplied by PurgeDataTable and
        /// unlocking the buttons.
        /// </summary>
        private void PurgeDataTableObject_PurgeUnreachableRowsFinishedEvent(object? sender, PurgeDatabaseRowsFinishedEventArge e)
        {
            AppendLog(e.ExtraInformation, 2);
            TaskPostCleanup();
        }

        /// <summary>
        /// Ends every time-range purge. The purged count is reported negated, so 250 purged rows
        /// are sent as -250, which separates deletions from import inserts for subscribers.
        /// </summary>
        private void PurgeDataTableObject_PurgeFinishedEvent(object? sender, PurgeDatabaseRowsFinishedEventArge e)
        {
            AppendLog(e.ExtraInformation, 2);
            TaskPostCleanup();
            // Negative value, rows are deleted
            OnDataRowsHaveBeenChanged?.Invoke(this, new EventArgsDataRowsHaveBeenChanged { RowsHaveBeenChanged = 0 - e.RowsHaveBeenPurged });
        }
        #endregion
    }
}
