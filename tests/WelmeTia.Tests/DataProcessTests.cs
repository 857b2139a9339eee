/*
 * Exercises WelmeTia's DataPoints and its processing helpers on synthetic data. The tests cover
 * the per-bucket overview, the three peak detectors that take preset windows (ExtremumNew, Fixed,
 * FiniteDifference), and the smoothing, remapping and slope filters. They also cover finite
 * differences, least-squares statistics and the raw file round trip. Curve builds the shared test
 * shape, a Gaussian of height 1 over a flat baseline, so peak positions and baselines are known
 * exactly. Each test builds its own data, so no state passes between them.
 */
using System.IO;
using WelmeTia.Data.DataProcess;
using WelmeTia.Data.DataProcess.Filters;
using WelmeTia.Data.DataProcess.Peak;
using WelmeTia.Utilities;
using Xunit;

namespace WelmeTia.Tests;

public class DataProcessTests
{
    /// <summary>200 points on a flat baseline with one Gaussian peak of height 1.</summary>
    private static DataPoints Curve(int peakAt, double baseline = 0.01)
    {
        var curve = new DataPoints();
        for (var i = 0; i < 200; i++) curve.AddXY(i, baseline + Math.Exp(-Math.Pow((i - peakAt) / 4.0, 2)));
        return curve;
    }

    [Fact]
    public void TheOverviewKeepsTheMinimumAndMaximumOfEachBucketInXOrder()
    {
        // One overview level with buckets of 10 points; 10 values followed by 10 NaN fill two
        // buckets.
        var curve = new DataPoints(new[] { 10 });
        foreach (var y in new[] { 5.0, 9, 1, 3, 2, 2, 2, 2, 2, 2 }) curve.AddXY(curve.Count, y);
        for (var i = 0; i < 10; i++) curve.AddXY(curve.Count, double.NaN);

        var overview = curve.MiniatureDataPointsList[0];
        // The first bucket's maximum, 9, sits at X 1 and its minimum, 1, at X 2, so they come out
        // as 9 then 1.
        Assert.Equal(new double[] { 9, 1 }, overview.Take(2).Select(p => p.Y));
        Assert.Equal(4, overview.Count);
        // A bucket holding only NaN yields two NaN points, for 4 in all.
        Assert.All(overview.Skip(2), p => Assert.True(double.IsNaN(p.Y)));
    }

    [Fact]
    public void ExtremumFindsThePeakAndItsEdges()
    {
        var curve = Curve(100);

        // A single window from 20 to 180, labelled Hg.
        curve.ExtremumNew(new[] { new PresetPeakAreaPosition(20, 180, "Hg") }, new ParametersDetectPeak(), out var peaks, out _);

        var peak = Assert.Single(peaks);
        Assert.Equal(100, peak.PeakPosition);
        Assert.InRange(peak.BeginningPos, 20, 90);
        Assert.InRange(peak.EndingPos, 110, 180);
        // The found peak is also stored on the curve, as the same object.
        Assert.Same(peak, Assert.Single(curve.Peaks));
    }

    [Fact]
    public void FixedJudgesEachWholeWindowAndUsesTheCommonBaseline()
    {
        var curve = Curve(130, 0.5);
        var parameters = new ParametersDetectPeak { ParametersStandardBaseline = new ParametersStandardBaseline() };

        // Only the window holding the Gaussian is expected to yield a peak, and every baseline is
        // expected to equal the flat 0.5.
        curve.Fixed(new[] { new PresetPeakAreaPosition(40, 99, "flat"), new PresetPeakAreaPosition(110, 169, "peak") }, parameters, out var peaks, out var baselines);

        Assert.Equal(130, Assert.Single(peaks).PeakPosition);
        Assert.All(baselines, b => Assert.Equal(0.5, b, 9));
    }

    [Fact]
    public void FiltersSmoothAStep()
    {
        var step = new DataPoints();
        // Steps from 0 to 4 at index 200.
        for (var i = 0; i < 400; i++) step.AddXY(i, i < 200 ? 0 : 4);

        Assert.True(MovingAverageFilter.CalcSimpleMovingAverage(step, out var average, 2));
        Assert.True(ButterworthFilter.Calc2rd(step, out var butterworth));
        Assert.True(BesselFilter.Calc2rd(step, out var bessel));
        Assert.True(RemapValuesFilter.RemapValues(step, out var remapped, 1, 2));

        // A two-point average gives 0 at 199, (0 + 4) / 2 = 2 at 200 and 4 at 201.
        Assert.Equal(new double[] { 0, 2, 4 }, average.Points.Skip(199).Take(3).Select(p => p.Y));
        foreach (var filtered in new[] { butterworth, bessel })
        {
            // Both recursive filters stay at 0 before the step, have only partly risen two points
            // after it, and settle at 4 by the end.
            Assert.Equal(0, filtered[199].Y, 6);
            Assert.InRange(filtered[201].Y, 0.001, 2);
            Assert.Equal(4, filtered[399].Y, 3);
        }
        // Remapping to 1..2 sends the minimum 0 to 1 and the maximum 4 to 2.
        Assert.Equal((1, 2), (remapped[0].Y, remapped[399].Y));
    }

    [Fact]
    public void TheHilbertTransformerFiltersEveryReading()
    {
        var sine = new DataPoints();
        for (var i = 0; i < 500; i++) sine.AddXY(i, Math.Sin(i / 10.0));

        new FiltersForDataPoints().HilbertTransformer(sine, out var filtered);

        Assert.Equal(500, filtered.Count);
        // The output keeps the input's count and X values.
        Assert.Equal(499, filtered[499].X);
    }

    [Fact]
    public void HigherOrderFiniteDifferencesFromAStartIndexDifferenceTheLevelBelow()
    {
        // Order 2 from index 1 to 7: the slice 0,1,2,3,2,1,0 has first differences 1,1,1,-1,-1,-1
        // and second differences 0,0,-2,0,0, placed after two NaN. The min and max, 0 and 3, come
        // from the slice, leaving out the 5 at index 0.
        UtilitiesForDataPoints.HighOrderFiniteDifference(new double[] { 5, 0, 1, 2, 3, 2, 1, 0 }, 2, 1, 7, out var min, out var max, out var secondOrder);

        Assert.Equal(new double[] { double.NaN, double.NaN, 0, 0, -2, 0, 0 }, secondOrder);
        Assert.Equal((0, 3), (min, max));
    }

    [Fact]
    public void FiniteDifferenceTakesAPeaksEdgesFromItsOwnWindowOnly()
    {
        // Two peaks, then a drift from 175 on: the first window holds no rise after its peak.
        var curve = new DataPoints();
        for (var i = 0; i < 200; i++)
            curve.AddXY(i, 0.01 + Math.Exp(-Math.Pow((i - 60) / 4.0, 2)) + Math.Exp(-Math.Pow((i - 140) / 4.0, 2)) + Math.Max(0, i - 175) * 0.001);

        // Only window B is expected to report a peak, at 140, with both edges inside that window.
        curve.FiniteDifference(new[] { new PresetPeakAreaPosition(30, 100, "A"), new PresetPeakAreaPosition(110, 190, "B") }, new ParametersDetectPeak(), 2, out var peaks, out _);

        var peak = Assert.Single(peaks);
        Assert.Equal(140, peak.PeakPosition);
        Assert.InRange(peak.BeginningPos, 110, 139);
        Assert.InRange(peak.EndingPos, 161, 190);
    }

    [Fact]
    public void SlopeFiltersFlattenALinearDrift()
    {
        var ramp = new DataPoints();
        for (var i = 0; i < 100; i++) ramp.AddXY(i, 0.01 * i);

        Assert.True(AdjustSlopeFilter.Calc(ramp, out var adjusted));
        Assert.True(BalanceReadingsFilter.CalcBalanceReadings(ramp, out var balanced));

        // Every point of both results is expected to land on 0.5.
        Assert.All(adjusted.Points.Concat(balanced.Points), p => Assert.Equal(0.5, p.Y, 9));
    }

    [Fact]
    public void StatisticsFitALineAndMeasureTheSpread()
    {
        var points = new DataPoints();
        points.AddXY(1, 3); points.AddXY(2, 5); points.AddXY(3, 7);

        // The three points lie on y = 1 + 2x.
        Assert.True(MathTools.LinearLeastSquares(points, out var intercept, out var slope));
        Assert.Equal((1, 2), (Math.Round(intercept, 9), Math.Round(slope, 9)));
        // sqrt(2/3) is the squared spread about the mean 2 divided by n, not by n - 1, then
        // rooted.
        Assert.Equal(Math.Sqrt(2.0 / 3), MathTools.StandardDeviation(new double[] { 1, 2, 3 }), 9);
        // The value 1 counts toward both limits, so the counts 1 and 4 overlap rather than split
        // the values.
        Assert.True(MathTools.GetNumberOfPointsInTheRanges(new double[] { 1, 2, 3, 10 }, new double[] { 1, 10 }, out var counts));
        Assert.Equal(new[] { 1, 4 }, counts);
    }

    [Fact]
    public void ARawFileLoadsScaledWithItsMovingAverageAndSavesBackTheSameNumbers()
    {
        var file = Path.GetTempFileName();
        // Five lines: two numbers, a non-number, an empty line and 9000.
        File.WriteAllText(file, "2500\nbad\n1500\n\n9000\n");
        DataPoints raw = null!;
        string info = "";

        // raw starts as null and is filled through ref; the moving-average window is 2.
        Assert.True(UtilitiesForDataPoints.LoadRawDataFromFile(file, ref raw, ref info, out var average, new DateTime(2020, 1, 1), null, 2));
        File.Delete(file);

        // Values come back divided by 1000, and only 2500 and 1500 are expected as points.
        Assert.Equal(new[] { 2.5, 1.5 }, raw.Points.Select(p => p.Y));
        // The second point sits 100 ms after the start time, stored as an OLE date.
        Assert.Equal(new DateTime(2020, 1, 1, 0, 0, 0, 100), DateTime.FromOADate(raw[1].X));
        // (2.5 + 1.5) / 2 = 2.0.
        Assert.Equal(2.0, average[1].Y, 9);
        // Saving multiplies back by 1000 and writes one line per point.
        Assert.Equal($"2500{Environment.NewLine}1500{Environment.NewLine}", UtilitiesForDataPoints.GetSaveStringToRAWFile(raw));
    }
}
