/*
 * Computes a discrete Fourier transform of real samples. FastFourierTransform pads the input with
 * zeros to the length returned by GetClosestLengthOfSamples. For the radix-2 choice, it hands the
 * padded array to CooleyYukeyFFTRadix2, which fills an output array of the same length. Fewer than
 * four samples, or any caught failure, leads to a false return. Exceptions are logged through
 * DebugTools rather than thrown.
 */
using System;
using System.Numerics;

namespace WelmeTia.Utilities
{
    public static class SignalFilterTools
    {
        [FlagsAttribute]
        public enum RadixEnum : int
        {
            Radix2 = 2,
            Radix4 = 4,
            Radix8 = 8
        }

        /// <summary>
        /// Complex.Pow with this real base and a purely imaginary exponent yields the unit-circle
        /// factor e^(iθ) used throughout the transform.
        /// </summary>
        public static readonly double MATH_E = Math.Exp(1);
        public static readonly Complex MATH_E_C = new Complex(MATH_E, 0);
        public static readonly double MATH_PI = Math.PI;
        private const int MinimumNumberOfSamples = 4;

        public static bool FastFourierTransform(double[] timeSampleInputs, out Complex[] frequencyOutput, RadixEnum radix = RadixEnum.Radix2)
        {
            bool ret = false;
            frequencyOutput = null;

            //get the closet n of (numbOfSample = 2^n)

            var number = GetClosestLengthOfSamples(timeSampleInputs.Length, radix);

            // A length of -1 means there are too few samples; the output then stays null and false
            // is returned.
            if(number > -1)
            {
                frequencyOutput = new Complex[number];

                double[] temp = new double[number];
                Array.Clear(temp, 0, number);
                // The samples fill the start of temp and the rest stays zero, so five samples
                // become eight values with three trailing zeros.
                Array.Copy(timeSampleInputs, 0, temp, 0, timeSampleInputs.Length);

                switch(radix)
                {
                    case RadixEnum.Radix2:
                        ret = CooleyYukeyFFTRadix2(ref temp, ref frequencyOutput);
                        break;

                    case RadixEnum.Radix4: break;

                    case RadixEnum.Radix8: break;
                }
            }

            return ret;
        }


        /// <param name="timeSampleInput">should be in the length of the power of 2</param>
        private static bool CooleyYukeyFFTRadix2(ref double[] timeSampleInput, ref Complex[] frequencyOutput)
        {
            bool ret = false;

            try
            {
                // Splits the length-N transform into transforms of the even- and odd-indexed
                // samples. Each half is summed directly over N/2 terms. The halves are then
                // combined as X[k] = E + W·O and X[k+N/2] = E − W·O, with W = e^(−2πik/N), so the
                // loop over k fills every output index. The cost grows with N squared.
                var pii_per_n = -2 * MATH_PI / timeSampleInput.Length;

                Complex pii_per_NC, OmegaTmpPow_C;

                Complex iC_times_Pi_per_N_times_ic = Complex.Zero;
                Complex iC_times_2Pi_per_N_times_ic_divided_by_2 = Complex.Zero;

                Complex Summation_EvenPlusOMEGAxOdd = Complex.Zero;
                Complex Summation_EvenMinusOMEGAxOdd = Complex.Zero;

                Complex Odd_ByTimeSample = Complex.Zero;
                Complex Even_ByTimeSample = Complex.Zero;

                int halfLengthOfTimeSampleInput = timeSampleInput.Length / 2;

                for(var k = 0; k < halfLengthOfTimeSampleInput; k++)
                {
                    //Clear them every time
                    Even_ByTimeSample = Odd_ByTimeSample = Complex.Zero;

                    //Set the complex i * 2Pifk / N --> IkC2piN
                    iC_times_Pi_per_N_times_ic = new Complex(0, pii_per_n * k);

                    //Calculate Pow(Math.E, iC_times_2Pi_per_N_times_ic)
                    pii_per_NC = Complex.Pow(MATH_E_C, iC_times_Pi_per_N_times_ic);

                    int n = 0;

                    for(n = 0; n < halfLengthOfTimeSampleInput; n++)
                    {
                        //e -i 2pi/(N/2) kn  for 0 < k and n < N/2
                        iC_times_2Pi_per_N_times_ic_divided_by_2 = new Complex(0, (iC_times_Pi_per_N_times_ic.Imaginary * 2) * n);

                        OmegaTmpPow_C = Complex.Pow(MATH_E_C, iC_times_2Pi_per_N_times_ic_divided_by_2);


                        Even_ByTimeSample += timeSampleInput[n * 2] * OmegaTmpPow_C; //even add
                        Odd_ByTimeSample  += timeSampleInput[n * 2 + 1] * OmegaTmpPow_C; //odd add
                    }

                    Summation_EvenPlusOMEGAxOdd = Even_ByTimeSample + pii_per_NC * Odd_ByTimeSample;
                    Summation_EvenMinusOMEGAxOdd = Even_ByTimeSample - pii_per_NC * Odd_ByTimeSample;

                    //stored in frequencyOutput
                    frequencyOutput[k] = Summation_EvenPlusOMEGAxOdd;
                    // For N = 8, k runs from 0 to 3 and writes indices 0–3 and 4–7.
                    frequencyOutput[k + halfLengthOfTimeSampleInput] = Summation_EvenMinusOMEGAxOdd;
                }

                ret = true;
            }
            catch(System.Exception ex)
            {
                DebugTools.HandleException(ex);
            }

            return ret;
        }

        public static int GetClosestLengthOfSamples(int originalNumberOfSample, RadixEnum radix)
        {
            try
            {
                // The result is radix raised to floor(log(n)) + 1. With radix 2, 5 samples give
                // floor(2.32) + 1 = 3, so the length is 8; 12 samples give 16. If Convert.ToInt32
                // overflows, the exception is caught and -1 is returned.
                if(originalNumberOfSample >= MinimumNumberOfSamples) //4 or more, it is heavy to operate, smaller than 4, assume we don't have enough point for fft
                    return Convert.ToInt32(Math.Floor(Math.Pow((int)radix, Math.Floor(Math.Log(originalNumberOfSample, (int)radix)) + 1)));
            }
            catch(System.Exception ex)
            {
                DebugTools.HandleException(ex);
            }

            return -1;
        }
    }
}
