/*
 * Finds peaks inside caller-given index windows of a DataPoints curve and stores them on that
 * curve. Every detector first runs PreProcessPeakDetectting, which drops windows that fall outside
 * the data or hold fewer than 30 points and returns a baselines list aligned with the kept
 * windows, so baselines[i] pairs with the i-th kept window. Each window whose max−min spread is
 * not below the minimum peak height gets a start and end index by the detector's own rule, and
 * these go with the baseline to CalculatePeak.Calc. The non-null results replace input.Peaks,
 * which is sorted, and input is returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using WelmeTia.Data.DataProcess;

namespace WelmeTia.Data.DataProcess.Peak
{
    /// <summary>
    /// Provides methods for peak detection calculate.
    /// </summary>
    public static class DetectPeak
    {
        public enum DetectPeakMethod : int
        {
            Fixed = 0,
            Delta,
            Variance,
            SecondOrderFiniteDifference,            
            Extremum
        }

        public const int DefaultMANumberOfPoints = 8;
        public const double DefaultEMAFactor = 0.9;

        /// <summary>
        /// Minimum point count for the whole curve and for each kept window (inclusive), and the
        /// length a baseline range must exceed in CalculateStandardBaseline.
        /// </summary>
        public const int DefaultMinimumPointsForDetectingPeak = 30;
        /// <summary>
        /// Number of points averaged for a standard baseline and checked for flatness at the start
        /// of the curve.
        /// </summary>
        public const int DefaultBaselineCalcPoints = 20;
        /// <summary>
        /// Floor applied by GetTheValidMinPeakHeightSetting to any smaller or negative minimum peak
        /// height.
        /// </summary>
        public const double DefaultMinimumPeakHeight = 0.0001;

        public const double DefaultStartSlopeThreshold = 0.00025;
        public const int DefaultStartSlopeCheckingDataPoints = 10;
        public const double DefaultEndSlopeThreshold = -0.000025;
        public const int DefaultEndSlopeCheckingDataPoints = 20;

        public const double DefaultStartVarianceThreshold = 0.0000000002;
        public const double DefaultEndVarianceThreshold = 0.09;
        public const int DefaultVarianceWidthOfEndWindow = 20;

        public const double DefaultStartDeltaThreshold = 0.005;
        public const double DefaultEndDeltaThreshold = 0.001;
        public const int DefaultDeltaWidthOfStartWindow = 10;
        public const int DefaultDeltaWidthOfEndWindow = 20;

        /// <summary>
        /// FiniteDifference ignores this many points after the maximum before it accepts an end
        /// point, so the end is searched from max + 21 on.
        /// </summary>
        public const int DefaultFD2ndEndWindowWidth = 20;

        public const int DefaultExtremumEndWindowWidth = 20;
        public const int DefaultExtremumBeforePeakWidth = 100;
        public const int DefaultExtremumAfterPeakWidth = 100;
        public const int DefaultExtremumNoisePeakContinueRisePoints = 5;

        /// <summary>
        /// 预处理传入的峰区间位置
        /// </summary>
        internal static IList<PresetPeakAreaPosition> PreProcessPeakDetectting(this DataPoints input, IList<PresetPeakAreaPosition> positions, ParametersDetectPeak parametersDetectPeak, out List<double> standardBaselines)
        {
            // With ParametersStandardBaseline set, each window gets its own standard baseline when
            // UniqueBaselinePerPeak is true, else the one of the whole curve. Without it, 0.
            bool isNeedStandardBaseline = parametersDetectPeak.ParametersStandardBaseline is not null && parametersDetectPeak.ParametersStandardBaseline.UniqueBaselinePerPeak;
            // The clamped copy feeds only the baseline calculations below; the detectors compare
            // window spreads against the parameter as given.
            double tmpMinimumPeakHeight = parametersDetectPeak.MinimumPeakHeight;

            List<PresetPeakAreaPosition> result = new List<PresetPeakAreaPosition>();
            standardBaselines = new List<double>();

            tmpMinimumPeakHeight = GetTheValidMinPeakHeightSetting(tmpMinimumPeakHeight);

            // On null or too-short input, or with no windows, both the result and
            // standardBaselines are empty, so every detector finds nothing.
            if (input is null || input.Count < DefaultMinimumPointsForDetectingPeak || positions is null || positions.Count < 1)
            {
                return result;
            }

            double commonLineY = 0;
            // The whole-curve baseline is computed once; if CalculateStandardBaseline fails,
            // commonLineY stays 0.
            if (parametersDetectPeak.ParametersStandardBaseline is not null && !isNeedStandardBaseline) CalculateStandardBaseline(input, tmpMinimumPeakHeight, out commonLineY);

            for (int i = 0; i < positions.Count; i++)
            {
                int tmpStartIdx = positions[i].PeakStartIndex;
                int tmpEndIdx = positions[i].PeakEndIndex;
                double theStandardBaseline = 0;

                if (isNeedStandardBaseline)
                {
                    // Runs for every window, including those the range check below drops; a window
                    // spanning 30 or 31 points fails CalculateStandardBaseline's length test and
                    // gets 0.
                    CalculateStandardBaseline(input, tmpMinimumPeakHeight, tmpStartIdx, tmpEndIdx, out theStandardBaseline);
                }

                // Keeps a window only when it lies inside the data and spans at least 30 points
                // inclusive: 10..39 (30 points) stays, 10..38 is dropped. The baseline is added in
                // the same step, keeping both lists aligned, and new position objects are created,
                // so the caller's list is not changed.
                if (tmpStartIdx > -1 && tmpEndIdx < input.Count && tmpEndIdx - tmpStartIdx + 1 >= DefaultMinimumPointsForDetectingPeak)
                {
                    result.Add(new PresetPeakAreaPosition(tmpStartIdx, tmpEndIdx, positions[i].PeakAreaName));
                    standardBaselines.Add(isNeedStandardBaseline ? theStandardBaseline : commonLineY);
                }
            }
            return result;
        }

        #region Fixed
        /// <summary>
        /// 取固定区间计算峰
        /// </summary>
        public static DataPoints Fixed(this DataPoints input, IList<PresetPeakAreaPosition> positions, ParametersDetectPeak detectPeakParameters, out IList<SamplePeak> samplePeaks, out List<double>  baselines)
        {
            IList<PresetPeakAreaPosition> tmpMonitorAreaPositions = PreProcessPeakDetectting(input, positions, detectPeakParameters, out baselines);

            samplePeaks = new List<SamplePeak>();
            for (int i = 0; i < tmpMonitorAreaPositions.Count; i++)
            {
                int tmpStartIdx = tmpMonitorAreaPositions[i].PeakStartIndex;
                int tmpEndIdx = tmpMonitorAreaPositions[i].PeakEndIndex;

                // GetMaxAndMin gives the window's extremes and their indices; the count is the
                // inclusive length end − start + 1.
                if (!UtilitiesForDataPoints.GetMaxAndMin(input, tmpStartIdx, tmpEndIdx - tmpStartIdx + 1, out double tmpMinY, out double tmpMaxY, out int tmpMinIndex, out int tmpMaxIndex))
                {
                    continue;
                }

                // Fixed drops a window whose spread equals the limit exactly; the other detectors
                // keep it.
                if (tmpMaxY - tmpMinY <= detectPeakParameters.MinimumPeakHeight)
                {
                    continue;
                }

                // The whole window is taken as the peak range; no start or end search is made.
                SamplePeak tmpResultSamplePeak = CalculatePeak.Calc(input, tmpStartIdx, tmpEndIdx, baselines[i]);

                
                if (tmpResultSamplePeak is not null)
                {
                    samplePeaks.Add(tmpResultSamplePeak);
                }
            }

            // Peaks found earlier on this curve are discarded, not merged; Sort uses SamplePeak's
            // own ordering.
            input.Peaks.Clear();
            input.Peaks.AddRange(samplePeaks);
            input.Peaks.Sort();

            return input;
        }
        #endregion

        #region Variance
        /// <summary>
        /// Variance method
        /// </summary>
        public static DataPoints Variance(
            this DataPoints input,
            IList<PresetPeakAreaPosition> positions,
            ParametersDetectPeak detectPeakParameters
            , out IList<SamplePeak> samplePeaks, out List<double>  baselines)
        {
            IList<PresetPeakAreaPosition> tmpMonitorAreaPositions = PreProcessPeakDetectting(input, positions, detectPeakParameters, out baselines);

            samplePeaks = new List<SamplePeak>();

            for (int i = 0; i < tmpMonitorAreaPositions.Count; i++)
            {
                int tmpStartIdx = tmpMonitorAreaPositions[i].PeakStartIndex;
                int tmpEndIdx = tmpMonitorAreaPositions[i].PeakEndIndex;

                if (!UtilitiesForDataPoints.GetMaxAndMin(input, tmpStartIdx, tmpEndIdx - tmpStartIdx + 1, out double tmpMinY, out double tmpMaxY, out int tmpMinIndex, out int tmpMaxIndex))
                {
                    continue;
                }

                if (tmpMaxY - tmpMinY < detectPeakParameters.MinimumPeakHeight)
                {
                    continue;
                }

                // Fills standradDeviationArray, whose entry j the loop below treats as data index
                // tmpStartIdx + j.
                UtilitiesForDataPoints.StandardDeviationAndMaxMin(input, tmpStartIdx, tmpEndIdx - tmpStartIdx + 1, out double tmpStandardDeviation, out double tmpMax, out double tmpMin, true, out IList<double> varianceArray, out IList<double>  standradDeviationArray);
                bool tmpIsBeginPointFound = false;
                bool tmpIsEndPointFound = false;
                int tmpPeakStartIndex = 0;
                int tmpPeakEndIndex = 0;

                // A null array leaves the window without a peak.
                if (standradDeviationArray is not null)
                {
                    for (int j = 0; j < standradDeviationArray.Count; j++)
                    {
                        if (!tmpIsBeginPointFound)
                        {
                            // Variance reuses the Delta thresholds and width: the start is the
                            // first entry above BeforePeakThresholdForDelta.
                            if (standradDeviationArray[j] > detectPeakParameters.BeforePeakThresholdForDelta)
                            {
                                tmpIsBeginPointFound = true;
                                tmpPeakStartIndex = tmpStartIdx + j;
                            }
                        }
                        else if (!tmpIsEndPointFound)
                        {
                            // The end must lie more than AfterPeakWindowWidthForDelta points past
                            // the maximum and fall below AfterPeakThresholdForDelta; with the
                            // maximum at 200 and width 20, index 221 is the earliest candidate.
                            // The loop keeps running, but the flags freeze the first start and
                            // first end found.
                            if (j + tmpStartIdx > tmpMaxIndex + detectPeakParameters.AfterPeakWindowWidthForDelta && standradDeviationArray[j] < detectPeakParameters.AfterPeakThresholdForDelta)
                            {
                                tmpIsEndPointFound = true;
                                tmpPeakEndIndex = tmpStartIdx + j;
                            }
                        }
                    }

                    // If either point is missing, the window gives no peak.
                    if (tmpIsBeginPointFound && tmpIsEndPointFound)
                    {
                        SamplePeak tmpResultSamplePeak = CalculatePeak.Calc(input, tmpPeakStartIndex, tmpPeakEndIndex, baselines[i], tmpMaxIndex, tmpMaxY);

                        if (tmpResultSamplePeak != null)
                        {
                            samplePeaks.Add(tmpResultSamplePeak);
                        }
                    }
                }
            }

            input.Peaks.Clear();
            input.Peaks.AddRange(samplePeaks);
            input.Peaks.Sort();

            return input;
        }
        #endregion

        #region Delta

        public static DataPoints Delta(this DataPoints input, IList<PresetPeakAreaPosition> positions, ParametersDetectPeak detectPeakParameters, out IList<SamplePeak> samplePeaks, out List<double>  baselines)
        {
            IList<PresetPeakAreaPosition> tmpMonitorAreaPositions = PreProcessPeakDetectting(input, positions, detectPeakParameters, out baselines);

            samplePeaks = new List<SamplePeak>();

            // 这里，BeforePeakWindowWidthForDelta 和 AfterPeakWindowWidthForDelta 为 0 的时候，进不去 尾部计算 的逻辑，没有计算结果 
            if (detectPeakParameters.BeforePeakWindowWidthForDelta < 2 || detectPeakParameters.AfterPeakWindowWidthForDelta < 2) return input;

            // The loop bound below keeps both difference windows inside the range: with window
            // 0..99 and widths 10 and 20, j runs 0..80 and j + 19 never passes 99.
            int tmpMaxDeltaWidth = detectPeakParameters.BeforePeakWindowWidthForDelta > detectPeakParameters.AfterPeakWindowWidthForDelta ? detectPeakParameters.BeforePeakWindowWidthForDelta : detectPeakParameters.AfterPeakWindowWidthForDelta;

            for (int i = 0; i < tmpMonitorAreaPositions.Count; i++)
            {
                int tmpStartIdx = tmpMonitorAreaPositions[i].PeakStartIndex;
                int tmpEndIdx = tmpMonitorAreaPositions[i].PeakEndIndex;
                int tmpBeginPointFilterIndex = -1;
                int tmpEndPointFilterIndex = -1;
                bool tmpIsBeginPointFound = false;
                bool tmpIsEndPointFound = false;

                // The absolute values are written back into detectPeakParameters, so the caller's
                // object keeps them after the call.
                detectPeakParameters.BeforePeakThresholdForDelta = Math.Abs(detectPeakParameters.BeforePeakThresholdForDelta);
                detectPeakParameters.AfterPeakThresholdForDelta = Math.Abs(detectPeakParameters.AfterPeakThresholdForDelta);

                if (!UtilitiesForDataPoints.GetMaxAndMin(input, tmpStartIdx, tmpEndIdx - tmpStartIdx + 1, out double tmpMinY, out double tmpMaxY, out int tmpMinIndex, out int tmpMaxIndex))
                {
                    continue;
                }

                if (tmpMaxY - tmpMinY < detectPeakParameters.MinimumPeakHeight)
                {
                    continue;
                }

                for (int j = tmpStartIdx; j < tmpEndIdx + 1 - (tmpMaxDeltaWidth - 1); j++)
                {
                    if (!tmpIsBeginPointFound)
                    {
                        // Rise across the before-peak window: the start is the first j where Y[j +
                        // w − 1] − Y[j] is at least the threshold. For example, with w = 10 and
                        // threshold 0.005, Y[9] − Y[0] = 0.006 makes index 0 the start; with the
                        // default threshold 0, any non-falling span qualifies.
                        double tmpBeginPointFilterResult = input[j + detectPeakParameters.BeforePeakWindowWidthForDelta - 1].Y - input[j].Y;
                        if (tmpBeginPointFilterResult.Equals(detectPeakParameters.BeforePeakThresholdForDelta) || tmpBeginPointFilterResult > detectPeakParameters.BeforePeakThresholdForDelta)
                        {
                            tmpIsBeginPointFound = true;
                            tmpBeginPointFilterIndex = j;
                        }
                    }
                    else if (j >= tmpMaxIndex + 20)
                    {
                        if (!tmpIsEndPointFound)
                        {
                            // Drop across the after-peak window; once it is no more than the
                            // threshold the curve has stopped falling, and the end is the far edge
                            // of that window, j + w − 1.
                            double tmpEndPointFilterResult = input[j].Y - input[j + detectPeakParameters.AfterPeakWindowWidthForDelta - 1].Y;
                            if (tmpEndPointFilterResult.Equals(detectPeakParameters.AfterPeakThresholdForDelta) || tmpEndPointFilterResult < detectPeakParameters.AfterPeakThresholdForDelta)
                            {
                                tmpIsEndPointFound = true;
                                tmpEndPointFilterIndex = j + detectPeakParameters.AfterPeakWindowWidthForDelta - 1;
                            }
                        }
                    }

                    // The first start and end pair gives at most one peak per window and stops the
                    // scan; if the loop ends without a pair, the window gives nothing.
                    if (tmpIsBeginPointFound && tmpIsEndPointFound)
                    {
                        SamplePeak tmpResultSamplePeak = CalculatePeak.Calc(input, tmpBeginPointFilterIndex, tmpEndPointFilterIndex, baselines[i], tmpMaxIndex, tmpMaxY);

                        if (tmpResultSamplePeak != null)
                        {
                            samplePeaks.Add(tmpResultSamplePeak);
                        }

                        break;
                    }
                }
            }

            input.Peaks.Clear();
            input.Peaks.AddRange(samplePeaks);
            input.Peaks.Sort();

            return input;
        }

        #endregion

        #region FinitiDifference
        /// <summary>
        /// 建立在 DataPoints 基础上的 有限微分 计算方法
        /// </summary>
        /// <param name="input">待处理的数据</param>
        /// <param name="positions">峰区域的起始位置数据</param>
        /// <param name="detectPeakParameters">用于计算峰的相关参数</param>
        /// <param name="orderNumber">阶数</param>
        /// <param name="samplePeaks">返回 计算得到的峰 数据 SamplePeak 的集合</param>
        public static DataPoints FiniteDifference(this DataPoints input, IList<PresetPeakAreaPosition> positions, ParametersDetectPeak detectPeakParameters, int orderNumber, out IList<SamplePeak> samplePeaks, out List<double>  baselines)
        {
            // Unlike Fixed, Variance and Delta, a null input is rejected up front.
            if (input is null)
            {
                throw new ArgumentNullException(nameof(input));
            }

            IList<PresetPeakAreaPosition> tmpMonitorAreaPositions = PreProcessPeakDetectting(input, positions, detectPeakParameters, out baselines);

            samplePeaks = new List<SamplePeak>();

            #region 检查阶数设置是否合理
            // orderNumber is clamped to 1..10, so 0 becomes 1 and 15 becomes 10.
            if (orderNumber < 1)
            {
                orderNumber = 1;
            }
            else if (orderNumber > 10)
            {
                orderNumber = 10;
            }
            #endregion

            #region 开始检查峰区域
            for (int i = 0; i < tmpMonitorAreaPositions.Count; i++)
            {
                int tmpStartIdx = tmpMonitorAreaPositions[i].PeakStartIndex;
                int tmpEndIdx = tmpMonitorAreaPositions[i].PeakEndIndex;

                if (!UtilitiesForDataPoints.GetMaxAndMin(input, tmpStartIdx, tmpEndIdx - tmpStartIdx + 1, out double tmpMinY, out double tmpMaxY, out int tmpMinIndex, out int tmpMaxIndex))
                {
                    continue;
                }

                if (tmpMaxY - tmpMinY < detectPeakParameters.MinimumPeakHeight)
                {
                    continue;
                }


                // The difference is taken over the whole input, not the window, so j and the
                // stored indices are absolute data indices; only the window's entries are read.
                IList<double> tmpFdArray = UtilitiesForDataPoints.HighOrderFiniteDifference(input, orderNumber, out double tmpMin, out double tmpMax, out IList<double>  fdArray);

                #region 对阶数匹配的结果合法性检查
                // A null or empty difference result skips the window.
                if (tmpFdArray == null || tmpFdArray.Count <= 0) continue;
                #endregion

                #region 使用有限微分结果进行峰检查
                int tmpPeakStartIndex = -1;
                int tmpPeakEndIndex = -1;
                bool tmpIsBeginPointFound = false;
                bool tmpIsEndPointFound = false;

                for (int j = tmpStartIdx; j <= tmpEndIdx; j++)
                {
                    // 标记以后是否经历过 尖锐的峰 的下降过程
                    if (j < tmpMaxIndex)
                    {
                        // Each match before the maximum overwrites the start, so the start ends up
                        // as the last index before the maximum whose entry equals exactly 2.
                        if (tmpFdArray[j] == 2D)
                        {
                            tmpIsBeginPointFound = true;
                            tmpPeakStartIndex = j;
                        }
                    }

                    // 已经经过了 尖锐的峰 的下降过程.
                    else if (j > tmpMaxIndex + DefaultFD2ndEndWindowWidth)
                    {
                        // 得到了第二次上升结果
                        if (tmpFdArray[j] == 2D)
                        {
                            // The first match more than DefaultFD2ndEndWindowWidth points past the
                            // maximum sets the end, and the check below then ends the scan; the
                            // maximum and the 20 points after it are never tested.
                            tmpIsEndPointFound = true;
                            tmpPeakEndIndex = j;
                        }
                    }

                    if (tmpIsBeginPointFound && tmpIsEndPointFound)
                    {
                        SamplePeak tmpResultSamplePeak = CalculatePeak.Calc(input, tmpPeakStartIndex, tmpPeakEndIndex, baselines[i], tmpMaxIndex, tmpMaxY);
                        if (tmpResultSamplePeak != null)
                        {
                            samplePeaks.Add(tmpResultSamplePeak);
                        }
                        break;
                    }
                }

                #endregion
            }
            #endregion

            input.Peaks.Clear();
            input.Peaks.AddRange(samplePeaks);
            input.Peaks.Sort();

            return input;
        }
        #endregion

        #region ExtremumOld
        /// <summary>
        /// Extremum method, old version.
        /// </summary>
        public static DataPoints ExtremumOld(this DataPoints input, IList<PresetPeakAreaPosition> positions, ParametersDetectPeak detectPeakParameters, out IList<SamplePeak> samplePeaks, out List<double>  baselines)
        {
            if (input is null)
            {
                throw new ArgumentNullException(nameof(input));
            }

            IList<PresetPeakAreaPosition> tmpMonitorAreaPositions = PreProcessPeakDetectting(input, positions, detectPeakParameters, out baselines);

            samplePeaks = new List<SamplePeak>();
            for (int i = 0; i < tmpMonitorAreaPositions.Count; i++)
            {
                int tmpStartIdx = tmpMonitorAreaPositions[i].PeakStartIndex;
                int tmpEndIdx = tmpMonitorAreaPositions[i].PeakEndIndex;

                if (!UtilitiesForDataPoints.GetMaxAndMin(input, tmpStartIdx, tmpEndIdx - tmpStartIdx + 1, out double tmpMinY, out double tmpMaxY, out int tmpMinIndex, out int tmpMaxIndex))
                {
                    continue;
                }

                if (tmpMaxY - tmpMinY < detectPeakParameters.MinimumPeakHeight)
                {
                    continue;
                }

                #region 已弃用的峰计算模式
                int tmpStartPointIndex = -1;
                int tmpEndPointIndex = -1;
                bool tmpIsBeginPointFound = false;
                bool tmpIsEndPointFound = false;

                double preBeginMin = double.MaxValue;
                double preEndMin = double.MaxValue;

                // The scan stops before tmpEndIdx, so the window's last point is never a candidate
                // in this pass.
                for (int j = tmpStartIdx; j < tmpEndIdx; j++)
                {
                    // 标记以后是否经历过 尖锐的峰 的下降过程
                    if (j < tmpMaxIndex)
                    {
                        // Before the maximum, the start becomes the lowest point; on a tie the
                        // first one wins because the test is strict.
                        if (preBeginMin > input[j].Y)
                        {
                            preBeginMin = input[j].Y;
                            tmpIsBeginPointFound = true;
                            tmpStartPointIndex = j;
                        }
                    }

                    // 已经经过了 尖锐的峰 的下降过程.
                    else if (j > tmpMaxIndex + 20)
                    {
                        // Past max + 20, the end likewise becomes the lowest point up to tmpEndIdx
                        // − 1.
                        if (preEndMin > input[j].Y)
                        {
                            preEndMin = input[j].Y;
                            tmpIsEndPointFound = true;
                            tmpEndPointIndex = j;
                        }
                    }
                }
                bool shouldBreakDown = false;
                // Both are found whenever the window has points before the maximum and the maximum
                // lies at least 22 points before tmpEndIdx; otherwise the fallback below searches
                // outward from the maximum.
                if (tmpIsBeginPointFound & tmpIsEndPointFound)
                {
                    shouldBreakDown = true;
                }
                else
                {
                    tmpStartPointIndex = -1;
                    tmpEndPointIndex = -1;

                    // maxDe is a twentieth of the window's spread, e.g. 0.05 for a spread of 1.0.
                    // tmpMax holds the lowest Y seen so far, and each walk from the maximum stops
                    // once a point is more than maxDe above that low.
                    double maxDe = (tmpMaxY - tmpMinY) / 20;
                    double tmpMax = double.MaxValue;
                    for (int j = tmpMaxIndex - 1; j >= tmpStartIdx; j--)
                    {
                        if (tmpMax > input[j].Y)
                        {
                            tmpMax = input[j].Y;
                            tmpStartPointIndex = j;
                        }
                        if (input[j].Y - tmpMax > maxDe)
                        {
                            break;
                        }
                    }

                    // The flags are set whether or not a point was taken; the index checks below
                    // decide validity.
                    tmpIsBeginPointFound = true;

                    tmpMax = double.MaxValue;
                    for (int j = tmpMaxIndex + 1; j <= tmpEndIdx; j++)
                    {
                        if (tmpMax > input[j].Y)
                        {
                            tmpMax = input[j].Y;
                            tmpEndPointIndex = j;
                        }
                        if (input[j].Y - tmpMax > maxDe)
                        {
                            break;
                        }
                    }

                    tmpIsEndPointFound = true;

                    // Index 0 is rejected as a start here, and a maximum at either window edge
                    // leaves one index at −1, so no peak results.
                    if (tmpIsBeginPointFound & tmpIsEndPointFound
                        && tmpStartPointIndex > 0
                        && tmpEndPointIndex > 0
                        && tmpStartPointIndex < tmpEndPointIndex)
                    {
                        shouldBreakDown = true;
                    }
                }


                if (shouldBreakDown)
                {
                    SamplePeak tmpResultSamplePeak = CalculatePeak.Calc(input, tmpStartPointIndex, tmpEndPointIndex, baselines[i], tmpMaxIndex, tmpMaxY);

                    if (tmpResultSamplePeak != null)
                    {
                        samplePeaks.Add(tmpResultSamplePeak);
                    }
                }
                #endregion

            }

            input.Peaks.Clear();
            input.Peaks.AddRange(samplePeaks);
            input.Peaks.Sort();

            return input;
        }
        #endregion

        #region ExtremumNew
        /// <summary>
        /// 新版 极值法峰检测
        /// </summary>
        public static DataPoints ExtremumNew(this DataPoints input, IList<PresetPeakAreaPosition> positions, ParametersDetectPeak detectPeakParameters, out IList<SamplePeak> samplePeaks, out List<double>  baselines)
        {
            if (input is null)
            {
                throw new ArgumentNullException(nameof(input));
            }

            IList<PresetPeakAreaPosition> tmpMonitorAreaPositions = PreProcessPeakDetectting(input, positions, detectPeakParameters, out baselines);

            samplePeaks = new List<SamplePeak>();
            for (int i = 0; i < tmpMonitorAreaPositions.Count; i++)
            {
                int tmpStartIdx = tmpMonitorAreaPositions[i].PeakStartIndex;
                int tmpEndIdx = tmpMonitorAreaPositions[i].PeakEndIndex;

                if (!UtilitiesForDataPoints.GetMaxAndMin(input, tmpStartIdx, tmpEndIdx - tmpStartIdx + 1, out double tmpMinY, out double tmpMaxY, out int tmpMinIndex, out int tmpMaxIndex))
                {
                    continue;
                }

                if (tmpMaxY - tmpMinY < detectPeakParameters.MinimumPeakHeight)
                {
                    continue;
                }

                // 最左端峰值
                int startPointIndex = -1;
                // 最右端峰值
                int endPointIndex = -1;


                #region 左侧最小值
                // Walks left from the maximum: each new low becomes the start and resets the
                // count, and equal values change nothing. Higher values count only beyond
                // BeforePeakWindowWidthForExtremum points from the maximum, so nearer bumps are
                // always passed over.
                double tmpBottom = double.MaxValue;
                int tmpNoisePeakRiseCount = 0;
                for (int j = tmpMaxIndex - 1; j >= tmpStartIdx; j--)
                {

                    if (tmpBottom > input[j].Y)
                    {
                        tmpBottom = input[j].Y;
                        startPointIndex = j;
                        tmpNoisePeakRiseCount = 0;
                    }
                    else if (tmpBottom < input[j].Y)
                    {
                        if (tmpMaxIndex - j > detectPeakParameters.BeforePeakWindowWidthForExtremum)
                        {
                            if (input[j].Y > input[j + 1].Y)
                            {
                                // Counts consecutive steps that climb away from the current low; a
                                // step that does not climb resets the count. With defaults, a low
                                // at max − 120 followed by five points each higher than the last
                                // stops the scan at max − 125, keeping the start at max − 120.
                                tmpNoisePeakRiseCount++;
                            }
                            else
                            {
                                tmpNoisePeakRiseCount = 0;
                            }

                            if (tmpNoisePeakRiseCount >= detectPeakParameters.NoisePeakContinueRisePointsForExtremum)
                            {
                                break;
                            }
                        }
                    }
                }
                #endregion

                #region 右侧最小值
                tmpNoisePeakRiseCount = 0;
                tmpBottom = double.MaxValue;
                // Mirror of the left scan, walking right up to tmpEndIdx inclusive and using
                // AfterPeakWindowWidthForExtremum.
                for (int j = tmpMaxIndex + 1; j <= tmpEndIdx; j++)
                {
                    if (tmpBottom > input[j].Y)
                    {
                        tmpBottom = input[j].Y;
                        endPointIndex = j;
                        tmpNoisePeakRiseCount = 0;
                    }
                    else if (tmpBottom < input[j].Y)
                    {
                        if (j - tmpMaxIndex > detectPeakParameters.AfterPeakWindowWidthForExtremum)
                        {
                            if (input[j].Y > input[j - 1].Y)
                            {
                                tmpNoisePeakRiseCount++;
                            }
                            else
                            {
                                tmpNoisePeakRiseCount = 0;
                            }

                            if (tmpNoisePeakRiseCount >= detectPeakParameters.NoisePeakContinueRisePointsForExtremum)
                            {
                                break;
                            }
                        }
                    }
                }

                #endregion

                bool isCurrentPeakValid = false;

                // Unlike ExtremumOld, index 0 may be a start; a maximum at either window edge
                // leaves an index at −1 and the window gives no peak.
                if (startPointIndex >= 0 && endPointIndex > 0 && startPointIndex < endPointIndex)
                    isCurrentPeakValid = true;

                if (isCurrentPeakValid)
                {
                    SamplePeak tmpResultSamplePeak = CalculatePeak.Calc(input, startPointIndex, endPointIndex, baselines[i], tmpMaxIndex, tmpMaxY);

                    if (tmpResultSamplePeak != null)
                    {
                        samplePeaks.Add(tmpResultSamplePeak);
                    }
                }
            }

            input.Peaks.Clear();
            input.Peaks.AddRange(samplePeaks);
            input.Peaks.Sort();

            return input;
        }
        #endregion

        #region  工具方法
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static bool CheckBaselineValidity(this DataPoints input, double minPeakHeight)
        {
            // Judges the start of the whole curve, not a window: a 5-point live moving average
            // over the first 20 points must vary by less than minPeakHeight. With fewer than 30
            // points the result is false.
            if (input.Count >= DefaultMinimumPointsForDetectingPeak)
            {
                minPeakHeight = GetTheValidMinPeakHeightSetting(minPeakHeight);
                MovingAverageCalculator calc = new MovingAverageCalculator();

                bool flag = true;
                double maxY = double.MinValue;
                double minY = double.MaxValue;
                for (int i = 0; i < DefaultBaselineCalcPoints; i++)
                {
                    // true is passed only on the first call; NaN averages are left out of the
                    // range.
                    double Y = calc.CalcLiveSimpleMovingAverage(input[i].Value_Y, 5, flag);
                    flag = false;
                    if (!double.IsNaN(Y))
                    {
                        if (Y > maxY) maxY = Y;
                        if (Y < minY) minY = Y;
                    }
                }
                return (maxY - minY) < minPeakHeight;
            }
            else return false;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static bool CalculateStandardBaseline(this DataPoints input, double minPeakHeight, out double baseline)
        {
            // Whole-curve form, covering index 0 to Count − 1.
            return CalculateStandardBaseline(input, minPeakHeight, 0, input.Count - 1, out baseline);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static bool CalculateStandardBaseline(this DataPoints input, double minPeakHeight, int startIndex, int endIndex, out double baseline)
        {
            baseline = 0;

            // endIndex − startIndex must exceed 30, so the range holds at least 32 points
            // inclusive; on any failure baseline stays 0 and false is returned.
            if (input.Count >= DefaultMinimumPointsForDetectingPeak && endIndex - startIndex > DefaultMinimumPointsForDetectingPeak)
            {
                minPeakHeight = GetTheValidMinPeakHeightSetting(minPeakHeight);
                // The flatness check always looks at the curve's first points, even for a window
                // far along it.
                bool tmpIsDataSourceValid = CheckBaselineValidity(input, minPeakHeight);

                if (tmpIsDataSourceValid)
                {
                    // Averages the 20 values after startIndex, skipping startIndex itself: for
                    // startIndex 100, indices 101..120. The length test above puts all 20 inside
                    // the range, so the fixed divisor matches the count.
                    baseline = input.Points.Skip(startIndex + 1).Take(DefaultBaselineCalcPoints).Select(a => a.Value_Y).Sum() / DefaultBaselineCalcPoints;
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Raises any value below 0.0001, including 0 or a negative one, to 0.0001.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static double GetTheValidMinPeakHeightSetting(double inputMinPeakHeight) => inputMinPeakHeight < DefaultMinimumPeakHeight ? DefaultMinimumPeakHeight : inputMinPeakHeight;

        /// <summary>
        /// Divides by the inclusive point count, not the index distance: for startPos 0 and endPos
        /// 9, the Y change is divided by 10.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static double GetSlope(this DataPoints input, int endPos, int startPos) => ((input[endPos].Value_Y - input[startPos].Value_Y) / (endPos - startPos + 1));
        #endregion
    }
}
