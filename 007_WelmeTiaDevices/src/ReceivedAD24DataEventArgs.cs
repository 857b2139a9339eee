/*
 * Carries one AD24 reading as raw bytes and converted values.
 */
using System;

namespace WelmeTia.Devices
{
  public class ReceivedAD24DataEventArgs : EventArgs
  {
    public byte[] RawData;
    public double[] Data;
    public int ReadingLineCounter;
    public bool IsTheFirstReading;
  }
}
