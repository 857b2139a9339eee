using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using WelmeTia.Data.DataProcess;


namespace WelmeTia.Utilities
{
    /// <summary>
    /// Calibration fit and spread statistics.
    /// </summary>
    public static class MathTools
    {
        /// <summary>
        /// NOTE : Only support positive values!
        /// Example, from the sample spread sheet
        /// 0 0
        /// 19.75 .008478  0.0001446
        /// 39.5  .012398  0.0002351
        /// 79    .019838  0.0003683
        /// 156.5 .032388  0.0006031
        /// mF = Y-int
        /// mP = slope
        /// 
        /// 
        /// Note make use of the following functions to compute SD from a user's perspective:
        /// * How to compute SD from the users perspective:
        ///  1.Measure blank five times and if SD > 0.0004 then get rid of the worst blank and add a new one (Mercury Blank)
        ///  2.Measure 25ng and 50ng  standard 5 times and if SD >0.0004 and RSD > 5% then get rid of the worst then add a new one.
        ///  Use these for Mercury Blank,  Mercury 25ng STD,  Mercury 50ng STD.
        ///  •Public Function – (pmtArea As range) as Double   ‘→ SD of all the values in selected range
        ///  •Public Function tstar(pmtArea As range, number as integer) as Double → gets the difference between the average value of the selected rang and the number
        /// * Here is my example:
        /// As Double
        /// Dim tstar = tstar(range(“rangevals"), merc25std)
        /// Dim RSD  = TT_SD(range(“rangevals”)) / merc25std
        /// To save it in a cell do this:
        /// Cells(1, 1).Value = TT_SD(range(“rangevals”))
        /// Cells(2, 1).Value = RSD * 100
        /// 
        /// * SD = POWER(((N*H5
        ///        -F5^2)/(N*(N-1))),0.5)/(1/N) 
        ///        
        ///  * RSD = ABS((E5/G5)-1)
        /// </summary>
        public static bool LinearLeastSquares(DataPoints input, out double b0, out double b1, bool forcedBlankAve = false)
        {
            b0 = 0;
            b1 = 0;

            // Fewer than two points leaves b0 and b1 at 0 and returns false.
            if(input == null || input.Count < 2) return false;

            //X is dt, Y is ASV

            double Sx = 0;
            double Sy = 0;

            //Calculate Sx and Sy
            for(var i = 0; i < input.Count; i++)
            {
                Sx += input[i].X; //dt
                Sy += input[i].Y; //ASV
            }

            double Ssxy = 0;
            double Ssx = 0;

            // forcedBlankAve adds a virtual (0,0) point: it counts in n and the means, and its
            // deviation is added below, without changing the sums Sx and Sy.
            var n = input.Count + (forcedBlankAve ? 1 : 0);

            double mX = Sx / n;
            double mY = Sy / n;

            for(var i = 0; i < input.Count; i++)
            {
                var dX = input[i].X - mX;
                var dY = input[i].Y - mY;

                Ssxy += dX * dY;
                Ssx  += dX * dX;
            }

            if(forcedBlankAve)
            {
                var dX = -mX;
                var dY = -mY;

                Ssxy += dX * dY;
                Ssx  += dX * dX;
            }

            try
            {
                // With doubles, division by zero gives infinity and does not throw, so this
                // explicit check is what rejects all-equal X values; the catch below never runs
                // for it.
                if(Ssx == 0) return false;

                b1 = Ssxy / Ssx;
                b0 = mY - b1 * mX;
            }
            catch(System.DivideByZeroException)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Divides by N here.
        /// The functino to find the standard deviation of an array of values whose variable name is list.
        /// This function only returns a value if list contains at least 2 values, or else it returns 0.
        /// </summary>
        /// <param name="input"></param>
        /// <returns>The standard deviation of list[0..nelts-1].</returns>
        public static double StandardDeviation(IList<double> input)
        {
            // Fewer than two values returns 0, whereas RealTimeSD returns NaN in that case.
            if(input == null || input.Count < 2) return 0; //no standard deviation

            double Sx = 0;
            double Sx2 = 0;

            for(var i = 0; i < input.Count; i++)
            {
                Sx += input[i]; //dt
                Sx2 += System.Math.Pow(input[i], 2.0); //ASV
            }

            return RealTimeSD(Sx, Sx2, input.Count);
        }

        /// <summary>
        /// Divides by N here.
        /// Finds the standard deviation from the sum of the values, the sum of their squares and the number of values.
        /// This function only returns a value if there are at least 2 values, or else it returns NaN.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double RealTimeSD(double sumOfValue, double sumPower2Value, int numberOfPoints)
        {
            if(numberOfPoints > 1)
            {
                // Population SD from running sums: sqrt(N*Sxx - Sx^2)/N; for 1, 2, 3 this is
                // sqrt(3*14 - 36)/3 = 0.816. Rounding can make the root argument slightly
                // negative, which gives NaN.
                return System.Math.Sqrt(sumPower2Value * numberOfPoints - System.Math.Pow(sumOfValue, 2.0)) / numberOfPoints;
            }

            return double.NaN;
        }

        /// <summary>
        /// Two-pass population SD; an empty list throws from Average().
        /// </summary>
        public static double NonRealTimeSD(IList<double> input)
        {
            var mean = input.Average();
            var sum = input.Sum(item => System.Math.Pow(item - mean, 2.0));
            return System.Math.Sqrt(sum / input.Count);
        }

        /// <summary>
        /// For each range r counts the points within mean ± r, with both ends inclusive; the counts
        /// are in the same order as ranges. Returns false with an empty list if either input is
        /// null or empty.
        /// </summary>
        public static bool GetNumberOfPointsInTheRanges(IList<double> inputData, IList<double> ranges, out List<int> numbersOfPointsInTheRanges)
        {
            numbersOfPointsInTheRanges = new List<int>();
            
            if(inputData != null && ranges != null && inputData.Count >= 1 && ranges.Count >= 1)
            {
                var mean = inputData.Sum() / inputData.Count;
                numbersOfPointsInTheRanges.AddRange(Enumerable.Repeat(0, ranges.Count));

                for(var i = 0; i < inputData.Count; i++)
                {
                    for(var j = 0; j < ranges.Count; j++)
                    {
                        var above = inputData[i] >= mean - ranges[j];
                        var below = inputData[i] <= mean + ranges[j];
                        if(above && below) numbersOfPointsInTheRanges[j]++;
                    }
                }

                return true;
            }

            return false;
        }
    }
}
