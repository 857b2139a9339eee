/*
 * Carries a message, its command type and whether it is an error.
 */
using System;

namespace WelmeTia.Devices
{
  public class InformationEventArgs : EventArgs
  {
    public string Info { get; set; }

    public Types.CommandTypeOf26002700 CommType { get; set; }

    public bool IsErrorMessage { get; set; }
  }
}
