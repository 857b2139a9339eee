/*
 * Carries a sequence message and whether it is an error.
 */
using System;

namespace WelmeTia.Devices
{
  public class SequenceInformationEventArgs : EventArgs
  {
    public string Info { get; set; }

    public bool IsErrorMessage { get; set; }
  }
}
