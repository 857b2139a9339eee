/*
 * Shows a modal dialog for picking a begin and end date-time. InitShow fills the label and
 * pickers, then blocks in ShowDialog until a button sets DialogResult. It returns the picker
 * values through out parameters. OK closes the dialog only when begin is earlier than end;
 * otherwise the form stays open with an error message.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace HgLoggerPlusUtilities.Forms;

public class FormDateTimePicker : Form
{
	private IContainer components;

	private Button buttonCancel;

	private Button buttonOK;

	private DateTimePicker dateTimePickerBegin;

	private DateTimePicker dateTimePickerEnd;

	private GroupBox groupBoxBeginAndEnd;

	private Label labelCustomizedInfomation;

	private Label labelEnd;

	private Label labelBegin;

	private Label labelErrorInfo;

	public FormDateTimePicker()
	{
		InitializeComponent();
		buttonOK.Click += ButtonOK_Click;
		buttonCancel.Click += ButtonCancel_Click;
		base.Load += FormDateTimePicker_Load;
	}

	private void FormDateTimePicker_Load(object sender, EventArgs e)
	{
		// Clears the designer's placeholder error text, so the label stays empty until a rejected
		// OK.
		labelErrorInfo.Text = "";
	}

	private void ButtonCancel_Click(object sender, EventArgs e)
	{
		base.DialogResult = DialogResult.Cancel;
	}

	private void ButtonOK_Click(object sender, EventArgs e)
	{
		// The comparison is strict, so equal begin and end keep the dialog open.
		if (dateTimePickerBegin.Value < dateTimePickerEnd.Value)
		{
			base.DialogResult = DialogResult.OK;
		}
		else
		{
			labelErrorInfo.Text = "Begin datetime must be earlier than End datetime.";
		}
	}

	public DialogResult InitShow(string customizedInfo, DateTime setBeginDT, DateTime setEndDT, out DateTime dtBegin, out DateTime dtEnd)
	{
		labelCustomizedInfomation.Text = customizedInfo;
		// Values outside the picker range are clamped: an early begin is raised to MinDate and a
		// late end is lowered to MaxDate.
		dateTimePickerBegin.Value = ((setBeginDT > dateTimePickerBegin.MinDate) ? setBeginDT : dateTimePickerBegin.MinDate);
		dateTimePickerEnd.Value = ((setEndDT < dateTimePickerEnd.MaxDate) ? setEndDT : dateTimePickerEnd.MaxDate);
		DialogResult result = ShowDialog();
		// These values are read after any close, including Cancel, so callers must check the
		// returned result.
		dtBegin = dateTimePickerBegin.Value;
		dtEnd = dateTimePickerEnd.Value;
		return result;
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// ControlBox is false, so the two buttons are the only visible way to close the dialog.
	/// </summary>
	private void InitializeComponent()
	{
		buttonCancel = new System.Windows.Forms.Button();
		buttonOK = new System.Windows.Forms.Button();
		dateTimePickerBegin = new System.Windows.Forms.DateTimePicker();
		dateTimePickerEnd = new System.Windows.Forms.DateTimePicker();
		groupBoxBeginAndEnd = new System.Windows.Forms.GroupBox();
		labelErrorInfo = new System.Windows.Forms.Label();
		labelCustomizedInfomation = new System.Windows.Forms.Label();
		labelEnd = new System.Windows.Forms.Label();
		labelBegin = new System.Windows.Forms.Label();
		groupBoxBeginAndEnd.SuspendLayout();
		SuspendLayout();
		buttonCancel.Location = new System.Drawing.Point(406, 87);
		buttonCancel.Name = "buttonCancel";
		buttonCancel.Size = new System.Drawing.Size(75, 23);
		buttonCancel.TabIndex = 0;
		buttonCancel.Text = "Cancel";
		buttonCancel.UseVisualStyleBackColor = true;
		buttonOK.Location = new System.Drawing.Point(326, 87);
		buttonOK.Name = "buttonOK";
		buttonOK.Size = new System.Drawing.Size(67, 23);
		buttonOK.TabIndex = 1;
		buttonOK.Text = "OK";
		buttonOK.UseVisualStyleBackColor = true;
		dateTimePickerBegin.CustomFormat = "yyyy-MM-dd HH:mm:ss";
		dateTimePickerBegin.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
		dateTimePickerBegin.Location = new System.Drawing.Point(47, 49);
		dateTimePickerBegin.Name = "dateTimePickerBegin";
		dateTimePickerBegin.Size = new System.Drawing.Size(155, 23);
		dateTimePickerBegin.TabIndex = 2;
		dateTimePickerEnd.CustomFormat = "yyyy-MM-dd HH:mm:ss";
		dateTimePickerEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
		dateTimePickerEnd.Location = new System.Drawing.Point(273, 49);
		dateTimePickerEnd.Name = "dateTimePickerEnd";
		dateTimePickerEnd.Size = new System.Drawing.Size(155, 23);
		dateTimePickerEnd.TabIndex = 3;
		groupBoxBeginAndEnd.Controls.Add(labelErrorInfo);
		groupBoxBeginAndEnd.Controls.Add(labelCustomizedInfomation);
		groupBoxBeginAndEnd.Controls.Add(labelEnd);
		groupBoxBeginAndEnd.Controls.Add(labelBegin);
		groupBoxBeginAndEnd.Controls.Add(dateTimePickerBegin);
		groupBoxBeginAndEnd.Controls.Add(buttonCancel);
		groupBoxBeginAndEnd.Controls.Add(buttonOK);
		groupBoxBeginAndEnd.Controls.Add(dateTimePickerEnd);
		groupBoxBeginAndEnd.Location = new System.Drawing.Point(12, 12);
		groupBoxBeginAndEnd.Name = "groupBoxBeginAndEnd";
		groupBoxBeginAndEnd.Size = new System.Drawing.Size(514, 122);
		groupBoxBeginAndEnd.TabIndex = 4;
		groupBoxBeginAndEnd.TabStop = false;
		labelErrorInfo.AutoSize = true;
		labelErrorInfo.Location = new System.Drawing.Point(4, 91);
		labelErrorInfo.Name = "labelErrorInfo";
		labelErrorInfo.Size = new System.Drawing.Size(271, 15);
		labelErrorInfo.TabIndex = 7;
		labelErrorInfo.Text = "Begin datetime must be earlier than End datetime.";
		labelCustomizedInfomation.AutoSize = true;
		labelCustomizedInfomation.Location = new System.Drawing.Point(4, 19);
		labelCustomizedInfomation.Name = "labelCustomizedInfomation";
		labelCustomizedInfomation.Size = new System.Drawing.Size(181, 15);
		labelCustomizedInfomation.TabIndex = 6;
		labelCustomizedInfomation.Text = "Put customized information here";
		labelEnd.AutoSize = true;
		labelEnd.Location = new System.Drawing.Point(247, 53);
		labelEnd.Name = "labelEnd";
		labelEnd.Size = new System.Drawing.Size(22, 15);
		labelEnd.TabIndex = 5;
		labelEnd.Text = "To:";
		labelBegin.AutoSize = true;
		labelBegin.Location = new System.Drawing.Point(5, 53);
		labelBegin.Name = "labelBegin";
		labelBegin.Size = new System.Drawing.Size(38, 15);
		labelBegin.TabIndex = 4;
		labelBegin.Text = "From:";
		AutoScaleDimensions = new System.Drawing.SizeF(7f, 15f);
		AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		ClientSize = new System.Drawing.Size(538, 146);
		ControlBox = false;
		Controls.Add(groupBoxBeginAndEnd);
		Font = new System.Drawing.Font("Segoe UI", 9f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
		FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
		Name = "FormDateTimePicker";
		StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
		Text = "Choose Begin and End datetime";
		groupBoxBeginAndEnd.ResumeLayout(false);
		groupBoxBeginAndEnd.PerformLayout();
		ResumeLayout(false);
	}
}
