/*
 * Carries one 2700 all-process-value status-return frame to event handlers.
 */
using System;
using WelmeTia.Devices.DataFrame;

namespace WelmeTia.Devices
{
  public class AD12ScanResultFor2700EventAge : EventArgs
  {
    public StatusReturn2700_20_AD12ReturnAllProcessValue Result { get; set; }
  }
}
