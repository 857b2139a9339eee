/*
 * Pairs a text description with a Command, both initialised so neither starts null.
 */
using WelmeTia.Devices.DataFrame;
using WelmeTia.Devices.Sequence;

namespace WelmeTia.Devices.Data26002700
{
    public class ExtraAD12Scan
    {
        public string Description { get; set; } = "";
        public Command AD12Command { get; set; } = new Command();
    }
}
