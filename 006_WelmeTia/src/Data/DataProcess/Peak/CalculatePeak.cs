/*
 * Measures one peak in an inclusive range of data points. It locates the peak top, then scans the
 * range once to find where the signal crosses 10, 50 and 90 percent of the peak height above a
 * baseline, and turns index gaps into seconds. The first Calc finds the top itself and hands it to
 * the second, which can also be called directly with a known top. The returned SamplePeak has its
 * customized copy set equal to the measured values.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;

using static WelmeTia.ChartsDefinitions.ForInstrumentsTester;

namespace WelmeTia.Data.DataProcess.Peak
{
    /// <summary>
    /// to calculate peak information
    /// </summary>
    internal static class CalculatePeak
    {
        /// <summary>
        /// Sample rate used to turn index distances into seconds when the caller passes none.
        /// </summary>
        private const double NumberOfPointsPerSecondFor26002700 = 10;

        #region calculate 2600/2700 peak

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static SamplePeak Calc(DataPoints input,
                               int startPos,
                               int endPos,
                               double standardBaseline,
                               double numberOfPointsPerSecond = NumberOfPointsPerSecondFor26002700)
        {

            // Returns null when the data is missing or too short to reach endPos, since the range
            // includes both ends.
            if (input == null || input.Count < endPos + 1) return null;

            // 找峰顶的位置和峰值
            int peakPosition = 0;
            // Strict greater-than keeps the first of equal maxima. The search starts from zero, so
            // only values above zero can become the top.
            double peakPointValue = 0;
            for (int i = startPos; i < endPos + 1; i++)
            {
                if (input[i].Value_Y > peakPointValue)
                {
                    peakPointValue = input[i].Value_Y;
                    peakPosition = i;
                }
            }

            return Calc(input, startPos, endPos, standardBaseline, peakPosition, peakPointValue, numberOfPointsPerSecond);
        }

        /// <summary>
        /// https://en.wikipedia.org/wiki/Full_width_at_half_maximum
        /// https://en.wikipedia.org/wiki/Rise_time
        /// https://en.wikipedia.org/wiki/Fall_time
        /// calculate FWHM, RiseTime, FallTime and other properties for a peak in 2600/2700 DataPoints
        /// </summary>
        /// <param name="input"></param>
        /// <param name="startPos"></param>
        /// <param name="endPos"></param>
        /// <param name="standardBaseline"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static SamplePeak Calc(this DataPoints input,
                               int startPos,
                               int endPos,
                               double standardBaseline,
                               int peakPosition,
                               double peakPointValue,
                               double numberOfPointsPerSecond = NumberOfPointsPerSecondFor26002700)
        {
            if (input == null || input.Count < endPos + 1) return null;

            SamplePeak samplePeak = new SamplePeak
            {
                PeakPosition = peakPosition,
                PeakValue = peakPointValue,
                BeginningPos = startPos,
                ValueOfPeakBeginning = input[startPos].Y,
                EndingPos = endPos,
                ValueOfPeakEnding = input[endPos].Y,
                StandardBaselineNoise = standardBaseline
            };

            #region 计算 FWHM, RiseTime, FallTime and other properties

            // Peak height above the baseline. Each threshold below is a fraction of it, compared
            // with each point's value minus the baseline. Example: peak 5 over baseline 1 gives
            // height 4, so the 10, 50 and 90 percent marks are 0.4, 2 and 3.6.
            double totalValue = peakPointValue - standardBaseline;
            samplePeak.TotalAccumulation = 0;
            for (int i = startPos; i < endPos + 1; i++)
            {
                // Zero stands for "not found yet" for every position, so each mark records only
                // its first qualifying index. The rising marks must lie before the top and the
                // falling marks after it.
                if (samplePeak.First10PercentPos == 0 && input[i].Value_Y - samplePeak.StandardBaselineNoise > totalValue * 0.1 && i < samplePeak.PeakPosition)
                {
                    samplePeak.First10PercentPos = i;
                }
                if (samplePeak.First90PercentPos == 0 && input[i].Value_Y - samplePeak.StandardBaselineNoise > totalValue * 0.9 && i > samplePeak.First10PercentPos && i < samplePeak.PeakPosition)
                {
                    samplePeak.First90PercentPos = i;
                }
                if (samplePeak.Second90PercentPos == 0 && input[i].Value_Y - samplePeak.StandardBaselineNoise < totalValue * 0.9 && i > samplePeak.PeakPosition)
                {
                    samplePeak.Second90PercentPos = i;
                }
                if (samplePeak.Second10PercentPos == 0 && input[i].Value_Y - samplePeak.StandardBaselineNoise < totalValue * 0.1 && i > samplePeak.Second90PercentPos && i > samplePeak.PeakPosition)
                {
                    samplePeak.Second10PercentPos = i;
                }
                if (samplePeak.FirstHalfPos == 0 && input[i].Value_Y - samplePeak.StandardBaselineNoise > totalValue * 0.5 && i < samplePeak.PeakPosition)
                {
                    samplePeak.FirstHalfPos = i;
                }
                // SecondHalfPos takes the index just before the first post-top point that drops
                // below half height. That makes it the last point still at or above half height on
                // the falling side.
                if (samplePeak.FirstHalfPos > 0 && samplePeak.SecondHalfPos == 0 && input[i].Value_Y - samplePeak.StandardBaselineNoise < totalValue * 0.5 && i > samplePeak.PeakPosition)
                {
                    samplePeak.SecondHalfPos = i - 1;
                }
                // Raw values are summed over the whole range with no baseline removed; SamplePeak
                // subtracts a baseline in its area properties.
                samplePeak.TotalAccumulation += input[i].Value_Y;
            }

            // Widths and times are set only when all six marks were found; otherwise they keep
            // their default of zero.
            if ((samplePeak.FirstHalfPos > 0
                && samplePeak.SecondHalfPos > 0
                && samplePeak.First10PercentPos > 0
                && samplePeak.First90PercentPos > 0
                && samplePeak.Second10PercentPos > 0
                && samplePeak.Second90PercentPos > 0))
            {
                // Example at 10 points per second: half-height marks at 20 and 35 give an FWHM of
                // 1.5 seconds.
                samplePeak.FWHM = (samplePeak.SecondHalfPos - samplePeak.FirstHalfPos) / (numberOfPointsPerSecond);
                samplePeak.RiseTime = (samplePeak.First90PercentPos - samplePeak.First10PercentPos) / (numberOfPointsPerSecond);
                samplePeak.FallTime = (samplePeak.Second10PercentPos - samplePeak.Second90PercentPos) / (numberOfPointsPerSecond);
            }
            #endregion

            // Copies the measured values into the customized ones, so a fresh peak does not report
            // itself as edited.
            samplePeak.ResetCustomizedPeakInformation();
            return samplePeak;
        }
        #endregion calculate 2600/2700 peak
    }
}
