/*
 * Drives a PMTChart hosted in a real form to check paging of live and loaded readings, scroll-bar
 * paging, peak analysis, strip lines for preset windows, dragging peak ends, zooming, image
 * export, moving averages, smoothing and markers. Each test gets its own form and chart, which are
 * disposed after it. Most tests call form.Show first; one loads a file before showing, to check
 * the data is kept until then. Chart and Series reach the inner Chart control. Scrolled and Mouse
 * raise the protected scroll and mouse handlers by reflection, at positions taken from chart
 * points, so the tests go through the handlers a user's input reaches.
 */
using System.IO;
using System.Reflection;
using System.Windows.Forms.DataVisualization.Charting;
using WelmeTia.Data.DataProcess;
using WelmeTia.Data.DataProcess.Peak;
using WelmeTia.MSChart;
using Xunit;
using static WelmeTia.ChartsDefinitions.ForInstrumentsTester;

namespace WelmeTiaMSChart.Tests;

public class PMTChartTests : IDisposable
{
    private readonly Form form = new Form { Width = 900, Height = 500 };
    private readonly PMTChart pmt = new PMTChart { Dock = DockStyle.Fill };
    /// <summary>
    /// Single() requires the PMTChart to hold exactly one Chart. Series returns the live points of
    /// a named series, so assertions see what is drawn.
    /// </summary>
    private Chart Chart => pmt.Controls.OfType<Chart>().Single();
    private DataPointCollection Series(string name) => Chart.Series[name].Points;

    public PMTChartTests() => form.Controls.Add(pmt);

    public void Dispose() => form.Dispose();

    /// <summary>
    /// X is the sample index, so the x-values run from 0 to count-1.
    /// </summary>
    private static DataPoints Curve(int count, Func<int, double> y)
    {
        var points = new DataPoints();
        for (var i = 0; i < count; i++) points.AddXY(i, y(i));
        return points;
    }

    /// <summary>
    /// 200 samples over a 0.1 baseline, peaking at 1.1 at index 100 with sigma 20 samples. The FWHM
    /// check below reads that sigma as 2 s.
    /// </summary>
    private static DataPoints Gaussian() => Curve(200, i => 0.1 + Math.Exp(-Math.Pow((i - 100) / 20.0, 2) / 2));

    [Fact]
    public void LivePointsArePagedByPageSizeAndPagedBackFromTheirStartTime()
    {
        form.Show();
        var start = new DateTime(2020, 1, 1);
        double max = 0, min = 0;
        // 2500 readings 0.1 s apart, 250 s in all, with values cycling from 0.50 to 0.59. max and
        // min are carried through every call by ref.
        for (var i = 0; i < 2500; i++)
            pmt.AddReadingsXY(start, start.AddSeconds(i / 10.0).ToOADate(), 0.5 + i % 10 * 0.01, 5, ref max, ref min);

        // The live view must sit on page 2 with its axis starting 130 s after start.
        // PagingChart(0) must go back to the first reading's time.
        Assert.Equal(2, pmt.CurrentPageNumber);
        Assert.Equal(start.AddSeconds(130).ToOADate(), Chart.ChartAreas[0].AxisX.Minimum, 6);
        pmt.PagingChart(0);
        Assert.Equal(start.ToOADate(), Chart.ChartAreas[0].AxisX.Minimum, 6);
    }

    [Fact]
    public void RawFileLoadedBeforeTheControlIsShownIsKeptAndPaged()
    {
        // The file is loaded before form.Show and deleted right after showing, so the points must
        // already be held in memory by then.
        var path = Path.GetTempFileName();
        File.WriteAllText(path, UtilitiesForDataPoints.GetSaveStringToRAWFile(Curve(3000, i => 0.2 + i % 100 * 0.001)));
        pmt.AddHistoricalDataFromFile(8, path, out _, out _);
        form.Show();
        File.Delete(path);

        Assert.Equal(3000, pmt.ReadingCurvePoints.Count);
        // Index 99 is 0.2 + 99 × 0.001 = 0.299.
        Assert.Equal(0.299, pmt.ReadingCurvePoints[99].Y, 9);
        pmt.PagingChart(1);
        // Page 1 shows 1200 points starting 120 s after DefaultChartStartTime.
        Assert.Equal(1200, Series("Readings").Count);
        Assert.Equal(DefaultChartStartTime.AddSeconds(120).ToOADate(), Series("Readings")[0].XValue, 6);
    }

    /// <summary>
    /// Raises the scroll bar's events as a click or a drag does: Windows reports each event's old
    /// value, Mono -1 on every event.
    /// </summary>
    private double Scrolled(bool mono, params (ScrollEventType type, int value)[] events)
    {
        var bar = pmt.Controls.OfType<HScrollBar>().Single();
        foreach (var (type, value) in events)
        {
            // Under Mono the old value is -1, so the chart cannot take the page from it. bar.Value
            // is then set to the new value, so the next Windows-style event reports the right old
            // value.
            var e = new ScrollEventArgs(type, mono ? -1 : bar.Value, value);
            typeof(ScrollBar).GetMethod("OnScroll", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(bar, new object[] { e });
            bar.Value = e.NewValue;
        }
        // The first shown reading's x identifies the page on display.
        return Series("Readings")[0].XValue;
    }

    [Fact]
    public void ScrollBarClickOrDragShowsItsPageUnderWindowsAndMonoEvents()
    {
        form.Show();
        var path = Path.GetTempFileName();
        // 6000 flat samples make several 1200-point pages to scroll through.
        File.WriteAllText(path, UtilitiesForDataPoints.GetSaveStringToRAWFile(Curve(6000, i => 0.2)));
        pmt.AddHistoricalDataFromFile(8, path, out _, out _);
        File.Delete(path);

        var shown = new[]
        {
            Scrolled(false, (ScrollEventType.SmallIncrement, 1), (ScrollEventType.EndScroll, 1)),
            Scrolled(false, (ScrollEventType.ThumbTrack, 2), (ScrollEventType.ThumbTrack, 3), (ScrollEventType.ThumbPosition, 3), (ScrollEventType.EndScroll, 3)),
            Scrolled(true, (ScrollEventType.SmallDecrement, 2), (ScrollEventType.EndScroll, 2)),
            Scrolled(true, (ScrollEventType.ThumbTrack, 1), (ScrollEventType.ThumbTrack, 0), (ScrollEventType.ThumbPosition, 0), (ScrollEventType.EndScroll, 0)),
        };
        // The bar value carries over between calls. Pages 1, 3, 2 and 0 start at 120, 360, 240 and
        // 0 s. Each sequence of events must end on the page named by its last value, whether old
        // values are reported or given as -1.
        Assert.Equal(new[] { 120, 360, 240, 0 }.Select(s => DefaultChartStartTime.AddSeconds(s).ToOADate()), shown);
    }

    [Fact]
    public void CurveAnalysisMeasuresAGaussianPeak()
    {
        form.Show();
        pmt.AddHistoricalDataFromDataPoints(8, Gaussian());
        Assert.True(pmt.CurveAnalysis(out _));
        var result = pmt.CalcResults;
        // Height 1.0 above the 0.1 baseline, and FWHM 2.355 × sigma with sigma read as 2 s.
        // Baseline noise is expected to equal the flat 0.1 level.
        Assert.Equal(1.0, result._PeakHeight, 2);
        Assert.Equal(2.355 * 2, result._FWHM, 0.2);
        Assert.Equal(0.1, result._BaselineNoise, 3);
    }

    [Fact]
    public void FrontBaselineSkipsNaNSamples()
    {
        form.Show();
        // Index 0 is NaN, 1 to 10 are 0, and 11 to 70 are 1. A NaN in the arithmetic would make
        // the result NaN instead of 0.5.
        pmt.AddHistoricalDataFromDataPoints(8, Curve(71, i => i == 0 ? double.NaN : i < 11 ? 0 : 1));
        pmt.CurveAnalysis(out _);
        Assert.Equal(0.5, pmt.CalcResults._BaselineNoise, 9);
    }

    [Fact]
    public void PresetWindowsOfEachSegmentBecomeStripLines()
    {
        form.Show();
        // Segment 0's window is samples 100 to 199 and segment 1's is 50 to 149. The two 200-point
        // curves join into 400 readings, so segment 1's window starts at sample 200 + 50, checked
        // as 25 s at 10 samples per second.
        var positions = new List<List<PresetPeakAreaPosition>>
            { new() { new(100, 199, "Hg0") }, new() { new(50, 149, "MeHg") } };
        var styles = new List<List<StripLineOfCurveStyle>> { new() { new() }, new() { new() } };
        pmt.AddMultiHistoricalDataFromDataPoints(new() { Gaussian(), Gaussian() }, positions, styles, autoChoosePageSize: false);
        // Lets queued window messages run before the strip lines are read.
        Application.DoEvents();

        var strips = pmt.GetStripLines_FromAxisX();
        Assert.Equal(2, strips.Count);
        Assert.Equal("MeHg", strips[1].Text);
        Assert.Equal((200 + 50) / 10.0, strips[1].IntervalOffset, 9);
        Assert.Equal(400, Series("Readings").Count);
    }

    [Fact]
    public void DraggingAPeakEndOnALaterPageMovesItAndRaisesTheEvent()
    {
        form.Show();
        // With ten-second pages, page 1 holds samples 100 to 199, so chart index i there is sample
        // 100 + i.
        pmt.ChartPageSize = ChartPageSizeEnum.TenSeconds;
        var points = Curve(250, i => 1.0);
        points.Peaks.Add(new SamplePeak { BeginningPosCustomized = 130, EndingPosCustomized = 180 });
        points.RetentionPeakAreas.Add(new PresetPeakAreaPosition(110, 200, "Hg0"));
        pmt.AddHistoricalDataFromDataPoints(8, points);
        pmt.PagingChart(1);
        SamplePeak moved = null;
        pmt.CustomizedPeakChanged += (s, e) => moved = e.ChangedSamplePeak;

        // Hover on the peak start at chart index 30 (sample 130), press, drag to index 20, and
        // release: the start must become sample 120.
        Mouse("OnMouseMove", 30);
        Mouse("OnMouseDown", 30);
        Mouse("OnMouseMove", 20);
        Mouse("OnMouseUp", 20);

        Assert.Equal(120, moved?.BeginningPosCustomized);
        // Chart index 80, sample 180, is the peak end and must be marked with a cross.
        Assert.Equal(MarkerStyle.Cross, Series("Readings")[80].MarkerStyle);

        // The baseline drawn after the first drag ends on the peak ends: the other end is still
        // grabbed on the readings.
        Mouse("OnMouseMove", 80);
        Mouse("OnMouseDown", 80);
        Mouse("OnMouseMove", 90);
        Mouse("OnMouseUp", 90);
        // Dragging the end from index 80 to 90 must set it to sample 190 while the start stays at
        // 120.
        Assert.Equal((120, 190), (moved?.BeginningPosCustomized, moved?.EndingPosCustomized));
    }

    /// <summary>
    /// Converts a reading's x and y into pixel coordinates of the first chart area, so mouse events
    /// land on that point.
    /// </summary>
    private Point Pixel(int chartPointIndex)
    {
        var point = Series("Readings")[chartPointIndex];
        var area = Chart.ChartAreas[0];
        return new Point((int)area.AxisX.ValueToPixelPosition(point.XValue), (int)area.AxisY.ValueToPixelPosition(point.YValues[0]));
    }

    /// <summary>
    /// Calls Control's protected handler on the inner Chart with a single left-button event at that
    /// point.
    /// </summary>
    private void Mouse(string handler, int chartPointIndex)
    {
        var at = Pixel(chartPointIndex);
        typeof(Control).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(Chart, new object[] { new MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0) });
    }

    [Fact]
    public void ZoomingByMouseRescalesTheYAxisToTheView()
    {
        form.Show();
        pmt.AddHistoricalDataFromDataPoints(8, Gaussian());
        // A drag from chart index 20 to 80 with zoom on must zoom the Y axis and move its minimum
        // to the view's minimum.
        pmt.EnableZoom();
        Mouse("OnMouseDown", 20);
        Mouse("OnMouseMove", 80);
        Mouse("OnMouseUp", 80);
        var axisY = Chart.ChartAreas[0].AxisY;
        Assert.True(axisY.ScaleView.IsZoomed);
        Assert.Equal(axisY.ScaleView.ViewMinimum, axisY.Minimum, 6);
    }

    [Fact]
    public void ChartImageIsExportedAtPrintingSizeWithTheCurve()
    {
        form.Show();
        pmt.AddHistoricalDataFromDataPoints(8, Gaussian());
        // The image must have the printing size, not the size of the 900×500 form, and at least
        // one pixel must be in the readings colour.
        using var image = (Bitmap)pmt.ChartImage;
        Assert.Equal(new Size(PMTChart.WidthForPrinting, PMTChart.HeightForPrinting), image.Size);
        var readings = TheReadingsCurveColor.ToArgb();
        Assert.Contains(Enumerable.Range(0, image.Width * image.Height),
            i => image.GetPixel(i % image.Width, i / image.Width).ToArgb() == readings);
    }

    [Fact]
    public void OfflineMovingAverageStillPagesWithOverviewLevels()
    {
        form.Show();
        // 7000 samples on ten-minute pages, averaged over 5 and then paged to 0. The
        // moving-average series must still hold points.
        pmt.ChartPageSize = ChartPageSizeEnum.TenMinutes;
        pmt.AddHistoricalDataFromDataPoints(8, Curve(7000, i => i % 50 * 0.01));
        pmt.CalcOfflineSimpleMovingAverage(5);
        pmt.PagingChart(0);
        Assert.NotEmpty(Series(ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]).Cast<object>());
    }

    [Fact]
    public void ExponentialSmoothingFollowsItsSmoothedValue()
    {
        var path = Path.GetTempFileName();
        // With factor 0.5, the readings 0, 1000, 1000 smooth to 0, 500 and 750. That matches the
        // 0.75 expected at index 2, at a scale of one thousandth.
        File.WriteAllText(path, "0\n1000\n1000\n");
        var args = new object[] { path, null, null,
            new ParametersSmoothing { SmoothingMethod = SmoothingMethod.ExponentialMovingAverage, FactorOfEMA = 0.5 } };
        // The private loader is called by reflection. Its DataPoints result is written back into
        // args[2], where the assert reads it.
        typeof(PMTChart).GetMethod("LoadHistoricalDataFromFileToDataPoints", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(pmt, args);
        File.Delete(path);
        Assert.Equal(0.75, ((DataPoints)args[2])[2].Y, 9);
    }

    [Fact]
    public void AddAMarkerUsesItsStyleColourAndSize()
    {
        form.Show();
        pmt.AddHistoricalDataFromDataPoints(8, Gaussian());
        // The marker goes on chart point 5 of the readings series.
        pmt.AddAMarker(5, MarkerStyle.Square, Color.Green, 7);
        var point = Series("Readings")[5];
        Assert.Equal((MarkerStyle.Square, Color.Green, 7), (point.MarkerStyle, point.MarkerColor, point.MarkerSize));
    }
}
