/*
 * Shows instrument signal curves in a WinForms user control that pairs a Chart with a page scroll
 * bar, holding the full data of each curve in the Curves dictionary while the chart series hold
 * only one page. Live samples enter through AddXY, which moves to the UI thread, locks, and hands
 * them to AddXYToChart. AddXYToChart appends raw data, updates running statistics and the moving
 * average, then extends or rewrites the visible series. Historical data from text files or
 * DataPoints lists first reset everything with CleanDataPointsAndCharts and are then shown page by
 * page by _PagingChart, which sets ChartPointsOffset and RawPointsPerChartPoint so chart point
 * indices map back to raw indices. Mouse handlers use those mappings for tooltips, the crosshair
 * and dragging peak ends, which rewrites SamplePeak positions and redraws baselines. Init must
 * have filled Curves before data arrive; the Load handler calls it when Curves is still empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;
using System.ComponentModel;
using System.Data;
using System.Runtime.CompilerServices;
using System.Threading;
using WelmeTia.Utilities;
using WelmeTia.ChartsDefinitions;
using WelmeTia.Data.DataProcess;
using WelmeTia.Data.DataProcess.Filters;
using WelmeTia.Data.DataProcess.Peak;
using static WelmeTia.ChartsDefinitions.ForInstrumentsTester;
using DataPoint = WelmeTia.Data.DataProcess.DataPoint;
using ChartDataPoint = System.Windows.Forms.DataVisualization.Charting.DataPoint;

namespace WelmeTia.MSChart
{
    /// <summary>
    /// The series show one page, either raw points or one reduced level of a DataPoints object,
    /// while Curves keeps every point; ToChartPointIndex and ToRawPointIndex convert between the
    /// two index spaces for the page currently bound.
    /// </summary>
    public class PMTChart : UserControl
    {
        #region Chart display items

        /// <summary>
        /// Designer container, disposed in Dispose when it is not null.
        /// </summary>
        private IContainer components;
        private Chart chart1;
        private HScrollBar hScrollBarChartX;

        /// <summary>
        /// Size in pixels that ChartImage gives the chart while drawing it to a bitmap; the
        /// on-screen size is put back afterwards.
        /// </summary>
        public const int WidthForPrinting = 773;
        public const int HeightForPrinting = 532;
        /// <summary>
        /// Fallback for MinimumYRange, used at start and whenever SetMinimumYRange receives a
        /// negative value.
        /// </summary>
        public const double Default_YMinRange = 0.002;

        /// <summary>
        /// Both prefixes hold the same text, so standard and interpolated baselines get names of
        /// the same form, and ClearAllBaselines removes any series whose name contains that text.
        /// </summary>
        private const string StandardBaselineNamePrefix = "INT. Baseline";
        private const string BaselineInterpolationPrefix = "INT. Baseline";

        /// <summary>
        /// Smallest and largest readings on the visible page; AutoSetChartYScale pads them into the
        /// Y axis range. AddXYToChart refreshes them every tenth live point, _PagingChart on each
        /// page change, and AutoSetChartYScale(min, max) on request.
        /// </summary>
        private double CurrentPageMaxValue;
        private double CurrentPageMinValue;

        private bool _isAutoBalanced;
        /// <summary>
        /// Stored by Init and passed back to Init by the Load handler; no other code reads it.
        /// </summary>
        private bool _calcSD;

        /// <summary>
        /// Read by ChartPointCheck; when false, hovering still moves the crosshair but no X/Y text
        /// is shown.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowHitTestHintToolTip { get; set; } = true;

        /// <summary>
        /// Handed to every DataPoints created here so it builds reduced copies. The arithmetic in
        /// AddXYToChart and _PagingChart treats one block of MiniatureLevels[k] raw points as two
        /// chart points, so level 60 shows 30 raw points per chart point.
        /// </summary>
        public int[] MiniatureLevelsDefinition { get; } = new[] { 10, 60, 360, 1800, 3600 };

        /// <summary>
        /// Upper bound on chart points per page, passed to the DataPoints methods that choose which
        /// reduced level to show.
        /// </summary>
        public int MaxShowDataPointsPerPage { get; } = 2000;

        #endregion

        #region Chart serie group

        /// <summary>
        /// Serves as two limits in AddXY: the wait in milliseconds for the add lock, and the least
        /// time in milliseconds between forced chart refreshes.
        /// </summary>
        private const int _differenceForRefresh = 1000;
        /// <summary>
        /// Enable flag per legend name. Init refills it from the initial-status table and
        /// CleanAllCharts reapplies it to the newly created series, so a hidden curve stays hidden
        /// across repaging.
        /// </summary>
        private readonly Dictionary<string, bool> _curveEnableStatus = new Dictionary<string, bool>();

        /// <summary>
        /// The integer value of this enum is the number of raw points on one page; every page,
        /// offset and window calculation casts it to int.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ChartPageSizeEnum ChartPageSize { get; set; } = ChartPageSizeEnum.TwoMinutes;

        /// <summary>
        /// Shown by ChartPointCheck beside the hovered point and hidden by HideChartToolTip before
        /// each new hit test.
        /// </summary>
        public ToolTip ChartToolTip { get; } = new ToolTip();

        /// <summary>
        /// Last value given to EnableZoom; Chart1MouseMove restores zoom and selection from it once
        /// a peak end drag has ended.
        /// </summary>
        private bool _currentEnableZoomStatus = false;

        /// <summary>
        /// Written at the end of CurveAnalysisThread together with _CurveAnalysisInfo and read back
        /// by CurveAnalysis for its return value and out text.
        /// </summary>
        private bool _CurveAnalysisResult = false;

        /// <summary>
        /// Only serves as a base time for measuring how wide a span of seconds is in OLE Automation
        /// date units.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public DateTime dtTemp { get; set; } = DateTime.Now;

        /// <summary>
        /// When true, AddXYToChart keeps the X window on the newest points and appends to the
        /// series; ChartPointCheck and SafeAddPeakEndMarkers do nothing. Paging to an earlier page
        /// clears it, and CleanAllCharts and live paging set it.
        /// </summary>
        private bool IsChartShowingLiveData { get; set; } = true;

        private bool _isAutoSetChartYScale = true;

        /// <summary>
        /// Set by HandleMouseDown when a peak end is grabbed and cleared by HandleMouseUp; while
        /// set, mouse moves drag the peak end instead of zooming or selecting.
        /// </summary>
        private bool IsDraggingPoint = false;

        /// <summary>
        /// Applied by SetChartYScale only while IsUsingMinimumURange is true.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double MinimumYRange { get; private set; } = Default_YMinRange;

        /// <summary>
        /// Last scroll bar old value that HScrollBarChartX_Scroll has handled. It starts at -1,
        /// CleanScrollBar sets it to 0, and _PagingChart sets it to the current page so the scroll
        /// handler does not page the same value twice.
        /// </summary>
        protected int PreviousHScrollOldValue { get; set; } = -1;

        /// <summary>
        /// Serialises AddXYToChart calls made through AddXY so that a data point is never added
        /// while another is being added.
        /// </summary>
        private readonly object _AddXyLockObj = new object();
        private string _CurveAnalysisInfo = string.Empty;

        /// <summary>
        /// Custom DateTime format used for X axis labels and for the X text of the hover tooltip.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string DefaultChartDateTimeFormat { get; set; } = "'M'MDd HH:mm:ss.f";

        /// <summary>
        /// Hold the Y scale last written to the axis after rounding in SetChartYScale; AddXYToChart
        /// hands them back through its ref parameters.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double ChartYMaximum { get; set; } = DefaultChartYMaximum;
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double ChartYInterval { get; set; } = DefaultChartYInterval;
        /// <summary>
        /// Together these give MinimumOfYScaleRange, the grid step of the Y scale: 4 digits and
        /// factor 1 give 0.0001, while Init's default of 8 digits gives 1e-8.
        /// </summary>
        private int _ChartYScaleDigits = 4;
        private double _MinimumScaleFactor = 1;
        private double MinimumOfYScaleRange => 1 / Math.Pow(10, _ChartYScaleDigits) * _MinimumScaleFactor;
        /// <summary>
        /// Time of raw point 0; raw point i sits at ChartStartTime plus i divided by the
        /// points-per-second constant, in seconds. Live adds take it from the caller, loaders set
        /// it to DefaultChartStartTime.
        /// </summary>
        private DateTime ChartStartTime = DefaultChartStartTime;

        /// <summary>
        /// Full data of each curve keyed by legend name. CleanDataPoints empties it,
        /// InitCurvesDataPoints adds Readings, MovingAverage and Filtered, and
        /// GenerateBalancedReadings adds Balanced.
        /// </summary>
        private readonly Dictionary<string, DataPoints> Curves = new Dictionary<string, DataPoints>();
        /// <summary>
        /// Window of recent inputs for CalcLiveSimpleMovingAverage, shared by live adds, offline
        /// recalculation and file loading; each caller clears it by passing isANewCalc true with
        /// its first value.
        /// </summary>
        private List<double> CalcLiveSimpleMovingAverage_dataArray { get; } = new List<double>();

        /// <summary>
        /// Last hovered readings point, with X in OLE Automation date units; an X of
        /// double.MinValue means nothing was hovered yet, so PickACursor raises no event.
        /// </summary>
        private readonly DataPoint _currentCursorPoint = new DataPoint(double.MinValue, double.MinValue);
        /// <summary>
        /// Peak index and end being dragged; index -1 after Init means no drag in progress.
        /// </summary>
        private readonly DraggingSamplePeakEndPoint CurrentDraggingSamplePeakEndPoint = new DraggingSamplePeakEndPoint();
        /// <summary>
        /// Last mouse position handled by ChartPointCheck; an unchanged position skips the hit
        /// test.
        /// </summary>
        private Point ChartPointCheck_PreviousPos { get; set; } = new Point(0, 0);

        private Point ChartPointCheck_CurrentPos { get; set; } = new Point(0, 0);

        /// <summary>
        /// Legend text for the readings series; InitACurve falls back to the series name when it is
        /// blank.
        /// </summary>
        private string _customizedReadingsLegend = string.Empty;

        private readonly Color BaselineColor = Color.DarkCyan;

        /// <summary>
        /// Static, so the one-second refresh throttle in AddXY is shared by all PMTChart instances.
        /// </summary>
        private static DateTime _previousRefreshTime { get; set; } = DateTime.Now;

        /// <summary>
        /// Running extremes over every live point since Init. Init starts the maximum at
        /// double.MinValue and the minimum at double.MaxValue so the first point sets both.
        /// </summary>
        private double RealTimeMaxValue { get; set; }

        private double RealTimeMinValue { get; set; }

        /// <summary>
        /// Sum and sum of squares of all live values since Init, from which MathTools.RealTimeSD
        /// gives the standard deviation without keeping the values.
        /// </summary>
        private double RealTimeSumForSD { get; set; }

        private double RealTimePower2SumForSD { get; set; }

        /// <summary>
        /// Set to ten seconds in the constructor and applied by CleanAllCharts before
        /// AutoSetChartXScale replaces the axis interval.
        /// </summary>
        private double ChartXInterval { get; set; }

        /// <summary>
        /// Read by HScrollBarChartXScrollHandler: scrolling to the last page resumes live display
        /// only while this is true.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsInstrumentPolling { get; set; } = false;

        /// <summary>
        /// Read when CleanAllCharts recreates the series: FastLine when true, Line otherwise.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool UsingFastLine { get; set; }

        /// <summary>
        /// Enables peak end markers and their dragging in ChartPointCheck.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool ShowPeakMarkerWhenHover { get; set; }

        /// <summary>
        /// Read only by _PagingChart, which then binds raw points even when a reduced level would
        /// fit.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool DoNotUseMiniature { get; set; }

        /// <summary>
        /// Stored by the loaders; no shown code reads it.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int NumberOfPointsForMA_Calc { get; set; }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool SetChartShowingLiveDataStatus
        {
            set => IsChartShowingLiveData = value;
        }

        /// <summary>
        /// Read by AddXYToChart and _PagingChart to decide whether to rescale Y after adding points
        /// or paging.
        /// </summary>
        public bool IsAutoSetChartYScale => _isAutoSetChartYScale;

        public void SwitchAutoSetChartYScale(bool enable) => _isAutoSetChartYScale = enable;

        /// <summary>
        /// A negative value restores Default_YMinRange; zero is accepted and lets SetChartYScale
        /// skip the minimum.
        /// </summary>
        public void SetMinimumYRange(double min)
        {
            if (min < 0) min = Default_YMinRange;
            MinimumYRange = min;
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsUsingMinimumURange { get; private set; } = false;

        public void SetIsUsingMinimumURange(bool isUsingMinimumURange) => IsUsingMinimumURange = isUsingMinimumURange;

        /// <summary>
        /// Swaps the readings data object only; the series keep their points until the next page is
        /// bound. Null is ignored.
        /// </summary>
        public void ReplaceReadingCurvePoints(DataPoints dataPoints)
        {
            if (dataPoints != null)
            {
                Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]] = dataPoints;
            }
        }

        /// <summary>
        /// Both getters use the dictionary indexer, so they throw KeyNotFoundException if Curves
        /// lacks the entry, as before Init.
        /// </summary>
        public DataPoints ReadingCurvePoints => Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]];

        public DataPoints MACurvePoints => Curves[ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]];

        /// <summary>
        /// The page number is the scroll bar value; in live paging it equals the last page.
        /// </summary>
        public int CurrentPageNumber => hScrollBarChartX.Value;

        /// <summary>
        /// Setting it shows or hides the Balanced series, creates the balanced curve if it is
        /// missing, and repages when readings are shown but the balanced series is empty so the new
        /// data get bound.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsAutoBalanced
        {
            get => _isAutoBalanced;
            set
            {
                _isAutoBalanced = value;
                EnableACurve(ChartCurveLegendNameList[(int)ChartCurveType.Balanced], value);
                ProcessBalancedReadings(value);

                var readingsSerie = chart1.Series.FindByName(ChartCurveLegendNameList[(int)ChartCurveType.Readings]);
                var balancedSerie = chart1.Series.FindByName(ChartCurveLegendNameList[(int)ChartCurveType.Balanced]);
                if (balancedSerie != null && readingsSerie != null &&
                    readingsSerie.Points.Count > 0 && balancedSerie.Points.Count < 1)
                {
                    PagingChart(hScrollBarChartX.Value, false);
                }
            }
        }

        #endregion

        #region Chart Y Axis scale changed event

        public delegate void YAxisScaleChangedEventHandlerDelegate(object sender, double pageMin, double pageMax);

        public event YAxisScaleChangedEventHandlerDelegate OnYAxisScaleChanged;

        public delegate void CalculatedResultsChangedEventHandlerDelegate(object sender, CalcuResultsOf26002700 result);

        public event CalculatedResultsChangedEventHandlerDelegate OnCalculatedResultsChanged;

        private CalcuResultsOf26002700 CalculationResult { get; set; }

        private CalcuResultsOf26002700 CalculationResultOfMA { get; set; }

        private CalcuResultsOf26002700 CalculationResultOfBalanced { get; set; }

        public event EventHandler<CursorPointsChangedEventArgs> CursorPointsChanged;
        public event EventHandler<CustomizedPeakChangedEventArgs> CustomizedPeakChanged;

        private void RaiseYAxisScaleChangedEvent(double pageMin, double pageMax)
        {
            if (OnYAxisScaleChanged != null)
                OnYAxisScaleChanged?.Invoke(this, pageMin, pageMax);
        }

        /// <summary>
        /// Fires only once a readings result exists, handing out a Clone of it.
        /// </summary>
        private void RaiseCalculatedResultsChangedEvent()
        {
            if (CalculationResult != null)
                OnCalculatedResultsChanged?.Invoke(this, CalculationResult.Clone());
        }

        /// <summary>
        /// Converts the cursor X from OLE Automation date to seconds since DefaultChartStartTime: a
        /// point 2.5 s after that time gives 2.5.
        /// </summary>
        private void RaiseCursorPointsChangedEvent()
        {
            var seconds = (DateTime.FromOADate(_currentCursorPoint.X) - DefaultChartStartTime).TotalSeconds;
            CursorPointsChanged?.Invoke(this, new CursorPointsChangedEventArgs(new DataPoint(seconds, _currentCursorPoint.Y)));
        }

        private void RaiseCustomizedPeakChangedEvent(SamplePeak samplePeak)
        {
            CustomizedPeakChanged?.Invoke(this, new CustomizedPeakChangedEventArgs(samplePeak));
        }

        #endregion

        #region Properties of chart curve

        /// <summary>
        /// Width of one second on the X axis in OLE Automation date units (days), about 1.157e-5,
        /// found by adding one second to dtTemp and subtracting.
        /// </summary>
        public double ChartXOneSecInterval
        {
            get
            {
                var newTime = dtTemp;
                newTime = newTime.AddSeconds(1);
                var a = newTime;

                newTime = dtTemp;
                var b = newTime;

                var datetimeValue = a.ToOADate() - b.ToOADate();

                return datetimeValue;
            }
        }

        /// <summary>
        /// Ten seconds on the same scale, about 1.157e-4; the constructor uses it as the starting X
        /// interval.
        /// </summary>
        public double DefaultChartXInterval
        {
            get
            {
                var newTime = dtTemp;
                newTime = newTime.AddSeconds(10);
                var a = newTime;

                newTime = dtTemp;
                var b = newTime;

                var datetimeValue = a.ToOADate() - b.ToOADate();

                return datetimeValue;
            }
        }

        /// <summary>
        /// Builds the Y label format "0.000000 V": six decimals followed by a volts suffix.
        /// </summary>
        public string DefaultChartYFormat
        {
            get
            {
                var sb = new StringBuilder();
                sb.Append("0.");
                sb.Append(new string('0', 6));
                sb.Append(" V");
                return sb.ToString();
            }
        }

        #endregion

        #region Public functions

        /// <summary>
        /// InitializeComponent must run first because InitEventHandlerDefinitions attaches handlers
        /// to chart1 and the scroll bar that it creates.
        /// </summary>
        public PMTChart()
        {
            InitializeComponent();
            InitEventHandlerDefinitions();

            ChartXInterval = DefaultChartXInterval;
        }

        /// <summary>
        /// Hooks control, chart and scroll bar events once; nothing detaches them.
        /// </summary>
        private void InitEventHandlerDefinitions()
        {
            Load += ChartFor26002700_Load;
            SizeChanged += ChartFor26002700_SizeChanged;
            chart1.MouseMove += Chart1MouseMove;
            chart1.MouseDown += Chart1MouseDown;
            chart1.MouseUp += Chart1MouseUp;
            hScrollBarChartX.Scroll += HScrollBarChartX_Scroll;
            chart1.MouseClick += Chart1_MouseClick;
            chart1.AxisViewChanged += CustomizedMSChartAxisViewChanged;
        }

        #region Chart serie group

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double ChartYMinimum { get; set; }

        /// <summary>
        /// Each set reapplies the Y scale at once, since the grid step MinimumOfYScaleRange depends
        /// on this value. With page values still 0, AutoSetChartYScale hits the equal case and
        /// shows -2.5 to 2.5.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int ChartYScaleDigits
        {
            get => _ChartYScaleDigits;
            set
            {
                _ChartYScaleDigits = value;
                AutoSetChartYScale();
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double MinimumScaleFactor
        {
            get => _MinimumScaleFactor;
            set
            {
                _MinimumScaleFactor = value;
                AutoSetChartYScale();
            }
        }

        /// <summary>
        /// Returns a copy, so callers cannot change the stored flags; use EnableACurve for that.
        /// </summary>
        public Dictionary<string, bool> CurveEnableStatus
        {
            get
            {
                var status = new Dictionary<string, bool>();
                foreach (var item in _curveEnableStatus)
                {
                    status.Add(item.Key, item.Value);
                }
                return status;
            }
        }

        /// <summary>
        /// Runs Init only when Curves is empty, so an earlier explicit Init with a custom legend is
        /// kept.
        /// </summary>
        private void ChartFor26002700_Load(object sender, EventArgs e)
        {
            if (Curves.Count == 0) Init(_calcSD, _customizedReadingsLegend);
        }

        /// <summary>
        /// Rounds the requested range outward to the grid MinimumOfYScaleRange and writes it to the
        /// axis. Calls from other threads are queued with BeginInvoke and return at once.
        /// </summary>
        public void SetChartYScale(double vMin = DefaultChartYMinimum, double vMax = DefaultChartYMaximum, double vInterval = DefaultChartYInterval)
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke(new Action<double, double, double>(SetChartYScale), vMin, vMax, vInterval);
            }
            else
            {
                // When minimum-range mode is on and the span is too narrow, the top is raised to
                // vMin plus MinimumYRange and the interval recomputed. The & evaluates both sides.
                if (IsUsingMinimumURange &
                    (vMax - vMin < MinimumYRange))
                {
                    vMax = vMin + MinimumYRange;

                    vInterval = CalcChartYScaleInterval(vMax, vMin);
                }

                // Math.Round rounds halves to even. With a step of 0.0001, vMin 0.01234 gives
                // 123.4 - 0.5 = 122.9, rounded 123, so 0.0123; vMax 0.05678 gives 568.3, rounded
                // 568, so 0.0568.
                ChartYMinimum = Math.Round((vMin / MinimumOfYScaleRange) - 0.5) * MinimumOfYScaleRange;
                ChartYMaximum = Math.Round((vMax / MinimumOfYScaleRange) + 0.5) * MinimumOfYScaleRange;
                // The interval is rounded to the same grid and can become 0; the next step lifts
                // it to one grid step.
                ChartYInterval = Math.Round((vInterval / MinimumOfYScaleRange)) * MinimumOfYScaleRange;

                try
                {
                    if (ChartYInterval < MinimumOfYScaleRange) ChartYInterval = MinimumOfYScaleRange;

                    //If the min and max values are the same, chart engine will get an exception! So fix it!!!
                    if ((ChartYMaximum - ChartYMinimum) < MinimumOfYScaleRange)
                        ChartYMaximum = ChartYMinimum + MinimumOfYScaleRange;

                    // Any exception from the axis setters is logged with the three values and the
                    // axis keeps its previous scale; the event is then not raised.
                    chart1.ChartAreas[0].AxisY.Minimum = ChartYMinimum;
                    chart1.ChartAreas[0].AxisY.Maximum = ChartYMaximum;
                    chart1.ChartAreas[0].AxisY.Interval = ChartYInterval;

                    RaiseYAxisScaleChangedEvent(ChartYMinimum, ChartYMaximum);
                }
                catch (Exception ex)
                {
                    DebugTools.HandleExceptionWithExtraMessage((ChartYInterval.ToString() + " -  Min: " + ChartYMinimum.ToString() + " - Max: " + ChartYMaximum.ToString()), ex);
                }
            }
        }

        /// <summary>
        /// Stores the page extremes first because the parameterless overload derives the whole
        /// scale from them.
        /// </summary>
        public void AutoSetChartYScale(double min, double max)
        {
            CurrentPageMaxValue = max;
            CurrentPageMinValue = min;
            AutoSetChartYScale();
        }

        /// <summary>
        /// Pads the page range by AutoScaleFactorForMinSide below and AutoScaleFactorForMaxSide
        /// above, then writes it through SetChartYScale with the span split into ChartYScaleSteps
        /// intervals.
        /// </summary>
        public void AutoSetChartYScale()
        {
            double yMin, yMax;
            double scale;
            if ((CurrentPageMaxValue - CurrentPageMinValue) < MinimumOfYScaleRange * (1f / (AutoScaleFactorForMinSide + AutoScaleFactorForMaxSide)))
            {
                // A span narrower than the grid step divided by the sum of the two factors is used
                // as it is, since padding it would add less than one step.
                yMin = CurrentPageMinValue;
                yMax = CurrentPageMaxValue;
            }
            else
            {
                // With padding factors fMin and fMax, a page from 1.0 to 2.0 becomes 1.0 − fMin to
                // 2.0 + fMax.
                yMin = CurrentPageMinValue - (CurrentPageMaxValue - CurrentPageMinValue) * AutoScaleFactorForMinSide;
                yMax = CurrentPageMaxValue + (CurrentPageMaxValue - CurrentPageMinValue) * AutoScaleFactorForMaxSide;
            }

            // Max is less than min!
            if (yMax < yMin)
            {
                // A reversed range falls back to the default scale.
                yMax = DefaultChartYMaximum;
                yMin = DefaultChartYMinimum;
            }
            // Max is equal to min!
            else if (NumericTools.DblEqual(yMax, yMin))
            {
                // Equal ends give a window five units wide centred on them: 1.0 and 1.0 give 3.5
                // and -1.5. This case and the reversed case skip the ±20 limits.
                yMax = yMin + 2.5;
                yMin = yMax - 5;
            }
            else
            {
                // Only ranges that have some width are clipped to -20 and 20.
                if (yMin < -20)
                    yMin = -20;

                if (yMax > 20)
                    yMax = 20;
            }

            scale = CalcChartYScaleInterval(yMax, yMin);

            SetChartYScale(yMin, yMax, scale);
        }

        /// <summary>
        /// Splits the span into equal steps: a span of 1.0 with 5 steps gives 0.2.
        /// </summary>
        public static double CalcChartYScaleInterval(double max, double min, int steps = ChartYScaleSteps)
        {
            return (max - min) / steps;
        }

        /// <summary>
        /// Page length in seconds divided into 12 grid intervals when the page point count is a
        /// multiple of 12, else into 10; a page lasting 120 s gives a line every 10 s.
        /// </summary>
        public void AutoSetChartXScale()
        {
            double pagesOfOneSecInMSChartXAxis;
            if ((int)ChartPageSize % 12 == 0)
                pagesOfOneSecInMSChartXAxis =
                    (int)ChartPageSize / NumberOfPointsPerSecondFor26002700 / 12.0;
            else
                pagesOfOneSecInMSChartXAxis =
                    (int)ChartPageSize / NumberOfPointsPerSecondFor26002700 / 10.0;

            SetChartXInterval(ChartXOneSecInterval * pagesOfOneSecInMSChartXAxis);
        }

        /// <summary>
        /// Sets both the grid interval and the label interval so the labels stay on the grid; calls
        /// from other threads are queued.
        /// </summary>
        public void SetChartXInterval(double vInterval)
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke(new Action<double>(SetChartXInterval), vInterval);
            }
            else
            {
                chart1.ChartAreas[0].AxisX.Interval = vInterval;
                chart1.ChartAreas[0].AxisX.LabelStyle.Interval = vInterval;
            }
        }

        public void SetChartXPageBeginAndEnd(double begin, double end)
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke(new Action<double, double>(SetChartXPageBeginAndEnd), begin, end);
            }
            else
            {
                chart1.ChartAreas[0].AxisX.Minimum = begin;
                chart1.ChartAreas[0].AxisX.Maximum = end;
            }
        }

        /// <summary>
        /// These scroll bar setters queue themselves to the UI thread when needed, since
        /// _PagingChart may run on a worker thread.
        /// </summary>
        private void SetScrollBarChartXMaximum(int max)
        {
            if (hScrollBarChartX.InvokeRequired)
            {
                hScrollBarChartX.BeginInvoke(new Action<int>(SetScrollBarChartXMaximum), max);
            }
            else hScrollBarChartX.Maximum = max;
        }

        private void SetScrollBarChartXValue(int value)
        {
            if (hScrollBarChartX.InvokeRequired)
            {
                var d = new Action<int>(SetScrollBarChartXValue);
                hScrollBarChartX.BeginInvoke(d, value);
            }
            else hScrollBarChartX.Value = value;
        }

        /// <summary>
        /// Called on each axis view change; only a zoomed Y axis has its scale rebuilt, from the
        /// view bounds split into ChartYScaleSteps intervals.
        /// </summary>
        public void AutoSetChartYScaleForAxisViewChange()
        {
            var vMin = chart1.ChartAreas[0].AxisY.ScaleView.ViewMinimum;
            var vMax = chart1.ChartAreas[0].AxisY.ScaleView.ViewMaximum;

            if (chart1.ChartAreas[0].AxisY.ScaleView.IsZoomed)
            {
                var vInterval = (vMax - vMin) / ChartYScaleSteps;
                SetChartYScale(vMin, vMax, vInterval);
            }
        }

        /// <summary>
        /// Not marshalled; _PagingChart pairs it with ResumeChartUpdate in a finally block so
        /// updates resume even after an error.
        /// </summary>
        public void SuspendChartUpdate()
        {
            chart1.Series.SuspendUpdates();
        }

        public void ResumeChartUpdate()
        {
            if (chart1.InvokeRequired)
            {
                var d = new Action(ResumeChartUpdate);
                chart1.BeginInvoke(d);
            }
            else
                chart1.Series.ResumeUpdates();
        }

        /// <summary>
        /// Turning zoom off first resets both views and rescales both axes from the page data. The
        /// status is stored so mouse moves can restore it after a drag.
        /// </summary>
        public void EnableZoom(bool enable = true)
        {
            _currentEnableZoomStatus = enable;

            if (!enable)
            {
                AutoSetChartYScale();
                AutoSetChartXScale();
                chart1.ChartAreas[0].AxisX.ScaleView.ZoomReset(0);
                chart1.ChartAreas[0].AxisY.ScaleView.ZoomReset(0);
            }

            chart1.ChartAreas[0].AxisX.ScaleView.Zoomable = enable;
            //Set it false if you want to show "Zoom out" button
            chart1.ChartAreas[0].AxisX.ScrollBar.IsPositionedInside = true;
            //Will change the Zoom out button type
            chart1.ChartAreas[0].AxisX.ScrollBar.ButtonStyle = ScrollBarButtonStyles.SmallScroll;

            //Nothing special here. It will make the scrollbar support smaller range. 
            chart1.ChartAreas[0].AxisX.ScaleView.SmallScrollMinSize = 0.0;

            //Set the cursor interval
            chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = enable;

            chart1.ChartAreas[0].AxisY.ScaleView.Zoomable = enable;
            //Set it false if you want to show "Zoom out" button
            chart1.ChartAreas[0].AxisY.ScrollBar.IsPositionedInside = true;
            //Will change the Zoom out button type
            chart1.ChartAreas[0].AxisY.ScrollBar.ButtonStyle = ScrollBarButtonStyles.SmallScroll;

            //Nothing special here. It will make the scrollbar support smaller range. 
            chart1.ChartAreas[0].AxisY.ScaleView.SmallScrollMinSize = 0.0;

            //Set the cursor interval
            chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = enable;
        }

        public void EnableLegends(bool enable = true)
        {
            foreach (var item in chart1.Legends)
            {
                item.Enabled = enable;
            }
        }

        /// <summary>
        /// The chart fills the control above the scroll bar, which spans the bottom edge; runs on
        /// every size change.
        /// </summary>
        public void ReLayout()
        {
            chart1.Left = 0;
            chart1.Top = 0;
            chart1.Width = this.Width;
            chart1.Height = this.Height - hScrollBarChartX.Height;

            hScrollBarChartX.Left = 0;
            hScrollBarChartX.Top = this.Height - hScrollBarChartX.Height;
            hScrollBarChartX.Width = this.Width;
        }

        #endregion

        #region dispose

        /// <summary>
        /// Disposes the designer container only; chart1 and the scroll bar belong to Controls,
        /// which the base Dispose handles.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Component Designer generated code

        /// <summary>
        /// Sizes and locations set here are replaced by ReLayout on resize, and the Series1
        /// placeholder is removed when CleanAllCharts clears the series.
        /// </summary>
        private void InitializeComponent()
        {
            ChartArea chartArea1 = new ChartArea();
            Legend legend1 = new Legend();
            Series series1 = new Series();
            chart1 = new Chart();
            hScrollBarChartX = new HScrollBar();
            ((ISupportInitialize)chart1).BeginInit();
            SuspendLayout();
            // 
            // chart1
            // 
            chartArea1.Name = "ChartArea1";
            chart1.ChartAreas.Add(chartArea1);
            legend1.Name = "Legend1";
            chart1.Legends.Add(legend1);
            chart1.Location = new Point(182, 26);
            chart1.Name = "chart1";
            series1.ChartArea = "ChartArea1";
            series1.Legend = "Legend1";
            series1.Name = "Series1";
            chart1.Series.Add(series1);
            chart1.Size = new Size(300, 300);
            chart1.TabIndex = 0;
            chart1.Text = "chart1";
            // 
            // hScrollBarChartX
            // 
            hScrollBarChartX.Location = new Point(182, 344);
            hScrollBarChartX.Name = "hScrollBarChartX";
            hScrollBarChartX.Size = new Size(80, 17);
            hScrollBarChartX.TabIndex = 1;
            // 
            // ChartFor26002700
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(hScrollBarChartX);
            Controls.Add(chart1);
            Name = "ChartFor26002700";
            Size = new Size(547, 373);
            ((ISupportInitialize)chart1).EndInit();
            ResumeLayout(false);

        }

        #endregion

        #region Add chart points

        /// <summary>
        /// Matches AddXY, including its ref parameters, so AddXY can queue itself with BeginInvoke.
        /// </summary>
        internal delegate bool AddChartXYCallback(DateTime chartStartTime,
         string CurveReadingsName, double XValue, double YValue,
         string CurveMAName, int pointsOfMA,
         ref double chartYMax, ref double chartYMin);

        /// <summary>
        /// Feeds the Readings and MovingAverage curves by their fixed legend names.
        /// </summary>
        public bool AddReadingsXY(DateTime chartStartTime, double XValue, double YValue, int pointsOfMA, ref double chartYMax, ref double chartYMin)
        {
            return AddXY(chartStartTime,
                ChartCurveLegendNameList[(int)ChartCurveType.Readings], XValue, YValue,
                 ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage], pointsOfMA, ref chartYMax, ref chartYMin);
        }

        /// <summary>
        /// From a worker thread the call is queued and returns false at once, and the caller's ref
        /// values stay as passed in. On the UI thread it waits up to 1000 ms for the lock, adds the
        /// point and returns AddXYToChart's result.
        /// </summary>
        public bool AddXY(DateTime chartStartTime,
         string CurveReadingsName, double XValue, double YValue,
         string CurveMAName,  int pointsOfMA,
         ref double chartYMax, ref double chartYMin)
        {
             var result = false;


            // Taken before waiting for the lock, so the one-second refresh throttle measures from
            // when the call arrived.
            var date = DateTime.Now;

            var isLocked = false;
            try
            {
                if (chart1.InvokeRequired)
                {
                    var d = new AddChartXYCallback(AddXY);
                    chart1.BeginInvoke(d, chartStartTime, CurveReadingsName, XValue, YValue, CurveMAName,
                        pointsOfMA, chartYMax, chartYMin);
                }
                else
                {
                    try
                    {
                        // If the lock is not taken within the wait, the point is dropped and a
                        // TimeoutException is logged; the curves stay unchanged.
                        Monitor.TryEnter(_AddXyLockObj, _differenceForRefresh, ref isLocked);
                        if (isLocked)
                        {
                            result = AddXYToChart(chartStartTime, 
                                CurveReadingsName, XValue, YValue, CurveMAName, 
                                pointsOfMA, ref chartYMax, ref chartYMin);

                            // Forces a repaint at most once per second; between forced repaints
                            // the chart redraws on its own.
                            if ((date - _previousRefreshTime).TotalMilliseconds > _differenceForRefresh)
                            {
                                chart1.Refresh();
                                _previousRefreshTime = date;
                            }
                        }
                        else
                        {
                            DebugTools.HandleException(new TimeoutException("Missed data point(s) due to timeout of AddXY"));
                        }
                    }
                    finally
                    {
                        if (isLocked) Monitor.Exit(_AddXyLockObj);
                    }
                }                
            }
            catch (InvalidOperationException exception)
            {
                //The exception:
                //System.InvalidOperationException: Invoke or BeginInvoke cannot be called on a control until the window handle has been created. 
                DebugTools.HandleException(exception);
            }

            return result;
        }

        /// <summary>
        /// Order of work: append the raw point, update paging and the live X window, every tenth
        /// point the page extremes, the running statistics, the moving average, then the series and
        /// the Y scale. Returns true only when the chart series were updated.
        /// </summary>
        private bool AddXYToChart( DateTime ChartStartTime, 
            string CurveReadingsName, double XValue, double YValue, 
            string CurveMAName, int pointsOfMA, 
            ref double chartYMax, ref double chartYMin)
        {
            var result = false;
            this.ChartStartTime = ChartStartTime;

            if (CurveReadingsName != null && Curves.TryGetValue(CurveReadingsName, out var readingsPoints) && readingsPoints != null)
            {
                if (Curves.TryGetValue(CurveMAName, out var maPoints) && maPoints != null)
                {
                    // The first point of a curve resets the moving average window, so each new run
                    // starts its own average.
                    var isANewCalc = readingsPoints.Points.Count == 0;

                    readingsPoints.AddXY(XValue, YValue);

                    // Count of full pages, which is also the last page index: 2500 points on
                    // 1200-point pages give 2.
                    var numberOfPages10Secs = readingsPoints.Points.Count / (int)ChartPageSize;
                    //Data pointer pagination
                    hScrollBarChartX.Maximum = numberOfPages10Secs;

                    var readingsSerie = chart1.Series[CurveReadingsName];
                    var readingsMaSerie = chart1.Series[CurveMAName];

                    var newBegin = ChartStartTime;
                    // -1 means raw points are shown; otherwise the index of the reduced level
                    // whose page fits MaxShowDataPointsPerPage.
                    int ActualMiniatureLevelIndex = readingsPoints.GetActualMiniatureLevelIndex((int)ChartPageSize,
                               MaxShowDataPointsPerPage);
                    // Chart points per page at that level: a 3600-point page at level 60 gives
                    // 3600 / 60 * 2 = 120.
                    var miniatureChartPageSize = ActualMiniatureLevelIndex > -1 ?
                                (int)ChartPageSize / readingsPoints.MiniatureLevels[ActualMiniatureLevelIndex] * 2 :
                                -1;

                    if (IsChartShowingLiveData)
                    {
                        // In live mode the scroll bar follows the newest page.
                        hScrollBarChartX.Value = numberOfPages10Secs;

                        int brknPtr;
                        if (numberOfPages10Secs > 0)
                        {
                            // Once a full page exists, the window shows the last page: from (count
                            // − page size) to (count + 1) points after the start, converted to
                            // seconds. brknPtr is the raw index of the first point in it.
                            newBegin = ChartStartTime.AddSeconds((readingsPoints.Points.Count - (int)ChartPageSize)
                                            / NumberOfPointsPerSecondFor26002700);

                            var newEnd = ChartStartTime.AddSeconds((readingsPoints.Points.Count + 1)
                                            / NumberOfPointsPerSecondFor26002700);

                            chart1.ChartAreas[0].AxisX.Minimum = newBegin.ToOADate();
                            chart1.ChartAreas[0].AxisX.Maximum = newEnd.ToOADate();

                            brknPtr = readingsPoints.Count - (int)ChartPageSize;
                        }
                        else
                        {
                            // Before a full page exists, the window spans one page length from the
                            // start so the curve grows from the left.
                            var newEnd = ChartStartTime.AddSeconds((int)ChartPageSize / NumberOfPointsPerSecondFor26002700);

                            chart1.ChartAreas[0].AxisX.Minimum = newBegin.ToOADate();
                            chart1.ChartAreas[0].AxisX.Maximum = newEnd.ToOADate();

                            brknPtr = 0;
                        }

                        #region Calc max and min once ever 10 points
                        // Page extremes are recomputed only when the count is a multiple of 10, so
                        // for up to nine points the Y scale may not reflect the newest values.
                        if (readingsPoints.Points.Count % 10 == 0)
                        {
                            int brknLength, changed = 0, temIndex = 0;
                            if (readingsPoints.IsUsingMiniature & miniatureChartPageSize > 0)
                            {
                                // At a reduced level the window is the last miniatureChartPageSize
                                // entries of that level, or all of them if there are fewer.
                                brknPtr = readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count > miniatureChartPageSize
                                        ? readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count - miniatureChartPageSize
                                        : 0;

                                brknLength = readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count > miniatureChartPageSize
                                        ? miniatureChartPageSize
                                        : readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count;

                                if (UtilitiesForDataPoints.GetMaxAndMin(readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex]
                                    , brknPtr
                                    , brknLength
                                    , out var pageMin
                                    , out var pageMax
                                    , out changed
                                    , out temIndex))
                                    (CurrentPageMinValue, CurrentPageMaxValue) = (pageMin, pageMax);
                            }
                            else
                            {
                                // On raw points the window starts at brknPtr and is at most one
                                // page long.
                                var brknLengthForReadings = readingsPoints.Points.Count > (int)ChartPageSize 
                                                                ? (int)ChartPageSize 
                                                                : readingsPoints.Points.Count;
                                UtilitiesForDataPoints.GetMaxAndMin(readingsPoints, brknPtr
                                    , brknLengthForReadings
                                    , out CurrentPageMinValue
                                    , out CurrentPageMaxValue
                                    , out temIndex
                                    , out changed);
                            }
                        }
                        #endregion
                    }

                    #region Auto set chart yaxis 

                    // These statistics cover all points since Init, not just the page; only Init
                    // resets them.
                    if (YValue > RealTimeMaxValue)
                        RealTimeMaxValue = YValue;
                    if (YValue < RealTimeMinValue)
                        RealTimeMinValue = YValue;

                    RealTimeSumForSD += YValue;
                    RealTimePower2SumForSD += Math.Pow(YValue, 2);
                    var realTimeSD = MathTools.RealTimeSD(RealTimeSumForSD, RealTimePower2SumForSD, readingsPoints.Count);

                    // Stores the running min, max and SD as the readings result, with peak fields
                    // left NaN, which raises OnCalculatedResultsChanged for every point.
                    SetCalcResults(ChartCurveType.Readings, RealTimeMinValue, RealTimeMaxValue, realTimeSD);

                    #endregion

                    #region Add magnified points in the Moving average curve

                    // The moving average is kept in the data even when the chart is not live, so
                    // it is ready when paging back.
                    var maY = CalcLiveSimpleMovingAverage(YValue, pointsOfMA, isANewCalc);
                    maPoints.AddXY(XValue, maY);

                    #endregion

                    if (IsChartShowingLiveData)
                    {
                        #region Change chart X/Y axis scale with the current points
                        try
                        {
                            #region add new points

                            if (ActualMiniatureLevelIndex > -1)
                            {
                                var chartPointCount = readingsSerie.Points.Count;
                                var readingsPointsCount = readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count;
                                var maPointsCount = maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count;
                                // Once the reduced level holds a full page, each raw point either
                                // changes the last block or starts a new one; a block is drawn as
                                // two chart points.
                                if (readingsPointsCount >= miniatureChartPageSize)
                                {
                                    // No new block yet: the last two chart points are rewritten in
                                    // place with the latest reduced values; MA points are
                                    // rewritten only where they are not NaN.
                                    if (!readingsPoints.MiniatureAddedNewPointsFlag[ActualMiniatureLevelIndex])
                                    {
                                        MSChartTools.UpdateXYForChartSerie(readingsSerie,
                                            readingsSerie.Points.Count - 1,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 1].X,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 1].Y);

                                        MSChartTools.UpdateXYForChartSerie(readingsSerie,
                                            readingsSerie.Points.Count - 2,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 2].X,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 2].Y);

                                        if (!double.IsNaN(maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 1].Y))
                                            MSChartTools.UpdateXYForChartSerie(readingsMaSerie,
                                                readingsMaSerie.Points.Count - 1,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 1].X,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 1].Y);

                                        if (!double.IsNaN(maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 2].Y))
                                            MSChartTools.UpdateXYForChartSerie(readingsMaSerie,
                                                readingsMaSerie.Points.Count - 2,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 2].X,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 2].Y);
                                    }
                                    else
                                    {
                                        // A new block: its two points are appended.
                                        for (var i = readingsPointsCount - 2; i < readingsPointsCount; i++)
                                        {
                                            readingsSerie.Points.AddXY(
                                                readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].X,
                                                readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].Y);

                                            if (!double.IsNaN(maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].Y))
                                                readingsMaSerie.Points.AddXY(
                                                    maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].X,
                                                    maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].Y);
                                        }
                                    }

                                    // When the series exceeds the page by more than four points,
                                    // the two oldest are removed, keeping the window about one
                                    // page wide.
                                    if (readingsSerie.Points.Count > (miniatureChartPageSize + 4))
                                    {
                                        readingsSerie.Points.RemoveAt(0);
                                        readingsSerie.Points.RemoveAt(0);
                                    }

                                    if (readingsMaSerie.Points.Count > (miniatureChartPageSize + 4))
                                    {
                                        readingsMaSerie.Points.RemoveAt(0);
                                        readingsMaSerie.Points.RemoveAt(0);
                                    }
                                }
                                else
                                {
                                    // Before a full page exists at this level, missing chart
                                    // points are appended up to the level's count; if none are
                                    // missing, the last two are rewritten.
                                    if (chartPointCount < readingsPointsCount)
                                    {
                                        for (var i = chartPointCount; i < readingsPointsCount; i++)
                                        {
                                            chart1.Series[CurveReadingsName].Points.AddXY(
                                                readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].X,
                                                readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].Y);

                                            if (!double.IsNaN(maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].Y))
                                                chart1.Series[CurveMAName].Points.AddXY
                                                    (maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].X,
                                                    maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][i].Y);
                                        }
                                    }
                                    else
                                    {
                                        MSChartTools.UpdateXYForChartSerie(readingsSerie,
                                            readingsSerie.Points.Count - 1,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 1].X,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 1].Y);

                                        MSChartTools.UpdateXYForChartSerie(readingsSerie,
                                            readingsSerie.Points.Count - 2,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 2].X,
                                            readingsPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][readingsPointsCount - 2].Y);

                                        if (!double.IsNaN(maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 1].Y))
                                            MSChartTools.UpdateXYForChartSerie(readingsMaSerie,
                                                readingsMaSerie.Points.Count - 1,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 1].X,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 1].Y);

                                        if (!double.IsNaN(maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 2].Y))
                                            MSChartTools.UpdateXYForChartSerie(readingsMaSerie,
                                                readingsMaSerie.Points.Count - 2,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 2].X,
                                                maPoints.MiniatureDataPointsList[ActualMiniatureLevelIndex][maPointsCount - 2].Y);
                                    }
                                }
                            }
                            else   //not using miniatures.
                            {
                                // Raw mode appends one point and removes the oldest once the
                                // series reaches the page size, so after each call a 1200-point
                                // page holds 1199 points.
                                chart1.Series[CurveReadingsName].Points.AddXY(XValue, YValue);

                                if (!double.IsNaN(maY))
                                    chart1.Series[CurveMAName].Points.AddXY(XValue, maY);

                                if (chart1.Series[CurveReadingsName].Points.Count >= (int)ChartPageSize)
                                    chart1.Series[CurveReadingsName].Points.RemoveAt(0);

                                if (chart1.Series[CurveMAName].Points.Count >= (int)ChartPageSize)
                                    chart1.Series[CurveMAName].Points.RemoveAt(0);
                            }
                            result = true;
                            #endregion
                        }
                        catch (ArgumentOutOfRangeException exception)
                        {
                            // An index out of range from the series updates is logged and the call
                            // returns false; the raw data already hold the point.
                            DebugTools.HandleException(exception);
                        }

                        if (IsAutoSetChartYScale)
                        {
                            AutoSetChartYScale();
                        }

                        #endregion
                    } //end of if (IsChartShowingLiveData)
                }
            }

            // The ref outputs always carry the last applied Y scale, even when nothing was drawn.
            chartYMax = ChartYMaximum;
            chartYMin = ChartYMinimum;
            return result;
        }

        #endregion

        #region Curve analysis

        /// <summary>
        /// Runs the readings analysis when no result exists yet, then returns a Clone, or null if
        /// the analysis left no result.
        /// </summary>
        public CalcuResultsOf26002700 CalcResults
        {
            get
            {
                if (CalculationResult == null)
                    CurveAnalysis(out _, ChartCurveType.Readings);
                return CalculationResult?.Clone();
            }
        }

        public CalcuResultsOf26002700 CalcResultsOfMA
        {
            get
            {
                if (CalculationResultOfMA == null)
                    CurveAnalysis(out _, ChartCurveType.MovingAverage);
                return CalculationResultOfMA?.Clone();
            }
        }

        public CalcuResultsOf26002700 CalcResultsOfBalanced
        {
            get
            {
                if (CalculationResultOfBalanced == null)
                    CurveAnalysis(out _, ChartCurveType.Balanced);
                return CalculationResultOfBalanced?.Clone();
            }
        }

        /// <summary>
        /// Runs CurveAnalysisThread through the busy-form helper, then reports the result fields
        /// that thread writes when it ends.
        /// </summary>
        public bool CurveAnalysis(out string info, ChartCurveType curveType = ChartCurveType.Readings)
        {
            ThreadingTools.StartThreadWithABusyForm(() => CurveAnalysisThread(curveType),
                "Analyzing data...", FormBusy.WaitingPeriodUnit.None);

            info = _CurveAnalysisInfo;
            return _CurveAnalysisResult;
        }

        /// <summary>
        /// Finds the first full wave, minimum then maximum then minimum, in the chosen curve and
        /// derives its baseline, peak height, FWHM, rise and fall times and area in seconds. A
        /// curve with fewer than 50 points gets zero min, max and SD.
        /// </summary>
        public void CurveAnalysisThread(ChartCurveType curveType = ChartCurveType.Readings)
        {
            var result = false;
            var info = string.Empty;

            try
            {
                DataPoints data = null;
                var totalPointCount = 0;
                double baselineValueFromFront = 0,
                    baselineValueFromBack = 0;
                var baselinePoints = 10;

                switch (curveType)
                {
                    case ChartCurveType.MovingAverage:
                        data = Curves[ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]];
                        break;
                    case ChartCurveType.Balanced:
                        data = Curves[ChartCurveLegendNameList[(int)ChartCurveType.Balanced]];
                        break;
                    case ChartCurveType.Readings:
                        data = Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]];
                        break;
                }
                
                if (data != null && data.Count >= 50)
                {
                    totalPointCount = data.Count;

                    #region Analyzing

                    #region Find the first full wave

                    var wave = new List<double>();
                    double baselineValueOfTheWave;

                    var indexOfFirstMin = 0;
                    var indexOfMax = 0;
                    var indexOfSecondMin = 0;

                    var firstMin = double.MaxValue;
                    var maxOfTheWave = double.MinValue;
                    var secondMin = double.MaxValue;

                    var isFirstMinFound = false;
                    var isMaxFound = false;
                    var isSecondMinFound = false;

                    UtilitiesForDataPoints.GetMaxAndMin(data, 0, data.Count, out double totalMin, out double totalMax, out int _, out int _);
                    // A change counts only when it exceeds a twentieth of the whole range: values
                    // from 0 to 2 give a threshold of 0.1.
                    var threshold = (totalMax - totalMin) / 20;

                    var countOfNaN = 0;
                    for (var i = 0; i < totalPointCount; i++)
                    {
                        var y = data[i].Y;
                        if (double.IsNaN(y))
                        {
                            countOfNaN++;
                            continue;
                        }

                        // The front sum takes the first ten values that are not NaN, because the
                        // limit grows with each NaN skipped.
                        if (i < baselinePoints + countOfNaN)
                            baselineValueFromFront += data[i].Y;

                        // The back sum takes the last ten positions. The loop only reaches them
                        // when no second minimum is found, which is also the only case in which
                        // the front/back baseline is used.
                        if (totalPointCount - i - 1 - baselinePoints < 0)
                            baselineValueFromBack += data[i].Y;

                        // Three phases: track the lowest value until the data rise more than the
                        // threshold above it, then the highest until they fall more than the
                        // threshold, then the lowest again until they rise, and stop.
                        if (!isFirstMinFound)
                        {
                            if (firstMin > data[i].Y)
                            {
                                firstMin = data[i].Y;
                                indexOfFirstMin = i;
                            }
                            if (data[i].Y - firstMin > threshold)
                                isFirstMinFound = true;
                        }
                        else if (!isMaxFound)
                        {
                            if (maxOfTheWave < data[i].Y)
                            {
                                maxOfTheWave = data[i].Y;
                                indexOfMax = i;
                            }
                            if (maxOfTheWave - data[i].Y > threshold && indexOfMax > 0)
                                isMaxFound = true;
                        }
                        else if (!isSecondMinFound)
                        {
                            if (secondMin > data[i].Y)
                            {
                                secondMin = data[i].Y;
                                indexOfSecondMin = i;
                            }
                            if (data[i].Y - secondMin > threshold && indexOfSecondMin > 0)
                            {
                                isSecondMinFound = true;
                                break;
                            }
                        }
                    }

                    // Every curve analysed here has at least 50 points, so the divisor is always
                    // 10.
                    var pointsOfBaseline = totalPointCount > baselinePoints ? baselinePoints : totalPointCount;
                    baselineValueFromFront /= pointsOfBaseline;
                    baselineValueFromBack /= pointsOfBaseline;

                    // The wave runs from the first minimum to the second minimum inclusive; with
                    // no second minimum its index stays 0 and the wave is empty, unless the first
                    // minimum is at index 0.
                    for (var i = indexOfFirstMin; i <= indexOfSecondMin; i++)
                    {
                        wave.Add(data[i].Y);
                    }

                    // With both minima found the baseline is their mean; otherwise it is the mean
                    // of the front and back averages.
                    if (isFirstMinFound & isSecondMinFound)
                        baselineValueOfTheWave = (firstMin + secondMin) * 0.5;
                    else
                        baselineValueOfTheWave = (baselineValueFromFront + baselineValueFromBack) * 0.5;

                    #endregion

                    #region Calculate the features of the wave

                    var countOfWave = wave.Count;
                    var indexOfPeak = 0;
                    var indexOfHalfRising = 0;
                    var indexOfHalfFalling = 0;
                    var indexOf10PercentRising = 0;
                    var indexOf90PercentRising = 0;
                    var indexOf10PercentFalling = 0;
                    var indexOf90PercentFalling = 0;
                    var peakValue = 0.0;

                    // The peak search starts at 0 and skips the last wave point, so a wave
                    // entirely below zero keeps peak index 0.
                    for (var i = 0; i < countOfWave - 1; i++)
                    {
                        if (wave[i] > peakValue)
                        {
                            peakValue = wave[i];
                            indexOfPeak = i;
                        }
                    }

                    var peakHeight = peakValue - baselineValueOfTheWave;
                    var sumOfWave = 0.0;

                    // Crossing indices are relative to the wave start and 0 means not found, so a
                    // crossing at the wave's first point counts as missing.
                    for (var i = 0; i < countOfWave; i++)
                    {
                        var height = wave[i] - baselineValueOfTheWave;

                        if (indexOf10PercentRising == 0 && height > peakHeight * 0.1 && i < indexOfPeak)
                            indexOf10PercentRising = i;

                        if (indexOf90PercentRising == 0 && height > peakHeight * 0.9 && i > indexOf10PercentRising && i < indexOfPeak)
                            indexOf90PercentRising = i;

                        if (indexOf90PercentFalling == 0 && height < peakHeight * 0.9 && i > indexOfPeak)
                            indexOf90PercentFalling = i;

                        if (indexOf10PercentFalling == 0 && height < peakHeight * 0.1 && i > indexOf90PercentFalling && i > indexOfPeak)
                            indexOf10PercentFalling = i;

                        if (indexOfHalfRising == 0 && height > peakHeight * 0.5 && i < indexOfPeak)
                            indexOfHalfRising = i;

                        // The half-falling index is the point before the first one below half
                        // height, that is the last point at or above it.
                        if (indexOfHalfRising > 0 && indexOfHalfFalling == 0 && height < peakHeight * 0.5 && i > indexOfPeak)
                            indexOfHalfFalling = i - 1;

                        sumOfWave += wave[i];
                    }

                    // Min, max and SD cover the whole curve, not just the wave.
                    UtilitiesForDataPoints.StandardDeviationAndMaxMin(data, out double minValue, out double maxValue,
                        out double standardDeviation, false, out IList<double> _, out IList<double> _);

                    if (indexOfHalfRising > 0 && indexOfHalfFalling > 0 &&
                        indexOf10PercentRising > 0 && indexOf90PercentRising > 0 &&
                        indexOf10PercentFalling > 0 && indexOf90PercentFalling > 0)
                    {
                        // Widths are index differences divided by the points-per-second constant:
                        // half height crossed at 20 and 50 at 10 points per second gives 3 s.
                        double fwhm = (indexOfHalfFalling - indexOfHalfRising) / NumberOfPointsPerSecondFor26002700;
                        double risetime = (indexOf90PercentRising - indexOf10PercentRising) / NumberOfPointsPerSecondFor26002700;
                        double falltime = (indexOf10PercentFalling - indexOf90PercentFalling) / NumberOfPointsPerSecondFor26002700;
                        // Area is the sum of heights above baseline times 1000; a negative area is
                        // stored as double.MinValue.
                        var peakArea = (sumOfWave - baselineValueOfTheWave * wave.Count) * 1000;
                        if (peakArea < 0) peakArea = double.MinValue;

                        SetCalcResults(curveType, minValue, maxValue, standardDeviation, baselineValueOfTheWave,
                            fwhm, peakHeight, peakHeight / fwhm, peakArea, risetime, falltime);

                        result = true;
                        info = "Loading data: Succeeded to calculate the first full wave in the current curve data.";
                    }
                    else
                    {
                        // Without all six crossings only min, max, SD and baseline are stored, and
                        // the peak fields become NaN.
                        SetCalcResults(curveType, minValue, maxValue, standardDeviation, baselineValueOfTheWave);
                        info = "Loading data failed: Cannot find valid peak of signal in the current sample.";
                    }

                    #endregion

                    #endregion
                }
                else
                {
                    SetCalcResults(curveType, 0, 0, 0);
                    info = "Loading data failed: There must be at least " + 50 + " sample points for calculating.";
                }
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);
            }

            _CurveAnalysisResult = result;
            _CurveAnalysisInfo = info;
        }

        /// <summary>
        /// Creates the result for the curve type on first use, scales the SD by SDCalcFactor and
        /// stores the baseline as _BaselineNoise. Only Readings raises OnCalculatedResultsChanged;
        /// other types return without change.
        /// </summary>
        public void SetCalcResults(ChartCurveType curveType, double min, double max, double sd,
                    double baseline = double.NaN,
                    double FWHM = double.NaN,
                    double PeakHeight = double.NaN,
                    double PeakRatio = double.NaN,
                    double PeakArea = double.NaN,
                    double RiseTime = double.NaN,
                    double FallTime = double.NaN)
        {
            switch (curveType)
            {
                case ChartCurveType.Balanced:

                    if (CalculationResultOfBalanced == null)
                        CalculationResultOfBalanced = new CalcuResultsOf26002700();

                    CalculationResultOfBalanced._FWHM = FWHM;
                    CalculationResultOfBalanced._PeakHeight = PeakHeight;
                    CalculationResultOfBalanced._RiseTime = RiseTime;
                    CalculationResultOfBalanced._FallTime = FallTime;
                    CalculationResultOfBalanced._PeakArea = PeakArea;
                    CalculationResultOfBalanced._StandardDeviation = sd * UtilitiesForDataPoints.SDCalcFactor;
                    CalculationResultOfBalanced._Min = min;
                    CalculationResultOfBalanced._Max = max;
                    CalculationResultOfBalanced._BaselineNoise = baseline;
                    break;

                case ChartCurveType.MovingAverage:

                    if (CalculationResultOfMA == null)
                        CalculationResultOfMA = new CalcuResultsOf26002700();

                    CalculationResultOfMA._FWHM = FWHM;
                    CalculationResultOfMA._PeakHeight = PeakHeight;
                    CalculationResultOfMA._RiseTime = RiseTime;
                    CalculationResultOfMA._FallTime = FallTime;
                    CalculationResultOfMA._PeakArea = PeakArea;
                    CalculationResultOfMA._StandardDeviation = sd * UtilitiesForDataPoints.SDCalcFactor;
                    CalculationResultOfMA._Min = min;
                    CalculationResultOfMA._Max = max;
                    CalculationResultOfMA._BaselineNoise = baseline;
                    break;

                case ChartCurveType.Readings:

                    if (CalculationResult == null)
                        CalculationResult = new CalcuResultsOf26002700();

                    CalculationResult._FWHM = FWHM;
                    CalculationResult._PeakHeight = PeakHeight;
                    CalculationResult._RiseTime = RiseTime;
                    CalculationResult._FallTime = FallTime;
                    CalculationResult._PeakArea = PeakArea;
                    CalculationResult._StandardDeviation = sd * UtilitiesForDataPoints.SDCalcFactor;
                    CalculationResult._Min = min;
                    CalculationResult._Max = max;
                    CalculationResult._BaselineNoise = baseline;
                    RaiseCalculatedResultsChangedEvent();
                    break;

                default:
                    return;
            }
        }

        #region Balanced Readings processing

        /// <summary>
        /// Computes min, max and SD over the whole balanced curve and stores them through
        /// SetBalancedCalcResults; a missing Balanced entry throws KeyNotFoundException, which is
        /// logged.
        /// </summary>
        public bool BalancedReadingsStandardDeviationAndMaxAndMin()
        {
            var result = false;

            try
            {
                UtilitiesForDataPoints.StandardDeviationAndMaxMin(Curves[ChartCurveLegendNameList[(int)ChartCurveType.Balanced]],
                    out double minValue, out double maxValue, out double standardDeviation, false, out IList<double> _, out IList<double> _);
                SetBalancedCalcResults(minValue, maxValue, standardDeviation);
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);
            }

            return result;
        }

        /// <summary>
        /// Writes into the readings result, not the balanced one, so OnCalculatedResultsChanged
        /// subscribers see balanced figures together with the readings figures.
        /// </summary>
        public void SetBalancedCalcResults(double balancedMin, double balancedMax, double balancedSD)
        {
            if (CalculationResult == null)
                CalculationResult = new CalcuResultsOf26002700();

            //Calc balanced SD & Min & Max
            CalculationResult._BalancedTotalMin = balancedMin;
            CalculationResult._BalancedTotalMax = balancedMax;
            CalculationResult._BalancedStandardDeviation = balancedSD * UtilitiesForDataPoints.SDCalcFactor;
            RaiseCalculatedResultsChangedEvent();
        }

        /// <summary>
        /// Returns true whenever GenerateBalancedReadings does not throw, whatever it returned.
        /// </summary>
        public bool ProcessBalancedReadings(bool isBalanced)
        {
            var result = false;

            try
            {
                GenerateBalancedReadings();
                result = true;
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);
            }

            return result;
        }

        /// <summary>
        /// The result curve will be always balanced weather IsAUtoBalanced is true.
        /// </summary>
        /// <returns></returns>
        private bool GenerateBalancedReadings()
        {
            var result = false;

            // An existing balanced curve is kept, so balancing runs once per data set;
            // CleanDataPointsAndCharts drops it, and the next call rebuilds it.
            Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Balanced], out DataPoints balancedReadings);
            if (balancedReadings != null)
            {
                return true;
            }

            Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Readings], out DataPoints originalReadings);
            // BalanceReadingsFilter builds the curve from the readings with a setting of 50; on
            // success it is stored and its statistics computed.
            if (originalReadings != null &&
                BalanceReadingsFilter.CalcBalanceReadings(
                    originalReadings, out balancedReadings,
                    50,
                    ChartCurveType.Balanced))
            {
                try
                {
                    Curves.Add(ChartCurveLegendNameList[(int)ChartCurveType.Balanced], balancedReadings);
                }
                catch (Exception e)
                {
                    DebugTools.HandleException(e);
                }

                BalancedReadingsStandardDeviationAndMaxAndMin();
                result = true;
            }

            return result;
        }

        #endregion
        #endregion
        #region Live simple moving average calculating

        private double CalcLiveSimpleMovingAverage_total { get; set; }

        /// <summary>
        /// Simple moving average over the last numberOfPoints inputs, kept as a running total. With
        /// 3 points, inputs 1, 2, 3, 4 give 1, 1.5, 2 and then (6 + 4 − 1) / 3 = 3. Before the
        /// window fills, the average is over the inputs seen so far.
        /// </summary>
        public double CalcLiveSimpleMovingAverage(double input, int numberOfPoints, bool isANewCalc)
        {
            var output = double.NaN;

            if (isANewCalc)
            {
                CalcLiveSimpleMovingAverage_total = 0.0;
                CalcLiveSimpleMovingAverage_dataArray.Clear();
            }

            CalcLiveSimpleMovingAverage_dataArray.Add(input);

            if (CalcLiveSimpleMovingAverage_dataArray.Count < numberOfPoints)
            {
                CalcLiveSimpleMovingAverage_total += input;
                output = CalcLiveSimpleMovingAverage_total / CalcLiveSimpleMovingAverage_dataArray.Count;
            }
            else if (CalcLiveSimpleMovingAverage_dataArray.Count == numberOfPoints)
            {
                CalcLiveSimpleMovingAverage_total += input;
                output = CalcLiveSimpleMovingAverage_total / numberOfPoints;
            }
            else
            {
                // Adds the new value and takes out the oldest before dropping it from the list, so
                // the total always matches the window.
                CalcLiveSimpleMovingAverage_total = CalcLiveSimpleMovingAverage_total + input - CalcLiveSimpleMovingAverage_dataArray[0];
                CalcLiveSimpleMovingAverage_dataArray.RemoveAt(0);
                output = CalcLiveSimpleMovingAverage_total / numberOfPoints;
            }

            return output;
        }

        public void CalcOfflineSimpleMovingAverage(int numberOfPoints)
        {
            ThreadingTools.StartThreadWithABusyForm(() => CalcOfflineSimpleMovingAverageThread(numberOfPoints),
                "Calculating Moving Average...", FormBusy.WaitingPeriodUnit.None);
        }

        /// <summary>
        /// Rebuilds the whole moving average curve from the readings; with fewer readings than
        /// numberOfPoints nothing changes. The series are not rebound until the next page change.
        /// </summary>
        protected void CalcOfflineSimpleMovingAverageThread(int numberOfPoints)
        {
            var readingsPoints = Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]];
            var maPoints = Curves[ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]];

            try
            {
                if (readingsPoints.Count >= numberOfPoints)
                {
                    // A fresh curve keeps the overview levels that Clear would drop.
                    maPoints = new DataPoints(MiniatureLevelsDefinition) { Name = maPoints.Name, Color = maPoints.Color };
                    // The dictionary entry is replaced, so any reference to the previous MA
                    // DataPoints still holds the old data.
                    Curves[ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]] = maPoints;

                    var isANewCalc = true;

                    var countOfPoints = readingsPoints.Count;
                    for (var i = 0; i < countOfPoints; i++)
                    {
                        var item = readingsPoints[i];
                        if (item != null)
                        {
                            var outPointY = CalcLiveSimpleMovingAverage(item.Y, numberOfPoints, isANewCalc);

                            if (!double.IsNaN(outPointY))
                            {
                                maPoints.AddXY(item.X, outPointY);  //Live simple moving average
                            }
                            else
                            {
                                DebugTools.HandleExceptionWithExtraMessage("Wrong MA calculating...", null);
                            }
                        }
                        else
                        {
                            DebugTools.HandleExceptionWithExtraMessage("Wrong MA calculating...", null);
                        }

                        // Only the first readings point resets the average window.
                        isANewCalc = false;
                    }
                }
            }
            catch (Exception e)
            {
                DebugTools.HandleException(e);
            }
        }

        /// <summary>
        /// 计算指数移动平均
        /// </summary>
        /// <remarks>prevEMA(N-1)+F*(Data(N)-prevEMA(N-1))</remarks>
        /// <param name="previous">the old one filtered value.</param>
        /// <param name="current">the new value.</param>
        /// <param name="factor">the weight for the new without filtering of the old one</param>
        /// <returns>filtered value by EMA.</returns>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static double CalcLiveExponentialMovingAverage(double previous, double current, double factor)
        {
            if (double.IsNaN(previous))
            {
                return current;
            }
            // Weighted step toward the new value: previous 1, current 3, factor 0.25 gives 1.5.
            return previous + (factor * (current - previous));
        }
        #endregion

        #region Peak end point editing function group

        public void SafeAddPeakEndMarkers()
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke((Action)(() => SafeAddPeakEndMarkers()));
                return;
            }

            // Markers are only drawn for browsed pages, because live pages keep changing their
            // point indices.
            if (IsChartShowingLiveData) return;
            var dataPoints = chart1.Series[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Points;
            // Reads the curve by the literal key "Readings", which must equal the readings legend
            // name or the indexer throws.
            var peaks = Curves["Readings"].Peaks;

            AddPeakEndMarkers(dataPoints, peaks);
        }

        private void AddPeakEndMarkers(DataPointCollection dataPoints, List<SamplePeak> peaks)
        {
            // Clears every marker on the page first, so hover diamonds and markers of earlier
            // pages disappear.
            foreach (var p in dataPoints)
            {
                p.MarkerStyle = MarkerStyle.None;
            }

            if (peaks != null && dataPoints != null && peaks.Count >= 1 && dataPoints.Count >= 1)
            {
                for (var i = 0; i < peaks.Count; i++)
                {
                    // A peak is marked only when both of its ends are within the displayed points.
                    var begin = ToChartPointIndex(peaks[i].BeginningPosCustomized);
                    // Raw peak positions are converted to indices on the shown page; ends off the
                    // page fall outside the checked range and are skipped.
                    var end = ToChartPointIndex(peaks[i].EndingPosCustomized);
                    if (begin > -1 && dataPoints.Count > begin && dataPoints.Count > end)
                    {
                        AddAPeakEndUnHoverMarker(dataPoints[begin], true);
                        AddAPeakEndUnHoverMarker(dataPoints[end], false);
                    }
                }
            }
        }

        private void AddPeakEndHoverMakers(DataPoints dataPoints, List<SamplePeak> peaks, HitTestResult hitTestResult)
        {
            // A peak end under the mouse gets a navy diamond and a hand cursor, drawn over the red
            // crosses.
            if (CheckIfHitsEndOfPeaks(dataPoints, peaks, hitTestResult, out var _, out var _))
            {
                chart1.Cursor = Cursors.Hand;
                AddAPeakEndHoverMarker((ChartDataPoint)hitTestResult.Object);
            }
        }

        private static void AddAPeakEndUnHoverMarker(ChartDataPoint dataPoint, bool isBeginning)
        {
            dataPoint.MarkerStyle = MarkerStyle.Cross;
            dataPoint.MarkerColor = Color.Red;
            dataPoint.MarkerSize = 15;
        }

        private static void AddAPeakEndHoverMarker(ChartDataPoint dataPoint)
        {
            dataPoint.MarkerStyle = MarkerStyle.Diamond;
            dataPoint.MarkerColor = Color.Navy;
            dataPoint.MarkerSize = 15;
        }

        /// <summary>
        /// Moves the dragged end of the peak to the raw index under the mouse if the peak keeps at
        /// least the detection minimum of points and stays inside its retention area; otherwise
        /// nothing changes. Each accepted move raises CustomizedPeakChanged with a Clone.
        /// </summary>
        private void DragAndDropPeakEndMarker(DataPoints points, List<SamplePeak> peaks, HitTestResult hitTestResult)
        {
            var samplePeak = peaks[CurrentDraggingSamplePeakEndPoint.SamplePeakIndex];
            var retentionArea = GetRetentionAreaByPeakBeginPos(points, samplePeak.BeginningPosCustomized);
            var retentionAreas = points.RetentionPeakAreas;

            // The hit chart index is turned into a raw index: chart index 3 with offset 40 and 5
            // raw points per chart point gives (3 + 40) * 5 = 215.
            var newPointIndex = ToRawPointIndex(hitTestResult.PointIndex > -1 ? hitTestResult.PointIndex : 0);

            if (retentionArea != null)
            {
                if (CurrentDraggingSamplePeakEndPoint.IsPeakBeginning)
                {
                    // With a minimum of 5 points and the end at 100, the beginning may move up to
                    // 96, since 100 − 96 = 4.
                    if (samplePeak.EndingPosCustomized - newPointIndex >= DetectPeak.DefaultMinimumPointsForDetectingPeak - 1
                        && newPointIndex >= retentionArea.PeakStartIndex)
                    {
                        samplePeak.BeginningPosCustomized = newPointIndex;

                        #region Baseline changed

                        AddBaselineInterpolations(retentionAreas);

                        #endregion

                        RaiseCustomizedPeakChangedEvent((SamplePeak)samplePeak.Clone());
                    }
                }
                else
                {
                    if (newPointIndex - samplePeak.BeginningPosCustomized >= DetectPeak.DefaultMinimumPointsForDetectingPeak - 1
                        && newPointIndex <= retentionArea.PeakEndIndex)
                    {
                        #region Baseline changed

                        AddBaselineInterpolations(retentionAreas);

                        #endregion

                        samplePeak.EndingPosCustomized = newPointIndex;
                        RaiseCustomizedPeakChangedEvent((SamplePeak)samplePeak.Clone());
                    }
                }
            }
        }

        /// <summary>
        /// Find and update the interpolations that cross the retention areas by 2 points: 1: begin of the retention area, 2: "EndofPeak" Position of the Retention area.
        /// </summary>
        /// <param name="retentionAreas"></param>
        public void AddBaselineInterpolations(List<PresetPeakAreaPosition> retentionAreas)
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke((Action)(() => AddBaselineInterpolations(retentionAreas)));
                return;
            }

            // For each peak whose ends lie inside the readings, builds a two-point straight line
            // from its beginning to its end, named after its retention area or "Peak n", then
            // replaces all baseline series with these lines.
            var readingPeaks = ReadingCurvePoints.Peaks;
            List<DataPoints> baselineList = new List<DataPoints>();
            for (var i = 0; i < readingPeaks.Count; ++i)
            {
                if (ReadingCurvePoints.Count > readingPeaks[i].BeginningPosCustomized &&
                        ReadingCurvePoints.Count > readingPeaks[i].EndingPosCustomized)
                {
                    DataPoints intBaseline = new DataPoints();
                    intBaseline.AddXY(ReadingCurvePoints[readingPeaks[i].BeginningPosCustomized].X,
                        ReadingCurvePoints[readingPeaks[i].BeginningPosCustomized].Y);

                    intBaseline.AddXY(ReadingCurvePoints[readingPeaks[i].EndingPosCustomized].X,
                        ReadingCurvePoints[readingPeaks[i].EndingPosCustomized].Y);

                    baselineList.Add(intBaseline);

                    var retentionArea = GetRetentionAreaByPeakBeginPos(ReadingCurvePoints, readingPeaks[i].BeginningPosCustomized);
                    intBaseline.Name = retentionArea != null && !string.IsNullOrWhiteSpace(retentionArea.PeakAreaName) ?
                        retentionArea.PeakAreaName : $"Peak {i + 1}";
                }
            }

            AddBaselines(baselineList, false, ChartDashStyle.Dash, 2);
        }

        /// <summary>
        /// Returns the first retention area whose inclusive start and end contain the index, or
        /// null when none does.
        /// </summary>
        private static PresetPeakAreaPosition GetRetentionAreaByPeakBeginPos(DataPoints points, int pointIndex)
        {
            for (var i = 0; i < points.RetentionPeakAreas.Count; i++)
            {
                if (pointIndex >= points.RetentionPeakAreas[i].PeakStartIndex &&
                    pointIndex <= points.RetentionPeakAreas[i].PeakEndIndex)
                {
                    return points.RetentionPeakAreas[i];
                }
            }

            return null;
        }

        #endregion

        #region Event handling group
        public void ChartFor26002700_SizeChanged(object sender, EventArgs e)
        {
            ReLayout();
        }

        public void HScrollBarChartX_Scroll(object sender, ScrollEventArgs e)
        {
            // Paging happens only at the end of a scroll, when the new and old values match. It is
            // skipped if that old value was already handled, so repeated events do not page twice.
            // Mono reports no old value (-1); its EndScroll, which ends each click and drag, counts
            // as the event whose values match.
            var oldValue = e.OldValue < 0 && e.Type == ScrollEventType.EndScroll ? e.NewValue : e.OldValue;
            // Pages only when the old value differs from the last one handled.
            if (PreviousHScrollOldValue != oldValue)
            {
                //End Scroll
                if (e.NewValue == oldValue)
                {
                    HScrollBarChartXScrollHandler();
                }

                PreviousHScrollOldValue = oldValue;
            }
        }

        /// <summary>
        /// Any page before the last ends live display; the last page shows live data only while the
        /// instrument is polling.
        /// </summary>
        public void HScrollBarChartXScrollHandler()
        {
            if (hScrollBarChartX.Value < hScrollBarChartX.Maximum)
            {
                IsChartShowingLiveData = false;
                PagingChart(hScrollBarChartX.Value, IsChartShowingLiveData);
            }
            else
            {
                IsChartShowingLiveData = IsInstrumentPolling;
                PagingChart(hScrollBarChartX.Value, IsChartShowingLiveData);
            }
        }

        public void CustomizedMSChartAxisViewChanged(object sender, ViewEventArgs e)
        {
            AutoSetChartYScaleForAxisViewChange();
        }

        /// <summary>
        /// During a drag, zoom and range selection are switched off so the mouse only moves the
        /// peak end; afterwards they return to the EnableZoom setting.
        /// </summary>
        public void Chart1MouseMove(object sender, MouseEventArgs e)
        {
            if (IsDraggingPoint)
            {
                chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = false;
                chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = false;
                chart1.ChartAreas[0].AxisX.ScaleView.Zoomable = false;
                chart1.ChartAreas[0].AxisY.ScaleView.Zoomable = false;
            }
            else
            {
                chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = _currentEnableZoomStatus;
                chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = _currentEnableZoomStatus;
                chart1.ChartAreas[0].AxisX.ScaleView.Zoomable = _currentEnableZoomStatus;
                chart1.ChartAreas[0].AxisY.ScaleView.Zoomable = _currentEnableZoomStatus;
            }

            ChartPointCheck(sender, e);
        }

        private void Chart1MouseDown(object sender, MouseEventArgs e)
        {
            HandleMouseDown(sender, e);
        }

        private void Chart1MouseUp(object sender, MouseEventArgs e)
        {
            HandleMouseUp(sender, e);
        }

        /// <summary>
        /// A left click reports the last hovered point, if any, through CursorPointsChanged.
        /// </summary>
        private void Chart1_MouseClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                PickACursor();
            }
        }
        #endregion

        #region Pick a Cursor
        private void PickACursor()
        {
            if (_currentCursorPoint.X > double.MinValue)
            {
                RaiseCursorPointsChangedEvent();
            }
        }
        #endregion

        #region Chart point check

        /// <summary>
        /// On browsed pages, hit-tests the mouse position against data points; for a readings point
        /// it handles dragging and peak markers, shows the value tooltip, remembers the point and
        /// moves both cursors to it.
        /// </summary>
        private void ChartPointCheck(object sender, MouseEventArgs e)
        {
            if (IsChartShowingLiveData) return;

            // Both the data and the series are looked up by the literal name "Readings".
            var dataPoints = Curves["Readings"];
            var points = chart1.Series[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Points;
            var peaks = Curves["Readings"].Peaks;

            if (points.Count > 0 & dataPoints.Count > 0)
                try
                {
                    if (ChartPointCheck_PreviousPos == e.Location)
                        return;

                    HideChartToolTip();

                    ChartPointCheck_CurrentPos = e.Location;

                    try
                    {
                        foreach (var hit in chart1.HitTest(ChartPointCheck_CurrentPos.X,
                            ChartPointCheck_CurrentPos.Y, false, ChartElementType.DataPoint))
                        {
                            // Hits on other series only reset the mouse cursor to the arrow.
                            if (hit.ChartElementType == ChartElementType.DataPoint && hit.Series.Name == "Readings")
                            {
                                var point = (ChartDataPoint)hit.Object;
                                if (point != null)
                                {
                                    if (ShowPeakMarkerWhenHover)
                                    {
                                        if (IsDraggingPoint)
                                        {
                                            DragAndDropPeakEndMarker(dataPoints, peaks, hit);
                                        }

                                        AddPeakEndMarkers(points, peaks);
                                        AddPeakEndHoverMakers(dataPoints, peaks, hit);
                                    }

                                    var pixelX = hit.ChartArea.AxisX.ValueToPixelPosition(point.XValue);
                                    var pixelY = hit.ChartArea.AxisY.ValueToPixelPosition(point.YValues[0]);

                                    //Mouse text.
                                    if (ShowHitTestHintToolTip)
                                    {
                                        var str = "X="
                                            + DateTime.FromOADate(point.XValue).ToString(DefaultChartDateTimeFormat)
                                            + ",  Y=" + point.YValues[0].ToString("F6");
                                        ChartToolTip.Show(str, chart1,
                                            new Point(ChartPointCheck_CurrentPos.X + 10, ChartPointCheck_CurrentPos.Y - 25));
                                    }

                                    // Kept so a later left click can report this point through
                                    // PickACursor.
                                    _currentCursorPoint.CopyFrom(point.XValue, point.YValues[0]);

                                    //Updating the position of the cursor.
                                    chart1.ChartAreas[0].CursorX.SetCursorPixelPosition(
                                        new PointF((float)pixelX, (float)pixelY), true);
                                    chart1.ChartAreas[0].CursorY.SetCursorPixelPosition(
                                        new PointF((float)pixelX, (float)pixelY), true);
                                }
                            }
                            else
                            {
                                chart1.Cursor = Cursors.Arrow;
                            }
                        }
                    }
                    catch (Exception exception)
                    {
                        DebugTools.HandleException(exception);
                    }

                    // Recorded after the hit test so the same position is not tested again.
                    ChartPointCheck_PreviousPos = ChartPointCheck_CurrentPos;
                }
                catch (Exception exception)
                {
                    DebugTools.HandleException(exception);
                }
        }

        private void HandleMouseDown(object sender, MouseEventArgs e)
        {
            // Grabs a peak end when the press lands on it; otherwise the press goes to the chart's
            // own zoom and selection.
            var dataPoints = Curves["Readings"];
            var peaks = dataPoints.Peaks;
            var hitTestResult = chart1.HitTest(e.Location.X, e.Location.Y, false);

            if (CheckIfHitsEndOfPeaks(dataPoints, peaks, hitTestResult, out var index, out var isPeakBeginning))
            {
                IsDraggingPoint = true;
                CurrentDraggingSamplePeakEndPoint.Set(index, isPeakBeginning);
            }
        }

        /// <summary>
        /// Any release ends the drag and clears the stored peak end, whether or not one was
        /// grabbed.
        /// </summary>
        private void HandleMouseUp(object sender, MouseEventArgs e)
        {
            IsDraggingPoint = false;
            CurrentDraggingSamplePeakEndPoint.Init();
        }

        /// <summary>
        /// Finds the first peak with an end at the hit chart point. The hit index is clamped to the
        /// raw point count. A hit on an axis selects the first peak whose beginning maps to chart
        /// index 0, so a beginning sitting on the axis can still be grabbed.
        /// </summary>
        private bool CheckIfHitsEndOfPeaks(DataPoints points, List<SamplePeak> peaks, HitTestResult hitTestResult,
            out int samplePeakIndex, out bool isPeakBeginning)
        {
            var index = hitTestResult.PointIndex > -1 ? hitTestResult.PointIndex : 0;

            if (index > points.Count - 1)
            {
                index = points.Count - 1;
            }

            for (var i = 0; i < peaks.Count; i++)
            {
                var begin = ToChartPointIndex(peaks[i].BeginningPosCustomized);
                var end = ToChartPointIndex(peaks[i].EndingPosCustomized);

                if (begin == 0 &&
                    hitTestResult.ChartElementType == ChartElementType.Axis)
                {
                    samplePeakIndex = i;
                    isPeakBeginning = true;
                    return true;
                }

                if (hitTestResult.ChartElementType == ChartElementType.DataPoint)
                    if (begin == index || end == index)
                    {
                        samplePeakIndex = i;
                        isPeakBeginning = begin == index;
                        return true;
                    }
            }

            samplePeakIndex = -1;
            isPeakBeginning = false;
            return false;
        }

        /// <summary>
        /// Errors from hiding the tooltip are logged, so the caller's hit test still runs.
        /// </summary>
        public void HideChartToolTip()
        {
            try
            {
                ChartToolTip.Hide(chart1);
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);
            }
        }

        #endregion

        #region Historical data
        /// <summary>
        /// On cancel the out names stay empty and the result is false.
        /// </summary>
        public bool BrowseAndLoadHistoricalDataToPMTChart(int numberOfPointsForMA,
            out string currentRAWFileName, out string currentRawPathName,
            bool showPeakMarkerWhenHover = false, bool showHitTestHintToolTip = true)
        {
            var result = false;

            currentRAWFileName = string.Empty;
            currentRawPathName = string.Empty;
            NumberOfPointsForMA_Calc = numberOfPointsForMA;

            using (var openFileDialog1 = new OpenFileDialog())
            {
                openFileDialog1.Filter = "2600/2700 RAW files (*.RAW)|*.RAW|All files (*.*)|*.*";
                openFileDialog1.FilterIndex = 1;
                openFileDialog1.RestoreDirectory = true;

                if (openFileDialog1.ShowDialog() == DialogResult.OK)
                {
                    result = AddHistoricalDataFromFile(numberOfPointsForMA, openFileDialog1.FileName,
                        out currentRAWFileName, out currentRawPathName, showPeakMarkerWhenHover, showHitTestHintToolTip);
                }
            }

            return result;
        }

        /// <summary>
        /// Resets all data, reads the file in the busy-form helper, balances it and shows page 0.
        /// CleanScrollBar sets the scroll maximum back to 0, so _PagingChart sets it again to count
        /// / page size. Always returns true.
        /// </summary>
        public bool AddHistoricalDataFromFile(int numberOfPointsForMA, string rawFileName,
            out string currentRAWFileName, out string currentRawPathName,
            bool showPeakMarkerWhenHover = false, bool showHitTestHintToolTip = true)
        {
            currentRAWFileName = Path.GetFileName(rawFileName);
            currentRawPathName = Path.GetDirectoryName(rawFileName) ?? string.Empty;

            CleanDataPointsAndCharts();

            ThreadingTools.StartThreadWithABusyForm(() => ReadHistoricalDataFromFile(numberOfPointsForMA, rawFileName),
                "Loading RAW data...", FormBusy.WaitingPeriodUnit.None);

            if (Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Count > (int)ChartPageSize)
            {
                hScrollBarChartX.Maximum =
                    Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Count / (int)ChartPageSize +
                    1;
            }

            ThreadingTools.StartThreadWithABusyForm(() => { ProcessBalancedReadings(IsAutoBalanced); },
                "Balancing curves...", FormBusy.WaitingPeriodUnit.None);

            CleanScrollBar();

            PagingChart(0);

            ShowPeakMarkerWhenHover = showPeakMarkerWhenHover;
            ShowHitTestHintToolTip = showHitTestHintToolTip;

            return true;
        }

        /// <summary>
        /// Reads one number per line until end of file or the first blank line. Each value is
        /// divided by 1000, so a line of 1234 gives 1.234; double.TryParse follows the current
        /// culture's decimal separator.
        /// </summary>
        private void ReadHistoricalDataFromFile(int numberOfPointsForMA, string rawFileName)
        {
            try
            {
                using (var reader = new StreamReader(rawFileName))
                {
                    var line = reader.ReadLine();
                    double y = 0.0;
                    ChartStartTime = DefaultChartStartTime;
                    var counter = 0;

                    var isANewCalc = true;
                    while (!string.IsNullOrWhiteSpace(line))
                    {
                        // X is the start time plus counter divided by the points-per-second
                        // constant, in seconds; rejected lines do not advance the counter, so the
                        // time axis has no gaps.
                        var chartXValue = ChartStartTime.AddSeconds(counter / NumberOfPointsPerSecondFor26002700)
                                    .ToOADate();

                        if (double.TryParse(line, out y))
                        {
                            var newY = y / 1000;
                            counter++;

                            Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].AddXY(chartXValue, newY);

                            var maY = CalcLiveSimpleMovingAverage(newY, numberOfPointsForMA, isANewCalc); //Live simple moving average
                            Curves[ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]].AddXY(chartXValue, maY);
                        }
                        else
                        {
                            // Unparsable lines are logged and skipped; reading continues with the
                            // next line.
                            DebugTools.HandleException(new InvalidDataException(
                                new StringBuilder().Append($"Invalid data '{line}' at \r\n")
                                    .Append($"line {counter + 1}\r\n")
                                    .Append($"in file {rawFileName}")
                                    .ToString()));
                        }

                        isANewCalc = false;
                        line = reader.ReadLine();
                    }
                }
            }
            catch (ArgumentOutOfRangeException e)
            {
                DebugTools.HandleException(e);
            }
        }
        #endregion

        #region Load/Save raw data files
        public bool BrowseAndLoadHistoricalDataToDataPoints(
            out string currentRAWFileName, out string currentRawPathName,
            out DataPoints rawOutput, out DataPoints smoothedOutput,
            ParametersSmoothing smoothingParameters = null
            )
        {
            var result = false;

            currentRAWFileName = string.Empty;
            currentRawPathName = string.Empty;
            rawOutput = null;
            smoothedOutput = null;

            // Without smoothing parameters the default MA length from DetectPeak is stored.
            NumberOfPointsForMA_Calc = smoothingParameters == null ? DetectPeak.DefaultMANumberOfPoints : smoothingParameters.NumberOfPointsForMA;

            using (var openFileDialog1 = new OpenFileDialog())
            {
                openFileDialog1.Filter = "2600/2700 RAW files (*.RAW)|*.RAW|All files (*.*)|*.*";
                openFileDialog1.FilterIndex = 1;
                openFileDialog1.RestoreDirectory = true;

                if (openFileDialog1.ShowDialog() == DialogResult.OK)
                {
                    currentRAWFileName = Path.GetFileName(openFileDialog1.FileName);
                    currentRawPathName = Path.GetDirectoryName(openFileDialog1.FileName);
                    result = LoadHistoricalDataFromFileToDataPoints(openFileDialog1.FileName, out rawOutput, out smoothedOutput, smoothingParameters);
                }
            }

            return result;
        }

        /// <summary>
        /// Reads the file like ReadHistoricalDataFromFile into new DataPoints instead of the chart.
        /// Without smoothing parameters both outputs are the same object; with them rawOutput keeps
        /// the values and smoothedOutput the MA or EMA result.
        /// </summary>
        private bool LoadHistoricalDataFromFileToDataPoints(string rawFileName, out DataPoints rawOutput, out DataPoints smoothedOutput, ParametersSmoothing smoothingParameters = null)
        {
            var result = false;

            smoothedOutput = null;
            rawOutput = null;

            try
            {
                using (var reader = new StreamReader(rawFileName))
                {
                    var line = reader.ReadLine();
                    double y = 0.0;
                    ChartStartTime = DefaultChartStartTime;
                    var counter = 0;

                    var isANewCalc = true;

                    var yMAsurface = double.NaN;
                    
                    var yEMAsurface = double.NaN;
                    

                    var isFiltered = smoothingParameters != null;

                    smoothedOutput = new DataPoints();
                    // Sharing one object means a caller changing rawOutput also changes
                    // smoothedOutput when no smoothing was asked for.
                    rawOutput = isFiltered ? new DataPoints() : smoothedOutput;

                    while (!string.IsNullOrWhiteSpace(line))
                    {
                        var chartXValue = ChartStartTime.AddSeconds(counter / NumberOfPointsPerSecondFor26002700)
                            .ToOADate();

                        if (double.TryParse(line, out y))
                        {
                            var originalY = y / 1000.0;

                            counter++;

                            if (isFiltered)
                            {
                                #region Smoothing filter
                                if (smoothingParameters?.SmoothingMethod == SmoothingMethod.MovingAverage)
                                {
                                    // An MA length of 1 or less passes the values through.
                                    if (smoothingParameters.NumberOfPointsForMA > 1)
                                    {
                                        yMAsurface = CalcLiveSimpleMovingAverage(originalY,
                                            smoothingParameters.NumberOfPointsForMA, isANewCalc); //Live simple moving average
                                    }
                                    else
                                    {
                                        yMAsurface = originalY;
                                    }
                                }
                                else if (smoothingParameters?.SmoothingMethod == SmoothingMethod.ExponentialMovingAverage)
                                {
                                    // The previous argument is the prior smoothed output held
                                    // in yEMAsurface. It starts as NaN, so the first value
                                    // passes through.
                                    yMAsurface =
                                        CalcLiveExponentialMovingAverage(yEMAsurface, originalY, smoothingParameters.FactorOfEMA);
                                }
                                else
                                {
                                    yMAsurface = originalY;
                                }
                                // Kept as the EMA's previous value for the next line.
                                yEMAsurface = yMAsurface;
                                #endregion

                                rawOutput.AddXY(chartXValue, originalY);
                                smoothedOutput.AddXY(chartXValue, yMAsurface);

                                isANewCalc = false;
                            }
                            else
                            {
                                smoothedOutput.AddXY(chartXValue, originalY);
                            }

                            
                        }
                        else
                        {
                            DebugTools.HandleException(new InvalidDataException(
                                new StringBuilder().Append($"Invalid data '{line}' at \r\n")
                                    .Append($"line {counter + 1}\r\n")
                                    .Append($"in file {rawFileName}")
                                    .ToString()));
                        }

                        line = reader.ReadLine();
                    }
                }

                // Only ArgumentOutOfRangeException is caught; other exceptions, such as a missing
                // file from StreamReader, reach the caller.
                result = true;
            }
            catch (ArgumentOutOfRangeException e)
            {
                DebugTools.HandleException(e);
            }

            return result;
        }

        /// <summary>
        /// Like AddHistoricalDataFromFile but from DataPoints: null returns false, otherwise
        /// everything is reset, loaded, balanced and page 0 shown, and the result is true.
        /// </summary>
        public bool AddHistoricalDataFromDataPoints(int numberOfPointsForMA, DataPoints input, bool showPeakMarkerWhenHover = true, bool showHitTestHintToolTip = true)
        {
            if (input == null)
            {
                return false;
            }

            CleanDataPointsAndCharts();
            GC.Collect();

            ThreadingTools.StartThreadWithABusyForm(
                () => ReadHistoricalDataFromDataPoints(numberOfPointsForMA, input),
                "Loading RAW data...", FormBusy.WaitingPeriodUnit.None);

            if (Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Count > (int)ChartPageSize)
            {
                hScrollBarChartX.Maximum =
                    Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Count / (int)ChartPageSize +
                    1;
            }

            ThreadingTools.StartThreadWithABusyForm(
                () => { ProcessBalancedReadings(IsAutoBalanced); }, "Balancing curves...",
                FormBusy.WaitingPeriodUnit.None);

            CleanScrollBar();

            PagingChart(0);

            ShowPeakMarkerWhenHover = showPeakMarkerWhenHover;
            ShowHitTestHintToolTip = showHitTestHintToolTip;

            return true;
        }

        /// <summary>
        /// X values are rebuilt from the point index and the start time, so the input's own X
        /// values are not used; its peaks and retention areas are copied onto the readings curve.
        /// </summary>
        private void ReadHistoricalDataFromDataPoints(int numberOfPointsForMA, DataPoints input)
        {
            if (input == null) return;

            try
            {
                ChartStartTime = DefaultChartStartTime;

                bool isANewCalc = true;

                var totalCount = input.Count;
                for (int i = 0; i < totalCount; i++)
                {
                    var chartXValue = ChartStartTime.AddSeconds(i / NumberOfPointsPerSecondFor26002700).ToOADate();
                    Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].AddXY(chartXValue, input[i].Y);

                    var yMA = CalcLiveSimpleMovingAverage(input[i].Y, numberOfPointsForMA, isANewCalc); //Live simple moving average
                    Curves[ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]].AddXY(chartXValue, yMA);
                    isANewCalc = false;
                }
                Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Peaks.AddRange(input.Peaks);
                Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].SetRetentionPeakAreas(input.RetentionPeakAreas);
            }
            catch (ArgumentOutOfRangeException e)
            {
                DebugTools.HandleException(e);
            }
        }

        /// <summary>
        /// Loads every chosen file in dialog order and skips the ones that fail; returns true when
        /// at least one file loaded.
        /// </summary>
        public bool BrowseAndLoadMultiHistoricalDataIntoDataPoints(
            out List<string> fileNames,
            out List<DataPoints> rawOutputs,
            out List<DataPoints> smoothOutput,
            ParametersSmoothing smoothingParameters = null)
        {
            fileNames = new List<string>();
            rawOutputs = new List<DataPoints>();
            smoothOutput = new List<DataPoints>();

            using (var dialog = new OpenFileDialog())
            {
                dialog.Filter = "2600/2700 RAW files (*.RAW)|*.RAW|All files (*.*)|*.*";
                dialog.FilterIndex = 1;
                dialog.RestoreDirectory = true;
                dialog.Multiselect = true;

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    if (dialog.FileNames != null &&
                        dialog.FileNames.Length != 0)
                    {
                        fileNames.AddRange(dialog.FileNames);
                        for (int i = 0; i < fileNames.Count; ++i)
                        {
                            if (LoadHistoricalDataFromFileToDataPoints(fileNames[i], out DataPoints rawOutput,
                                out DataPoints smoothedOutput, smoothingParameters))
                            {
                                if (rawOutput != null)
                                {
                                    rawOutputs.Add(rawOutput);
                                }

                                if (smoothedOutput != null)
                                {
                                    smoothOutput.Add(smoothedOutput);
                                }
                            }
                        }
                    }
                }
            }

            return rawOutputs.Count > 0;
        }

        /// <summary>
        /// Shows several curves one after another as a single readings curve, with strip lines for
        /// their preset areas, then either picks the best fitting page size or shows page 0.
        /// </summary>
        public bool AddMultiHistoricalDataFromDataPoints(
            List<DataPoints> inputList,
            List<List<PresetPeakAreaPosition>> positionsOfPresetPeakAreas = null,
            List<List<StripLineOfCurveStyle>> stripLineOfCurveStylesOfPresetPeakAreas = null,
            bool autoChoosePageSize = true, bool showPeakMarkerWhenHover = false, bool showHitTestHintToolTip = true)
        {
            if (inputList == null)
            {
                return false;
            }

            CleanDataPointsAndCharts();
            GC.Collect();

            ThreadingTools.StartThreadWithABusyForm(
                () => LoadMultiDataPointsIntoChart(inputList, positionsOfPresetPeakAreas, stripLineOfCurveStylesOfPresetPeakAreas),
                "Loading RAW data...", FormBusy.WaitingPeriodUnit.None);

            if (Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Count > (int)ChartPageSize)
            {
                hScrollBarChartX.Maximum =
                    Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].Count / (int)ChartPageSize +
                    1;
            }

            CleanScrollBar();

            // Auto choose the paging mode
            if (autoChoosePageSize)
            {
                // Chooses a page size from the total point count and shows page 0 without entering
                // live mode.
                ChangeChartPageSize(GetTheBestFitPageIndex(ReadingCurvePoints.Count), false);
            }
            else PagingChart(0);

            ShowPeakMarkerWhenHover = showPeakMarkerWhenHover;
            ShowHitTestHintToolTip = showHitTestHintToolTip;

            return true;
        }

        private MarkedArea CurrentMarkedArea { get; set; }
        /// <summary>
        /// Appends each input after the previous ones and copies the same Y values into the
        /// MovingAverage curve, so no smoothing is applied. Each preset area becomes a strip line
        /// offset by the points of the earlier inputs.
        /// </summary>
        public bool LoadMultiDataPointsIntoChart(List<DataPoints> inputList,
            List<List<PresetPeakAreaPosition>> positionsOfPresetPeakAreas = null,
            List<List<StripLineOfCurveStyle>> stripLineOfCurveStylesOfPresetPeakAreas = null)
        {
            if (inputList == null || inputList.Count < 1) return false;

            ChartStartTime = DefaultChartStartTime;

            var countOfPointsIndex = 0;
            double chartXValue;

            MarkedArea markedArea = new MarkedArea();

            for (var counter = 0; counter < inputList.Count; counter++)
            {
                var inputItem = inputList[counter];
                if (inputItem != null)
                {
                    for (var i = 0; i < inputItem.Count; i++)
                    {
                        chartXValue = ChartStartTime.AddSeconds((countOfPointsIndex + i) / NumberOfPointsPerSecondFor26002700)
                                    .ToOADate();

                        Curves[ChartCurveLegendNameList[(int)ChartCurveType.Readings]].AddXY(chartXValue,
                            inputItem[i].Y);

                        Curves[ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage]].AddXY(chartXValue,
                            inputItem[i].Y);
                    }

                    var styleOfCurveForEachPreset = stripLineOfCurveStylesOfPresetPeakAreas != null && stripLineOfCurveStylesOfPresetPeakAreas.Count > counter ?
                                    stripLineOfCurveStylesOfPresetPeakAreas[counter] : null;

                    var positionsOfPreset = positionsOfPresetPeakAreas != null && positionsOfPresetPeakAreas.Count > counter ?
                        positionsOfPresetPeakAreas[counter] : null;

                    // Areas are added only when the position and style lists exist for this input
                    // and have the same length.
                    if (positionsOfPreset != null &&
                        styleOfCurveForEachPreset != null &&
                        positionsOfPreset.Count == styleOfCurveForEachPreset.Count)
                    {
                        for (var j = 0; j < positionsOfPreset.Count; j++)
                        {
                            var retentionAreaPos = positionsOfPreset[j];
                            var stripLineOfCurveStyle = styleOfCurveForEachPreset[j];

                            var theMaxReadingsIndex = inputItem.Count - 1;

                            if (retentionAreaPos != null && stripLineOfCurveStyle != null
                                                         && retentionAreaPos.PeakStartIndex < theMaxReadingsIndex)
                            {
                                // A second input with an area starting at 100, after a first input
                                // of 500 points, gets a strip starting at raw index 600.
                                var truePeakIndexBegin = countOfPointsIndex + retentionAreaPos.PeakStartIndex;

                                // The strip width is clipped to the points left in this input
                                // after the area start, and the end index to its last point.
                                var length =  inputItem.Count - retentionAreaPos.PeakStartIndex;
                                var trueEndingPos = retentionAreaPos.PeakEndIndex > theMaxReadingsIndex ? theMaxReadingsIndex : retentionAreaPos.PeakEndIndex;
                                var widthOfPeak = retentionAreaPos.PeakWidth > length ? length : retentionAreaPos.PeakWidth;
                                double interval = truePeakIndexBegin / NumberOfPointsPerSecondFor26002700;
                                double stripWidth = widthOfPeak / NumberOfPointsPerSecondFor26002700;

                                var item = new StripLineOfCurve
                                {
                                    BeginPosAsDataPointIndex = countOfPointsIndex + retentionAreaPos.PeakStartIndex,
                                    EndPosAsDataPointIndex = countOfPointsIndex + trueEndingPos,

                                    Interval = 1,
                                    IntervalOffset = interval,
                                    IntervalOffsetType = DateTimeIntervalType.Seconds,

                                    StripWidth = stripWidth,
                                    StripWidthType = DateTimeIntervalType.Seconds,

                                    BackColor = stripLineOfCurveStyle.BackColor,

                                    BorderColor = stripLineOfCurveStyle.BorderColor,
                                    BorderWidth = stripLineOfCurveStyle.BorderWidth,
                                    BorderDashStyle = stripLineOfCurveStyle.BorderDashStyle,

                                    Text = retentionAreaPos.PeakAreaName,
                                    TextAlignment = stripLineOfCurveStyle.TextAlignment,
                                    TextOrientation = stripLineOfCurveStyle.TextOrientation
                                };
                                markedArea.StripLinesOfCurve_ToAxisX.Add(item);
                            }
                        }
                    }

                    countOfPointsIndex += inputItem.Count;
                }
            }

            AddMarkedArea(markedArea);

            return true;
        }

        /// <summary>
        /// Writes each Y value times 1000 on its own line, reversing the division by 1000 done when
        /// loading. StringBuilder.Append(double) uses the current culture.
        /// </summary>
        public bool ExportCurveData(out string exportedString,
            ChartCurveType chartDataType = ChartCurveType.Readings)
        {
            exportedString = string.Empty;
            var result = false;
            if (Curves.TryGetValue(ChartCurveLegendNameList[(int)chartDataType], out var dataPoints) && dataPoints != null)
            {
                var data = dataPoints.ToArray();
                if (data != null && data.Length != 0)
                {
                    var sb = new StringBuilder();

                    for (var i = 0; i < data.Length; ++i)
                    {
                        var item = data[i];
                        if (item != null)
                        {
                            sb.Append(item.Y * 1000);
                            sb.Append(Environment.NewLine);
                        }
                    }

                    exportedString = sb.ToString();
                    result = true;
                }
            }

            return result;
        }
        #endregion
        #region Init

        /// <summary>
        /// Order: store the legend and flag, set the scale digits and factor (each rescales Y),
        /// reset the running statistics, rebuild the enable flags, then clear the scroll bar and
        /// all data.
        /// </summary>
        public void Init(bool calcSD, string readingsLegend, int yScaleDigits = 8,
            double yMinimunScaleFactor = 1)
        {
            _customizedReadingsLegend = readingsLegend;
            _calcSD = calcSD;
            ChartYScaleDigits = yScaleDigits;
            MinimumScaleFactor = yMinimunScaleFactor;

            RealTimeMaxValue = double.MinValue;
            RealTimeMinValue = double.MaxValue;
            RealTimePower2SumForSD = 0.0;
            RealTimeSumForSD = 0.0;

            _curveEnableStatus.Clear();
            for (var i = 0; i < (int)ChartCurveType.EndFlag; i++)
            {
                _curveEnableStatus.Add(ChartCurveLegendNameList[i], ChartCurveInitialEnableStatus[i]);
            }

            CleanScrollBar();
            CleanDataPointsAndCharts();
        }

        /// <summary>
        /// Rebuilds the series first, then drops all data, re-creates the Readings, MovingAverage
        /// and Filtered curves and forgets all analysis results; Balanced is not re-created until
        /// GenerateBalancedReadings runs.
        /// </summary>
        public void CleanDataPointsAndCharts()
        {
            CleanAllCharts();
            CleanDataPoints();
            InitCurvesDataPoints();
            CleanAllCalcResults();
        }

        protected void CleanAllCalcResults()
        {
            CalculationResult = null;
            CalculationResultOfBalanced = null;
            CalculationResultOfMA = null;
        }
        #endregion

        #region Charts

        /// <summary>
        /// Recreates every series with the standard look and reapplies the stored Y scale, the live
        /// flag, the cursors and the enable flags. Calls from other threads are queued.
        /// </summary>
        public void CleanAllCharts(bool ShowLiveData = true)
        {
            if (chart1.InvokeRequired)
            {
                var d = new Action<bool>(CleanAllCharts);
                chart1.BeginInvoke(d, ShowLiveData);
            }
            else
            {
                //the legend is bound to a specific ChartArea
                //the legend is docked inside the ChartArea
                chart1.Legends[0].DockedToChartArea = chart1.ChartAreas[0].Name;
                chart1.Legends[0].Docking = Docking.Right;
                chart1.Legends[0].IsDockedInsideChartArea = true;

                chart1.Legends[0].BorderDashStyle = ChartDashStyle.Dot;
                chart1.Legends[0].BackColor = Color.Transparent;


                chart1.BorderDashStyle = ChartDashStyle.Dot;
                chart1.BorderlineWidth = 1;
                chart1.BorderColor = Color.Black;

                chart1.ChartAreas[0].AxisX.LabelStyle.Format = DefaultChartDateTimeFormat;
                chart1.ChartAreas[0].AxisX.LabelStyle.Interval = ChartXInterval;
                chart1.ChartAreas[0].AxisX.Interval = ChartXInterval;
                chart1.ChartAreas[0].AxisX.IsLabelAutoFit = true;
                chart1.ChartAreas[0].AxisX.MajorGrid.LineDashStyle = ChartDashStyle.Dot;
                chart1.ChartAreas[0].AxisY.MajorGrid.LineDashStyle = ChartDashStyle.Dot;
                chart1.ChartAreas[0].AxisY.LabelStyle.Format = DefaultChartYFormat;

                // Clearing the series drops all points, markers and baseline series on the chart;
                // the data in Curves are untouched.
                chart1.Series.Clear();
                InitCurves(UsingFastLine);

                SetChartYScale(ChartYMinimum, ChartYMaximum, ChartYInterval);
                chart1.ChartAreas[0].AxisY.IsLabelAutoFit = true;

                IsChartShowingLiveData = ShowLiveData;

                #region Cursor

                chart1.ChartAreas[0].CursorX.IsUserEnabled = true;
                chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = false;
                chart1.ChartAreas[0].CursorX.Interval = 0;
                // Cursor positions of -1 keep the crosshair away from the data until a point is
                // hovered.
                chart1.ChartAreas[0].CursorX.SetCursorPosition(-1);

                chart1.ChartAreas[0].CursorY.IsUserEnabled = true;
                chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = false;
                chart1.ChartAreas[0].CursorY.Interval = 0;
                chart1.ChartAreas[0].CursorY.SetCursorPosition(-1);

                #endregion

                for (var i = 0; i < (int)ChartCurveType.EndFlag; i++)
                {
                    if (_curveEnableStatus.TryGetValue(ChartCurveLegendNameList[i], out var curveValue))
                    {
                        EnableACurve(ChartCurveLegendNameList[i], curveValue);
                    }
                }

                AutoSetChartXScale();
            }
        }

        /// <summary>
        /// The finally block empties the dictionary even if clearing some curve throws.
        /// </summary>
        public void CleanDataPoints()
        {
            try
            {
                foreach (var item in Curves)
                {
                    item.Value.Points.Clear();
                }
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);
            }
            finally
            {
                Curves.Clear();
            }
        }

        /// <summary>
        /// Leaves a single page with no range, and sets the handled scroll value to 0.
        /// </summary>
        public void CleanScrollBar()
        {
            PreviousHScrollOldValue = 0;
            hScrollBarChartX.Minimum = 0;
            hScrollBarChartX.Maximum = 0;
            hScrollBarChartX.LargeChange = 1;
        }
        #endregion

        #region Curves

        /// <summary>
        /// Removes both the series and the data of one curve; errors from the data part are logged,
        /// while an error from the series part is still raised after the data part runs.
        /// </summary>
        public void CleanACurve(string CurveName)
        {
            if (CurveName != null)
            {
                try
                {
                    var s = chart1.Series[CurveName];
                    chart1.Series.Remove(s);
                }
                finally
                {
                    try
                    {
                        Curves[CurveName].Points.Clear();
                        Curves.Remove(CurveName);
                    }
                    catch (Exception exception)
                    {
                        DebugTools.HandleException(exception);
                    }
                }
            }
        }

        public bool InitCurvesDataPoints()
        {
            var result = false;

            // Adds only the entries that are missing, so existing curves and their data stay.
            if (!Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Readings], out var dataPoints))
            {
                var rawPoints = new DataPoints(MiniatureLevelsDefinition)
                {
                    Name = ChartCurveLegendNameList[(int)ChartCurveType.Readings],
                    Color = TheReadingsCurveColor
                };
                Curves.Add(ChartCurveLegendNameList[(int)ChartCurveType.Readings], rawPoints);
            }

            if (!Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage], out dataPoints))
            {
                var filteredPoints = new DataPoints(MiniatureLevelsDefinition)
                {
                    Name = ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage],
                    Color = TheMovingAverageCurveColor
                };
                Curves.Add(ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage], filteredPoints);
            }

            if (!Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Filtered], out dataPoints))
            {
                var filteredPoints = new DataPoints(MiniatureLevelsDefinition)
                {
                    Name = ChartCurveLegendNameList[(int)ChartCurveType.Filtered],
                    Color = TheFilterdCurveColor
                };
                Curves.Add(ChartCurveLegendNameList[(int)ChartCurveType.Filtered], filteredPoints);
            }
            return result;
        }

        /// <param name="curveName"> The <see cref="Series.Name"/> of a curve.</param>
        public void EnableACurve(string curveName, bool enableStatus)
        {
            // The flag is stored even when no series has that name, so CleanAllCharts applies it
            // once the series exists.
            try
            {
                var perCurve = chart1.Series.FindByName(curveName);
                if (perCurve != null)
                {
                    perCurve.Enabled = enableStatus;
                }

                _curveEnableStatus[curveName] = enableStatus;
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);
            }
        }

        /// <summary>
        /// The readings series is created only if the MA series was, and the result reports the
        /// readings series; Balanced and Filtered are added after them.
        /// </summary>
        public bool InitCurves(bool usingFastline)
        {
            var result = false;

            if (InitACurve(ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage],
                    TheMovingAverageCurveColor, ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage],
                    usingFastline, ChartDashStyle.Solid))
            {
                result = InitACurve(ChartCurveLegendNameList[(int)ChartCurveType.Readings],
                    TheReadingsCurveColor,
                    _customizedReadingsLegend,
                    usingFastline, ChartDashStyle.Solid);

                InitACurve(ChartCurveLegendNameList[(int)ChartCurveType.Balanced],
                    TheBalancedCurveColor, ChartCurveLegendNameList[(int)ChartCurveType.Balanced],
                    usingFastline);

                InitACurve(ChartCurveLegendNameList[(int)ChartCurveType.Filtered],
                    TheFilterdCurveColor, ChartCurveLegendNameList[(int)ChartCurveType.Filtered],
                    usingFastline);
            }
            return result;
        }

        /// <summary>
        /// Adds a series with date X values and the given color, line type and style; failures are
        /// logged and return false.
        /// </summary>
        private bool InitACurve(string CurveName, Color curveColor, string legendName, 
            bool isFastLine = false, ChartDashStyle borderDashStyle = ChartDashStyle.Solid, int borderWitdh = 2)
        {
            var result = false;

            if (!string.IsNullOrWhiteSpace(CurveName))
            {
                try
                {
                    chart1.Series.Add(CurveName);
                    if (isFastLine)
                    {
                        chart1.Series[CurveName].ChartType = SeriesChartType.FastLine;
                    }
                    else
                    {
                        chart1.Series[CurveName].ChartType = SeriesChartType.Line;
                    }
                    
                    if (!string.IsNullOrWhiteSpace(legendName))
                    {
                        chart1.Series[CurveName].LegendText = legendName;
                    }
                    else
                    {
                        chart1.Series[CurveName].LegendText = CurveName;
                    }
                    
                    chart1.Series[CurveName].XValueType = ChartValueType.DateTime;
                    chart1.Series[CurveName].BorderWidth = borderWitdh;
                    chart1.Series[CurveName].Color = curveColor;
                    chart1.Series[CurveName].BorderDashStyle = borderDashStyle;

                    result = true;
                }
                catch (Exception e)
                {
                    DebugTools.HandleException(e);
                }
            }
            return result;
        }

        /// <summary>
        /// Both overloads remove only the series; the data in Curves stay.
        /// </summary>
        private void DeleteACurve(string CurveName)
        {
            var sr = chart1.Series.FindByName(CurveName);
            if (sr != null)
            {
                chart1.Series.Remove(sr);
            }
        }

        private void DeleteACurve(Series s)
        {
            if (s != null)
            {
                chart1.Series.Remove(s);
            }
        }
        #endregion

        #region Paging
        public void ShowHScrollbar(bool showHScrollbar = true)
        {
            //hScrollBarChartX is a windows form object, and must be created in a main UI thread.
            if (hScrollBarChartX.InvokeRequired)
            {
                hScrollBarChartX.BeginInvoke(new Action(() => ShowHScrollbar(showHScrollbar)));
            }
            else
            {
                hScrollBarChartX.Visible = showHScrollbar;
            }
        }

        /// <summary>
        /// The page shown: its first chart point in the bound list, and raw points per chart point.
        /// </summary>
        private int ChartPointsOffset, RawPointsPerChartPoint = 1;

        /// <summary>
        /// Raw to chart index: raw 215 with 5 raw points per chart point and offset 40 gives 43 −
        /// 40 = 3.
        /// </summary>
        private int ToChartPointIndex(int rawIndex) => rawIndex / RawPointsPerChartPoint - ChartPointsOffset;

        /// <summary>
        /// Chart to raw index: chart 3 gives back 215, the first raw point of its block, so raw 217
        /// also returns 215 after a round trip.
        /// </summary>
        private int ToRawPointIndex(int chartIndex) => (chartIndex + ChartPointsOffset) * RawPointsPerChartPoint;

        /// <summary>
        /// Runs _PagingChart through the busy-form helper.
        /// </summary>
        public void PagingChart(int pageNumber, bool isLivingData = false)
        {
            ThreadingTools.StartThreadWithABusyForm(() => _PagingChart(pageNumber, isLivingData),
                "Paging chart...", FormBusy.WaitingPeriodUnit.None);
        }

        /// <summary>
        /// Binds one page of each curve to the series: works out the raw range of the page, sets
        /// the X window, picks raw points or a reduced level, computes the page extremes and
        /// rescales both axes.
        /// </summary>
        protected void _PagingChart(int pageNumber, bool isLivingData = false)
        {
            var pointsUnitForOnePage = (int)ChartPageSize;
            var offsetPointOfTheThisPageInReadings = 0;
            var tailOfTheThisPageInReadings = 0;
            var totalPoints = 0;
            int dummyIndex1 = 0, dummyIndex2 = 0;

            try
            {
                SuspendChartUpdate();
                CleanAllCharts(isLivingData);

                Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Readings], out var readingsCurve);
                var theReadingsData = readingsCurve ?? new DataPoints();

                Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage], out var maCurve);
                var theMaData = maCurve ?? new DataPoints();

                Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Filtered], out var filterCurve);
                var theFilteredData = filterCurve ?? new DataPoints();

                Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Balanced], out var balancedCurve);

                if (!isLivingData)
                {
                    if (hScrollBarChartX.Maximum < 1)
                        SetScrollBarChartXMaximum(theReadingsData.Count / pointsUnitForOnePage);

                    // For 2500 points on 1200-point pages: page 0 gives offset 0, page 1 gives
                    // 1200, and page 2, the last, gives 2500 − 1200 = 1300, so the last page is
                    // always full width.
                    if (pageNumber >= hScrollBarChartX.Maximum && pageNumber > 0)
                    {
                        offsetPointOfTheThisPageInReadings = theReadingsData.Count - pointsUnitForOnePage;
                    }
                    else if (pageNumber == 0)
                    {
                        offsetPointOfTheThisPageInReadings = 0;
                    }
                    else if ((int)ChartPageSize * (pageNumber + 1) > theReadingsData.Count)
                    {
                        offsetPointOfTheThisPageInReadings = theReadingsData.Count - pointsUnitForOnePage;
                    }
                    else
                    {
                        offsetPointOfTheThisPageInReadings = (int)ChartPageSize * (pageNumber);
                    }
                }
                else
                {
                    // Live paging jumps to the last page: 2500 / 1200 = 2, and the 100 extra
                    // points add one, so page 3 with offset 1300.
                    pageNumber = theReadingsData.Count / pointsUnitForOnePage;
                    if (theReadingsData.Count % pointsUnitForOnePage != 0 && theReadingsData.Count > pointsUnitForOnePage)
                    {
                        pageNumber++;
                    }
                    SetScrollBarChartXMaximum(pageNumber);

                    if (pageNumber == 0)
                    {
                        offsetPointOfTheThisPageInReadings = 0;
                    }
                    else
                    {
                        offsetPointOfTheThisPageInReadings = theReadingsData.Count - pointsUnitForOnePage;
                    }

                    SetScrollBarChartXValue(pageNumber);
                    IsChartShowingLiveData = true;
                }
                tailOfTheThisPageInReadings = offsetPointOfTheThisPageInReadings + pointsUnitForOnePage;

                // The page end is clipped to the point count: offset 1300 gives an end of 2500.
                if (tailOfTheThisPageInReadings > theReadingsData.Count - 1)
                {
                    tailOfTheThisPageInReadings = theReadingsData.Count;
                }

                totalPoints = tailOfTheThisPageInReadings;

                #region Page begin and end
                var newBegin = ChartStartTime.AddSeconds(offsetPointOfTheThisPageInReadings / NumberOfPointsPerSecondFor26002700);
                var newEnd = ChartStartTime.AddSeconds((totalPoints + 1) / NumberOfPointsPerSecondFor26002700);
                SetChartXPageBeginAndEnd(newBegin.ToOADate(), newEnd.ToOADate());
                #endregion

                IEnumerable<DataPoint> iReadings, iMa, iBalanced = null, iFiltered = null;
                // Live paging uses the level that fits the page, browsing the level that fits
                // most, both limited by MaxShowDataPointsPerPage.
                var ActualMiniatureLevelIndex = IsChartShowingLiveData ?
                                       theReadingsData.GetActualMiniatureLevelIndex((int)ChartPageSize,
                               MaxShowDataPointsPerPage) : theReadingsData.GetMiniatureLevelIndexFitsMost((int)ChartPageSize,
                               MaxShowDataPointsPerPage);

                if (ActualMiniatureLevelIndex > -1 && DoNotUseMiniature == false)
                {
                    // Divides the raw range by half the level: at level 60 offset 1300 becomes 43
                    // and end 2500 becomes 83; one more point is then included and the end clipped
                    // to the level's length.
                    offsetPointOfTheThisPageInReadings /= theReadingsData.MiniatureLevels[ActualMiniatureLevelIndex] / 2;
                    tailOfTheThisPageInReadings /= theReadingsData.MiniatureLevels[ActualMiniatureLevelIndex] / 2;
                    (ChartPointsOffset, RawPointsPerChartPoint) = (offsetPointOfTheThisPageInReadings, theReadingsData.MiniatureLevels[ActualMiniatureLevelIndex] / 2);
                    // The extra point makes the page reach the block that holds the page end.
                    tailOfTheThisPageInReadings++;

                    if (tailOfTheThisPageInReadings > theReadingsData.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count - 1)
                    {
                        tailOfTheThisPageInReadings = theReadingsData.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count;
                    }

                    iReadings = GenericTools.Sublist(theReadingsData.MiniatureDataPointsList[ActualMiniatureLevelIndex],
                        offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings);
                    // NaN moving average values are left out, so the MA series can have fewer
                    // points than the readings series.
                    iMa = GenericTools.Sublist(theMaData.MiniatureDataPointsList[ActualMiniatureLevelIndex],
                            offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings).Where(item => !double.IsNaN(item.Y));


                    // The filtered curve is bound only when it is as long as the readings; an
                    // empty filtered curve is skipped.
                    if (theFilteredData.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count == theReadingsData.MiniatureDataPointsList[ActualMiniatureLevelIndex].Count)
                        iFiltered = GenericTools.Sublist(theFilteredData.MiniatureDataPointsList[ActualMiniatureLevelIndex],
                                offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings);
                    if (balancedCurve != null)
                        iBalanced = GenericTools.Sublist(balancedCurve.MiniatureDataPointsList[ActualMiniatureLevelIndex],
                                offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings);

                    var miniDps = theReadingsData.MiniatureDataPointsList[ActualMiniatureLevelIndex];
                    // Page extremes come from the same range that is bound, so the Y scale fits
                    // what is drawn.
                    if(miniDps != null && UtilitiesForDataPoints.GetMaxAndMin(miniDps, offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings-offsetPointOfTheThisPageInReadings,
                            out var pageMin,
                            out var pageMax,
                            out dummyIndex1,
                            out dummyIndex2))
                        (CurrentPageMinValue, CurrentPageMaxValue) = (pageMin, pageMax);
                }
                else
                {
                    (ChartPointsOffset, RawPointsPerChartPoint) = (offsetPointOfTheThisPageInReadings, 1);
                    // Raw mode: one chart point per raw point, offset by the page start.
                    iReadings = GenericTools.Sublist(theReadingsData.Points, offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings);
                    iMa = GenericTools.Sublist(theMaData.Points, offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings).Where(item => !double.IsNaN(item.Y));
                    if (theFilteredData.Count == theReadingsData.Count)
                        iFiltered = GenericTools.Sublist(theFilteredData.Points, offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings);

                    if (balancedCurve != null)
                        iBalanced = GenericTools.Sublist(balancedCurve.Points, offsetPointOfTheThisPageInReadings, tailOfTheThisPageInReadings);
                    if (UtilitiesForDataPoints.GetMaxAndMin(theReadingsData.Points
                        , offsetPointOfTheThisPageInReadings
                        , tailOfTheThisPageInReadings - offsetPointOfTheThisPageInReadings
                        , out var pageMin
                        , out var pageMax
                        , out dummyIndex2
                        , out dummyIndex1))
                        (CurrentPageMinValue, CurrentPageMaxValue) = (pageMin, pageMax);
                }                

                MSChartTools.DataBindForChartSerie(chart1, ChartCurveLegendNameList[(int)ChartCurveType.Readings], iReadings);
                MSChartTools.DataBindForChartSerie(chart1, ChartCurveLegendNameList[(int)ChartCurveType.MovingAverage], iMa);
                if (iFiltered != null)
                {
                    MSChartTools.DataBindForChartSerie(chart1, ChartCurveLegendNameList[(int)ChartCurveType.Filtered], iFiltered);
                }
                if (iBalanced != null)
                {
                    MSChartTools.DataBindForChartSerie(chart1, ChartCurveLegendNameList[(int)ChartCurveType.Balanced], iBalanced);
                }

                AutoSetChartXScale();
                if (IsAutoSetChartYScale)
                {
                    AutoSetChartYScale();
                }
            }
            catch (Exception exception)
            {
                DebugTools.HandleException(exception);
            }
            finally
            {
                ResumeChartUpdate();
            }
            // Records the shown page so the scroll handler does not page it again.
            PreviousHScrollOldValue = hScrollBarChartX.Value;
        }

        /// <summary>
        /// Changes the page size and redraws: with polling it jumps to the last page through the
        /// scroll handler; otherwise it shows page 0 at once on the calling thread.
        /// </summary>
        public void ChangeChartPageSize(int pageSizeIndex, bool isPolling = true)
        {
            ChartPageSize = GetPageSizeByIndex(pageSizeIndex);
            if (Curves.TryGetValue(ChartCurveLegendNameList[(int)ChartCurveType.Readings], out var points)
                && points != null)
            {
                if (isPolling)
                {
                    hScrollBarChartX.Maximum = points.Count / (int)ChartPageSize;
                    hScrollBarChartX.Value = hScrollBarChartX.Maximum;
                    HScrollBarChartXScrollHandler();
                    AutoSetChartXScale();
                }
                else
                {
                    hScrollBarChartX.Maximum = points.Count / (int)ChartPageSize;
                    hScrollBarChartX.Value = 0;
                    _PagingChart(0);
                }
            }
        }
        #endregion

        #region StripLines

        public StripLinesCollection GetStripLines_FromAxisX()
        {
            return chart1.ChartAreas[0].AxisX.StripLines;
        }

        /// <summary>
        /// Removes every baseline series first, so the list given replaces all earlier ones; a null
        /// list just clears them.
        /// </summary>
        public void AddBaselines(List<DataPoints> baselineList, bool isStandardBaselines = false,
            ChartDashStyle borderDashStyle = ChartDashStyle.Dash, int borderWidth = 2)
        {
            ClearAllBaselines();

            if (baselineList == null) return;

            foreach (var item in baselineList)
            {
                if (item != null)
                {
                    var itemName = isStandardBaselines
                        ? StandardBaselineNamePrefix + " - " + item.Name
                        : BaselineInterpolationPrefix + " - " + item.Name;

                    if (InitACurve(itemName, BaselineColor, itemName, borderDashStyle: borderDashStyle, borderWitdh: borderWidth))
                    {
                        MSChartTools.DataBindForChartSerie(chart1, itemName, item.Points);
                        // Beneath the readings: its ends sit on the peak ends, and a hit test finds
                        // the topmost series there, which must be the readings to grab an end.
                        var baseline = chart1.Series[itemName];
                        // Moving the series to index 0 puts it beneath all others.
                        chart1.Series.Remove(baseline);
                        chart1.Series.Insert(0, baseline);
                    }
                }
            }
        }

        /// <summary>
        /// Collects the matching series first and removes them afterwards, so the collection is not
        /// changed while it is being enumerated.
        /// </summary>
        public void ClearAllBaselines()
        {
            var baselines = new List<Series>();
            foreach (var s in chart1.Series)
            {
                if (s.Name.Contains(StandardBaselineNamePrefix) || s.Name.Contains(BaselineInterpolationPrefix))
                {
                    baselines.Add(s);
                }
            }

            foreach (var s in baselines)
            {
                DeleteACurve(s);
            }
        }

        public void ClearAllStripLines_ToAxisX()
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke(new Action(() => ClearAllStripLines_ToAxisX()));
                return;
            }
            chart1.ChartAreas[0].AxisX.StripLines.Clear();
        }

        public void AddAStripLine_ToAxisX(StripLine stripLine)
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke(new Action(() => AddAStripLine_ToAxisX(stripLine)));
                return;
            }
            if (stripLine != null)
            {
                chart1.ChartAreas[0].AxisX.StripLines.Add(stripLine);
            }
        }

        public bool RemoveAStripLine_FromAxisX(StripLine stripLine)
        {
            return chart1.ChartAreas[0].AxisX.StripLines.Remove(stripLine);
        }

        public bool RemoveAStripLine_FromAxisX(int index)
        {
            // Returns false for an index outside the collection instead of throwing.
            if (chart1.ChartAreas[0].AxisX.StripLines.Count > index && index > -1)
            {
                var item = chart1.ChartAreas[0].AxisX.StripLines[index];
                return chart1.ChartAreas[0].AxisX.StripLines.Remove(item);
            }
            return false;
        }

        /// <summary>
        /// The index refers to a point of the series as shown, on the current page, not to a raw
        /// index; out-of-range indices and unknown series are ignored.
        /// </summary>
        public void AddAMarker(int dpIndex, MarkerStyle markerStyle, Color markerColor, int markerSize,
            string nameOfChartSeries = "Readings")
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke(new Action(() =>
                    AddAMarker(dpIndex, markerStyle, markerColor, markerSize, nameOfChartSeries)));
                return;
            }

            if (chart1.Series.FindByName(nameOfChartSeries) != null)
            {
                if (chart1.Series[nameOfChartSeries].Points.Count > dpIndex && dpIndex > -1)
                {
                    var point = chart1.Series[nameOfChartSeries].Points[dpIndex];
                    (point.MarkerStyle, point.MarkerColor, point.MarkerSize) = (markerStyle, markerColor, markerSize);
                }
            }
        }

        /// <summary>
        /// Replaces all markers and X strip lines with those of the given area and keeps it for
        /// GetCurrentMarkedArea; a null area just clears them.
        /// </summary>
        public void AddMarkedArea(MarkedArea markedArea)
        {
            ClearMarkedArea();

            if (markedArea != null)
            {
                foreach (var item in markedArea.StripLinesOfCurve_ToAxisX)
                {
                    if (item != null)
                        AddAStripLine_ToAxisX(StripLineOfCurve.CreateAStripLine(item));
                }

                foreach (var item in markedArea.MarkerOfDataPoints)
                {
                    if (item != null)
                        AddAMarker(item.IndexOfDataPoints, item.MarkerStyle, item.MarkerColor, item.MarkerSize, "Readings");
                }
            }

            CurrentMarkedArea = markedArea;
        }

        public MarkedArea GetCurrentMarkedArea()
        {
            return CurrentMarkedArea;
        }

        /// <summary>
        /// Clears the markers of the series at that position; indices outside the collection are
        /// ignored.
        /// </summary>
        public void ClearMarkersOfASerie(int indexOfChartSeries = 0)
        {
            if (chart1.InvokeRequired)
            {
                chart1.BeginInvoke(new Action(() =>
                    ClearMarkersOfASerie(indexOfChartSeries)));
                return;
            }

            if (chart1.Series.Count > indexOfChartSeries && indexOfChartSeries > -1)
                foreach (var point in chart1.Series[indexOfChartSeries].Points)
                    point.MarkerStyle = MarkerStyle.None;
        }

        /// <summary>
        /// The count is taken once; calls made off the UI thread are each queued separately.
        /// </summary>
        public void ClearAllMarkers()
        {
            var serieCount = chart1.Series.Count;
            for (var i = 0; i < serieCount; i++)
            {
                ClearMarkersOfASerie(i);
            }
        }

        public void ClearMarkedArea()
        {
            ClearAllMarkers();
            ClearAllStripLines_ToAxisX();
            CurrentMarkedArea = null;
        }
        #endregion

        #region Global environment
        /// <summary>
        /// Resizes the chart to the printing size, draws it into a new bitmap and restores the
        /// size; the caller owns the returned image.
        /// </summary>
        public Image ChartImage
        {
            get
            {
                try
                {
                    int xSize = 0;
                    int ySize = 0;

                    //backup
                    xSize = chart1.Width;
                    ySize = chart1.Height;

                    //new size
                    chart1.Width = WidthForPrinting;
                    chart1.Height = HeightForPrinting;
                    var rc = new Rectangle(0, 0, chart1.Width, chart1.Height);

                    var bmp = new Bitmap(rc.Width, rc.Height);
                    chart1.DrawToBitmap(bmp, rc);

                    //resume size
                    chart1.Width = xSize;
                    chart1.Height = ySize;

                    return bmp;
                }
                catch (Exception e)
                {
                    DebugTools.HandleException(e);
                }

                return null;
            }
        }
        #endregion

        #region Chart strip effect

        /// <summary>
        /// GetStripColor cycles through these: with eight colors, index 9 gives the second,
        /// LightGreen.
        /// </summary>
        private readonly Color[] default_StripLineBackColors =
            {
                Color.LightBlue, Color.LightGreen, Color.LightPink, Color.LightSalmon,
                Color.LightGray, Color.LightYellow, Color.LightSeaGreen, Color.LightCoral
            };

        private readonly List<Color> StripLineBackColors = new List<Color>();

        /// <summary>
        /// Fills the list with the defaults on first use; negative indices use the first color.
        /// </summary>
        public Color GetStripColor(int colorIndex)
        {
            if (StripLineBackColors.Count == 0) StripLineBackColors.AddRange(default_StripLineBackColors);

            if (colorIndex < 0) colorIndex = 0;

            return StripLineBackColors[colorIndex % StripLineBackColors.Count];
        }

        /// <summary>
        /// A null or empty list is ignored so the palette never becomes empty.
        /// </summary>
        public void CustomizedStripLineBackColors(IList<Color> colors)
        {
            if (colors != null && colors.Count > 0)
            {
                StripLineBackColors.Clear();
                StripLineBackColors.AddRange(colors);
            }
        }

        public void ResetStripLineBackColors()
        {
            StripLineBackColors.Clear();
            StripLineBackColors.AddRange(default_StripLineBackColors);
        }


        private readonly string[] default_StripNames = new string[] { "Hg0", "MeHg", "Hg2", "PrHg" };
        private List<string> StripNames { get; } = new List<string>();

        /// <summary>
        /// Cycles like GetStripColor: with the four default names, index 5 gives "MeHg".
        /// </summary>
        public string GetStripName(int nameIndex)
        {
            if (StripNames.Count == 0) StripNames.AddRange(default_StripNames);

            if (nameIndex < 0) nameIndex = 0;

            return StripNames[nameIndex % StripNames.Count];
        }

        public void CustomizedStripNames(IList<string> names)
        {
            if (names != null && names.Count > 0)
            {
                StripNames.Clear();
                StripNames.AddRange(names);
            }
        }

        public readonly Color StripBorderColor = Color.LightGreen;

        /// <summary>
        /// Restores the default strip names; the border color is a readonly field and stays
        /// unchanged.
        /// </summary>
        public void ResetStripBorderColor()
        {
            StripNames.Clear();
            StripNames.AddRange(default_StripNames);
        }
        #endregion
        #endregion

        #region Subclasses

        /// <summary>
        /// Holds which peak and which end are being dragged; index -1 means none. Each property and
        /// CopyFrom and Init take the same lock.
        /// </summary>
        private class DraggingSamplePeakEndPoint
        {
            private readonly object lockObj = new object();

            private int _SampleIndex = -1;

            private bool _IsPeakBeginning = false;

            public int SamplePeakIndex
            {
                get
                {
                    lock (lockObj)
                    {
                        return _SampleIndex;
                    }
                }
                set
                {
                    lock (lockObj)
                    {
                        _SampleIndex = value;
                    }
                }
            }

            public bool IsPeakBeginning
            {
                get
                {
                    lock (lockObj)
                    {
                        return _IsPeakBeginning;
                    }
                }
                set
                {
                    lock (lockObj)
                    {
                        _IsPeakBeginning = value;
                    }
                }
            }

            public void CopyFrom(DraggingSamplePeakEndPoint input)
            {
                if (input == null) return;

                lock (lockObj)
                {
                    _SampleIndex = input._SampleIndex;
                    _IsPeakBeginning = input._IsPeakBeginning;
                }
            }

            /// <summary>
            /// Sets the two fields through separate locked setters, so a reader between them can
            /// see the new index with the old end flag.
            /// </summary>
            public void Set(int sampleIndex, bool isPeakBeginning)
            {
                SamplePeakIndex = sampleIndex;
                IsPeakBeginning = isPeakBeginning;
            }

            public void Init()
            {
                lock (lockObj)
                {
                    _SampleIndex = -1;
                    _IsPeakBeginning = false;
                }
            }
        }
        #endregion
    }
}
