/*
 * Offers statistics and conversions for DataPoints series: minimum and maximum search, a one-pass
 * standard deviation with optional running lists, variance derived from it, repeated finite
 * differences, and loading and saving of raw files. Several overloads forward to a range-based or
 * list-based method, with the range defaulting to the whole series. Raw files hold one number per
 * line scaled by HistoricalDataFactorOf26002700; loading divides it out and saving multiplies it
 * back in. Loading can also build a simple moving average series alongside the raw one.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

using WelmeTia.Utilities;

namespace WelmeTia.Data.DataProcess
{
    public static class UtilitiesForDataPoints
    {
        public const int MinimumSamplesOfAspectRatioCalc = 50;
        public static int SDCalcFactor { get; } = 1000000;

        public const double CalcSignalNoiseFilter = 20;
        /// <summary>
        /// Scale between raw file values and stored values: a file value of 2500 becomes 2.5.
        /// </summary>
        public const double HistoricalDataFactorOf26002700 = 1000.0;
        /// <summary>
        /// Upper bound for orderNumber in HighOrderFiniteDifference; larger requests are cut down
        /// to it.
        /// </summary>
        public const int FiniteDifferenceOrderLimit = 10;

        #region Calculation of StandardDeviation（标准偏差）

        public static bool GetMaxAndMin(this DataPoints input, int startIndex, int length, out double vMin, out double vMax, out int minIndex, out int maxIndex)
        {
            // Forwards the series' point list.
            return GetMaxAndMin(input.Points, startIndex, length, out vMin, out vMax, out minIndex, out maxIndex);
        }

        /// <summary>
        /// Scans startIndex to startIndex + length - 1. A null or too short list returns false,
        /// with NaN values and zero indexes. Otherwise the result is true, and null points and NaN
        /// values are skipped, so a range holding only those keeps the MaxValue and MinValue seeds.
        /// Strict comparisons keep the first index of equal extremes.
        /// </summary>
        public static bool GetMaxAndMin(List<DataPoint> input, int startIndex, int length, out double vMin, out double vMax, out int minIndex, out int maxIndex)
        {
            bool result = false;
            minIndex = 0; maxIndex = 0;
            vMin = double.NaN; vMax = double.NaN;
            if (input != null && input.Count > startIndex + length - 1)
            {
                vMin = double.MaxValue; vMax = double.MinValue;
                int endIndex = startIndex + length;
                DataPoint point;
                for (int i = startIndex; i < endIndex; i++)
                {
                    point = input[i];
                    // double.Equals, unlike ==, treats NaN as equal to NaN, so this test does
                    // catch NaN values.
                    if (point == null || point.Y.Equals(double.NaN)) continue;

                    if (point.Y > vMax)
                    {
                        vMax = point.Y;
                        maxIndex = i;
                    }
                    if (point.Y < vMin)
                    {
                        vMin = point.Y;
                        minIndex = i;
                    }
                }
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Makes one pass keeping the count, sum and sum of squares of the non-NaN values, and
        /// passes them to MathTools.RealTimeSD. With calcSDandVarianceList set, the SD is
        /// recomputed after every index, NaN ones included, so both lists get one entry per index
        /// and the last entry equals the returned SD. A null or too short input returns NaN, with
        /// min and max left at their seeds.
        /// </summary>
        public static double StandardDeviationAndMaxMin(this DataPoints input, int startIndex, int length, out double min, out double max, out double SD, bool calcSDandVarianceList, out IList<double> sdList, out IList<double> varianceList)
        {
            SD = double.NaN; max = double.MinValue; min = double.MaxValue;
            sdList = calcSDandVarianceList ? new List<double>() : null;
            varianceList = calcSDandVarianceList ? new List<double>() : null;
            int n = 0; double a = 0.0, q = 0.0;
            if (input != null
                && input.Count >= startIndex + length)
            {
                for (int i = startIndex; i < startIndex + length; i++)
                {
                    if (!double.IsNaN(input[i].Value_Y))
                    {
                        ++n;

                        if (input[i].Value_Y > max) max = input[i].Value_Y;
                        if (input[i].Value_Y < min) min = input[i].Value_Y;

                        a += input[i].Value_Y;
                        q += System.Math.Pow(input[i].Value_Y, 2);
                    }

                    if (calcSDandVarianceList)
                    {
                        SD = MathTools.RealTimeSD(a, q, n);
                        sdList.Add(SD);
                        // The variance list holds the running SD squared, so both lists stay the
                        // same length.
                        varianceList.Add(SD * SD);
                    }
                }
                if (!calcSDandVarianceList)
                    SD = MathTools.RealTimeSD(a, q, n);
            }
            return SD;
        }

        public static double StandardDeviationAndMaxMin(this DataPoints input, out double min, out double max, out double SD, bool calcSDandVarianceList, out IList<double> sdList, out IList<double> varianceList)
        {
            return StandardDeviationAndMaxMin(input, 0, input.Count, out min, out max, out SD, calcSDandVarianceList, out sdList, out varianceList);
        }

        /// <summary>
        /// The variance with magnitude reduction for convenience operation
        /// </summary>
        /// <param name="input"></param>
        /// <param name="startIndex"></param>
        /// <param name="length"></param>
        /// <param name="min"></param>
        /// <param name="max"></param>
        /// <param name="variance"></param>
        /// <returns></returns>
        public static double VarianceAndMaxMin(this DataPoints input, int startIndex, int length, out double min, out double max, out double variance, bool calcSDandVarianceList, out IList<double> varianceList)
        {
            // The variance is the square of the SD from the range overload. Its running SD list is
            // dropped and only the variance list is passed back. A NaN SD gives a NaN variance.
            double sd = StandardDeviationAndMaxMin(input, startIndex, length, out min, out max, out double sd2, calcSDandVarianceList, out var sdList, out varianceList);
            if (!double.IsNaN(sd))
            {
                variance = Math.Pow(sd, 2);
            }
            else
                variance = double.NaN;
            return variance;
        }

        public static double VarianceAndMaxMin(this DataPoints input, out double min, out double max, out double variance, bool calcSDandVarianceList, out IList<double> varianceList)
        {
            return VarianceAndMaxMin(input, 0, input.Count, out min, out max, out variance, calcSDandVarianceList, out varianceList);
        }
        #endregion


        #region HighOrderFiniteDifference
        /// <summary>
        /// https://en.wikipedia.org/wiki/Finite_difference
        /// HighOrderFiniteDifference
        /// </summary>
        /// <param name="input"></param>
        /// <param name="orderNumber"></param>
        /// <param name="startIndex"></param>
        /// <param name="length"></param>
        /// <param name="min"></param>
        /// <param name="max"></param>
        /// <param name="fdList"></param>
        /// <returns></returns>
        public static IList<double> HighOrderFiniteDifference(IList<double> input, int orderNumber, int startIndex, int length, out double min, out double max, out IList<double> fdList)
        {
            // Applies the difference step orderNumber times, with the order clamped to 1 through
            // FiniteDifferenceOrderLimit. Each level has length entries aligned with the range,
            // level n starts with n + 1 NaN entries, and a NaN on either side of a pair yields
            // NaN. The first level stores only the sign of each step: +1 for a rise and -1
            // otherwise. Example with 3, 5, 5, 2 and order 2: level one is NaN, 1, -1, -1 and
            // level two is NaN, NaN, -2, 0.
            if (input == null) throw new ArgumentNullException("input");
            fdList = null;
            if (orderNumber < 1)
            {
                orderNumber = 1;
            }
            else if (orderNumber > FiniteDifferenceOrderLimit)
            {
                orderNumber = FiniteDifferenceOrderLimit;
            }

            // Min and max are seeded from the first element of the range.
            min = input[startIndex].Equals(double.NaN) ? double.MaxValue : input[startIndex];
            max = input[startIndex].Equals(double.NaN) ? double.MinValue : input[startIndex];
            for (int n = 0; n < orderNumber; n++)
            {
                var newFDList = new List<double>();
                for (int i = 0; i < n + 1; i++)
                    newFDList.Add(double.NaN);
                for (int i = startIndex + n + 1; i < startIndex + length; i++)
                {
                    if (!input[i].Equals(double.NaN) && !input[i - 1].Equals(double.NaN))
                    {
                        if (n == 0)
                        {
                            newFDList.Add(input[i] - input[i - 1] > 0 ? 1 : -1);
                        }
                        else
                        {
                            newFDList.Add(input[i] - input[i - 1]);
                        }

                        // Min and max are tracked only while raw input is read, so they describe
                        // the input range rather than any difference level; points paired with a
                        // NaN are left out.
                        if (n == 0)
                        {
                            min = min > input[i] ? input[i] : min;
                            max = max < input[i] ? input[i] : max;
                        }
                    }
                    else
                    {
                        newFDList.Add(double.NaN);
                    }
                }
                fdList = newFDList;
                // The next order differences this level, whose list already starts at startIndex.
                input = newFDList;
                startIndex = 0;
            }
            // The returned list is the same object as fdList, the highest level; lower levels are
            // not kept.
            return fdList;
        }

        /// <summary>
        /// https://en.wikipedia.org/wiki/Finite_difference
        /// HighOrderFiniteDifference
        /// </summary>
        /// <param name="input"></param>
        /// <param name="orderNumber"></param>
        /// <param name="startIndex"></param>
        /// <param name="length"></param>
        /// <param name="min"></param>
        /// <param name="max"></param>
        /// <param name="fdList"></param>
        /// <returns></returns>
        public static IList<double> HighOrderFiniteDifference(this DataPoints input, int orderNumber, int startIndex, int length, out double min, out double max, out IList<double> fdList)
        {
            if (input == null) throw new ArgumentNullException("input");
            // Runs the list-based version on the series' Y values.
            return HighOrderFiniteDifference(input.GetYValues, orderNumber, startIndex, length, out min, out max, out fdList);
        }

        public static IList<double> HighOrderFiniteDifference(this DataPoints input, int orderNumber, out double min, out double max, out IList<double> fdList)
        {
            return HighOrderFiniteDifference(input, orderNumber, 0, input.Count, out min, out max, out fdList);
        }
        #endregion

        #region LoadRawDataFromFile

        /// <summary>
        /// Reads the file until end of file or the first empty or whitespace-only line, appending
        /// to rawDPs, which is created when null and otherwise extended. Each parsed value is
        /// divided by HistoricalDataFactorOf26002700 and stamped with startDateTime plus its sample
        /// index over the instrument sample rate, as an OLE Automation date. If reading fails, it
        /// returns false with the exception text in extraInfo, and points already added stay.
        /// </summary>
        public static bool LoadRawDataFromFile(string rawFileName,
                                        ref DataPoints rawDPs,
                                        ref string extraInfo,
                                        out DataPoints mvDPs,
                                        DateTime startDateTime,
                                        int[] miniatureLevels = null,
                                        int numberOfPointsForMA = 0)
        {
            bool result = false;
            if (rawDPs == null)
                rawDPs = new DataPoints(miniatureLevels);

            // A moving average needs a window of at least two points; otherwise mvDPs stays null.
            bool computeMA = numberOfPointsForMA > 1;
            mvDPs = null;
            if (computeMA)
                mvDPs = new DataPoints(miniatureLevels);

            try
            {
                using (System.IO.StreamReader file = new System.IO.StreamReader(rawFileName))
                {
                    string dataString = file.ReadLine();
                    double rawValue = 0; int count = 0; double yValue;
                    bool isANewCalc = true;
                    double MAValue, xValue;
                    MovingAverageCalculator calc = new MovingAverageCalculator();
                    while (!string.IsNullOrWhiteSpace(dataString))
                    {
                        // The time comes from the count of lines parsed so far, so a line that
                        // fails to parse does not advance the time axis.
                        xValue = startDateTime.AddSeconds(count / WelmeTia.ChartsDefinitions.ForInstrumentsTester.NumberOfPointsPerSecondFor26002700).ToOADate();
                        if (double.TryParse(dataString, out rawValue))
                        {
                            yValue = rawValue / HistoricalDataFactorOf26002700;
                            ++count;
                            rawDPs.AddXY(xValue, yValue);
                            if (computeMA)
                            {
                                // The average is NaN until the window fills, so the first
                                // numberOfPointsForMA - 1 moving-average points hold NaN.
                                MAValue = calc.CalcLiveSimpleMovingAverage(yValue, numberOfPointsForMA, isANewCalc);
                                mvDPs?.AddXY(xValue, MAValue);
                            }
                        }
                        else
                        {
                            // A line that does not parse is reported and skipped, and loading goes
                            // on with the next line.
                            DebugTools.HandleException(new InvalidDataException($"Invalid data '{dataString}' at {Environment.NewLine}line {count + 1}{Environment.NewLine}in file {rawFileName}"));
                        }

                        // Cleared after the first line whether or not it parsed; the calculator is
                        // new, so it starts empty either way.
                        isANewCalc = false;
                        dataString = file.ReadLine();
                    }
                }
                result = true;
                extraInfo = $"Succeeded to load raw data file:\n{rawFileName}";
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);

                extraInfo = exception.ToString();
            }
            return result;
        }

        #endregion

        #region for formal product

        /// <summary>
        /// Builds raw-file text, one value per line, multiplied back by
        /// HistoricalDataFactorOf26002700 so loading divides it out again. Numbers use the current
        /// culture, as loading's parse does.
        /// </summary>
        public static string GetSaveStringToRAWFile(in DataPoints inDPs)
        {
            var stringBuilder = new StringBuilder();
            for (int i = 0; i < inDPs.Count; i++)
            {
                stringBuilder.Append(inDPs[i].Y * HistoricalDataFactorOf26002700);
                stringBuilder.Append(Environment.NewLine);
            }
            return stringBuilder.ToString();
        }

        /// <summary>
        /// Same layout as the raw-file string, but with the stored values unscaled.
        /// </summary>
        public static string GetSaveStringToTextFile(in DataPoints inDPs)
        {
            var stringBuilder = new StringBuilder();
            for (int i = 0; i < inDPs.Count; i++)
            {
                stringBuilder.Append(inDPs[i].Y);
                stringBuilder.Append(Environment.NewLine);
            }
            return stringBuilder.ToString();
        }

        #endregion
    }
}
