/*
 * Describes one peak twice: a measured set of positions, values and times, and a customized copy
 * of the same fields that can change on its own. ResetCustomizedPeakInformation makes the copy
 * match the measurement, and HasBeenEdited reports whether the two ranges differ. Area properties
 * subtract either a flat baseline or a straight line between the range's end values, once for each
 * set. Instances sort by peak position.
 */
using System;

namespace WelmeTia.Data.DataProcess
{
    /// <summary>
    /// To store a pak for a 2600/2700 Speciation Instrument sample record
    /// </summary>
    public class SamplePeak : ICloneable, IComparable
    {
        /// <summary>
        /// The interval of baseline is [StandardBaselineNoise, StandardBaselineNoise].
        /// </summary>
        public double StandardBaselineNoise { get; set; } = 0;

        /// <summary>
        /// Inclusive start and end indexes of the peak range; the area formulas count EndingPos -
        /// BeginningPos + 1 points.
        /// </summary>
        public int BeginningPos { get; set; } = 0;
        public int EndingPos { get; set; } = 0;
        /// <summary>
        /// Half-height crossings on each side of the top, used for FWHM. SecondHalfPos is the last
        /// point still at or above half height.
        /// </summary>
        public int FirstHalfPos { get; set; } = 0;
        public int SecondHalfPos { get; set; } = 0;

        /// <summary>
        /// The index of first data point whose value first time > (Peak.PeakValue - standardBaseline) * 0.1 
        /// </summary>
        public int First10PercentPos { get; set; } = 0;

        /// <summary>
        /// The index of first data point whose value first time > (Peak.PeakValue - standardBaseline) * 0.9
        /// </summary>
        public int First90PercentPos { get; set; } = 0;

        /// <summary>
        /// The index of first data point whose value last time < (Peak.PeakValue - standardBaseline) * 0.9
        /// </summary>
        public int Second90PercentPos { get; set; } = 0;

        /// <summary>
        /// The index of first data point after the peak whose value < (Peak.PeakValue - standardBaseline) * 0.1
        /// </summary>
        public int Second10PercentPos { get; set; } = 0;

        /// <summary>
        /// Sum of the raw values over the range with the baseline still included; the area
        /// properties remove it.
        /// </summary>
        public double TotalAccumulation { get; set; } = 0;
        /// <summary>
        /// NaN until a peak value has been set.
        /// </summary>
        public double PeakValue { get; set; } = double.NaN;
        public int PeakPosition { get; set; } = 0;
        /// <summary>
        /// These are index distances divided by the points-per-second rate, so they are in seconds.
        /// Zero means they were not computed.
        /// </summary>
        public double FWHM { get; set; } = 0.0;
        public double RiseTime { get; set; } = 0.0;
        public double FallTime { get; set; } = 0.0;

        /// <summary>
        /// Signal values at BeginningPos and EndingPos, which form the two ends of the interpolated
        /// baseline line.
        /// </summary>
        public double ValueOfPeakBeginning { get; set; } = 0.0;
        public double ValueOfPeakEnding { get; set; } = 0.0;

        /// <summary>
        /// Customized twin of each measured field. The twins start at the same defaults and change
        /// through ResetCustomizedPeakInformation, SetCustomziedPeakInformation or direct
        /// assignment.
        /// </summary>
        public int BeginningPosCustomized { get; set; } = 0;
        public int EndingPosCustomized { get; set; } = 0;
        public int FirstHalfPosCustomized { get; set; } = 0;
        public int SecondHalfPosCustomized { get; set; } = 0;
        public int First10PercentPosCustomized { get; set; } = 0;
        public int First90PercentPosCustomized { get; set; } = 0;
        public int Second90PercentPosCustomized { get; set; } = 0;
        public int Second10PercentPosCustomized { get; set; } = 0;

        public double TotalAccumulationCustomized { get; set; } = 0;
        public double PeakValueCustomized { get; set; } = double.NaN;
        public int PeakPositionCustomized { get; set; } = 0;
        public double FWHMCustomized { get; set; } = 0.0;
        public double RiseTimeCustomized { get; set; } = 0.0;
        public double FallTimeCustomized { get; set; } = 0.0;

        public double ValueOfCustomizedPeakBeginning { get; set; } = 0.0;
        public double ValueOfCustomizedPeakEnding { get; set; } = 0.0;

        /// <summary>
        /// Only the range ends count as an edit: changing any other customized value while both
        /// ends stay the same leaves this false.
        /// </summary>
        public bool HasBeenEdited => !(BeginningPos == BeginningPosCustomized && EndingPos == EndingPosCustomized);

        /// <summary>
        /// Area under a straight line from the customized start value to the customized end value:
        /// point count times the mean of the two. Example: range 10 to 19 holds 10 points, and end
        /// values 0.2 and 0.4 give 10 / 2 * 0.6 = 3.
        /// </summary>
        public double BaselineNoiseInterpolation
        {
            get
            {
                return ((EndingPosCustomized - BeginningPosCustomized + 1) / 2.0) * (ValueOfCustomizedPeakBeginning + ValueOfCustomizedPeakEnding);
            }
        }

        /// <summary>
        /// Overwrites only the measured fields; the customized copy keeps its old values until
        /// ResetCustomizedPeakInformation is called.
        /// </summary>
        public void SetOriginalPeakInformation(int beginPos,
                                               int endPos,
                                               int firstHalfPos,
                                               int secondHalfPos,
                                               int first10PercentPos,
                                               int first90PercentPos,
                                               int second10PercentPos,
                                               int second90PercentPos,
                                               double totalAccumulation,
                                               double peakValue,
                                               int peakPosition,
                                               double FWHM,
                                               double riseTime,
                                               double fallTime,
                                               double valueOfPeakBeginning,
                                               double valueOfPeakEnding)
        {
            BeginningPos = beginPos;
            EndingPos = endPos;
            FirstHalfPos = firstHalfPos;
            SecondHalfPos = secondHalfPos;
            First10PercentPos = first10PercentPos;
            First90PercentPos = first90PercentPos;
            Second10PercentPos = second10PercentPos;
            Second90PercentPos = second90PercentPos;
            TotalAccumulation = totalAccumulation;
            PeakValue = peakValue;
            PeakPosition = peakPosition;
            this.FWHM = FWHM;
            RiseTime = riseTime;
            FallTime = fallTime;
            ValueOfPeakBeginning = valueOfPeakBeginning;
            ValueOfPeakEnding = valueOfPeakEnding;
        }
        /// <summary>
        /// Sets the customized copy alone, so HasBeenEdited becomes true whenever the new ends
        /// differ from the measured ones.
        /// </summary>
        public void SetCustomziedPeakInformation(int beginPos,
                                                int endPos,
                                                int firstHalfPos,
                                                int secondHalfPos,
                                                int first10PercentPos,
                                                int first90PercentPos,
                                                int second10PercentPos,
                                                int second90PercentPos,
                                                double totalAccumulation,
                                                double peakValue,
                                                int peakPosition,
                                                double FWHM,
                                                double riseTime,
                                                double fallTime,
                                                double valueOfPeakBeginning,
                                                double valueOfPeakEnding)
        {
            BeginningPosCustomized = beginPos;
            EndingPosCustomized = endPos;
            FirstHalfPosCustomized = firstHalfPos;
            SecondHalfPosCustomized = secondHalfPos;
            First10PercentPosCustomized = first10PercentPos;
            First90PercentPosCustomized = first90PercentPos;
            Second10PercentPosCustomized = second10PercentPos;
            Second90PercentPosCustomized = second90PercentPos;
            TotalAccumulationCustomized = totalAccumulation;
            PeakValueCustomized = peakValue;
            PeakPositionCustomized = peakPosition;
            FWHMCustomized = FWHM;
            RiseTimeCustomized = riseTime;
            FallTimeCustomized = fallTime;
            ValueOfCustomizedPeakBeginning = valueOfPeakBeginning;
            ValueOfCustomizedPeakEnding = valueOfPeakEnding;
        }

        /// <summary>
        /// Copies every measured field into its twin, which makes HasBeenEdited false.
        /// StandardBaselineNoise has no twin and is shared by both sets.
        /// </summary>
        public void ResetCustomizedPeakInformation()
        {
            BeginningPosCustomized = BeginningPos;
            EndingPosCustomized = EndingPos;
            FirstHalfPosCustomized = FirstHalfPos;
            SecondHalfPosCustomized = SecondHalfPos;
            First10PercentPosCustomized = First10PercentPos;
            Second10PercentPosCustomized = Second10PercentPos;
            First90PercentPosCustomized = First90PercentPos;
            Second90PercentPosCustomized = Second90PercentPos;
            TotalAccumulationCustomized = TotalAccumulation;
            PeakValueCustomized = PeakValue;
            PeakPositionCustomized = PeakPosition;
            FWHMCustomized = FWHM;
            RiseTimeCustomized = RiseTime;
            FallTimeCustomized = FallTime;
            ValueOfCustomizedPeakBeginning = ValueOfPeakBeginning;
            ValueOfCustomizedPeakEnding = ValueOfPeakEnding;
        }

        /// <summary>
        /// Area above a flat baseline: the baseline times the point count is taken from the raw
        /// sum. Example: sum 30 over 10 points with baseline 1 gives 20.
        /// </summary>
        public double PeakAreaOfStandardBaseline
            => TotalAccumulation - StandardBaselineNoise * (EndingPos - BeginningPos + 1);
        /// <summary>
        /// The original total is paired with the interpolation built from the original ends and
        /// values.
        /// </summary>
        public double PeakAreaOfBaselineInterpolation
            => TotalAccumulation - ((EndingPos - BeginningPos + 1) / 2.0) * (ValueOfPeakBeginning + ValueOfPeakEnding);

        /// <summary>
        /// Uses the shared StandardBaselineNoise with the customized range and sum.
        /// </summary>
        public double PeakAreaOfStandardBaselineCustomzied
            => TotalAccumulationCustomized - StandardBaselineNoise * (EndingPosCustomized - BeginningPosCustomized + 1);
        public double PeakAreaOfBaselineInterpolationCustomzied
        {
            get
            {
                // Subtracts the interpolated line from the customized sum.
                return TotalAccumulationCustomized - BaselineNoiseInterpolation;
            }
        }

        /// <summary>
        /// Every member is an int or a double, so the shallow member copy gives an independent
        /// peak.
        /// </summary>
        public object Clone()
        {
            return MemberwiseClone();
        }

        /// <summary>
        /// Orders peaks by PeakPosition alone, so peaks at the same index compare equal whatever
        /// their other values. Null sorts first, and an object of another type throws when cast.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj == null) return 1;

            var other = (SamplePeak)obj;
            if (PeakPosition < other.PeakPosition)
            {
                return -1;
            }
            else if (PeakPosition > other.PeakPosition)
            {
                return 1;
            }
            else
                return 0;
        }
    }
}
