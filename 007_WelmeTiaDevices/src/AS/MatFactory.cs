/*
 * Builds a Mat for a sampler model, swapping each null rack list for a new empty one and taking
 * the layout from MatLayoutFactory.
 */
#nullable enable
namespace WelmeTia.Devices.AS;

public static class MatFactory
{
    public static Mat Create(AutoSampler.AutoSamplerModel autoSamplerModel,
                              IList<Rack>? standardRacks, IList<Rack>? sampleRacks, IList<Rack>? washStationRacks,
                              Mat.AutoSamplerMatType autoSamplerMatType = Mat.AutoSamplerMatType.FlatPackSampleMat)
    {
        if (standardRacks == null) standardRacks = new List<Rack>();
        if (sampleRacks == null) sampleRacks = new List<Rack>();
        if (washStationRacks == null) washStationRacks = new List<Rack>();
        // A model with no layout case throws NotImplementedException here, before any Mat is made.
        var matLayout = MatLayoutFactory.Create(autoSamplerModel);
        return new Mat(autoSamplerModel, standardRacks, sampleRacks, washStationRacks, matLayout, autoSamplerMatType);
    }
}
#nullable disable
