namespace HgLoggerPlusUtilities.Forms
{
    partial class FormExportData
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.btnHide = new System.Windows.Forms.Button();
            this.textBoxTransactionLog = new System.Windows.Forms.TextBox();
            this.buttonClearLog = new System.Windows.Forms.Button();
            this.buttonCopyToClipboard = new System.Windows.Forms.Button();
            this.groupBoxTransactionLog = new System.Windows.Forms.GroupBox();
            this.labelEnd = new System.Windows.Forms.Label();
            this.labelBegin = new System.Windows.Forms.Label();
            this.dateTimePickerBegin = new System.Windows.Forms.DateTimePicker();
            this.dateTimePickerEnd = new System.Windows.Forms.DateTimePicker();
            this.groupBoxExportData = new System.Windows.Forms.GroupBox();
            this.groupBoxOptions = new System.Windows.Forms.GroupBox();
            this.groupBoxMagnitudeHeader = new System.Windows.Forms.GroupBox();
            this.radioButtonMagnitudeHeaderMagnitude = new System.Windows.Forms.RadioButton();
            this.radioButtonMagnitudeHeaderPeakArea = new System.Windows.Forms.RadioButton();
            this.checkBoxOutputTypeExcelSpreadsheets = new System.Windows.Forms.CheckBox();
            this.groupBoxChooseAnalyserModel = new System.Windows.Forms.GroupBox();
            this.radioButtonAnalyserModel_X = new System.Windows.Forms.RadioButton();
            this.radioButtonAnalyserModel_ABS = new System.Windows.Forms.RadioButton();
            this.radioButtonAnalyserModel_Xi_NG = new System.Windows.Forms.RadioButton();
            this.labelChooseMagnitudeHeader = new System.Windows.Forms.Label();
            this.labelChooseAnalyserModel = new System.Windows.Forms.Label();
            this.groupBoxOutputType = new System.Windows.Forms.GroupBox();
            this.checkBoxOutputTypeNatureGasQC = new System.Windows.Forms.CheckBox();
            this.checkBoxOutputTypeSensors = new System.Windows.Forms.CheckBox();
            this.checkBoxOutputTypeMiscellaneous = new System.Windows.Forms.CheckBox();
            this.checkBoxOutputTypeRAW = new System.Windows.Forms.CheckBox();
            this.checkBoxOutputTypeCalibration = new System.Windows.Forms.CheckBox();
            this.checkBoxOutputTypeData = new System.Windows.Forms.CheckBox();
            this.labelChooseOutputType = new System.Windows.Forms.Label();
            this.groupCartridgeSelection = new System.Windows.Forms.GroupBox();
            this.checkBoxCartridgeB = new System.Windows.Forms.CheckBox();
            this.checkBoxCartridgeA = new System.Windows.Forms.CheckBox();
            this.labelChooseCartridge = new System.Windows.Forms.Label();
            this.buttonRefreshConnectionList = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonExport = new System.Windows.Forms.Button();
            this.groupBoxProgress = new System.Windows.Forms.GroupBox();
            this.labelExportingDataProgress = new System.Windows.Forms.Label();
            this.progressBarExportingData = new System.Windows.Forms.ProgressBar();
            this.labelExportingData = new System.Windows.Forms.Label();
            this.buttonChooseTargetFolder = new System.Windows.Forms.Button();
            this.textBoxTargetFolder = new System.Windows.Forms.TextBox();
            this.labelChooseTargetFolder = new System.Windows.Forms.Label();
            this.groupBoxEventStatusFilter = new System.Windows.Forms.GroupBox();
            this.checkBoxEventStatus0 = new System.Windows.Forms.CheckBox();
            this.checkBoxEventStatus7 = new System.Windows.Forms.CheckBox();
            this.checkBoxEventStatus6 = new System.Windows.Forms.CheckBox();
            this.checkBoxEventStatus5 = new System.Windows.Forms.CheckBox();
            this.checkBoxEventStatus4 = new System.Windows.Forms.CheckBox();
            this.checkBoxEventStatus3 = new System.Windows.Forms.CheckBox();
            this.checkBoxEventStatus2 = new System.Windows.Forms.CheckBox();
            this.checkBoxEventStatus1 = new System.Windows.Forms.CheckBox();
            this.labelChooseEventStatusFilter = new System.Windows.Forms.Label();
            this.labelChooseDatetimeRange = new System.Windows.Forms.Label();
            this.labelChooseConnection = new System.Windows.Forms.Label();
            this.comboBoxConnectionList = new System.Windows.Forms.ComboBox();
            this.labelRecommendation = new System.Windows.Forms.Label();
            this.groupBoxTransactionLog.SuspendLayout();
            this.groupBoxExportData.SuspendLayout();
            this.groupBoxOptions.SuspendLayout();
            this.groupBoxMagnitudeHeader.SuspendLayout();
            this.groupBoxChooseAnalyserModel.SuspendLayout();
            this.groupBoxOutputType.SuspendLayout();
            this.groupCartridgeSelection.SuspendLayout();
            this.groupBoxProgress.SuspendLayout();
            this.groupBoxEventStatusFilter.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnHide
            // 
            this.btnHide.Location = new System.Drawing.Point(871, 613);
            this.btnHide.Name = "btnHide";
            this.btnHide.Size = new System.Drawing.Size(87, 27);
            this.btnHide.TabIndex = 0;
            this.btnHide.Text = "Hide";
            this.btnHide.UseVisualStyleBackColor = true;
            // 
            // textBoxTransactionLog
            // 
            this.textBoxTransactionLog.Location = new System.Drawing.Point(7, 22);
            this.textBoxTransactionLog.Multiline = true;
            this.textBoxTransactionLog.Name = "textBoxTransactionLog";
            this.textBoxTransactionLog.ReadOnly = true;
            this.textBoxTransactionLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBoxTransactionLog.Size = new System.Drawing.Size(328, 566);
            this.textBoxTransactionLog.TabIndex = 3;
            // 
            // buttonClearLog
            // 
            this.buttonClearLog.Location = new System.Drawing.Point(251, 613);
            this.buttonClearLog.Name = "buttonClearLog";
            this.buttonClearLog.Size = new System.Drawing.Size(96, 27);
            this.buttonClearLog.TabIndex = 9;
            this.buttonClearLog.Text = "Clear Log";
            this.buttonClearLog.UseVisualStyleBackColor = true;
            // 
            // buttonCopyToClipboard
            // 
            this.buttonCopyToClipboard.Location = new System.Drawing.Point(12, 613);
            this.buttonCopyToClipboard.Name = "buttonCopyToClipboard";
            this.buttonCopyToClipboard.Size = new System.Drawing.Size(156, 27);
            this.buttonCopyToClipboard.TabIndex = 8;
            this.buttonCopyToClipboard.Text = "Copy to Clipboard";
            this.buttonCopyToClipboard.UseVisualStyleBackColor = true;
            // 
            // groupBoxTransactionLog
            // 
            this.groupBoxTransactionLog.Controls.Add(this.textBoxTransactionLog);
            this.groupBoxTransactionLog.Location = new System.Drawing.Point(12, 12);
            this.groupBoxTransactionLog.Name = "groupBoxTransactionLog";
            this.groupBoxTransactionLog.Size = new System.Drawing.Size(350, 594);
            this.groupBoxTransactionLog.TabIndex = 7;
            this.groupBoxTransactionLog.TabStop = false;
            this.groupBoxTransactionLog.Text = "Transaction log";
            // 
            // labelEnd
            // 
            this.labelEnd.AutoSize = true;
            this.labelEnd.Location = new System.Drawing.Point(384, 60);
            this.labelEnd.Name = "labelEnd";
            this.labelEnd.Size = new System.Drawing.Size(22, 15);
            this.labelEnd.TabIndex = 13;
            this.labelEnd.Text = "To:";
            // 
            // labelBegin
            // 
            this.labelBegin.AutoSize = true;
            this.labelBegin.Location = new System.Drawing.Point(169, 60);
            this.labelBegin.Name = "labelBegin";
            this.labelBegin.Size = new System.Drawing.Size(38, 15);
            this.labelBegin.TabIndex = 12;
            this.labelBegin.Text = "From:";
            // 
            // dateTimePickerBegin
            // 
            this.dateTimePickerBegin.CustomFormat = "yyyy-MM-dd HH:mm:ss";
            this.dateTimePickerBegin.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dateTimePickerBegin.Location = new System.Drawing.Point(211, 56);
            this.dateTimePickerBegin.Name = "dateTimePickerBegin";
            this.dateTimePickerBegin.Size = new System.Drawing.Size(155, 23);
            this.dateTimePickerBegin.TabIndex = 10;
            // 
            // dateTimePickerEnd
            // 
            this.dateTimePickerEnd.CustomFormat = "yyyy-MM-dd HH:mm:ss";
            this.dateTimePickerEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dateTimePickerEnd.Location = new System.Drawing.Point(410, 56);
            this.dateTimePickerEnd.Name = "dateTimePickerEnd";
            this.dateTimePickerEnd.Size = new System.Drawing.Size(155, 23);
            this.dateTimePickerEnd.TabIndex = 11;
            // 
            // groupBoxExportData
            // 
            this.groupBoxExportData.Controls.Add(this.groupBoxOptions);
            this.groupBoxExportData.Controls.Add(this.labelRecommendation);
            this.groupBoxExportData.Location = new System.Drawing.Point(377, 12);
            this.groupBoxExportData.Name = "groupBoxExportData";
            this.groupBoxExportData.Size = new System.Drawing.Size(619, 594);
            this.groupBoxExportData.TabIndex = 14;
            this.groupBoxExportData.TabStop = false;
            this.groupBoxExportData.Text = "Export Data";
            // 
            // groupBoxOptions
            // 
            this.groupBoxOptions.Controls.Add(this.groupBoxMagnitudeHeader);
            this.groupBoxOptions.Controls.Add(this.checkBoxOutputTypeExcelSpreadsheets);
            this.groupBoxOptions.Controls.Add(this.groupBoxChooseAnalyserModel);
            this.groupBoxOptions.Controls.Add(this.labelChooseMagnitudeHeader);
            this.groupBoxOptions.Controls.Add(this.labelChooseAnalyserModel);
            this.groupBoxOptions.Controls.Add(this.groupBoxOutputType);
            this.groupBoxOptions.Controls.Add(this.labelChooseOutputType);
            this.groupBoxOptions.Controls.Add(this.groupCartridgeSelection);
            this.groupBoxOptions.Controls.Add(this.labelChooseCartridge);
            this.groupBoxOptions.Controls.Add(this.buttonRefreshConnectionList);
            this.groupBoxOptions.Controls.Add(this.buttonCancel);
            this.groupBoxOptions.Controls.Add(this.buttonExport);
            this.groupBoxOptions.Controls.Add(this.groupBoxProgress);
            this.groupBoxOptions.Controls.Add(this.buttonChooseTargetFolder);
            this.groupBoxOptions.Controls.Add(this.textBoxTargetFolder);
            this.groupBoxOptions.Controls.Add(this.labelChooseTargetFolder);
            this.groupBoxOptions.Controls.Add(this.groupBoxEventStatusFilter);
            this.groupBoxOptions.Controls.Add(this.labelChooseEventStatusFilter);
            this.groupBoxOptions.Controls.Add(this.labelChooseDatetimeRange);
            this.groupBoxOptions.Controls.Add(this.labelEnd);
            this.groupBoxOptions.Controls.Add(this.labelChooseConnection);
            this.groupBoxOptions.Controls.Add(this.labelBegin);
            this.groupBoxOptions.Controls.Add(this.dateTimePickerBegin);
            this.groupBoxOptions.Controls.Add(this.comboBoxConnectionList);
            this.groupBoxOptions.Controls.Add(this.dateTimePickerEnd);
            this.groupBoxOptions.Location = new System.Drawing.Point(8, 52);
            this.groupBoxOptions.Name = "groupBoxOptions";
            this.groupBoxOptions.Size = new System.Drawing.Size(605, 536);
            this.groupBoxOptions.TabIndex = 9;
            this.groupBoxOptions.TabStop = false;
            // 
            // groupBoxMagnitudeHeader
            // 
            this.groupBoxMagnitudeHeader.Controls.Add(this.radioButtonMagnitudeHeaderMagnitude);
            this.groupBoxMagnitudeHeader.Controls.Add(this.radioButtonMagnitudeHeaderPeakArea);
            this.groupBoxMagnitudeHeader.Location = new System.Drawing.Point(170, 403);
            this.groupBoxMagnitudeHeader.Name = "groupBoxMagnitudeHeader";
            this.groupBoxMagnitudeHeader.Size = new System.Drawing.Size(420, 38);
            this.groupBoxMagnitudeHeader.TabIndex = 31;
            this.groupBoxMagnitudeHeader.TabStop = false;
            // 
            // radioButtonMagnitudeHeaderMagnitude
            // 
            this.radioButtonMagnitudeHeaderMagnitude.AutoSize = true;
            this.radioButtonMagnitudeHeaderMagnitude.Location = new System.Drawing.Point(162, 12);
            this.radioButtonMagnitudeHeaderMagnitude.Name = "radioButtonMagnitudeHeaderMagnitude";
            this.radioButtonMagnitudeHeaderMagnitude.Size = new System.Drawing.Size(83, 19);
            this.radioButtonMagnitudeHeaderMagnitude.TabIndex = 1;
            this.radioButtonMagnitudeHeaderMagnitude.TabStop = true;
            this.radioButtonMagnitudeHeaderMagnitude.Text = "magnitude";
            this.radioButtonMagnitudeHeaderMagnitude.UseVisualStyleBackColor = true;
            // 
            // radioButtonMagnitudeHeaderPeakArea
            // 
            this.radioButtonMagnitudeHeaderPeakArea.AutoSize = true;
            this.radioButtonMagnitudeHeaderPeakArea.Location = new System.Drawing.Point(16, 13);
            this.radioButtonMagnitudeHeaderPeakArea.Name = "radioButtonMagnitudeHeaderPeakArea";
            this.radioButtonMagnitudeHeaderPeakArea.Size = new System.Drawing.Size(72, 19);
            this.radioButtonMagnitudeHeaderPeakArea.TabIndex = 0;
            this.radioButtonMagnitudeHeaderPeakArea.TabStop = true;
            this.radioButtonMagnitudeHeaderPeakArea.Text = "peakarea";
            this.radioButtonMagnitudeHeaderPeakArea.UseVisualStyleBackColor = true;
            // 
            // checkBoxOutputTypeExcelSpreadsheets
            // 
            this.checkBoxOutputTypeExcelSpreadsheets.AutoSize = true;
            this.checkBoxOutputTypeExcelSpreadsheets.Location = new System.Drawing.Point(186, 344);
            this.checkBoxOutputTypeExcelSpreadsheets.Name = "checkBoxOutputTypeExcelSpreadsheets";
            this.checkBoxOutputTypeExcelSpreadsheets.Size = new System.Drawing.Size(213, 19);
            this.checkBoxOutputTypeExcelSpreadsheets.TabIndex = 12;
            this.checkBoxOutputTypeExcelSpreadsheets.Text = "Microsoft Excel Spreadsheets (.xlsx)";
            this.checkBoxOutputTypeExcelSpreadsheets.UseVisualStyleBackColor = true;
            // 
            // groupBoxChooseAnalyserModel
            // 
            this.groupBoxChooseAnalyserModel.Controls.Add(this.radioButtonAnalyserModel_Xi_NG);
            this.groupBoxChooseAnalyserModel.Controls.Add(this.radioButtonAnalyserModel_X);
            this.groupBoxChooseAnalyserModel.Controls.Add(this.radioButtonAnalyserModel_ABS);
            this.groupBoxChooseAnalyserModel.Location = new System.Drawing.Point(170, 362);
            this.groupBoxChooseAnalyserModel.Name = "groupBoxChooseAnalyserModel";
            this.groupBoxChooseAnalyserModel.Size = new System.Drawing.Size(420, 38);
            this.groupBoxChooseAnalyserModel.TabIndex = 29;
            this.groupBoxChooseAnalyserModel.TabStop = false;
            // 
            // radioButtonAnalyserModel_X
            // 
            this.radioButtonAnalyserModel_X.AutoSize = true;
            this.radioButtonAnalyserModel_X.Location = new System.Drawing.Point(162, 12);
            this.radioButtonAnalyserModel_X.Name = "radioButtonAnalyserModel_X";
            this.radioButtonAnalyserModel_X.Size = new System.Drawing.Size(56, 19);
            this.radioButtonAnalyserModel_X.TabIndex = 1;
            this.radioButtonAnalyserModel_X.TabStop = true;
            this.radioButtonAnalyserModel_X.Text = "2537X";
            this.radioButtonAnalyserModel_X.UseVisualStyleBackColor = true;
            // 
            // radioButtonAnalyserModel_ABS
            // 
            this.radioButtonAnalyserModel_ABS.AutoSize = true;
            this.radioButtonAnalyserModel_ABS.Location = new System.Drawing.Point(16, 13);
            this.radioButtonAnalyserModel_ABS.Name = "radioButtonAnalyserModel_ABS";
            this.radioButtonAnalyserModel_ABS.Size = new System.Drawing.Size(70, 19);
            this.radioButtonAnalyserModel_ABS.TabIndex = 0;
            this.radioButtonAnalyserModel_ABS.TabStop = true;
            this.radioButtonAnalyserModel_ABS.Text = "2537ABS";
            this.radioButtonAnalyserModel_ABS.UseVisualStyleBackColor = true;
            // 
            // radioButtonAnalyserModel_Xi_NG
            // 
            this.radioButtonAnalyserModel_Xi_NG.AutoSize = true;
            this.radioButtonAnalyserModel_Xi_NG.Location = new System.Drawing.Point(311, 12);
            this.radioButtonAnalyserModel_Xi_NG.Name = "radioButtonAnalyserModel_Xi_NG";
            this.radioButtonAnalyserModel_Xi_NG.Size = new System.Drawing.Size(79, 19);
            this.radioButtonAnalyserModel_Xi_NG.TabIndex = 2;
            this.radioButtonAnalyserModel_Xi_NG.TabStop = true;
            this.radioButtonAnalyserModel_Xi_NG.Text = "2537Xi NG";
            this.radioButtonAnalyserModel_Xi_NG.UseVisualStyleBackColor = true;
            // 
            // labelChooseMagnitudeHeader
            // 
            this.labelChooseMagnitudeHeader.Location = new System.Drawing.Point(16, 417);
            this.labelChooseMagnitudeHeader.Name = "labelChooseMagnitudeHeader";
            this.labelChooseMagnitudeHeader.Size = new System.Drawing.Size(164, 20);
            this.labelChooseMagnitudeHeader.TabIndex = 30;
            this.labelChooseMagnitudeHeader.Text = "Choose Magnitude Header:";
            // 
            // labelChooseAnalyserModel
            // 
            this.labelChooseAnalyserModel.Location = new System.Drawing.Point(16, 376);
            this.labelChooseAnalyserModel.Name = "labelChooseAnalyserModel";
            this.labelChooseAnalyserModel.Size = new System.Drawing.Size(138, 20);
            this.labelChooseAnalyserModel.TabIndex = 28;
            this.labelChooseAnalyserModel.Text = "Choose Analyser Model:";
            // 
            // groupBoxOutputType
            // 
            this.groupBoxOutputType.Controls.Add(this.checkBoxOutputTypeNatureGasQC);
            this.groupBoxOutputType.Controls.Add(this.checkBoxOutputTypeSensors);
            this.groupBoxOutputType.Controls.Add(this.checkBoxOutputTypeMiscellaneous);
            this.groupBoxOutputType.Controls.Add(this.checkBoxOutputTypeRAW);
            this.groupBoxOutputType.Controls.Add(this.checkBoxOutputTypeCalibration);
            this.groupBoxOutputType.Controls.Add(this.checkBoxOutputTypeData);
            this.groupBoxOutputType.Location = new System.Drawing.Point(170, 264);
            this.groupBoxOutputType.Name = "groupBoxOutputType";
            this.groupBoxOutputType.Size = new System.Drawing.Size(420, 73);
            this.groupBoxOutputType.TabIndex = 27;
            this.groupBoxOutputType.TabStop = false;
            // 
            // checkBoxOutputTypeNatureGasQC
            // 
            this.checkBoxOutputTypeNatureGasQC.AutoSize = true;
            this.checkBoxOutputTypeNatureGasQC.Location = new System.Drawing.Point(250, 45);
            this.checkBoxOutputTypeNatureGasQC.Name = "checkBoxOutputTypeNatureGasQC";
            this.checkBoxOutputTypeNatureGasQC.Size = new System.Drawing.Size(159, 19);
            this.checkBoxOutputTypeNatureGasQC.TabIndex = 14;
            this.checkBoxOutputTypeNatureGasQC.Text = "Natural Gas QC (.ngasqc)";
            this.checkBoxOutputTypeNatureGasQC.UseVisualStyleBackColor = true;
            // 
            // checkBoxOutputTypeSensors
            // 
            this.checkBoxOutputTypeSensors.AutoSize = true;
            this.checkBoxOutputTypeSensors.Location = new System.Drawing.Point(248, 20);
            this.checkBoxOutputTypeSensors.Name = "checkBoxOutputTypeSensors";
            this.checkBoxOutputTypeSensors.Size = new System.Drawing.Size(119, 19);
            this.checkBoxOutputTypeSensors.TabIndex = 13;
            this.checkBoxOutputTypeSensors.Text = "Sensors (.sensors)";
            this.checkBoxOutputTypeSensors.UseVisualStyleBackColor = true;
            // 
            // checkBoxOutputTypeMiscellaneous
            // 
            this.checkBoxOutputTypeMiscellaneous.AutoSize = true;
            this.checkBoxOutputTypeMiscellaneous.Location = new System.Drawing.Point(16, 45);
            this.checkBoxOutputTypeMiscellaneous.Name = "checkBoxOutputTypeMiscellaneous";
            this.checkBoxOutputTypeMiscellaneous.Size = new System.Drawing.Size(137, 19);
            this.checkBoxOutputTypeMiscellaneous.TabIndex = 11;
            this.checkBoxOutputTypeMiscellaneous.Text = "Miscellaneous (.msc)";
            this.checkBoxOutputTypeMiscellaneous.UseVisualStyleBackColor = true;
            // 
            // checkBoxOutputTypeRAW
            // 
            this.checkBoxOutputTypeRAW.AutoSize = true;
            this.checkBoxOutputTypeRAW.Location = new System.Drawing.Point(161, 45);
            this.checkBoxOutputTypeRAW.Name = "checkBoxOutputTypeRAW";
            this.checkBoxOutputTypeRAW.Size = new System.Drawing.Size(84, 19);
            this.checkBoxOutputTypeRAW.TabIndex = 10;
            this.checkBoxOutputTypeRAW.Text = "RAW (.raw)";
            this.checkBoxOutputTypeRAW.UseVisualStyleBackColor = true;
            // 
            // checkBoxOutputTypeCalibration
            // 
            this.checkBoxOutputTypeCalibration.AutoSize = true;
            this.checkBoxOutputTypeCalibration.Location = new System.Drawing.Point(123, 20);
            this.checkBoxOutputTypeCalibration.Name = "checkBoxOutputTypeCalibration";
            this.checkBoxOutputTypeCalibration.Size = new System.Drawing.Size(113, 19);
            this.checkBoxOutputTypeCalibration.TabIndex = 9;
            this.checkBoxOutputTypeCalibration.Text = "Calibration (.cal)";
            this.checkBoxOutputTypeCalibration.UseVisualStyleBackColor = true;
            // 
            // checkBoxOutputTypeData
            // 
            this.checkBoxOutputTypeData.AutoSize = true;
            this.checkBoxOutputTypeData.Location = new System.Drawing.Point(16, 20);
            this.checkBoxOutputTypeData.Name = "checkBoxOutputTypeData";
            this.checkBoxOutputTypeData.Size = new System.Drawing.Size(81, 19);
            this.checkBoxOutputTypeData.TabIndex = 8;
            this.checkBoxOutputTypeData.Text = "Data (.dat)";
            this.checkBoxOutputTypeData.UseVisualStyleBackColor = true;
            // 
            // labelChooseOutputType
            // 
            this.labelChooseOutputType.Location = new System.Drawing.Point(16, 276);
            this.labelChooseOutputType.Name = "labelChooseOutputType";
            this.labelChooseOutputType.Size = new System.Drawing.Size(138, 20);
            this.labelChooseOutputType.TabIndex = 26;
            this.labelChooseOutputType.Text = "Choose Output Type:";
            // 
            // groupCartridgeSelection
            // 
            this.groupCartridgeSelection.Controls.Add(this.checkBoxCartridgeB);
            this.groupCartridgeSelection.Controls.Add(this.checkBoxCartridgeA);
            this.groupCartridgeSelection.Location = new System.Drawing.Point(170, 84);
            this.groupCartridgeSelection.Name = "groupCartridgeSelection";
            this.groupCartridgeSelection.Size = new System.Drawing.Size(420, 38);
            this.groupCartridgeSelection.TabIndex = 25;
            this.groupCartridgeSelection.TabStop = false;
            // 
            // checkBoxCartridgeB
            // 
            this.checkBoxCartridgeB.AutoSize = true;
            this.checkBoxCartridgeB.Location = new System.Drawing.Point(162, 14);
            this.checkBoxCartridgeB.Name = "checkBoxCartridgeB";
            this.checkBoxCartridgeB.Size = new System.Drawing.Size(85, 19);
            this.checkBoxCartridgeB.TabIndex = 25;
            this.checkBoxCartridgeB.Text = "Cartridge B";
            this.checkBoxCartridgeB.UseVisualStyleBackColor = true;
            // 
            // checkBoxCartridgeA
            // 
            this.checkBoxCartridgeA.AutoSize = true;
            this.checkBoxCartridgeA.Location = new System.Drawing.Point(18, 14);
            this.checkBoxCartridgeA.Name = "checkBoxCartridgeA";
            this.checkBoxCartridgeA.Size = new System.Drawing.Size(86, 19);
            this.checkBoxCartridgeA.TabIndex = 24;
            this.checkBoxCartridgeA.Text = "Cartridge A";
            this.checkBoxCartridgeA.UseVisualStyleBackColor = true;
            // 
            // labelChooseCartridge
            // 
            this.labelChooseCartridge.Location = new System.Drawing.Point(16, 97);
            this.labelChooseCartridge.Name = "labelChooseCartridge";
            this.labelChooseCartridge.Size = new System.Drawing.Size(147, 20);
            this.labelChooseCartridge.TabIndex = 23;
            this.labelChooseCartridge.Text = "Choose Cartridge Filter:";
            // 
            // buttonRefreshConnectionList
            // 
            this.buttonRefreshConnectionList.Image = global::HgLoggerPlusUtilities.Properties.Resources.refresh_16;
            this.buttonRefreshConnectionList.Location = new System.Drawing.Point(368, 19);
            this.buttonRefreshConnectionList.Name = "buttonRefreshConnectionList";
            this.buttonRefreshConnectionList.Size = new System.Drawing.Size(93, 23);
            this.buttonRefreshConnectionList.TabIndex = 22;
            this.buttonRefreshConnectionList.Text = "Refresh";
            this.buttonRefreshConnectionList.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.buttonRefreshConnectionList.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.buttonRefreshConnectionList.UseVisualStyleBackColor = true;
            // 
            // buttonCancel
            // 
            this.buttonCancel.Location = new System.Drawing.Point(486, 500);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(87, 27);
            this.buttonCancel.TabIndex = 21;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            // 
            // buttonExport
            // 
            this.buttonExport.Location = new System.Drawing.Point(387, 500);
            this.buttonExport.Name = "buttonExport";
            this.buttonExport.Size = new System.Drawing.Size(87, 27);
            this.buttonExport.TabIndex = 20;
            this.buttonExport.Text = "Export";
            this.buttonExport.UseVisualStyleBackColor = true;
            // 
            // groupBoxProgress
            // 
            this.groupBoxProgress.Controls.Add(this.labelExportingDataProgress);
            this.groupBoxProgress.Controls.Add(this.progressBarExportingData);
            this.groupBoxProgress.Controls.Add(this.labelExportingData);
            this.groupBoxProgress.Location = new System.Drawing.Point(19, 441);
            this.groupBoxProgress.Name = "groupBoxProgress";
            this.groupBoxProgress.Size = new System.Drawing.Size(571, 55);
            this.groupBoxProgress.TabIndex = 19;
            this.groupBoxProgress.TabStop = false;
            // 
            // labelExportingDataProgress
            // 
            this.labelExportingDataProgress.Location = new System.Drawing.Point(153, 14);
            this.labelExportingDataProgress.Name = "labelExportingDataProgress";
            this.labelExportingDataProgress.Size = new System.Drawing.Size(401, 15);
            this.labelExportingDataProgress.TabIndex = 25;
            this.labelExportingDataProgress.Text = "0 %";
            this.labelExportingDataProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // progressBarExportingData
            // 
            this.progressBarExportingData.Location = new System.Drawing.Point(153, 32);
            this.progressBarExportingData.Name = "progressBarExportingData";
            this.progressBarExportingData.Size = new System.Drawing.Size(401, 15);
            this.progressBarExportingData.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.progressBarExportingData.TabIndex = 16;
            // 
            // labelExportingData
            // 
            this.labelExportingData.AutoSize = true;
            this.labelExportingData.Location = new System.Drawing.Point(32, 32);
            this.labelExportingData.Name = "labelExportingData";
            this.labelExportingData.Size = new System.Drawing.Size(88, 15);
            this.labelExportingData.TabIndex = 15;
            this.labelExportingData.Text = "Exporting Data:";
            // 
            // buttonChooseTargetFolder
            // 
            this.buttonChooseTargetFolder.Location = new System.Drawing.Point(544, 235);
            this.buttonChooseTargetFolder.Name = "buttonChooseTargetFolder";
            this.buttonChooseTargetFolder.Size = new System.Drawing.Size(29, 23);
            this.buttonChooseTargetFolder.TabIndex = 18;
            this.buttonChooseTargetFolder.Text = "...";
            this.buttonChooseTargetFolder.UseVisualStyleBackColor = true;
            // 
            // textBoxTargetFolder
            // 
            this.textBoxTargetFolder.Location = new System.Drawing.Point(170, 235);
            this.textBoxTargetFolder.Name = "textBoxTargetFolder";
            this.textBoxTargetFolder.ReadOnly = true;
            this.textBoxTargetFolder.Size = new System.Drawing.Size(367, 23);
            this.textBoxTargetFolder.TabIndex = 17;
            // 
            // labelChooseTargetFolder
            // 
            this.labelChooseTargetFolder.Location = new System.Drawing.Point(16, 238);
            this.labelChooseTargetFolder.Name = "labelChooseTargetFolder";
            this.labelChooseTargetFolder.Size = new System.Drawing.Size(138, 20);
            this.labelChooseTargetFolder.TabIndex = 16;
            this.labelChooseTargetFolder.Text = "Choose Target Folder:";
            // 
            // groupBoxEventStatusFilter
            // 
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus0);
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus7);
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus6);
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus5);
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus4);
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus3);
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus2);
            this.groupBoxEventStatusFilter.Controls.Add(this.checkBoxEventStatus1);
            this.groupBoxEventStatusFilter.Location = new System.Drawing.Point(170, 124);
            this.groupBoxEventStatusFilter.Name = "groupBoxEventStatusFilter";
            this.groupBoxEventStatusFilter.Size = new System.Drawing.Size(420, 100);
            this.groupBoxEventStatusFilter.TabIndex = 15;
            this.groupBoxEventStatusFilter.TabStop = false;
            // 
            // checkBoxEventStatus0
            // 
            this.checkBoxEventStatus0.AutoSize = true;
            this.checkBoxEventStatus0.Location = new System.Drawing.Point(16, 19);
            this.checkBoxEventStatus0.Name = "checkBoxEventStatus0";
            this.checkBoxEventStatus0.Size = new System.Drawing.Size(128, 19);
            this.checkBoxEventStatus0.TabIndex = 7;
            this.checkBoxEventStatus0.Text = "No events detected";
            this.checkBoxEventStatus0.UseVisualStyleBackColor = true;
            // 
            // checkBoxEventStatus7
            // 
            this.checkBoxEventStatus7.AutoSize = true;
            this.checkBoxEventStatus7.Location = new System.Drawing.Point(162, 69);
            this.checkBoxEventStatus7.Name = "checkBoxEventStatus7";
            this.checkBoxEventStatus7.Size = new System.Drawing.Size(108, 19);
            this.checkBoxEventStatus7.TabIndex = 6;
            this.checkBoxEventStatus7.Text = "Event 1, 2 and 3";
            this.checkBoxEventStatus7.UseVisualStyleBackColor = true;
            // 
            // checkBoxEventStatus6
            // 
            this.checkBoxEventStatus6.AutoSize = true;
            this.checkBoxEventStatus6.Location = new System.Drawing.Point(16, 69);
            this.checkBoxEventStatus6.Name = "checkBoxEventStatus6";
            this.checkBoxEventStatus6.Size = new System.Drawing.Size(76, 19);
            this.checkBoxEventStatus6.TabIndex = 5;
            this.checkBoxEventStatus6.Text = "Event 2, 3";
            this.checkBoxEventStatus6.UseVisualStyleBackColor = true;
            // 
            // checkBoxEventStatus5
            // 
            this.checkBoxEventStatus5.AutoSize = true;
            this.checkBoxEventStatus5.Location = new System.Drawing.Point(313, 44);
            this.checkBoxEventStatus5.Name = "checkBoxEventStatus5";
            this.checkBoxEventStatus5.Size = new System.Drawing.Size(76, 19);
            this.checkBoxEventStatus5.TabIndex = 4;
            this.checkBoxEventStatus5.Text = "Event 1, 3";
            this.checkBoxEventStatus5.UseVisualStyleBackColor = true;
            // 
            // checkBoxEventStatus4
            // 
            this.checkBoxEventStatus4.AutoSize = true;
            this.checkBoxEventStatus4.Location = new System.Drawing.Point(162, 44);
            this.checkBoxEventStatus4.Name = "checkBoxEventStatus4";
            this.checkBoxEventStatus4.Size = new System.Drawing.Size(64, 19);
            this.checkBoxEventStatus4.TabIndex = 3;
            this.checkBoxEventStatus4.Text = "Event 3";
            this.checkBoxEventStatus4.UseVisualStyleBackColor = true;
            // 
            // checkBoxEventStatus3
            // 
            this.checkBoxEventStatus3.AutoSize = true;
            this.checkBoxEventStatus3.Location = new System.Drawing.Point(16, 44);
            this.checkBoxEventStatus3.Name = "checkBoxEventStatus3";
            this.checkBoxEventStatus3.Size = new System.Drawing.Size(76, 19);
            this.checkBoxEventStatus3.TabIndex = 2;
            this.checkBoxEventStatus3.Text = "Event 1, 2";
            this.checkBoxEventStatus3.UseVisualStyleBackColor = true;
            // 
            // checkBoxEventStatus2
            // 
            this.checkBoxEventStatus2.AutoSize = true;
            this.checkBoxEventStatus2.Location = new System.Drawing.Point(313, 19);
            this.checkBoxEventStatus2.Name = "checkBoxEventStatus2";
            this.checkBoxEventStatus2.Size = new System.Drawing.Size(64, 19);
            this.checkBoxEventStatus2.TabIndex = 1;
            this.checkBoxEventStatus2.Text = "Event 2";
            this.checkBoxEventStatus2.UseVisualStyleBackColor = true;
            // 
            // checkBoxEventStatus1
            // 
            this.checkBoxEventStatus1.AutoSize = true;
            this.checkBoxEventStatus1.Location = new System.Drawing.Point(162, 19);
            this.checkBoxEventStatus1.Name = "checkBoxEventStatus1";
            this.checkBoxEventStatus1.Size = new System.Drawing.Size(64, 19);
            this.checkBoxEventStatus1.TabIndex = 0;
            this.checkBoxEventStatus1.Text = "Event 1";
            this.checkBoxEventStatus1.UseVisualStyleBackColor = true;
            // 
            // labelChooseEventStatusFilter
            // 
            this.labelChooseEventStatusFilter.Location = new System.Drawing.Point(16, 131);
            this.labelChooseEventStatusFilter.Name = "labelChooseEventStatusFilter";
            this.labelChooseEventStatusFilter.Size = new System.Drawing.Size(147, 20);
            this.labelChooseEventStatusFilter.TabIndex = 14;
            this.labelChooseEventStatusFilter.Text = "Choose Event Status Filter:";
            // 
            // labelChooseDatetimeRange
            // 
            this.labelChooseDatetimeRange.Location = new System.Drawing.Point(16, 60);
            this.labelChooseDatetimeRange.Name = "labelChooseDatetimeRange";
            this.labelChooseDatetimeRange.Size = new System.Drawing.Size(147, 20);
            this.labelChooseDatetimeRange.TabIndex = 2;
            this.labelChooseDatetimeRange.Text = "Choose Datetime Range:";
            // 
            // labelChooseConnection
            // 
            this.labelChooseConnection.Location = new System.Drawing.Point(16, 22);
            this.labelChooseConnection.Name = "labelChooseConnection";
            this.labelChooseConnection.Size = new System.Drawing.Size(125, 20);
            this.labelChooseConnection.TabIndex = 1;
            this.labelChooseConnection.Text = "Choose a Connection:";
            // 
            // comboBoxConnectionList
            // 
            this.comboBoxConnectionList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxConnectionList.FormattingEnabled = true;
            this.comboBoxConnectionList.Location = new System.Drawing.Point(172, 19);
            this.comboBoxConnectionList.Name = "comboBoxConnectionList";
            this.comboBoxConnectionList.Size = new System.Drawing.Size(190, 23);
            this.comboBoxConnectionList.TabIndex = 0;
            // 
            // labelRecommendation
            // 
            this.labelRecommendation.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labelRecommendation.Location = new System.Drawing.Point(11, 22);
            this.labelRecommendation.Name = "labelRecommendation";
            this.labelRecommendation.Size = new System.Drawing.Size(602, 26);
            this.labelRecommendation.TabIndex = 8;
            this.labelRecommendation.Text = "It is highly recommended that pause ALL connections before exporting data";
            this.labelRecommendation.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // FormExportData
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1008, 652);
            this.ControlBox = false;
            this.Controls.Add(this.groupBoxExportData);
            this.Controls.Add(this.buttonClearLog);
            this.Controls.Add(this.buttonCopyToClipboard);
            this.Controls.Add(this.groupBoxTransactionLog);
            this.Controls.Add(this.btnHide);
            this.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "FormExportData";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Export Data";
            this.groupBoxTransactionLog.ResumeLayout(false);
            this.groupBoxTransactionLog.PerformLayout();
            this.groupBoxExportData.ResumeLayout(false);
            this.groupBoxOptions.ResumeLayout(false);
            this.groupBoxOptions.PerformLayout();
            this.groupBoxMagnitudeHeader.ResumeLayout(false);
            this.groupBoxMagnitudeHeader.PerformLayout();
            this.groupBoxChooseAnalyserModel.ResumeLayout(false);
            this.groupBoxChooseAnalyserModel.PerformLayout();
            this.groupBoxOutputType.ResumeLayout(false);
            this.groupBoxOutputType.PerformLayout();
            this.groupCartridgeSelection.ResumeLayout(false);
            this.groupCartridgeSelection.PerformLayout();
            this.groupBoxProgress.ResumeLayout(false);
            this.groupBoxProgress.PerformLayout();
            this.groupBoxEventStatusFilter.ResumeLayout(false);
            this.groupBoxEventStatusFilter.PerformLayout();
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Button btnHide;
        private System.Windows.Forms.TextBox textBoxTransactionLog;
        private System.Windows.Forms.Button buttonClearLog;
        private System.Windows.Forms.Button buttonCopyToClipboard;
        private System.Windows.Forms.GroupBox groupBoxTransactionLog;
        private System.Windows.Forms.Label labelEnd;
        private System.Windows.Forms.Label labelBegin;
        private System.Windows.Forms.DateTimePicker dateTimePickerBegin;
        private System.Windows.Forms.DateTimePicker dateTimePickerEnd;
        private System.Windows.Forms.GroupBox groupBoxExportData;
        private System.Windows.Forms.Label labelRecommendation;
        private System.Windows.Forms.GroupBox groupBoxOptions;
        private System.Windows.Forms.Label labelChooseDatetimeRange;
        private System.Windows.Forms.Label labelChooseConnection;
        private System.Windows.Forms.ComboBox comboBoxConnectionList;
        private System.Windows.Forms.Label labelChooseEventStatusFilter;
        private System.Windows.Forms.GroupBox groupBoxEventStatusFilter;
        private System.Windows.Forms.Button buttonChooseTargetFolder;
        private System.Windows.Forms.TextBox textBoxTargetFolder;
        private System.Windows.Forms.Label labelChooseTargetFolder;
        private System.Windows.Forms.CheckBox checkBoxEventStatus7;
        private System.Windows.Forms.CheckBox checkBoxEventStatus6;
        private System.Windows.Forms.CheckBox checkBoxEventStatus5;
        private System.Windows.Forms.CheckBox checkBoxEventStatus4;
        private System.Windows.Forms.CheckBox checkBoxEventStatus3;
        private System.Windows.Forms.CheckBox checkBoxEventStatus2;
        private System.Windows.Forms.GroupBox groupBoxProgress;
        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.Button buttonExport;
        private System.Windows.Forms.ProgressBar progressBarExportingData;
        private System.Windows.Forms.Label labelExportingData;
        private System.Windows.Forms.Button buttonRefreshConnectionList;
        private System.Windows.Forms.Label labelChooseCartridge;
        private System.Windows.Forms.Label labelExportingDataProgress;
        private System.Windows.Forms.GroupBox groupCartridgeSelection;
        private System.Windows.Forms.CheckBox checkBoxCartridgeA;
        private System.Windows.Forms.CheckBox checkBoxCartridgeB;
        private System.Windows.Forms.Label labelChooseOutputType;
        private System.Windows.Forms.GroupBox groupBoxOutputType;
        private System.Windows.Forms.CheckBox checkBoxOutputTypeExcelSpreadsheets;
        private System.Windows.Forms.CheckBox checkBoxOutputTypeMiscellaneous;
        private System.Windows.Forms.CheckBox checkBoxOutputTypeRAW;
        private System.Windows.Forms.CheckBox checkBoxOutputTypeCalibration;
        private System.Windows.Forms.CheckBox checkBoxOutputTypeData;
        private System.Windows.Forms.CheckBox checkBoxEventStatus0;
        private System.Windows.Forms.CheckBox checkBoxEventStatus1;
        private System.Windows.Forms.CheckBox checkBoxOutputTypeSensors;
        private System.Windows.Forms.GroupBox groupBoxChooseAnalyserModel;
        private System.Windows.Forms.Label labelChooseAnalyserModel;
        private System.Windows.Forms.RadioButton radioButtonAnalyserModel_X;
        private System.Windows.Forms.RadioButton radioButtonAnalyserModel_ABS;
        private System.Windows.Forms.RadioButton radioButtonAnalyserModel_Xi_NG;
        private System.Windows.Forms.GroupBox groupBoxMagnitudeHeader;
        private System.Windows.Forms.RadioButton radioButtonMagnitudeHeaderMagnitude;
        private System.Windows.Forms.RadioButton radioButtonMagnitudeHeaderPeakArea;
        private System.Windows.Forms.Label labelChooseMagnitudeHeader;
        private System.Windows.Forms.CheckBox checkBoxOutputTypeNatureGasQC;
    }
}
