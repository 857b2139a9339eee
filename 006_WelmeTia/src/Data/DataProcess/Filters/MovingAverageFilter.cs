/*
 * Smooths a DataPoints series point by point with either a simple N-point moving average or an
 * exponential moving average, each building a new series with the input's X values. For a
 * parameter value that turns smoothing off, both return the input object itself. Both pass
 * exceptions to DebugTools and still return true.
 */
using System;
using System.Collections.Generic;
using WelmeTia.Utilities;

namespace WelmeTia.Data.DataProcess.Filters
{
    /// <summary>
    /// 移动平均滤波器
    /// </summary>
    public class MovingAverageFilter
    {
        /// <summary>
        /// 用<paramref name="input"/>算出简单移动平均滤波器的<paramref name="output"/>
        /// </summary>
        /// <param name="input">输入DataPoints序列</param>
        /// <param name="output">相应输入DataPoints序列，滤波后的输出序列</param>
        /// <param name="amountOfPoints">采集多少个数据点做移动平均，amountOfPoints代表连续amountOfPoints个点中，每个取1/N的权重</param>
        /// <returns>是否计算成功</returns>
        public static bool CalcSimpleMovingAverage(DataPoints input, out DataPoints output, int amountOfPoints)
        {
            bool b = true;

            if (amountOfPoints < 2)
            {
                // N below 2 would average a single point, so the input reference itself is
                // returned, not a copy.
                output = input;
                return b;
            }

            output = new DataPoints();

            try
            {
                List<double> dataArray = new List<double>();

                // Filling the window with N copies of the first Y makes early outputs lean toward
                // that value instead of toward zero. The input must hold at least one point.
                for (int i = 0; i < amountOfPoints; i++)
                {
                    dataArray.Add(input[0].Y);
                }

                for (int i = 0; i < input.Count; i++)
                {
                    output.AddXY(input[i].X, _CalcSimpleMovingAverage(input[i].Y, dataArray));
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }

            // b is never changed, so the result is true even when an exception was reported and
            // the output is partial.
            return b;
        }

        /// <summary>
        /// [基础方法] 移动平均滤波器，每次读取的数据，用dataArray的数据进行代替平均
        /// </summary>
        /// <param name="input">输入的原始数值</param>
        /// <param name="dataArray">长度为N的数组，记录当前值、和之前的值，以起到移动平均的效果</param>
        /// <returns>经滤波后得出的值</returns>
        private static double _CalcSimpleMovingAverage(double input, List<double> dataArray)
        {
            // Appending the new value and dropping the oldest keeps exactly N entries. With N = 3,
            // a first Y of 3 and a next Y of 6, the window [3, 3, 6] averages to 4.
            dataArray.Add(input);
            dataArray.RemoveAt(0);

            double result = 0;

            int dataArrayCount = dataArray.Count;
            for (int i = 0; i < dataArrayCount; i++)
            {
                result += dataArray[i];
            }

            return result / (double)dataArray.Count;
        }

        /// <summary>
        /// 用<paramref name="input"/>算出指数移动平均滤波器的<paramref name="output"/>
        /// </summary>
        /// <param name="input">输入DataPoints序列</param>
        /// <param name="output">相应输入DataPoints序列，滤波后的输出序列</param>
        /// <param name="factor">权重，0.1、0.5、0.8分别对应与当前值有10%、50%和80%的关系</param>
        /// <returns>是否计算成功</returns>
        public static bool CalcExponentialMovingAverage(DataPoints input, out DataPoints output, double factor)
        {
            bool b = true;

            // The test !(factor > 0) also catches NaN, so a zero, negative or NaN factor returns
            // the input reference unchanged.
            if (!(factor > 0))
            {
                output = input;
                return b;
            }

            output = new DataPoints();

            try
            {
                // The first output equals the first input, which seeds the recursion.
                output.AddXY(input[0].X, input[0].Y);

                int inputCount = input.Count;
                for (int i = 1; i < inputCount; i++)
                {
                    // Each output moves a factor's share of the way from the previous output
                    // toward the new input. With factor 0.5, a previous output of 10 and an input
                    // of 20 give 15, and factor 1 copies the input.
                    output.AddXY(input[i].X, output[i - 1].Y + factor * (input[i].Y - output[i - 1].Y));
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }

            return b;
        }

    }
}
