/*
 * Offers several smoothing passes over a DataPoints series, each building a new series. The
 * quadratic and cubic Bezier passes replace each interior point with a weighted blend of its
 * neighbours. A high-order Bezier pass blends a trailing window ending at each point. A
 * third-order Butterworth IIR keeps its history in static arrays, and a FIR pass convolves the
 * series with a fixed coefficient table. The static Bezier methods report success as a bool, while
 * their per-point helpers signal failure with null or NaN. The two instance methods return nothing
 * and leave an empty output for short input.
 */
using System;
using System.Linq;
using WelmeTia.Utilities;

namespace WelmeTia.Data.DataProcess.Filters
{
    /// <summary>
    /// 滤除走势图上的毛刺
    /// </summary>
    public class FiltersForDataPoints
    {
        #region Constants

        /// <summary>
        /// Warm-up count for CalcOfflineButterworthIIR. Its loop uses &lt;=, so the first sample is
        /// fed 301 times.
        /// </summary>
        private const int __Butterworthy_IIR_PREPROCESS_COUNT = 300;
        /// <summary>
        /// NZEROS and NPOLES serve as inclusive loop bounds in the Init methods, so 3 covers the
        /// four slots of the third-order arrays and 2 covers the three slots of the second-order
        /// arrays.
        /// </summary>
        private const int _Butterworthy_3RD_IIR_NZEROS = 3;
        private const int _Butterworthy_3RD_IIR_NPOLES = 3;
        /// <summary>
        /// Each input is divided by this gain before it enters the third-order history. Together
        /// with the feedback coefficients in _CalcBase3rdButterworthyIIR, this makes a constant
        /// input settle at about its own level.
        /// </summary>
        private const double _Butterworthy_3RD_IIR_GAIN = 10477.51171;
        private const int _Butterworthy_2ND_IIR_NZEROS = 2;
        private const int _Butterworthy_2ND_IIR_NPOLES = 2;
        private const double _Butterworthy_2ND_IIR_GAIN = 480.6381793;

        /// <summary>
        /// Filter history that is static and therefore shared by every call and every instance. The
        /// highest index holds the newest value.
        /// </summary>
        private static readonly double[] _Butterworthy_3rd_IIR_xv = new double[4];
        private static readonly double[] _Butterworthy_3rd_IIR_yv = new double[4];
        private static readonly double[] _Butterworthy_2nd_IIR_xv = new double[3];
        private static readonly double[] _Butterworthy_2nd_IIR_yv = new double[3];

        #endregion

        /// <summary>
        /// 用二次贝塞尔曲线算法，过滤掉原始数据中尖刺部分
        /// </summary>
        /// <param name="readings">需经过滤的DataPoints序列</param>
        /// <param name="filteredReadings">过滤后得到的DataPoints序列</param>
        /// <returns>是否成功进行了按贝塞尔曲线的过滤</returns>
        public static bool _CalcArrayOfBezierCurveQuadratic(DataPoints readings, out DataPoints filteredReadings)
        {
            bool b = false;

            if (readings != null && readings.Count > 50)//至少要有50个点，否则会在100ms左右显示前几个点的时候抛出异常
            {
                // The result keeps the input's MiniatureLevels.
                filteredReadings = new DataPoints(readings.MiniatureLevels);

                // The first point is copied unchanged because it has no left neighbour. With one
                // point per interior index and the copied last point, the output has
                // readings.Count points.
                filteredReadings.AddXY(readings[0].X, readings[0].Y);

                DataPoint newFiltedDataPoint = null;

                //准备好后就可以进行滤波计算了
                for (int i = 1; i <= readings.Count - 2; i++)
                {
                    // At t = 0.5 the weights are 0.25, 0.5 and 0.25, so Y values 0, 4, 0 become 2.
                    // For evenly spaced X the blend is 0.5·1 + 0.25·2 = 1 step past the left
                    // point, which is readings[i].X.
                    newFiltedDataPoint = _CalcPointOfBezierCurveQuadratic(readings[i - 1], readings[i], readings[i + 1], 0.5);

                    if (newFiltedDataPoint != null)
                    {
                        filteredReadings.AddXY(newFiltedDataPoint.X, newFiltedDataPoint.Y);
                    }
                    else
                    {
                        // A null point ends the pass with false, and filteredReadings then holds
                        // only the points added so far.
                        return false;
                    }
                }
                // The last point is copied unchanged because it has no right neighbour.
                filteredReadings.AddXY(readings[readings.Count - 1].X, readings[readings.Count - 1].Y);

                b = true;
            }
            else
            {
                // Null input or input of 50 points or fewer gives an empty series and false.
                filteredReadings = new DataPoints();
            }

            return b;
        }

        /// <summary>
        /// 用二次贝塞尔曲线算法，计算差分曲线h(t)上某点t的坐标
        /// </summary>
        /// <param name="p0">差分前的曲线上t-1时刻的坐标点</param>
        /// <param name="p1">差分前的曲线上t时刻的坐标点</param>
        /// <param name="p2">差分前的曲线上t+1时刻的坐标点</param>
        /// <param name="tInput">差分曲线h(t)上某点t的数值[0, 1]</param>
        /// <returns>符合贝塞尔曲线的，差分曲线h(t)上某点实际坐标</returns>
        private static DataPoint _CalcPointOfBezierCurveQuadratic(DataPoint p0, DataPoint p1, DataPoint p2, double tInput)
        {
            DataPoint resultPoint = null;

            try
            {
                resultPoint = new DataPoint
                {
                    X = _CalcBaseBezierQuadratic(p0.X, p1.X, p2.X, tInput),
                    Y = _CalcBaseBezierQuadratic(p0.Y, p1.Y, p2.Y, tInput)
                };
                // NaN comes back when t is outside [0, 1] or an input is NaN. It is turned into
                // null so callers test only for null.
                if (double.IsNaN(resultPoint.X) || double.IsNaN(resultPoint.Y))
                {
                    resultPoint = null;
                }
            }
            catch (Exception ex)
            {
                // If the initializer throws, resultPoint stays null after the exception is
                // reported.
                DebugTools.HandleException(ex);
            }

            return resultPoint;
        }

        /// <summary>
        /// 为二次贝塞尔曲线的计算提供基础的运算部分
        /// </summary>
        /// <param name="p0">辅助点0，A。（虽然是用辅助点0表示，但为了保证计算的输入输出区间关系，调用此方法时，可用于计算t时刻曲线上的值</param>
        /// <param name="p1">辅助点1，B。（虽然是用辅助点1表示，但为了保证计算的输入输出区间关系，调用此方法时，可用于计算t时刻曲线上的值</param>
        /// <param name="p2">辅助点2，C。（虽然是用辅助点2表示，但为了保证计算的输入输出区间关系，调用此方法时，可用于计算t时刻曲线上的值</param>
        /// <param name="t">自变量输入，区间[0, 1]。输出值则符合贝塞尔曲线特点</param>
        /// <returns>因调用此方法不同而返回不同的值</returns>
        private static double _CalcBaseBezierQuadratic(double p0, double p1, double p2, double t)
        {
            double result = double.NaN;

            // A t outside [0, 1] leaves the result NaN.
            if (t >= 0 && t <= 1)
            {
                try
                {
                    double r = 1.0 - t;
                    // These are the quadratic Bernstein weights (1−t)², 2(1−t)t and t². They sum
                    // to 1, so a flat input stays flat.
                    result = Math.Pow(r, 2.0) * p0 + 2 * r * t * p1 + Math.Pow(t, 2.0) * p2;
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
            }

            return result;
        }

        /// <summary>
        /// 用三次贝塞尔曲线算法，过滤掉原始数据中尖刺部分
        /// </summary>
        /// <param name="readings">需经过滤的DataPoints序列</param>
        /// <param name="filteredReadings">过滤后得到的DataPoints序列</param>
        /// <returns>是否成功进行了按贝塞尔曲线的过滤</returns>
        public static bool _CalcArrayOfBezierCurveCubic(DataPoints readings, out DataPoints filteredReadings)
        {
            bool b = false;

            if (readings != null && readings.Count > 50)
            {
                filteredReadings = new DataPoints(readings.MiniatureLevels);

                var startPoint = readings[0];
                // A null first point is not copied, and the output then has one point fewer than
                // the input.
                if (startPoint != null) filteredReadings.AddXY(startPoint.X, startPoint.Y);

                DataPoint newFiltedDataPoint;

                //准备好后就可以进行滤波计算了
                for (int i = 1; i <= readings.Count - 3; i++)
                {
                    // At t = 1/3 the weights on readings[i−1..i+2] are 8/27, 12/27, 6/27 and 1/27,
                    // so Y values 0, 0, 27, 0 give 6. For evenly spaced X the blend is (12 + 2·6 +
                    // 3·1)/27 = 1 step past the left point, which is readings[i].X.
                    newFiltedDataPoint = _CalcPointOfBezierCurveCubic(readings[i - 1], readings[i], readings[i + 1], readings[i + 2], 1.0 / 3.0);

                    if (newFiltedDataPoint != null)
                    {
                        filteredReadings.AddXY(newFiltedDataPoint.X, newFiltedDataPoint.Y);
                    }
                    else
                    {
                        // A null point ends the pass with false and a partial output.
                        return false;
                    }
                }
                // The last two indexes would need readings[i + 2] beyond the end, so both are
                // copied unchanged. Together with the first point, the output again has
                // readings.Count points.
                filteredReadings.AddXY(readings[readings.Count - 2].X, readings[readings.Count - 2].Y);
                filteredReadings.AddXY(readings[readings.Count - 1].X, readings[readings.Count - 1].Y);

                b = true;
            }
            else
            {
                filteredReadings = new DataPoints();
            }

            return b;
        }

        private static DataPoint _CalcPointOfBezierCurveCubic(DataPoint p0, DataPoint p1, DataPoint p2, DataPoint p3, double tInput)
        {
            DataPoint resultPoint = null;

            try
            {
                resultPoint = new DataPoint
                {
                    X = _CalcBaseBezierCubic(p0.X, p1.X, p2.X, p3.X, tInput),
                    Y = _CalcBaseBezierCubic(p0.Y, p1.Y, p2.Y, p3.Y, tInput)
                };
                if (double.IsNaN(resultPoint.X) || double.IsNaN(resultPoint.Y))
                {
                    resultPoint = null;
                }
            }
            catch
            {
                // Any exception, such as one from a null point, becomes a null result with no
                // report, unlike in the quadratic helper.
                resultPoint = null;
            }

            return resultPoint;
        }

        private static double _CalcBaseBezierCubic(double p0, double p1, double p2, double p3, double t)
        {
            double result = double.NaN;

            // As in the quadratic version, a t outside [0, 1] leaves NaN.
            if (t >= 0 && t <= 1)
            {
                double r = 1.0 - t;
                try
                {
                    // These are the cubic Bernstein weights (1−t)³, 3(1−t)²t, 3(1−t)t² and t³,
                    // which sum to 1.
                    result = Math.Pow(r, 3.0) * p0
                           + 3.0 * Math.Pow(r, 2.0) * t * p1
                           + 3.0 * r * Math.Pow(t, 2.0) * p2
                           + Math.Pow(t, 3.0) * p3;
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
            }

            return result;
        }

        /// <summary>
        /// 用复杂的贝塞尔曲线算法，过滤掉原始数据中尖刺部分
        /// </summary>
        /// <param name="readings">需要处理的原始数据</param>
        /// <param name="numberOfControlPoints">控制，需要用几个DataPoint控制出一个值</param>
        public static bool _CalcHighOrderBezierCurve(DataPoints readings, out DataPoints filteredReadings, int numberOfControlPoints = 10)
        {
            bool b = false;

            if (readings != null && readings.Count > 50)
            {
                filteredReadings = new DataPoints(readings.MiniatureLevels);

                // t = (N−1)/N pulls the curve toward the newest readings. N = 10 gives t = 0.9. N
                // = 3 gives t = 2/3, which puts weights 1/9, 4/9 and 4/9 on the window's three
                // points.
                double t = (double)(numberOfControlPoints - 1) / (double)(numberOfControlPoints);

                int rCount = readings.Count;

                for (int i = 0; i < rCount; i++)
                {
                    if (i < numberOfControlPoints - 1)
                    {
                        // The first N−1 indexes have no full window. They get a NaN Y so the
                        // output stays aligned with the input index for index and has the same
                        // count.
                        filteredReadings.AddXY(readings.Points[i].X, double.NaN);
                    }
                    else
                    {
                        // The window runs from i−N+1 to i, which is the current reading and the
                        // N−1 readings before it.
                        var point = _CalcBaseHighOrderBezierCurve(readings, i - numberOfControlPoints + 1, i, t, true);

                        if (point == null)
                        {
                            // A null point, which comes from an exception in the helper, ends the
                            // pass with false and a partial output.
                            return false;
                        }

                        // X is taken from the current reading, and the computed point's X is not
                        // used.
                        filteredReadings.AddXY(readings.Points[i].X, point.Y);
                    }
                }

                b = true;
            }
            else
            {
                filteredReadings = new DataPoints();
            }

            return b;
        }

        /// <summary>
        /// Evaluates a Bezier curve of degree n−1 at t, using readings[startIndex..endIndex] as
        /// control points, by de Casteljau's repeated linear blending. Each call costs about n²/2
        /// blends.
        /// </summary>
        private static DataPoint _CalcBaseHighOrderBezierCurve(DataPoints readings, int startIndex, int endIndex, double t, bool onlyCalcY = true)
        {
            DataPoint result = null;

            // This scratch array has n points. Round k overwrites its first n−k slots, so after
            // n−1 rounds slot 0 holds the curve value.
            DataPoint[] arrCache = new DataPoint[endIndex - startIndex + 1];
            for (int i = 0; i < arrCache.Length; i++)
            {
                arrCache[i] = new DataPoint();
            }

            #region 计算

            int n = endIndex - startIndex + 1;

            try
            {
                for (int k = 1; k < n; k++)//轮循次数
                {
                    int nk = n - k;//当前轮循次数对应的总数
                    for (int i = 0; i < nk; i++)//第一轮需要计算n-1次，最后一轮只需要计算1次
                    {
                        // Round 1 blends neighbouring readings directly, and later rounds blend
                        // neighbouring scratch slots.
                        if (k == 1)
                        {
                            if (onlyCalcY)
                            {
                                arrCache[i].X = readings.Points[i + startIndex].X;
                                // With onlyCalcY set, X is copied and not blended.
                                arrCache[i].Y = readings.Points[i + startIndex].Y * (1 - t) + readings.Points[i + startIndex + 1].Y * t;
                            }
                            else
                            {
                                arrCache[i].X = readings.Points[i + startIndex].X * (1 - t) + readings.Points[i + startIndex + 1].X * t;
                                arrCache[i].Y = readings.Points[i + startIndex].Y * (1 - t) + readings.Points[i + startIndex + 1].Y * t;
                            }
                        }
                        else
                        {
                            if (onlyCalcY)
                            {
                                arrCache[i].X = readings.Points[i + startIndex].X;
                                // Updating in place with i ascending is correct because arrCache[i
                                // + 1] still holds the previous round's value when arrCache[i]
                                // reads it.
                                arrCache[i].Y = arrCache[i].Y * (1 - t) + arrCache[i + 1].Y * t;
                            }
                            else
                            {
                                arrCache[i].X = arrCache[i].X * (1 - t) + arrCache[i + 1].X * t;
                                arrCache[i].Y = arrCache[i].Y * (1 - t) + arrCache[i + 1].Y * t;
                            }
                        }
                    }
                }

                // The result is copied into a new point so the caller gets no reference to the
                // scratch array.
                result = new DataPoint { X = arrCache[0].X, Y = arrCache[0].Y };
            }
            catch (Exception ex)
            {
                // On any exception the result stays null after it is reported.
                DebugTools.HandleException(ex);
            }

            #endregion

            return result;
        }


        /// <summary>
        /// 过滤掉原始数据中尖刺部分
        /// </summary>
        /// <param name="readings">需要处理的原始数据</param>
        public void CalcOfflineButterworthIIR(DataPoints readings, out DataPoints filteredReadings)
        {
            // The output is created before the length check, so input with fewer than 50 points
            // returns an empty series. Unlike the Bezier passes, which need more than 50 points,
            // exactly 50 points are processed here.
            filteredReadings = new DataPoints();

            if (readings.Count < 50) return;

            // Zeroes the shared static history so values from an earlier run do not carry into
            // this one.
            Init_Butterworthy_3rd_IIR();

            // The warm-up settles the history near the first sample, and each returned value d00
            // is discarded.
            for (int i = 0; i <= __Butterworthy_IIR_PREPROCESS_COUNT; i++)
            {
                double d00 = _CalcBase3rdButterworthyIIR(readings[0].Y);
            }

            int count = readings.Count;
            for (int i = 0; i < count; i++)
            {
                double filteredY = _CalcBase3rdButterworthyIIR(readings[i].Y);

                // A NaN output is reported and skipped, so the result can have fewer points than
                // the input.
                if (!double.IsNaN(filteredY))
                {
                    filteredReadings.AddXY(readings[i].X, filteredY);
                }
                else
                {
                    DebugTools.HandleExceptionWithExtraMessage("Wrong filtered points calculating...", null);
                }
            }
        }

        /// <summary>
        /// 初始化器件滤波器系统，三阶巴特沃兹算法
        /// </summary>
        private static void Init_Butterworthy_3rd_IIR()
        {
            // The inclusive bound NZEROS = 3 touches indexes 0 through 3, which is all four slots.
            for (int i = 0; i <= _Butterworthy_3RD_IIR_NZEROS; i++)
            {
                _Butterworthy_3rd_IIR_xv[i] = 0;
            }

            for (int i = 0; i <= _Butterworthy_3RD_IIR_NPOLES; i++)
            {
                _Butterworthy_3rd_IIR_yv[i] = 0;
            }
        }

        /// <summary>
        /// [基础方法] 巴特沃兹滤波器，三阶滤波算法，巴特沃兹算法
        /// </summary>
        /// <param name="input">输入的原始数值</param>
        /// <returns>经滤波后得出的值</returns>
        private static double _CalcBase3rdButterworthyIIR(double input)
        {
            _Butterworthy_3rd_IIR_xv[0] = _Butterworthy_3rd_IIR_xv[1];
            _Butterworthy_3rd_IIR_xv[1] = _Butterworthy_3rd_IIR_xv[2];
            _Butterworthy_3rd_IIR_xv[2] = _Butterworthy_3rd_IIR_xv[3];
            // The input history shifts left so index 3 holds the newest scaled sample.
            _Butterworthy_3rd_IIR_xv[3] = input / _Butterworthy_3RD_IIR_GAIN;

            _Butterworthy_3rd_IIR_yv[0] = _Butterworthy_3rd_IIR_yv[1];
            _Butterworthy_3rd_IIR_yv[1] = _Butterworthy_3rd_IIR_yv[2];
            _Butterworthy_3rd_IIR_yv[2] = _Butterworthy_3rd_IIR_yv[3];
            // This is the same third-order form and feedback values as ButterworthFilter.Calc3rd:
            // input weights 1, 3, 3, 1 on x[n−3..n], and 0.8281462754, −2.6404834928 and
            // 2.8115736773 on y[n−3], y[n−2] and y[n−1].
            _Butterworthy_3rd_IIR_yv[3] = _Butterworthy_3rd_IIR_xv[0] + _Butterworthy_3rd_IIR_xv[3] + 3 * (_Butterworthy_3rd_IIR_xv[1] + _Butterworthy_3rd_IIR_xv[2])
                                          + (0.8281462754 * _Butterworthy_3rd_IIR_yv[0]) + (-2.6404834928 * _Butterworthy_3rd_IIR_yv[1]) + (2.8115736773 * _Butterworthy_3rd_IIR_yv[2]);

            return _Butterworthy_3rd_IIR_yv[3];
        }

        /// <summary>
        /// 初始化器件滤波器系统，二阶巴特沃兹算法
        /// </summary>
        private static void Init_Butterworthy_2nd_IIR()
        {
            // Resets the second-order history. Bounds of 2 cover indexes 0 through 2.
            for (int i = 0; i <= _Butterworthy_2ND_IIR_NZEROS; i++)
            {
                _Butterworthy_2nd_IIR_xv[i] = 0;
            }
            for (int i = 0; i <= _Butterworthy_2ND_IIR_NPOLES; i++)
            {
                _Butterworthy_2nd_IIR_yv[i] = 0;
            }
        }

        /// <summary>
        /// [基础方法] 巴特沃兹滤波器，二阶滤波算法，巴特沃兹算法
        /// </summary>
        /// <param name="input">输入的原始数值</param>
        /// <returns>经滤波后得出的值</returns>
        private static double _CalcBase2ndButterworthyIIR(double input)
        {
            _Butterworthy_2nd_IIR_xv[0] = _Butterworthy_2nd_IIR_xv[1];
            _Butterworthy_2nd_IIR_xv[1] = _Butterworthy_2nd_IIR_xv[2];
            _Butterworthy_2nd_IIR_xv[2] = input / _Butterworthy_2ND_IIR_GAIN;

            _Butterworthy_2nd_IIR_yv[0] = _Butterworthy_2nd_IIR_yv[1];
            _Butterworthy_2nd_IIR_yv[1] = _Butterworthy_2nd_IIR_yv[2];
            // This is the second-order form y[n] = x[n] + 2x[n−1] + x[n−2] − 0.8752145483·y[n−2] +
            // 1.8668922797·y[n−1], applied to inputs divided by 480.6381793.
            _Butterworthy_2nd_IIR_yv[2] = _Butterworthy_2nd_IIR_xv[0] + _Butterworthy_2nd_IIR_xv[2] + 2 * _Butterworthy_2nd_IIR_xv[1]
                                          + (-0.8752145483 * _Butterworthy_2nd_IIR_yv[0]) + (1.8668922797 * _Butterworthy_2nd_IIR_yv[1]);

            return _Butterworthy_2nd_IIR_yv[2];
        }

        /// <summary>
        /// 希尔伯特变换
        /// </summary>
        /// <param name="readings"></param>
        /// <param name="filteredReadings"></param>
        public void HilbertTransformer(DataPoints readings, out DataPoints filteredReadings)
        {
            // Each input is divided by gainInv before it enters the window.
            double gainInv = 1.571163294;

            // This is the highest window index, so xv and coeffs each have NZEROS + 1 = 435 slots.
            int NZEROS = 434;

            #region 生成窗口和希尔伯特转换系数数组
            // The window is freshly zeroed on each call, so the first outputs are sums over a
            // history padded with zeros.
            double[] xv = new double[435];
            // There is one coefficient per window slot: coeffs[j] multiplies xv[j], and the
            // highest index used holds the newest sample.
            double[] coeffs = new double[435]
            {
                3.686636e-04,
                0.000000e+00,
                3.729898e-04,
                0.000000e+00,
                3.792070e-04,
                0.000000e+00,
                3.873666e-04,
                0.000000e+00,
                3.975205e-04,
                0.000000e+00,
                4.097211e-04,
                0.000000e+00,
                4.240211e-04,
                0.000000e+00,
                4.404740e-04,
                0.000000e+00,
                4.591336e-04,
                0.000000e+00,
                4.800543e-04,
                0.000000e+00,
                5.032912e-04,
                0.000000e+00,
                5.289000e-04,
                0.000000e+00,
                5.569372e-04,
                0.000000e+00,
                5.874598e-04,
                0.000000e+00,
                6.205260e-04,
                0.000000e+00,
                6.561945e-04,
                0.000000e+00,
                6.945251e-04,
                0.000000e+00,
                7.355787e-04,
                0.000000e+00,
                7.794172e-04,
                0.000000e+00,
                8.261036e-04,
                0.000000e+00,
                8.757023e-04,
                0.000000e+00,
                9.282790e-04,
                0.000000e+00,
                9.839008e-04,
                0.000000e+00,
                1.0426366e-03,
                0.000000e+00,
                1.1045569e-03,
                0.000000e+00,
                1.1697339e-03,
                0.000000e+00,
                1.2382421e-03,
                0.000000e+00,
                1.310158e-03,
                0.000000e+00,
                1.3855604e-03,
                0.000000e+00,
                1.4645306e-03,
                0.000000e+00,
                1.5471529e-03,
                0.000000e+00,
                1.6335141e-03,
                0.000000e+00,
                1.7237047e-03,
                0.000000e+00,
                1.8178182e-03,
                0.000000e+00,
                1.9159521e-03,
                0.000000e+00,
                2.0182079e-03,
                0.000000e+00,
                2.1246912e-03,
                0.000000e+00,
                2.2355127e-03,
                0.000000e+00,
                2.350788e-03,
                0.000000e+00,
                2.4706383e-03,
                0.000000e+00,
                2.5951908e-03,
                0.000000e+00,
                2.7245792e-03,
                0.000000e+00,
                2.8589442e-03,
                0.000000e+00,
                2.9984344e-03,
                0.000000e+00,
                3.1432065e-03,
                0.000000e+00,
                3.2934263e-03,
                0.000000e+00,
                3.4492696e-03,
                0.000000e+00,
                3.6109227e-03,
                0.000000e+00,
                3.7785839e-03,
                0.000000e+00,
                3.9524641e-03,
                0.000000e+00,
                4.1327879e-03,
                0.000000e+00,
                4.3197955e-03,
                0.000000e+00,
                4.5137434e-03,
                0.000000e+00,
                4.7149067e-03,
                0.000000e+00,
                4.9235801e-03,
                0.000000e+00,
                5.1400805e-03,
                0.000000e+00,
                5.3647487e-03,
                0.000000e+00,
                5.5979524e-03,
                0.000000e+00,
                5.8400881e-03,
                0.000000e+00,
                6.0915849e-03,
                0.000000e+00,
                6.3529077e-03,
                0.000000e+00,
                6.6245609e-03,
                0.000000e+00,
                6.9070928e-03,
                0.000000e+00,
                7.2011007e-03,
                0.000000e+00,
                7.5072364e-03,
                0.000000e+00,
                7.8262126e-03,
                0.000000e+00,
                8.1588099e-03,
                0.000000e+00,
                8.5058856e-03,
                0.000000e+00,
                8.868383e-03,
                0.000000e+00,
                9.2473422e-03,
                0.000000e+00,
                9.6439131e-03,
                0.000000e+00,
                1.00593701e-02,
                0.000000e+00,
                1.04951291e-02,
                0.000000e+00,
                1.09527678e-02,
                0.000000e+00,
                1.14340489e-02,
                0.000000e+00,
                1.19409484e-02,
                0.000000e+00,
                1.24756878e-02,
                0.000000e+00,
                1.30407738e-02,
                0.000000e+00,
                1.36390451e-02,
                0.000000e+00,
                1.42737285e-02,
                0.000000e+00,
                1.49485072e-02,
                0.000000e+00,
                1.56676042e-02,
                0.000000e+00,
                1.64358839e-02,
                0.000000e+00,
                1.72589783e-02,
                0.000000e+00,
                1.81434436e-02,
                0.000000e+00,
                1.90969571e-02,
                0.000000e+00,
                2.01285662e-02,
                0.000000e+00,
                2.12490078e-02,
                0.000000e+00,
                2.24711195e-02,
                0.000000e+00,
                2.38103796e-02,
                0.000000e+00,
                2.52856197e-02,
                0.000000e+00,
                2.69199841e-02,
                0.000000e+00,
                2.87422359e-02,
                0.000000e+00,
                3.07885703e-02,
                0.000000e+00,
                3.31051771e-02,
                0.000000e+00,
                3.57519427e-02,
                0.000000e+00,
                3.88079293e-02,
                0.000000e+00,
                4.23797117e-02,
                0.000000e+00,
                4.66144790e-02,
                0.000000e+00,
                5.17214108e-02,
                0.000000e+00,
                5.80081425e-02,
                0.000000e+00,
                6.59464022e-02,
                0.000000e+00,
                7.62982365e-02,
                0.000000e+00,
                9.03799361e-02,
                0.000000e+00,
                1.106778636e-01,
                0.000000e+00,
                1.425199841e-01,
                0.000000e+00,
                1.997590713e-01,
                0.000000e+00,
                3.331887357e-01,
                0.000000e+00,
                9.999517941e-01,
                0.000000e+00,
                -9.999517941e-01,
                -0.000000e+00,
                -3.331887357e-01,
                -0.000000e+00,
                -1.997590713e-01,
                -0.000000e+00,
                -1.425199841e-01,
                -0.000000e+00,
                -1.106778636e-01,
                -0.000000e+00,
                -9.03799361e-02,
                -0.000000e+00,
                -7.62982365e-02,
                -0.000000e+00,
                -6.59464022e-02,
                -0.000000e+00,
                -5.80081425e-02,
                -0.000000e+00,
                -5.17214108e-02,
                -0.000000e+00,
                -4.66144790e-02,
                -0.000000e+00,
                -4.23797117e-02,
                -0.000000e+00,
                -3.88079293e-02,
                -0.000000e+00,
                -3.57519427e-02,
                -0.000000e+00,
                -3.31051771e-02,
                -0.000000e+00,
                -3.07885703e-02,
                -0.000000e+00,
                -2.87422359e-02,
                -0.000000e+00,
                -2.69199841e-02,
                -0.000000e+00,
                -2.52856197e-02,
                -0.000000e+00,
                -2.38103796e-02,
                -0.000000e+00,
                -2.24711195e-02,
                -0.000000e+00,
                -2.12490078e-02,
                -0.000000e+00,
                -2.01285662e-02,
                -0.000000e+00,
                -1.90969571e-02,
                -0.000000e+00,
                -1.81434436e-02,
                -0.000000e+00,
                -1.72589783e-02,
                -0.000000e+00,
                -1.64358839e-02,
                -0.000000e+00,
                -1.56676042e-02,
                -0.000000e+00,
                -1.49485072e-02,
                -0.000000e+00,
                -1.42737285e-02,
                -0.000000e+00,
                -1.36390451e-02,
                -0.000000e+00,
                -1.30407738e-02,
                -0.000000e+00,
                -1.24756878e-02,
                -0.000000e+00,
                -1.19409484e-02,
                -0.000000e+00,
                -1.14340489e-02,
                -0.000000e+00,
                -1.09527678e-02,
                -0.000000e+00,
                -1.04951291e-02,
                -0.000000e+00,
                -1.00593701e-02,
                -0.000000e+00,
                -9.6439131e-03,
                -0.000000e+00,
                -9.2473422e-03,
                -0.000000e+00,
                -8.868383e-03,
                -0.000000e+00,
                -8.5058856e-03,
                -0.000000e+00,
                -8.1588099e-03,
                -0.000000e+00,
                -7.8262126e-03,
                -0.000000e+00,
                -7.5072364e-03,
                -0.000000e+00,
                -7.2011007e-03,
                -0.000000e+00,
                -6.9070928e-03,
                -0.000000e+00,
                -6.6245609e-03,
                -0.000000e+00,
                -6.3529077e-03,
                -0.000000e+00,
                -6.0915849e-03,
                -0.000000e+00,
                -5.8400881e-03,
                -0.000000e+00,
                -5.5979524e-03,
                -0.000000e+00,
                -5.3647487e-03,
                -0.000000e+00,
                -5.1400805e-03,
                -0.000000e+00,
                -4.9235801e-03,
                -0.000000e+00,
                -4.7149067e-03,
                -0.000000e+00,
                -4.5137434e-03,
                -0.000000e+00,
                -4.3197955e-03,
                -0.000000e+00,
                -4.1327879e-03,
                -0.000000e+00,
                -3.9524641e-03,
                -0.000000e+00,
                -3.7785839e-03,
                -0.000000e+00,
                -3.6109227e-03,
                -0.000000e+00,
                -3.4492696e-03,
                -0.000000e+00,
                -3.2934263e-03,
                -0.000000e+00,
                -3.1432065e-03,
                -0.000000e+00,
                -2.9984344e-03,
                -0.000000e+00,
                -2.8589442e-03,
                -0.000000e+00,
                -2.7245792e-03,
                -0.000000e+00,
                -2.5951908e-03,
                -0.000000e+00,
                -2.4706383e-03,
                -0.000000e+00,
                -2.350788e-03,
                -0.000000e+00,
                -2.2355127e-03,
                -0.000000e+00,
                -2.1246912e-03,
                -0.000000e+00,
                -2.0182079e-03,
                -0.000000e+00,
                -1.9159521e-03,
                -0.000000e+00,
                -1.8178182e-03,
                -0.000000e+00,
                -1.7237047e-03,
                -0.000000e+00,
                -1.6335141e-03,
                -0.000000e+00,
                -1.5471529e-03,
                -0.000000e+00,
                -1.4645306e-03,
                -0.000000e+00,
                -1.3855604e-03,
                -0.000000e+00,
                -1.310158e-03,
                -0.000000e+00,
                -1.2382421e-03,
                -0.000000e+00,
                -1.1697339e-03,
                -0.000000e+00,
                -1.1045569e-03,
                -0.000000e+00,
                -1.0426366e-03,
                -0.000000e+00,
                -9.839008e-04,
                -0.000000e+00,
                -9.282790e-04,
                -0.000000e+00,
                -8.757023e-04,
                -0.000000e+00,
                -8.261036e-04,
                -0.000000e+00,
                -7.794172e-04,
                -0.000000e+00,
                -7.355787e-04,
                -0.000000e+00,
                -6.945251e-04,
                -0.000000e+00,
                -6.561945e-04,
                -0.000000e+00,
                -6.205260e-04,
                -0.000000e+00,
                -5.874598e-04,
                -0.000000e+00,
                -5.569372e-04,
                -0.000000e+00,
                -5.289000e-04,
                -0.000000e+00,
                -5.032912e-04,
                -0.000000e+00,
                -4.800543e-04,
                -0.000000e+00,
                -4.591336e-04,
                -0.000000e+00,
                -4.404740e-04,
                -0.000000e+00,
                -4.240211e-04,
                -0.000000e+00,
                -4.097211e-04,
                -0.000000e+00,
                -3.975205e-04,
                -0.000000e+00,
                -3.873666e-04,
                -0.000000e+00,
                -3.792070e-04,
                -0.000000e+00,
                -3.729898e-04,
                -0.000000e+00,
                -3.686636e-04
            };
            #endregion

            filteredReadings = new DataPoints();

            // Fewer than 50 readings return the empty series created above.
            if (readings.Count < 50) return;

            //窗口长度不能超过系数数组的长度
            int lineNumber = readings.Count - 1;
            // The window index is capped at both Count − 1 and 434. With 100 readings only
            // xv[0..99] and coeffs[0..99] take part, and with 435 or more readings all 435 take
            // part.
            if (lineNumber > NZEROS) lineNumber = NZEROS;

            for (int n = 0; n < readings.Count; n++)
            {
                for (int j = 0; j < lineNumber; j++)
                {
                    // Shifting left drops the oldest sample, and the newest sample goes into
                    // xv[lineNumber].
                    xv[j] = xv[j + 1];
                }

                xv[lineNumber] = readings[n].Y / gainInv;

                double temp = 0;

                // Each output is the dot product of the coefficients in use with the window. There
                // is one output point per input, at the input's X.
                for (int j = 0; j <= lineNumber; j++)
                {
                    temp += coeffs[j] * xv[j];
                }
                filteredReadings.AddXY(readings[n].X, temp);
            }
        }

    }
}
