/*
 * Holds a 2700 instrument's pressure sensor and valve monitor settings as thirteen values that
 * travel in a fixed field order. Parse reads the inherited ResponseParameters array into the
 * protected DeviceActual properties. GetParameterValues writes those same properties back out as
 * strings in the same order. The public Display properties sit between them for editing and clamp
 * what a user enters before storing it. The DeviceActual setters are private, so from outside the
 * class values change only through Parse or a Display setter.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace WelmeTia.Devices.DataFrame;

/// <summary>
/// [Response] this.Header.Instrument + ASCII[09] + [CR + LF]
/// </summary>
public class StatusReturn2700_09_PressureSensorParameters : StatusReturn
{
    #region Properties
    /// <summary>
    /// Offsets, gains and set points for three sensors all start at 0. Each is replaced only by a
    /// field that parses, so a response that fails on one field leaves the earlier value there.
    /// </summary>
    protected double PressureSensor_01_Offset_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_01_Gain_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_02_Offset_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_02_Gain_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_03_Offset_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_03_Gain_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_01_SetPoint_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_02_SetPoint_DeviceActual { get; private set; } = 0;
    protected double PressureSensor_03_SetPoint_DeviceActual { get; private set; } = 0;
    /// <summary>
    /// Starts at 1, the lowest index the Display setter allows, so an unset or unparsed index still
    /// lies inside the 1 to 11 range.
    /// </summary>
    protected int MonitoredVavleIndex_DeviceActual { get; private set; } = 1;
    protected int AlarmTimePeriod_DeviceActual { get; private set; } = 0;
    protected int AlarmVxxOnDelay_DeviceActual { get; private set; } = 0;
    protected int MonitorTimeInterval_DeviceActual { get; private set; } = 0;
    #endregion

    /// <summary>
    /// Both constructors pass the same flag and instrument type to StatusReturn and differ only in
    /// whether the raw response arrives as bytes or text.
    /// </summary>
    public StatusReturn2700_09_PressureSensorParameters(byte[] input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700) { }
    public StatusReturn2700_09_PressureSensorParameters(string input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700) { }

    #region DisplayProperties
    /// <summary>
    /// Each Display setter turns a negative value into 0 before storing it, e.g. -2.5 becomes 0
    /// while 3.1 is kept; no upper bound is applied. The Display attribute supplies the label and
    /// description text.
    /// </summary>
    [Display(Name = "Pressure Sensor 1 Offset (0 - Undetermined) mV", Description = "Pressure Sensor 1 Offset (0 - Undetermined) mV")]
    public double PressureSensor_01_Offset_Display { get => PressureSensor_01_Offset_DeviceActual; set { if (value < 0) value = 0; PressureSensor_01_Offset_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 2 Offset (0 - Undetermined) mV", Description = "Pressure Sensor 2 Offset (0 - Undetermined) mV")]
    public double PressureSensor_02_Offset_Display { get => PressureSensor_02_Offset_DeviceActual; set { if (value < 0) value = 0; PressureSensor_02_Offset_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 3 Offset (0 - Undetermined) mV", Description = "Pressure Sensor 3 Offset (0 - Undetermined) mV")]
    public double PressureSensor_03_Offset_Display { get => PressureSensor_03_Offset_DeviceActual; set { if (value < 0) value = 0; PressureSensor_03_Offset_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 1 Gain (0 - Undetermined) Multiplier", Description = "Pressure Sensor 1 Gain (0 - Undetermined) Multiplier")]
    public double PressureSensor_01_Gain_Display { get => PressureSensor_01_Gain_DeviceActual; set { if (value < 0) value = 0; PressureSensor_01_Gain_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 2 Gain (0 - Undetermined) Multiplier", Description = "Pressure Sensor 2 Gain (0 - Undetermined) Multiplier")]
    public double PressureSensor_02_Gain_Display { get => PressureSensor_02_Gain_DeviceActual; set { if (value < 0) value = 0; PressureSensor_02_Gain_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 3 Gain (0 - Undetermined) Multiplier", Description = "Pressure Sensor 3 Gain (0 - Undetermined) Multiplier")]
    public double PressureSensor_03_Gain_Display { get => PressureSensor_03_Gain_DeviceActual; set { if (value < 0) value = 0; PressureSensor_03_Gain_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 1 Set Point (0 - Undetermined) mV", Description = "Pressure Sensor 1 Set Point (0 - Undetermined) mV")]
    public double PressureSensor_01_SetPoint_Display { get => PressureSensor_01_SetPoint_DeviceActual; set { if (value < 0) value = 0; PressureSensor_01_SetPoint_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 2 Set Point (0 - Undetermined) mV", Description = "Pressure Sensor 2 Set Point (0 - Undetermined) mV")]
    public double PressureSensor_02_SetPoint_Display { get => PressureSensor_02_SetPoint_DeviceActual; set { if (value < 0) value = 0; PressureSensor_02_SetPoint_DeviceActual = value; } }

    [Display(Name = "Pressure Sensor 3 Set Point (0 - Undetermined) mV", Description = "Pressure Sensor 3 Set Point (0 - Undetermined) mV")]
    public double PressureSensor_03_SetPoint_Display { get => PressureSensor_03_SetPoint_DeviceActual; set { if (value < 0) value = 0; PressureSensor_03_SetPoint_DeviceActual = value; } }

    /// <summary>
    /// Clamped to 1 through 11 in two steps: 0 becomes 1, 15 becomes 11, and 7 is stored as is.
    /// </summary>
    [Display(Name = "Index of the Monitored Valve (1 - 11)", Description = "Index of the Monitored Valve (1 - 11)")]
    public int MonitoredVavleIndex_Display { get => MonitoredVavleIndex_DeviceActual; set { if (value < 1) value = 1; if (value > 11) value = 11; MonitoredVavleIndex_DeviceActual = value; } }

    [Display(Name = "Alarm Time Period (0 - Undetermined) ms.", Description = "Alarm Time Period (0 - Undetermined) ms.")]
    public int AlarmTimePeriod_Display { get => AlarmTimePeriod_DeviceActual; set { if (value < 0) value = 0; AlarmTimePeriod_DeviceActual = value; } }

    [Display(Name = "Alarm of the Monitored Vavle On Delay??? (0 - Undetermined) sec.", Description = "Alarm of the Monitored Vavle On Delay??? (0 - Undetermined) sec.")]
    public int AlarmVxxOnDelay_Display { get => AlarmVxxOnDelay_DeviceActual; set { if (value < 0) value = 0; AlarmVxxOnDelay_DeviceActual = value; } }

    [Display(Name = "Time Interval of Valve Monitoring (0 - Undetermined) sec.", Description = "Time Interval of Valve Monitoring (0 - Undetermined) sec.")]
    public int MonitorTimeInterval_Display { get => MonitorTimeInterval_DeviceActual; set { if (value < 0) value = 0; MonitorTimeInterval_DeviceActual = value; } }
    #endregion

    /// <summary>
    /// Builds 13 strings in the exact order Parse reads them, so a value parsed from field n is
    /// written back at position n. Doubles go through DoubleToString with precision 3 and integers
    /// through ToString. The set points run sensor 3, 2, 1 at positions 6 to 8, the reverse of the
    /// offset and gain pairs.
    /// </summary>
    public override string[] GetParameterValues()
    {
        return new List<string>
        {
            DoubleToString(PressureSensor_01_Offset_DeviceActual, 3), //mV
            DoubleToString(PressureSensor_01_Gain_DeviceActual, 3), //Multiplier   
            DoubleToString(PressureSensor_02_Offset_DeviceActual, 3), //mV
            DoubleToString(PressureSensor_02_Gain_DeviceActual, 3), //Multiplier   
            DoubleToString(PressureSensor_03_Offset_DeviceActual, 3), //mV
            DoubleToString(PressureSensor_03_Gain_DeviceActual, 3), //Multiplier   
            DoubleToString(PressureSensor_03_SetPoint_DeviceActual, 3), // mV
            DoubleToString(PressureSensor_02_SetPoint_DeviceActual, 3), // mV
            DoubleToString(PressureSensor_01_SetPoint_DeviceActual, 3), // mV
            MonitoredVavleIndex_DeviceActual.ToString(), //valve index
            AlarmTimePeriod_DeviceActual.ToString(), // ms.
            AlarmVxxOnDelay_DeviceActual.ToString(), // sec.
            MonitorTimeInterval_DeviceActual.ToString() // sec.
        }.ToArray();
    }

    /// <summary>
    /// Accepts only a ResponseParameters array of exactly 13 entries; null or any other count
    /// returns false without touching any value.
    /// </summary>
    protected override bool Parse()
    {
        if(ResponseParameters != null && ResponseParameters.Length == 13)
        {
            // Each field is parsed on its own with TryParse. A field that does not parse, such as
            // an empty string, is skipped and only that property keeps its old value, while the
            // call still returns true.
            if(double.TryParse(ResponseParameters[0], out double Convert_Double))
                PressureSensor_01_Offset_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[1], out Convert_Double))
                PressureSensor_01_Gain_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[2], out Convert_Double))
                PressureSensor_02_Offset_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[3], out Convert_Double))
                PressureSensor_02_Gain_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[4], out Convert_Double))
                PressureSensor_03_Offset_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[5], out Convert_Double))
                PressureSensor_03_Gain_DeviceActual = Convert_Double;

            // Fields 6, 7 and 8 hold the set points in reverse sensor order: field 6 goes to
            // sensor 3 and field 8 to sensor 1.
            if (double.TryParse(ResponseParameters[6], out Convert_Double))
                PressureSensor_03_SetPoint_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[7], out Convert_Double))
                PressureSensor_02_SetPoint_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[8], out Convert_Double))
                PressureSensor_01_SetPoint_DeviceActual = Convert_Double;

            // Parsed values bypass the Display clamping, so a device reply of 0 or 20 for the
            // valve index, or a negative offset, is stored unchanged.
            if(int.TryParse(ResponseParameters[9], out int Convert_Int))
                MonitoredVavleIndex_DeviceActual = Convert_Int;

            if (int.TryParse(ResponseParameters[10], out Convert_Int))
                AlarmTimePeriod_DeviceActual = Convert_Int;

            if (int.TryParse(ResponseParameters[11], out Convert_Int))
                AlarmVxxOnDelay_DeviceActual = Convert_Int;

            if (int.TryParse(ResponseParameters[12], out Convert_Int))
                MonitorTimeInterval_DeviceActual = Convert_Int;

            // true means the field count matched, not that every field parsed.
            return true;
        }
        else
        {
            return false;
        }
    }
}
