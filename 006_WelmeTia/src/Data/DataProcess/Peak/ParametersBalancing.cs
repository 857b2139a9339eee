/*
 * Holds BalancingCalcPoints, a settable point count that defaults to 50.
 */
namespace WelmeTia.Data.DataProcess.Peak
{
    public class ParametersBalancing
    {
        public int BalancingCalcPoints { get; set; } = 50;
    }
}
