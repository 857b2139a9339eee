/*
 * Creates the Rack subclass for a rack type.
 */
#nullable enable
namespace WelmeTia.Devices.AS;

public static class RackFactory
{
    public static Rack Create(Rack.AutoSamplerRackType type)
    {
        // The arms use divider names that alias rack values, so 0 builds the 3x7 rack, 2 the
        // oversize rack and 100 the standards rack; any unlisted value, such as 3, throws
        // ArgumentException.
        return type switch
        {
            Rack.AutoSamplerRackType.Sample_Rack_Divider => new Rack_Original_3_By_7(),
            Rack.AutoSamplerRackType.Original_3_By_8 => new Rack_Original_3_By_8(),
            Rack.AutoSamplerRackType.OverSize_Rack_devider => new Rack_Syrelor_3_By_5_Oversize_3X(),
            Rack.AutoSamplerRackType.Syrelor_3_By_8 => new Rack_Syrelor_3_By_8(),
            Rack.AutoSamplerRackType.Standards_Rack_Divider => new Rack_Standards_AIM3300_1_By_6(),
            Rack.AutoSamplerRackType.WashStation => new Rack_WashStation_1_By_1(),

            _ => throw new ArgumentException("Trying to crate an invalid rack type from RackFactory"),
        };
    }
}
#nullable disable
