/*
 * Low-pass filters a DataPoints series with fixed second- or third-order recursive formulas and
 * returns a new series with the same X values. Each public method passes its fixed gain and
 * feedback coefficients to a series routine. That routine warms up a local history with the first
 * sample and then runs the per-sample step over every point. The history arrays are local to each
 * call, so separate calls do not affect each other.
 */
using WelmeTia.Utilities;

namespace WelmeTia.Data.DataProcess.Filters
{
    /// <summary>
    /// 巴特沃斯滤波器
    /// </summary>
    public class ButterworthFilter
    {
        /// <summary>
        /// 用<paramref name="input"/>算出二阶巴特沃斯滤波器的<paramref name="output"/>
        /// </summary>
        /// <param name="input">输入数据</param>
        /// <param name="output">输出数据</param>
        /// <returns>计算成功吗</returns>
        public static bool Calc2rd(DataPoints input, out DataPoints output)
        {
            bool b = true;

            // With a constant input c the recurrence settles at y(1 + 0.8752145483 − 1.8668922797)
            // = 4c/480.6381793. Both sides come to about 0.0083223, so y ≈ c and a flat signal
            // passes through at its own level.
            _Calc2rd_ButterworthLowPass(input, out output, 480.6381793, -0.8752145483, 1.8668922797);

            return b;
        }

        /// <summary>
        /// 低通滤波，二阶巴特沃斯滤波器算法， /手动标定/
        /// </summary>
        private static bool _Calc2rd_ButterworthLowPass(DataPoints input, out DataPoints output, double gain, double coeff1, double coeff2)
        {
            bool b = true;

            /// x是输入，y是输出

            //x分3段，2则是当前值，1则是上一个值，0则是再上一个值
            double[] xv = new double[3] { 0, 0, 0 };
            //y分3段，2则是当前值，1则是上一个值，0则是再上一个值
            double[] yv = new double[3] { 0, 0, 0 };

            output = new DataPoints();

            // Feeding the first sample 300 times settles the history at that level, so the output
            // starts near input[0] instead of rising from zero. The input must therefore hold at
            // least one point.
            for (int i = 0; i < 300; i++)
            {
                _Calc2rd_ButterworthLowPass(
                    ref xv,
                    ref yv,
                    input[0].Y,
                    gain,
                    coeff1,
                    coeff2);
            }

            int count = input.Count;
            for (int i = 0; i < count; i++)
            {
                var filteredY = _Calc2rd_ButterworthLowPass(
                    ref xv,
                    ref yv,
                    input[i].Y,
                    gain,
                    coeff1,
                    coeff2);

                output.AddXY(input[i].X, filteredY);
            }

            return b;
        }

        /// <summary>
        /// 低通滤波，二阶巴特沃斯滤波器算法， /手动标定/以及/并发进程/
        /// </summary>
        /// <param name="xv">x数组，x作为输入，x是3个长度的数组，输入时应作为引用类型传入</param>
        /// <param name="yv">y数组，y作为输出，y是3个长度的数组，输入时应作为引用类型传入</param>
        /// <param name="input">输入的数值</param>
        /// <returns>滤波后的输出数值</returns>
        private static double _Calc2rd_ButterworthLowPass(ref double[] xv, ref double[] yv, double input,
            double gain, double coeff1, double coeff2)
        {
            xv[0] = xv[1];
            xv[1] = xv[2];
            xv[2] = input / gain;

            yv[0] = yv[1];
            yv[1] = yv[2];
            // This computes y[n] = x[n] + 2x[n−1] + x[n−2] + coeff1·y[n−2] + coeff2·y[n−1], where
            // each x has already been divided by gain. The arrays are shifted first so that index
            // 2 holds the newest value.
            yv[2] = xv[0] + xv[2] + 2 * xv[1] + coeff1 * yv[0] + coeff2 * yv[1];

            return yv[2];
        }

        /// <summary>
        /// 用<paramref name="input"/>算出三阶巴特沃斯滤波器的<paramref name="output"/>
        /// </summary>
        /// <param name="input">输入数据</param>
        /// <param name="output">输出数据</param>
        /// <returns>计算成功吗</returns>
        public static bool Calc3rd(DataPoints input, out DataPoints output)
        {
            bool b = true;

            // With a constant input the recurrence settles where 1 − 0.8281462754 + 2.6404834928 −
            // 2.8115736773 = 0.0007635401 times y equals 8c/10477.51171 ≈ 0.00076354c, so y ≈ c.
            _Calc3rd_ButterworthLowPass(input, out output, 10477.51171, 0.8281462754, -2.6404834928, 2.8115736773);

            return b;
        }

        /// <summary>
        /// 低通滤波，三阶巴特沃斯滤波器的主程序
        /// </summary>
        private static bool _Calc3rd_ButterworthLowPass(DataPoints input, out DataPoints output, double gain, double coeff1, double coeff2, double coeff3)
        {
            bool b = false;

            //x分4段，3则是当前值，2则是上一个值，1则是再上一个值，0则是再上一个值
            double[] xv = new double[4] { 0, 0, 0, 0 };
            //y分4段，3则是当前值，2则是上一个值，1则是再上一个值，0则是再上一个值
            double[] yv = new double[4] { 0, 0, 0, 0 };

            output = new DataPoints();

            #region 预先把滤波器跑300次，让输出平稳下来

            // This warm-up works the same way as the second-order one: the first sample is fed 300
            // times, so input[0] must exist.
            for (int i = 0; i < 300; i++)
            {
                _Calc3rd_ButterworthLowPass(
                    ref xv,
                    ref yv,
                    input[0].Y,
                    gain,
                    coeff1,
                    coeff2,
                    coeff3);
            }

            #endregion

            #region 正式计算滤波结果

            int count = input.Count;
            for (int i = 0; i < count; i++)
            {
                var filteredY = _Calc3rd_ButterworthLowPass(
                    ref xv,
                    ref yv,
                    input[i].Y,
                    gain,
                    coeff1,
                    coeff2,
                    coeff3);

                output.AddXY(input[i].X, filteredY);
            }

            #endregion

            return b;
        }

        /// <summary>
        /// 低通滤波，三阶巴特沃斯滤波器算法， /手动标定/以及/并发进程/
        /// </summary>
        /// <param name="xv">x数组，x作为输入，x是4个长度的数组，输入时应作为引用类型传入</param>
        /// <param name="yv">y数组，y作为输出，y是4个长度的数组，输入时应作为引用类型传入</param>
        /// <param name="input">输入的数值</param>
        /// <returns>滤波后的输出数值</returns>
        private static double _Calc3rd_ButterworthLowPass(ref double[] xv, ref double[] yv, double input,
            double gain, double coeff1, double coeff2, double coeff3)
        {
            xv[0] = xv[1];
            xv[1] = xv[2];
            xv[2] = xv[3];
            xv[3] = input / gain;

            yv[0] = yv[1];
            yv[1] = yv[2];
            yv[2] = yv[3];
            // This is the third-order form with input weights 1, 3, 3, 1 on x[n−3..n] and feedback
            // coeff1, coeff2 and coeff3 on y[n−3], y[n−2] and y[n−1]. Index 3 holds the newest
            // value.
            yv[3] = xv[0] + xv[3] + 3 * (xv[1] + xv[2]) + coeff1 * yv[0] + coeff2 * yv[1] + coeff3 * yv[2];

            return yv[3];

        }
    }
}
