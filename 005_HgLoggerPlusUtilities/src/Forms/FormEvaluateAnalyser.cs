/*
 * Lets the user pick recording data files, parses them, gathers measurement and calibration
 * readings, and hands them to an evaluator that writes its output beside the chosen files.
 * Clicking Evaluate opens a multi-select file dialog, takes the export folder from the first
 * file's directory, and creates a cancellation source in TaskPreInit. It then awaits
 * ProcessFilesAsync and disposes the source in TaskPostCleanup. The TokenSource field is the
 * shared state: non-null means a run is active, and IsATaskRunning, the Cancel button and the
 * button enabling all depend on it. Progress climbs to 90% while files are parsed and reaches 100%
 * only when evaluation succeeds.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using WelmeTia.Utilities;

namespace HgLoggerPlusUtilities.Forms
{
    public class FormEvaluateAnalyser : Form
    {
        /// <summary>
        /// Null while idle; set by TaskPreInit and cleared by TaskPostCleanup, so its presence
        /// marks a running evaluation.
        /// </summary>
        private CancellationTokenSource TokenSource = null;

        private System.ComponentModel.IContainer components = null;
        private Button buttonClearLog;
        private Button buttonCopyToClipboard;
        private GroupBox groupBoxTransactionLog;
        private TextBox textBoxTransactionLog;
        private GroupBox groupBoxAnalyserEvaluate;
        private Button buttonCancel;
        private Button buttonHide;
        private TextBox textBoxAnalyserSerialNumber;
        private Label labelAnalyserSerialNumber;
        private GroupBox groupBoxChooseFiles;
        private GroupBox groupBox1;
        private Button buttonEvaluateAnalyser;
        private GroupBox groupBox2;
        private Label labelProcessingProgress;
        private ProgressBar progressBarProcessingFiles;
        private Label labelEvaluatingAnalyser;
        private Label labelDaysLimit;

        /// <summary>
        /// InitAndShow checks this so that reopening the form during a run does not reset the
        /// folder or wipe the serial number being shown.
        /// </summary>
        public bool IsATaskRunning { get { return TokenSource != null; } }

        /// <summary>
        /// Written by InitAndShow and again by the Evaluate click, which always replaces it with
        /// the first selected file's directory.
        /// </summary>
        private string ExportTargetFolder = "";
        private readonly string daysLimitInformation = "Please choose up to 6 days of transmission line file";
        /// <summary>
        /// Used both as the progress bar maximum and as the value shown once evaluation succeeds.
        /// </summary>
        private readonly int MaximumOfProcessingProgress = 100;

        /// <summary>
        /// InitializeComponent must run first, because the two later calls touch controls it
        /// creates.
        /// </summary>
        public FormEvaluateAnalyser()
        {
            InitializeComponent();
            PreUIInit();
            DefineUIEventsHandlers();
        }

        private void PreUIInit()
        {
            // Replaces the designer's placeholder label text. The serial box is read-only because
            // it is filled only from parsed files.
            Text = SystemTools.GenerateMainFormTitleBase(false);
            labelDaysLimit.Text = daysLimitInformation;
            textBoxAnalyserSerialNumber.ReadOnly = true;
        }

        /// <summary>
        /// A null or blank folder keeps the previous value. While a task runs, the form is only
        /// shown again and no state is reset.
        /// </summary>
        public void InitAndShow(string exportDataFolder)
        {
            if (!IsATaskRunning)
            {
                if (!string.IsNullOrWhiteSpace(exportDataFolder))
                {
                    ExportTargetFolder = exportDataFolder.Trim();
                }
                textBoxAnalyserSerialNumber.Clear();
            }
            Show();
            BringToFront();
        }

        private void ClearLog()
        {
            textBoxTransactionLog.Clear();
        }

        private void TaskPreInit()
        {
            // Must precede SwitchButtons so Cancel is never enabled without a source to cancel.
            TokenSource = new CancellationTokenSource();
            SwitchButtons(true);
        }

        private void TaskPostCleanup()
        {
            SwitchButtons(false);
            // The null-conditional lets this run when no source exists, as the Cancel handler does
            // when TokenSource is already null.
            TokenSource?.Dispose();
            TokenSource = null;
        }

        /// <summary>
        /// Passing true disables Evaluate and enables Cancel, so a second run cannot start while
        /// one is active; false reverses both.
        /// </summary>
        private void SwitchButtons(bool startTask)
        {
            WinFormsUITools.SwitchButtonEnable(buttonEvaluateAnalyser, !startTask);
            WinFormsUITools.SwitchButtonEnable(buttonCancel, startTask);
        }

        private void AppendLog(string log, int countOfCRLF)
        {
            // countOfCRLF is passed straight to WinFormsUITools; every call in this form passes 2.
            WinFormsUITools.AppendTextBoxWithTimeStamp(textBoxTransactionLog, log, countOfCRLF);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the layout only; click handlers are attached later in DefineUIEventsHandlers.
        /// </summary>
        private void InitializeComponent()
        {
            this.buttonClearLog = new Button();
            this.buttonCopyToClipboard = new Button();
            this.groupBoxTransactionLog = new GroupBox();
            this.textBoxTransactionLog = new TextBox();
            this.groupBoxAnalyserEvaluate = new GroupBox();
            this.groupBox1 = new GroupBox();
            this.labelDaysLimit = new Label();
            this.buttonEvaluateAnalyser = new Button();
            this.groupBox2 = new GroupBox();
            this.labelProcessingProgress = new Label();
            this.progressBarProcessingFiles = new ProgressBar();
            this.labelEvaluatingAnalyser = new Label();
            this.buttonCancel = new Button();
            this.groupBoxChooseFiles = new GroupBox();
            this.labelAnalyserSerialNumber = new Label();
            this.textBoxAnalyserSerialNumber = new TextBox();
            this.buttonHide = new Button();
            this.groupBoxTransactionLog.SuspendLayout();
            this.groupBoxAnalyserEvaluate.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBoxChooseFiles.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonClearLog
            // 
            this.buttonClearLog.Location = new System.Drawing.Point(251, 298);
            this.buttonClearLog.Name = "buttonClearLog";
            this.buttonClearLog.Size = new System.Drawing.Size(96, 27);
            this.buttonClearLog.TabIndex = 12;
            this.buttonClearLog.Text = "Clear Log";
            this.buttonClearLog.UseVisualStyleBackColor = true;
            // 
            // buttonCopyToClipboard
            // 
            this.buttonCopyToClipboard.Location = new System.Drawing.Point(12, 298);
            this.buttonCopyToClipboard.Name = "buttonCopyToClipboard";
            this.buttonCopyToClipboard.Size = new System.Drawing.Size(156, 27);
            this.buttonCopyToClipboard.TabIndex = 11;
            this.buttonCopyToClipboard.Text = "Copy to Clipboard";
            this.buttonCopyToClipboard.UseVisualStyleBackColor = true;
            // 
            // groupBoxTransactionLog
            // 
            this.groupBoxTransactionLog.Controls.Add(this.textBoxTransactionLog);
            this.groupBoxTransactionLog.Location = new System.Drawing.Point(12, 12);
            this.groupBoxTransactionLog.Name = "groupBoxTransactionLog";
            this.groupBoxTransactionLog.Size = new System.Drawing.Size(350, 274);
            this.groupBoxTransactionLog.TabIndex = 10;
            this.groupBoxTransactionLog.TabStop = false;
            this.groupBoxTransactionLog.Text = "Transaction log";
            // 
            // textBoxTransactionLog
            // 
            this.textBoxTransactionLog.Location = new System.Drawing.Point(7, 22);
            this.textBoxTransactionLog.Multiline = true;
            this.textBoxTransactionLog.Name = "textBoxTransactionLog";
            this.textBoxTransactionLog.ReadOnly = true;
            this.textBoxTransactionLog.ScrollBars = ScrollBars.Vertical;
            this.textBoxTransactionLog.Size = new System.Drawing.Size(328, 239);
            this.textBoxTransactionLog.TabIndex = 3;
            // 
            // groupBoxAnalyserEvaluate
            // 
            this.groupBoxAnalyserEvaluate.Controls.Add(this.groupBox1);
            this.groupBoxAnalyserEvaluate.Controls.Add(this.groupBoxChooseFiles);
            this.groupBoxAnalyserEvaluate.Location = new System.Drawing.Point(380, 12);
            this.groupBoxAnalyserEvaluate.Name = "groupBoxAnalyserEvaluate";
            this.groupBoxAnalyserEvaluate.Size = new System.Drawing.Size(619, 274);
            this.groupBoxAnalyserEvaluate.TabIndex = 15;
            this.groupBoxAnalyserEvaluate.TabStop = false;
            this.groupBoxAnalyserEvaluate.Text = "Evaluate Analyser";
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.labelDaysLimit);
            this.groupBox1.Controls.Add(this.buttonEvaluateAnalyser);
            this.groupBox1.Controls.Add(this.groupBox2);
            this.groupBox1.Controls.Add(this.buttonCancel);
            this.groupBox1.Location = new System.Drawing.Point(22, 91);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(580, 170);
            this.groupBox1.TabIndex = 13;
            this.groupBox1.TabStop = false;
            // 
            // labelDaysLimit
            // 
            this.labelDaysLimit.AutoSize = true;
            this.labelDaysLimit.Location = new System.Drawing.Point(156, 31);
            this.labelDaysLimit.Name = "labelDaysLimit";
            this.labelDaysLimit.Size = new System.Drawing.Size(233, 15);
            this.labelDaysLimit.TabIndex = 9;
            this.labelDaysLimit.Text = "Please choose up to XX recording data files";
            // 
            // buttonEvaluateAnalyser
            // 
            this.buttonEvaluateAnalyser.Location = new System.Drawing.Point(15, 25);
            this.buttonEvaluateAnalyser.Name = "buttonEvaluateAnalyser";
            this.buttonEvaluateAnalyser.Size = new System.Drawing.Size(116, 27);
            this.buttonEvaluateAnalyser.TabIndex = 8;
            this.buttonEvaluateAnalyser.Text = "Evaluate Analyser";
            this.buttonEvaluateAnalyser.UseVisualStyleBackColor = true;
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.labelProcessingProgress);
            this.groupBox2.Controls.Add(this.progressBarProcessingFiles);
            this.groupBox2.Controls.Add(this.labelEvaluatingAnalyser);
            this.groupBox2.Location = new System.Drawing.Point(15, 58);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(543, 62);
            this.groupBox2.TabIndex = 4;
            this.groupBox2.TabStop = false;
            // 
            // labelProcessingProgress
            // 
            this.labelProcessingProgress.Location = new System.Drawing.Point(141, 17);
            this.labelProcessingProgress.Name = "labelProcessingProgress";
            this.labelProcessingProgress.Size = new System.Drawing.Size(382, 15);
            this.labelProcessingProgress.TabIndex = 7;
            this.labelProcessingProgress.Text = "0%";
            this.labelProcessingProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // progressBarProcessingFiles
            // 
            this.progressBarProcessingFiles.Location = new System.Drawing.Point(141, 35);
            this.progressBarProcessingFiles.Name = "progressBarProcessingFiles";
            this.progressBarProcessingFiles.Size = new System.Drawing.Size(382, 15);
            this.progressBarProcessingFiles.Style = ProgressBarStyle.Continuous;
            this.progressBarProcessingFiles.TabIndex = 2;
            // 
            // labelEvaluatingAnalyser
            // 
            this.labelEvaluatingAnalyser.AutoSize = true;
            this.labelEvaluatingAnalyser.Location = new System.Drawing.Point(9, 35);
            this.labelEvaluatingAnalyser.Name = "labelEvaluatingAnalyser";
            this.labelEvaluatingAnalyser.Size = new System.Drawing.Size(113, 15);
            this.labelEvaluatingAnalyser.TabIndex = 0;
            this.labelEvaluatingAnalyser.Text = "Evaluating Analyser:";
            // 
            // buttonCancel
            // 
            this.buttonCancel.Location = new System.Drawing.Point(471, 130);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(87, 27);
            this.buttonCancel.TabIndex = 7;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            // 
            // groupBoxChooseFiles
            // 
            this.groupBoxChooseFiles.Controls.Add(this.labelAnalyserSerialNumber);
            this.groupBoxChooseFiles.Controls.Add(this.textBoxAnalyserSerialNumber);
            this.groupBoxChooseFiles.Location = new System.Drawing.Point(22, 23);
            this.groupBoxChooseFiles.Name = "groupBoxChooseFiles";
            this.groupBoxChooseFiles.Size = new System.Drawing.Size(580, 57);
            this.groupBoxChooseFiles.TabIndex = 12;
            this.groupBoxChooseFiles.TabStop = false;
            // 
            // labelAnalyserSerialNumber
            // 
            this.labelAnalyserSerialNumber.Location = new System.Drawing.Point(12, 23);
            this.labelAnalyserSerialNumber.Name = "labelAnalyserSerialNumber";
            this.labelAnalyserSerialNumber.Size = new System.Drawing.Size(137, 18);
            this.labelAnalyserSerialNumber.TabIndex = 9;
            this.labelAnalyserSerialNumber.Text = "Analyser Serial Number:";
            this.labelAnalyserSerialNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // textBoxAnalyserSerialNumber
            // 
            this.textBoxAnalyserSerialNumber.Location = new System.Drawing.Point(155, 20);
            this.textBoxAnalyserSerialNumber.Name = "textBoxAnalyserSerialNumber";
            this.textBoxAnalyserSerialNumber.Size = new System.Drawing.Size(170, 23);
            this.textBoxAnalyserSerialNumber.TabIndex = 10;
            // 
            // buttonHide
            // 
            this.buttonHide.Location = new System.Drawing.Point(873, 298);
            this.buttonHide.Name = "buttonHide";
            this.buttonHide.Size = new System.Drawing.Size(87, 27);
            this.buttonHide.TabIndex = 16;
            this.buttonHide.Text = "Exit";
            this.buttonHide.UseVisualStyleBackColor = true;
            // 
            // FormEvaluateAnalyser
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1013, 338);
            this.ControlBox = false;
            this.Controls.Add(this.buttonHide);
            this.Controls.Add(this.groupBoxAnalyserEvaluate);
            this.Controls.Add(this.buttonClearLog);
            this.Controls.Add(this.buttonCopyToClipboard);
            this.Controls.Add(this.groupBoxTransactionLog);
            this.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.Name = "FormEvaluateAnalyser";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Evaluate Analyser";
            this.groupBoxTransactionLog.ResumeLayout(false);
            this.groupBoxTransactionLog.PerformLayout();
            this.groupBoxAnalyserEvaluate.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBoxChooseFiles.ResumeLayout(false);
            this.groupBoxChooseFiles.PerformLayout();
            this.ResumeLayout(false);
        }

        private int _ValueOfProcessingFilesProgress = 0;
        /// <summary>
        /// Each assignment updates both the percentage label and the progress bar. The value is not
        /// clamped here.
        /// </summary>
        protected int ValueOfProcessingFilesProgress
        {
            get => _ValueOfProcessingFilesProgress;
            set
            {
                _ValueOfProcessingFilesProgress = value;
                WinFormsUITools.ChangeLabelText(labelProcessingProgress, $"{_ValueOfProcessingFilesProgress}%");
                WinFormsUITools.UpdateProgressBar(progressBarProcessingFiles, value, MaximumOfProcessingProgress);
            }
        }

        /// <summary>
        /// Returns true only when the evaluator reports success. Every early exit (no files, no
        /// serial number, too little data, cancellation, or a rejected argument) logs a reason and
        /// returns false.
        /// </summary>
        private async Task<bool> ProcessFilesAsync(IList<string> filenames, string outputFolder, CancellationToken token)
        {
            bool s = false;
            string serialNumber = null;

            AppendLog($"Start parsing data file...", 2);
            ValueOfProcessingFilesProgress = 0;

            int filesProcessed = 0;
            int validFilesCount = 0;

            List<RecordMeasurement> calibrationReadings = new List<RecordMeasurement>();
            List<RecordMeasurement> measurementData = new List<RecordMeasurement>();

            if (filenames != null && filenames.Count > 0)
            {
                foreach (string filename in filenames)
                {
                    if (!token.IsCancellationRequested)
                    {
                        // A fresh parser is created for each file, so no parsed state carries over
                        // between files.
                        FileParser fp = new FileParser("");
                        // Files that fail to parse, or whose type is WrongFormat or Sensors, are
                        // logged and skipped but still count toward progress.
                        if (fp.Parse(filename) && fp.CurrentFileType != DefinitionsAndTypes.RecordFileType.WrongFormat &&
                                fp.CurrentFileType != DefinitionsAndTypes.RecordFileType.Sensors)
                        {
                            // The first serial number found wins; serial numbers in later files
                            // are not compared with it.
                            if (serialNumber == null && fp.SerialNumber != null)
                            {
                                serialNumber = fp.SerialNumber;
                                WinFormsUITools.ChangeTextBox(textBoxAnalyserSerialNumber, serialNumber);
                            }

                            foreach (var r in fp.Records)
                            {
                                if (r is RecordMeasurement rm)
                                {
                                    // The calibration test comes first, so a record that matches
                                    // both tests lands only in the calibration list.
                                    if (rm.IsCalibrationReadingForEvaluation)
                                    {
                                        calibrationReadings.Add(rm);
                                    }
                                    else if (rm.IsMeasurementData)
                                    {
                                        measurementData.Add(rm);
                                    }
                                }
                                else
                                {
                                    // ignore
                                }
                            }

                            validFilesCount++;
                        }
                        else
                        {
                            AppendLog($"{filename} is not a valid data file.", 2);
                        }

                        filesProcessed++;
                        // Parsing fills 0 to 90 percent by integer division; with 3 files the bar
                        // shows 30, 60 and then 90.
                        ValueOfProcessingFilesProgress = (filesProcessed * 90) / filenames.Count;
                    }
                    else
                    {
                        // Cancellation is checked only between files, so a file that is already
                        // being parsed finishes first.
                        AppendLog("The current process has been cancelled.", 2);
                        break;
                    }
                }

                if (!string.IsNullOrWhiteSpace(serialNumber))
                {
                    WinFormsUITools.ChangeTextBox(textBoxAnalyserSerialNumber, serialNumber);

                    // At least two readings of each kind are needed; a single measurement or a
                    // single calibration reading ends the run as not enough data.
                    if (measurementData.Count > 1 && calibrationReadings.Count > 1)
                    {
                        if (!token.IsCancellationRequested)
                        {
                            try
                            {
                                AnaylserEvaluator evaluator = new AnaylserEvaluator(measurementData, calibrationReadings);

                                // If the constructor or this call throws ArgumentException, s
                                // stays false and the failure branch below logs it.
                                s = await evaluator.GenerateEvaluationAsync(outputFolder, token);
                            }
                            catch (ArgumentException ex)
                            {
                                // The evaluator refuses an instrument time held twice; the run
                                // ends as a failure, reported below.
                                AppendLog(ex.Message, 2);
                            }

                            if (s)
                            {
                                AppendLog($"Succeeded to generate evaluation data for analyser {serialNumber}.", 2);
                                // Only success moves the bar from 90 to 100; on failure it stays
                                // where parsing left it.
                                ValueOfProcessingFilesProgress = MaximumOfProcessingProgress;
                            }
                            else
                            {
                                AppendLog($"Failed to generate evaluation data for analyser {serialNumber}.", 2);
                            }
                        }
                        else
                        {
                            AppendLog("The current process has been cancelled.", 2);
                        }
                    }
                    else
                    {
                        AppendLog("No enough data to evaluate analyser. The current process has been terminated.", 2);
                    }
                }
                else
                {
                    AppendLog("Couldn't find analyser serial number. The current process has been terminated.", 2);
                }
            }
            else
            {
                AppendLog("No data file has been chosen.", 2);
            }

            return s;
        }

        private void DefineUIEventsHandlers()
        {
            // Cancel starts disabled and is enabled only by SwitchButtons(true) at the start of a
            // run.
            buttonCancel.Enabled = false;

            buttonCopyToClipboard.Click += ButtonCopyToClipboard_Click;
            buttonClearLog.Click += ButtonClearLog_Click;
            buttonCancel.Click += ButtonCancel_Click;
            buttonHide.Click += ButtonHide_Click;
            buttonEvaluateAnalyser.Click += ButtonEvaluateAnalyser_Click;
        }

        /// <summary>
        /// An async void event handler: the await below keeps the UI responsive, and the file
        /// dialog itself is modal.
        /// </summary>
        private async void ButtonEvaluateAnalyser_Click(object sender, EventArgs e)
        {
            // open file dialog
            using OpenFileDialog openDialog = new OpenFileDialog
            {
                Multiselect = true,
                Title = daysLimitInformation
            };

            if (openDialog.ShowDialog() == DialogResult.OK)
            {
                var filenames = openDialog.FileNames;
                if (filenames.Length != 0)
                {
                    // The output folder is the directory of the first selected file, which
                    // overrides any folder given to InitAndShow.
                    ExportTargetFolder = System.IO.Path.GetDirectoryName(filenames[0]);
                    TaskPreInit();
                    await ProcessFilesAsync(filenames, ExportTargetFolder, TokenSource.Token);
                    // Runs after the awaited processing ends, whether it succeeded, failed or was
                    // cancelled, re-enabling Evaluate and releasing the token source.
                    TaskPostCleanup();
                }
            }
        }

        private void ButtonHide_Click(object sender, EventArgs e)
        {
            // Hides rather than closes, so InitAndShow can show the same instance again. The form
            // has no control box, so this button is the only way out.
            Hide();
        }

        /// <summary>
        /// The confirmation dialog defaults to No, so pressing Enter does not cancel by accident.
        /// </summary>
        private void ButtonCancel_Click(object sender, EventArgs e)
        {
            // confirm to cancel
            DialogResult dr = MessageBox.Show("Are you sure to cancel current task?",
                    "", MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);

            if (dr == DialogResult.Yes)
            {
                AppendLog("Trying to cancel the current task...", 2);
                if (TokenSource != null)
                {
                    try
                    {
                        // Cancel(true) raises the first callback exception immediately; any
                        // exception is swallowed and the run finishes through its own token
                        // checks.
                        TokenSource.Cancel(true);
                    }
                    catch (Exception)
                    {
                    }
                }
                else
                {
                    // With no active source, this only resets the buttons to their idle state.
                    TaskPostCleanup();
                }
            }
        }

        private void ButtonClearLog_Click(object sender, EventArgs e)
        {
            ClearLog();
        }

        private void ButtonCopyToClipboard_Click(object sender, EventArgs e)
        {
            // Copies the whole log as plain text, replacing any current clipboard content.
            Clipboard.SetData(DataFormats.Text, textBoxTransactionLog.Text);
        }
    }
}
