/*
 * Original 21-position sample rack of 3 rows and 7 columns, which turns a 1-based sample index
 * into a move_sample command with the row-mirrored AIM index.
 */
namespace WelmeTia.Devices.AS;

using System;
using System.ComponentModel; // for enum and enum count


public class Rack_Original_3_By_7 : Rack
{
    public override string Name => GetRackName(AutoSamplerRackType.Sample_Rack_Divider);
    public override AutoSamplerRackType RackType => AutoSamplerRackType.Sample_Rack_Divider;

    public Rack_Original_3_By_7() : base(true, false, 3 * 7, 7, 3)
    {
    }

    public override ASCommand GetCommandMoveToSample(SamplePosition samplePosition, AutoSampler.AutoSamplerModel autoSamplerModel, NeedlePosition? washstationPosition)
    {
        // A sample outside 1–21 or a rack below 1 gives null; model and wash-station position are
        // ignored. Example: rack 2, sample 9 sends move_sample(2, 13).
        if (samplePosition.SampleIndex >= 1 && samplePosition.SampleIndex <= TotalWays && samplePosition.RackIndex >= 1)
        {
            // Handle AIM3300 (7 cols)
            var aimSampleIndex = SyrelorSampleIndexToAIMSampleIndex(samplePosition.SampleIndex, 7);

            var sCommand = $"move_sample({samplePosition.RackIndex}, {aimSampleIndex})" + Environment.NewLine;
            var asCommand = new ASCommand()
            {
                IsStringCommand = true,
                StringCommand = sCommand,
            };
            return asCommand;
        }

        return null!;
    }
}
