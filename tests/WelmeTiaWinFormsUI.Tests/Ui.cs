namespace WelmeTiaWinFormsUI.Tests;

/// <summary>
/// Drives modal dialogs: each step runs on its own timer tick, inside whichever modal loop is
/// running then, so a step can answer the dialog the step before it opened.
/// </summary>
internal static class Ui
{
    private static Exception failure;
    private static Queue<Action> queue;
    private static System.Windows.Forms.Timer timer;
    private static int idleTicks;

    public static void Steps(params Action[] steps)
    {
        failure = null;
        idleTicks = 0;
        queue = new Queue<Action>(steps);
        timer = new System.Windows.Forms.Timer { Interval = 150 };
        timer.Tick += (s, e) =>
        {
            var top = Top<Form>();
            if (failure != null)
            {
                // After a failed step each tick answers or hides the topmost dialog, so the test
                // ends instead of waiting.
                top.BeginInvoke(new Action(() =>
                {
                    if (top.Controls.OfType<Button>().FirstOrDefault() is { } button) button.PerformClick();
                    else top.Hide();
                }));
                return;
            }
            // A dialog still open well after the last step counts as a failure too.
            if (queue.Count == 0)
            {
                if (++idleTicks > 10) failure = new Exception("A dialog is still open after the last step");
                return;
            }
            var step = queue.Dequeue();
            // Posted, so the tick ends first: Mono's timer does not tick again while its handler
            // runs, and a step may open a modal dialog.
            top.BeginInvoke(new Action(() =>
            {
                try { step(); }
                catch (Exception ex) { failure = ex; }
            }));
        };
        timer.Start();
    }

    /// <summary>
    /// Called when the dialog is closed: every step must have run, and run through.
    /// </summary>
    public static void ThrowIfAStepFailed()
    {
        timer.Dispose();
        if (failure != null) throw new Exception("A UI step failed", failure);
        if (queue.Count > 0) throw new Exception($"The dialog closed with {queue.Count} steps left");
    }

    public static T Top<T>() where T : Form => Application.OpenForms.OfType<T>().Last();

    /// <summary>
    /// Clicks the button of that text on the topmost dialog (a message box, a TimeShifter).
    /// </summary>
    public static void Press(string text) =>
        Top<Form>().Controls.OfType<Button>().First(b => b.Text == text).PerformClick();
}
