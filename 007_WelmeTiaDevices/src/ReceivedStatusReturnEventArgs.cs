/*
 * Carries a status-return reply with its body, full response, parameter number, first-reading flag
 * and instrument type.
 */
using System;

namespace WelmeTia.Devices
{
  public class ReceivedStatusReturnEventArgs : EventArgs
  {
    public byte[] DataBody { get; set; }

    public byte[] Response { get; set; }

    public int ParameterNumber { get; set; }

    public bool FlagOfFirstReading { get; set; }

    public Types.InstrumentTypeOf26002700 InstrumentType { get; set; }
  }
}
