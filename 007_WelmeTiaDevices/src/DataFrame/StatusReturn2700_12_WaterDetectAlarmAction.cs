/*
 * Holds the fail-safe states of the 2700 instrument's 11 valves and four heater setpoints in a
 * 17-field layout. Parse reads the inherited ResponseParameters array: fields 0 to 3 become heater
 * setpoints and fields 4 to 14 valve states, while fields 15 and 16 are counted but not read.
 * GetParameterValues writes the same layout back, with two constant zeros in the last two
 * positions. Valve states are plain public properties. Heater setpoints pass through Display
 * setters that clamp negatives to 0.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace WelmeTia.Devices.DataFrame;
public class StatusReturn2700_12_WaterDetectAlarmAction : StatusReturn
{
    #region DisplayProperties
    /// <summary>
    /// Valve properties have public setters and no range to keep, so any bool can be set directly;
    /// each is written out through BoolToIntString.
    /// </summary>
    [Display(Name = "Valve 01 Sample Infuse Fail-safe State ON/OFF", Description = "Valve 01 Sample Infuse Fail-safe State ON/OFF")]
    public bool Vavle_01_IdleState { get; set; } = false;

    [Display(Name = "Valve 02 Syringe Waste Fail-safe State ON/OFF", Description = "Valve 02 Syringe Waste Fail-safe State ON/OFF")]
    public bool Vavle_02_IdleState { get; set; } = false;

    [Display(Name = "Valve 03 Sparger Drain Fail-safe State ON/OFF", Description = "Valve 03 Sparger Drain Fail-safe State ON/OFF")]
    public bool Vavle_03_IdleState { get; set; } = false;

    [Display(Name = "Valve 04 Sparger Supply Fail-safe State ON/OFF", Description = "Valve 04 Sparger Supply Fail-safe State ON/OFF")]
    public bool Vavle_04_IdleState { get; set; } = false;

    [Display(Name = "Valve 05 Sparger Outlet Fail-safe State ON/OFF", Description = "Valve 05 Sparger Outlet Fail-safe State ON/OFF")]
    public bool Vavle_05_IdleState { get; set; } = false;

    [Display(Name = "Valve 06 Sparger Bypass Fail-safe State ON/OFF", Description = "Valve 06 Sparger Bypass Fail-safe State ON/OFF")]
    public bool Vavle_06_IdleState { get; set; } = false;

    [Display(Name = "Valve 07 Trap Load Fail-safe State ON/OFF", Description = "Valve 07 Trap Load Fail-safe State ON/OFF")]
    public bool Vavle_07_IdleState { get; set; } = false;

    [Display(Name = "Valve 08 Trap Backflush HPR Fail-safe State ON/OFF", Description = "Valve 08 Trap Backflush HPR Fail-safe State ON/OFF")]
    public bool Vavle_08_IdleState { get; set; } = false;

    [Display(Name = "Valve 09 Trap Backflush Vent Fail-safe State ON/OFF", Description = "Valve 09 Trap Backflush Vent Fail-safe State ON/OFF")]
    public bool Vavle_09_IdleState { get; set; } = false;

    [Display(Name = "Valve 10 Load/Inject Fail-safe State ON/OFF", Description = "Valve 10 Load/Inject Fail-safe State ON/OFF")]
    public bool Vavle_10_IdleState { get; set; } = false;

    [Display(Name = "Valve 11 Auto-Gas Fail-safe State ON/OFF", Description = "Valve 11 Auto-Gas Fail-safe State ON/OFF")]
    public bool Vavle_11_IdleState { get; set; } = false;

    /// <summary>
    /// Heater setpoints start at 0 and have private setters, so only Parse and the Display setters
    /// below change them.
    /// </summary>
    protected double TrapHeaterSetpoint_DeviceActual { get; private set; } = 0;
    protected double GCOvenHeaterSetpoint_DeviceActual { get; private set; } = 0;
    protected double PyroHeaterSetpoint_DeviceActual { get; private set; } = 0;
    protected double HotPlateHeaterSetpoint_DeviceActual { get; private set; } = 0;

    /// <summary>
    /// Get-only and fixed at 0, these fill the last two output positions so GetParameterValues
    /// emits 17 entries, the same count Parse requires.
    /// </summary>
    protected int NotUsed_01 { get; } = 0;
    protected int NotUsed_02 { get; } = 0;
    #endregion

    /// <summary>
    /// Both constructors forward to StatusReturn with the same flag and instrument type, taking the
    /// response as bytes or text.
    /// </summary>
    public StatusReturn2700_12_WaterDetectAlarmAction(byte[] input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700) { }
    public StatusReturn2700_12_WaterDetectAlarmAction(string input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700) { }
    #region DisplayProperties
    /// <summary>
    /// Each heater Display setter turns a negative value into 0, e.g. -5 becomes 0 while 120.5 is
    /// kept; there is no upper limit.
    /// </summary>
    [Display(Name = "Trap Heater Faile-safe Setpoint (0 - Undetermined) °C", Description = "Trap Heater Faile-safe Setpoint (0 - Undetermined) °C")]
    public double TrapHeaterSetpoint_Display { get => TrapHeaterSetpoint_DeviceActual; set { if (value < 0) value = 0; TrapHeaterSetpoint_DeviceActual = value; } }

    [Display(Name = "GC Oven Heater Faile-safe Setpoint (0 - Undetermined) °C", Description = "GC Oven Heater Faile-safe Setpoint (0 - Undetermined) °C")]
    public double GCOvenHeaterSetpoint_Display { get => GCOvenHeaterSetpoint_DeviceActual; set { if (value < 0) value = 0; GCOvenHeaterSetpoint_DeviceActual = value; } }

    [Display(Name = "Pyro Heater Faile-safe Setpoint (0 - Undetermined) °C", Description = "Pyro Heater Faile-safe Setpoint (0 - Undetermined) °C")]
    public double PyroHeaterSetpoint_Display { get => PyroHeaterSetpoint_DeviceActual; set { if (value < 0) value = 0; PyroHeaterSetpoint_DeviceActual = value; } }

    [Display(Name = "Hot Plate Heater Faile-safe Setpoint (0 - Undetermined) °C", Description = "Hot Plate Heater Faile-safe Setpoint (0 - Undetermined) °C")]
    public double HotPlateHeaterSetpoint_Display { get => HotPlateHeaterSetpoint_DeviceActual; set { if (value < 0) value = 0; HotPlateHeaterSetpoint_DeviceActual = value; } }
    #endregion

    /// <summary>
    /// Heater setpoints use DoubleToString with precision 1, then valves 1 to 11 follow in order,
    /// then the two zero placeholders. Each position matches the field index Parse reads.
    /// </summary>
    public override string[] GetParameterValues()
    {
        return new List<string>
        {
            DoubleToString(TrapHeaterSetpoint_DeviceActual, 1), //°C
            DoubleToString(GCOvenHeaterSetpoint_DeviceActual, 1), //°C
            DoubleToString(PyroHeaterSetpoint_DeviceActual, 1), //°C
            DoubleToString(HotPlateHeaterSetpoint_DeviceActual, 1), //°C

            BoolToIntString(Vavle_01_IdleState), // 01
            BoolToIntString(Vavle_02_IdleState), // 02
            BoolToIntString(Vavle_03_IdleState), // 03
            BoolToIntString(Vavle_04_IdleState), // 04
            BoolToIntString(Vavle_05_IdleState), // 05
            BoolToIntString(Vavle_06_IdleState), // 06
            BoolToIntString(Vavle_07_IdleState), // 07
            BoolToIntString(Vavle_08_IdleState), // 08
            BoolToIntString(Vavle_09_IdleState), // 09
            BoolToIntString(Vavle_10_IdleState), // 10
            BoolToIntString(Vavle_11_IdleState), // 11

            NotUsed_01.ToString(),
            NotUsed_02.ToString()

        }.ToArray();
    }

    /// <summary>
    /// Requires exactly 17 fields; null or any other count returns false and leaves every value
    /// untouched.
    /// </summary>
    protected override bool Parse()
    {
        if(ResponseParameters != null && ResponseParameters.Length == 17)
        {
            // Heater fields use TryParse, so one that does not parse keeps its previous value;
            // parsed values are stored without the Display clamping.
            if (double.TryParse(ResponseParameters[0], out double Convert_Double))
                TrapHeaterSetpoint_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[1], out Convert_Double))
                GCOvenHeaterSetpoint_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[2], out Convert_Double))
                PyroHeaterSetpoint_DeviceActual = Convert_Double;

            if (double.TryParse(ResponseParameters[3], out Convert_Double))
                HotPlateHeaterSetpoint_DeviceActual = Convert_Double;

            // Unlike the heaters, valve fields are always assigned. After trimming, only the exact
            // text "1" gives true, so "0", "01", "" or "ON" all give false and overwrite any
            // earlier true.
            Vavle_01_IdleState = ResponseParameters[4].Trim().Equals("1");
            Vavle_02_IdleState = ResponseParameters[5].Trim().Equals("1");
            Vavle_03_IdleState = ResponseParameters[6].Trim().Equals("1");
            Vavle_04_IdleState = ResponseParameters[7].Trim().Equals("1");
            Vavle_05_IdleState = ResponseParameters[8].Trim().Equals("1");
            Vavle_06_IdleState = ResponseParameters[9].Trim().Equals("1");
            Vavle_07_IdleState = ResponseParameters[10].Trim().Equals("1");
            Vavle_08_IdleState = ResponseParameters[11].Trim().Equals("1");
            Vavle_09_IdleState = ResponseParameters[12].Trim().Equals("1");
            Vavle_10_IdleState = ResponseParameters[13].Trim().Equals("1");
            Vavle_11_IdleState = ResponseParameters[14].Trim().Equals("1");
            // Fields 15 and 16 are never read. The result is true whenever the count matched, even
            // if some heater fields failed to parse.
            return true;
        }
        else
        {
            return false;
        }
    }
}
