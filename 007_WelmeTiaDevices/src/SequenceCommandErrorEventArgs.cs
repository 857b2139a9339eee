/*
 * Carries the number of the sequence command an error concerns.
 */
using System;

namespace WelmeTia.Devices
{
  public class SequenceCommandErrorEventArgs : EventArgs
  {
    public int CommandNumber { get; set; }
  }
}
