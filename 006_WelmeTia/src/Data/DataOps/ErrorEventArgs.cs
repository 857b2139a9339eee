/*
 * Event data carrying an exception plus a free-text message. The private parameterless constructor
 * makes callers supply both values.
 */
using System;

namespace WelmeTia.Data.DataOps
{
    public class ErrorEventArgs : EventArgs
    {
        public Exception Ex;
        public string ExtraMessage;

        private ErrorEventArgs()
        {
        }

        public ErrorEventArgs(Exception ex, string extraInfo)
        {
            this.Ex = ex;
            this.ExtraMessage = extraInfo;
        }
    }
}
