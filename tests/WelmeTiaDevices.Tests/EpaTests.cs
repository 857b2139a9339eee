/*
 * Checks the EPA 1631 calculations and the QC sigma-band counts on small inputs whose results can
 * be worked by hand.
 */
using System.Collections.Generic;
using WelmeTia.Devices.EPA_Methods;
using Xunit;

namespace WelmeTiaDevices.Tests
{
    public class EpaTests
    {
        [Fact]
        public void Epa1631CalculationsOnWorkedNumbers()
        {
            var factors = new List<double> { Utilities_EPA1631.CalibrationFactor(1050, 50, 10), 110, 90 };
            Assert.Equal(100, factors[0]);
            // The mean of 100, 110 and 90 is 100, so the RSD in percent equals the SD.
            var mean = Utilities_EPA1631.MeanCalibrationFactors(factors);
            Assert.Equal(100, mean);
            // Population SD: sqrt(200 / 3).
            Assert.Equal(8.164966, Utilities_EPA1631.RSDofCalibarationFactors(Utilities_EPA1631.SDofCalibrationFactors(factors), mean), 6);
            Assert.Equal(2.5, Utilities_EPA1631.ConcFlowInjection(550, 50, mean, 10, 20));
            Assert.Equal(5, Utilities_EPA1631.ConcBubbler(1050, 50, mean, 2));
            Assert.Equal(100, Utilities_EPA1631.RecoveryPercentOfMSMSD(5, 15, 10));
            // RPD of 9 and 11 is their difference 2 over their mean 10, in percent: 20.
            Assert.Equal(20, Utilities_EPA1631.RPD(9, 11), 9);
            // An empty list gives a mean of 0.
            Assert.Equal(0, Utilities_EPA1631.MeanCalibrationFactors(new List<double>()));
        }

        [Fact]
        public void QcCountsPointsInsideEachSigmaBand()
        {
            // The mean is 10.8: the four 10s lie within one SD and 14 only within two, so the
            // counts are 4 and 5 out of 5.
            Assert.True(QC.SigmaValues(new List<double> { 10, 10, 10, 10, 14 }, 2, out var counts, out var fractions));
            Assert.Equal(new List<int> { 4, 5 }, counts);
            Assert.Equal(new List<double> { 0.8, 1.0 }, fractions);
            // A single value is rejected.
            Assert.False(QC.SigmaValues(new List<double> { 10 }, 2, out _, out _));
        }
    }
}
