/*
 * Single-position wash-station rack whose command is always move_sample(0,0), whatever position,
 * model or coordinates are passed.
 */
#nullable enable
using System;
using System.ComponentModel; // for enum and enum count

namespace WelmeTia.Devices.AS;

public class Rack_WashStation_1_By_1 : Rack
{
    public override string Name => GetRackName(AutoSamplerRackType.WashStation);
    public override AutoSamplerRackType RackType => AutoSamplerRackType.WashStation;

    /// <summary>
    /// The second argument is true, so IsRackForStandards reads true for this rack.
    /// </summary>
    public Rack_WashStation_1_By_1() : base(true, true, 1 * 1, 1, 1)
    {
    }

    public override ASCommand GetCommandMoveToSample(SamplePosition samplePosition, AutoSampler.AutoSamplerModel autoSamplerModel, NeedlePosition? washstationPosition = null)
    {
        var sCommand = "move_sample(0,0)" + Environment.NewLine;
        var asCommand = new ASCommand()
        {
            IsStringCommand = true,
            StringCommand = sCommand,
        };

        return asCommand;
    }
}
