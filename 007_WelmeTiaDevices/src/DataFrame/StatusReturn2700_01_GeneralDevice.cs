/*
 * Models three fixed-layout status replies from a 2700-type instrument: general device identity,
 * auxiliary port settings, detector port and lamp limits, and idle states of heaters, valves and
 * fans. Each class passes its raw response, as text or bytes, to the StatusReturn base and reads
 * back the base's ResponseParameters array in Parse. Parse accepts a reply only when the parameter
 * count is exact, and it copies each position into a protected field. Where a class also builds
 * values in GetParameterValues, it emits them in the same order that Parse reads them, so parsed
 * or edited values can be sent back in the device's layout. The public Display properties clamp
 * user input, while Parse writes the device values directly.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace WelmeTia.Devices.DataFrame
{
    #region NEW StatusReturns Cmd(s) for 2700

    /// <summary>
    /// Holds the eight identity strings of a 2700 general device reply; unlike the other classes
    /// here it exposes them read-only and produces no outgoing parameters.
    /// </summary>
    public class StatusReturn2700_01_GeneralDevice : StatusReturn
    {
        /// <summary>
        /// This and the seven string properties below are set only by Parse, from parameters 0
        /// through 7 in declaration order; until a reply with exactly eight parameters is parsed,
        /// each stays an empty string.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Display(Name = "Hardware Serial Number", Description = "Hardware Serial Number")]
        public string HardwareSerialNumber { get; private set; } = string.Empty;

        [System.ComponentModel.DataAnnotations.Display(Name = "Firmware Revision", Description = "Firmware Revision")]
        public string FirmwareRevision { get; private set; } = string.Empty;

        [System.ComponentModel.DataAnnotations.Display(Name = "Device Code", Description = "Device Code")]
        public string DeviceCode { get; private set; } = string.Empty;

        [System.ComponentModel.DataAnnotations.Display(Name = "Escape Code", Description = "Escape Code")]
        public string EscapeCode { get; private set; } = string.Empty;

        [System.ComponentModel.DataAnnotations.Display(Name = "Firmware Model", Description = "Firmware Model")]
        public string FirmwareModel { get; private set; } = string.Empty;

        [System.ComponentModel.DataAnnotations.Display(Name = "Hardware Model", Description = "Hardware Model")]
        public string HardwareModel { get; private set; } = string.Empty;

        [System.ComponentModel.DataAnnotations.Display(Name = "Hardware Version", Description = "Hardware Version")]
        public string HardwareVersion { get; private set; } = string.Empty;

        [System.ComponentModel.DataAnnotations.Display(Name = "Protocol Version", Description = "Protocol Version")]
        public string ProtocolVersion { get; private set; } = string.Empty;

        /// <summary>
        /// Both constructors pass the response together with the 2700 instrument type to the base;
        /// this class passes false as the second base argument, where the other classes in this
        /// file pass true.
        /// </summary>
        public StatusReturn2700_01_GeneralDevice(string resBody) : base(resBody, false, Types.InstrumentTypeOf26002700.Instrument2700) { }

        public StatusReturn2700_01_GeneralDevice(byte[] resBody) : base(resBody, false, Types.InstrumentTypeOf26002700.Instrument2700) { }

        /// <summary>
        /// Returns an empty array, so this reply supplies no values to write back, in contrast to
        /// the other classes here, which rebuild their parsed fields.
        /// </summary>
        public override string[] GetParameterValues()
        {
            return Array.Empty<string>();
        }

        protected override bool Parse()
        {
            // A null array or any count other than eight, for example seven or nine entries,
            // returns false and leaves every property at its previous value.
            if (ResponseParameters != null && ResponseParameters.Length == 8)
            {
                // Entries are copied verbatim with no trimming or validation, so surrounding
                // spaces from the device survive into the properties.
                HardwareSerialNumber = ResponseParameters[0];
                FirmwareRevision = ResponseParameters[1];
                DeviceCode = ResponseParameters[2];
                EscapeCode = ResponseParameters[3];
                FirmwareModel = ResponseParameters[4];
                HardwareModel = ResponseParameters[5];
                HardwareVersion = ResponseParameters[6];
                ProtocolVersion = ResponseParameters[7];
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// Auxiliary COM port settings: baud rate, parity, data bits, stop bits and flow control,
    /// parsed from and written back as a five-entry parameter list.
    /// </summary>
    public class StatusReturn2700_03_AuxPortChar : StatusReturn
    {
        /// <summary>
        /// Parity, stop bits and flow control have public setters with no range check; only the
        /// numeric settings below go through clamping Display properties.
        /// </summary>
        [System.ComponentModel.DataAnnotations.Display(Name = "Aux COM Port Parity", Description = "Aux COM Port Parity")]
        public System.IO.Ports.Parity AuxCOMPort_Parity { get; set; } = System.IO.Ports.Parity.None;

        [System.ComponentModel.DataAnnotations.Display(Name = "Aux COM Port Stop Bits", Description = "Aux COM Port Stop Bits")]
        public System.IO.Ports.StopBits AuxCOMPort_StopBits { get; set; } = System.IO.Ports.StopBits.One;

        [System.ComponentModel.DataAnnotations.Display(Name = "Aux COM Port Flow Control", Description = "Aux COM Port Flow Control ON/OFF")]
        public bool AuxCOMPort_FlowControl { get; set; } = false;

        /// <summary>
        /// The protected DeviceActual value holds what the device reported or what the user set;
        /// the Display property wraps it so editors see one value but writes are clamped.
        /// </summary>
        protected int AuxCOMPort_BaudRate_DeviceActual { get; private set; } = 9600;
        [System.ComponentModel.DataAnnotations.Display(Name = "Aux COM Port Baud Rate (2400 - 115200)", Description = "Aux COM Port Baud Rate (2400 - 115200)")]
        public int AuxCOMPort_BaudRate_Display
        {
            get
            {
                return AuxCOMPort_BaudRate_DeviceActual;
            }
            set
            {
                // Clamps into 2400 to 115200: setting 1200 stores 2400, setting 230400 stores
                // 115200, and 19200 is kept as is. Parse writes the backing value directly, so a
                // reported value outside this range is kept until the next set.
                if (value < 2400) value = 2400;
                if (value > 115200) value = 115200;
                AuxCOMPort_BaudRate_DeviceActual = value;
            }
        }

        protected int AuxCOMPort_DataBits_DeviceActual { get; private set; } = 8;
        [System.ComponentModel.DataAnnotations.Display(Name = "Aux COM Port Data Bits (5 - 8)", Description = "Aux COM Port Data Bits (5 - 8)")]
        public int AuxCOMPort_DataBits_Display
        {
            get
            {
                return AuxCOMPort_DataBits_DeviceActual;
            }
            set
            {
                // Clamps into 5 to 8: setting 9 stores 8 and setting 4 stores 5.
                if (value < 5) value = 5;
                if (value > 8) value = 8;
                AuxCOMPort_DataBits_DeviceActual = value;
            }
        }

        /// <summary>
        /// Both constructors differ only in whether the response arrives as bytes or as text.
        /// </summary>
        public StatusReturn2700_03_AuxPortChar(byte[] input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700)
        {
        }

        public StatusReturn2700_03_AuxPortChar(string input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700)
        {
        }

        public override string[] GetParameterValues()
        {
            // Order matches the indices Parse reads: baud, parity, data bits, stop bits, flow
            // control; flow control is written as "1" or "0", the same text Parse treats as on or
            // off.
            List<string> res = new()
            {
                AuxCOMPort_BaudRate_DeviceActual.ToString(),
                ParityToString(AuxCOMPort_Parity),
                AuxCOMPort_DataBits_DeviceActual.ToString(),
                StopBitsToString(AuxCOMPort_StopBits),
                AuxCOMPort_FlowControl?"1":"0"
            };
            return res.ToArray();
        }

        protected override bool Parse()
        {
            // Requires exactly five parameters; otherwise returns false and keeps every setting
            // unchanged.
            if (ResponseParameters != null && ResponseParameters.Length == 5)
            {
                // A failed TryParse leaves the previous value, which is 9600 on a fresh object;
                // int.TryParse uses the current culture and rejects text such as "9600.0".
                if (int.TryParse(ResponseParameters[0], out int targetInt)) AuxCOMPort_BaudRate_DeviceActual = targetInt;
                // Parity and stop bits are converted by the base helpers StringToParity and
                // StringTpStopBits, so what an unexpected text maps to depends on those helpers.
                AuxCOMPort_Parity = StringToParity(ResponseParameters[1]);
                if (int.TryParse(ResponseParameters[2], out targetInt)) AuxCOMPort_DataBits_DeviceActual = targetInt;
                AuxCOMPort_StopBits = StringTpStopBits(ResponseParameters[3]);
                // Flow control is on only when the trimmed entry is exactly "1"; "0", an empty
                // string or "ON" all give false.
                AuxCOMPort_FlowControl = ResponseParameters[4].Trim().Equals("1");
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// Detector COM port settings plus lamp voltage, current, temperature and Dout limits and a
    /// detector check interval, parsed from and written back as thirteen parameters.
    /// </summary>
    public class StatusReturn2700_06_DetectorAndLampLimits : StatusReturn
    {
        [System.ComponentModel.DataAnnotations.Display(Name = "Detector COM Port Parity", Description = "Detector COM Port Parity")]
        public System.IO.Ports.Parity DetectotCOMPort_Parity { get; set; } = System.IO.Ports.Parity.None;

        [System.ComponentModel.DataAnnotations.Display(Name = "Detector COM Port Stop Bits", Description = "Detector COM Port Stop Bits")]
        public System.IO.Ports.StopBits DetectotCOMPort_StopBits { get; set; } = System.IO.Ports.StopBits.One;

        /// <summary>
        /// Same 2400 to 115200 clamp as the auxiliary port: 600 becomes 2400.
        /// </summary>
        protected int DetectotCOMPort_BaudRate_DeviceActual { get; private set; } = 9600;
        [System.ComponentModel.DataAnnotations.Display(Name = "Detector COM Port Baud Rate (2400 - 115200)", Description = "Detector COM Port Baud Rate (2400 - 115200)")]
        public int DetectotCOMPort_BaudRate_Display
        {
            get
            {
                return DetectotCOMPort_BaudRate_DeviceActual;
            }
            set
            {
                if (value < 2400) value = 2400;
                if (value > 115200) value = 115200;
                DetectotCOMPort_BaudRate_DeviceActual = value;
            }
        }

        /// <summary>
        /// Same 5 to 8 clamp as the auxiliary port.
        /// </summary>
        protected int DetectotCOMPort_DataBits_DeviceActual { get; private set; } = 8;
        [System.ComponentModel.DataAnnotations.Display(Name = "Detector COM Port Data Bits (5 - 8)", Description = "Detector COM Port Data Bits (5 - 8)")]
        public int DetectotCOMPort_DataBits_Display
        {
            get
            {
                return DetectotCOMPort_DataBits_DeviceActual;
            }
            set
            {
                if (value < 5) value = 5;
                if (value > 8) value = 8;
                DetectotCOMPort_DataBits_DeviceActual = value;
            }
        }

        /// <summary>
        /// Each lamp limit only has a lower bound of zero: setting -3.5 stores 0, while any
        /// positive value, however large, is kept.
        /// </summary>
        protected double LampVoltageMax_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Voltage Maximum (0 - Undetermined) mV", Description = "Lamp Voltage Maximum (0 - Undetermined) mV")]
        public double LampVoltageMax_Display
        {
            get
            {
                return LampVoltageMax_DeviceActual;
            }
            set
            {
                // Negative input is raised to zero before storing; no upper limit is applied.
                if (value < 0) value = 0;
                LampVoltageMax_DeviceActual = value;
            }
        }

        protected double LampVoltageMin_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Voltage Minimum (0 - Undetermined) mV", Description = "Lamp Voltage Minimum (0 - Undetermined) mV")]
        public double LampVoltageMin_Display
        {
            get
            {
                return LampVoltageMin_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                LampVoltageMin_DeviceActual = value;
            }
        }

        protected double LampCurrentMin_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Current Minimum (0 - Undetermined) mA", Description = "Lamp Current Minimum (0 - Undetermined) mA")]
        public double LampCurrentMin_Display
        {
            get
            {
                return LampCurrentMin_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                LampCurrentMin_DeviceActual = value;
            }
        }

        protected double LampTemperatureMin_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Temperature Minimum (0 - Undetermined) °C", Description = "Lamp Temperature Minimum (0 - Undetermined) °C")]
        public double LampTemperatureMin_Display
        {
            get
            {
                return LampTemperatureMin_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                LampTemperatureMin_DeviceActual = value;
            }
        }

        protected double LampDoutMin_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Dout Minimum (0 - Undetermined) mV", Description = "Lamp Dout Minimum (0 - Undetermined) mV")]
        public double LampDoutMin_Display
        {
            get
            {
                return LampDoutMin_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                LampDoutMin_DeviceActual = value;
            }
        }

        /// <summary>
        /// The check interval is an integer, unlike the lamp limits, and is clamped only below at
        /// zero.
        /// </summary>
        protected int DetectorCheckTimeInterval_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Time Interval To Check Detector Value (0 - Undetermined) Sec.", Description = "Time Interval To Check Detector Value (0 - Undetermined) Sec.")]
        public int DetectorCheckTimeInterval_Display
        {
            get
            {
                return DetectorCheckTimeInterval_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                DetectorCheckTimeInterval_DeviceActual = value;
            }
        }

        /// <summary>
        /// The maximum limits are declared after the interval because their storage follows the
        /// device's parameter order, which places the three maxima at positions 10 to 12.
        /// </summary>
        protected double LampCurrentMax_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Current Maximum (0 - Undetermined) mA", Description = "Lamp Current Maximum (0 - Undetermined) mA")]
        public double LampCurrentMax_Display
        {
            get
            {
                return LampCurrentMax_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                LampCurrentMax_DeviceActual = value;
            }
        }

        protected double LampTemperatureMax_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Temperature Maximum (0 - Undetermined) °C", Description = "Lamp Temperature Maximum (0 - Undetermined) °C")]
        public double LampTemperatureMax_Display
        {
            get
            {
                return LampTemperatureMax_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                LampTemperatureMax_DeviceActual = value;
            }
        }

        protected double LampDoutMax_DeviceActual { get; private set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Lamp Dout Maximum (0 - Undetermined) mV", Description = "Lamp Dout Maximum (0 - Undetermined) mV")]
        public double LampDoutMax_Display
        {
            get
            {
                return LampDoutMax_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                LampDoutMax_DeviceActual = value;
            }
        }

        public StatusReturn2700_06_DetectorAndLampLimits(byte[] input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700)
        {
        }

        public StatusReturn2700_06_DetectorAndLampLimits(string input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700)
        {
        }

        public override string[] GetParameterValues()
        {
            // Entries follow the thirteen device positions, so the mixed order of minima, interval
            // and maxima must not be rearranged; every lamp limit goes through DoubleToString with
            // 2 as its second argument.
            List<string> res = new()
            {
                DetectotCOMPort_BaudRate_DeviceActual.ToString(),
                ParityToString(DetectotCOMPort_Parity),
                DetectotCOMPort_DataBits_DeviceActual.ToString(),
                StopBitsToString(DetectotCOMPort_StopBits),
                DoubleToString(LampVoltageMax_DeviceActual, 2),
                DoubleToString(LampVoltageMin_DeviceActual, 2),
                DoubleToString(LampCurrentMin_DeviceActual, 2),
                DoubleToString(LampTemperatureMin_DeviceActual, 2),
                DoubleToString(LampDoutMin_DeviceActual, 2),
                DetectorCheckTimeInterval_DeviceActual.ToString(),
                DoubleToString(LampCurrentMax_DeviceActual, 2),
                DoubleToString(LampTemperatureMax_DeviceActual, 2),
                DoubleToString(LampDoutMax_DeviceActual, 2)
            };
            return res.ToArray();
        }

        protected override bool Parse()
        {
            // Requires exactly thirteen parameters; any other count returns false and changes
            // nothing.
            if (ResponseParameters != null && ResponseParameters.Length == 13)
            {
                if (int.TryParse(ResponseParameters[0], out int targetInt)) DetectotCOMPort_BaudRate_DeviceActual = targetInt;
                DetectotCOMPort_Parity = StringToParity(ResponseParameters[1]);
                if (int.TryParse(ResponseParameters[2], out targetInt)) DetectotCOMPort_DataBits_DeviceActual = targetInt;
                DetectotCOMPort_StopBits = StringTpStopBits(ResponseParameters[3]);
                // targetDouble is reused for every lamp value; each successful TryParse overwrites
                // it and sets one field, and a failed one leaves only that field unchanged, so one
                // bad entry does not disturb the others.
                if (double.TryParse(ResponseParameters[4], out double targetDouble)) LampVoltageMax_DeviceActual = targetDouble;
                if (double.TryParse(ResponseParameters[5], out targetDouble)) LampVoltageMin_DeviceActual = targetDouble;
                if (double.TryParse(ResponseParameters[6], out targetDouble)) LampCurrentMin_DeviceActual = targetDouble;
                if (double.TryParse(ResponseParameters[7], out targetDouble)) LampTemperatureMin_DeviceActual = targetDouble;
                if (double.TryParse(ResponseParameters[8], out targetDouble)) LampDoutMin_DeviceActual = targetDouble;
                // The interval is parsed as an integer, so a reported "2.5" fails and the previous
                // interval stays.
                if (int.TryParse(ResponseParameters[9], out targetInt)) DetectorCheckTimeInterval_DeviceActual = targetInt;
                if (double.TryParse(ResponseParameters[10], out targetDouble)) LampCurrentMax_DeviceActual = targetDouble;
                if (double.TryParse(ResponseParameters[11], out targetDouble)) LampTemperatureMax_DeviceActual = targetDouble;
                if (double.TryParse(ResponseParameters[12], out targetDouble)) LampDoutMax_DeviceActual = targetDouble;
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// Idle-state settings: four heater temperatures, eleven valve states, GC oven fan speed and
    /// booster fan, laid out as 25 device parameters, some of them fixed placeholders.
    /// </summary>
    public class StatusReturn2700_08_IdleState : StatusReturn
    {
        /// <summary>
        /// The public Max constant caps the Display setter: setting 12500 stores 10000 and setting
        /// -5 stores 0. Parse bypasses this cap and stores whatever the device reports.
        /// </summary>
        public const double TrapHeaterIdleTemperature_Max = 10000;
        protected double TrapHeaterIdleTemperature_DeviceActual { get; set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Trap Heater Idle Temperature (0 - Undetermined) °C", Description = "Trap Heater Idle Temperature (0 - Undetermined) °C")]
        public double TrapHeaterIdleTemperature_Display
        {
            get
            {
                return TrapHeaterIdleTemperature_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                if (value > TrapHeaterIdleTemperature_Max) value = TrapHeaterIdleTemperature_Max;
                TrapHeaterIdleTemperature_DeviceActual = value;
            }
        }

        /// <summary>
        /// Same 0 to 10000 clamp as the trap heater, using its own constant.
        /// </summary>
        public const double GCOvenHeaterIdleTemperature_Max = 10000;
        protected double GCOvenHeaterIdleTemperature_DeviceActual { get; set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "GC Oven Heater Idle Temperature (0 - Undetermined) °C", Description = "GC Oven Heater Idle Temperature (0 - Undetermined) °C")]
        public double GCOvenHeaterIdleTemperature_Display
        {
            get
            {
                return GCOvenHeaterIdleTemperature_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                if (value > GCOvenHeaterIdleTemperature_Max) value = GCOvenHeaterIdleTemperature_Max;
                GCOvenHeaterIdleTemperature_DeviceActual = value;
            }
        }

        /// <summary>
        /// Same 0 to 10000 clamp, applied to the pyro heater value.
        /// </summary>
        public const double PyroHeaterIdleTemperature_Max = 10000;
        protected double PyroHeaterIdleTemperature_DeviceActual { get; set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Pyro Heater Idle Temperature (0 - Undetermined) °C", Description = "Pyro Heater Idle Temperature (0 - Undetermined) °C")]
        public double PyroHeaterIdleTemperature_Display
        {
            get
            {
                return PyroHeaterIdleTemperature_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                if (value > PyroHeaterIdleTemperature_Max) value = PyroHeaterIdleTemperature_Max;
                PyroHeaterIdleTemperature_DeviceActual = value;
            }
        }

        /// <summary>
        /// Same 0 to 10000 clamp, applied to the hot plate heater value.
        /// </summary>
        public const double HotPlateHeaterIdleTemperature_Max = 10000;
        protected double HotPlateHeaterIdleTemperature_DeviceActual { get; set; } = 0;
        [System.ComponentModel.DataAnnotations.Display(Name = "Hot Plate Heater Idle Temperature (0 - Undetermined) °C", Description = "Hot Plate Heater Idle Temperature (0 - Undetermined) °C")]
        public double HotPlateHeaterIdleTemperature_Display
        {
            get
            {
                return HotPlateHeaterIdleTemperature_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                if (value > HotPlateHeaterIdleTemperature_Max) value = HotPlateHeaterIdleTemperature_Max;
                HotPlateHeaterIdleTemperature_DeviceActual = value;
            }
        }

        /// <summary>
        /// The eleven valve flags map to parameters 4 through 14 in numeric order; each is written
        /// as an integer string and read as on only for "1".
        /// </summary>
        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 01 Sample Infuse Select (3-way)", Description = "Valve 01 Sample Infuse Select (3-way) ON/OFF")]
        public bool Vavle_01_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 02 Syringe Waste Select (3-way)", Description = "Valve 02 Syringe Waste Select (3-way) ON/OFF")]
        public bool Vavle_02_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 03 Sparger Drain", Description = "Valve 03 Sparger Drain ON/OFF")]
        public bool Vavle_03_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 04 Sparger Supply", Description = "Valve 04 Sparger Supply ON/OFF")]
        public bool Vavle_04_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 05 Sparger Outlet Select (3-way)", Description = "Valve 05 Sparger Outlet Select (3-way) ON/OFF")]
        public bool Vavle_05_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 06 Sparger Bypass Select (3-way)", Description = "Valve 06 Sparger Bypass Select (3-way) ON/OFF")]
        public bool Vavle_06_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 07 Trap Load Vent", Description = "Valve 07 Trap Load Vent ON/OFF")]
        public bool Vavle_07_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 08 Trap Backflush (HPR)", Description = "Valve 08 Trap Backflush (HPR) ON/OFF")]
        public bool Vavle_08_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 09 Trap Backflush Vent", Description = "Valve 09 Trap Backflush Vent ON/OFF")]
        public bool Vavle_09_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 10 Load/Inject", Description = "Valve 10 Load/Inject ON/OFF")]
        public bool Vavle_10_IdleState { get; set; } = false;

        [System.ComponentModel.DataAnnotations.Display(Name = "Valve 11 Auto-Gas Shutoff", Description = "Valve 11 Auto-Gas Shutoff ON/OFF")]
        public bool Vavle_11_IdleState { get; set; } = false;

        /// <summary>
        /// Get-only fields that are always zero; they fill parameters 15 and 16 so that later
        /// entries keep their device positions, and Parse never reads those positions.
        /// </summary>
        protected int NotUsed_01 { get; } = 0;
        protected int NotUsed_02 { get; } = 0;

        /// <summary>
        /// Stored as int but exposed as long; the setter clamps to 0 to 10000 before the cast, so
        /// the cast cannot overflow: setting 5,000,000,000 stores 10000.
        /// </summary>
        protected int GCOvenFanIdleSpeed_DeviceActual { get; set; } = 0;
        public const int GCOvenFanIdleSpeed_Max = 10000;
        [System.ComponentModel.DataAnnotations.Display(Name = "GC Oven Fan Idle Speed (0 - Undetermined) r/min(RPM)", Description = "GC Oven Fan Idle Speed (0 - Undetermined)  r/min(RPM)")]
        public long GCOvenFanIdleSpeed_Display
        {
            get
            {
                return GCOvenFanIdleSpeed_DeviceActual;
            }
            set
            {
                if (value < 0) value = 0;
                if (value > GCOvenFanIdleSpeed_Max) value = GCOvenFanIdleSpeed_Max;
                GCOvenFanIdleSpeed_DeviceActual = (int)value;
            }
        }

        /// <summary>
        /// Fixed zero placeholders for parameters 18 through 21, between the fan speed and the
        /// booster fan.
        /// </summary>
        protected int NotUsed_03 { get; } = 0;
        protected int NotUsed_04 { get; } = 0;
        protected int NotUsed_05 { get; } = 0;
        protected int NotUsed_06 { get; } = 0;

        /// <summary>
        /// Booster fan state is parameter 22, written as an integer string and read as on only for
        /// "1".
        /// </summary>
        [System.ComponentModel.DataAnnotations.Display(Name = "Booster Fan", Description = "Booster Fan ON/OFF")]
        public bool BoosterFanIdleState { get; set; } = false;

        /// <summary>
        /// Fixed zero placeholders for the last two positions, 23 and 24.
        /// </summary>
        protected int NotUsed_07 { get; } = 0;
        protected int NotUsed_08 { get; } = 0;

        public StatusReturn2700_08_IdleState(byte[] input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700)
        {
        }

        public StatusReturn2700_08_IdleState(string input) : base(input, true, Types.InstrumentTypeOf26002700.Instrument2700)
        {
        }

        public override string[] GetParameterValues()
        {
            // Builds all 25 entries in device order, the same count Parse requires; the heater
            // temperatures use DoubleToString with 1 as its second argument, and booleans use
            // BoolToIntString.
            List<string> res = new()
            {
                DoubleToString(TrapHeaterIdleTemperature_DeviceActual, 1),
                DoubleToString(GCOvenHeaterIdleTemperature_DeviceActual, 1),
                DoubleToString(PyroHeaterIdleTemperature_DeviceActual, 1),
                DoubleToString(HotPlateHeaterIdleTemperature_DeviceActual, 1),
                BoolToIntString(Vavle_01_IdleState),
                BoolToIntString(Vavle_02_IdleState),
                BoolToIntString(Vavle_03_IdleState),
                BoolToIntString(Vavle_04_IdleState),
                BoolToIntString(Vavle_05_IdleState),
                BoolToIntString(Vavle_06_IdleState),
                BoolToIntString(Vavle_07_IdleState),
                BoolToIntString(Vavle_08_IdleState),
                BoolToIntString(Vavle_09_IdleState),
                BoolToIntString(Vavle_10_IdleState),
                BoolToIntString(Vavle_11_IdleState),
                NotUsed_01.ToString(),
                NotUsed_02.ToString(),
                GCOvenFanIdleSpeed_DeviceActual.ToString(),
                NotUsed_03.ToString(),
                NotUsed_04.ToString(),
                NotUsed_05.ToString(),
                NotUsed_06.ToString(),
                BoolToIntString(BoosterFanIdleState),
                NotUsed_07.ToString(),
                NotUsed_08.ToString(),
            };
            return res.ToArray();
        }

        protected override bool Parse()
        {
            // Requires exactly 25 parameters; any other count returns false and keeps all states.
            if (ResponseParameters != null && ResponseParameters.Length == 25)
            {
                // value is shared by the four heater parses; a failed parse keeps the previous
                // temperature for that heater only.
                double value;
                if (double.TryParse(ResponseParameters[0], out value)) TrapHeaterIdleTemperature_DeviceActual = value;
                if (double.TryParse(ResponseParameters[1], out value)) GCOvenHeaterIdleTemperature_DeviceActual = value;
                if (double.TryParse(ResponseParameters[2], out value)) PyroHeaterIdleTemperature_DeviceActual = value;
                if (double.TryParse(ResponseParameters[3], out value)) HotPlateHeaterIdleTemperature_DeviceActual = value;
                // Valve states are on only when the trimmed text is exactly "1"; any other text,
                // including "01", turns the valve off.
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
                // Fan speed is read from index 17, skipping placeholder positions 15 and 16; a
                // non-integer entry keeps the previous speed.
                if (int.TryParse(ResponseParameters[17], out int targetInt)) GCOvenFanIdleSpeed_DeviceActual = targetInt;
                // Index 22 is read for the booster fan, so indices 18 to 21, 23 and 24 are
                // accepted but ignored.
                BoosterFanIdleState = ResponseParameters[22].Trim().Equals("1");
                return true;
            }
            return false;
        }
    }
    #endregion
}
