/*
 * Tells handlers whether polling should start a new raw file.
 */
using System;

namespace WelmeTia.Devices
{
  public class PollingStatusEventAge : EventArgs
  {
    public bool ToCreateNewRawFile { get; set; }
  }
}
