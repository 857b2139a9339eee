/*
 * When set, standard baselines are used; UniqueBaselinePerPeak picks per-window over whole-curve.
 */
namespace WelmeTia.Data.DataProcess.Peak
{
    public class ParametersStandardBaseline
    {
        public int BaselineCalcPoints { get; set; } = 20;
        public bool UniqueBaselinePerPeak = false;
    }
}
