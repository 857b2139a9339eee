/*
 * Wraps one RawCommunition record, exposed as a public field, for handlers.
 */
using System;

namespace WelmeTia.Devices
{
  public class RawCommEventArgs : EventArgs
  {
    public RawCommunition rawCommunition;
  }
}
