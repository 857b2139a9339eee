/*
 * Settings read by the DetectPeak detectors. A null ParametersStandardBaseline gives every window
 * a baseline of 0, and MinimumPeakHeight is the spread a window must reach. The Delta group also
 * drives Variance, and the Extremum group drives ExtremumNew.
 */
using System.Collections.Generic;

namespace WelmeTia.Data.DataProcess.Peak
{
    /// <summary>
    /// 用于峰计算的参数区域
    /// </summary>
    public class ParametersDetectPeak
    {
        public ParametersStandardBaseline ParametersStandardBaseline { get; set; } = null;

        public double MinimumPeakHeight { get; set; } = 0.0001;

        #region Delta
        /// <summary>
        /// 起始点计算区间长度
        /// </summary>
        public int BeforePeakWindowWidthForDelta { get; set; } = 10;
        /// <summary>
        /// 起始点终止条件  上升阈值
        /// </summary>
        public double BeforePeakThresholdForDelta { get; set; } = 0;
        /// <summary>
        /// Delta uses it as the span of its drop test; Variance uses it as the number of points
        /// past the maximum before an end may be accepted.
        /// </summary>
        public int AfterPeakWindowWidthForDelta { get; set; } = 20;
        public double AfterPeakThresholdForDelta { get; set; } = 0;
        #endregion


        #region Extremum

        public int BeforePeakWindowWidthForExtremum { get; set; } = 100;
        public int AfterPeakWindowWidthForExtremum { get; set; } = 100;
        public int NoisePeakContinueRisePointsForExtremum { get; set; } = 5;

        #endregion

        public List<PresetPeakAreaPosition> PresetPeakAreaPositions;

        public int MinimumPointsForDetectingPeak { get; set; } = 30;

    }
}
