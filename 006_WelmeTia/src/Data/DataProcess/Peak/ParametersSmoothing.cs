namespace WelmeTia.Data.DataProcess.Peak
{
    public class ParametersSmoothing
    {
        public SmoothingMethod SmoothingMethod { get; set; } = WelmeTia.Data.DataProcess.Peak.SmoothingMethod.MovingAverage;
        /// <summary>
        /// numberOfPointsForMA 计算 MA 的窗口点数 5-21
        /// </summary>
        public int NumberOfPointsForMA { get; set; } = 8;
        /// <summary>
        /// factorOfEMA 计算 EMA 的比例因子 0.5 - 0.95
        /// </summary>
        public double FactorOfEMA { get; set; } = 0.9;
    }
}
