/*
 * Computes simple and exponential moving averages one sample at a time and keeps the running state
 * between calls in private properties. Each kind of average has its own state, so one instance can
 * run one series of each kind side by side. Passing isANewCalc as true starts a series over. Both
 * methods return NaN while they have no average yet, so callers must expect NaN in their output.
 */
using System;
using System.Collections.Generic;

namespace WelmeTia.Data.DataProcess
{
    /// <summary>
    /// https://en.wikipedia.org/wiki/Moving_average
    /// </summary>
    public class MovingAverageCalculator
    {
        /// <summary>
        /// Running sum of the values now in the window list. It is updated step by step instead of
        /// summing the list again on each call.
        /// </summary>
        private double CalcLiveSimpleMovingAverage_total { get; set; } = 0;
        private List<double> CalcLiveSimpleMovingAverage_dataArray { get; } = new List<double>();

        //https://en.wikipedia.org/wiki/Exponential_smoothing
        private double ExponentialMovingAverage_Result { get; set; } = 0.0;
        /// <summary>
        /// Smoothing factor kept between calls. NaN marks that no valid series has been started,
        /// and it makes later calls return NaN.
        /// </summary>
        private double ExponentialCoefficient { get; set; }

        /// <summary>
        /// https://en.wikipedia.org/wiki/Moving_average#Simple_moving_average
        /// </summary>
        /// <param name="input"></param>
        /// <param name="numberOfPoints"></param>
        /// <param name="isANewCalc">true to restart the calculation</param>
        /// <returns></returns>
        public double CalcLiveSimpleMovingAverage(double input,
                                                  int numberOfPoints,
                                                  bool isANewCalc)
        {
            double result = double.NaN;

            if (isANewCalc)
            {
                CalcLiveSimpleMovingAverage_total = 0;
                CalcLiveSimpleMovingAverage_dataArray.Clear();
            }

            CalcLiveSimpleMovingAverage_dataArray.Add(input);
            // The new value was appended first, so the count includes it. Until the window holds
            // numberOfPoints values the result stays NaN. At exactly that many it is the plain
            // mean; after that the oldest value is subtracted and dropped. Example with
            // numberOfPoints 3 and inputs 1, 2, 3, 4: NaN, NaN, 2, then 6 + 4 - 1 = 9, giving 3.
            if (CalcLiveSimpleMovingAverage_dataArray.Count < numberOfPoints)
            {
                CalcLiveSimpleMovingAverage_total += input;
            }
            else if (CalcLiveSimpleMovingAverage_dataArray.Count == numberOfPoints)
            {
                CalcLiveSimpleMovingAverage_total += input;
                result = CalcLiveSimpleMovingAverage_total / numberOfPoints;
            }
            else
            {
                CalcLiveSimpleMovingAverage_total = CalcLiveSimpleMovingAverage_total + input - CalcLiveSimpleMovingAverage_dataArray[0];
                CalcLiveSimpleMovingAverage_dataArray.RemoveAt(0);
                result = CalcLiveSimpleMovingAverage_total / numberOfPoints;
            }

            return result;
        }

        /// <summary>
        /// https://en.wikipedia.org/wiki/Moving_average#Exponential_moving_average
        /// </summary>
        /// <param name="input"></param>
        /// <param name="isANewCalc"></param>
        /// <param name="exponentialCoefficient">a number between 0 and 1</param>
        /// <returns></returns>
        public double CalcLiveExponentialMovingAverage(double input,
                                                bool isANewCalc = false,
                                                double exponentialCoefficient = double.NaN)
        {
            double result = double.NaN;
            if (isANewCalc)
            {
                // A new series starts only with a coefficient strictly between 0 and 1. It seeds
                // the average with the first input and returns that input.
                if (!double.IsNaN(exponentialCoefficient) && exponentialCoefficient > 0 && exponentialCoefficient < 1)
                {
                    ExponentialCoefficient = exponentialCoefficient;
                    //https://en.wikipedia.org/wiki/Exponential_smoothing#Basic_exponential_smoothing_(BES)
                    ExponentialMovingAverage_Result = input;
                    result = input;
                }
                else
                {
                    // An invalid coefficient disables the calculator: this call and every later
                    // one return NaN until a new series starts with a valid coefficient.
                    ExponentialCoefficient = double.NaN;
                }
            }
            else
            {
                if (!double.IsNaN(ExponentialCoefficient) && ExponentialCoefficient > 0 && ExponentialCoefficient < 1)
                {
                    // Example with coefficient 0.2, previous average 10 and input 20: 0.2 * 20 +
                    // 0.8 * 10 = 12, which is also stored as the new average.
                    result = ExponentialCoefficient * input + (1 - ExponentialCoefficient) * ExponentialMovingAverage_Result;
                    ExponentialMovingAverage_Result = result;
                }
            }
            return result;
        }
    }
}
