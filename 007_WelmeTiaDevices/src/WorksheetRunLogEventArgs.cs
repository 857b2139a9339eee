/*
 * Carries one run-log line, time-stamped with local time at construction.
 */
using System;

namespace WelmeTia.Devices
{
  internal class WorksheetRunLogEventArgs : EventArgs
  {
    internal DateTime LogTime = DateTime.Now;
    internal string RunLog = string.Empty;
  }
}
