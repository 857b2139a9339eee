/*
 * Modal dialog with two whole-second offsets, one for start times and one for end times. The
 * constructor builds its controls in code; GetShiftTime shows the dialog and hands back both
 * values with the button that closed it.
 */
using System.Drawing;
using System.Windows.Forms;

namespace WelmeTia.WinFormsUI.CustomizedControls;

/// <summary>
/// Asks for the seconds to add to the start and the end times of the selected sequence rows;
/// negative values shift earlier.
/// </summary>
public class TimeShifter : Form
{
	private readonly NumericUpDown numericUpDownStart;

	private readonly NumericUpDown numericUpDownEnd;

	public TimeShifter()
	{
		// Layout is suspended while the controls are added, then resumed once all of them are in
		// place.
		SuspendLayout();
		numericUpDownStart = AddShiftRow("Shift start time by (sec.):", 12);
		numericUpDownEnd = AddShiftRow("Shift end time by (sec.):", 44);
		// Enter and Esc trigger OK and Cancel; each button's DialogResult closes the form with
		// that result.
		AcceptButton = AddButton("OK", DialogResult.OK, 114);
		CancelButton = AddButton("Cancel", DialogResult.Cancel, 195);
		AutoScaleMode = AutoScaleMode.Font;
		ClientSize = new Size(284, 115);
		// Without a close box, the dialog ends only through OK, Cancel or Esc.
		ControlBox = false;
		Font = new Font("Segoe UI", 9f, FontStyle.Regular, GraphicsUnit.Point, 0);
		FormBorderStyle = FormBorderStyle.FixedSingle;
		StartPosition = FormStartPosition.CenterParent;
		Text = "Shift Time";
		ResumeLayout(false);
	}

	public DialogResult GetShiftTime(out int startShift, out int endShift)
	{
		DialogResult result = ShowDialog();
		// Filled even on Cancel; callers must check the result.
		startShift = (int)numericUpDownStart.Value;
		// Value is a decimal with no decimal places by default, and the ±99999 range fits an int.
		endShift = (int)numericUpDownEnd.Value;
		return result;
	}

	private NumericUpDown AddShiftRow(string text, int top)
	{
		Controls.Add(new Label { AutoSize = true, Location = new Point(12, top + 4), Text = text });
		var numericUpDown = new NumericUpDown { Location = new Point(180, top), Size = new Size(90, 23), Minimum = -99999, Maximum = 99999 };
		Controls.Add(numericUpDown);
		return numericUpDown;
	}

	private Button AddButton(string text, DialogResult dialogResult, int left)
	{
		var button = new Button { Location = new Point(left, 80), Size = new Size(75, 23), Text = text, DialogResult = dialogResult, UseVisualStyleBackColor = true };
		Controls.Add(button);
		return button;
	}
}
