/*
 * Modern 24-position rack reached by absolute coordinates: offsets from AutoSamplerTools, computed
 * from both rack and sample index, are added to the wash-station position to build a move_xy
 * command. This rack does not check the sampler model.
 */
#nullable enable
using System;
using System.ComponentModel; // for enum and enum count


using WelmeTia.Utilities;
using static WelmeTia.Devices.AS.Rack;

namespace WelmeTia.Devices.AS;

public class Rack_Syrelor_3_By_8 : Rack
{
    public override string Name => GetRackName(AutoSamplerRackType.Syrelor_3_By_8);
    public override AutoSamplerRackType RackType => AutoSamplerRackType.Syrelor_3_By_8;

    public Rack_Syrelor_3_By_8() : base(false, false, 3 * 8, 8, 3)
    {
    }

    public override ASCommand GetCommandMoveToSample(SamplePosition samplePosition, AutoSampler.AutoSamplerModel autoSamplerModel, NeedlePosition? washstationPosition)
    {
        
        if(washstationPosition != null)
        {
            var rackIndex = samplePosition.RackIndex;
            var sampleIndex = samplePosition.SampleIndex;
            // A rack below 1 or a sample outside 1–24 skips the command and ends at the final
            // throw, as a null position does.
            if (sampleIndex >= 1 && sampleIndex <= TotalWays && rackIndex >= 1)
            {
                var samplesXpos = WelmeTia.Utilities.AutoSamplerTools.Syrelor_3_By_8_Rack_SampleXPos(rackIndex, sampleIndex);
                var samplesYpos = WelmeTia.Utilities.AutoSamplerTools.Syrelor_3_By_8_Rack_SampleYPos(rackIndex, sampleIndex);

                // Invariant formatting keeps a dot decimal separator whatever the current culture.
                var sCommand = FormattableString.Invariant($"move_xy({washstationPosition.X + samplesXpos}, {washstationPosition.Y + samplesYpos})") + Environment.NewLine;
                var asCommand = new ASCommand()
                {
                    IsStringCommand = true,
                    StringCommand = sCommand,
                };

                return asCommand;
            }
        }
        throw new ArgumentNullException("NeedlePosition? washstationPosition cannot be null - Rack_Syrelor_3_By_8:GetCommandMoveToSample");
    }

}
