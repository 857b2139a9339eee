/*
 * Measures how data spreads in multiples of its standard deviation. SigmaValues clamps the
 * requested level, builds thresholds σ, 2σ and so on up to it, and passes them to
 * MathTools.GetNumberOfPointsInTheRanges for counting. It then turns each count into a fraction of
 * all points.
 */
using WelmeTia.Utilities;

namespace WelmeTia.Devices.EPA_Methods
{
    public static class QC
    {
        public const int MaxSigmaLevel = 6;

        /// <summary>
        /// Null or single-point input returns false, with numbersOfPoints null and sigmaValues
        /// empty. Otherwise a level of 9 is clamped to 6 and 0 to 1, and sigmaValues gets that many
        /// entries, which stay at zero if counting fails.
        /// </summary>
        public static bool SigmaValues(IList<double> inputData,
            int highestSigmaLevel,
            out List<int>? numbersOfPoints,
            out List<double> sigmaValues)
        {
            numbersOfPoints = null;
            sigmaValues = new List<double>();

            if (inputData == null || inputData.Count < 2)
                return false; // Need at least 2 points for Standard Deviation

            // 1 - 6 only.
            if (highestSigmaLevel > QC.MaxSigmaLevel)
            {
                highestSigmaLevel = QC.MaxSigmaLevel;
            }
            else if (highestSigmaLevel < 1)
                highestSigmaLevel = 1;

            // Fill in the sigmaValues with 0, so we can index sigmaValues list directly..
            sigmaValues.AddRange(Enumerable.Repeat(0.0d, highestSigmaLevel));

            double sigmaValue = MathTools.StandardDeviation(inputData);

            // Positive Sigma Values from sigmaValue to MaxSigmalevel * sigmaValue
            List<double> pSigmavalues = new List<double>();
            for (int i = 0; i < highestSigmaLevel; i++)
                pSigmavalues.Add(sigmaValue * (i + 1));

            // Each count becomes count / total; e.g. 8 of 10 points gives 0.8.
            if (MathTools.GetNumberOfPointsInTheRanges(inputData, pSigmavalues, out numbersOfPoints))
            {
                for (int i = 0; i < numbersOfPoints.Count; i++)
                {
                    sigmaValues[i] = (double)numbersOfPoints[i] / (double)inputData.Count;
                }

                return true;
            }

            return false;
        }
    }
}
