/*
 * Exports one connection's logged records from a SQLite database into per-type text files and,
 * optionally, one Excel workbook. Showing the window loads the connection names and the selected
 * connection's time span. Export reads every filter and option on the UI thread, then runs
 * ProcessExportingData on a worker task. That method reads Readings and Sensors rows in time
 * order, sorts them into per-type lists, and passes the lists to ExportToFiles, which writes each
 * type in a fixed order. TokenSource is the shared state: it marks a running export, carries
 * cancellation and drives which controls are enabled. Progress runs 0 to 50 while querying and
 * from 50 upward while writing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading;
using System.Collections.Concurrent;
using System.IO;
using System.Windows.Forms;
using System.Threading.Tasks;
using WelmeTia.Utilities;

namespace HgLoggerPlusUtilities.Forms
{
    public partial class FormExportData : Form
    {
        /// <summary>
        /// True from TaskPreInit until TaskPostCleanup, because the token source exists only for
        /// the life of one export. InitAndShow reads it so that reopening the window during an
        /// export does not reload the connection list or replace the target folder under the
        /// running task.
        /// </summary>
        public bool IsATaskRunning
        {
            get
            {
                return TokenSource != null;
            }
        }

        /// <summary>
        /// Set by RefreshComboConnectionList while it rebuilds the combo box. Clearing the items
        /// and setting SelectedIndex both raise SelectedIndexChanged, and this flag makes that
        /// handler skip its database lookup. The refresh then does the lookup once itself, after
        /// the list is complete.
        /// </summary>
        private bool isInitConnectionList = false;

        /// <summary>
        /// Created per export by TaskPreInit, and disposed and set back to null by TaskPostCleanup.
        /// Its token is the only link between ButtonCancel_Click and the worker loops, which check
        /// it before each row.
        /// </summary>
        private CancellationTokenSource TokenSource = null;

        /// <summary>
        /// DefaultStatusOfEventStatusFilter sets whether the first event-status box starts checked
        /// when InitEventStatusFilterCheckBoxes runs.
        /// </summary>
        private const bool DefaultStatusOfEventStatusFilter = true;
        private const bool DefaultStatusOfCartridgeSelection = true;
        private const bool DefaultStatusOfOutputTypeSelection = true;
        private const bool DefaultStatusOfAnalyserModelSelection = true;
        private const bool DefaultStatusOfMagnitudeHeaderSelection = true;

        /// <summary>
        /// Both are kept between calls. InitAndShow writes them, the connection string feeds every
        /// query in this class, and ExportTargetFolder is where the folder dialog opens. The export
        /// reads its target path from textBoxTargetFolder, which every setter of ExportTargetFolder
        /// updates along with it.
        /// </summary>
        private string DBDataConnectionString = "";
        private string ExportTargetFolder = "";

        /// <summary>
        /// Controls exist only after InitializeComponent. PreUIInit then writes their captions and
        /// checked states, and event handlers are attached last, so no handler of this class runs
        /// while the defaults are being written.
        /// </summary>
        public FormExportData()
        {
            InitializeComponent();
            PreUIInit();
            DefineUIEventsHandlers();
        }

        /// <summary>
        /// Replaces the designer captions with entries from the DefinitionsAndTypes name tables and
        /// sets the starting selection: all cartridges, all event statuses and all output types
        /// checked, with the ABS model button and the peak-area header button chosen.
        /// </summary>
        private void PreUIInit()
        {
            InitCartridgeFilterCheckBoxes();
            InitEventStatusFilterCheckBoxes();
            InitOutputTypeCheckBoxes();

            InitAnalyserModelRadioButtons();
            InitMagnitideHeaderRadioButtons();
        }

        /// <summary>
        /// Entry point for showing the window. When no export runs, it stores the connection string
        /// and reloads the connection list. It adopts the given folder only if that folder has
        /// non-whitespace text; otherwise the previous folder stays. During an export it only shows
        /// the window and leaves every input as it is.
        /// </summary>
        public void InitAndShow(string dbDataConnectionString, string exportDataFolder)
        {
            if (!IsATaskRunning)
            {
                DBDataConnectionString = dbDataConnectionString;
                if (!String.IsNullOrWhiteSpace(exportDataFolder))
                {
                    ExportTargetFolder = exportDataFolder.Trim();
                    textBoxTargetFolder.Text = ExportTargetFolder;
                }

                // Reloading here also resets the date pickers to the first connection's span,
                // which is why this step is skipped while an export is using those values.
                RefreshComboConnectionList();
            }

            // Runs in both branches, so calling InitAndShow on a hidden window restores it even
            // while an export is in progress.
            Show();
            BringToFront();
        }

        private void ClearLog()
        {
            textBoxTransactionLog.Clear();
        }

        /// <summary>
        /// Runs on the UI thread before the worker starts. It creates the token source that the
        /// worker's lambda reads, then passes true to SwitchButtons so the inputs change state
        /// together with Export and Cancel.
        /// </summary>
        private void TaskPreInit()
        {
            TokenSource = new CancellationTokenSource();
            SwitchButtons(startTask: true);
        }

        /// <summary>
        /// Called at the end of ProcessExportingData on the worker thread. It is also called from
        /// ButtonCancel_Click when no token source exists. The controls are restored first; then
        /// the token source is disposed and set to null, which makes IsATaskRunning false again.
        /// </summary>
        private void TaskPostCleanup()
        {
            SwitchButtons(startTask: false);
            if (TokenSource != null)
                TokenSource.Dispose();
            TokenSource = null;
        }

        /// <summary>
        /// Every input control and the Export, Refresh and folder buttons receive !startTask, and
        /// only Cancel receives startTask. The two groups therefore always take opposite states:
        /// one arrangement when idle and the reverse during an export. A new input control needs a
        /// line here to follow the same rule.
        /// </summary>
        private void SwitchButtons(bool startTask)
        {
            WinFormsUITools.SwitchRadioButtonEnable(radioButtonMagnitudeHeaderPeakArea, !startTask);
            WinFormsUITools.SwitchRadioButtonEnable(radioButtonMagnitudeHeaderMagnitude, !startTask);

            WinFormsUITools.SwitchRadioButtonEnable(radioButtonAnalyserModel_ABS, !startTask);
            WinFormsUITools.SwitchRadioButtonEnable(radioButtonAnalyserModel_X, !startTask);
            WinFormsUITools.SwitchRadioButtonEnable(radioButtonAnalyserModel_Xi_NG, !startTask);

            WinFormsUITools.SwitchCheckBoxEnable(checkBoxCartridgeA, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxCartridgeB, !startTask);

            WinFormsUITools.SwitchCheckBoxEnable(checkBoxOutputTypeData, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxOutputTypeCalibration, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxOutputTypeRAW, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxOutputTypeMiscellaneous, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxOutputTypeSensors, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxOutputTypeNatureGasQC, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxOutputTypeExcelSpreadsheets, !startTask);

            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus0, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus1, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus2, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus3, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus4, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus5, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus6, !startTask);
            WinFormsUITools.SwitchCheckBoxEnable(checkBoxEventStatus7, !startTask);

            WinFormsUITools.SwitchDateTimePickerEnable(dateTimePickerBegin, !startTask);
            WinFormsUITools.SwitchDateTimePickerEnable(dateTimePickerEnd, !startTask);

            WinFormsUITools.SwitchComboBoxEnable(comboBoxConnectionList, !startTask);

            WinFormsUITools.SwitchButtonEnable(buttonChooseTargetFolder, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonExport, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonRefreshConnectionList, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonCancel, startTask);
        }

        /// <summary>
        /// All log output goes through here, from both the UI thread and the worker thread.
        /// countOfCRLF is passed on unchanged; callers use 2 to end a block of messages and 1 for a
        /// line inside one.
        /// </summary>
        private void AppendLog(string log, int countOfCRLF)
        {
            WinFormsUITools.AppendTextBoxWithTimeStamp(textBoxTransactionLog, log, countOfCRLF);
        }

        /// <summary>
        /// Rebuilds the connection combo from the database and lists the names in the log. With the
        /// guard flag set, it clears the items, refills them and selects the first entry. It then
        /// fills the pickers for that entry through SetBeginAndEndDatetime. With no names, the
        /// combo stays empty and the pickers keep their previous values.
        /// </summary>
        private void RefreshComboConnectionList()
        {
            isInitConnectionList = true;
            comboBoxConnectionList.Items.Clear();

            List<string> listOfConnections = GetAllConnections();
            AppendLog("Found " + listOfConnections.Count + " connection(s):", 1);
            if (listOfConnections.Count > 0)
            {
                for (int i = 0; i < listOfConnections.Count; i++)
                {
                    comboBoxConnectionList.Items.Add(listOfConnections[i]);
                    // Every name except the last ends with one line break, and the last ends with
                    // two to close the block. Example: names A, B and C log 'Found 3
                    // connection(s):', then A and B with one break each, then C with two.
                    if (i < listOfConnections.Count - 1)
                    {
                        AppendLog(listOfConnections[i].Trim(), 1);
                    }
                    else
                    {
                        AppendLog(listOfConnections[i].Trim(), 2);
                    }
                }

                // Raises SelectedIndexChanged, which the guard flag turns into a no-op, so the
                // span lookup runs only once, on the next line.
                comboBoxConnectionList.SelectedIndex = 0;

                SetBeginAndEndDatetime();
            }

            isInitConnectionList = false;
        }

        /// <summary>
        /// Returns each distinct Name found in Measurements, trimmed, in the order SQLite yields
        /// them. Open is outside the try, so a connection that cannot be opened throws to the
        /// caller. A query that fails is swallowed and returns whatever names were read before the
        /// failure, possibly none.
        /// </summary>
        private List<string> GetAllConnections()
        {
            List<string> allConnections = new List<string>();

            using (SQLiteConnection sqliteConn = new SQLiteConnection(DBDataConnectionString))
            {
                sqliteConn.Open();

                using (SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn))
                {
                    try
                    {
                        sqliteCmd.CommandText = "SELECT Distinct Name From Measurements";
                        SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader();
                        while (sqliteReader.Read())
                        {
                            allConnections.Add(sqliteReader.GetString(0).Trim());
                        }
                        if (sqliteReader != null)
                        {
                            sqliteReader.Close();
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Dispose();
                        }
                        sqliteReader = null;
                    }
                    catch (Exception)
                    {
                        // no record found
                    }
                }

                if (sqliteConn != null)
                {
                    sqliteConn.Close();
                }
            }

            return allConnections;
        }

        /// <summary>
        /// Sets both pickers to the selected connection's recorded span. Items[SelectedIndex]
        /// throws when nothing is selected (index -1), and the catch turns that into no change. The
        /// bounds are clamped to the picker's limits because assigning a Value outside
        /// MinimumDateTime..MaximumDateTime throws. When the lookup returns false, the pickers keep
        /// their current values.
        /// </summary>
        private void SetBeginAndEndDatetime()
        {
            if (comboBoxConnectionList.Items.Count > 0)
            {
                try
                {
                    string connName = comboBoxConnectionList.GetItemText(comboBoxConnectionList.Items[comboBoxConnectionList.SelectedIndex]);

                    DateTime begin, end;
                    if (GetBeginAndEndDatetime(connName, out begin, out end))
                    {
                        if (begin < DateTimePicker.MinimumDateTime)
                        {
                            begin = DateTimePicker.MinimumDateTime;
                        }

                        if (end > DateTimePicker.MaximumDateTime)
                        {
                            end = DateTimePicker.MaximumDateTime;
                        }

                        dateTimePickerBegin.Value = begin;
                        dateTimePickerEnd.Value = end;
                    }
                }
                catch (Exception)
                {
                    // no record found
                }
            }
        }

        /// <summary>
        /// Finds the span covered by the connection's rows in Readings and Sensors. Both bounds
        /// start at the picker limits. The two Readings queries give the first value for each bound
        /// and decide the result, which becomes false if either query finds no row. The Sensors
        /// queries can then only widen the span. Example: readings from 08:00 to 17:00 and sensors
        /// from 07:30 to 16:00 give 07:30 to 17:00.
        /// </summary>
        private bool GetBeginAndEndDatetime(string connName, out DateTime begin, out DateTime end)
        {
            bool ret = true;
            begin = DateTimePicker.MinimumDateTime;
            end = DateTimePicker.MaximumDateTime;

            using (SQLiteConnection sqliteConn = new SQLiteConnection(DBDataConnectionString))
            {
                sqliteConn.Open();

                using (SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn))
                {
                    try
                    {
                        // The times are stored as DateTime tick counts. Ordering by the column
                        // therefore orders by time, and Limit 1 takes the earliest row; the DESC
                        // query below takes the latest.
                        sqliteCmd.CommandText = "SELECT InstrumentRxTimeLocal From Readings " +
                                                "Where Name = @name " +
                                                "Order By InstrumentRxTimeLocal ASC Limit 1";
                        // The connection name is bound as a parameter. Each query gets its own
                        // command object, so parameters never pile up across the four lookups.
                        sqliteCmd.Parameters.AddWithValue("@name", connName);
                        SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader();
                        if (sqliteReader.Read())
                        {
                            long beginTicks = sqliteReader.GetInt64(0);
                            // A tick value outside the picker's range is ignored. Begin then stays
                            // at MinimumDateTime instead of becoming a DateTime the picker would
                            // reject.
                            if (beginTicks >= DateTimePicker.MinimumDateTime.Ticks && beginTicks <= DateTimePicker.MaximumDateTime.Ticks)
                            {
                                begin = new DateTime(beginTicks);
                            }
                        }
                        else
                        {
                            // With no Readings row for this name, the caller leaves the pickers
                            // untouched, whatever the Sensors table holds.
                            ret = false;
                        }
                        if (sqliteReader != null)
                        {
                            sqliteReader.Close();
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Dispose();
                        }
                        sqliteReader = null;
                    }
                    catch (Exception)
                    {
                        // no record found
                    }
                }

                using (SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn))
                {
                    try
                    {
                        sqliteCmd.CommandText = "SELECT InstrumentRxTimeLocal From Readings " +
                                                "Where Name = @name " +
                                                "Order By InstrumentRxTimeLocal DESC Limit 1";
                        sqliteCmd.Parameters.AddWithValue("@name", connName);
                        SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader();
                        if (sqliteReader.Read())
                        {
                            long endTicks = sqliteReader.GetInt64(0);
                            if (endTicks >= DateTimePicker.MinimumDateTime.Ticks && endTicks <= DateTimePicker.MaximumDateTime.Ticks)
                            {
                                end = new DateTime(endTicks);
                            }
                        }
                        else
                        {
                            ret = false;
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Close();
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Dispose();
                        }
                        sqliteReader = null;
                    }
                    catch(Exception)
                    {
                        // no record found
                    }
                }

                // The two Sensors queries run on the same open connection and compare their
                // results with what Readings produced.
                using (SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn))
                {
                    try
                    {
                        sqliteCmd.CommandText = "SELECT ComputerRxTimeLocal From Sensors " +
                                                "Where Name = @name " +
                                                "Order By ComputerRxTimeLocal ASC Limit 1";
                        sqliteCmd.Parameters.AddWithValue("@name", connName);
                        SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader();
                        if (sqliteReader.Read())
                        {
                            long beginTicks = sqliteReader.GetInt64(0);
                            if (beginTicks >= DateTimePicker.MinimumDateTime.Ticks && beginTicks <= DateTimePicker.MaximumDateTime.Ticks)
                            {
                                // Replaces begin only with a strictly earlier time. When Readings
                                // had no row, begin is still MinimumDateTime, and no accepted
                                // sensor tick can be smaller, so begin stays unchanged.
                                if (begin.Ticks > beginTicks)
                                {
                                    begin = new DateTime(beginTicks);
                                }
                            }
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Close();
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Dispose();
                        }
                        sqliteReader = null;
                    }
                    catch (Exception)
                    {
                        // no record found
                    }
                }

                using (SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn))
                {
                    try
                    {
                        sqliteCmd.CommandText = "SELECT ComputerRxTimeLocal From Sensors " +
                                                "Where Name = @name " +
                                                "Order By ComputerRxTimeLocal DESC Limit 1";
                        sqliteCmd.Parameters.AddWithValue("@name", connName);
                        SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader();
                        if (sqliteReader.Read())
                        {
                            long endTicks = sqliteReader.GetInt64(0);
                            if (endTicks >= DateTimePicker.MinimumDateTime.Ticks && endTicks <= DateTimePicker.MaximumDateTime.Ticks)
                            {
                                // Mirror of the begin rule: end moves only to a strictly later
                                // sensor time, and stays at MaximumDateTime if Readings gave
                                // nothing.
                                if (end.Ticks < endTicks)
                                {
                                    end = new DateTime(endTicks);
                                }
                            }
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Close();
                        }

                        if (sqliteReader != null)
                        {
                            sqliteReader.Dispose();
                        }
                        sqliteReader = null;
                    }
                    catch (Exception)
                    {
                        // no record found
                    }
                }

                if (sqliteConn != null)
                {
                    sqliteConn.Close();
                }
            }

            return ret;
        }

        /// <summary>
        /// Index i holds checkBoxEventStatus i, whose caption was read from EventStatusExcelHeader
        /// at the DefinitionsAndTypes.EventStatus value with the same number. The list goes whole
        /// to the record formatters, which take position as meaning.
        /// </summary>
        private List<bool> GetEventsStatusFilterSettings()
        {
            List<bool> listOfEventStatusSelections = new List<bool>();
            listOfEventStatusSelections.Add(checkBoxEventStatus0.Checked);
            listOfEventStatusSelections.Add(checkBoxEventStatus1.Checked);
            listOfEventStatusSelections.Add(checkBoxEventStatus2.Checked);
            listOfEventStatusSelections.Add(checkBoxEventStatus3.Checked);
            listOfEventStatusSelections.Add(checkBoxEventStatus4.Checked);
            listOfEventStatusSelections.Add(checkBoxEventStatus5.Checked);
            listOfEventStatusSelections.Add(checkBoxEventStatus6.Checked);
            listOfEventStatusSelections.Add(checkBoxEventStatus7.Checked);
            return listOfEventStatusSelections;
        }

        /// <summary>
        /// Cartridge A is at index 0 and B at index 1, following the
        /// DefinitionsAndTypes.CartridgeSelection values used for their captions.
        /// </summary>
        private List<bool> GetCartridgeSelections()
        {
            List<bool> listOfCartridgeSelections = new List<bool>();
            listOfCartridgeSelections.Add(checkBoxCartridgeA.Checked);
            listOfCartridgeSelections.Add(checkBoxCartridgeB.Checked);
            return listOfCartridgeSelections;
        }

        /// <summary>
        /// The seven positions must equal the numeric values of
        /// DefinitionsAndTypes.OutputTypeSelection, because the export code reads the list by
        /// casting enum members to int. ProcessExportingData and ExportToFiles also compare the
        /// list length with the enum's member count and do no work when they differ. Adding an
        /// output type therefore needs an entry here in the matching position.
        /// </summary>
        private List<bool> GetOutputTypeSelections()
        {
            List<bool> listOfOutputTypeSelections = new List<bool>();
            listOfOutputTypeSelections.Add(checkBoxOutputTypeData.Checked);
            listOfOutputTypeSelections.Add(checkBoxOutputTypeCalibration.Checked);
            listOfOutputTypeSelections.Add(checkBoxOutputTypeRAW.Checked);
            listOfOutputTypeSelections.Add(checkBoxOutputTypeMiscellaneous.Checked);
            listOfOutputTypeSelections.Add(checkBoxOutputTypeSensors.Checked);
            listOfOutputTypeSelections.Add(checkBoxOutputTypeNatureGasQC.Checked);
            listOfOutputTypeSelections.Add(checkBoxOutputTypeExcelSpreadsheets.Checked);
            return listOfOutputTypeSelections;
        }

        /// <summary>
        /// The buttons are tested in a fixed priority: the Xi NG button first, then X. Anything
        /// else, including no button checked, yields Analyser2537ABS.
        /// </summary>
        private DefinitionsAndTypes.AnalyserModel GetAnalyserModeSelection()
        {
            if (radioButtonAnalyserModel_Xi_NG.Checked)
            {
                return DefinitionsAndTypes.AnalyserModel.Analyser2573XiNG;
            }
            else if (radioButtonAnalyserModel_X.Checked)
            {
                return DefinitionsAndTypes.AnalyserModel.Analyser2537X;
            }
            else
            {
                return DefinitionsAndTypes.AnalyserModel.Analyser2537ABS;
            }
        }

        /// <summary>
        /// Returns Area when the peak-area button is checked; every other state, including none
        /// checked, yields Mag.
        /// </summary>
        private DefinitionsAndTypes.MagnitudeHeader GetMagnitudeHeaderSelection()
        {
            if (radioButtonMagnitudeHeaderPeakArea.Checked)
            {
                return DefinitionsAndTypes.MagnitudeHeader.Area;
            }
            else
            {
                return DefinitionsAndTypes.MagnitudeHeader.Mag;
            }
        }

        /// <summary>
        /// Percentage shown by the label and the bar. Writes outside
        /// 0..MaximumOfExportingDataProgress are ignored without error and leave both controls as
        /// they were. The setter is reached from the worker thread through the WinFormsUITools
        /// helpers.
        /// </summary>
        private int _ValueOfExportingDataProgress = 0;
        protected int ValueOfExportingDataProgress
        {
            get
            {
                return _ValueOfExportingDataProgress;
            }
            set
            {
                if (value > -1 && value <= MaximumOfExportingDataProgress)
                {
                    this._ValueOfExportingDataProgress = value;
                    WinFormsUITools.ChangeLabelText(this.labelExportingDataProgress, _ValueOfExportingDataProgress + " %");
                    WinFormsUITools.UpdateProgressBar(this.progressBarExportingData, _ValueOfExportingDataProgress, MaximumOfExportingDataProgress);
                }
            }
        }
        /// <summary>
        /// Fixed at 100, so progress values are percentages. ExportToFiles assigns this value
        /// directly when a run finishes without being cancelled.
        /// </summary>
        private int MaximumOfExportingDataProgress
        {
            get
            {
                return 100;
            }
        }

        /// <summary>
        /// Runs on the UI thread up to the await. TaskPreInit creates the token source and changes
        /// the controls before Task.Run, so the token the worker reads already exists. The returned
        /// Task completes when ProcessExportingData returns, and an exception from it surfaces at
        /// the caller's await.
        /// </summary>
        private async Task ProcessExportingDataAsync
        (
            string connectionName,
            string connectionString,
            string saveFolder,
            DateTime beginDT,
            DateTime endDT,
            IList<bool> eventStatusFilter,
            IList<bool> cartridgeSelection,
            IList<bool> outputTypeSelection,
            DefinitionsAndTypes.AnalyserModel analyserModelSelection,
            DefinitionsAndTypes.MagnitudeHeader magnitudeHeaderSelection,
            bool exportSensorsToExcel = true
        )
        {
            TaskPreInit();

            await Task.Run
            (() =>
                {
                    // All arguments were captured on the UI thread. Only TokenSource.Token is read
                    // inside the lambda, and TaskPostCleanup does not clear the token source until
                    // the end of this same call.
                    ProcessExportingData(
                    connectionName,
                    connectionString,
                    saveFolder,
                    beginDT,
                    endDT,
                    eventStatusFilter,
                    cartridgeSelection,
                    outputTypeSelection,
                    analyserModelSelection,
                    magnitudeHeaderSelection,
                    TokenSource.Token,
                    exportSensorsToExcel);

                }
            );
        }

        /// <summary>
        /// Worker half of an export. It counts the rows to read and then reads Readings, when any
        /// of Data, Calibration, Miscellaneous, RAW or Natural Gas QC is chosen. It reads Sensors
        /// when Sensors is chosen. Rows are read in time order into per-type lists, which go to
        /// ExportToFiles unless the run was cancelled. It ends by opening Explorer on the save
        /// folder, logging the written count and calling TaskPostCleanup.
        /// </summary>
        private void ProcessExportingData
        (
            string connectionName,
            string connectionString,
            string saveFolder,
            DateTime beginDT,
            DateTime endDT,
            IList<bool> eventStatusFilter,
            IList<bool> cartridgeSelection,
            IList<bool> outputTypeSelection,
            DefinitionsAndTypes.AnalyserModel analyserModelSelection,
            DefinitionsAndTypes.MagnitudeHeader magnitudeHeaderSelection,
            CancellationToken token,
            bool exportSensorsToExcel = true
        )
        {
            AppendLog("Start exporting data...", 2);

            // Resets the bar at the start of each run, since a previous run may have left it
            // anywhere between 0 and 100.
            ValueOfExportingDataProgress = 0;
            int countOfReadingsExported = 0;

            // The two flags are independent. When Sensors and any Readings-based type are both
            // chosen, both are true and both tables are read one after the other.
            bool isTaskTypeFull = false;
            bool isTaskTypeSensorsOnly = false;

            // get total records to be processed
            int countOfRecordsToBeProcessed = 0;
            // Progress during querying is countOfRecordsProcessed * 50 /
            // countOfRecordsToBeProcessed. The Readings and Sensors loops share this counter, so
            // the two reads together move the bar from 0 to 50. Example: 300 readings and 100
            // sensor rows give a total of 400; after the readings the bar shows 37, after the
            // sensors 50. lastProgress stops repeated writes of an unchanged value.
            int countOfRecordsProcessed = 0;
            int lastProgress = 0;
            // When the selection list's length does not match the enum, nothing is queried or
            // written, yet Explorer still opens and 0 rows are reported.
            if (outputTypeSelection != null && outputTypeSelection.Count == Enum.GetValues(typeof(DefinitionsAndTypes.OutputTypeSelection)).Length)
            {
                if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Data] ||
                    outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration] ||
                    outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Miscellanenous] ||
                    outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.RAW] ||
                    outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC]
                    )
                {
                    isTaskTypeFull = true;
                }

                if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Sensors])
                {
                    isTaskTypeSensorsOnly = true;
                }

                // Filled by the read loops and passed to ExportToFiles. listOfNaturalGasQC holds
                // references to records that also sit in listOfDataOutput and
                // listOfCalibrationOutput, so each QC entry keeps the neighbouring measurement or
                // zero it needs.
                List<RecordMeasurement> listOfDataOutput = new List<RecordMeasurement>();
                List<RecordMeasurement> listOfCalibrationOutput = new List<RecordMeasurement>();
                List<RecordReading> listOfMiscellanenousOutput = new List<RecordReading>();
                List<RecordRawDump> listOfRawDumpOutput = new List<RecordRawDump>();
                List<RecordMeasurement> listOfNaturalGasQC = new List<RecordMeasurement>();
                List<RecordSensor> listOfSensorsOutput = new List<RecordSensor>();

                AppendLog("Querying data...", 2);

                if (isTaskTypeFull)
                {
                    try
                    {
                        using (SQLiteConnection sqliteConn = new SQLiteConnection(connectionString))
                        {
                            sqliteConn.Open();

                            // The time bounds are inlined as tick integers, while the name goes
                            // through a parameter. The WHERE clause matches the row query below,
                            // so the total equals the rows the loop will read. A failure here is
                            // swallowed and leaves the total at 0.
                            SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn)
                            {
                                CommandText = "SELECT COUNT(InstrumentRxTimeLocal) From Readings " +
                                              "Where InstrumentRxTimeLocal >= " + beginDT.Ticks + " And " +
                                              "InstrumentRxTimeLocal <= " + endDT.Ticks + " And " +
                                              "Name = @name"
                            };
                            sqliteCmd.Parameters.AddWithValue("@name", connectionName);

                            using (SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader())
                            {
                                if (sqliteReader.Read())
                                {
                                    if (!sqliteReader.IsDBNull(0))
                                    {
                                        countOfRecordsToBeProcessed = sqliteReader.GetInt32(0);
                                    }
                                }
                                if (sqliteReader != null)
                                {
                                    sqliteReader.Close();
                                }
                            }

                            if (sqliteCmd != null)
                            {
                                sqliteCmd.Dispose();
                            }
                            sqliteCmd = null;



                            if (sqliteConn != null)
                            {
                                sqliteConn.Close();
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // no record found
                    }
                }
                if (isTaskTypeSensorsOnly)
                {
                    try
                    {
                        using (SQLiteConnection sqliteConn = new SQLiteConnection(connectionString))
                        {
                            sqliteConn.Open();

                            SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn)
                            {
                                CommandText = "SELECT COUNT(ComputerRxTimeLocal) From Sensors " +
                                              "Where ComputerRxTimeLocal >= " + beginDT.Ticks + " And " +
                                              "ComputerRxTimeLocal <= " + endDT.Ticks + " And " +
                                              "Name = @name"
                            };
                            sqliteCmd.Parameters.AddWithValue("@name", connectionName);

                            using (SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader())
                            {
                                if (sqliteReader.Read())
                                {
                                    if (!sqliteReader.IsDBNull(0))
                                    {
                                        // Uses += rather than =, so the total covers both tables
                                        // when both are read.
                                        countOfRecordsToBeProcessed += sqliteReader.GetInt32(0);
                                    }
                                }
                                if (sqliteReader != null)
                                {
                                    sqliteReader.Close();
                                }
                            }

                            if (sqliteCmd != null)
                            {
                                sqliteCmd.Dispose();
                            }
                            sqliteCmd = null;
                            if (sqliteConn != null)
                            {
                                sqliteConn.Close();
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // no record found
                    }
                }

                if (isTaskTypeFull)
                {
                    try
                    {
                        using (SQLiteConnection sqliteConn = new SQLiteConnection(connectionString))
                        {
                            sqliteConn.Open();

                            // Only the raw transmission line is read;
                            // ReadingsParser.CheckTransmissionLine rebuilds a record from it. The
                            // ordering matters, because the RAW dump assembly and the QC grouping
                            // below both expect lines in time order.
                            SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn)
                            {
                                CommandText = "SELECT TransmissionLine From Readings " +
                                              "Where InstrumentRxTimeLocal >= " + beginDT.Ticks + " And " +
                                              "InstrumentRxTimeLocal <= " + endDT.Ticks + " And " +
                                              "Name = @name Order By InstrumentRxTimeLocal"
                            };
                            sqliteCmd.Parameters.AddWithValue("@name", connectionName);

                            using (SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader())
                            {
                                // State carried from row to row: the RAW dump being assembled and
                                // whether its RAW END: line has been seen. The QC pair of
                                // variables tracks whether a sample-plus-spike entry is waiting
                                // for the measurement that follows it, and where that measurement
                                // must be inserted.
                                bool isACompleteRAWDumpSet, isTerminateFlagSetForRAWDumpMessageWithNewModelType;
                                isACompleteRAWDumpSet = isTerminateFlagSetForRAWDumpMessageWithNewModelType = false;
                                List<string> transmissionLinesOfRAWDump = null;

                                bool isATypedCalibrationQCData = false;
                                int mergeIndexOfCalibrationQCData = -1;

                                // The token is checked before each row, so a cancel stops the read
                                // within one row and keeps what was already collected.
                                // ExportToFiles is then skipped further down.
                                while (sqliteReader.Read() && !token.IsCancellationRequested)
                                {
                                    string transmissionLine = sqliteReader.GetString(0);

                                    RecordMeasurement outputLine;
                                    RecordReading rawOutputLine;
                                    DefinitionsAndTypes.RecordFileType recordFileType;
                                    // Lines the parser rejects still count toward progress but
                                    // enter no list, the RAW assembly included.
                                    if (ReadingsParser.CheckTransmissionLine(transmissionLine, connectionName, out outputLine, out rawOutputLine, out recordFileType))
                                    {
                                        // Natural Gas QC appears in this test and in the two inner
                                        // ones because its list is built from records held in the
                                        // data and calibration lists. With only QC chosen, those
                                        // lists still fill, but ExportToFiles writes them only
                                        // when their own type is selected.
                                        if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Data] ||
                                            outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration] ||
                                            outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC]
                                        )
                                        {
                                            if (recordFileType == DefinitionsAndTypes.RecordFileType.TransmissionLine)
                                            {
                                                if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Data] ||
                                                outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC])
                                                {
                                                    // outputLine is tagged with the chosen header before
                                                    // it is stored. The same object may later also be
                                                    // referenced from listOfNaturalGasQC.
                                                    if (outputLine.IsMeasurementData)
                                                    {
                                                        outputLine.MagnitudeHeaderSelection = magnitudeHeaderSelection;
                                                        listOfDataOutput.Add(outputLine);
                                                    }
                                                }


                                                if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration] ||
                                                    outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC])
                                                {
                                                    if (outputLine.IsCalibrationReading)
                                                    {
                                                        outputLine.MagnitudeHeaderSelection = magnitudeHeaderSelection;
                                                        listOfCalibrationOutput.Add(outputLine);
                                                    }
                                                }

                                                // Completes a sample-plus-spike group by inserting
                                                // the first measurement after the spike at the saved
                                                // index, so the group reads: earlier measurement,
                                                // spike, later measurement. Example: [M1, S] with
                                                // index 2, then a breakthrough B adds its zero Z,
                                                // giving [M1, S, Z, B]. The next measurement M2 is
                                                // inserted at 2, giving [M1, S, M2, Z, B]. This test
                                                // runs before the QC block, so the spike line itself
                                                // never fills its own slot.
                                                if (isATypedCalibrationQCData && outputLine.IsMeasurementData)
                                                {
                                                    isATypedCalibrationQCData = false;
                                                    if (mergeIndexOfCalibrationQCData > -1 && mergeIndexOfCalibrationQCData <= listOfNaturalGasQC.Count)
                                                    {
                                                        listOfNaturalGasQC.Insert(mergeIndexOfCalibrationQCData, outputLine);
                                                    }
                                                }

                                                if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC] && outputLine.IsNatureGasQC)
                                                {
                                                    outputLine.MagnitudeHeaderSelection = magnitudeHeaderSelection;
                                                    // For a spike, the newest measurement already in
                                                    // listOfDataOutput is added just before it; if there
                                                    // is none, the spike is added alone.
                                                    // mergeIndexOfCalibrationQCData records the position
                                                    // right after the spike.
                                                    if (outputLine.IsSamplePlusSpike)
                                                    {
                                                        // find the most recent measurement data from data output
                                                        for (int i = listOfDataOutput.Count - 1; i > -1; i--)
                                                        {
                                                            if (listOfDataOutput[i].IsMeasurementData)
                                                            {
                                                                listOfNaturalGasQC.Add(listOfDataOutput[i]);
                                                                break;
                                                            }
                                                        }

                                                        listOfNaturalGasQC.Add(outputLine);
                                                        isATypedCalibrationQCData = true;
                                                        mergeIndexOfCalibrationQCData = listOfNaturalGasQC.Count;
                                                    }
                                                    else if (outputLine.IsBreakthrough || outputLine.IsRecovery)
                                                    {
                                                        // check if break through or recovery have respective zero in list
                                                        bool hasZeroInList = false;
                                                        // When the previous QC entry is itself a
                                                        // breakthrough or recovery, the run already has its
                                                        // zero, so consecutive entries share one. Example:
                                                        // [Z, B1] followed by R1 gives [Z, B1, R1], not [Z,
                                                        // B1, Z, R1].
                                                        if (listOfNaturalGasQC.Count > 0)
                                                        {
                                                            if (listOfNaturalGasQC[listOfNaturalGasQC.Count - 1].IsRecovery ||
                                                                listOfNaturalGasQC[listOfNaturalGasQC.Count - 1].IsBreakthrough)
                                                            {
                                                                hasZeroInList = true;
                                                            }
                                                        }

                                                        // Otherwise the newest zero in
                                                        // listOfCalibrationOutput is added first. If no zero
                                                        // has been read yet, the entry is added without one.
                                                        if (!hasZeroInList)
                                                        {
                                                            // find the most recent zero from calibrations output
                                                            for (int i = listOfCalibrationOutput.Count - 1; i > -1; i--)
                                                            {
                                                                if (listOfCalibrationOutput[i].IsZero)
                                                                {
                                                                    listOfNaturalGasQC.Add(listOfCalibrationOutput[i]);
                                                                    break;
                                                                }
                                                            }
                                                        }

                                                        listOfNaturalGasQC.Add(outputLine);
                                                    }
                                                }
                                            }
                                        }


                                        // Lines the parser marks Uncertain go to the miscellaneous
                                        // list as raw readings, independently of the measurement
                                        // branch above.
                                        if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Miscellanenous] &&
                                            recordFileType == DefinitionsAndTypes.RecordFileType.Uncertain)
                                        {
                                            listOfMiscellanenousOutput.Add(rawOutputLine);
                                        }

                                        // Builds RAW dumps across consecutive lines. A line
                                        // starting with RAWDUMP: replaces the collected lines with
                                        // a new list holding only itself, and later lines are
                                        // appended. After a RAW END: line, the next line that is
                                        // not a RAWDUMP: start is appended, and the whole set is
                                        // parsed into one RecordRawDump. Lines before the first
                                        // RAWDUMP: are ignored here.
                                        if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.RAW])
                                        {
                                            if (transmissionLine.StartsWith("RAWDUMP:"))
                                            {
                                                transmissionLinesOfRAWDump = new List<string>
                                                    {
                                                        transmissionLine
                                                    };
                                                isACompleteRAWDumpSet = true;
                                            }
                                            else
                                            {
                                                if (isACompleteRAWDumpSet)
                                                {
                                                    if (transmissionLine.StartsWith("RAW END:"))
                                                    {
                                                        // (new model) terminate flag found, clean current raw dump lines set on next iteration
                                                        transmissionLinesOfRAWDump.Add(transmissionLine);
                                                        isTerminateFlagSetForRAWDumpMessageWithNewModelType = true;
                                                    }
                                                    else
                                                    {
                                                        if (isTerminateFlagSetForRAWDumpMessageWithNewModelType)
                                                        {
                                                            // (maybe new or old model) new raw dump message detected, parse latest raw dump set to output list
                                                            transmissionLinesOfRAWDump.Add(transmissionLine);
                                                            // If parsing fails, both flags stay set. Each later
                                                            // line is then appended and parsing is tried again
                                                            // on the longer set, until it succeeds or a RAWDUMP:
                                                            // line starts over.
                                                            RecordRawDump aRecordOfRAWDump = new RecordRawDump(connectionName, false, analyserModelSelection, magnitudeHeaderSelection);
                                                            if (aRecordOfRAWDump.ParseRawDumpReadings(transmissionLinesOfRAWDump))
                                                            {
                                                                listOfRawDumpOutput.Add(aRecordOfRAWDump);
                                                                isACompleteRAWDumpSet = false;
                                                                isTerminateFlagSetForRAWDumpMessageWithNewModelType = false;
                                                            }
                                                        }
                                                        else
                                                        {
                                                            transmissionLinesOfRAWDump.Add(transmissionLine);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // Every row is counted, parsed or not, so the count ends equal
                                    // to the COUNT query's result.
                                    countOfRecordsProcessed++;
                                    int currentProgress = countOfRecordsProcessed * 50 / countOfRecordsToBeProcessed;
                                    if (currentProgress > lastProgress)
                                    {
                                        lastProgress = currentProgress;
                                        ValueOfExportingDataProgress = lastProgress;
                                    }
                                }
                                if (sqliteReader != null)
                                {
                                    sqliteReader.Close();
                                }
                            }

                            if (sqliteCmd != null)
                            {
                                sqliteCmd.Dispose();
                            }
                            sqliteCmd = null;

                            if (sqliteConn != null)
                            {
                                sqliteConn.Close();
                            }
                        }
                    }
                    catch (Exception)
                    {
                        AppendLog("Failed to query measurement readings", 2);
                    }
                }

                if (isTaskTypeSensorsOnly)
                {
                    try
                    {
                        using (SQLiteConnection sqliteConn = new SQLiteConnection(connectionString))
                        {
                            sqliteConn.Open();

                            // SELECT * ties the ordinals below to the Sensors table's column
                            // order. Index 2 is read as the tick time, and 3 to 24 as the sensor
                            // values in the order assigned.
                            SQLiteCommand sqliteCmd = new SQLiteCommand(sqliteConn)
                            {
                                CommandText = "SELECT * From Sensors " +
                                              "Where ComputerRxTimeLocal >= " + beginDT.Ticks + " And " +
                                              "ComputerRxTimeLocal <= " + endDT.Ticks + " And " +
                                              "Name = @name Order By ComputerRxTimeLocal"
                            };
                            sqliteCmd.Parameters.AddWithValue("@name", connectionName);

                            using (SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader())
                            {
                                while (sqliteReader.Read() && !token.IsCancellationRequested)
                                {
                                    // A NULL sensor value becomes NaN, so a missing reading stays
                                    // distinct from a zero one. A NULL time becomes the current
                                    // time, so the row is still kept.
                                    RecordSensor outputLine = new(
                                        connectionName: connectionName,
                                        isOutputRecord: true)
                                    {
                                        ComputerRxTimeLocal = sqliteReader.IsDBNull(2) ? DateTime.Now.Ticks : sqliteReader.GetInt64(2),
                                        Denuder = sqliteReader.IsDBNull(3) ? double.NaN : sqliteReader.GetDouble(3),
                                        DenuderSp1 = sqliteReader.IsDBNull(4) ? double.NaN : sqliteReader.GetDouble(4),
                                        DenuderSp2 = sqliteReader.IsDBNull(5) ? double.NaN : sqliteReader.GetDouble(5),
                                        SampleLine = sqliteReader.IsDBNull(6) ? double.NaN : sqliteReader.GetDouble(6),
                                        SampleLineSp1 = sqliteReader.IsDBNull(7) ? double.NaN : sqliteReader.GetDouble(7),
                                        SampleLineSp2 = sqliteReader.IsDBNull(8) ? double.NaN : sqliteReader.GetDouble(8),
                                        ExternalHeater = sqliteReader.IsDBNull(9) ? double.NaN : sqliteReader.GetDouble(9),
                                        ExternalHeaterSp1 = sqliteReader.IsDBNull(10) ? double.NaN : sqliteReader.GetDouble(10),
                                        ExternalHeaterSp2 = sqliteReader.IsDBNull(11) ? double.NaN : sqliteReader.GetDouble(11),
                                        Case1130 = sqliteReader.IsDBNull(12) ? double.NaN : sqliteReader.GetDouble(12),
                                        Case1130Sp1 = sqliteReader.IsDBNull(13) ? double.NaN : sqliteReader.GetDouble(13),
                                        Case1130Sp2 = sqliteReader.IsDBNull(14) ? double.NaN : sqliteReader.GetDouble(14),
                                        SampleFlow = sqliteReader.IsDBNull(15) ? double.NaN : sqliteReader.GetDouble(15),
                                        Particulate = sqliteReader.IsDBNull(16) ? double.NaN : sqliteReader.GetDouble(16),
                                        ParticulateSp1 = sqliteReader.IsDBNull(17) ? double.NaN : sqliteReader.GetDouble(17),
                                        ParticulateSp2 = sqliteReader.IsDBNull(18) ? double.NaN : sqliteReader.GetDouble(18),
                                        Pyrolizer = sqliteReader.IsDBNull(19) ? double.NaN : sqliteReader.GetDouble(19),
                                        PyrolizerSp1 = sqliteReader.IsDBNull(20) ? double.NaN : sqliteReader.GetDouble(20),
                                        PyrolizerSp2 = sqliteReader.IsDBNull(21) ? double.NaN : sqliteReader.GetDouble(21),
                                        Case1135 = sqliteReader.IsDBNull(22) ? double.NaN : sqliteReader.GetDouble(22),
                                        Case1135Sp1 = sqliteReader.IsDBNull(23) ? double.NaN : sqliteReader.GetDouble(23),
                                        Case1135Sp2 = sqliteReader.IsDBNull(24) ? double.NaN : sqliteReader.GetDouble(24)
                                    };
                                    listOfSensorsOutput.Add(outputLine);

                                    countOfRecordsProcessed++;
                                    int currentProgress = countOfRecordsProcessed * 50 / countOfRecordsToBeProcessed;
                                    if (currentProgress > lastProgress)
                                    {
                                        lastProgress = currentProgress;
                                        ValueOfExportingDataProgress = lastProgress;
                                    }
                                }
                                if (sqliteReader != null)
                                {
                                    sqliteReader.Close();
                                }
                            }

                            if (sqliteCmd != null)
                            {
                                sqliteCmd.Dispose();
                            }
                            sqliteCmd = null;

                            if (sqliteConn != null)
                            {
                                sqliteConn.Close();
                            }
                        }
                    }
                    catch (Exception)
                    {
                        AppendLog("Failed to query sensor readings", 2);
                    }

                }
                // Reached after a full read or a cancelled one. On cancellation nothing is written
                // and countOfReadingsExported stays 0.
                if (!token.IsCancellationRequested)
                {
                    AppendLog("Exporting data...", 2);
                    countOfReadingsExported = ExportToFiles(
                        saveFolder,
                        connectionName,
                        beginDT,
                        endDT,
                        eventStatusFilter,
                        cartridgeSelection,
                        outputTypeSelection,
                        analyserModelSelection,
                        listOfDataOutput,
                        listOfCalibrationOutput,
                        listOfMiscellanenousOutput,
                        listOfRawDumpOutput,
                        listOfSensorsOutput,
                        listOfNaturalGasQC,
                        token,
                        exportSensorsToExcel);
                }
            }

            // Opens Explorer on the save folder whatever happened above, including a cancellation,
            // failed queries or a skipped export.
            System.Diagnostics.Process.Start(fileName: "explorer.exe", arguments: saveFolder);

            if (token.IsCancellationRequested)
            {
                AppendLog("The current task has been cancelled", 2);
            }

            // This line is logged even right after the cancellation message, reporting how many
            // rows were written before the stop.
            AppendLog("Succeeded to export " + countOfReadingsExported + " row(s) of record.", 2);
            // Last step, so IsATaskRunning stays true until the files are written and Explorer has
            // been started.
            TaskPostCleanup();
        }

        /// <summary>
        /// Writes each selected type's list to its own text file and, when the Excel option is set,
        /// to sheets of one workbook. The order is Data, Calibration, Miscellaneous, RAW, Natural
        /// Gas QC, Sensors. The workbook is created once and closed at once. Each section reopens
        /// it by path with OpenSpreadDocument and adds its sheets, and
        /// CloseAndCleanSpreadsheetDocument runs between sections. Each section has its own catch,
        /// so one failure is logged and later sections still run. The return value counts list
        /// records written, not gap rows.
        /// </summary>
        private int ExportToFiles
        (
            string saveFolder,
            string connectionName,
            DateTime beginDT,
            DateTime endDT,
            IList<bool> eventStatusFilter,
            IList<bool> cartridgeSelection,
            IList<bool> outputTypeSelection,
            DefinitionsAndTypes.AnalyserModel analyserModelSelection,
            IList<RecordMeasurement> listOfDataOutput,
            IList<RecordMeasurement> listOfCalibrationOutput,
            IList<RecordReading> listOfMiscellanenousOutput,
            IList<RecordRawDump> listOfRawDumpOutput,
            IList<RecordSensor> listOfSensorsOutput,
            IList<RecordMeasurement> listOfNaturalGasQC,
            CancellationToken token,
            bool exportSensorsToExcel = true
        )
        {
            int countOfReadingsExported = 0;

            // Denominator for the writing phase: the sizes of the selected lists only. A list
            // filled just to support Natural Gas QC is left out unless its own type is chosen,
            // matching what the sections below write.
            int numberOfTotalRecordsToBeExported =
            (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Data] ? listOfDataOutput.Count : 0) +
            (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration] ? listOfCalibrationOutput.Count : 0) +
            (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Miscellanenous] ? listOfMiscellanenousOutput.Count : 0) +
            (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.RAW] ? listOfRawDumpOutput.Count : 0) +
            (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Sensors] ? listOfSensorsOutput.Count : 0) +
            (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC] ? listOfNaturalGasQC.Count : 0);

            // Writing progress starts at 50, where querying ended. Each rise is stored back into
            // baseOfProgress and shown, and 100 is set at the end unless the run was cancelled.
            int baseOfProgress = 50;
            int deltaOfProgress = 49;

            // Rows per Excel sheet depend on installed RAM; see GetMaxLinesOfOneExcelSheetPage.
            // The Constants values set how many lines the text writers buffer before writing to
            // disk.
            uint maxLinesOfSensorsSheetPage = GetMaxLinesOfSensorsSheetPage();
            uint bulkRecordsCountOfDumpSensors = Constants.MaxLinesToFlushSaveForSensorsTextExport;

            uint maxLinesOfMeasurementSheetPage = GetMaxLinesOfMeasurementSheetPage();
            uint bulkRecordsCountOfDumpMeasurement = Constants.MaxLinesToFlushSaveForMeasurementTextExport;

            // All sections share one workbook path and append their sheets to the same file.
            string saveFileNameExcel = GenerateSaveFileName(connectionName, saveFolder, beginDT, endDT, DefinitionsAndTypes.OutputTypeSelection.MicrosoftExcel);
            if (outputTypeSelection != null && outputTypeSelection.Count == Enum.GetValues(typeof(DefinitionsAndTypes.OutputTypeSelection)).Length)
            {
                DocumentFormat.OpenXml.Packaging.SpreadsheetDocument spreadsheetDocument = null;
                DocumentFormat.OpenXml.Spreadsheet.SheetData spreadSheetData = null;
                DocumentFormat.OpenXml.Spreadsheet.Sheet spreadSheet;

                // Sheet position shared by all sections. It is incremented once per added sheet,
                // so sheets appear in the order they are written.
                int sheetOrderCount = 1;

                bool needCreatingExcelFile = outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.MicrosoftExcel];
                try
                {
                    // The workbook is created only when the Excel box is ticked, at least one
                    // selected record exists, and the run is not cancelled. If creation fails,
                    // needCreatingExcelFile is cleared and every section writes only its text
                    // file.
                    if (needCreatingExcelFile && numberOfTotalRecordsToBeExported > 0 && !token.IsCancellationRequested)
                    {
                        if (OfficeTools.CreateASpreadSheetDocument(out spreadsheetDocument, saveFileNameExcel, autoSave: true))
                        {
                            AppendLog("Exporting to Microsoft Excel spreadsheet...", 2);
                        }
                        else
                        {
                            AppendLog("Failed to create spreadsheet file:\r\n" + saveFileNameExcel, 2);
                            needCreatingExcelFile = false;
                        }
                    }

                    // Closes the newly created workbook. Each section opens it again by path, and
                    // the same close call between sections means each one starts with no document
                    // held.
                    OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                    if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Data] && !token.IsCancellationRequested)
                    {
                        AppendLog("Exporting measurement data...", 1);

                        try
                        {
                            // Gap filling starts with a cycle of 600 and then follows each
                            // record's InstrumentABCycle. lastTime starts at the first record, so
                            // no gap is measured before it.
                            long instrumentABCycle = 600;
                            long lastTime = DateTime.MinValue.Ticks;
                            if (listOfDataOutput != null && listOfDataOutput.Count > 0)
                            {
                                using (StreamWriter swOfDataExporting = File.CreateText(GenerateSaveFileName(connectionName, saveFolder, beginDT, endDT, DefinitionsAndTypes.OutputTypeSelection.Data)))
                                {
                                    int multipleExcelSheetsCount = 1;
                                    // Sheet numbers are zero-padded to the width of the page
                                    // count. Example: 12 pages give Math.Round(log10 12 + 0.5) =
                                    // Math.Round(1.58) = 2, so the sheets are numbered 01 to 12
                                    // after the Data name. A single page gets no number.
                                    int multipleExcelSheetsMaxCount = Utilities.GetTotalPages(listOfDataOutput.Count, (int)maxLinesOfMeasurementSheetPage);
                                    int multipleExcelSheetsPadding = (int)Math.Round(Math.Log10(multipleExcelSheetsMaxCount) + 0.5);
                                    string excelSheetName = null;
                                    int measurementRowsCountInCurrentSheet = 0;
                                    int measurementRowsCountInDump = 0;

                                    StringBuilder multipleLinesOfResult = new StringBuilder();

                                    lastTime = listOfDataOutput[0].InstrumentTime;
                                    // The text file gets one header, built from the first record
                                    // with the chosen event-status and cartridge filters. Each
                                    // Excel sheet gets its own header row when it is opened.
                                    multipleLinesOfResult.AppendLine(listOfDataOutput[0].GenerateTextOutputHeaderWithExtra(eventStatusFilter, cartridgeSelection));
                                    bool isNewExcelSheet = true;

                                    for (int i = 0; i < listOfDataOutput.Count; i++)
                                    {
                                        // Opens the workbook and adds the next sheet on the first
                                        // record and after each rollover. The header row comes
                                        // from the current record, and the sheet counter advances
                                        // for the next name.
                                        if (isNewExcelSheet && needCreatingExcelFile)
                                        {
                                            OfficeTools.OpenSpreadDocument(out spreadsheetDocument, saveFileNameExcel, true);

                                            if (multipleExcelSheetsMaxCount > 1)
                                            {
                                                excelSheetName = DefinitionsAndTypes.OutputTypeSelectionName[
                                                    (int)DefinitionsAndTypes.OutputTypeSelection.Data] +
                                                    " " + multipleExcelSheetsCount.ToString("D" + multipleExcelSheetsPadding);
                                            }
                                            else
                                            {
                                                excelSheetName = DefinitionsAndTypes.OutputTypeSelectionName[
                                                    (int)DefinitionsAndTypes.OutputTypeSelection.Data];
                                            }

                                            spreadSheetData = OfficeTools.AddANewSheet(
                                                        spreadsheetDocument,
                                                        listOfDataOutput[0].GenerateExcelColumnsFormat(eventStatusFilter, cartridgeSelection),
                                                        sheetOrderCount++,
                                                        excelSheetName,
                                                        out spreadSheet
                                            );

                                            spreadSheetData.Append(listOfDataOutput[i].GenerateExcelMeasurementRowOfHeader(eventStatusFilter, cartridgeSelection));
                                            multipleExcelSheetsCount++;
                                            isNewExcelSheet = false;
                                        }

                                        if (token.IsCancellationRequested)
                                        {
                                            break;
                                        }

                                        // countOfReadingsExported runs across all sections, so the
                                        // progress fraction is of the whole export, not of the
                                        // current section.
                                        countOfReadingsExported++;
                                        int currentProgress = countOfReadingsExported * deltaOfProgress / numberOfTotalRecordsToBeExported + baseOfProgress;
                                        if (currentProgress > baseOfProgress)
                                        {
                                            baseOfProgress = currentProgress;
                                            ValueOfExportingDataProgress = baseOfProgress;
                                        }
                                        // maybe missing records
                                        if (listOfDataOutput[i].InstrumentTime > lastTime)
                                        {
                                            // A gap longer than one cycle is filled with empty
                                            // rows, one per cycle, in both the text file and the
                                            // current sheet. The loop stops before the next
                                            // record's time, and also stops once the next empty
                                            // row would fall more than a day after lastTime.
                                            // Example: previous record at t and next at t + 3.5
                                            // cycles give empty rows at t + 1, t + 2 and t + 3
                                            // cycles. A gap of exactly one cycle adds none.
                                            if (listOfDataOutput[i].InstrumentTime - lastTime > instrumentABCycle * Constants.TicksPerSecond)
                                            {
                                                long missingInstrumentTime = lastTime + instrumentABCycle * Constants.TicksPerSecond;
                                                while ((missingInstrumentTime < listOfDataOutput[i].InstrumentTime) && 
                                                       (missingInstrumentTime <= lastTime + TimeSpan.TicksPerDay)
                                                   )
                                                {
                                                    // for more than one day missing, cannot continue to fill in
                                                    multipleLinesOfResult.AppendLine(RecordMeasurement.GenerateAnEmptyTextRow(new DateTime(missingInstrumentTime)));
                                                    if (needCreatingExcelFile)
                                                    {
                                                        spreadSheetData.Append(RecordMeasurement.GenerateAnEmptyExcelRowOfLine(new DateTime(missingInstrumentTime)));
                                                    }
                                                    // Empty rows count toward the sheet size, so a sheet
                                                    // can roll over while filling a gap. They do not
                                                    // count toward countOfReadingsExported or toward the
                                                    // text flush counter.
                                                    measurementRowsCountInDump++;
                                                    missingInstrumentTime += instrumentABCycle * Constants.TicksPerSecond;
                                                }
                                            }
                                        }
                                        // lastTime moves to every record, even one with an earlier
                                        // time than the last, so each gap is measured from the
                                        // record just written.
                                        lastTime = listOfDataOutput[i].InstrumentTime;

                                        multipleLinesOfResult.AppendLine(listOfDataOutput[i].GenerateTextOutputLineWithExtra(eventStatusFilter, cartridgeSelection));
                                        if (needCreatingExcelFile)
                                        {
                                            spreadSheetData.Append(listOfDataOutput[i].GenerateExcelRowOfLine(eventStatusFilter, cartridgeSelection));
                                        }

                                        measurementRowsCountInCurrentSheet++;

                                        // measurementRowsCountInCurrentSheet counts record lines
                                        // since the last flush, whatever its name says. Once it
                                        // exceeds the bulk limit, the buffered text is written,
                                        // flushed and cleared, and a collection is forced to
                                        // release the buffer. Lines still buffered when the loop
                                        // ends are written after it.
                                        if (measurementRowsCountInCurrentSheet > bulkRecordsCountOfDumpMeasurement)
                                        {
                                            swOfDataExporting.Write(multipleLinesOfResult.ToString());
                                            swOfDataExporting.Flush();
                                            multipleLinesOfResult.Clear();
                                            measurementRowsCountInCurrentSheet = 0;
                                            System.GC.Collect();
                                        }

                                        measurementRowsCountInDump++;
                                        // When the sheet reaches maxLinesOfMeasurementSheetPage
                                        // rows, the document is closed, and isNewExcelSheet makes
                                        // the next record reopen it and start another sheet.
                                        if (needCreatingExcelFile && measurementRowsCountInDump >= maxLinesOfMeasurementSheetPage)
                                        {
                                            isNewExcelSheet = true;
                                            measurementRowsCountInDump = 0;
                                            OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                                        }

                                        // The next gap is measured with the current record's cycle
                                        // when that cycle is positive. The value is clamped to the
                                        // Constants minimum and maximum, and a record reporting 0
                                        // or less keeps the previous cycle.
                                        if (listOfDataOutput[i].InstrumentABCycle > 0)
                                        {
                                            instrumentABCycle = listOfDataOutput[i].InstrumentABCycle;
                                        }
                                        if (instrumentABCycle > Constants.MaximumTimeOfABCycle)
                                        {
                                            instrumentABCycle = Constants.MaximumTimeOfABCycle;
                                        }
                                        if (instrumentABCycle < Constants.MinimumTimeOfABCycle)
                                        {
                                            instrumentABCycle = Constants.MinimumTimeOfABCycle;
                                        }
                                    }

                                    swOfDataExporting.Write(multipleLinesOfResult.ToString());
                                    AppendLog("Succeeded to export measurement data.", 2);
                                }
                            }
                        }
                        catch (OutOfMemoryException)
                        {
                            // Out-of-memory is caught separately from other failures so the log
                            // can suggest a shorter range. Either way this section ends and the
                            // later sections still run.
                            AppendLog("ERROR: Insufficient memory to generate excel spreadsheet.", 1);
                            AppendLog("Please install more RAM or choose a shorter time range of data export.", 1);
                            AppendLog("Failed to export measurement data.", 2);
                        }
                        catch (Exception)
                        {
                            AppendLog("ERROR: Failed to export measurement data.", 2);
                        }
                    }

                    OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                    if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration] && !token.IsCancellationRequested)
                    {
                        AppendLog("Exporting calibration data...", 1);
                        try
                        {
                            // Calibration gets one sheet, with no paging, gap filling or flushing,
                            // so all its text is buffered until the end. Its sheet columns take
                            // the event-status and cartridge filters, while its header and rows
                            // use the plain formatters.
                            if (listOfCalibrationOutput != null && listOfCalibrationOutput.Count > 0)
                            {
                                if (needCreatingExcelFile)
                                {
                                    OfficeTools.OpenSpreadDocument(out spreadsheetDocument, saveFileNameExcel, isEditable: true);
                                    spreadSheetData = OfficeTools.AddANewSheet(
                                                        spreadsheetDocument,
                                                        listOfCalibrationOutput[0].GenerateExcelColumnsFormat(eventStatusFilter, cartridgeSelection),
                                                        sheetOrderCount++,
                                                        DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration],
                                                        out spreadSheet
                                        );
                                }

                                using (StreamWriter swOfCalibrationExporting = File.CreateText(GenerateSaveFileName(connectionName, saveFolder, beginDT, endDT, DefinitionsAndTypes.OutputTypeSelection.Calibration)))
                                {
                                    StringBuilder multipleLinesOfResult = new StringBuilder();
                                    // The text header comes from the first calibration record. The
                                    // sheet header row is added only when the workbook was opened
                                    // just above.
                                    multipleLinesOfResult.AppendLine(listOfCalibrationOutput[0].GenerateOriginalTextOutputHeader());
                                    if (needCreatingExcelFile)
                                    {
                                        spreadSheetData.Append(listOfCalibrationOutput[0].GenerateExcelMeasurementRowOfHeader());
                                    }

                                    for (int i = 0; i < listOfCalibrationOutput.Count; i++)
                                    {
                                        if (token.IsCancellationRequested)
                                        {
                                            break;
                                        }

                                        countOfReadingsExported++;
                                        int currentProgress = countOfReadingsExported * deltaOfProgress / numberOfTotalRecordsToBeExported + baseOfProgress;
                                        if (currentProgress > baseOfProgress)
                                        {
                                            baseOfProgress = currentProgress;
                                            ValueOfExportingDataProgress = baseOfProgress;
                                        }

                                        multipleLinesOfResult.AppendLine(listOfCalibrationOutput[i].GenerateOriginalTextOutputLine());
                                        if (needCreatingExcelFile)
                                        {
                                            spreadSheetData.Append(listOfCalibrationOutput[i].GenerateExcelRowOfLine());
                                        }
                                    }

                                    swOfCalibrationExporting.Write(multipleLinesOfResult.ToString());
                                    AppendLog("Succeeded to export calibration data.", 2);
                                }
                            }
                        }
                        catch (OutOfMemoryException)
                        {
                            AppendLog("ERROR: Insufficient memory to generate excel spreadsheet.", 1);
                            AppendLog("Please install more RAM or choose a shorter time range of data export.", 1);
                            AppendLog("Failed to export calibration data.", 2);
                        }
                        catch (Exception)
                        {
                            AppendLog("ERROR: Failed to export calibration data.", 2);
                        }
                    }

                    OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                    if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Miscellanenous] && !token.IsCancellationRequested)
                    {
                        AppendLog("Exporting miscellanenous data...", 1);
                        try
                        {
                            // Miscellaneous records have no header in either output. Each record
                            // is written as its original text line and as one sheet row on a
                            // single sheet.
                            if (listOfMiscellanenousOutput != null && listOfMiscellanenousOutput.Count > 0)
                            {
                                if (needCreatingExcelFile)
                                {
                                    OfficeTools.OpenSpreadDocument(out spreadsheetDocument, saveFileNameExcel, true);
                                    spreadSheetData = OfficeTools.AddANewSheet(
                                                            spreadsheetDocument,
                                                            listOfMiscellanenousOutput[0].GenerateExcelColumnsFormat(),
                                                            sheetOrderCount++,
                                                            DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.Miscellanenous],
                                                            out spreadSheet
                                        );
                                }

                                using (StreamWriter swOfMiscellanenousExporting = File.CreateText(GenerateSaveFileName(connectionName, saveFolder, beginDT, endDT, DefinitionsAndTypes.OutputTypeSelection.Miscellanenous)))
                                {
                                    StringBuilder multipleLinesOfResult = new StringBuilder();

                                    for (int i = 0; i < listOfMiscellanenousOutput.Count; i++)
                                    {
                                        if (token.IsCancellationRequested)
                                        {
                                            break;
                                        }

                                        countOfReadingsExported++;
                                        int currentProgress = countOfReadingsExported * deltaOfProgress / numberOfTotalRecordsToBeExported + baseOfProgress;
                                        if (currentProgress > baseOfProgress)
                                        {
                                            baseOfProgress = currentProgress;
                                            ValueOfExportingDataProgress = baseOfProgress;
                                        }

                                        multipleLinesOfResult.AppendLine(listOfMiscellanenousOutput[i].GenerateOriginalTextOutputLine());
                                        if (needCreatingExcelFile)
                                        {
                                            spreadSheetData.Append(listOfMiscellanenousOutput[i].GenerateExcelRow());
                                        }
                                    }

                                    swOfMiscellanenousExporting.Write(multipleLinesOfResult.ToString());
                                    AppendLog("Succeeded to export miscellanenous data.", 2);
                                }
                            }
                        }
                        catch (OutOfMemoryException)
                        {
                            AppendLog("ERROR: Insufficient memory to generate excel spreadsheet.", 1);
                            AppendLog("Please install more RAM or choose a shorter time range of data export.", 1);
                            AppendLog("Failed to export miscellanenous data.", 2);
                        }
                        catch (Exception)
                        {
                            AppendLog("ERROR: Failed to export miscellanenous data.", 2);
                        }
                    }

                    OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                    if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.RAW] && !token.IsCancellationRequested)
                    {
                        AppendLog("Exporting raw dump data...", 1);
                        try
                        {
                            if (listOfRawDumpOutput != null && listOfRawDumpOutput.Count > 0)
                            {
                                if (needCreatingExcelFile)
                                {
                                    OfficeTools.OpenSpreadDocument(out spreadsheetDocument, saveFileNameExcel, isEditable: true);
                                    spreadSheetData = OfficeTools.AddANewSheet(
                                                            spreadsheetDocument,
                                                            listOfRawDumpOutput[0].GenerateExcelColumnsFormat(),
                                                            sheetOrderCount++,
                                                            DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.RAW],
                                                            out spreadSheet
                                    );
                                }

                                using (StreamWriter swOfRAWDumpExporting = File.CreateText(GenerateSaveFileName(connectionName, saveFolder, beginDT, endDT, DefinitionsAndTypes.OutputTypeSelection.RAW)))
                                {
                                    StringBuilder multipleLinesOfResult = new StringBuilder();

                                    // Each RAW dump gives one text line. It may give several sheet
                                    // rows, all appended when Excel output is on.
                                    for (int i = 0; i < listOfRawDumpOutput.Count; i++)
                                    {
                                        if (token.IsCancellationRequested)
                                        {
                                            break;
                                        }

                                        countOfReadingsExported++;
                                        int currentProgress = countOfReadingsExported * deltaOfProgress / numberOfTotalRecordsToBeExported + baseOfProgress;
                                        if (currentProgress > baseOfProgress)
                                        {
                                            baseOfProgress = currentProgress;
                                            ValueOfExportingDataProgress = baseOfProgress;
                                        }

                                        multipleLinesOfResult.AppendLine(listOfRawDumpOutput[i].GenerateOriginalTextOutputLine());
                                        // The row list is built for every record, even when no
                                        // workbook is being written and the rows are discarded.
                                        var spreadsheetRowContainer = listOfRawDumpOutput[i].GenerateRows();
                                        for (int j = 0; j < spreadsheetRowContainer.Count; j++)
                                        {
                                            if (needCreatingExcelFile)
                                            {
                                                spreadSheetData.Append(spreadsheetRowContainer[j]);
                                            }
                                        }
                                    }

                                    swOfRAWDumpExporting.Write(multipleLinesOfResult.ToString());
                                    AppendLog("Succeeded to export raw dump data.", 2);
                                }
                            }
                        }
                        catch (OutOfMemoryException)
                        {
                            AppendLog("ERROR: Insufficient memory to generate excel spreadsheet.", 1);
                            AppendLog("Please install more RAM or choose a shorter time range of data export.", 1);
                            AppendLog("Failed to export raw dump data.", 2);
                        }
                        catch (Exception)
                        {
                            AppendLog("ERROR: Failed to export raw dump data.", 2);
                        }
                    }

                    OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                    if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC] && !token.IsCancellationRequested)
                    {
                        AppendLog("Exporting natural gas QC data...", 1);
                        try
                        {
                            // Natural Gas QC entries are the records the read loop arranged from
                            // the data and calibration lists, so a measurement can appear both
                            // here and in the data file. This section writes one sheet, with no
                            // paging.
                            if (listOfNaturalGasQC != null && listOfNaturalGasQC.Count > 0)
                            {
                                if (needCreatingExcelFile)
                                {
                                    OfficeTools.OpenSpreadDocument(out spreadsheetDocument, saveFileNameExcel, isEditable: true);
                                    spreadSheetData = OfficeTools.AddANewSheet(
                                                            spreadsheetDocument,
                                                            listOfNaturalGasQC[0].GenerateExcelColumnsFormat(eventStatusFilter, cartridgeSelection),
                                                            sheetOrderCount++,
                                                            DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC],
                                                            out spreadSheet
                                        );
                                }

                                using (StreamWriter swOfNatureGasQCExporting = File.CreateText(GenerateSaveFileName(connectionName, saveFolder, beginDT, endDT, DefinitionsAndTypes.OutputTypeSelection.NatureGasQC)))
                                {
                                    StringBuilder multipleLinesOfResult = new StringBuilder();
                                    multipleLinesOfResult.AppendLine(listOfNaturalGasQC[0].GenerateOriginalTextOutputHeader());
                                    if (needCreatingExcelFile)
                                    {
                                        spreadSheetData.Append(listOfNaturalGasQC[0].GenerateExcelMeasurementRowOfHeader());
                                    }

                                    for (int i = 0; i < listOfNaturalGasQC.Count; i++)
                                    {
                                        if (token.IsCancellationRequested)
                                        {
                                            break;
                                        }

                                        countOfReadingsExported++;
                                        int currentProgress = countOfReadingsExported * deltaOfProgress / numberOfTotalRecordsToBeExported + baseOfProgress;
                                        if (currentProgress > baseOfProgress)
                                        {
                                            baseOfProgress = currentProgress;
                                            ValueOfExportingDataProgress = baseOfProgress;
                                        }

                                        multipleLinesOfResult.AppendLine(listOfNaturalGasQC[i].GenerateOriginalTextOutputLine());
                                        if (needCreatingExcelFile)
                                        {
                                            spreadSheetData.Append(listOfNaturalGasQC[i].GenerateExcelRowOfLine());
                                        }
                                    }

                                    swOfNatureGasQCExporting.Write(multipleLinesOfResult.ToString());
                                    AppendLog("Succeeded to export natural gas QC data.", 2);
                                }
                            }
                        }
                        catch (OutOfMemoryException)
                        {
                            AppendLog("ERROR: Insufficient memory to generate excel spreadsheet.", 1);
                            AppendLog("Please install more RAM or choose a shorter time range of data export.", 1);
                            AppendLog("Failed to export calibration data.", 2);
                        }
                        catch (Exception)
                        {
                            AppendLog("ERROR: Failed to export natural gas QC data.", 2);
                        }
                    }

                    OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                    if (outputTypeSelection[(int)DefinitionsAndTypes.OutputTypeSelection.Sensors] && !token.IsCancellationRequested)
                    {
                        AppendLog("Exporting sensors data...", 1);
                        try
                        {
                            // Paged and buffered like the measurement data, but with the sensors
                            // sheet limit and no gap filling. Each Excel step is also gated by
                            // exportSensorsToExcel, so the sensors text file can be written while
                            // the workbook skips sensors. ButtonExport_Click_Async does not pass
                            // that argument, so the default true applies on that path.
                            if (listOfSensorsOutput != null && listOfSensorsOutput.Count > 0)
                            {
                                using (StreamWriter swOfSensorsExporting = File.CreateText(GenerateSaveFileName(connectionName, saveFolder, beginDT, endDT, DefinitionsAndTypes.OutputTypeSelection.Sensors)))
                                {
                                    int multipleExcelSheetsCount = 1;
                                    int multipleExcelSheetsMaxCount = Utilities.GetTotalPages(listOfSensorsOutput.Count, (int)maxLinesOfSensorsSheetPage);
                                    int multipleExcelSheetsPadding = (int)Math.Round(Math.Log10(multipleExcelSheetsMaxCount) + 0.5);
                                    string excelSheetName = null;
                                    int sensorRowsCountInCurrentSheet = 0;
                                    int sensorRowsCountInDump = 0;

                                    StringBuilder multipleLinesOfResult = new StringBuilder();
                                    multipleLinesOfResult.AppendLine(listOfSensorsOutput[0].GenerateOriginalTextOutputHeader());

                                    bool isNewExcelSheet = true;
                                    for (int i = 0; i < listOfSensorsOutput.Count; i++)
                                    {
                                        if (isNewExcelSheet && needCreatingExcelFile && exportSensorsToExcel)
                                        {
                                            OfficeTools.OpenSpreadDocument(out spreadsheetDocument, saveFileNameExcel, true);

                                            if (multipleExcelSheetsMaxCount > 1)
                                            {
                                                excelSheetName = DefinitionsAndTypes.OutputTypeSelectionName[
                                                    (int)DefinitionsAndTypes.OutputTypeSelection.Sensors] +
                                                    " " + multipleExcelSheetsCount.ToString("D" + multipleExcelSheetsPadding);
                                            }
                                            else
                                            {
                                                excelSheetName = DefinitionsAndTypes.OutputTypeSelectionName[
                                                    (int)DefinitionsAndTypes.OutputTypeSelection.Sensors];
                                            }

                                            spreadSheetData = OfficeTools.AddANewSheet(
                                                        spreadsheetDocument,
                                                        listOfSensorsOutput[0].GenerateExcelColumnsFormat(),
                                                        sheetOrderCount++,
                                                        excelSheetName,
                                                        out spreadSheet
                                            );

                                            spreadSheetData.Append(listOfSensorsOutput[i].GenerateExcelRowOfHeader());
                                            multipleExcelSheetsCount++;
                                            isNewExcelSheet = false;
                                        }

                                        if (token.IsCancellationRequested)
                                        {
                                            break;
                                        }

                                        countOfReadingsExported++;
                                        int currentProgress = countOfReadingsExported * deltaOfProgress / numberOfTotalRecordsToBeExported + baseOfProgress;
                                        if (currentProgress > baseOfProgress)
                                        {
                                            baseOfProgress = currentProgress;
                                            ValueOfExportingDataProgress = baseOfProgress;
                                        }

                                        multipleLinesOfResult.AppendLine(listOfSensorsOutput[i].GenerateOriginalTextOutputLine());
                                        if (needCreatingExcelFile && exportSensorsToExcel)
                                        {
                                            spreadSheetData.Append(listOfSensorsOutput[i].GenerateExcelRowOfLine());
                                        }

                                        sensorRowsCountInCurrentSheet++;
                                        // Same flush rule as the data section: once more than
                                        // bulkRecordsCountOfDumpSensors lines are buffered, they
                                        // are written and the buffer is cleared.
                                        if (sensorRowsCountInCurrentSheet > bulkRecordsCountOfDumpSensors)
                                        {
                                            swOfSensorsExporting.Write(multipleLinesOfResult.ToString());
                                            swOfSensorsExporting.Flush();
                                            multipleLinesOfResult.Clear();
                                            sensorRowsCountInCurrentSheet = 0;
                                            System.GC.Collect();
                                        }

                                        sensorRowsCountInDump++;
                                        // Sheet rollover also requires exportSensorsToExcel.
                                        // Without it, no sensors sheet is ever opened, so none
                                        // needs closing.
                                        if (needCreatingExcelFile && exportSensorsToExcel && sensorRowsCountInDump >= maxLinesOfSensorsSheetPage)
                                        {
                                            isNewExcelSheet = true;
                                            sensorRowsCountInDump = 0;
                                            OfficeTools.CloseAndCleanSpreadsheetDocument(ref spreadsheetDocument);
                                        }
                                    }

                                    swOfSensorsExporting.Write(multipleLinesOfResult.ToString());
                                    AppendLog("Succeeded to export sensors data.", 2);
                                }
                            }
                        }
                        catch (OutOfMemoryException)
                        {
                            AppendLog("ERROR: Insufficient memory to generate excel spreadsheet.", 1);
                            AppendLog("Please install more RAM or choose a shorter time range of data export.", 1);
                            AppendLog("Failed to export sensors data.", 2);
                        }
                        catch (Exception)
                        {
                            AppendLog("ERROR: Failed to export sensors data.", 2);
                        }
                    }
                }
                catch (Exception)
                {
                    // Catches anything thrown outside a section's own handler, such as a failure
                    // in the close calls between sections. No further section runs after that.
                    AppendLog("Failed to export data.", 2);
                }

                // A document still held here, for example one left open when the outer catch ended
                // the sections, is closed before returning.
                if (spreadsheetDocument != null)
                {
                    AppendLog("Generating Microsoft Excel spreadsheet file...", 1);
                    spreadsheetDocument.Close();
                    AppendLog("Succeeded to export data to Microsoft Excel spreadsheet.", 2);
                }
                // The bar is forced to 100 only for an uncancelled run, so a cancelled export
                // leaves it at the last value reached.
                if (!token.IsCancellationRequested)
                {
                    ValueOfExportingDataProgress = MaximumOfExportingDataProgress;
                }
            }

            return countOfReadingsExported;
        }

        /// <summary>
        /// Both getters call GetMaxLinesOfOneExcelSheetPage, each querying installed RAM again, and
        /// keep one of its two outputs.
        /// </summary>
        private uint GetMaxLinesOfMeasurementSheetPage()
        {
            int maxLinesOfMeasurementSheetPage, maxLinesOfSensorsSheetPage;
            GetMaxLinesOfOneExcelSheetPage(out maxLinesOfMeasurementSheetPage, out maxLinesOfSensorsSheetPage);
            return (uint)maxLinesOfMeasurementSheetPage;
        }

        private uint GetMaxLinesOfSensorsSheetPage()
        {
            int maxLinesOfMeasurementSheetPage, maxLinesOfSensorsSheetPage;
            GetMaxLinesOfOneExcelSheetPage(out maxLinesOfMeasurementSheetPage, out maxLinesOfSensorsSheetPage);
            return (uint)maxLinesOfSensorsSheetPage;
        }

        /// <summary>
        /// Chooses rows per sheet from installed RAM, with thresholds in kilobytes: 4194304 KB is 4
        /// × 1024 × 1024. Example: 6 GB is 6291456 KB, which falls in the second band and gives
        /// 200000 measurement rows and 50000 sensor rows per sheet. In every band, sensor sheets
        /// get the smaller limit.
        /// </summary>
        private void GetMaxLinesOfOneExcelSheetPage(out int maxLinesOfMeasurementSheetPage, out int maxLinesOfSensorsSheetPage)
        {
            long totalInstalledRAMInKB = SystemTools.GetTotalInstalledRAMInKB();
            if (totalInstalledRAMInKB < 4194304) // < 4 GB
            {
                maxLinesOfMeasurementSheetPage = 50000;
                maxLinesOfSensorsSheetPage = 10000;
            }
            else if (totalInstalledRAMInKB >= 4194304 && totalInstalledRAMInKB < 8388608) // >= 4 GB && < 8 GB
            {
                maxLinesOfMeasurementSheetPage = 200000;
                maxLinesOfSensorsSheetPage = 50000;
            }
            else if (totalInstalledRAMInKB >= 8388608 && totalInstalledRAMInKB < 16777216) // >= 8 GB && < 16 GB
            {
                maxLinesOfMeasurementSheetPage = 500000;
                maxLinesOfSensorsSheetPage = 200000;
            }
            else
            {
                maxLinesOfMeasurementSheetPage = 1000000;
                maxLinesOfSensorsSheetPage = 500000;
            }
        }

        /// <summary>
        /// Builds connection_begin_To_end.extension from the connection name, the two times as
        /// formatted by SystemTools.LogTime, and the extension table entry for the type. Colons are
        /// replaced with underscores before Path.Combine. A drive letter in saveFolder keeps its
        /// colon, while colons from the times or the name, which Windows does not allow in file
        /// names, are replaced. Every section passes the same inputs except the type, so all files
        /// of one export share a stem.
        /// </summary>
        private string GenerateSaveFileName(string connectionName, string saveFolder, DateTime beginDT, DateTime endDT, DefinitionsAndTypes.OutputTypeSelection outputTypeSelection)
        {
            StringBuilder str = new StringBuilder();
            str.Append(connectionName);
            str.Append("_");
            str.Append(SystemTools.LogTime(beginDT, true));
            str.Append("_To_");
            str.Append(SystemTools.LogTime(endDT, true));
            str.Append(".");
            str.Append(DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)outputTypeSelection]);
            return Path.Combine(saveFolder, str.ToString().Replace(":", "_"));
        }

        /// <summary>
        /// Captions are read from DefinitionsAndTypes.CartridgeSelectionExcelHeader by enum index,
        /// replacing the designer text. Both boxes start checked.
        /// </summary>
        private void InitCartridgeFilterCheckBoxes()
        {
            checkBoxCartridgeA.Checked = true;
            checkBoxCartridgeA.Text = DefinitionsAndTypes.CartridgeSelectionExcelHeader[(int)DefinitionsAndTypes.CartridgeSelection.Cartridge_A];
            checkBoxCartridgeB.Checked = true;
            checkBoxCartridgeB.Text = DefinitionsAndTypes.CartridgeSelectionExcelHeader[(int)DefinitionsAndTypes.CartridgeSelection.Cartridge_B];
        }

        /// <summary>
        /// Captions replace the designer text with EventStatusExcelHeader entries indexed by
        /// EventStatus, so box i and index i in GetEventsStatusFilterSettings name the same status.
        /// All eight boxes start checked.
        /// </summary>
        private void InitEventStatusFilterCheckBoxes()
        {
            checkBoxEventStatus0.Checked = DefaultStatusOfEventStatusFilter;
            checkBoxEventStatus0.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events0];
            checkBoxEventStatus1.Checked = true;
            checkBoxEventStatus1.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events1];
            checkBoxEventStatus2.Checked = true;
            checkBoxEventStatus2.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events2];
            checkBoxEventStatus3.Checked = true;
            checkBoxEventStatus3.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events3];
            checkBoxEventStatus4.Checked = true;
            checkBoxEventStatus4.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events4];
            checkBoxEventStatus5.Checked = true;
            checkBoxEventStatus5.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events5];
            checkBoxEventStatus6.Checked = true;
            checkBoxEventStatus6.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events6];
            checkBoxEventStatus7.Checked = true;
            checkBoxEventStatus7.Text = DefinitionsAndTypes.EventStatusExcelHeader[(int)DefinitionsAndTypes.EventStatus.Events7];
        }

        /// <summary>
        /// Each caption is the type name followed by its extension in brackets. Both come from the
        /// tables GenerateSaveFileName uses, so the box text shows the extension actually written.
        /// All seven types start checked, the workbook included.
        /// </summary>
        private void InitOutputTypeCheckBoxes()
        {
            checkBoxOutputTypeData.Checked = true;
            checkBoxOutputTypeData.Text = DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.Data] + " (." + DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)DefinitionsAndTypes.OutputTypeSelection.Data] + ")";
            checkBoxOutputTypeCalibration.Checked = true;
            checkBoxOutputTypeCalibration.Text = DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration] + " (." + DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)DefinitionsAndTypes.OutputTypeSelection.Calibration] + ")";
            checkBoxOutputTypeRAW.Checked = true;
            checkBoxOutputTypeRAW.Text = DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.RAW] + " (." + DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)DefinitionsAndTypes.OutputTypeSelection.RAW] + ")";
            checkBoxOutputTypeMiscellaneous.Checked = true;
            checkBoxOutputTypeMiscellaneous.Text = DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.Miscellanenous] + " (." + DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)DefinitionsAndTypes.OutputTypeSelection.Miscellanenous] + ")";
            checkBoxOutputTypeSensors.Checked = true;
            checkBoxOutputTypeSensors.Text = DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.Sensors] + " (." + DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)DefinitionsAndTypes.OutputTypeSelection.Sensors] + ")";
            checkBoxOutputTypeNatureGasQC.Checked = true;
            checkBoxOutputTypeNatureGasQC.Text = DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC] + " (." + DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)DefinitionsAndTypes.OutputTypeSelection.NatureGasQC] + ")";
            checkBoxOutputTypeExcelSpreadsheets.Checked = true;
            checkBoxOutputTypeExcelSpreadsheets.Text = DefinitionsAndTypes.OutputTypeSelectionName[(int)DefinitionsAndTypes.OutputTypeSelection.MicrosoftExcel] + " (." + DefinitionsAndTypes.OutputTypeSelectionExtensionFilename[(int)DefinitionsAndTypes.OutputTypeSelection.MicrosoftExcel] + ")";
        }

        /// <summary>
        /// Only the ABS button starts checked. Captions come from AnalyserModelName at each model's
        /// enum index.
        /// </summary>
        private void InitAnalyserModelRadioButtons()
        {
            radioButtonAnalyserModel_ABS.Checked = true;
            radioButtonAnalyserModel_ABS.Text = DefinitionsAndTypes.AnalyserModelName[(int)DefinitionsAndTypes.AnalyserModel.Analyser2537ABS];

            radioButtonAnalyserModel_X.Checked = false;
            radioButtonAnalyserModel_X.Text = DefinitionsAndTypes.AnalyserModelName[(int)DefinitionsAndTypes.AnalyserModel.Analyser2537X];

            radioButtonAnalyserModel_Xi_NG.Checked = false;
            radioButtonAnalyserModel_Xi_NG.Text = DefinitionsAndTypes.AnalyserModelName[(int)DefinitionsAndTypes.AnalyserModel.Analyser2573XiNG];
        }

        /// <summary>
        /// Peak area starts checked, so exports default to the Area header until the user picks the
        /// other button.
        /// </summary>
        private void InitMagnitideHeaderRadioButtons()
        {
            radioButtonMagnitudeHeaderPeakArea.Checked = true;
            radioButtonMagnitudeHeaderPeakArea.Text = DefinitionsAndTypes.MagnitudeHeaderName[(int)DefinitionsAndTypes.MagnitudeHeader.Area];

            radioButtonMagnitudeHeaderMagnitude.Checked = false;
            radioButtonMagnitudeHeaderMagnitude.Text = DefinitionsAndTypes.MagnitudeHeaderName[(int)DefinitionsAndTypes.MagnitudeHeader.Mag];
        }

        /// <summary>
        /// Cancel starts disabled; only SwitchButtons(true) during an export changes that. The
        /// export handler is async void, so it can await the worker without blocking the UI thread.
        /// </summary>
        private void DefineUIEventsHandlers()
        {
            buttonCancel.Enabled = false;

            btnHide.Click += new EventHandler(BtnHide_Click);

            buttonCopyToClipboard.Click += new EventHandler(ButtonCopyToClipboard_Click);
            buttonClearLog.Click += new EventHandler(ButtonClearLog_Click);

            buttonExport.Click += new EventHandler(ButtonExport_Click_Async);
            buttonCancel.Click += new EventHandler(ButtonCancel_Click);

            buttonChooseTargetFolder.Click += new EventHandler(ButtonChooseTargetFolder_Click);

            buttonRefreshConnectionList.Click += new EventHandler(ButtonRefreshConnectionList_Click);

            comboBoxConnectionList.SelectedIndexChanged += new EventHandler(ComboBoxConnectionList_SelectedIndexChanged);
        }

        private void ButtonRefreshConnectionList_Click(object sender, EventArgs e)
        {
            RefreshComboConnectionList();
        }

        /// <summary>
        /// Looks up the time span when the user picks a connection. The lookup is skipped during a
        /// refresh, which performs it once itself.
        /// </summary>
        private void ComboBoxConnectionList_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!isInitConnectionList)
            {
                SetBeginAndEndDatetime();
            }
        }

        /// <summary>
        /// Asks for confirmation, with No as the default button. With a token source present,
        /// Cancel(true) signals the worker; its loops stop at their next token check, and it then
        /// finishes and cleans up on its own. Exceptions thrown by cancellation callbacks are
        /// swallowed. With no token source, TaskPostCleanup just restores the controls.
        /// </summary>
        private void ButtonCancel_Click(object? sender, EventArgs e)
        {
            var answer = MessageBox.Show("Are you sure to cancel current task?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
            if (answer == DialogResult.Yes)
            {
                AppendLog("Trying to cancel the current task...", 2);
                if (TokenSource != null)
                {
                    try
                    {
                        TokenSource.Cancel(true);
                    }
                    catch (Exception)
                    {
                        // no thread found
                    }
                }
                else
                {
                    TaskPostCleanup();
                }
            }
        }

        /// <summary>
        /// Starts an export only when a connection is selected and begin is strictly earlier than
        /// end; equal times are rejected with a log line. Every option is read here on the UI
        /// thread, so changing a control afterwards cannot affect the running export.
        /// </summary>
        private async void ButtonExport_Click_Async(object? sender, EventArgs e)
        {
            if (comboBoxConnectionList.Items.Count > 0 &&
                comboBoxConnectionList.SelectedIndex > -1 &&
                comboBoxConnectionList.SelectedIndex < comboBoxConnectionList.Items.Count)
            {
                if (dateTimePickerBegin.Value < dateTimePickerEnd.Value)
                {
                    await ProcessExportingDataAsync(
                        comboBoxConnectionList.SelectedItem.ToString().Trim(),
                        DBDataConnectionString,
                        textBoxTargetFolder.Text,
                        dateTimePickerBegin.Value, 
                        dateTimePickerEnd.Value,
                        GetEventsStatusFilterSettings(),
                        GetCartridgeSelections(),
                        GetOutputTypeSelections(),
                        GetAnalyserModeSelection(),
                        GetMagnitudeHeaderSelection());
                }
                else
                {
                    AppendLog("Begin datetime must be earlier than end datetime.", 2);
                    dateTimePickerBegin.Focus();
                }
            }
        }

        /// <summary>
        /// The dialog opens at the last chosen folder. Cancelling it keeps both the stored folder
        /// and the text box unchanged.
        /// </summary>
        private void ButtonChooseTargetFolder_Click(object sender, EventArgs e)
        {
            using (FolderBrowserDialog fbd = new FolderBrowserDialog())
            {
                if (!String.IsNullOrWhiteSpace(ExportTargetFolder))
                {
                    fbd.SelectedPath = ExportTargetFolder;
                }
                if (fbd.ShowDialog() == DialogResult.OK)
                {
                    ExportTargetFolder = fbd.SelectedPath;
                    textBoxTargetFolder.Text = ExportTargetFolder;
                }
            }
        }

        /// <summary>
        /// Hides rather than closes, so the form keeps its state and any running export continues.
        /// The designer removes the control box, so this button is how the window is dismissed, and
        /// InitAndShow brings it back.
        /// </summary>
        private void BtnHide_Click(object? sender, EventArgs e)
        {
            Hide();
        }

        private void ButtonClearLog_Click(object sender, EventArgs e)
        {
            ClearLog();
        }

        private void ButtonCopyToClipboard_Click(object sender, EventArgs e)
        {
            // Copies the whole log as plain text, including its time stamps.
            Clipboard.SetData(DataFormats.Text, textBoxTransactionLog.Text);
        }
    }
}
