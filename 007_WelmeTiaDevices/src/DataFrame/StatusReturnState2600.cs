using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO.Ports;
using System.Linq;
using static WelmeTia.Devices.Types;
using WelmeTia.Utilities;

namespace WelmeTia.Devices.DataFrame
{
    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_01_GeneralDevice : StatusReturn
    {
        #region Raw Information (readonly) properties.

        /// <summary>
        /// Whole instrument serial number.
        /// </summary>
        [Display(Name = "Serial Number", Description = "Serial Number")]
        public string SerialNumber { get; private set; } = string.Empty;

        /// <summary>
        /// The firmware version.
        /// </summary>
        [Display(Name = "Firmware Revision", Description = "Firmware Revision")]
        public string FirmwareRevision { get; private set; } = string.Empty;

        /// <summary>
        /// The device code.
        /// </summary>
        [Display(Name = "Device Code", Description = "Device Code")]
        public string DeviceCode { get; private set; } = string.Empty;

        /// <summary>
        /// The escape code.
        /// </summary>
        [Display(Name = "Escape Code", Description = "Escape Code")]
        public string EscapeCode { get; private set; } = string.Empty;

        #endregion

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_01_GeneralDevice(byte[] input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_01_GeneralDevice(String input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // firmware is validate for 1.2022.1
            if (ResponseParameters != null && ResponseParameters.Length == 4)
            {
                // Members are assigned only when exactly four fields arrived. Otherwise they keep
                // their empty defaults.
                this.SerialNumber = ResponseParameters[0];
                this.FirmwareRevision = ResponseParameters[1];
                this.DeviceCode = ResponseParameters[2];
                this.EscapeCode = ResponseParameters[3];

                return true;
            }

            return false;
        }

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            // This reply is read-only, so there is nothing to write back.
            return new string[0];
        }

        #endregion
    }

    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_02_MainPortChar : StatusReturn
    {
        #region Member variables preparation for toggling adjustment of settings.

        #region Read-only system parameter settings.

        /// <summary>
        /// The baud rate of the main COM port.
        /// </summary>
        [Display(Name = "Main COM Port Baud Rate", Description = "Main COM Port Baud Rate")]
        public int MainCOMPort_BaudRate { get; private set; } = 19200;

        #endregion

        #endregion

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_02_MainPortChar(byte[] input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_02_MainPortChar(String input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            return new string[0];
        }

        #endregion

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // primary firmware 1.2022.02-10, secondary firmware 1.2022.02-10
            if (ResponseParameters != null && (ResponseParameters.Length == 1 || ResponseParameters.Length == 4))
            {
                // Both 1- and 4-field replies carry the baud rate in field 0; any other fields are
                // ignored. Here, unlike the other parsers, a non-numeric value fails the whole
                // parse.
                if (int.TryParse(ResponseParameters[0], out int mainCOMPort_BaudRate))
                {
                    this.MainCOMPort_BaudRate = mainCOMPort_BaudRate;

                    return true;
                }
            }

            return false;
        }

        #endregion
    }

    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_03_AuxPortChar : StatusReturn
    {
        #region Member variables preparation for toggling adjustment of settings.

        #region Read-only system parameter settings.

        /// <summary>
        /// The data parity for the COMM2 port.
        /// </summary>
        [Display(Name = "Aux COM Port Parity", Description = "Aux COM Port Parity")]
        public Parity AuxCOMPort_Parity { get; set; } = Parity.None;

        /// <summary>
        /// The stop bit of the COMM2 port.
        /// </summary>
        [Display(Name = "Aux COM Port Stop Bits", Description = "Aux COM Port Stop Bits")]
        public StopBits AuxCOMPort_StopBits { get; set; } = StopBits.One;

        #endregion

        #region Adjustable device parameter settings.

        /// <summary>
        /// The actual data bits of the aux COM port of the device.
        /// </summary>
        protected int AuxCOMPort_DataBits_DeviceActual { get; private set; } = 8;

        /// <summary>
        /// The actual baud rate of the aux COM port of the device.
        /// </summary>
        protected int AuxCOMPort_BaudRate_DeviceActual { get; private set; } = 9600;

        #endregion

        #region Member variables of the UI display form used.

        /// <summary>
        /// The baud rate of the aux COM port, limited to 2400 - 115200.
        /// </summary>
        [Display(Name = "Aux COM Port Baud Rate (2400 - 115200)", Description = "Aux COM Port Baud Rate (2400 - 115200)")]
        public int AuxCOMPort_BaudRate_Display
        {
            // Both accessors share the device-actual value. Only this setter clamps it; Parse
            // stores device values unclamped.
            get => AuxCOMPort_BaudRate_DeviceActual;
            set
            {
                #region Data validity verification, judgment and reset.

                // The clamp keeps write-back inside 2400-115200. For example, 1200 becomes 2400.
                if (value < 2400)
                    value = 2400;

                if (value > 115200)
                    value = 115200;

                #endregion

                AuxCOMPort_BaudRate_DeviceActual = value;
            }
        }

        /// <summary>
        /// The data bits of the aux COM port, limited to 5 - 8.
        /// </summary>
        [Display(Name = "Aux COM Port Data Bits (5 - 8)", Description = "Aux COM Port Data Bits (5 - 8)")]
        public int AuxCOMPort_DataBits_Display
        {
            // The value read back from the device is shown as-is, even outside 5-8.
            get => AuxCOMPort_DataBits_DeviceActual;
            set
            {
                #region Data validity verification, judgment and reset.

                // 4 becomes 5 and 9 becomes 8.
                if (value < 5)
                    value = 5;

                if (value > 8)
                    value = 8;

                #endregion

                AuxCOMPort_DataBits_DeviceActual = value;
            }
        }

        #endregion

        #endregion

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_03_AuxPortChar(byte[] input) : base(input, true, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_03_AuxPortChar(String input) : base(input, true, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            // This order must match the order the device sends, which Parse also reads: baud,
            // parity, data bits, stop bits.
            return new List<string>() {
                // attention: this sequence numbers are device actual order.
                AuxCOMPort_BaudRate_DeviceActual.ToString(),
                ParityToString(AuxCOMPort_Parity),
                AuxCOMPort_DataBits_DeviceActual.ToString(),
                StopBitsToString(AuxCOMPort_StopBits)
            }.ToArray();
        }

        #endregion

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // verify that validation and readback.
            if (ResponseParameters != null && ResponseParameters.Length == 4)
            {
                // An unparsable field leaves the previous value (default 9600) and the parse still
                // succeeds. Partial replies therefore count as valid.
                if (int.TryParse(ResponseParameters[0], out int auxCOMPort_BaudRate))
                    AuxCOMPort_BaudRate_DeviceActual = auxCOMPort_BaudRate;

                // Parity and stop bits never fail; unknown text falls back to None or One.
                AuxCOMPort_Parity = StringToParity(ResponseParameters[1]);

                if (int.TryParse(ResponseParameters[2], out int auxCOMPort_DataBits))
                    AuxCOMPort_DataBits_DeviceActual = auxCOMPort_DataBits;

                AuxCOMPort_StopBits = StringTpStopBits(ResponseParameters[3]);

                return true;
            }

            return false;
        }

        #endregion
    }

    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_04_MainPortCharMisc : StatusReturn
    {
        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_04_MainPortCharMisc(byte[] input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_04_MainPortCharMisc(String input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region Raw Information (readonly) properties.

        /// <summary>
        /// The idle time of the main port.
        /// </summary>
        [Display(Name = "Main COM Port Idle Time", Description = "Main COM Port Idle Time")]
        public int MainCOMPort_IdleTime { get; private set; }

        /// <summary>
        /// The response delay of the main COM port.
        /// </summary>
        [Display(Name = "Main COM Port Response Delay", Description = "Main COM Port Response Delay")]
        public int MainCOMPort_ResponseDelay { get; private set; }

        /// <summary>
        /// Whether the checksum is activated on the main COM port.
        /// </summary>
        [Display(Name = "Main COM Port Checksum Activated", Description = "Main COM Port Checksum Activated")]
        public bool MainCOMPort_ChecksumActivated { get; private set; }

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            return new string[0];
        }

        #endregion

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // primary firmware 1.2022.02-10, secondary firmware 1.2022.02-10
            if (ResponseParameters != null && ResponseParameters.Length == 3)
            {
                // Unparsable fields keep 0, yet the parse reports success.
                if (int.TryParse(ResponseParameters[0], out int mainCOMPort_IdleTime))
                    this.MainCOMPort_IdleTime = mainCOMPort_IdleTime;
                if (int.TryParse(ResponseParameters[1], out int mainCOMPort_ResponseDelay))
                    this.MainCOMPort_ResponseDelay = mainCOMPort_ResponseDelay;
                // Only the exact text "Y" means on. "y", or "Y" with a trailing line ending, reads
                // as off.
                this.MainCOMPort_ChecksumActivated = ResponseParameters[2] == "Y";

                return true;
            }

            return false;
        }

        #endregion
    }

    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_05_PWMHeaterMaxLimits : StatusReturn
    {
        /// <summary>
        /// The value used to determine the maximum acceptable heating time of the furnace.
        /// </summary>
        public const int MaxHeaterTimeConst = 3000;

        /// <summary>
        /// The default value of the maximum acceptable heating time of the A furnace.
        /// </summary>
        public const int MaxHeaterATimeDefaultConst = 32;

        /// <summary>
        /// The default value of the maximum acceptable heating time of the B furnace.
        /// </summary>
        public const int MaxHeaterBTimeDefaultConst = 32;

        /// <summary>
        /// The default PWM level of heater A that triggers the heater A time limit.
        /// </summary>
        public const int HeaterA_ActiveTriggerLevelDefaultConst = 50;

        /// <summary>
        /// The default PWM level of heater B that triggers the heater B time limit.
        /// </summary>
        public const int HeaterB_ActiveTriggerLevelDefaultConst = 50;

        #region Member variables preparation for toggling adjustment of settings.

        /// <summary>
        /// The acceptable maximum of the heating time of heater A; 
        /// heating stops after this time.
        /// </summary>
        protected int MaxHeaterATime_DeviceActual { get; private set; } = MaxHeaterATimeDefaultConst;

        /// <summary>
        /// The acceptable maximum of the heating time of heater B.
        /// </summary>
        protected int MaxHeaterBTime_DeviceActual { get; private set; } = MaxHeaterBTimeDefaultConst;

        /// <summary>
        /// The PWM level of heater A that triggers its time limit.
        /// </summary>
        protected int HeaterA_ActiveTriggerLevel_DeviceActual { get; private set; } = HeaterA_ActiveTriggerLevelDefaultConst;

        /// <summary>
        /// The PWM level of heater B that triggers its time limit.
        /// </summary>
        protected int HeaterB_ActiveTriggerLevel_DeviceActual { get; private set; } = HeaterB_ActiveTriggerLevelDefaultConst;

        #endregion

        #region Member variables of the UI display form used.

        /// <summary>
        /// Heater A's heating time limit.
        /// </summary>
        [Display(
            Name = "Time Limit for Heater A (0 - 3000 sec.)",
            Description = "Time Limit for Heater A (0 - 3000 sec.)")]
        public int MaxHeaterATime_Display
        {
            // Parse stores device values unclamped. Only this setter enforces 0-3000.
            get => MaxHeaterATime_DeviceActual;
            set
            {
                #region Data validity verification, judgment and reset.

                // Negative limits become 0, and values above 3000 become 3000.
                if (value < 0)
                    value = 0;

                if (value > MaxHeaterTimeConst)
                    value = MaxHeaterTimeConst;

                #endregion

                MaxHeaterATime_DeviceActual = value;
            }
        }

        /// <summary>
        /// Heater B's heating time limit.
        /// </summary>
        [Display(
            Name = "Time Limit for Heater B (0 - 3000 sec.)",
            Description = "Time Limit for Heater B (0 - 3000 sec.)")]
        public int MaxHeaterBTime_Display
        {
            // Parse stores device values unclamped. Only this setter enforces 0-3000.
            get => MaxHeaterBTime_DeviceActual;
            set
            {
                #region Data validity verification, judgment and reset.

                if (value < 0)
                    value = 0;

                if (value > MaxHeaterTimeConst)
                    value = MaxHeaterTimeConst;

                #endregion

                MaxHeaterBTime_DeviceActual = value;
            }
        }

        /// <summary>
        /// Heater A time limit, PWM level trigger.
        /// </summary>
        [Display(
            Name = "Time Limit Trigger Threshold for Heater A (1 - 254)",
            Description = "Time Limit Trigger Threshold for Heater A (1 - 254)")]
        public int HeaterA_ActiveTriggerLevel_Display
        {
            // The range here is 1-254, not 0-254, so 0 cannot be entered as a trigger level.
            get => HeaterA_ActiveTriggerLevel_DeviceActual;
            set
            {
                #region Data validity verification, judgment and reset.

                // 0 becomes 1, and 300 becomes MaxPWMLevel (254).
                if (value < 1)
                    value = 1;

                if (value > MaxPWMLevel)
                    value = MaxPWMLevel;

                #endregion

                HeaterA_ActiveTriggerLevel_DeviceActual = value;
            }
        }

        /// <summary>
        /// Heater B time limit, PWM level trigger.
        /// </summary>
        [Display(
            Name = "Time Limit Trigger Threshold for Heater B (1 - 254)",
            Description = "Time Limit Trigger Threshold for Heater B (1 - 254)")]
        public int HeaterB_ActiveTriggerLevel_Display
        {
            // The range here is 1-254, like heater A's trigger level.
            get => HeaterB_ActiveTriggerLevel_DeviceActual;
            set
            {
                #region Data validity verification, judgment and reset.

                if (value < 1)
                    value = 1;

                if (value > MaxPWMLevel)
                    value = MaxPWMLevel;

                #endregion

                HeaterB_ActiveTriggerLevel_DeviceActual = value;
            }
        }

        #endregion

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_05_PWMHeaterMaxLimits(byte[] input) : base(input, true, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_05_PWMHeaterMaxLimits(String input) : base(input, true, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // verify that validation and readback.
            if (ResponseParameters != null && ResponseParameters.Length == 4)
            {
                // and readback.
                if (int.TryParse(ResponseParameters[0], out int maxHeaterATime))
                    MaxHeaterATime_DeviceActual = maxHeaterATime;

                // Each field is independent. An unparsable one keeps its previous value (the
                // default 32 or 50), and the parse still succeeds.
                if (int.TryParse(ResponseParameters[1], out int maxHeaterBTime))
                    MaxHeaterBTime_DeviceActual = maxHeaterBTime;

                if (int.TryParse(ResponseParameters[2], out int heaterA_ActiveTriggerLevel))
                    HeaterA_ActiveTriggerLevel_DeviceActual = heaterA_ActiveTriggerLevel;

                if (int.TryParse(ResponseParameters[3], out int heaterB_ActiveTriggerLevel))
                    HeaterB_ActiveTriggerLevel_DeviceActual = heaterB_ActiveTriggerLevel;

                return true;
            }

            return false;
        }

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            // The order must match the device's field order and the order Parse reads: time A,
            // time B, level A, level B.
            return new List<string>() {
                // attention: this sequence numbers are device actual order.
                MaxHeaterATime_DeviceActual.ToString(),
                MaxHeaterBTime_DeviceActual.ToString(),
                HeaterA_ActiveTriggerLevel_DeviceActual.ToString(),
                HeaterB_ActiveTriggerLevel_DeviceActual.ToString()
            }.ToArray();
        }

        #endregion
    }

    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_06_WatchDog_DAC_Cal : StatusReturn
    {
        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_06_WatchDog_DAC_Cal(byte[] input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_06_WatchDog_DAC_Cal(String input) : base(input, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region Raw Information (readonly) properties.

        /// <summary>
        /// The Watch Dog Timeout, 0 - 200 seconds until the software automatically restarts; 
        /// 0 deactivates the automatic restart.
        /// </summary>
        [Display(Name = "Watch Dog Timeout (0 - 200 sec.)", Description = "Watch Dog Timeout (0 - 200 sec.)")]
        public int WatchDogTimeout { get; private set; }

        /// <summary>
        /// DAC 1 (pump) gain, from 0 to 5000.
        /// </summary>
        [Display(Name = "DAC 1 Pump Scale (0 - 5000)", Description = "DAC 1 Pump Scale (0 - 5000)")]
        public int DAC1_PumpScale { get; private set; }

        /// <summary>
        /// DAC 2 (MFC) gain, from 0 to 5000.
        /// </summary>
        [Display(Name = "DAC 2 MFC Scale (0 - 5000)", Description = "DAC 2 MFC Scale (0 - 5000)")]
        public int DAC2_MFCScale { get; private set; }

        /// <summary>
        /// DAC 1 (pump) offset, used to adjust the DAC circuit offset.
        /// </summary>
        [Display(Name = "DAC 1 Pump Offset", Description = "DAC 1 Pump Offset")]
        public int DAC1_PumpScale_Offset { get; private set; }

        /// <summary>
        /// DAC 2 (MFC) offset, used to adjust the DAC circuit offset.
        /// </summary>
        [Display(Name = "DAC 2 MFC Offset", Description = "DAC 2 MFC Offset")]
        public int DAC2_MFCScale_Offset { get; private set; }

        /// <summary>
        /// Whether AD24 is inhibited.
        /// </summary>
        [Display(Name = "Inhibit AD24", Description = "Inhibit AD24 ON/OFF")]
        public bool InhibitAD24 { get; private set; }

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            // This reply is read-only, so there is nothing to write back.
            return new string[0];
        }

        #endregion

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // firmware is validate for 1.2022.02-10
            if (ResponseParameters != null && ResponseParameters.Length == 6)
            {
                // Unparsable fields keep 0, and the parse still succeeds.
                if (int.TryParse(ResponseParameters[0], out int watchDogTimeout))
                    this.WatchDogTimeout = watchDogTimeout;
                if (int.TryParse(ResponseParameters[1], out int dAC1_PumpScale))
                    this.DAC1_PumpScale = dAC1_PumpScale;
                if (int.TryParse(ResponseParameters[2], out int dAC2_MFCScale))
                    this.DAC2_MFCScale = dAC2_MFCScale;
                if (int.TryParse(ResponseParameters[3], out int dAC1_PumpScale_Offset))
                    this.DAC1_PumpScale_Offset = dAC1_PumpScale_Offset;
                if (int.TryParse(ResponseParameters[4], out int dAC2_MFCScale_Offset))
                    this.DAC2_MFCScale_Offset = dAC2_MFCScale_Offset;
                // Only the exact text "Y" sets the inhibit flag.
                this.InhibitAD24 = ResponseParameters[5] == "Y";

                return true;
            }

            return false;
        }

        #endregion
    }

    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_08_IdleState : StatusReturn
    {
        #region Member variables preparation for toggling adjustment of settings.

        #region Switchable device outputs.

        /// <summary>
        /// Fan A on or off.
        /// </summary>
        [Display(Name = "Fan A", Description = "Fan A ON/OFF")]
        public bool Fan1 { get; set; } = false;

        /// <summary>
        /// Fan B on or off.
        /// </summary>
        [Display(Name = "Fan B", Description = "Fan B ON/OFF")]
        public bool Fan2 { get; set; } = false;

        /// <summary>
        /// Valve 1 (vent) on or off.
        /// </summary>
        [Display(Name = "Valve 1 (Vent)", Description = "Valve 1 (Vent) ON/OFF")]
        public bool V1 { get; set; } = false;

        /// <summary>
        /// Valve 2 (load A) on or off.
        /// </summary>
        [Display(Name = "Valve 2 (Load A)", Description = "Valve 2 (Load A) ON/OFF")]
        public bool V2 { get; set; } = false;

        /// <summary>
        /// Valve 3 (gas) on or off.
        /// </summary>
        [Display(Name = "Valve 3 (Gas)", Description = "Valve 3 (Gas) ON/OFF")]
        public bool V3 { get; set; } = false;

        /// <summary>
        /// Valve 4 (pump) on or off.
        /// </summary>
        [Display(Name = "Valve 4 (Pump)", Description = "Valve 4 (Pump) ON/OFF")]
        public bool V4 { get; set; } = false;

        /// <summary>
        /// Opto output 1 on or off.
        /// </summary>
        [Display(Name = "Opt 1", Description = "Opt 1 ON/OFF")]
        public bool Opto1_Idle { get; set; } = false;

        /// <summary>
        /// Opto output 2 on or off.
        /// </summary>
        [Display(Name = "Opt 2", Description = "Opt 2 ON/OFF")]
        public bool Opto2_Idle { get; set; } = false;

        #endregion

        #region Adjustable device parameter settings.

        /// <summary>
        /// The setting value of the PWM 1 duty cycle of the device.
        /// </summary>
        [Editable(false)]
        protected int PWM1 { get; set; } = 0;

        /// <summary>
        /// The setting value of the PWM 2 duty cycle of the device.
        /// </summary>
        [Editable(false)]
        protected int PWM2 { get; set; } = 0;

        /// <summary>
        /// DAC output value (quantization level) to the device's actual DAC 1.
        /// </summary>
        [Editable(false)]
        protected int DAC1_Pump_DeviceActual { get; set; } = 0;

        /// <summary>
        /// Flow is the value of the device's actual DAC 2 output (quantization level).
        /// </summary>
        [Editable(false)]
        protected int DAC2_Mfc_DeviceActual { get; set; } = 0;

        #endregion

        #endregion

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_08_IdleState(byte[] input) : base(input, true, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="input"></param>
        public StatusReturn2600_08_IdleState(String input) : base(input, true, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // Return PWM in terms of PWM1, PWM2, FAN1 (ON / OFF), FAN2 (ON / OFF), V1 (ON / OFF), V2 (ON / OFF), 
            // V3 (ON / OFF), V4 (ON / OFF), OPTO 1 (ON / OFF), OPTO 2 (ON / OFF), DAC 1 PUMP, DAC 2 MFC

            if (ResponseParameters != null && (ResponseParameters.Length == 12 || ResponseParameters.Length == 13))
            {
                // and readback.
                if (int.TryParse(ResponseParameters[0], out int pWM1))
                    PWM1 = pWM1;
                // Values are stored without the 1-254 clamp the display setters apply, so a device
                // PWM of 0 survives until edited.
                if (int.TryParse(ResponseParameters[1], out int pWM2))
                    PWM2 = pWM2;
                // Only 1 means on; 2 or any other number reads as off. Unparsable fields keep
                // their previous state.
                if (int.TryParse(ResponseParameters[2], out int fan1))
                    Fan1 = IntToBool(fan1);
                if (int.TryParse(ResponseParameters[3], out int fan2))
                    Fan2 = IntToBool(fan2);
                if (int.TryParse(ResponseParameters[4], out int v1))
                    V1 = IntToBool(v1);
                if (int.TryParse(ResponseParameters[5], out int v2))
                    V2 = IntToBool(v2);
                if (int.TryParse(ResponseParameters[6], out int v3))
                    V3 = IntToBool(v3);
                if (int.TryParse(ResponseParameters[7], out int v4))
                    V4 = IntToBool(v4);
                if (int.TryParse(ResponseParameters[8], out int opto1_Idle))
                    Opto1_Idle = IntToBool(opto1_Idle);
                if (int.TryParse(ResponseParameters[9], out int opto2_Idle))
                    Opto2_Idle = IntToBool(opto2_Idle);
                // A 13th field is accepted by the length check but never read.
                if (int.TryParse(ResponseParameters[10], out int dac1_pump))
                    DAC1_Pump_DeviceActual = dac1_pump;
                if (int.TryParse(ResponseParameters[11], out int dac2_pump))
                    DAC2_Mfc_DeviceActual = dac2_pump;

                // This returns true even if every field failed to parse.
                return true;
            }

            return false;
        }

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            // The order must match the device's order and Parse: PWM1, PWM2, fans, valves 1-4,
            // opto 1-2, DAC1, DAC2. Booleans are written as 1/0.
            return new List<string>() {
                // attention: this sequence numbers are device actual order.
                PWM1.ToString(),
                PWM2.ToString(),
                Fan1_WriteBack.ToString(),
                Fan2_WriteBack.ToString(),
                V1_WriteBack.ToString(),
                V2_WriteBack.ToString(),
                V3_WriteBack.ToString(),
                V4_WriteBack.ToString(),
                Opto1_Idle_WriteBack.ToString(),
                Opto2_Idle_WriteBack.ToString(),
                DAC1_Pump_DeviceActual.ToString(),
                DAC2_Mfc_DeviceActual.ToString()
            }.ToArray();
        }

        #endregion

        #region Member variables of the UI display form used.

        /// <summary>
        /// The setting value of the PWM 1 duty cycle of the device.
        /// </summary>
        [Display(Name = "Heater A (PWM1) (1 - 254)", Description = "Heater A (1 - 254)")]
        public long PWM1_Display
        {
            // The property is long for the UI, but the value is clamped to 1-254 before narrowing
            // to int, so the cast cannot overflow.
            get => PWM1;
            set
            {
                #region Data validity verification, judgment and reset.

                // 0 becomes 1, and anything above 254 becomes 254.
                if (value < 1)
                    value = 1;

                if (value > MaxPWMLevel)
                    value = MaxPWMLevel;

                #endregion

                PWM1 = (int)value;
            }
        }

        /// <summary>
        /// The setting value of the PWM 2 duty cycle of the device.
        /// </summary>
        [Display(Name = "Heater B (PWM2) (1 - 254)", Description = "Heater B (1 - 254)")]
        public long PWM2_Display
        {
            // The same clamp and narrowing as PWM1_Display.
            get => PWM2;
            set
            {
                #region Data validity verification, judgment and reset.

                // 0 becomes 1, and anything above 254 becomes 254.
                if (value < 1)
                    value = 1;

                if (value > MaxPWMLevel)
                    value = MaxPWMLevel;

                #endregion

                PWM2 = (int)value;
            }
        }

        /// <summary>
        /// The DAC 1 (pump) output of the device in percent.
        /// </summary>
        [Display(Name = "DAC 1 Pump (0 - 100%)", Description = "DAC 1 Pump (0 - 100%)")]
        public double DAC1_Pump
        {
            // 12-bit DAC, where 4095 is 100%. For example, 2048 reads as about 50.01%.
            get => (DAC1_Pump_DeviceActual / 4095.0) * 100.0;
            set
            {
                #region Data validity verification, judgment and reset.

                // Input is clamped to 0-100% before scaling, so the stored DAC value stays within
                // 0-4095.
                if (value < 0.0)
                    value = 0.0;

                if (value > 100.0)
                    value = 100.0;

                #endregion

                // Adding 0.5 and flooring rounds to the nearest level. For example, 50% gives
                // 2047.5 + 0.5 = 2048.
                DAC1_Pump_DeviceActual = (int)Math.Floor((value / 100.0 * 4095.0) + 0.5);
            }
        }

        /// <summary>
        /// The DAC 2 (MFC) output of the device in ml/min.
        /// </summary>
        [Display(Name = "DAC 2 MFC (0 - 500 ml/min)", Description = "DAC 2 MFC (0 - 500 ml/min)")]
        public double DAC2_Mfc
        {
            // The value is scaled to a fixed 500 ml/min full scale whatever MFC is fitted. For
            // example, 2048 reads as about 250.06 ml/min.
            get => (DAC2_Mfc_DeviceActual / 4095.0) * MFC_MaxCapacity;
            set
            {
                #region Data validity verification, judgment and reset.

                if (value < 0.0)
                    value = 0.0;

                // Values above 500 ml/min become 500. Negative values become 0.
                if (value > MFC_MaxCapacity)
                    value = MFC_MaxCapacity;

                #endregion

                // For example, 250 ml/min gives 2047.5 + 0.5, which floors to 2048.
                DAC2_Mfc_DeviceActual = (int)Math.Floor((value / MFC_MaxCapacity * 4095.0) + 0.5);
            }
        }

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Fan 1 state written back as 1/0.
        /// </summary>
        protected int Fan1_WriteBack { get => BoolWriteBack(Fan1); }

        /// <summary>
        /// Fan 2 state written back as 1/0.
        /// </summary>
        protected int Fan2_WriteBack { get => BoolWriteBack(Fan2); }

        /// <summary>
        /// Valve 1 state written back as 1/0.
        /// </summary>
        protected int V1_WriteBack { get => BoolWriteBack(V1); }

        /// <summary>
        /// Valve 2 state written back as 1/0.
        /// </summary>
        protected int V2_WriteBack { get => BoolWriteBack(V2); }

        /// <summary>
        /// Valve 3 state written back as 1/0.
        /// </summary>
        protected int V3_WriteBack { get => BoolWriteBack(V3); }

        /// <summary>
        /// Valve 4 state written back as 1/0.
        /// </summary>
        protected int V4_WriteBack { get => BoolWriteBack(V4); }

        /// <summary>
        /// Opto 1 state written back as 1/0.
        /// </summary>
        protected int Opto1_Idle_WriteBack { get => BoolWriteBack(Opto1_Idle); }

        /// <summary>
        /// Opto 2 state written back as 1/0.
        /// </summary>
        protected int Opto2_Idle_WriteBack { get => BoolWriteBack(Opto2_Idle); }

        #endregion

        #region Facilitates the conversion of the actual output of the device to MouldValue.

        /// <summary>
        /// The actual MFC DAC value of the device (erasing the relationship between 
        /// MFC and actual device units) is converted into a friendly value 
        /// (the unit of the converted value is related to the MFC type).
        /// </summary>
        /// <param name="mMFCType">Model of MFC factory 100 or 200 or 500.</param>
        /// <returns></returns>
        public double Get_DAC2_Mfc_DeviceActual_To_FriendlyValue(MFCType mMFCType = MFCType.MFC500)
        {
            // The unit of the result depends on mMFCType, unlike DAC2_Mfc, which always assumes
            // 500.
            return DeviceTools.ActualDeviceMfcToFriendlyValueOfMfc(DAC2_Mfc_DeviceActual, mMFCType);
        }

        /// <summary>
        /// Converts a friendly value (a value that is related to the friendly unit of the 
        /// MFC) into the inverse of the actual DAC value of the device.
        /// </summary>
        /// <param name="friendlyValue"></param>
        /// <param name="mMFCType">MFC model factory 100 or 200 or 500.</param>
        /// <returns></returns>
        public int Set_FriendlyValue_To_DAC2_Mfc_DeviceActual(double friendlyValue, MFCType mMFCType = MFCType.MFC500)
        {
            // The conversion result is clamped afterwards, so out-of-range friendly values are
            // limited to the DAC range.
            int actualUnitValue = DeviceTools.FriendlyValueOfMfcToActualDeviceMfc(friendlyValue, mMFCType);

            // This keeps the stored value within the 12-bit DAC range, 0-4095.
            if (actualUnitValue < 0) actualUnitValue = 0;
            if (actualUnitValue > 4095) actualUnitValue = 4095;

            DAC2_Mfc_DeviceActual = actualUnitValue;

            // The clamped value is returned, so callers can see when their input was limited.
            return actualUnitValue;
        }

        #endregion
    }

    #region Instructions designed to read various types of detection content.

    /// <summary>
    /// The return type of the command (instruction) of the device.
    /// </summary>
    public class StatusReturn2600_20_AD12 : StatusReturn
    {
        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="resBody"></param>
        public StatusReturn2600_20_AD12(string resBody) : base(resBody, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        /// <summary>
        /// Constructor of the instruction instructions of the device instrument.
        /// </summary>
        /// <param name="resBody"></param>
        public StatusReturn2600_20_AD12(byte[] resBody) : base(resBody, false, InstrumentTypeOf26002700.Instrument2600)
        {
        }

        #region Raw Information (readonly) properties.

        /// <summary>
        /// The percentage of the detected MFC level: 0.0 ~ 1.0
        /// </summary>
        public double MFC_Speed_Percent { get; private set; } = 0;

        /// <summary>
        /// The detected pump speed (rpm).
        /// </summary>
        public double Pump_Speed_Rpm { get; private set; } = 0;

        /// <summary>
        /// The detected pump current (A).
        /// </summary>
        public double Pump_Current_Amps { get; private set; } = 0;

        /// <summary>
        /// The detected lamp temperature (Celsius).
        /// </summary>
        public double Lamp_Temperature_Celcius { get; private set; } = 0;

        /// <summary>
        /// The detected lamp intensity (V).
        /// </summary>
        public double Lamp_Intensity_Volts { get; private set; } = 0;

        /// <summary>
        /// Run the lamp voltage.
        /// </summary>
        public double Lamp_DriveVoltage_Volts { get; private set; } = 0;

        #endregion

        #region processing methods.

        /// <summary>
        /// The method to parse the parameter content.
        /// </summary>
        /// <returns>Whether parsing thus succeed.</returns>
        protected override bool Parse()
        {
            // verify that validation and readback.
            if (ResponseParameters == null || ResponseParameters.Length != 8)
                return false;

            // attention: this sequence numbers are device actual order.

            // The detected MFC level percentage: 0.0 ~ 1.0.
            if (double.TryParse(ResponseParameters[0], out double mFC_Speed_Percent))
                MFC_Speed_Percent = mFC_Speed_Percent / 4095.0;

            // The detected pump speed.
            if (double.TryParse(ResponseParameters[3], out double pump_Speed_Rpm))
                Pump_Speed_Rpm = (pump_Speed_Rpm * 0.0611) - 0.9553;

            // The detected pump current.
            if (double.TryParse(ResponseParameters[4], out double pump_Current_Amps))
                Pump_Current_Amps = 5.0 * pump_Current_Amps / 4095.0;

            // Detected lamp temperature.
            if (double.TryParse(ResponseParameters[5], out double lamp_Temperature_Celcius))
                Lamp_Temperature_Celcius = 0.0229 * lamp_Temperature_Celcius - 5.4234;

            // Detected lamp intensity.
            if (double.TryParse(ResponseParameters[6], out double lamp_Intensity_Volts))
                Lamp_Intensity_Volts = 5.0 * lamp_Intensity_Volts / 4095.0;

            // run the lamp voltage.
            if (double.TryParse(ResponseParameters[7], out double lamp_DriveVoltage_Volts))
                Lamp_DriveVoltage_Volts = 20.0 * lamp_DriveVoltage_Volts / 4095.0;

            // Fields 1 and 2 are never read. An unparsable field keeps its previous value (0 at
            // first), yet the parse reports success. Examples: field 0 = 4095 gives 1.0; field 3 =
            // 1000 gives 60.1447 rpm; field 4 = 4095 gives 5 A; field 5 = 1000 gives 17.4766 °C;
            // field 7 = 4095 gives 20 V. double.TryParse uses the current culture's decimal
            // separator.
            return true;
        }

        #endregion

        #region Member data persistence methods.

        /// <summary>
        /// Gets the list of member variables to be persisted.
        /// </summary>
        /// <returns>string[] array containing all parameter strings that will be sent.</returns>
        public override string[] GetParameterValues()
        {
            // Sensor readings are read-only, so there is nothing to write back.
            return new string[0];
        }

        #endregion
    }

    #endregion
}
