/*
 * Compares doubles using an absolute tolerance, 1e-6 by default; the sign of the tolerance is
 * ignored.
 */
using System;

namespace WelmeTia.Utilities
{
    public static class NumericTools
    {
        public const double DoubleCompareDifference = 1e-6;

        public static bool DblEqual(double num1, double num2, double difference = DoubleCompareDifference)
        {
            // The difference must be strictly below the tolerance: 1.0 and 1.0000005 are equal,
            // while differences at or above 1e-6 are not.
            if(Math.Abs(num1 - num2) < Math.Abs(difference)) return true;
            return false;
        }

        public static bool DblLower(double num1, double num2, double difference = DoubleCompareDifference)
        {
            // True only when num2 exceeds num1 by more than the tolerance.
            if(num2 - num1 > Math.Abs(difference)) return true;
            return false;
        }

        public static bool DblEqualOrLower(double num1, double num2, double difference = DoubleCompareDifference)
        {
            return DblEqual(num1, num2, difference) || DblLower(num1, num2, difference);
        }
    }
}
