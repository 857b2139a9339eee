namespace HgLoggerPlusUtilities
{
	partial class FormDatabaseMaintenance
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			buttonHide = new System.Windows.Forms.Button();
			groupBoxDatabaseMaintenance = new System.Windows.Forms.GroupBox();
			groupBoxCurrentDevice = new System.Windows.Forms.GroupBox();
			labelCurrentDeviceName = new System.Windows.Forms.Label();
			labelDeviceNameTitle = new System.Windows.Forms.Label();
			groupBoxImportData = new System.Windows.Forms.GroupBox();
			buttonImportData = new System.Windows.Forms.Button();
			groupBox2 = new System.Windows.Forms.GroupBox();
			labelImportingDataProgress = new System.Windows.Forms.Label();
			labelProcessingFilesProgress = new System.Windows.Forms.Label();
			buttonCancel = new System.Windows.Forms.Button();
			progressBarImportingData = new System.Windows.Forms.ProgressBar();
			progressBarProcessingFiles = new System.Windows.Forms.ProgressBar();
			labelImportingData = new System.Windows.Forms.Label();
			labelProcessingFiles = new System.Windows.Forms.Label();
			groupBoxPurgeData = new System.Windows.Forms.GroupBox();
			buttonPurgeSensorsData = new System.Windows.Forms.Button();
			buttonPurgeMeasurements = new System.Windows.Forms.Button();
			buttonPurgeUnreachableData = new System.Windows.Forms.Button();
			buttonPurgeTransmissionLine = new System.Windows.Forms.Button();
			groupBox1 = new System.Windows.Forms.GroupBox();
			textBoxTransactionLog = new System.Windows.Forms.TextBox();
			buttonCopyToClipboard = new System.Windows.Forms.Button();
			buttonClearLog = new System.Windows.Forms.Button();
			labelRecommendation = new System.Windows.Forms.Label();
			groupBoxDatabaseMaintenance.SuspendLayout();
			groupBoxCurrentDevice.SuspendLayout();
			groupBoxImportData.SuspendLayout();
			groupBox2.SuspendLayout();
			groupBoxPurgeData.SuspendLayout();
			groupBox1.SuspendLayout();
			SuspendLayout();
			// 
			// buttonHide
			// 
			buttonHide.Location = new System.Drawing.Point(797, 440);
			buttonHide.Name = "buttonHide";
			buttonHide.Size = new System.Drawing.Size(87, 27);
			buttonHide.TabIndex = 0;
			buttonHide.Text = "Hide";
			buttonHide.UseVisualStyleBackColor = true;
			// 
			// groupBoxDatabaseMaintenance
			// 
			groupBoxDatabaseMaintenance.Controls.Add(labelRecommendation);
			groupBoxDatabaseMaintenance.Controls.Add(groupBoxCurrentDevice);
			groupBoxDatabaseMaintenance.Controls.Add(groupBoxImportData);
			groupBoxDatabaseMaintenance.Controls.Add(groupBoxPurgeData);
			groupBoxDatabaseMaintenance.Location = new System.Drawing.Point(370, 14);
			groupBoxDatabaseMaintenance.Name = "groupBoxDatabaseMaintenance";
			groupBoxDatabaseMaintenance.Size = new System.Drawing.Size(572, 420);
			groupBoxDatabaseMaintenance.TabIndex = 1;
			groupBoxDatabaseMaintenance.TabStop = false;
			groupBoxDatabaseMaintenance.Text = "Database Maintenance";
			// 
			// groupBoxCurrentDevice
			// 
			groupBoxCurrentDevice.Controls.Add(labelCurrentDeviceName);
			groupBoxCurrentDevice.Controls.Add(labelDeviceNameTitle);
			groupBoxCurrentDevice.Location = new System.Drawing.Point(12, 51);
			groupBoxCurrentDevice.Name = "groupBoxCurrentDevice";
			groupBoxCurrentDevice.Size = new System.Drawing.Size(544, 50);
			groupBoxCurrentDevice.TabIndex = 6;
			groupBoxCurrentDevice.TabStop = false;
			// 
			// labelCurrentDeviceName
			// 
			labelCurrentDeviceName.Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
			labelCurrentDeviceName.Location = new System.Drawing.Point(162, 21);
			labelCurrentDeviceName.Name = "labelCurrentDeviceName";
			labelCurrentDeviceName.Size = new System.Drawing.Size(197, 18);
			labelCurrentDeviceName.TabIndex = 1;
			labelCurrentDeviceName.Text = "Current Device Name";
			labelCurrentDeviceName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// labelDeviceNameTitle
			// 
			labelDeviceNameTitle.Location = new System.Drawing.Point(14, 21);
			labelDeviceNameTitle.Name = "labelDeviceNameTitle";
			labelDeviceNameTitle.Size = new System.Drawing.Size(105, 18);
			labelDeviceNameTitle.TabIndex = 0;
			labelDeviceNameTitle.Text = "Current Device:";
			labelDeviceNameTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// groupBoxImportData
			// 
			groupBoxImportData.Controls.Add(buttonImportData);
			groupBoxImportData.Controls.Add(groupBox2);
			groupBoxImportData.Location = new System.Drawing.Point(12, 203);
			groupBoxImportData.Name = "groupBoxImportData";
			groupBoxImportData.Size = new System.Drawing.Size(544, 206);
			groupBoxImportData.TabIndex = 5;
			groupBoxImportData.TabStop = false;
			groupBoxImportData.Text = "Import Data";
			// 
			// buttonImportData
			// 
			buttonImportData.Location = new System.Drawing.Point(17, 22);
			buttonImportData.Name = "buttonImportData";
			buttonImportData.Size = new System.Drawing.Size(135, 27);
			buttonImportData.TabIndex = 4;
			buttonImportData.Text = "Import Data";
			buttonImportData.UseVisualStyleBackColor = true;
			// 
			// groupBox2
			// 
			groupBox2.Controls.Add(labelImportingDataProgress);
			groupBox2.Controls.Add(labelProcessingFilesProgress);
			groupBox2.Controls.Add(buttonCancel);
			groupBox2.Controls.Add(progressBarImportingData);
			groupBox2.Controls.Add(progressBarProcessingFiles);
			groupBox2.Controls.Add(labelImportingData);
			groupBox2.Controls.Add(labelProcessingFiles);
			groupBox2.Location = new System.Drawing.Point(17, 52);
			groupBox2.Name = "groupBox2";
			groupBox2.Size = new System.Drawing.Size(512, 143);
			groupBox2.TabIndex = 3;
			groupBox2.TabStop = false;
			// 
			// labelImportingDataProgress
			// 
			labelImportingDataProgress.Location = new System.Drawing.Point(131, 64);
			labelImportingDataProgress.Name = "labelImportingDataProgress";
			labelImportingDataProgress.Size = new System.Drawing.Size(354, 15);
			labelImportingDataProgress.TabIndex = 8;
			labelImportingDataProgress.Text = "0/0";
			labelImportingDataProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// labelProcessingFilesProgress
			// 
			labelProcessingFilesProgress.Location = new System.Drawing.Point(131, 19);
			labelProcessingFilesProgress.Name = "labelProcessingFilesProgress";
			labelProcessingFilesProgress.Size = new System.Drawing.Size(354, 15);
			labelProcessingFilesProgress.TabIndex = 7;
			labelProcessingFilesProgress.Text = "0/0";
			labelProcessingFilesProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// buttonCancel
			// 
			buttonCancel.Location = new System.Drawing.Point(398, 106);
			buttonCancel.Name = "buttonCancel";
			buttonCancel.Size = new System.Drawing.Size(87, 27);
			buttonCancel.TabIndex = 6;
			buttonCancel.Text = "Cancel";
			buttonCancel.UseVisualStyleBackColor = true;
			// 
			// progressBarImportingData
			// 
			progressBarImportingData.Location = new System.Drawing.Point(131, 82);
			progressBarImportingData.Name = "progressBarImportingData";
			progressBarImportingData.Size = new System.Drawing.Size(354, 15);
			progressBarImportingData.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
			progressBarImportingData.TabIndex = 3;
			// 
			// progressBarProcessingFiles
			// 
			progressBarProcessingFiles.Location = new System.Drawing.Point(131, 37);
			progressBarProcessingFiles.Name = "progressBarProcessingFiles";
			progressBarProcessingFiles.Size = new System.Drawing.Size(354, 15);
			progressBarProcessingFiles.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
			progressBarProcessingFiles.TabIndex = 2;
			// 
			// labelImportingData
			// 
			labelImportingData.AutoSize = true;
			labelImportingData.Location = new System.Drawing.Point(8, 82);
			labelImportingData.Name = "labelImportingData";
			labelImportingData.Size = new System.Drawing.Size(90, 15);
			labelImportingData.TabIndex = 1;
			labelImportingData.Text = "Importing Data:";
			// 
			// labelProcessingFiles
			// 
			labelProcessingFiles.AutoSize = true;
			labelProcessingFiles.Location = new System.Drawing.Point(9, 37);
			labelProcessingFiles.Name = "labelProcessingFiles";
			labelProcessingFiles.Size = new System.Drawing.Size(93, 15);
			labelProcessingFiles.TabIndex = 0;
			labelProcessingFiles.Text = "Processing Files:";
			// 
			// groupBoxPurgeData
			// 
			groupBoxPurgeData.Controls.Add(buttonPurgeSensorsData);
			groupBoxPurgeData.Controls.Add(buttonPurgeMeasurements);
			groupBoxPurgeData.Controls.Add(buttonPurgeUnreachableData);
			groupBoxPurgeData.Controls.Add(buttonPurgeTransmissionLine);
			groupBoxPurgeData.Location = new System.Drawing.Point(12, 107);
			groupBoxPurgeData.Name = "groupBoxPurgeData";
			groupBoxPurgeData.Size = new System.Drawing.Size(544, 93);
			groupBoxPurgeData.TabIndex = 4;
			groupBoxPurgeData.TabStop = false;
			groupBoxPurgeData.Text = "Purge Data";
			// 
			// buttonPurgeSensorsData
			// 
			buttonPurgeSensorsData.Location = new System.Drawing.Point(17, 23);
			buttonPurgeSensorsData.Name = "buttonPurgeSensorsData";
			buttonPurgeSensorsData.Size = new System.Drawing.Size(227, 27);
			buttonPurgeSensorsData.TabIndex = 1;
			buttonPurgeSensorsData.Text = "Purge 1130/1135 Sensors Data";
			buttonPurgeSensorsData.UseVisualStyleBackColor = true;
			// 
			// buttonPurgeMeasurements
			// 
			buttonPurgeMeasurements.ForeColor = System.Drawing.Color.Blue;
			buttonPurgeMeasurements.Location = new System.Drawing.Point(302, 23);
			buttonPurgeMeasurements.Name = "buttonPurgeMeasurements";
			buttonPurgeMeasurements.Size = new System.Drawing.Size(227, 27);
			buttonPurgeMeasurements.TabIndex = 3;
			buttonPurgeMeasurements.Text = "Purge Measurements";
			buttonPurgeMeasurements.UseVisualStyleBackColor = true;
			// 
			// buttonPurgeUnreachableData
			// 
			buttonPurgeUnreachableData.Location = new System.Drawing.Point(17, 56);
			buttonPurgeUnreachableData.Name = "buttonPurgeUnreachableData";
			buttonPurgeUnreachableData.Size = new System.Drawing.Size(227, 27);
			buttonPurgeUnreachableData.TabIndex = 0;
			buttonPurgeUnreachableData.Text = "Purge Unreachable Data";
			buttonPurgeUnreachableData.UseVisualStyleBackColor = true;
			// 
			// buttonPurgeTransmissionLine
			// 
			buttonPurgeTransmissionLine.ForeColor = System.Drawing.Color.Blue;
			buttonPurgeTransmissionLine.Location = new System.Drawing.Point(302, 56);
			buttonPurgeTransmissionLine.Name = "buttonPurgeTransmissionLine";
			buttonPurgeTransmissionLine.Size = new System.Drawing.Size(227, 27);
			buttonPurgeTransmissionLine.TabIndex = 2;
			buttonPurgeTransmissionLine.Text = "Purge Transmission Lines";
			buttonPurgeTransmissionLine.UseVisualStyleBackColor = true;
			// 
			// groupBox1
			// 
			groupBox1.Controls.Add(textBoxTransactionLog);
			groupBox1.Location = new System.Drawing.Point(14, 14);
			groupBox1.Name = "groupBox1";
			groupBox1.Size = new System.Drawing.Size(350, 420);
			groupBox1.TabIndex = 2;
			groupBox1.TabStop = false;
			groupBox1.Text = "Transaction log";
			// 
			// textBoxTransactionLog
			// 
			textBoxTransactionLog.Location = new System.Drawing.Point(7, 22);
			textBoxTransactionLog.Multiline = true;
			textBoxTransactionLog.Name = "textBoxTransactionLog";
			textBoxTransactionLog.ReadOnly = true;
			textBoxTransactionLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			textBoxTransactionLog.Size = new System.Drawing.Size(328, 381);
			textBoxTransactionLog.TabIndex = 3;
			// 
			// buttonCopyToClipboard
			// 
			buttonCopyToClipboard.Location = new System.Drawing.Point(12, 440);
			buttonCopyToClipboard.Name = "buttonCopyToClipboard";
			buttonCopyToClipboard.Size = new System.Drawing.Size(156, 27);
			buttonCopyToClipboard.TabIndex = 5;
			buttonCopyToClipboard.Text = "Copy to Clipboard";
			buttonCopyToClipboard.UseVisualStyleBackColor = true;
			// 
			// buttonClearLog
			// 
			buttonClearLog.Location = new System.Drawing.Point(253, 440);
			buttonClearLog.Name = "buttonClearLog";
			buttonClearLog.Size = new System.Drawing.Size(96, 27);
			buttonClearLog.TabIndex = 6;
			buttonClearLog.Text = "Clear Log";
			buttonClearLog.UseVisualStyleBackColor = true;
			// 
			// labelRecommendation
			// 
			labelRecommendation.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
			labelRecommendation.Location = new System.Drawing.Point(12, 22);
			labelRecommendation.Name = "labelRecommendation";
			labelRecommendation.Size = new System.Drawing.Size(544, 26);
			labelRecommendation.TabIndex = 7;
			labelRecommendation.Text = "It is highly recommended that pause ALL connections before maintaining database.";
			labelRecommendation.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// FormDatabaseMaintenance
			// 
			AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
			AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			ClientSize = new System.Drawing.Size(960, 478);
			ControlBox = false;
			Controls.Add(buttonClearLog);
			Controls.Add(buttonCopyToClipboard);
			Controls.Add(groupBox1);
			Controls.Add(groupBoxDatabaseMaintenance);
			Controls.Add(buttonHide);
			Font = new System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
			FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			Name = "FormDatabaseMaintenance";
			StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			Text = "Database Maintainance";
			groupBoxDatabaseMaintenance.ResumeLayout(false);
			groupBoxCurrentDevice.ResumeLayout(false);
			groupBoxImportData.ResumeLayout(false);
			groupBox2.ResumeLayout(false);
			groupBox2.PerformLayout();
			groupBoxPurgeData.ResumeLayout(false);
			groupBox1.ResumeLayout(false);
			groupBox1.PerformLayout();
			ResumeLayout(false);
		}

		#endregion

		private System.Windows.Forms.Button buttonHide;
		private System.Windows.Forms.GroupBox groupBoxDatabaseMaintenance;
		private System.Windows.Forms.Button buttonPurgeUnreachableData;
		private System.Windows.Forms.Button buttonPurgeMeasurements;
		private System.Windows.Forms.Button buttonPurgeTransmissionLine;
		private System.Windows.Forms.Button buttonPurgeSensorsData;
		private System.Windows.Forms.GroupBox groupBoxImportData;
		private System.Windows.Forms.Button buttonImportData;
		private System.Windows.Forms.GroupBox groupBoxPurgeData;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Button buttonCopyToClipboard;
		private System.Windows.Forms.TextBox textBoxTransactionLog;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.ProgressBar progressBarImportingData;
		private System.Windows.Forms.ProgressBar progressBarProcessingFiles;
		private System.Windows.Forms.Label labelImportingData;
		private System.Windows.Forms.Label labelProcessingFiles;
		private System.Windows.Forms.Button buttonClearLog;
		private System.Windows.Forms.Label labelProcessingFilesProgress;
		private System.Windows.Forms.Label labelImportingDataProgress;
		private System.Windows.Forms.GroupBox groupBoxCurrentDevice;
		private System.Windows.Forms.Label labelCurrentDeviceName;
		private System.Windows.Forms.Label labelDeviceNameTitle;
		private System.Windows.Forms.Label labelRecommendation;
	}
}
