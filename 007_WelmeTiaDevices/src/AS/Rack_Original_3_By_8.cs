/*
 * Original 24-position sample rack of 3 rows and 8 columns, which builds a move_sample command
 * with the row-mirrored AIM index.
 */
namespace WelmeTia.Devices.AS;

using System;
using System.ComponentModel; // for enum and enum count

public class Rack_Original_3_By_8 : Rack
{
    public override string Name => GetRackName(AutoSamplerRackType.Original_3_By_8);
    public override AutoSamplerRackType RackType => AutoSamplerRackType.Original_3_By_8;

    public Rack_Original_3_By_8() : base(true, false, 3 * 8, 8, 3)
    {
    }

    public override ASCommand GetCommandMoveToSample(SamplePosition samplePosition, AutoSampler.AutoSamplerModel autoSamplerModel, NeedlePosition? washstationPosition)
    {
        // A sample outside 1–24 or a rack below 1 gives null. Example: rack 1, sample 10 gives
        // (1*8)+(8-1) = 15, so move_sample(1, 15).
        if (samplePosition.SampleIndex >= 1 && samplePosition.SampleIndex <= TotalWays && samplePosition.RackIndex >= 1)
        {
            // Handle AIM3300 (8 cols)
            var aimSampleIndex = SyrelorSampleIndexToAIMSampleIndex(samplePosition.SampleIndex, 8);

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
