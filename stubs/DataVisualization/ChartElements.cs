// Stand-in for Mono, whose System.Windows.Forms.DataVisualization is an empty shell (ChartAreas.Add,
// Series.Add and BeginInit throw NotImplementedException). It holds only the chart elements that
// HgLoggerChart (004) and PMTChart (001) use, written from those callers; Chart.cs draws them plainly.
using System.Collections;
using System.Collections.ObjectModel;
using System.Drawing;

namespace System.Windows.Forms.DataVisualization.Charting {
    /// <summary>
    /// Models a chart as a tree of elements. Each ChartElement finds its Chart through the Parent
    /// chain, and the collections set Parent on insert. Adding, replacing, removing or clearing
    /// items calls Chart.Changed, as does setting properties such as Enabled, axis bounds or marker
    /// fields. An axis takes its range from the set bounds or from the finite values of its area's
    /// series, and widens an empty or flat range by one; a zoom from AxisScaleView's stack is laid
    /// over that range. Pixel mapping scales the shown range into the area's PlotRectangle, with Y
    /// measured up from its bottom, and cursors turn pixels back into values the same way.
    /// </summary>
    public enum ChartDashStyle { NotSet, Dash, DashDot, DashDotDot, Dot, Solid }
    /// <summary>
    /// Only Right exists in this stub; the library's Docking also has Top, Bottom and Left.
    /// </summary>
    public enum Docking { Right }
    public enum SeriesChartType { Line, FastLine }
    public enum ChartValueType { Auto, DateTime }
    public enum ChartElementType { Nothing, DataPoint, Axis }
    public enum MarkerStyle { None, Square, Diamond, Cross }
    public enum DateTimeIntervalType { Number, Seconds }
    public enum TextOrientation { Horizontal }
    public enum ScrollBarButtonStyles { SmallScroll }
    public enum ChartImageFormat { Png }

    /// <summary>
    /// Anything the chart draws; a change that shows on screen asks the owning chart to repaint.
    /// </summary>
    public abstract class ChartElement {
        internal object Parent; // the Chart or the element holding this one
        internal Chart Chart => Parent as Chart ?? (Parent as ChartElement)?.Chart;
        internal void Changed() => Chart?.Changed();
        public string Name { get; set; } = "";
    }

    public class ChartElementCollection<T> : Collection<T> where T : ChartElement {
        private readonly object owner;
        internal ChartElementCollection(object owner) { this.owner = owner; }
        private void Changed() => (owner as Chart ?? (owner as ChartElement)?.Chart)?.Changed();
        protected override void InsertItem(int index, T item) {
            item.Parent = owner;
            base.InsertItem(index, item);
            Changed();
        }
        protected override void SetItem(int index, T item) {
            item.Parent = owner;
            base.SetItem(index, item);
            Changed();
        }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed(); }
        protected override void ClearItems() { base.ClearItems(); Changed(); }
    }

    /// <summary>
    /// Names are unique: adding a second element of a name throws ArgumentException.
    /// </summary>
    public class ChartNamedElementCollection<T> : ChartElementCollection<T> where T : ChartElement {
        internal ChartNamedElementCollection(object owner) : base(owner) { }
        public T FindByName(string name) => this.FirstOrDefault(e => e.Name == name);
        public T this[string name] => FindByName(name) ?? throw new ArgumentException($"No element named '{name}'.");
        protected override void InsertItem(int index, T item) {
            if (FindByName(item.Name) != null) {
                throw new ArgumentException($"An element named '{item.Name}' already exists.");
            }
            base.InsertItem(index, item);
        }
    }

    public class ChartAreaCollection : ChartNamedElementCollection<ChartArea> {
        internal ChartAreaCollection(Chart chart) : base(chart) { }
    }
    public class LegendCollection : ChartNamedElementCollection<Legend> {
        internal LegendCollection(Chart chart) : base(chart) { }
    }
    public class SeriesCollection : ChartNamedElementCollection<Series> {
        private readonly Chart chart;
        internal SeriesCollection(Chart chart) : base(chart) { this.chart = chart; }
        public Series Add(string name) {
            var series = new Series { Name = name };
            Add(series);
            return series;
        }
        public void SuspendUpdates() => chart.SuspendUpdates();
        public void ResumeUpdates() => chart.ResumeUpdates();
    }
    public class StripLinesCollection : ChartElementCollection<StripLine> {
        internal StripLinesCollection(Axis axis) : base(axis) { }
    }

    public class DataPointCollection : ChartElementCollection<DataPoint> {
        internal DataPointCollection(Series series) : base(series) { }
        public int AddXY(double xValue, double yValue) {
            Add(new DataPoint(xValue, yValue));
            return Count - 1;
        }
        /// <summary>
        /// Replaces the points by one per item, reading the members named xField and yFields (a
        /// single Y member); otherFields is not used.
        /// </summary>
        public void DataBind(IEnumerable dataSource, string xField, string yFields, string otherFields) {
            Clear();
            foreach (var item in dataSource) {
                AddXY(ReadMember(item, xField), ReadMember(item, yFields));
            }
        }
        private static double ReadMember(object item, string name) {
            var type = item.GetType();
            object value = type.GetProperty(name) != null ? type.GetProperty(name).GetValue(item) : type.GetField(name)?.GetValue(item);
            return Convert.ToDouble(value);
        }
    }

    public class DataPoint : ChartElement {
        /// <summary>
        /// The library's DataPoint(double, double) constructor is public; here it is internal, so
        /// points are made only through AddXY or DataBind.
        /// </summary>
        internal DataPoint(double xValue, double yValue) {
            XValue = xValue;
            YValues = new[] { yValue };
        }
        public double XValue { get; set; }
        public double[] YValues { get; set; }
        private MarkerStyle markerStyle;
        private Color markerColor = Color.Empty;
        private int markerSize = 5;
        public MarkerStyle MarkerStyle { get => markerStyle; set { markerStyle = value; Changed(); } }
        public Color MarkerColor { get => markerColor; set { markerColor = value; Changed(); } }
        public int MarkerSize { get => markerSize; set { markerSize = value; Changed(); } }
    }

    /// <summary>
    /// One curve. An empty ChartArea or Legend name means the first one; an empty Color takes the
    /// chart's palette colour for the series index.
    /// </summary>
    public class Series : ChartElement {
        public Series() { Points = new DataPointCollection(this); }
        public DataPointCollection Points { get; }
        public string ChartArea { get; set; } = "";
        public string Legend { get; set; } = "";
        public string LegendText { get; set; } = "";
        public SeriesChartType ChartType { get; set; } = SeriesChartType.Line;
        public ChartValueType XValueType { get; set; }
        public int BorderWidth { get; set; } = 1;
        public ChartDashStyle BorderDashStyle { get; set; } = ChartDashStyle.Solid;
        public Color Color { get; set; } = Color.Empty;
        private bool enabled = true;
        public bool Enabled { get => enabled; set { enabled = value; Changed(); } }
    }

    public class Legend : ChartElement {
        public string DockedToChartArea { get; set; } = "";
        public Docking Docking { get; set; } = Docking.Right;
        public bool IsDockedInsideChartArea { get; set; } = true;
        public ChartDashStyle BorderDashStyle { get; set; } = ChartDashStyle.NotSet;
        public Color BackColor { get; set; } = Color.Transparent;
        private bool enabled = true;
        public bool Enabled { get => enabled; set { enabled = value; Changed(); } }
    }

    /// <summary>
    /// A band across the plot. The band starts IntervalOffset from the axis origin and is
    /// StripWidth wide, both in their own units (Seconds count as 1/86400 on a date axis); with an
    /// Interval above zero it repeats every Interval axis units.
    /// </summary>
    public class StripLine : ChartElement {
        public double Interval { get; set; }
        public double IntervalOffset { get; set; }
        public DateTimeIntervalType IntervalOffsetType { get; set; }
        public double StripWidth { get; set; }
        public DateTimeIntervalType StripWidthType { get; set; }
        public Color BackColor { get; set; } = Color.Empty;
        public Color BorderColor { get; set; } = Color.Empty;
        public int BorderWidth { get; set; } = 1;
        public ChartDashStyle BorderDashStyle { get; set; } = ChartDashStyle.Solid;
        public string Text { get; set; } = "";
        public StringAlignment TextAlignment { get; set; } = StringAlignment.Far;
        public TextOrientation TextOrientation { get; set; }
        internal static double ToAxisUnits(double value, DateTimeIntervalType type) => type == DateTimeIntervalType.Seconds ? value / 86400 : value;
    }

    public class ChartArea : ChartElement {
        public ChartArea() {
            AxisX = new Axis(this, true);
            AxisY = new Axis(this, false);
            CursorX = new Cursor(AxisX);
            CursorY = new Cursor(AxisY);
        }
        public Axis AxisX { get; }
        public Axis AxisY { get; }
        public Cursor CursorX { get; }
        public Cursor CursorY { get; }
        internal Rectangle PlotRectangle; // set by the chart's layout
    }

    public class LabelStyle {
        public string Format { get; set; } = "";
        public double Interval { get; set; }
    }
    public class Grid {
        public ChartDashStyle LineDashStyle { get; set; } = ChartDashStyle.Solid;
    }
    public class AxisScrollBar {
        public bool IsPositionedInside { get; set; } = true;
        public ScrollBarButtonStyles ButtonStyle { get; set; }
    }

    /// <summary>
    /// Minimum and Maximum are NaN until set, and then follow the data of the area's series;
    /// an Interval of 0 splits the range in five.
    /// </summary>
    public class Axis : ChartElement {
        internal readonly ChartArea Area;
        internal readonly bool IsX;
        internal Axis(ChartArea area, bool isX) {
            Area = area;
            IsX = isX;
            Parent = area;
            ScaleView = new AxisScaleView(this);
            StripLines = new StripLinesCollection(this);
        }
        private double minimum = double.NaN, maximum = double.NaN, interval;
        public double Minimum { get => minimum; set { minimum = value; Changed(); } }
        public double Maximum { get => maximum; set { maximum = value; Changed(); } }
        public double Interval { get => interval; set { interval = value; Changed(); } }
        public bool IsLabelAutoFit { get; set; } = true;
        public LabelStyle LabelStyle { get; } = new LabelStyle();
        public Grid MajorGrid { get; } = new Grid();
        public AxisScaleView ScaleView { get; }
        public AxisScrollBar ScrollBar { get; } = new AxisScrollBar();
        public StripLinesCollection StripLines { get; }

        /// <summary>
        /// The axis range before any zoom: the set bounds, else the data's.
        /// </summary>
        internal void GetRange(out double min, out double max) {
            min = Minimum;
            max = Maximum;
            if (double.IsNaN(min) || double.IsNaN(max)) {
                double dataMin = double.MaxValue, dataMax = double.MinValue;
                foreach (var s in Chart?.SeriesOf(Area) ?? Enumerable.Empty<Series>()) {
                    foreach (var p in s.Points) {
                        double v = IsX ? p.XValue : p.YValues[0];
                        if (!double.IsNaN(v) && !double.IsInfinity(v)) {
                            dataMin = Math.Min(dataMin, v);
                            dataMax = Math.Max(dataMax, v);
                        }
                    }
                }
                if (dataMin > dataMax) {
                    dataMin = 0;
                    dataMax = 1;
                }
                if (double.IsNaN(min)) {
                    min = dataMin;
                }
                if (double.IsNaN(max)) {
                    max = dataMax;
                }
            }
            if (!(max > min)) {
                max = min + 1;
            }
        }
        internal void GetViewRange(out double min, out double max) {
            if (ScaleView.IsZoomed) {
                min = ScaleView.ViewMinimum;
                max = ScaleView.ViewMaximum;
            } else {
                GetRange(out min, out max);
            }
            if (!(max > min)) {
                max = min + 1;
            }
        }
        public double ValueToPixelPosition(double axisValue) => PixelMapper()(axisValue);
        /// <summary>
        /// Maps values to pixels with the range read once, for drawing many points.
        /// </summary>
        internal Func<double, double> PixelMapper() {
            Chart?.EnsureLayout();
            GetViewRange(out double min, out double max);
            var r = Area.PlotRectangle;
            return v => IsX ? r.Left + (v - min) / (max - min) * r.Width : r.Bottom - (v - min) / (max - min) * r.Height;
        }
        /// <summary>
        /// The library's Axis.PixelPositionToValue is public; here it is internal. A plot width or
        /// height below one pixel counts as one, so an area that has not been sized yet does not
        /// divide by zero.
        /// </summary>
        internal double PixelPositionToValue(double position) {
            Chart?.EnsureLayout();
            GetViewRange(out double min, out double max);
            var r = Area.PlotRectangle;
            double f = IsX ? (position - r.Left) / Math.Max(1, r.Width) : (r.Bottom - position) / Math.Max(1, r.Height);
            return min + f * (max - min);
        }
    }

    /// <summary>
    /// The shown part of an axis. Each zoom is kept so ZoomReset(n) steps n zooms back; 0 undoes
    /// them all.
    /// </summary>
    public class AxisScaleView {
        private readonly Axis axis;
        private readonly Stack<double[]> zooms = new Stack<double[]>();
        internal AxisScaleView(Axis axis) { this.axis = axis; }
        public bool Zoomable { get; set; } = true;
        public double SmallScrollMinSize { get; set; } = 1;
        public bool IsZoomed => zooms.Count > 0;
        public double ViewMinimum => IsZoomed ? zooms.Peek()[0] : Range()[0];
        public double ViewMaximum => IsZoomed ? zooms.Peek()[1] : Range()[1];
        private double[] Range() {
            axis.GetRange(out double min, out double max);
            return new[] { min, max };
        }
        /// <summary>
        /// The library's AxisScaleView.Zoom is public; here it is internal. Start and end may come
        /// in either order, and each call pushes one view that ZoomReset later pops.
        /// </summary>
        internal void Zoom(double viewStart, double viewEnd) {
            zooms.Push(new[] { Math.Min(viewStart, viewEnd), Math.Max(viewStart, viewEnd) });
            axis.Changed();
        }
        public void ZoomReset(int numberOfViews) {
            for (int i = 0; zooms.Count > 0 && (numberOfViews <= 0 || i < numberOfViews); i++) {
                zooms.Pop();
            }
            axis.Changed();
        }
    }

    /// <summary>
    /// A line across the plot at Position (NaN: none). With IsUserEnabled a click moves it, with
    /// IsUserSelectionEnabled a drag zooms its axis; an Interval above zero rounds the position.
    /// </summary>
    public class Cursor {
        internal readonly Axis Axis;
        internal Cursor(Axis axis) { Axis = axis; }
        public bool IsUserEnabled { get; set; }
        public bool IsUserSelectionEnabled { get; set; }
        public double Interval { get; set; } = 1;
        internal double Position { get; private set; } = double.NaN;
        public void SetCursorPosition(double newPosition) {
            Position = Interval > 0 ? Math.Round(newPosition / Interval) * Interval : newPosition;
            Axis.Changed();
        }
        public void SetCursorPixelPosition(PointF point, bool roundToBoundary) {
            Axis.Chart?.EnsureLayout();
            var r = Axis.Area.PlotRectangle;
            double pixel = Axis.IsX ? point.X : point.Y;
            if (roundToBoundary) {
                pixel = Axis.IsX ? Math.Max(r.Left, Math.Min(r.Right, pixel)) : Math.Max(r.Top, Math.Min(r.Bottom, pixel));
            }
            SetCursorPosition(Axis.PixelPositionToValue(pixel));
        }
    }

    public class HitTestResult {
        public ChartElementType ChartElementType { get; internal set; }
        public ChartArea ChartArea { get; internal set; }
        public Series Series { get; internal set; }
        public int PointIndex { get; internal set; } = -1;
        public object Object { get; internal set; }
    }

    public class ViewEventArgs : EventArgs {
        public ViewEventArgs(Axis axis) { Axis = axis; }
        public Axis Axis { get; }
    }
}
