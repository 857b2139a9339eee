/*
 * Six-position standards rack whose command passes the sample index through unchanged.
 */
namespace WelmeTia.Devices.AS;

using System;
using System.ComponentModel; // for enum and enum count

public class Rack_Standards_AIM3300_1_By_6 : Rack
{
    public override AutoSamplerRackType RackType => AutoSamplerRackType.Standards_Rack_Divider;

    public Rack_Standards_AIM3300_1_By_6() : base(true, true, 1 * 6, 6, 1)
    {
    }

    public override string Name => GetRackName(AutoSamplerRackType.Standards_Rack_Divider);

    public override ASCommand GetCommandMoveToSample(SamplePosition samplePosition, AutoSampler.AutoSamplerModel autoSamplerModel, NeedlePosition? washstationPosition = null)
    {
        // Only rack index 0 with a sample from 1 to 6 is accepted, for example move_sample(0, 4);
        // anything else returns null.
        if (samplePosition.RackIndex == 0 && samplePosition.SampleIndex >= 1 && samplePosition.SampleIndex <= TotalWays)
        {
            var sCommand = $"move_sample({samplePosition.RackIndex}, {samplePosition.SampleIndex})" + Environment.NewLine;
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
