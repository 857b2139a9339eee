/*
 * Applies fixed-coefficient recursive low-pass filters of second and third order to a curve's Y
 * values and returns a new DataPoints with the same X values. Each public method passes its
 * constants to a loop method. That method primes the filter's history with the first sample, then
 * feeds every sample through a one-step helper that shifts the input and output histories kept in
 * two small arrays.
 */
namespace WelmeTia.Data.DataProcess.Filters
{
    public class BesselFilter
    {
        /// <summary>
        /// assuming sample interval = 0.01 sec,fc = 10 Hz
        /// </summary>
        public static bool Calc2rd(DataPoints input, out DataPoints output)
        {
            bool calculated = true;
            // With these constants the steady-state gain is about 1: 4 / 307.77 ≈ 0.0130 and 1 −
            // coeff1 − coeff2 ≈ 0.0130, so a constant input comes out at the same level.
            Calc2rdBesselLowPass(input, out output, 3.077726984e+02, -0.812369282787572, 1.799372678352057);
            return calculated;
        }

        private static bool Calc2rdBesselLowPass(DataPoints input, out DataPoints output, double gain, double coeff1, double coeff2)
        {
            bool calculated = true;
            double[] xv = new double[3];
            double[] yv = new double[3];
            output = new DataPoints();

            // Feeding the first sample 300 times settles the history at that level, so the output
            // starts near input[0].Y instead of climbing from zero; input must therefore hold at
            // least one point.
            for (int i = 0; i < 300; i++)
            {
                _Calc2rdBesselLowPass(ref xv, ref yv, input[0].Y, gain, coeff1, coeff2);
            }
            int cnt = input.Count;
            for (int i = 0; i < cnt; i++)
            {
                output.AddXY(input[i].X, _Calc2rdBesselLowPass(ref xv, ref yv, input[i].Y, gain, coeff1, coeff2));
            }
            return calculated;
        }

        private static double _Calc2rdBesselLowPass(ref double[] xv, ref double[] yv, double input, double gain, double coeff1, double coeff2)
        {
            xv[0] = xv[1];
            xv[1] = xv[2];
            xv[2] = input / gain;
            yv[0] = yv[1];
            yv[1] = yv[2];
            // y[n] = (x[n] + 2·x[n−1] + x[n−2]) / gain + coeff1·y[n−2] + coeff2·y[n−1], with the
            // 1/gain scaling applied as each input enters the history.
            yv[2] = (xv[0] + xv[2]) + 2 * xv[1] + (coeff1 * yv[0]) + (coeff2 * yv[1]);
            return yv[2];
        }

        /// <summary>
        /// assuming sample interval = 0.01 sec,fc = 5 Hz
        /// </summary>
        public static bool Calc3rd(DataPoints input, out DataPoints output)
        {
            bool calculated = true;
            // Same check as the second-order case: 8 / 4032.57 ≈ 0.00198 and 1 − coeff1 − coeff2 −
            // coeff3 ≈ 0.00198, giving a steady-state gain near 1.
            Calc3rdBesselLowPass(input, out output, 4.032566450000000e+03, 0.724543823000000, -2.413151283300000, 2.686623612000000);
            return calculated;
        }
        private static bool Calc3rdBesselLowPass(DataPoints input, out DataPoints output, double gain, double coeff1, double coeff2, double coeff3)
        {
            bool calculated = false;
            double[] xv = new double[4];
            double[] yv = new double[4];
            output = new DataPoints();

            for (int i = 0; i < 300; i++)
            {
                _Calc3rdBesselLowPass(ref xv, ref yv, input[0].Y, gain, coeff1, coeff2, coeff3);
            }
            int cnt = input.Count;
            for (int i = 0; i < cnt; i++)
            {
                output.AddXY(input[i].X, _Calc3rdBesselLowPass(ref xv, ref yv, input[i].Y, gain, coeff1, coeff2, coeff3));
            }
            return calculated;
        }

        private static double _Calc3rdBesselLowPass(ref double[] xv, ref double[] yv, double input, double gain, double coeff1, double coeff2, double coeff3)
        {
            xv[0] = xv[1];
            xv[1] = xv[2];
            xv[2] = xv[3];
            xv[3] = input / gain;
            yv[0] = yv[1];
            yv[1] = yv[2];
            yv[2] = yv[3];
            // y[n] = (x[n] + 3·x[n−1] + 3·x[n−2] + x[n−3]) / gain plus the three weighted earlier
            // outputs, oldest first.
            yv[3] = (xv[0] + xv[3]) + 3 * (xv[1] + xv[2]) + (coeff1 * yv[0]) + (coeff2 * yv[1]) + (coeff3 * yv[2]);
            return yv[3];
        }
    }
}
