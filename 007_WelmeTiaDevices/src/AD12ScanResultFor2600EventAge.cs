/*
 * Carries one 2600 AD12 scan status-return frame to event handlers.
 */
using System;
using WelmeTia.Devices.DataFrame;

namespace WelmeTia.Devices
{
  public class AD12ScanResultFor2600EventAge : EventArgs
  {
    public StatusReturn2600_20_AD12 Result { get; set; }
  }
}
