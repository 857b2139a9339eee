/*
 * Holds four water-detect settings of the 2700 instrument. Parse reads them from the inherited
 * ResponseParameters array into protected DeviceActual properties, and GetParameterValues writes
 * them back as strings in the same order. The Display properties let a user edit them, with
 * negative input clamped to 0.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace WelmeTia.Devices.DataFrame;

public class StatusReturn2700_10_WaterDetectParameters : StatusReturn
{
    #region Properties
    /// <summary>
    /// Only the threshold is a double; interval, max count and warm-up delay are integers, and all
    /// start at 0.
    /// </summary>
    protected int WaterDetectMeasureInterval_DeviceActual { get; private set; } = 0;
    protected double WaterDetectThreshhold_DeviceActual { get; private set; } = 0;
    protected int WaterDetectMax_DeviceActual { get; private set; } = 0;
    protected int WaterDetectWarmUpDelay_DeviceActual { get; private set; } = 0;
    #endregion

    /// <summary>
    /// Both constructors forward to StatusReturn with the same flag and instrument type.
    /// </summary>
    public StatusReturn2700_10_WaterDetectParameters(byte[] input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700) { }
    public StatusReturn2700_10_WaterDetectParameters(string input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700) { }

    #region DisplayProperties
    /// <summary>
    /// Each Display setter stores 0 for any negative value, e.g. -100 becomes 0; larger values pass
    /// unchanged.
    /// </summary>
    [Display(Name = "Time Interval to measure Water Detect change (0 - Undetermined) ms.", Description = "Time Interval to measure water detect change (0 - Undetermined) ms.")]
    public int WaterDetectMeasureInterval_Display { get => WaterDetectMeasureInterval_DeviceActual; set { if (value < 0) value = 0; WaterDetectMeasureInterval_DeviceActual = value; } }

    [Display(Name = "Water Detect change threshold (0 - Undetermined) mV", Description = "Water Detect change threshold (0 - Undetermined) mV")]
    public double WaterDetectThreshhold_Display { get => WaterDetectThreshhold_DeviceActual; set { if (value < 0) value = 0; WaterDetectThreshhold_DeviceActual = value; } }

    [Display(Name = "Max count threshold of Water Detect (0 - Undetermined) times", Description = "Max count threshold of Water Detect (0 - Undetermined) times")]
    public int WaterDetectMax_Display { get => WaterDetectMax_DeviceActual; set { if (value < 0) value = 0; WaterDetectMax_DeviceActual = value; } }

    [Display(Name = "Water Detect warmup delay (0 - Undetermined) sec.", Description = "Water Detect warmup delay (0 - Undetermined) sec.")]
    public int WaterDetectWarmUpDelay_Display { get => WaterDetectWarmUpDelay_DeviceActual; set { if (value < 0) value = 0; WaterDetectWarmUpDelay_DeviceActual = value; } }
    #endregion

    /// <summary>
    /// Order is interval, threshold, max count, warm-up delay, matching fields 0 to 3 in Parse; the
    /// threshold uses DoubleToString with precision 3.
    /// </summary>
    public override string[] GetParameterValues()
    {
        return new List<string>
        {
            WaterDetectMeasureInterval_DeviceActual.ToString(),
            DoubleToString(WaterDetectThreshhold_DeviceActual, 3),
            WaterDetectMax_DeviceActual.ToString(),
            WaterDetectWarmUpDelay_DeviceActual.ToString()
        }.ToArray();
    }

    /// <summary>
    /// Requires exactly four fields, otherwise returns false with nothing changed. A field that
    /// fails TryParse, such as "abc" for the interval, leaves that property at its previous value
    /// while the call still returns true. Parsed values are not clamped.
    /// </summary>
    protected override bool Parse()
    {
        if(ResponseParameters != null && ResponseParameters.Length == 4)
        {
            if(int.TryParse(ResponseParameters[0], out int Convert_Int))
                WaterDetectMeasureInterval_DeviceActual = Convert_Int;

            if (double.TryParse(ResponseParameters[1], out double Convert_Double))
                WaterDetectThreshhold_DeviceActual = Convert_Double;

            if (int.TryParse(ResponseParameters[2], out Convert_Int))
                WaterDetectMax_DeviceActual = Convert_Int;

            if (int.TryParse(ResponseParameters[3], out Convert_Int))
                WaterDetectWarmUpDelay_DeviceActual = Convert_Int;

            return true;
        }
        else
        {
            return false;
        }
    }
}
