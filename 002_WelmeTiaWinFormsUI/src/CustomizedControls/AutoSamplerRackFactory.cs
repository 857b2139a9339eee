using WelmeTia.Devices.AS;

namespace WelmeTia.WinFormsUI.CustomizedControls
{
    /// <summary>
    /// Builds the rack control for a Rack.AutoSamplerRackType.
    /// </summary>
    public static class AutoSamplerRackFactory
    {
        public static AutoSamplerRack Create(Rack.AutoSamplerRackType rackType, int rackIndex)
        {
            return new AutoSamplerRack(RackFactory.Create(rackType), rackIndex);
        }
    }
}
