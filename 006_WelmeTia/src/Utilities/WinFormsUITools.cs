/*
 * Helpers that set text, enabled state and progress of WinForms controls from any thread: each
 * routes its change through OnUIThread, which posts it to the control's thread when called from
 * elsewhere and runs it at once otherwise. A posted change may not yet be applied when the helper
 * returns. SmoothGraphics turns on anti-aliasing for shapes and text.
 */
using System.Drawing.Drawing2D;

namespace WelmeTia.Utilities
{
    /// <summary>
    /// Control updates that worker threads call: each runs on the control's own thread.
    /// </summary>
    public static class WinFormsUITools
    {
        private static void OnUIThread(Control control, Action action)
        {
            if (control.InvokeRequired)
            {
                // BeginInvoke queues the action without waiting, so a worker thread never blocks
                // on the UI thread.
                control.BeginInvoke(action);
            }
            else
            {
                action();
            }
        }

        public static void ChangeLabelText(Label label, string text) => OnUIThread(label, () => label.Text = text);

        public static void ChangeTextBox(TextBox textBox, string text) => OnUIThread(textBox, () => textBox.Text = text);

        public static void UpdateProgressBar(ProgressBar progressBar, int value, int maximum)
        {
            OnUIThread(progressBar, () =>
            {
                // Maximum is clamped to 0 or more, then Value into Minimum..Maximum, so
                // out-of-range input does not throw; e.g. value 150 with maximum 100 sets 100, and
                // value -5 sets Minimum.
                progressBar.Maximum = Math.Max(maximum, 0);
                progressBar.Value = Math.Min(Math.Max(value, progressBar.Minimum), progressBar.Maximum);
            });
        }

        /// <summary>
        /// Appends "time - text" and countOfCRLF line breaks.
        /// </summary>
        public static void AppendTextBoxWithTimeStamp(TextBox textBox, string text, int countOfCRLF)
        {
            // The line is built on the calling thread, so its timestamp is the time of the call; a
            // negative countOfCRLF adds no breaks.
            string line = StringTools.GenerateLogStringMillisecond(text) + string.Concat(Enumerable.Repeat("\r\n", Math.Max(countOfCRLF, 0)));
            OnUIThread(textBox, () => textBox.AppendText(line));
        }

        public static void SwitchButtonEnable(Button control, bool enabled) => OnUIThread(control, () => control.Enabled = enabled);

        public static void SwitchCheckBoxEnable(CheckBox control, bool enabled) => OnUIThread(control, () => control.Enabled = enabled);

        public static void SwitchRadioButtonEnable(RadioButton control, bool enabled) => OnUIThread(control, () => control.Enabled = enabled);

        public static void SwitchComboBoxEnable(ComboBox control, bool enabled) => OnUIThread(control, () => control.Enabled = enabled);

        public static void SwitchDateTimePickerEnable(DateTimePicker control, bool enabled) => OnUIThread(control, () => control.Enabled = enabled);

        public static Graphics SmoothGraphics(Graphics graphics)
        {
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
            return graphics;
        }
    }
}
