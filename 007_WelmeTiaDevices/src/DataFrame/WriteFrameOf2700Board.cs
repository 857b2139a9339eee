namespace WelmeTia.Devices.DataFrame
{
    using System;
    using System.IO.Ports;
    using WelmeTia.Devices;
    using WelmeTia.Devices.DataFrame;
    using static WelmeTia.Devices.Types;
    using WelmeTia.Utilities;

    /// <summary>
    /// Data Frame for 2700 main board.
    /// 
    /// Responsed tick setting value UInt32.
    /// </summary>
    public class WriteFrameOf2700Board : BaseDataFrame
    {
        /// <summary>
        /// Output send command length.
        /// </summary>
        public const int LengthOfWriteFrameOf2700Board = 9;

        /// <summary>
        /// Raw data.
        /// </summary>
        private readonly byte[] _rawData = new byte[LengthOfWriteFrameOf2700Board];

        /// <summary>
        /// Actual setting value for main board.
        /// </summary>
        private uint _SetValue = 0;

        /// <summary>
        /// Create a data frame for 2700 main board.
        /// </summary>
        /// <param name="type">Type of ADC of instrument main board.</param>
        public WriteFrameOf2700Board(BoardADCType type) : base(type)
        {
            // Fixed frame layout: bytes 0-2 are the header, byte 3 is the command index, bytes 4-6
            // hold the value low byte first, byte 7 is the checksum and byte 8 is the trailer.
            _rawData[0] = 0x43;
            _rawData[1] = 0x04;
            _rawData[2] = 0x00;
            // Byte 7 is left for CalcCheckSum, which fills it each time Output is read.
            _rawData[8] = 0x45;
        }

        /// <summary>
        /// Get command bytes.
        /// </summary>
        public Byte[] Output { get { CalcCheckSum(); return _rawData; } }

        /// <summary>
        /// Get the value of the device actual.
        /// </summary>
        public UInt32 CommandSetValue { get { return _SetValue; } }

        /// <summary>
        /// This stays 0 until one of the setters has chosen a command, so a frame read before any
        /// setter carries no command.
        /// </summary>
        public Byte CommandIndex { get { return _rawData[3]; } }

        /// <summary>
        /// Independent PMT gain setpoint value, the value range is 0 ~ 65535
        /// </summary>
        public UInt16 SetPmtGainInt
        {
            // set setting value of 2700.
            set
            {
                // command signal.
                _rawData[3] = (byte)WriteCommandIndexOf2700Board.SetPmtGain;

                // first 2 bytes setting value.
                _rawData[4] = (byte)(value % (UInt16)256);
                // Low byte first, then high byte. For example, 1000 gives byte 4 = 0xE8 and byte 5
                // = 0x03.
                _rawData[5] = (byte)(value / (UInt16)256);

                // last byte 0.
                _rawData[6] = 0x00;

                // save actual setting value.
                _SetValue = value;
            }
        }

        /// <summary>
        /// The value of the PMT gain that the user wants to set.
        /// </summary>
        public Double SetPmtGainDouble
        {
            // save setting value with int value.
            set
            {
                // The cast to UInt16 keeps only the low 16 bits of whatever the conversion
                // returns.
                SetPmtGainInt = (UInt16)ReadFrameOf2700Board.PMTGainDoubleToInt_UDM(value);
            }
        }

        /// <summary>
        /// Independent PMT offset setpoint value, the value range is 0 ~ 65535
        /// </summary>
        public UInt16 SetPmtOffsetInt
        {
            // set setting value of 2700.
            set
            {
                // command signal.
                _rawData[3] = (byte)WriteCommandIndexOf2700Board.SetPmtOffset;

                // first 2 bytes setting value.
                _rawData[4] = (byte)(value % (UInt16)256);
                // Low byte first, then high byte, the same as the gain command. For example, 300
                // gives 0x2C and 0x01.
                _rawData[5] = (byte)(value / (UInt16)256);

                // last byte 0.
                _rawData[6] = 0x00;

                // save actual setting value.
                _SetValue = value;
            }
        }

        /// <summary>
        /// The value of the PMT offset that the user wants to set.
        /// </summary>
        public Double SetPmtOffsetDouble
        {
            // save setting value with int value.
            set
            {
                // The cast to UInt16 keeps only the low 16 bits of whatever the conversion
                // returns.
                SetPmtOffsetInt = (UInt16)ReadFrameOf2700Board.PMTOffsetDoubleToInt_UDM(value);
            }
        }

        /// <summary>
        /// Independent PMT HV setpoint value, the value range is 0 ~ 65535
        /// </summary>
        public UInt16 SetPmtHVUInt
        {
            // set setting value of 2700.
            set
            {
                // command signal.
                _rawData[3] = (byte)WriteCommandIndexOf2700Board.SetPmtHV;

                // first 2 bytes setting value.
                _rawData[4] = (byte)(value % (UInt16)256);
                // Low byte first, then high byte. For example, 1024 ticks gives 0x00 and 0x04.
                _rawData[5] = (byte)(value / (UInt16)256);

                // last byte 0.
                _rawData[6] = 0x00;

                // save actual setting value.
                _SetValue = value;
            }
        }

        /// <summary>
        /// The value of the PMT High Voltage that the user wants to set.
        /// </summary>
        public Double SetPmtHVDouble
        {
            // The value is scaled by 1024/1.22, so 1.22 maps to 1024 ticks and 0.61 maps to 512
            // ticks.
            set
            {
                try
                {
                    // Convert.ToUInt16 rounds half to even. Inputs below about -0.5 or above about
                    // 79.99 overflow the 16-bit range.
                    SetPmtHVUInt = Convert.ToUInt16(value * 1024d / 1.22);
                }
                catch (OverflowException e)
                {
                    // The original exception goes to the handler first; the one rethrown carries a
                    // readable message instead.
                    DebugTools.HandleException(e);

                    throw new OverflowException("The setting value of PMT High Voltage is out of range");
                }
            }
        }

        /// <summary>
        /// Tick value of the lamp temperature that the user wants to set.
        /// </summary>
        public UInt32 SetLampTemperatureUInteger
        {
            // save setting value of 2700.
            set
            {
                // command signal.
                _rawData[3] = (byte)WriteCommandIndexOf2700Board.SetLampTemperature;

                // 3 bytes setting value.
                _rawData[4] = (byte)(value % (UInt32)256);
                // The value is split into three bytes, lowest first. For example, 70000 gives
                // 0x70, 0x11 and 0x01.
                uint temporaryVar = value / 256;
                _rawData[5] = (byte)(temporaryVar % (UInt32)256);
                _rawData[6] = (byte)(temporaryVar / (UInt32)256);

                // save actual setting value.
                _SetValue = value;
            }
        }

        /// <summary>
        /// The value use Celsius temperature unit that user wants to set.
        /// </summary>
        public Double SetLampTemperatureDouble
        {
            set
            {
                // get uint value.
                if (BoardADCType == BoardADCType.Old)
                {
                    // BoardADCType decides which conversion formula turns Celsius into ticks.
                    SetLampTemperatureUInteger = ReadFrameOf2700Board.LampTemperatureDoubleToInt_old(value);
                }
                else
                {
                    SetLampTemperatureUInteger = ReadFrameOf2700Board.LampTemperatureDoubleToInt_UDM(value);
                }
            }
        }

        /// <summary>
        /// The value that the user wants to set directly.
        /// 
        /// Note: This value is a tick value.
        /// </summary>
        public UInt32 SetLampDoutUInteger
        {
            // save setting value of 2700.
            set
            {
                // command signal.
                _rawData[3] = (byte)WriteCommandIndexOf2700Board.SetLampDout;

                // 3 bytes setting value.
                _rawData[4] = (byte)(value % (UInt32)256);
                // The value is split into three bytes, lowest first. Only bits 0-23 of the value
                // reach the frame.
                uint temporaryVar = value / 256;
                _rawData[5] = (byte)(temporaryVar % (UInt32)256);
                _rawData[6] = (byte)(temporaryVar / (UInt32)256);

                // save actual setting value.
                _SetValue = value;
            }
        }

        /// <summary>
        /// The voltage value that user wants to set.
        /// </summary>
        public Double SetLampDoutDouble
        {
            // The multiplier is 65536 * 120 / 4.096. For example, 1.0 V gives 1,920,000 ticks.
            // Convert.ToUInt32 throws OverflowException for negative input.
            set
            {
                // convert value.
                SetLampDoutUInteger = Convert.ToUInt32(value * (65536 * 120) / 4.096); // lamp drive voltage
            }
        }

        /// <summary>
        /// PMT data filter on or off.
        /// </summary>
        public bool SetPMTDataFilterStatus
        {
            set
            {
                // command signal.
                _rawData[3] = (byte)WriteCommandIndexOf2700Board.SetPmtDataFilter;

                // 1 byte setting value.
                byte temporaryVar = 0;
                // The device expects exactly 1 for on and 0 for off.
                if (value)
                {
                    temporaryVar = 0x01;
                }
                else
                {
                    temporaryVar = 0x00;
                }
                _rawData[4] = temporaryVar;

                // last 2 bytes  0.
                _rawData[5] = 0x00;
                // This is a one-byte command, so the unused value bytes must be zeroed. Otherwise
                // bytes from an earlier command would be sent and counted in the checksum.
                _rawData[6] = 0x00;

                // save actual setting value.
                _SetValue = temporaryVar;
            }
        }

        /// <summary>
        /// Calculate checksum.
        /// </summary>
        private void CalcCheckSum()
        {
            // The checksum is the sum of bytes 0-6 modulo 256. For example, 0x43 + 0x04 + 0x00 +
            // 0x01 + 0xE8 + 0x03 + 0x00 = 0x133, which gives 0x33.
            uint sum = 0;
            for (int i = 0; i <= 7 - 1; i++)
            {
                sum = sum + _rawData[i];
            }
            // The checksum is recomputed each time Output is read, so it always matches the latest
            // setter call.
            _rawData[7] = (byte)(sum % (uint)256);
        }
    }
}
