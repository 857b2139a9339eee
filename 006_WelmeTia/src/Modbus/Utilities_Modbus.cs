/*
 * Helpers for Modbus traffic: they look up function-code names, check a parsed ModbusMessage's
 * address and quantity fields against fixed limits, turn raw data bytes into ushort, float or int
 * arrays, and list the values of the register address-offset enums. The conversions depend on two
 * settings. One is the static IsSystemLittleEndian property, which callers can change. The other
 * is the Endianness of the ModbusEndiannessAndAddressOffset passed in. The float and int
 * converters first call ConvertCompatibleModBus4BytesDataToBeIncompatible on each 4-byte group,
 * and that call rearranges the caller's array in place before the value is read.
 */
using System;
using System.Collections.Generic;
using WelmeTia.Utilities;
using static WelmeTia.Modbus.Utilities_Modbus;

namespace WelmeTia.Modbus
{
    public static class Utilities_Modbus
    {
        /// <summary>
        /// Codes returned by CheckModBusAddressAndDataNumberError. Values 10 to 17 are request
        /// address errors, one per function code. Values 20 to 27 are response address errors.
        /// Values 30 and 31 mean the request or response quantity is over its limit, and 90 means
        /// the message is null or of an unknown type.
        /// </summary>
        public enum ModBusAddressAndDataNumberError
        {
            NoObviousError = 0,
            CoilReadRequestAddressError = 10,
            DiscreteInputReadRequestAddressError = 11,
            InputRegisterReadRequestAddressError = 12,
            HoldingRegisterReadRequestAddressError = 13,
            SingleCoilWriteRequestAddressError = 14,
            MultiCoilsWriteRequestAddressError = 15,
            SingleRegisterWriteRequestAddressError = 16,
            MultiRegistersWriteRequestAddressError = 17,


            ResponseAddressError = 20,
            SingleCoilWriteResponseAddressError = 24,
            MultiCoilstWriteResponseAddressError = 25,
            SingleRegisterWriteResponseAddressError = 26,
            MultiRegistersWriteResponseAddressError = 27,


            TotalNumberOfRequestError = 30,
            TotalNumberOfResponseError = 31,


            MessageFormatError = 90
        }


        /// <summary>
        /// 65536 is 2^16. Multiplying a word by it moves that word into the upper 16 bits, and
        /// LowWordMask keeps only the lower 16 bits.
        /// </summary>
        public const int HighWordFactor = 65536;
        public const int LowWordMask = 65535;
        /// <summary>
        /// 256 is 2^8. Multiplying a byte by it makes that byte the high byte of a ushort, as in
        /// the byte-to-ushort converters below.
        /// </summary>
        public const int HighByteFactor = 256;
        public const int LowByteMask = 255;

        /// <summary>
        /// Equal to ushort.MaxValue, the largest value a 16-bit address can hold.
        /// </summary>
        public const ushort InvalidModbusAddress = 65535;
        /// <summary>
        /// Used by CheckModBusAddressAndDataNumberError as the upper limit on the response data
        /// count for function codes 1 to 4.
        /// </summary>
        public const int MaxLengthOfModbusDataBody = 250;

        /// <summary>
        /// The eight titles are in the same order as the eight EndiannessEditingType members, so
        /// (int)type can be used as an index into this array.
        /// </summary>
        public static readonly string[] EndiannessEditingTypeTitles = new string[] {
                "Endianness Setting for Request Data Analyze",
                "Endianness Setting for Response Data Analyze",
                "Endianness Setting for Request Address",
                "Endianness Setting for Request Data Body",
                "Endianness Setting for Total Number of Request Units",
                "Endianness Setting for Response Address",
                "Endianness Setting for Response Data Body",
                "Endianness Setting for Total Number of Response Units/Bytes"};

        /// <summary>
        /// Starts as the host's real byte order but can be set. BytesToUShorts and the 4-byte
        /// converters read this flag, not BitConverter.IsLittleEndian, so changing it changes how
        /// they combine bytes.
        /// </summary>
        public static bool IsSystemLittleEndian { get; set; } = BitConverter.IsLittleEndian;

        /// <summary>
        /// Keyed by the byte value of each of the eight FunctionCode members;
        /// GetModbusFunctionCodeName falls back to "Invalid" for any other code.
        /// </summary>
        private static readonly Dictionary<byte, string> FunctionCodeNameDictionary =
            new Dictionary<byte, string>() {
                {(byte)FunctionCode.ReadCoils,"Read Coils"},
                {(byte)FunctionCode.ReadDiscreteInputs, "Read Discrete Inputs"},
                {(byte)FunctionCode.ReadHoldingRegisters, "Read Multi. Holding Reg."},
                {(byte)FunctionCode.ReadInputRegisters, "Read Input Registers"},
                {(byte)FunctionCode.WriteSingleCoil, "Write Single Coil"},
                {(byte)FunctionCode.WriteSingleRegister, "Write Single Holding Reg."},
                {(byte)FunctionCode.WriteMultipleCoils, "Write Multi. Coils"},
                {(byte)FunctionCode.WriteMultipleRegisters, "Write Multi. Holding Reg."}
        };

        /// <summary>
        /// The usual Modbus reference-number bases for each data table, for example holding
        /// register 0 is shown as 40001 and input register 0 as 30001.
        /// </summary>
        public enum DefaultAddressOffset : UInt16
        {
            Coil = 1,
            DiscreteInput = 10001,
            InputRegister = 30001,
            HoldingRegister = 40001
        }

        /// <summary>
        /// The standard public Modbus function codes. CheckModBusAddressAndDataNumberError compares
        /// FuncCode against these same numbers written as integer literals.
        /// </summary>
        public enum FunctionCode : byte
        {
            ReadCoils = 1,
            ReadDiscreteInputs = 2,
            ReadHoldingRegisters = 3,
            ReadInputRegisters = 4,
            WriteSingleCoil = 5,
            WriteSingleRegister = 6,
            WriteMultipleCoils = 15,
            WriteMultipleRegisters = 16
        }

        /// <summary>
        /// Declared in the same order as EndiannessEditingTypeTitles, so each member's integer
        /// value is the index of its title.
        /// </summary>
        public enum EndiannessEditingType
        {
            EditForRequestDataAnalyze,
            EditForResponseDataAnalyze,
            EditForRequestAddress,
            EditForRequestDataBody,
            EditForRequestTotalNumberOfUnits,
            EditForResponseAddress,
            EditForResponseDataBody,
            EditForResponseTotalNumberOfUnitsBytes
        }

        /// <summary>
        /// Looks the code up once with TryGetValue. For example, 3 gives "Read Multi. Holding Reg."
        /// and 7 gives "Invalid".
        /// </summary>
        public static string GetModbusFunctionCodeName(byte funcCode)
        {
            string nameSring;

            if (FunctionCodeNameDictionary.TryGetValue(funcCode, out nameSring))
            {
                return nameSring;
            }

            return "Invalid";
        }

        /// <summary>
        /// Pairs bytes into words and drops an odd trailing byte, so 5 bytes give 2 values. A null
        /// array throws on the Length access.
        /// </summary>
        public static ushort[] BytesToUShorts(byte[] AIn)
        {
            ushort[] values = new ushort[AIn.Length / 2];
            int j;

            for (int i = 0; i < values.Length; i++)
            {
                // j is the index of the first byte of word i, that is 2*i.
                j = i + i;
                // With the flag true the first byte of each pair is the high byte: {0x12, 0x34}
                // gives 0x12*256 + 0x34 = 0x1234. With the flag false the same pair gives 0x3412.
                if (IsSystemLittleEndian)
                {
                    values[i] = Convert.ToUInt16(AIn[j] * HighByteFactor + AIn[j + 1]);
                }
                else
                {
                    values[i] = Convert.ToUInt16(AIn[j + 1] * HighByteFactor + AIn[j]);
                }
            }

            return values;
        }

        /// <summary>
        /// Returns the first problem found, or NoObviousError. The address check runs before the
        /// quantity check for each function code, so a message that breaks both rules reports only
        /// the address error. Function codes outside the eight listed also return NoObviousError.
        /// </summary>
        public static ModBusAddressAndDataNumberError CheckModBusAddressAndDataNumberError(ModbusMessage message)
        {
            ModBusAddressAndDataNumberError retError = ModBusAddressAndDataNumberError.NoObviousError;

            // A null message is reported as MessageFormatError instead of throwing.
            if (message != null)
            {
                // Only the Request and Response types are checked; any other message type falls to
                // the default branch and is reported as MessageFormatError.
                switch (message.Message.MessageType)
                {
                    case ModbusMessage.ModbusMessageType.Request:
                        switch (message.Message.FuncCode)
                        {
                            // Bit reads (codes 1 and 2) and multiple-coil writes allow at most
                            // 2000 items. Register reads and writes (codes 3, 4 and 16) allow at
                            // most 125. For example, a code 3 request at address 100 for 126
                            // registers returns TotalNumberOfRequestError.
                            case 1:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.CoilReadRequestAddressError;
                                }
                                else if (message.Message.TotalNumberOfRequestData > 2000)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfRequestError;
                                }
                                break;

                            case 2:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.DiscreteInputReadRequestAddressError;
                                }
                                else if (message.Message.TotalNumberOfRequestData > 2000)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfRequestError;
                                }
                                break;

                            case 3:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.HoldingRegisterReadRequestAddressError;
                                }
                                else if (message.Message.TotalNumberOfRequestData > 125)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfRequestError;
                                }
                                break;

                            case 4:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.InputRegisterReadRequestAddressError;
                                }
                                else if (message.Message.TotalNumberOfRequestData > 125)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfRequestError;
                                }
                                break;

                            // Single writes carry no quantity field, so only the address is
                            // checked.
                            case 5:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.SingleCoilWriteRequestAddressError;
                                }
                                break;

                            case 6:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.SingleRegisterWriteRequestAddressError;
                                }
                                break;

                            case 15:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.MultiCoilsWriteRequestAddressError;
                                }
                                else if (message.Message.TotalNumberOfRequestData > 2000)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfRequestError;
                                }
                                break;

                            case 16:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.MultiRegistersWriteRequestAddressError;
                                }
                                else if (message.Message.TotalNumberOfRequestData > 125)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfRequestError;
                                }
                                break;
                        }

                        break;

                    // For read responses (codes 1 to 4) no address is checked, only the returned
                    // count against 250. Write responses echo the request, so they get the same
                    // address check as requests and the same 2000 or 125 item limit.
                    case ModbusMessage.ModbusMessageType.Response:
                        switch (message.Message.FuncCode)
                        {
                            case 1:
                                if (message.Message.TotalNumberOfResponseData > MaxLengthOfModbusDataBody)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfResponseError;
                                }

                                break;

                            case 2:
                                if (message.Message.TotalNumberOfResponseData > MaxLengthOfModbusDataBody)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfResponseError;
                                }

                                break;

                            case 3:
                                if (message.Message.TotalNumberOfResponseData > MaxLengthOfModbusDataBody)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfResponseError;
                                }

                                break;

                            case 4:
                                if (message.Message.TotalNumberOfResponseData > MaxLengthOfModbusDataBody)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfResponseError;
                                }

                                break;

                            case 5:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.SingleCoilWriteResponseAddressError;
                                }
                                break;

                            case 6:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.SingleRegisterWriteResponseAddressError;
                                }
                                break;

                            case 15:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.MultiCoilstWriteResponseAddressError;
                                }
                                else if (message.Message.TotalNumberOfResponseData > 2000)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfResponseError;
                                }
                                break;

                            case 16:
                                if (message.Message.DataAddress > 9999)
                                {
                                    retError = ModBusAddressAndDataNumberError.MultiRegistersWriteResponseAddressError;
                                }
                                else if (message.Message.TotalNumberOfResponseData > 125)
                                {
                                    retError = ModBusAddressAndDataNumberError.TotalNumberOfResponseError;
                                }
                                break;
                        }

                        break;

                    // The message type is neither Request nor Response.
                    default:
                        retError = ModBusAddressAndDataNumberError.MessageFormatError;

                        break;
                }
            }
            else
            {
                retError = ModBusAddressAndDataNumberError.MessageFormatError;
            }

            return retError;
        }

        /// <summary>
        /// Makes 16-bit words using the device's byte order instead of the host flag. The Both and
        /// Inside variants of each order are grouped together because only the order within one
        /// word matters here. An odd length is padded to one more word. Big-endian {0x01,0x02,0x03}
        /// gives 0x0102, 0x0300, and little-endian gives 0x0201, 0x0003.
        /// </summary>
        public static ushort[] BytesToUShortsForImcompatibleModbus(byte[] AnIn, ModbusEndiannessAndAddressOffset EndiannessAndOffset)
        {
            ushort[] values = new ushort[(AnIn.Length + 1) / 2];
            ushort preOne = 0;
            ushort postOne = 0;

            for (int i = 0; i < values.Length; ++i)
            {
                switch (EndiannessAndOffset.Endianness)
                {
                    case ModbusEndiannessAndAddressOffset.ModbusEndianness.BothBigEndian:
                    case ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideBigEndian:
                        preOne = AnIn[i * 2];
                        // A missing last byte counts as zero, so the final word is not read past
                        // the end of the array.
                        if ((i * 2 + 1) < AnIn.Length)
                        {
                            postOne = AnIn[i * 2 + 1];
                        }
                        else
                        {
                            postOne = 0;
                        }
                        break;

                    case ModbusEndiannessAndAddressOffset.ModbusEndianness.BothLittleEndian:
                    case ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian:
                        postOne = AnIn[i * 2];
                        if ((i * 2 + 1) < AnIn.Length)
                        {
                            preOne = AnIn[i * 2 + 1];
                        }
                        else
                        {
                            preOne = 0;
                        }
                        break;
                }

                // preOne is always the high byte and postOne the low byte, whichever order they
                // were read in.
                values[i] = (ushort)(preOne * HighByteFactor + postOne);
            }

            return values;
        }

        /// <summary>
        /// Reads one float per 4 bytes and ignores up to 3 trailing bytes. Each group is first
        /// rearranged in place into most-significant-first order and then decoded. For example,
        /// BothBigEndian {0x3F,0x80,0x00,0x00} gives 1.0f, and InsideBigEndian
        /// {0x00,0x00,0x3F,0x80} is rearranged to the same bytes and also gives 1.0f.
        /// </summary>
        public static float[] BytesToSinglesForIncompatibleModbus(
            byte[] AIn, ModbusEndiannessAndAddressOffset EndiannessAndOffset)
        {
            float[] values = new float[AIn.Length / 4];
            int i2;
            // Only the first four bytes of this buffer are written and read; the same buffer is
            // reused for every value.
            byte[] bytes = new byte[5];

            for (int i = 0; i < values.Length; i++)
            {
                i2 = i * 4;
                // AIn is changed in place, so when the method returns the caller's array holds the
                // rearranged bytes.
                ConvertCompatibleModBus4BytesDataToBeIncompatible(
                    ref AIn, i2, EndiannessAndOffset);

                // After the rearrangement the group is most-significant-first. BitConverter on a
                // little-endian host reads least-significant-first, so the bytes are copied in
                // reverse order. If IsSystemLittleEndian is set false on a little-endian host, the
                // bytes are copied as they are and the value is decoded in the opposite order.
                if (IsSystemLittleEndian)
                {
                    bytes[0] = AIn[i2 + 3];
                    bytes[1] = AIn[i2 + 2];
                    bytes[2] = AIn[i2 + 1];
                    bytes[3] = AIn[i2];
                }
                else
                {
                    Array.Copy(AIn, i2, bytes, 0, 4);
                }

                values[i] = BitConverter.ToSingle(bytes, 0);
            }

            return values;
        }

        /// <summary>
        /// Works the same way as BytesToSinglesForIncompatibleModbus: 4 bytes per value, the group
        /// is rearranged in place, then reversed when IsSystemLittleEndian is true. For example,
        /// {0x00,0x00,0x01,0x00} with BothBigEndian gives 256.
        /// </summary>
        public static int[] BytesToIntegersForIncompatibleModbus(
            byte[] AIn, ModbusEndiannessAndAddressOffset EndiannessAndOffset)
        {
            int[] values = new int[AIn.Length / 4];
            int i2;
            byte[] bytes = new byte[5];

            for (int i = 0; i < values.Length; i++)
            {
                i2 = i * 4;
                ConvertCompatibleModBus4BytesDataToBeIncompatible(
                    ref AIn, i2, EndiannessAndOffset);

                if (IsSystemLittleEndian)
                {
                    bytes[0] = AIn[i2 + 3];
                    bytes[1] = AIn[i2 + 2];
                    bytes[2] = AIn[i2 + 1];
                    bytes[3] = AIn[i2];
                }
                else
                {
                    Array.Copy(AIn, i2, bytes, 0, 4);
                }

                values[i] = BitConverter.ToInt32(bytes, 0);
            }

            return values;
        }

        /// <summary>
        /// Turns one 4-byte group starting at StartIndex into most-significant-first order, working
        /// in place. Bytes must hold at least StartIndex + 4 items; the two callers ensure this by
        /// looping over Length / 4 groups.
        /// </summary>
        public static void ConvertCompatibleModBus4BytesDataToBeIncompatible(
            ref byte[] Bytes, int StartIndex, ModbusEndiannessAndAddressOffset EndiannessAndOffset)
        {
            switch (EndiannessAndOffset.Endianness)
            {
                // The group is already most-significant-first, so nothing moves.
                case ModbusEndiannessAndAddressOffset.ModbusEndianness.BothBigEndian:
                    break;

                // Positions 3 and 0, then 2 and 1, are exchanged, which reverses the group:
                // [a,b,c,d] becomes [d,c,b,a].
                case ModbusEndiannessAndAddressOffset.ModbusEndianness.BothLittleEndian:
                    GenericTools.Swap(ref Bytes[StartIndex + 3], ref Bytes[StartIndex]);
                    GenericTools.Swap(ref Bytes[StartIndex + 2], ref Bytes[StartIndex + 1]);
                    break;

                // Exchanges the two 16-bit words and keeps the byte order inside each: [a,b,c,d]
                // becomes [c,d,a,b].
                case ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideBigEndian:
                    GenericTools.Swap(ref Bytes[StartIndex + 3], ref Bytes[StartIndex + 1]);
                    GenericTools.Swap(ref Bytes[StartIndex + 2], ref Bytes[StartIndex]);
                    break;

                // Swaps the bytes inside each word and keeps the word order: [a,b,c,d] becomes
                // [b,a,d,c].
                case ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian:
                    GenericTools.Swap(ref Bytes[StartIndex + 3], ref Bytes[StartIndex + 2]);
                    GenericTools.Swap(ref Bytes[StartIndex + 1], ref Bytes[StartIndex]);
                    break;
            }
        }

        /// <summary>
        /// Returns the enum's values in the order Enum.GetValues gives them, which is sorted by
        /// numeric value. Convert.ToUInt16 throws OverflowException for any member whose value does
        /// not fit in a ushort.
        /// </summary>
        public static ushort[] GetModbusInputRegisterAddressOffsetValueList()
        {
            Array values = Enum.GetValues(typeof(ModbusEndiannessAndAddressOffset.ModbusInputRegisterAddressOffset));
            ushort[] output = new ushort[values.Length];

            for (int i = 0; i < output.Length; i++)
            {
                output[i] = Convert.ToUInt16(values.GetValue(i));
            }

            return output;
        }

        /// <summary>
        /// Does the same as the input-register version, but for the holding-register offset enum.
        /// </summary>
        public static ushort[] GetModbusHoldingRegisterAddressOffsetValueList()
        {
            Array values = Enum.GetValues(typeof(ModbusEndiannessAndAddressOffset.ModbusHoldingRegisterAddressOffset));
            ushort[] output = new ushort[values.Length];

            for (int i = 0; i < output.Length; i++)
            {
                output[i] = Convert.ToUInt16(values.GetValue(i));
            }

            return output;
        }
    }
}
