/*
 * Maps an auto-sampler model to a new instance of its MatLayout subclass on each call.
 */
#nullable enable
namespace WelmeTia.Devices.AS;

public static class MatLayoutFactory
{
    public static MatLayout Create(AutoSampler.AutoSamplerModel autoSamplerModel)
    {
        switch (autoSamplerModel)
        {
            case AutoSampler.AutoSamplerModel.AIM3200:
                return new MatLayout_AIM3200();
            case AutoSampler.AutoSamplerModel.AIM3300:
                return new MatLayout_AIM3300();
            case AutoSampler.AutoSamplerModel.AIM3600:
                return new MatLayout_AIM3600();
            default:
                // Any other model value throws, so a new model needs its own case here.
                throw new NotImplementedException();
        };
    }
}
#nullable disable
