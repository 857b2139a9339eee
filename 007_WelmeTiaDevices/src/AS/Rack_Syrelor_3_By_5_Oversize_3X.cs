/*
 * Oversize 15-position rack reached by absolute coordinates: it adds per-sample offsets from
 * AutoSamplerTools tables to the given wash-station position and emits a move_xy command. Only the
 * AIM3300 model is accepted.
 */
#nullable enable

using WelmeTia.Utilities;

namespace WelmeTia.Devices.AS;

using System;
using System.ComponentModel; // for enum and enum count


public class Rack_Syrelor_3_By_5_Oversize_3X : Rack
{
    /// <summary>
    /// Passes 3 columns and 5 rows.
    /// </summary>
    public Rack_Syrelor_3_By_5_Oversize_3X() : base(false, false, 3 * 5, 3, 5)
    { 
    }
    public override string Name => GetRackName(AutoSamplerRackType.OverSize_Rack_devider);
    public override AutoSamplerRackType RackType => AutoSamplerRackType.OverSize_Rack_devider;
    
    public override ASCommand GetCommandMoveToSample(SamplePosition samplePosition, AutoSampler.AutoSamplerModel autoSamplerModel, NeedlePosition? washstationPosition)
    {
        // Any other model throws before the position is looked at.
        if (autoSamplerModel != AutoSampler.AutoSamplerModel.AIM3300)
            throw new NotImplementedException($"AutoSampler model: {autoSamplerModel} hasn't been tested to use this rack {nameof(Rack_Syrelor_3_By_5_Oversize_3X)}.");

        if(washstationPosition != null)
        {
            // Rack indexes above 3 throw here.
            if (samplePosition.RackIndex > 3)
                throw new NotImplementedException($"Don't suppor AIM 3600 autosampler currently");
            
            var sampleIndex = samplePosition.SampleIndex;
            // A sample outside 1–15 skips this block and ends at the final ArgumentNullException,
            // as a null position does.
            if (sampleIndex >= 1 && sampleIndex <= 15)
            {
                // The offset tables start at 0, hence the minus one.
                var samplesXpos = WelmeTia.Utilities.AutoSamplerTools.FullSize_3_5_Rack_SampleXPosList[sampleIndex - 1];
                var samplesYpos = WelmeTia.Utilities.AutoSamplerTools.FullSize_3_5_Rack_SampleYPosList[sampleIndex - 1];

                // Invariant formatting writes numbers with a dot decimal separator whatever the
                // current culture.
                var sCommand = FormattableString.Invariant($"move_xy({washstationPosition.X + samplesXpos}, {washstationPosition.Y + samplesYpos})") + Environment.NewLine;
                
                var asCommand = new ASCommand()
                {
                    IsStringCommand = true,
                    StringCommand = sCommand,
                };

                return asCommand;
            }
        }

        throw new ArgumentNullException(paramName: nameof(washstationPosition), message: "NeedlePosition? washstationPosition cannot be null - Rack_Syrelor_3_By_5_Oversize_3X:GetCommandMoveToSample");
    }
}
