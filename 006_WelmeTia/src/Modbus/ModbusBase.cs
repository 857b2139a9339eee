namespace WelmeTia.Modbus
{
    /// <summary>
    /// Common part of the Modbus links (TCP and serial port): the message store and the
    /// address/endianness settings that the derived links copy into it before decoding.
    /// </summary>
    public abstract class ModbusBase
    {
        /// <summary>
        /// 通訊消息串列
        /// </summary>
        public ModbusCommunicationData ModbusComm { get; } = new ModbusCommunicationData();

        /// <summary>
        /// 有新的Modbus通訊消息事件，sender 為 ModbusComm
        /// </summary>
        public EventHandler? OnNewModbusCommComing;

        public ModbusEndiannessAndAddressOffset SlaveDataAddressEndianness { get; } = new ModbusEndiannessAndAddressOffset();
        public ModbusEndiannessAndAddressOffset SlaveDataBodyEndianness { get; } = new ModbusEndiannessAndAddressOffset();
        public ModbusEndiannessAndAddressOffset SlaveDataTotalNumberEndianness { get; } = new ModbusEndiannessAndAddressOffset();
        public ModbusEndiannessAndAddressOffset MasterDataAddressEndianness { get; } = new ModbusEndiannessAndAddressOffset();
        public ModbusEndiannessAndAddressOffset MasterDataBodyEndianness { get; } = new ModbusEndiannessAndAddressOffset();
        public ModbusEndiannessAndAddressOffset MasterDataTotalNumberEndianness { get; } = new ModbusEndiannessAndAddressOffset();
    }
}
