/*
 * Parses one Modbus TCP frame into a ModbusMessageBody and builds a normalized copy of its bytes
 * for sending. The constructor stores the settings, assigns a fresh IndexKey and calls
 * ParseMessage. ParseMessage checks the length for the message type, reads the header and the
 * type-specific fields, then runs three conversions in a fixed order: address, data, total number.
 * Each conversion copies SendingMessage, rewrites its part and stores the copy back, so each step
 * builds on the previous output while RawMessage keeps the received bytes. ChangeEndianness parses
 * RawMessage again, so new settings start from the original bytes and do not stack on earlier
 * conversions.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using WelmeTia.Utilities;

namespace WelmeTia.Modbus
{
    /// <summary>
    /// Represents a transmission unit.
    /// </summary>
    public class ModbusMessage: ICloneable
    {
        /// <summary>
        /// Callers pass Request or Response; ParseMessage turns a frame that fails its checks into
        /// one of the Wrong types.
        /// </summary>
        public enum ModbusMessageType
        {
            Request,
            Response,
            WrongRequest,
            WrongResponse
        }
        /// <summary>
        /// The key under which ModbusCommunicationData stores the message. It is settable, so a
        /// response can take its request's key, and Clone keeps it.
        /// </summary>
        public Guid IndexKey { get; set; }
        public ModbusMessageBody Message
        {
            get
            {
                return _Message;
            }
        }
        private ModbusMessageBody _Message = new ModbusMessageBody();

        /// <summary>
        /// Used only by Clone, which fills the fields itself.
        /// </summary>
        private ModbusMessage() { }
        public ModbusMessage(byte[] rawData, DateTime receivedDate, ModbusMessageType messageType, ModbusEndiannessAndAddressOffset dataBodyEndianness, object src, object dest, ModbusEndiannessAndAddressOffset dataAddressEndiannness, ModbusEndiannessAndAddressOffset dataTotalNumberEndianness)
        {
            #region Message Source and Destination
            Message.Source = src;
            Message.Destination = dest;
            #endregion
            IndexKey = Guid.NewGuid();  // init unique id
            if (dataBodyEndianness != null) { Message.DataBodyEndianness.CopyFrom(dataBodyEndianness); };
            if (dataTotalNumberEndianness != null) { Message.DataTotalNumberEndianness.CopyFrom(dataTotalNumberEndianness); };
            if (dataAddressEndiannness != null) { Message.DataAddressEndianness.CopyFrom(dataAddressEndiannness); };
            // A null total-number argument reaches ParseMessage as null, and that conversion is
            // skipped. For body and address the body's own objects are passed, and their defaults
            // count as compatible and change nothing.
            ParseMessage(rawData, receivedDate, messageType, Message.DataBodyEndianness, Message.DataAddressEndianness, dataTotalNumberEndianness);
        }
        /// <summary>
        /// A full parse needs non-empty data, a non-default receivedDate and at least
        /// GetMinimumFrameLength bytes. Otherwise only the settings are copied, IsCorrectMessage
        /// becomes false, and the type becomes WrongRequest for a request and WrongResponse for any
        /// other type. Nothing here sets IsCorrectMessage back to true, so a false from an earlier
        /// parse survives ChangeEndianness.
        /// </summary>
        public void ParseMessage(byte[] rawData, DateTime receivedDate, ModbusMessageType messageType, ModbusEndiannessAndAddressOffset dataBodyEndianness, ModbusEndiannessAndAddressOffset dataAddressEndiannness, ModbusEndiannessAndAddressOffset dataTotalNumberEndianness)
        {
            if (dataBodyEndianness != null) { _Message.DataBodyEndianness.CopyFrom(dataBodyEndianness); };
            if (dataAddressEndiannness != null) { _Message.DataAddressEndianness.CopyFrom(dataAddressEndiannness); };
            if (dataTotalNumberEndianness != null) { _Message.DataTotalNumberEndianness.CopyFrom(dataTotalNumberEndianness); };
            if (rawData != null && rawData.Length > 0 && receivedDate != default(DateTime) && rawData.Length >= GetMinimumFrameLength(rawData, messageType))
            {
                int messageLength = rawData.Length;
                // SendingMessage gets its own copy because the conversions rewrite it. RawMessage
                // keeps the caller's array itself, so later changes the caller makes to that array
                // show through.
                byte[] rawDataClone = new byte[rawData.Length];
                Array.Copy(rawData, rawDataClone, rawData.Length);
                _Message.SendingMessage = rawDataClone;
                _Message.RawMessage = rawData;
                _Message.ReceivedDate = receivedDate;
                // Modbus TCP layout: a seven-byte MBAP header whose last byte, index 6, is the
                // unit identifier, then the function code at 7 and the PDU fields from 8.
                _Message.FuncCode = rawData[7];
                _Message.UnitID = rawData[6];
                _Message.MessageType = messageType;
                if (messageType == ModbusMessageType.Request)
                {
                    // Every request carries a starting address at bytes 8–9 and, except single
                    // writes, a quantity at 10–11.
                    _Message.DataAddress = Utilities_Modbus.BytesToUShorts(new byte[] { rawData[8], rawData[9] })[0];
                    _Message.TotalNumberOfRequestData = Utilities_Modbus.BytesToUShorts(new byte[] { rawData[10], rawData[11] })[0];
                    if (_Message.FuncCode == 5 || _Message.FuncCode == 6)
                    {

                        // Single write (5 or 6): the value sits at 10–11, so the body is
                        // everything from byte 10 and the count is forced to 1. Example: a 12-byte
                        // frame yields a 2-byte body.
                        byte[] a = new byte[messageLength - 10];
                        Array.Copy(rawData, 10, a, 0, a.Length);
                        _Message.RequestDataBody = a;
                        _Message.TotalNumberOfRequestData = 1;
                    }
                    else if (_Message.FuncCode == 15 || _Message.FuncCode == 16)
                    {
                        // Multiple write (15 or 16): byte 12 is the byte count, so the values
                        // start at 13.
                        byte[] a = new byte[messageLength - 13];
                        Array.Copy(rawData, 13, a, 0, a.Length);
                        _Message.RequestDataBody = a;
                    }
                }
                else if (messageType == ModbusMessageType.Response)
                {
                    // Read responses put a byte count at 8 and data from 9, and they carry no
                    // address, hence DataAddress 0.
                    _Message.TotalNumberOfResponseData = rawData[8];
                    _Message.DataAddress = 0;
                    if (_Message.FuncCode == 5 || _Message.FuncCode == 6)
                    {
                        // Single-write responses echo the address at 8–9 and the value at 10–11,
                        // and the count is fixed at 2 bytes.
                        _Message.TotalNumberOfResponseData = 2;
                        _Message.DataAddress = Utilities_Modbus.BytesToUShorts(new byte[] { rawData[8], rawData[9] })[0];

                    }
                    else if (_Message.FuncCode == 15 || _Message.FuncCode == 16)
                    {
                        // Multiple-write responses echo the address at 8–9 and the quantity at
                        // 10–11.
                        _Message.TotalNumberOfResponseData = Utilities_Modbus.BytesToUShorts(new byte[] { rawData[10], rawData[11] })[0];
                        _Message.DataAddress = Utilities_Modbus.BytesToUShorts(new byte[] { rawData[8], rawData[9] })[0];
                    }
                    // The body is everything after byte 8 for every function code, so for writes
                    // it also holds the echoed address.
                    byte[] a = new byte[messageLength - 9];
                    Array.Copy(rawData, 9, a, 0, a.Length);
                    _Message.RespondDataBody = a;
                }

                // Function codes other than 1–6, 15 and 16 are flagged but are still stored and
                // converted.
                if (_Message.FuncCode != 1 && _Message.FuncCode != 2 && _Message.FuncCode != 3 && _Message.FuncCode != 4
                    && _Message.FuncCode != 5 && _Message.FuncCode != 6 && _Message.FuncCode != 15 && _Message.FuncCode != 16)
                { _Message.IsCorrectMessage = false; }

                // Order matters here: each conversion starts from the SendingMessage the previous
                // one left.
                ConvertFromIncompatibleAddress(ref _Message, dataAddressEndiannness);
                ConvertFromIncompatibleData(ref _Message, dataBodyEndianness);
                ConvertFromIncompatibleTotalNumber(ref _Message, dataTotalNumberEndianness);
            }
            else
            {
                _Message.IsCorrectMessage = false;
                if (messageType == ModbusMessageType.Request) { _Message.MessageType = ModbusMessageType.WrongRequest; }
                else { _Message.MessageType = ModbusMessageType.WrongResponse; }
            }
        }
        /// <summary>
        /// Minimum length for the header plus the fields ParseMessage will read. Under 8 bytes it
        /// returns 8, so the caller's check fails before byte 7 is read. Requests need 12 (address
        /// and quantity), or 13 for multiple writes, whose byte count sits at 12. Responses need 10
        /// for single writes, 12 for multiple writes and 9 otherwise; any other type needs 8.
        /// </summary>
        private static int GetMinimumFrameLength(byte[] rawData, ModbusMessageType messageType)
        {
            if (rawData.Length < 8) { return 8; }
            byte funcCode = rawData[7];
            if (messageType == ModbusMessageType.Request)
            {
                return (funcCode == 15 || funcCode == 16) ? 13 : 12;
            }
            if (messageType == ModbusMessageType.Response)
            {
                if (funcCode == 5 || funcCode == 6) { return 10; }
                if (funcCode == 15 || funcCode == 16) { return 12; }
                return 9;
            }
            return 8;
        }
        /// <summary>
        /// A null argument skips that conversion, so those bytes stay as received while the body's
        /// settings object keeps its previous values.
        /// </summary>
        public void ChangeEndianness(ModbusEndiannessAndAddressOffset dataBodyEndianness, ModbusEndiannessAndAddressOffset dataAddressEndianness, ModbusEndiannessAndAddressOffset dataTotalNumberEndianness)
        {
            ParseMessage(_Message.RawMessage, _Message.ReceivedDate, _Message.MessageType, dataBodyEndianness, dataAddressEndianness, dataTotalNumberEndianness);
        }
        /// <summary>
        /// Subtracts the table offset chosen by function code from the address at bytes 8–9, then
        /// writes the result back high byte first at 8. Little-endian orders read byte 9 as the
        /// high byte. Example: big-endian 9C 41 reads as 40001, and with function 3 and
        /// holding-register offset 40001 the result is 0, written as 00 00. The ushort subtraction
        /// is unchecked, so an address below its offset wraps modulo 65536.
        /// </summary>
        public static void ConvertFromIncompatibleAddress(ref ModbusMessageBody message, ModbusEndiannessAndAddressOffset sourceEndianness)
        {
            if (sourceEndianness != null)
            {
                if (sourceEndianness.IsIncompatibleModbusSetting())
                {
                    // Both arrays must reach byte 9; a shorter frame is left as it is.
                    if (message.RawMessage != null && message.RawMessage.Length > 9 && message.SendingMessage.Length > 9)
                    {
                        byte[] sendingCompatibleMessage = new byte[message.RawMessage.Length];
                        Array.Copy(message.SendingMessage, sendingCompatibleMessage, message.SendingMessage.Length);
                        ushort DataAddress;
                        if (sourceEndianness.Endianness == ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian || sourceEndianness.Endianness == ModbusEndiannessAndAddressOffset.ModbusEndianness.BothLittleEndian)
                        {
                            DataAddress = (ushort)((sendingCompatibleMessage[9] * 256) + sendingCompatibleMessage[8]);
                        }
                        else
                        {
                            DataAddress = (ushort)((sendingCompatibleMessage[8] * 256) + sendingCompatibleMessage[9]);
                        }
                        if (message.MessageType == ModbusMessageType.Request)
                        {
                            // An unlisted function code subtracts nothing, but the address is
                            // still rewritten in big-endian order.
                            switch (message.FuncCode)
                            {
                                case 0x01:
                                    DataAddress -= (ushort)sourceEndianness.CoilAddressOffset;
                                    break;
                                case 0x02:
                                    DataAddress -= (ushort)sourceEndianness.DiscreteInputAddressOffset;
                                    break;
                                case 0x03:
                                    DataAddress -= (ushort)sourceEndianness.HoldingRegisterAddressOffset;
                                    break;
                                case 0x04:
                                    DataAddress -= (ushort)sourceEndianness.InputRegisterAddressOffset;
                                    break;
                                case 0x05:
                                    DataAddress -= (ushort)sourceEndianness.CoilAddressOffset;
                                    break;
                                case 0x06:
                                    DataAddress -= (ushort)sourceEndianness.HoldingRegisterAddressOffset;
                                    break;
                                case 0x0f:
                                    DataAddress -= (ushort)sourceEndianness.CoilAddressOffset;
                                    break;
                                case 0x10:
                                    DataAddress -= (ushort)sourceEndianness.HoldingRegisterAddressOffset;
                                    break;
                            }
                            sendingCompatibleMessage[8] = (byte)(DataAddress / 256);
                            sendingCompatibleMessage[9] = (byte)(DataAddress - (sendingCompatibleMessage[8] * 256));
                        }
                        else if (message.MessageType == ModbusMessageType.Response)
                        {
                            // Read responses hold a byte count at 8, not an address, so they
                            // return before any rewrite and before the settings are recorded.
                            switch (message.FuncCode)
                            {
                                case 0x01:
                                    return;
                                case 0x02:
                                    return;
                                case 0x03:
                                    return;
                                case 0x04:
                                    return;
                                case 0x05:
                                    DataAddress -= (ushort)sourceEndianness.CoilAddressOffset;
                                    break;
                                case 0x06:
                                    DataAddress -= (ushort)sourceEndianness.HoldingRegisterAddressOffset;
                                    break;
                                case 0x0f:
                                    DataAddress -= (ushort)sourceEndianness.CoilAddressOffset;
                                    break;
                                case 0x10:
                                    DataAddress -= (ushort)sourceEndianness.HoldingRegisterAddressOffset;
                                    break;
                            }
                            sendingCompatibleMessage[8] = (byte)(DataAddress / 256);
                            sendingCompatibleMessage[9] = (byte)(DataAddress - (sendingCompatibleMessage[8] * 256));
                        }
                        message.DataAddress = DataAddress;
                        message.SendingMessage = sendingCompatibleMessage;
                        message.DataAddressEndianness.CopyFrom(sourceEndianness);
                    }
                }
            }
        }
        /// <summary>
        /// Reorders the value bytes in SendingMessage for the source order and leaves
        /// RequestDataBody and RespondDataBody as received. Read requests (1–4) and multiple-write
        /// responses carry no values and keep startOffset -1, so only the copy and the recorded
        /// settings change.
        /// </summary>
        public static void ConvertFromIncompatibleData(ref ModbusMessageBody message, ModbusEndiannessAndAddressOffset sourceEndianness)
        {
            if (sourceEndianness != null)
            {
                if (sourceEndianness.IsIncompatibleModbusSetting())
                {
                    if (message.RawMessage != null && message.RawMessage.Length > 0)
                    {
                        byte[] sendingCompatibleMessage = new byte[message.RawMessage.Length];
                        Array.Copy(message.SendingMessage, sendingCompatibleMessage, message.SendingMessage.Length);
                        int startOffset = -1;
                        int dataLength = 0;
                        if (message.MessageType == ModbusMessageType.Request)
                        {
                            dataLength = message.RequestDataBody.Length;
                            switch (message.FuncCode)
                            {
                                case 0x05:
                                    startOffset = 10;
                                    break;
                                case 0x06:
                                    startOffset = 10;
                                    break;
                                case 0x0f:
                                    startOffset = 13;
                                    break;
                                case 0x10:
                                    startOffset = 13;
                                    break;
                            }
                        }
                        else if (message.MessageType == ModbusMessageType.Response && message.FuncCode != 0x0f && message.FuncCode != 0x10)
                        {
                            // A read response's data follows its byte count; a single write's echo
                            // holds its value after the address. Multiple writes echo no data.
                            startOffset = (message.FuncCode == 0x05 || message.FuncCode == 0x06) ? 10 : 9;
                            dataLength = message.RespondDataBody.Length;
                        }
                        if (startOffset > -1)
                        {
                            // maxOffset bounds the data region. The pair loops also stop at the
                            // array end, because a single-write response starts at 10 while its
                            // body length counts from 9.
                            int maxOffset = startOffset + dataLength;
                            // BothBigEndian matches no case and leaves the bytes as they are.
                            switch (sourceEndianness.Endianness)
                            {
                                case ModbusEndiannessAndAddressOffset.ModbusEndianness.BothLittleEndian:
                                    // Register functions (3, 4, 16) go through the utility four
                                    // bytes at a time; a trailing group shorter than four is left
                                    // as is, e.g. six data bytes convert only the first four.
                                    if (message.FuncCode == 0x03 || message.FuncCode == 0x04 || message.FuncCode == 0x10)
                                    {
                                        for (int i = startOffset; i + 3 < maxOffset; i += 4)
                                        {
                                            Utilities_Modbus.ConvertCompatibleModBus4BytesDataToBeIncompatible(ref sendingCompatibleMessage, i, message.DataBodyEndianness);
                                        }
                                    }
                                    else
                                    {
                                        // Coil functions and single writes swap each byte pair: 12
                                        // 34 becomes 34 12.
                                        for (int i = startOffset; i + 1 < maxOffset && i + 1 < sendingCompatibleMessage.Length; i += 2)
                                        {
                                            GenericTools.Swap<byte>(ref sendingCompatibleMessage[i], ref sendingCompatibleMessage[i + 1]);
                                        }
                                    }
                                    break;
                                // With this order only register data changes; coil and
                                // single-write values pass through.
                                case ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideBigEndian:
                                    if (message.FuncCode == 0x03 || message.FuncCode == 0x04 || message.FuncCode == 0x10)
                                    {
                                        for (int i = startOffset; i + 3 < maxOffset; i += 4)
                                        {
                                            Utilities_Modbus.ConvertCompatibleModBus4BytesDataToBeIncompatible(ref sendingCompatibleMessage, i, message.DataBodyEndianness);
                                        }
                                    }
                                    break;
                                case ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian:
                                    // Swaps every pair whatever the function code: 12 34 56 78
                                    // becomes 34 12 78 56, and an odd last byte is left alone.
                                    for (int i = startOffset; i + 1 < maxOffset && i + 1 < sendingCompatibleMessage.Length; i += 2)
                                    {
                                        GenericTools.Swap<byte>(ref sendingCompatibleMessage[i], ref sendingCompatibleMessage[i + 1]);
                                    }
                                    break;
                            }
                        }
                        message.SendingMessage = sendingCompatibleMessage;
                        message.DataBodyEndianness.CopyFrom(sourceEndianness);
                    }
                }
            }
        }
        /// <summary>
        /// Only little-endian sources change the count, and only where bytes 10–11 hold one: requests
        /// other than function codes 5 and 6, and responses with function code 15 or 16.
        /// </summary>
        public static void ConvertFromIncompatibleTotalNumber(ref ModbusMessageBody message, ModbusEndiannessAndAddressOffset sourceEndianness)
        {
            if (sourceEndianness != null)
            {
                if (sourceEndianness.IsIncompatibleModbusSetting())
                {
                    if (message.RawMessage != null && message.RawMessage.Length > 0)
                    {
                        byte[] sendingCompatibleMessage = new byte[message.RawMessage.Length];
                        Array.Copy(message.SendingMessage, sendingCompatibleMessage, message.SendingMessage.Length);
                        try
                        {
                            if (message.MessageType == ModbusMessageType.Request)
                            {
                                // Swaps bytes 10 and 11 and reads them back high byte first, so
                                // the stored count becomes the true number. Example: a
                                // little-endian read request with 0A 00 there becomes 00 0A, a
                                // count of 10.
                                if ((sourceEndianness.Endianness == ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian || sourceEndianness.Endianness == ModbusEndiannessAndAddressOffset.ModbusEndianness.BothLittleEndian)
                                    && sendingCompatibleMessage.Length > 11)
                                {
                                    ushort TotalNumberOfRequestData = message.TotalNumberOfRequestData;
                                    switch (message.FuncCode)
                                    {
                                        case 0x01:
                                        case 0x02:
                                        case 0x03:
                                        case 0x04:
                                        case 0x0f:
                                        case 0x10:
                                            GenericTools.Swap<byte>(ref sendingCompatibleMessage[10], ref sendingCompatibleMessage[11]);
                                            TotalNumberOfRequestData = (ushort)(sendingCompatibleMessage[10] * 256 + sendingCompatibleMessage[11]);
                                            break;
                                    }
                                    message.TotalNumberOfRequestData = TotalNumberOfRequestData;
                                }
                            }
                            else if (message.MessageType == ModbusMessageType.Response)
                            {
                                if ((sourceEndianness.Endianness == ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian || sourceEndianness.Endianness == ModbusEndiannessAndAddressOffset.ModbusEndianness.BothLittleEndian)
                                    && sendingCompatibleMessage.Length > 11)
                                {
                                    ushort TotalNumberOfResponseData = message.TotalNumberOfResponseData;
                                    switch (message.FuncCode)
                                    {
                                        case 0x0f:
                                        case 0x10:
                                            GenericTools.Swap<byte>(ref sendingCompatibleMessage[10], ref sendingCompatibleMessage[11]);
                                            TotalNumberOfResponseData = (ushort)(sendingCompatibleMessage[10] * 256 + sendingCompatibleMessage[11]);
                                            break;
                                    }
                                    message.TotalNumberOfResponseData = TotalNumberOfResponseData;
                                }
                            }
                            message.SendingMessage = sendingCompatibleMessage;
                            message.DataTotalNumberEndianness.CopyFrom(sourceEndianness);
                        }
                        catch (ArgumentOutOfRangeException exc)
                        {
                            // The copy is discarded, so SendingMessage and the recorded settings
                            // stay as they were.
                            DebugTools.HandleException(exc);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// The clone shares IndexKey with the original, so storing it files it under the same
        /// session; the body is cloned deeply.
        /// </summary>
        public object Clone()
        {
            var _MessageResult = _Message?.Clone();
            ModbusMessage Result = new ModbusMessage()
            {
                IndexKey = this.IndexKey,
                _Message = (_MessageResult != null) ? (ModbusMessageBody)_MessageResult : new ModbusMessageBody(),
            };
            return Result;
        }
    }
}
