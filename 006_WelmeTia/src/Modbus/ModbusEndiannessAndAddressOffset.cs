/*
 * Holds how one side lays out Modbus frames: a fixed offset per data table to subtract from
 * addresses, plus a byte order for values. The constructor sets the request defaults, the plain
 * case of zero offsets and BothBigEndian. IsIncompatibleModbusSetting reports any departure from
 * that case, and ModbusMessage runs its conversions only when it does. Static helpers list the
 * underlying values of each offset enum.
 */
using System;

namespace WelmeTia.Modbus
{
    [Serializable()]
    public class ModbusEndiannessAndAddressOffset: ICloneable
    {
        public enum ModbusCoilAddressOffset : ushort
        {
            Standard = 0,
            IncompatibleOffset1 = 1,
        };
        /// <summary>
        /// Returns the underlying numbers in Enum.GetValues order, which sorts by value, so the
        /// discrete-input variant gives 0, 1, 10000, 10001.
        /// </summary>
        public static ushort[] GetModbusCoilAddressOffsetValueList()
        {
            Array values = Enum.GetValues(typeof(ModbusCoilAddressOffset));
            ushort[] valueList = new ushort[values.Length];
            for (int i = 0; i < valueList.Length; i++)
            {
                valueList[i] = Convert.ToUInt16(values.GetValue(i));
            }
            return valueList;
        }
        public enum ModbusDiscreteInputAddressOffset : ushort
        {
            Standard = 0,
            IncompatibleOffset1 = 1,
            IncompatibleOffset10000 = 10000,
            IncompatibleOffset10001 = 10001,
        };
        public static ushort[] GetModbusDiscreteInputAddressOffsetValueList()
        {
            Array values = Enum.GetValues(typeof(ModbusDiscreteInputAddressOffset));
            ushort[] valueList = new ushort[values.Length];
            for (int i = 0; i < valueList.Length; i++)
            {
                valueList[i] = Convert.ToUInt16(values.GetValue(i));
            }
            return valueList;
        }
        public enum ModbusInputRegisterAddressOffset : ushort
        {
            Standard = 0,
            IncompatibleOffset1 = 1,
            IncompatibleOffset30000 = 30000,
            IncompatibleOffset30001 = 30001,
        };
        public static ushort[] GetModbusInputRegisterAddressOffsetValueList()
        {
            Array values = Enum.GetValues(typeof(ModbusInputRegisterAddressOffset));
            ushort[] valueList = new ushort[values.Length];
            for (int i = 0; i < valueList.Length; i++)
            {
                valueList[i] = Convert.ToUInt16(values.GetValue(i));
            }
            return valueList;
        }
        public enum ModbusHoldingRegisterAddressOffset : ushort
        {
            Standard = 0,
            IncompatibleOffset1 = 1,
            IncompatibleOffset40000 = 40000,
            IncompatibleOffset40001 = 40001,
        };
        public static ushort[] GetModbusHoldingRegisterAddressOffsetValueList()
        {
            Array values = Enum.GetValues(typeof(ModbusHoldingRegisterAddressOffset));
            ushort[] valueList = new ushort[values.Length];
            for (int i = 0; i < valueList.Length; i++)
            {
                valueList[i] = Convert.ToUInt16(values.GetValue(i));
            }
            return valueList;
        }
        /// <summary>
        /// The order values carry no numbers of their own; what each one means comes from how
        /// ModbusMessage reorders addresses, data and counts for it.
        /// </summary>
        public enum ModbusEndianness
        {
            BothBigEndian,
            BothLittleEndian,
            InsideLittleEndian,
            InsideBigEndian,
        }

        public ModbusEndiannessAndAddressOffset()
        {
            SetDefaultModbusSettingForRequest();
        }
        public ModbusCoilAddressOffset CoilAddressOffset { get; set; }
        public ModbusDiscreteInputAddressOffset DiscreteInputAddressOffset { get; set; }
        public ModbusInputRegisterAddressOffset InputRegisterAddressOffset { get; set; }
        public ModbusHoldingRegisterAddressOffset HoldingRegisterAddressOffset { get; set; }
        public ModbusEndianness Endianness { get; set; }

        public void SetDefaultModbusSettingForRequest()
        {
            CoilAddressOffset = ModbusCoilAddressOffset.Standard;
            DiscreteInputAddressOffset = ModbusDiscreteInputAddressOffset.Standard;
            HoldingRegisterAddressOffset = ModbusHoldingRegisterAddressOffset.Standard;
            InputRegisterAddressOffset = ModbusInputRegisterAddressOffset.Standard;
            Endianness = ModbusEndianness.BothBigEndian;
        }
        /// <summary>
        /// Subtracting these in ModbusMessage maps the first address of each table to 0, e.g.
        /// holding register 40001 becomes 0. Because they are non-zero, IsIncompatibleModbusSetting
        /// returns true for this preset.
        /// </summary>
        public void SetDefaultModbusSettingForResponse()
        {
            CoilAddressOffset = ModbusCoilAddressOffset.IncompatibleOffset1;
            DiscreteInputAddressOffset = ModbusDiscreteInputAddressOffset.IncompatibleOffset10001;
            HoldingRegisterAddressOffset = ModbusHoldingRegisterAddressOffset.IncompatibleOffset40001;
            InputRegisterAddressOffset = ModbusInputRegisterAddressOffset.IncompatibleOffset30001;
            Endianness = ModbusEndianness.BothBigEndian;
        }
        /// <summary>
        /// Copies all five values. modbusSetting must not be null; ModbusCommunicationData and
        /// ModbusMessage check it before calling.
        /// </summary>
        public void CopyFrom(ModbusEndiannessAndAddressOffset modbusSetting)
        {
            CoilAddressOffset = modbusSetting.CoilAddressOffset;
            DiscreteInputAddressOffset = modbusSetting.DiscreteInputAddressOffset;
            HoldingRegisterAddressOffset = modbusSetting.HoldingRegisterAddressOffset;
            InputRegisterAddressOffset = modbusSetting.InputRegisterAddressOffset;
            Endianness = modbusSetting.Endianness;
        }
        /// <summary>
        /// True when any offset is non-zero or the order is not BothBigEndian. Example: a fresh
        /// instance gives false, and after SetDefaultModbusSettingForResponse it gives true because
        /// the coil offset is 1.
        /// </summary>
        public bool IsIncompatibleModbusSetting()
        {
            return (!((ushort)CoilAddressOffset == 0 && (ushort)DiscreteInputAddressOffset == 0 &&
                (ushort)HoldingRegisterAddressOffset == 0 && (ushort)InputRegisterAddressOffset == 0) ||
                 Endianness != ModbusEndianness.BothBigEndian);
        }
        /// <summary>
        /// A memberwise copy is a full copy here, since every property holds an enum value.
        /// </summary>
        public object Clone()
        {
            return this.MemberwiseClone();
        }

    }
}
