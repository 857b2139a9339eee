/*
 * Arithmetic for calibration factors, sample concentrations, recoveries and matrix-spike duplicate
 * agreement. Values feed from one method to the next: CalibrationFactor results averaged by
 * MeanCalibrationFactors become meanCaliFactors in the concentration formulas. Any zero divisor
 * gives infinity or NaN.
 */
using System.Runtime.CompilerServices;
using WelmeTia.Utilities;

namespace WelmeTia.Devices.EPA_Methods
{
    public static class Utilities_EPA1631
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double CalibrationFactor(double peakArea, double paBlankAverage,
            double standardConcentration)
        {
            // Blank-corrected peak area per unit of standard concentration; e.g. (1200 − 200) / 5
            // = 200.
            return (peakArea - paBlankAverage) / standardConcentration;
        }

        public static double MeanCalibrationFactors(IList<double> caliFactors)
        {
            // Null or empty input returns 0.0, which makes the concentration formulas divide by
            // zero.
            if (caliFactors == null || caliFactors.Count < 1) return 0.0;

            return caliFactors.Sum() / caliFactors.Count();
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double ConcFlowInjection(double peakArea,
            double meanPaSystemBlanks, double meanCaliFactors,
            double vStd, double vSample)
        {
            // Scales the plain result by vStd / vSample; e.g. 10 / 20 halves it.
            return ConcFlowInjection(peakArea, meanPaSystemBlanks, meanCaliFactors) * (vStd / vSample);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double ConcFlowInjection(double peakArea,
            double meanPaSystemBlanks, double meanCaliFactors)
        {
            return (peakArea - meanPaSystemBlanks) / meanCaliFactors;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double ConcBubbler(double peakArea,
            double meanPaBubbleBlanks, double meanCaliFactors, double volume)
        {
            // The mean calibration factor is multiplied by the volume before dividing; e.g. (500 −
            // 100) / (200 · 2) = 1.
            return (peakArea - meanPaBubbleBlanks) / (meanCaliFactors * volume);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double RecoveryPercentOfMSMSD(double concBeforeSpiking,
            double concAfterSpiking, double trueConcOftheSpike)
        {
            // Recovery uses only the increase due to the spike; e.g. 5 before, 15 after and a
            // spike of 10 give 100 %.
            return RecoveryPercent(concAfterSpiking - concBeforeSpiking,
                trueConcOftheSpike);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double RPD(double concOfMS, double concOfMSD)
        {
            // The difference relative to the mean of the two, in percent; e.g. 10 and 12 give 200
            // · 2 / 22 ≈ 18.2.
            return 200.0d * (Math.Abs(concOfMS - concOfMSD) /
                (concOfMS + concOfMSD));
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double SDofCalibrationFactors(IList<double> input)
        {
            return MathTools.StandardDeviation(input);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double RSDofCalibarationFactors(double sdOfCalibrationFactors,
            double meanCalibrationFactors)
        {
            // Relative standard deviation in percent; e.g. an sd of 4 and a mean of 200 give 2.
            return 100.0d * (sdOfCalibrationFactors / meanCalibrationFactors);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double Recovery(double measuredConc, double labeledConc)
        {
            return measuredConc / labeledConc;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double RecoveryPercent(double measuredConc, double labeledConc)
        {
            return Recovery(measuredConc, labeledConc) * 100.0d;
        }
    }
}
