/*
 * Base for data frames that stores the board's ADC type, which a derived frame must supply when it
 * is built.
 */
namespace WelmeTia.Devices.DataFrame
{
    public abstract class BaseDataFrame
    {
        protected readonly Types.BoardADCType BoardADCType;

        private BaseDataFrame() { }

        public BaseDataFrame(Types.BoardADCType type)
        {
            this.BoardADCType = type;
        }
    }
}
