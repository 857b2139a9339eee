/*
 * Holds one 52-byte frame read from a 2700 board and decodes it into detector, PMT and lamp
 * readings. Bytes arrive through InputRawData, or through InputHexStringArray, which parses hex
 * text and then calls it. The frame is replaced only when its checksum matches. Copying in, and
 * copying out through OutputRawData, each wait at most one second for _accessMutex. Most getters
 * build a little-endian integer from fixed byte positions, and the Double forms scale it with a
 * formula chosen by the BoardADCType passed to the constructor. Public static converters map lamp
 * temperature, PMT gain and PMT offset between raw counts and scaled values in both directions.
 */
using System.Collections;
using System.Globalization;
using System.Text;
using WelmeTia.Utilities;

namespace WelmeTia.Devices.DataFrame
{
    public class ReadFrameOf2700Board : BaseDataFrame, ICloneable
    {
        /// <summary>
        /// Returned by DetectorBoardStatusStringOutput when neither error bit of byte 48 is set.
        /// </summary>
        protected const string OKStatusString = "OK";
        protected const string Board_Status_NoCommunicationStatusString = "Lamp Communication Error";
        protected const string Board_Status_ADCError = "ADC Error";
        /// <summary>
        /// Taken only while InputRawData and OutputRawData copy the frame, each waiting at most
        /// 1000 ms; the getters below read _rawData without taking it.
        /// </summary>
        protected System.Threading.Mutex _accessMutex { get; } = new System.Threading.Mutex();

        // 0-6: Raw Data Packet-1;
        // 7-13: Raw Data Packet-2;
        // 14-20 :Raw Data Packet-3;
        // 21-26: Raw Data Packet-4;
        // 27-33: Raw Data Packet-5;
        // 34-39: Raw Data Packet-6;
        // 40-42: Raw Data Packet-7;
        // 43-45: Raw Data Packet-7;
        // 46: Raw Data Packet-8;
        // 47: Raw Data Packet-9;
        // 48-49: Raw Data Packet-10;
        // 50-51: Raw Data Packet-11
        protected byte[] _rawData { get; } = new byte[LengthOfDataFrameOf2700Board];
        /// <summary>
        /// Bytes 0–49 carry the data, byte 50 must equal their sum modulo 256 (see CheckSum), and
        /// byte 51 is copied but never checked.
        /// </summary>
        public const int LengthOfDataFrameOf2700Board = 52;
        
        // for Old 2700 Boards.
        public const double F_old = 5.208333333333334e-07;
        public const double Vref_old = 1.25; // V
        public const int R_old = 5600;
        /// <summary>
        /// Refers to Tk_old declared further down; the order of const declarations does not matter,
        /// so this is 298.15.
        /// </summary>
        public const double Tref_old = Tk_old + 25.0d;
        public const double Tk_old = 273.15d; // In K
        public const int Rref_old = 10000;
        public const int Beta_old = 4000;

        // For UDM Detectors.
        public const double Vinput_ref_UDM = 3.3d;
        public const double Vref_UDM = 5.0d;
        public const double Precision_UDM = 4096.0d;
        
        public const double Beta_UDM = 3976;
        public const double Ro_UDM = 10000;
        /// <summary>
        /// 25 °C in kelvin (298.15); used by both UDM temperature converters and by the old-board
        /// temperature-to-count converter's counterpart only through Tref_old.
        /// </summary>
        public const double To_UDM = Tk_UDM + 25.0d; // K
        public const double Lt_UDM = 0.55100e-03;
        public const double Tk_UDM = 273.15d;

        public ReadFrameOf2700Board(Types.BoardADCType type) :
            base(type)
        {

        }

        /// <summary>
        /// Sums bytes 0–49 into a uint and keeps the low 8 bits; e.g. bytes totalling 300 give 300
        /// % 256 = 44, so byte 50 must be 44. A null or shorter-than-52 array returns false without
        /// logging, a mismatch is logged through DebugTools before returning false, and a longer
        /// array is judged on its first 52 bytes only.
        /// </summary>
        protected static bool CheckSum(byte[] data)
        {
            bool cs = false;

            if (data != null &&
                data.Length >= LengthOfDataFrameOf2700Board)
            {
                uint uintSum = 0;

                for (int i = 0; i <= 49; i++)
                {
                    uintSum += data[i];
                }

                uintSum = (uintSum % 256);

                if (uintSum == data[50])
                {
                    cs = true;
                }
                else
                {
                    DebugTools.HandleExceptionWithExtraMessage("Checksum error", null);
                }
            }

            return cs;
        }

        /// <summary>
        /// Returns false, keeping the previous frame, when the checksum fails or the mutex is not
        /// won within one second. Only the first 52 bytes of a longer array are copied.
        /// </summary>
        public virtual bool InputRawData(byte[] data)
        {
            bool retVal = false;

            if (CheckSum(data) == true)
            {
                if (this._accessMutex.WaitOne(1000))
                {
                    try
                    {
                        Array.Copy(data, 0, _rawData, 0, LengthOfDataFrameOf2700Board);
                        retVal = true;
                    }
                    catch (Exception ex)
                    {
                        DebugTools.HandleException(ex);
                    }
                    finally
                    {
                        this._accessMutex.ReleaseMutex();
                    }
                }
            }

            return retVal;
        }

        public virtual bool InputHexStringArray(string[] data)
        {
            bool retVal = data != null && data.Length == LengthOfDataFrameOf2700Board;

            byte[] newData = new byte[LengthOfDataFrameOf2700Board];

            // A null or wrong-length array returns false and leaves the frame as it was.
            if (retVal)
            {
                byte val = 0;

                for (int i = 0; i < LengthOfDataFrameOf2700Board; i++)
                {
                    // HexNumber takes digits without a 0x prefix, e.g. "1F" gives 31; a string
                    // above FF or with a non-hex character stops the loop and the method returns
                    // false before anything is stored.
                    if(byte.TryParse(data[i], 
                        NumberStyles.HexNumber, null, out val))
                    {
                        newData[i] = val;
                    }
                    else
                    {
                        retVal = false;
                        break;
                    }
                }
            }

            if (retVal)
            {
                // The parsed bytes still go through InputRawData, so text with a wrong checksum
                // byte also returns false.
                return InputRawData(newData);
            }

            return retVal;
        }

        /// <summary>
        /// Returns a fresh 52-byte copy, so callers cannot change the stored frame; if the mutex is
        /// not obtained within one second the returned array stays all zeros.
        /// </summary>
        public virtual byte[] OutputRawData()
        {
            byte[] rawData = new byte[LengthOfDataFrameOf2700Board];

            if (this._accessMutex.WaitOne(1000))
            {
                try
                {
                    Array.Copy(_rawData, rawData, LengthOfDataFrameOf2700Board);
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    this._accessMutex.ReleaseMutex();
                }
            }

            return rawData;
        }

        public virtual uint DetectorSignalUInteger
        {
            get
            {
                object? readedValueObject = null;
                // CompareExchange on a local that starts as null always stores the boxed sum, so
                // the result is the 24-bit little-endian value of bytes 7–9; e.g. 0x10, 0x00, 0x01
                // give 16 + 65536 = 65552. The other getters follow the same pattern.
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[7]) +
                    Convert.ToUInt32(_rawData[8]) * 256 +
                    Convert.ToUInt32(_rawData[9]) * 65536, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double DetectorSignalDouble
        {
            get
            {
                // The denominator is 3.75 · 2^21 = 7,864,320, so that many counts give 4.096 and
                // the 24-bit maximum 16,777,215 gives about 8.738. LampDoutDouble and
                // LampDoutSetDouble use the same scale.
                return DetectorSignalUInteger * 4.096 / (3.75 * 1024 * 1024 * 2);
            }
        }

        public virtual uint PmtGainInt
        {
            get
            {
                object? readedValueObject = null;
                // Only the low two bits of byte 4 are kept, giving a 10-bit value in 0–1023; e.g.
                // byte 3 = 0xFF and byte 4 = 0x07 give 255 + 3 · 256 = 1023.
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[3]) +
                    Convert.ToUInt32(_rawData[4] & 0x03) * 256, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double PmtGainDouble
        {
            get
            {
                // Only UDM boards get a scaled gain; every other type reports 0.0. E.g. 512 gives
                // 512 / 1023 ≈ 0.5005.
                if(this.BoardADCType == Types.BoardADCType.UDM)
                {
                    return PMTGainIntToDouble_UDM(this.PmtGainInt);
                }
                else
                {
                    return 0.0;
                }
            }
        }

        public virtual uint PmtOffsetInt
        {
            get
            {
                object? readedValueObject = null;
                // Same 10-bit layout as PmtGainInt, taken from byte 5 and the low two bits of byte
                // 6.
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[5]) +
                    Convert.ToUInt32(_rawData[6] & 0x03) * 256, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double PmtOffsetDouble
        {
            get
            {
                if (this.BoardADCType == Types.BoardADCType.UDM)
                {
                    // Offsets are centred on 512, so 612 gives 0.1 and 0 gives −0.512; non-UDM
                    // types report 0.0.
                    return PMTOffsetIntToDouble_UDM(this.PmtOffsetInt);
                }
                else
                {
                    return 0.0;
                }
            }
        }

        public virtual uint PmtHvSetUInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[10]) +
                    Convert.ToUInt32(_rawData[11]) * 256, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double PmtHvSetDouble
        {
            get
            {
                // Linear scale of the 16-bit value from bytes 10–11; e.g. 1000 gives 1.19140625
                // and 65535 gives about 78.08.
                return PmtHvSetUInteger * 0.00119140625;
            }
        }

        public virtual uint PmtHvActualUInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[12]) +
                    Convert.ToUInt32(_rawData[13]) * 256, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double PmtHvActualDouble
        {
            get
            {
                // The DetectorSignalDouble scale times 255; e.g. 65535, the largest 16-bit value
                // from bytes 12–13, gives about 8.70.
                return PmtHvActualUInteger * 4.096 * 255 / (3.75 * 1024 * 1024 * 2);
            }
        }

        public virtual uint LampDoutUInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[27]) +
                    Convert.ToUInt32(_rawData[28]) * 256 +
                    Convert.ToUInt32(_rawData[29]) * 65536, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double LampDoutDouble
        {
            get
            {
                return LampDoutUInteger * 4.096 / (3.75 * 1024 * 1024 * 2);
            }
        }

        public virtual uint LampTempSetInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[30]) +
                    Convert.ToUInt32(_rawData[31]) * 256 +
                    Convert.ToUInt32(_rawData[32]) * 65536, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double LampTempSetDouble
        {
            get
            {
                // Old boards use the F_old/Beta_old equation; every other type, UDM included, uses
                // the UDM equation.
                if(this.BoardADCType == Types.BoardADCType.Old)
                {
                    return LampTemperatureIntToDouble_Old(LampTempSetInteger);
                }
                else
                {
                    return LampTemperatureIntToDouble_UDM(LampTempSetInteger);
                }
            }
        }

        public virtual uint LampTempActualInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[33]) +
                    Convert.ToUInt32(_rawData[34]) * 256 +
                    Convert.ToUInt32(_rawData[35]) * 65536, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double LampTempActualDouble
        {
            get
            {
                if (this.BoardADCType == Types.BoardADCType.Old)
                {
                    return LampTemperatureIntToDouble_Old(LampTempActualInteger);
                }
                else
                {
                    return LampTemperatureIntToDouble_UDM(LampTempActualInteger);
                }
            }
        }

        public virtual uint DriveVoltageUInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[36]) +
                    Convert.ToUInt32(_rawData[37]) * 256, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double DriveVoltageDouble
        {
            get
            {
                // Uses the UDM constants whatever the board type: 2048 counts from bytes 36–37
                // give 2048 · 3.3 / 4096 = 1.65.
                return DriveVoltageUInteger * Vinput_ref_UDM / Precision_UDM;
            }
        }

        public virtual byte FwVersionDetector
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[38], null);
                    
                return Convert.ToByte(readedValueObject);
            }
        }

        public virtual byte FwVersionLampDrv
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[39], null);                   

                return Convert.ToByte(readedValueObject);
            }
        }

        public virtual uint LampDoutSetUInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[40]) +
                    Convert.ToUInt32(_rawData[41]) * 256 +
                    Convert.ToUInt32(_rawData[42]) * 65536, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double LampDoutSetDouble
        {
            get
            {
                return LampDoutSetUInteger * 4.096 / (3.75 * 1024 * 1024 * 2);
            }
        }

        public virtual uint LampCurrentUInteger
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    Convert.ToUInt32(_rawData[43]) +
                    Convert.ToUInt32(_rawData[44]) * 256 +
                    Convert.ToUInt32(_rawData[45]) * 65536, null);
                return Convert.ToUInt32(readedValueObject);
            }
        }

        public virtual double LampCurrentDouble
        {
            get
            {
                // Old boards scale bytes 43–45 linearly with an offset, so 0 counts give −0.90692.
                // Other types ignore those bytes and divide LampDoutDouble, which is read from
                // bytes 27–29, by 100.
                if (this.BoardADCType == Types.BoardADCType.Old)
                {
                    return (LampCurrentUInteger * 4.096) * 31.01612 / (3.75 * 1024 * 1024 * 2) - 0.90692;
                }
                else
                {
                    return LampDoutDouble / 100;
                }
            }
        }

        public virtual BitArray LampBoardStatus
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[46], null);

                // Only bits 0, 5, 6 and 7 of byte 46 are copied into the 8-bit array; bits 1–4
                // always stay false.
                BitArray status = new BitArray(8);
                status.SetAll(false);
                status[0] = (Convert.ToByte(readedValueObject) & 0x01) != 0;
                status[5] = (Convert.ToByte(readedValueObject) & 0x20) != 0;
                status[6] = (Convert.ToByte(readedValueObject) & 0x40) != 0;
                status[7] = (Convert.ToByte(readedValueObject) & 0x80) != 0;
                
                return status;
            }
        }

        public virtual string LampBoardStatusStringOutput
        {
            get
            {
                StringBuilder sbOut = new StringBuilder();
                BitArray status = (BitArray)LampBoardStatus.Clone();
                sbOut.Append("Stabilizer Board Mode Switch: ");
                // The mode comes from bits 6 and 7: both clear means Auto, only bit 7 set means
                // Fixed, and any state with bit 6 set means Unknown.
                if (status[6] == false &&
                    status[7] == false)
                {
                    sbOut.Append("Auto Mode" + Environment.NewLine + Environment.NewLine);
                }
                else if (status[6] == false &&
                   status[7] == true)
                {
                    sbOut.Append("Fixed Mode" + Environment.NewLine + Environment.NewLine);
                }
                else
                {
                    sbOut.Append("Unknown Mode" + Environment.NewLine + Environment.NewLine);
                }
                sbOut.Append("Driver State: ");
                // Bit 5 gives the driver state and bit 0 the heater state; sections are separated
                // by a blank line, and the last one has no trailing newline.
                if (status[5] == true)
                {
                    sbOut.Append("ON" + Environment.NewLine + Environment.NewLine);
                }
                else
                {
                    sbOut.Append("OFF" + Environment.NewLine + Environment.NewLine);
                }
                sbOut.Append("Heater State: ");
                if (status[0] == true)
                {
                    sbOut.Append("ON");
                }
                else
                {
                    sbOut.Append("OFF");
                }

                return sbOut.ToString();
            }
        }

        public virtual byte LampBoardVersion
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[47], null);

                return Convert.ToByte(readedValueObject);
            }
        }

        public virtual bool DetectorBoardStatus_HasError
        {
            get
            {
                // The 0x02 PMT data filter bit of byte 48 does not count as an error.
                return (DetectorBoardStatus_Lamp_Communication_Error ||
                    DetectorBoardStatus_ADC_Error);
            }
        }

        public virtual bool DetectorBoardStatus_Lamp_Communication_Error
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[48], null);

                // Byte 48 carries the detector flags: 0x80 for lamp communication, 0x01 for ADC
                // and 0x02 for the PMT data filter; e.g. 0x81 sets both error properties.
                return (Convert.ToByte(readedValueObject) & 0x80) != 0;
            }
        }

        public virtual bool DetectorBoardStatus_ADC_Error
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[48], null);

                return (Convert.ToByte(readedValueObject) & 0x01) != 0;
            }
        }

        public virtual bool DetectorBoardStatus_PMT_Data_Filter
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[48], null);

                return (Convert.ToByte(readedValueObject) & 0x02) != 0;
            }
        }

        // For 2537 Detectors only...
        public virtual string DetectorBoardStatusStringOutput
        {
            get
            {
                StringBuilder sb = new StringBuilder();

                if (DetectorBoardStatus_Lamp_Communication_Error)
                {
                    sb.Append(Board_Status_NoCommunicationStatusString);
                }
                if (DetectorBoardStatus_ADC_Error)
                {
                    // When both errors are set they are joined by a newline; when neither is set
                    // the method returns OKStatusString.
                    if (sb.Length > 0) sb.Append("\n");
                    sb.Append(Board_Status_ADCError);
                }

                if (sb.Length > 0)
                    return sb.ToString();
                else
                    return OKStatusString;
            }
        }

        public virtual byte DetectorBoardVersion
        {
            get
            {
                object? readedValueObject = null;
                System.Threading.Interlocked.CompareExchange(ref readedValueObject,
                    _rawData[49], null);

                return Convert.ToByte(readedValueObject);
            }
        }

        // For 2537 Detectors only.
        public virtual string DetectorBoardVersionStringOutput
        {
            get
            {
                // Old boards show only byte 49 in decimal. Other types show byte 47, a dot and
                // byte 49, padding the last part to at least two digits, so 3 and 5 give 3.05, and
                // 3 and 120 give 3.120.
                if (this.BoardADCType == Types.BoardADCType.Old)
                {
                    return DetectorBoardVersion.ToString("D", StringTools.CurrentAppCulturInfo);
                }
                else
                {
                    StringBuilder sb = new StringBuilder();
                    sb.Append(LampBoardVersion.ToString("D", StringTools.CurrentAppCulturInfo));
                    sb.Append(".");
                    if (DetectorBoardVersion > 99)
                    {
                        sb.Append(DetectorBoardVersion.ToString("D3", StringTools.CurrentAppCulturInfo));
                    }
                    else
                    {
                        sb.Append(DetectorBoardVersion.ToString("D2", StringTools.CurrentAppCulturInfo));
                    }
                    return sb.ToString();
                }
            }
        }

        /// <summary>
        /// Computes volts = (input · F_old − 1.25) · 5600 / 1.25, then applies T = Tref · β / (β +
        /// Tref · ln(volts / Ro_UDM)) − 273.15. An input of about 6,685,714 makes volts equal 10000
        /// and returns 25 °C. When input · F_old ≤ 1.25, volts ≤ 0 and Math.Log returns −∞ or NaN.
        /// </summary>
        public static double LampTemperatureIntToDouble_Old(uint input)
        {
            double volts = (input * F_old - Vref_old) * R_old / Vref_old;
            // Convert to C.
            return (Tref_old * Beta_old) / 
                (Beta_old + Tref_old * (Math.Log(volts) - Math.Log(Ro_UDM))) - Tk_old;
        }

        /// <summary>
        /// Inverse of LampTemperatureIntToDouble_Old: 25 °C gives volts = Ro_UDM · e^0 = 10000 and
        /// so (10000 · 1.25 / 5600 + 1.25) / F_old ≈ 6,685,714. Convert.ToUInt32 rounds to the
        /// nearest integer and throws OverflowException for results outside the uint range.
        /// </summary>
        public static uint LampTemperatureDoubleToInt_old(double input)
        {
            double tempTemperatureK = input + Tk_old;    // Convert to K

            double volts = Ro_UDM * Math.Pow(Math.E, Beta_old * ((1 / tempTemperatureK) - (1 / Tref_old)));

            return
                Convert.ToUInt32(((volts * Vref_old / R_old) + Vref_old) / F_old);
        }

        /// <summary>
        /// Scales the count by 3.3 / 4096, subtracts it from 5.0, divides by Lt_UDM and applies the
        /// β equation with Beta_UDM, Ro_UDM and To_UDM; adding 25 − To_UDM turns kelvin into °C.
        /// Input 0 gives 5 / 0.000551 ≈ 9074 and about 27.2 °C, and larger counts give higher
        /// temperatures. From about 6206 counts up, the difference is no longer positive and the
        /// logarithm is undefined.
        /// </summary>
        public static double LampTemperatureIntToDouble_UDM(uint input)
        {
            double ADCV1_SrcV = ((double)input) * Vinput_ref_UDM / Precision_UDM;
            double Vo_mv = (Vref_UDM - ADCV1_SrcV);
            double I_T = Vo_mv / Lt_UDM;

            return
                1.0 / (Math.Log(I_T / Ro_UDM) / Beta_UDM + 1.0 / To_UDM) + 25.0 - To_UDM;
        }

        /// <summary>
        /// E.g. 30 °C gives Res_T_Ro ≈ 8026, then 5.0 − 8026 · 0.000551 ≈ 0.578, then about 717
        /// counts. Below roughly 27.2 °C the product exceeds 5.0, the count goes negative and
        /// Convert.ToUInt32 throws OverflowException; 25 °C gives −0.51 before scaling.
        /// </summary>
        public static uint LampTemperatureDoubleToInt_UDM(double input)
        {
            // http://en.wikipedia.org/wiki/Thermistor
            double tempTemperatureK = input - 25 + To_UDM;

            double Res_T_Ro = Math.Exp((1 / tempTemperatureK - 1 / To_UDM) * Beta_UDM) * Ro_UDM;
            double ADCV1_SrcV = ((-1) * (Res_T_Ro * Lt_UDM - Vref_UDM));

            return
                Convert.ToUInt32(((double)(ADCV1_SrcV) / Vinput_ref_UDM) * Precision_UDM);
        }

        /// <summary>
        /// Maps the 10-bit gain range 0–1023 onto 0–1.
        /// </summary>
        public static double PMTGainIntToDouble_UDM(uint input)
        {
            return input / 1023.0;
        }

        /// <summary>
        /// The cast truncates, so 0.5 gives 511.5 and then 511, not 512.
        /// </summary>
        public static uint PMTGainDoubleToInt_UDM(double input)
        {
            return (uint)(input * 1023);
        }

        public static double PMTOffsetIntToDouble_UDM(uint input)
        {
            return (input - 512.0) / 1000.0;
        }

        /// <summary>
        /// Inverse of PMTOffsetIntToDouble_UDM with truncation; e.g. 0.1 gives 100 + 512 = 612.
        /// </summary>
        public static uint PMTOffsetDoubleToInt_UDM(double input)
        {
            return (uint)(input * 1000 + 512);
        }

        /// <summary>
        /// Builds a frame of the same ADC type and fills it through InputRawData, so the copy has
        /// its own buffer and mutex. If the stored bytes fail the checksum, the ignored return
        /// value leaves the clone with a zeroed frame.
        /// </summary>
        public object Clone()
        {
            ReadFrameOf2700Board retVal = new ReadFrameOf2700Board(this.BoardADCType);
            retVal.InputRawData(this._rawData);

            return retVal;
        }
    }
}
