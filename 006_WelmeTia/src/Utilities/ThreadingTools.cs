using System.Runtime.ExceptionServices;
using System.Threading;

namespace WelmeTia.Utilities
{
    public static class ThreadingTools
    {
        public static void TakeADelay(int milliseconds)
        {
            Thread.Sleep(milliseconds);
        }

        /// <summary>
        /// Runs work on a worker thread behind a modal FormBusy and returns when it is done; the
        /// message loop keeps running meanwhile, so the work may BeginInvoke UI updates. An
        /// exception of the work is thrown again here.
        /// </summary>
        public static void StartThreadWithABusyForm(Action work, string caption, FormBusy.WaitingPeriodUnit waitingPeriodUnit)
        {
            Exception? error = null;
            using var form = new FormBusy(caption, waitingPeriodUnit);
            form.Shown += (s, e) =>
            {
                var thread = new Thread(() =>
                {
                    try { work(); }
                    catch (Exception ex) { error = ex; }
                    form.BeginInvoke(new Action(form.Close));
                }) { IsBackground = true };
                thread.Start();
            };
            form.ShowDialog();
            if (error != null)
            {
                ExceptionDispatchInfo.Capture(error).Throw();
            }
        }
    }
}
