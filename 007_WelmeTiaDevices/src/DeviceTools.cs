/*
 * Converts between raw device counts, where 4095 is full scale, and flow values in full-scale
 * units, rounding half up when going back to counts.
 */
using System;

namespace WelmeTia.Devices
{
  public static class DeviceTools
  {
    /// <summary>
    /// The MFCType's numeric value is the full scale. For example, 2048 counts on MFC500 gives 500
    /// × 2048 / 4095 ≈ 250.06.
    /// </summary>
    public static double ActualDeviceMfcToFriendlyValueOfMfc(int actualDeviceMFC, Types.MFCType mFCType = Types.MFCType.MFC500)
    {
      return (double) (int) mFCType * ((double) actualDeviceMFC / 4095.0);
    }

    /// <summary>
    /// Inverse of the method above, without clamping. For example, 250 on MFC500 gives floor(2047.5
    /// + 0.5) = 2048.
    /// </summary>
    public static int FriendlyValueOfMfcToActualDeviceMfc(double friendlyValue, Types.MFCType mFCType = Types.MFCType.MFC500)
    {
      return (int) Math.Floor(friendlyValue / (int) mFCType * 4095.0 + 0.5);
    }

    /// <summary>
    /// Clamps the count to 0 through Constants.MaxSetting_ETF_MFC_Value before scaling.
    /// </summary>
    public static double ETF_MFC_Value_To_FriendlyValue(int ETF_MFC_int)
    {
      if (ETF_MFC_int < 0)
        ETF_MFC_int = 0;
      if (ETF_MFC_int > Constants.MaxSetting_ETF_MFC_Value)
        ETF_MFC_int = Constants.MaxSetting_ETF_MFC_Value;
      return DeviceTools.ETF_MFC_Value_To_FriendlyValue((double) ETF_MFC_int);
    }

    /// <summary>
    /// Unclamped; full scale is 200, so 2048.0 gives about 100.02.
    /// </summary>
    public static double ETF_MFC_Value_To_FriendlyValue(double ETF_MFC_double)
    {
      return ETF_MFC_double / 4095.0 * 200.0;
    }

    /// <summary>
    /// Clamps the input to 0–500 and scales it against 200. It then rounds half up and clamps the
    /// count to MaxSetting_ETF_MFC_Value. For example, 100 gives floor(2047.5 + 0.5) = 2048.
    /// </summary>
    public static double FriendlyValue_To_ETF_MFC_Value(double friendlyValue)
    {
      if (friendlyValue < 0.0)
        friendlyValue = 0.0;
      if (friendlyValue > 500.0)
        friendlyValue = 500.0;
      double d = Math.Floor(friendlyValue / 200.0 * 4095.0 + 0.5);
      if (d < 0.0)
        d = 0.0;
      if (d > Constants.MaxSetting_ETF_MFC_Value)
        d = Constants.MaxSetting_ETF_MFC_Value;
      return d;
    }
  }
}
