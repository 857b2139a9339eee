/*
 * Carries elapsed and total time for a running sequence.
 */
using System;

namespace WelmeTia.Devices
{
  public class SequenceCountingEventArgs : EventArgs
  {
    public double CounterOfTime { get; set; }

    public double TotalOfTime { get; set; }
  }
}
