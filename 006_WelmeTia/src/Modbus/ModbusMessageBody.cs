/*
 * Plain holder for one parsed frame: header fields, address, counts, extracted payloads, the
 * received bytes, the rewritten bytes for sending, and the three settings objects that produced
 * them. ModbusMessage fills all of it during ParseMessage and its conversions.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace WelmeTia.Modbus
{
    public class ModbusMessageBody: ICloneable
    {
        /// <summary>
        /// Arrays start empty rather than null, which lets Clone copy them without checks.
        /// </summary>
        public byte[] RequestDataBody = Array.Empty<byte>();
        public byte[] RespondDataBody = Array.Empty<byte>();
        public byte UnitID { get; set; }
        public byte FuncCode { get; set; }
        public ushort DataAddress { get; set; }
        public ushort TotalNumberOfRequestData { get; set; }
        public ushort TotalNumberOfResponseData { get; set; }
        public byte[] RawMessage = Array.Empty<byte>();
        public byte[] SendingMessage = Array.Empty<byte>();
        public bool IsCorrectMessage { get; set; } = true;
        public DateTime ReceivedDate {get;set;}
        public object? Source { get; set; } = null;
        public object? Destination { get; set; } = null;
        /// <summary>
        /// Stays WrongRequest until a successful parse sets the real type.
        /// </summary>
        public ModbusMessage.ModbusMessageType MessageType { get; set; } = ModbusMessage.ModbusMessageType.WrongRequest;
        public ModbusEndiannessAndAddressOffset DataBodyEndianness = new ModbusEndiannessAndAddressOffset();
        public ModbusEndiannessAndAddressOffset DataAddressEndianness = new ModbusEndiannessAndAddressOffset();
        public ModbusEndiannessAndAddressOffset DataTotalNumberEndianness = new ModbusEndiannessAndAddressOffset();
        /// <summary>
        /// Copies every array and the three settings objects, so a clone can be converted without
        /// touching the original; Source and Destination stay shared references.
        /// </summary>
        public object Clone()
        {
            ModbusMessageBody Result = (ModbusMessageBody)this.MemberwiseClone();
            Result.RequestDataBody = (byte[])this.RequestDataBody.Clone();
            Result.RespondDataBody = (byte[])this.RespondDataBody.Clone();
            Result.RawMessage = (byte[])this.RawMessage.Clone();
            Result.SendingMessage = (byte[])this.SendingMessage.Clone();
            Result.DataBodyEndianness = (ModbusEndiannessAndAddressOffset)this.DataBodyEndianness.Clone();
            Result.DataAddressEndianness = (ModbusEndiannessAndAddressOffset)this.DataAddressEndianness.Clone();
            Result.DataTotalNumberEndianness = (ModbusEndiannessAndAddressOffset)this.DataTotalNumberEndianness.Clone();
            return Result;
        }
    }
}
