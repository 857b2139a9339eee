using WelmeTia.Devices.AS;

namespace WelmeTia.WinFormsUI.CustomizedControls
{
    /// <summary>
    /// Builds the rack control for a 007 rack type.
    /// </summary>
    public static class AutoSamplerRackFactory
    {
        public static AutoSamplerRack Create(Rack.AutoSamplerRackType rackType, int rackIndex)
        {
            return new AutoSamplerRack(RackFactory.Create(rackType), rackIndex);
        }
    }
}
