/*
 * Carries an error message and the command type it relates to.
 */
using System;

namespace WelmeTia.Devices
{
  public class ErrorInformationEventArgs : EventArgs
  {
    public string ErrorInfo { get; set; }

    public Types.CommandTypeOf26002700 CommType { get; set; }
  }
}
