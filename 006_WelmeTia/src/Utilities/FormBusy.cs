/*
 * A small fixed dialog, centered on its parent and kept out of the taskbar, that shows the caption
 * as its title and as a centered label.
 */
namespace WelmeTia.Utilities
{
    /// <summary>
    /// The wait window that ThreadingTools.StartThreadWithABusyForm shows while its work runs.
    /// </summary>
    public class FormBusy : Form
    {
        public enum WaitingPeriodUnit { None }

        public FormBusy(string caption, WaitingPeriodUnit waitingPeriodUnit)
        {
            Text = caption;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            // With no control box the window shows no close button.
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(300, 60);
            Controls.Add(new Label { Text = caption, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
        }
    }
}
