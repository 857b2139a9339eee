using static WelmeTia.Devices.Types;
using WelmeTia.Utilities;

namespace WelmeTia.Devices.DataFrame
{
    /// <summary>
    /// Base class of data frame class on 2600 and 2700.
    /// 
    /// Construct the object with value of Output property 
    /// to receive SetValue property.
    /// 
    /// NOTE: SetValue property may be a structure containing 
    /// multiple values for the purpose of using it as the 
    /// return value of a function. In this case, multiple or 
    /// redundant transmissions will be required.
    /// </summary>
    public abstract class BaseDataFrame
    {
        /// <summary>
        /// Base constructor of data frame class on 2600 and 2700.
        /// </summary>
        /// <param name="type"></param>
        public BaseDataFrame(BoardADCType type)
        {
            // Subclasses branch on this to pick a board-specific conversion.
            // SetLampTemperatureDouble picks the old or UDM formula from it, so it must be set
            // before any setter runs.
            BoardADCType = type;
        }

        /// <summary>
        /// Type of ADC of instrument main board.
        /// </summary>
        public BoardADCType BoardADCType { get; init; }
    }
}
