// Stand-in for Mono, whose System.Windows.Forms.DataVisualization is an empty shell (ChartAreas.Add,
// Series.Add and BeginInit throw NotImplementedException). A plain chart control written from the
// calls of HgLoggerChart (004) and PMTChart (001): chart areas stacked top to bottom, each series
// drawn as lines, axes with labels and grid at their interval, strip lines as bands, markers as
// small shapes, legends as text; hit tests, cursors, zoom by dragging and PNG export.
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace System.Windows.Forms.DataVisualization.Charting {
    public class Chart : Control, ISupportInitialize {
        private static readonly Color[] Palette = { Color.RoyalBlue, Color.OrangeRed, Color.ForestGreen, Color.DarkViolet, Color.Goldenrod, Color.Teal, Color.Brown, Color.DeepPink };
        private const int HitDistance = 5;
        private int updatesSuspended;
        private bool laidOut;
        private ChartArea selectionArea;
        private Point selectionStart, selectionEnd;

        public Chart() {
            ChartAreas = new ChartAreaCollection(this);
            Legends = new LegendCollection(this);
            Series = new SeriesCollection(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            BackColor = Color.White;
        }

        public ChartAreaCollection ChartAreas { get; }
        public LegendCollection Legends { get; }
        public SeriesCollection Series { get; }
        /// <summary>
        /// When true, an error while drawing leaves the chart blank instead of reaching the caller.
        /// </summary>
        public bool SuppressExceptions { get; set; }
        public ChartDashStyle BorderDashStyle { get; set; } = ChartDashStyle.NotSet;
        public int BorderlineWidth { get; set; } = 1;
        public Color BorderColor { get; set; } = Color.Black;
        public event EventHandler<ViewEventArgs> AxisViewChanged;

        public void BeginInit() { }
        public void EndInit() { }
        internal void SuspendUpdates() => updatesSuspended++;
        internal void ResumeUpdates() {
            if (updatesSuspended > 0 && --updatesSuspended == 0) {
                Changed();
            }
        }
        internal void Changed() {
            laidOut = false;
            if (updatesSuspended == 0) {
                Invalidate();
            }
        }

        internal IEnumerable<Series> SeriesOf(ChartArea area) {
            return Series.Where(s => s.Enabled && (s.ChartArea == area.Name || (s.ChartArea == "" && ChartAreas.Count > 0 && ChartAreas[0] == area)));
        }
        private Color ColorOf(Series s) => s.Color.IsEmpty ? Palette[Series.IndexOf(s) % Palette.Length] : s.Color;
        private Legend LegendOf(ChartArea area) {
            return Legends.FirstOrDefault(l => l.Enabled && (l.DockedToChartArea == area.Name || (l.DockedToChartArea == "" && ChartAreas[0] == area)));
        }
        private IEnumerable<Series> LegendEntries(Legend legend, ChartArea area) {
            return SeriesOf(area).Where(s => s.Legend == legend.Name || s.Legend == "");
        }
        private static string LegendTextOf(Series s) => s.LegendText == "" ? s.Name : s.LegendText;

        #region Layout
        internal void EnsureLayout() {
            if (!laidOut) {
                using (var bmp = new Bitmap(1, 1))
                using (var g = Graphics.FromImage(bmp)) {
                    LayoutAreas(g, ClientRectangle);
                }
            }
        }
        /// <summary>
        /// Areas share the height evenly. Each plot leaves room for the Y labels on the left, the
        /// X labels below, and on the right for a legend docked outside the area.
        /// </summary>
        private void LayoutAreas(Graphics g, Rectangle bounds) {
            int n = Math.Max(1, ChartAreas.Count);
            int lineHeight = (int)Math.Ceiling(g.MeasureString("0", Font).Height);
            for (int i = 0; i < ChartAreas.Count; i++) {
                var area = ChartAreas[i];
                var box = new Rectangle(bounds.Left, bounds.Top + bounds.Height * i / n, bounds.Width, bounds.Height / n);
                int labelWidth = AxisLabels(area.AxisY).Select(l => (int)g.MeasureString(l.Value, Font).Width).DefaultIfEmpty(0).Max();
                int right = 12;
                var legend = LegendOf(area);
                if (legend != null && !legend.IsDockedInsideChartArea) {
                    right += LegendSize(g, legend, area).Width + 6;
                }
                area.PlotRectangle = Rectangle.FromLTRB(box.Left + labelWidth + 10, box.Top + lineHeight / 2 + 6, Math.Max(box.Left + labelWidth + 20, box.Right - right), Math.Max(box.Top + lineHeight + 16, box.Bottom - lineHeight - 10));
            }
            laidOut = true;
        }
        private Size LegendSize(Graphics g, Legend legend, ChartArea area) {
            var texts = LegendEntries(legend, area).Select(LegendTextOf).ToList();
            int width = texts.Select(t => (int)g.MeasureString(t, Font).Width).DefaultIfEmpty(0).Max() + 30;
            return new Size(width, texts.Count * (Font.Height + 2) + 6);
        }
        /// <summary>
        /// Ticks from the view minimum every LabelStyle.Interval (else Interval, else a fifth of the
        /// view), at most a hundred.
        /// </summary>
        private IEnumerable<KeyValuePair<double, string>> AxisLabels(Axis axis) {
            axis.GetViewRange(out double min, out double max);
            double step = axis.LabelStyle.Interval > 0 ? axis.LabelStyle.Interval : axis.Interval > 0 ? axis.Interval : (max - min) / 5;
            if ((max - min) / step > 100) {
                step = (max - min) / 5;
            }
            bool isDate = axis.IsX && SeriesOf(axis.Area).Any(s => s.XValueType == ChartValueType.DateTime);
            for (int i = 0; min + i * step <= max + step * 1e-9; i++) {
                double v = min + i * step;
                yield return new KeyValuePair<double, string>(v, FormatLabel(v, axis.LabelStyle.Format, isDate));
            }
        }
        private static string FormatLabel(double v, string format, bool isDate) {
            try {
                return isDate ? DateTime.FromOADate(v).ToString(format == "" ? "g" : format) : v.ToString(format == "" ? "G6" : format);
            } catch (Exception) {
                return v.ToString();
            }
        }
        #endregion

        #region Drawing
        protected override void OnPaint(PaintEventArgs e) {
            base.OnPaint(e);
            try {
                Draw(e.Graphics, ClientRectangle);
            } catch (Exception) when (SuppressExceptions) {
            }
        }
        private void Draw(Graphics g, Rectangle bounds) {
            g.Clear(BackColor);
            LayoutAreas(g, bounds);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            foreach (var area in ChartAreas) {
                DrawArea(g, area);
            }
            if (selectionArea != null) {
                using (var pen = new Pen(Color.Gray) { DashStyle = DashStyle.Dash }) {
                    g.DrawRectangle(pen, Rectangle.FromLTRB(Math.Min(selectionStart.X, selectionEnd.X), Math.Min(selectionStart.Y, selectionEnd.Y), Math.Max(selectionStart.X, selectionEnd.X), Math.Max(selectionStart.Y, selectionEnd.Y)));
                }
            }
            if (BorderDashStyle != ChartDashStyle.NotSet && BorderlineWidth > 0) {
                using (var pen = MakePen(BorderColor, BorderlineWidth, BorderDashStyle)) {
                    g.DrawRectangle(pen, bounds.Left, bounds.Top, bounds.Width - 1, bounds.Height - 1);
                }
            }
        }
        private void DrawArea(Graphics g, ChartArea area) {
            var plot = area.PlotRectangle;
            foreach (var axis in new[] { area.AxisX, area.AxisY }) {
                foreach (var strip in axis.StripLines) {
                    DrawStrip(g, axis, strip);
                }
            }
            DrawAxis(g, area.AxisX);
            DrawAxis(g, area.AxisY);

            var clip = g.Clip;
            g.SetClip(plot);
            foreach (var s in SeriesOf(area)) {
                DrawSeries(g, area, s);
            }
            foreach (var cursor in new[] { area.CursorX, area.CursorY }) {
                if (!double.IsNaN(cursor.Position)) {
                    float p = Pixel(cursor.Axis, cursor.Position);
                    if (cursor.Axis.IsX) {
                        g.DrawLine(Pens.Red, p, plot.Top, p, plot.Bottom);
                    } else {
                        g.DrawLine(Pens.Red, plot.Left, p, plot.Right, p);
                    }
                }
            }
            g.Clip = clip;
            g.DrawRectangle(Pens.Black, plot);

            var legend = LegendOf(area);
            if (legend != null) {
                DrawLegend(g, legend, area);
            }
        }
        private void DrawAxis(Graphics g, Axis axis) {
            var plot = axis.Area.PlotRectangle;
            RectangleF lastLabel = RectangleF.Empty;
            using (var gridPen = MakePen(Color.LightGray, 1, axis.MajorGrid.LineDashStyle)) {
                foreach (var label in AxisLabels(axis)) {
                    float p = Pixel(axis, label.Key);
                    var size = g.MeasureString(label.Value, Font);
                    RectangleF rect;
                    if (axis.IsX) {
                        g.DrawLine(gridPen, p, plot.Top, p, plot.Bottom);
                        rect = new RectangleF(Math.Max(0, Math.Min(Width - size.Width, p - size.Width / 2)), plot.Bottom + 4, size.Width, size.Height);
                    } else {
                        g.DrawLine(gridPen, plot.Left, p, plot.Right, p);
                        rect = new RectangleF(plot.Left - size.Width - 4, p - size.Height / 2, size.Width, size.Height);
                    }
                    // Auto-fit here means a label that would overlap the one before is left out.
                    if (!axis.IsLabelAutoFit || !rect.IntersectsWith(lastLabel)) {
                        g.DrawString(label.Value, Font, Brushes.Black, rect.Location);
                        lastLabel = rect;
                    }
                }
            }
        }
        private void DrawStrip(Graphics g, Axis axis, StripLine strip) {
            axis.GetViewRange(out double min, out double max);
            double offset = StripLine.ToAxisUnits(strip.IntervalOffset, strip.IntervalOffsetType);
            double width = StripLine.ToAxisUnits(strip.StripWidth, strip.StripWidthType);
            double start = offset;
            if (strip.Interval > 0) {
                start += Math.Floor((min - offset - width) / strip.Interval) * strip.Interval;
            }
            var plot = axis.Area.PlotRectangle;
            for (int i = 0; i < 1000 && start <= max; i++, start += strip.Interval) {
                if (start + width >= min) {
                    float a = Clamp(Pixel(axis, start), axis.IsX ? plot.Left : plot.Top, axis.IsX ? plot.Right : plot.Bottom);
                    float b = Clamp(Pixel(axis, start + width), axis.IsX ? plot.Left : plot.Top, axis.IsX ? plot.Right : plot.Bottom);
                    var band = axis.IsX ? RectangleF.FromLTRB(Math.Min(a, b), plot.Top, Math.Max(a, b), plot.Bottom) : RectangleF.FromLTRB(plot.Left, Math.Min(a, b), plot.Right, Math.Max(a, b));
                    if (!strip.BackColor.IsEmpty) {
                        using (var brush = new SolidBrush(strip.BackColor)) {
                            g.FillRectangle(brush, band);
                        }
                    }
                    if (!strip.BorderColor.IsEmpty && strip.BorderWidth > 0) {
                        using (var pen = MakePen(strip.BorderColor, strip.BorderWidth, strip.BorderDashStyle)) {
                            g.DrawRectangle(pen, band.X, band.Y, band.Width, band.Height);
                        }
                    }
                    if (!string.IsNullOrEmpty(strip.Text)) {
                        using (var format = new StringFormat { Alignment = strip.TextAlignment }) {
                            g.DrawString(strip.Text, Font, Brushes.Black, band, format);
                        }
                    }
                }
                if (strip.Interval <= 0) {
                    break;
                }
            }
        }
        /// <summary>
        /// NaN or infinite values break the line; markers are drawn over it.
        /// </summary>
        private void DrawSeries(Graphics g, ChartArea area, Series s) {
            var segment = new List<PointF>();
            var toX = area.AxisX.PixelMapper();
            var toY = area.AxisY.PixelMapper();
            // No chart type is consulted. Every series is drawn as connected lines, whereas the
            // .NET chart draws each series in the form its ChartType sets.
            using (var pen = MakePen(ColorOf(s), s.BorderWidth, s.BorderDashStyle)) {
                foreach (var p in s.Points) {
                    if (IsDrawable(p)) {
                        segment.Add(new PointF(Clamp(toX(p.XValue)), Clamp(toY(p.YValues[0]))));
                    } else {
                        DrawSegment(g, pen, segment);
                    }
                }
                DrawSegment(g, pen, segment);
            }
            foreach (var p in s.Points) {
                if (p.MarkerStyle != MarkerStyle.None && IsDrawable(p)) {
                    DrawMarker(g, p, Clamp(toX(p.XValue)), Clamp(toY(p.YValues[0])), p.MarkerColor.IsEmpty ? ColorOf(s) : p.MarkerColor);
                }
            }
        }
        private static bool IsDrawable(DataPoint p) {
            return !double.IsNaN(p.XValue) && !double.IsInfinity(p.XValue) && !double.IsNaN(p.YValues[0]) && !double.IsInfinity(p.YValues[0]);
        }
        private static void DrawSegment(Graphics g, Pen pen, List<PointF> segment) {
            if (segment.Count > 1) {
                g.DrawLines(pen, segment.ToArray());
            }
            segment.Clear();
        }
        private static void DrawMarker(Graphics g, DataPoint p, float x, float y, Color color) {
            float r = Math.Max(1, p.MarkerSize) / 2f;
            using (var brush = new SolidBrush(color))
            using (var pen = new Pen(color, 2)) {
                // Only Square, Diamond and Cross are drawn. Any other marker style, such as Circle
                // or Triangle, leaves nothing on the plot, while the .NET chart draws each of
                // them.
                switch (p.MarkerStyle) {
                    case MarkerStyle.Square:
                        g.FillRectangle(brush, x - r, y - r, 2 * r, 2 * r);
                        break;
                    case MarkerStyle.Diamond:
                        g.FillPolygon(brush, new[] { new PointF(x, y - r), new PointF(x + r, y), new PointF(x, y + r), new PointF(x - r, y) });
                        break;
                    case MarkerStyle.Cross:
                        g.DrawLine(pen, x - r, y, x + r, y);
                        g.DrawLine(pen, x, y - r, x, y + r);
                        break;
                }
            }
        }
        private void DrawLegend(Graphics g, Legend legend, ChartArea area) {
            var size = LegendSize(g, legend, area);
            var plot = area.PlotRectangle;
            int left = legend.IsDockedInsideChartArea ? plot.Right - size.Width - 4 : plot.Right + 8;
            var box = new Rectangle(left, plot.Top + 4, size.Width, size.Height);
            using (var brush = new SolidBrush(legend.BackColor)) {
                g.FillRectangle(brush, box);
            }
            if (legend.BorderDashStyle != ChartDashStyle.NotSet) {
                using (var pen = MakePen(Color.Black, 1, legend.BorderDashStyle)) {
                    g.DrawRectangle(pen, box);
                }
            }
            int y = box.Top + 3;
            foreach (var s in LegendEntries(legend, area)) {
                using (var pen = new Pen(ColorOf(s), 2)) {
                    g.DrawLine(pen, box.Left + 4, y + Font.Height / 2, box.Left + 22, y + Font.Height / 2);
                }
                g.DrawString(LegendTextOf(s), Font, Brushes.Black, box.Left + 26, y);
                y += Font.Height + 2;
            }
        }
        private static float Pixel(Axis axis, double value) => Clamp(axis.ValueToPixelPosition(value));
        private static float Clamp(double pixel) => (float)Math.Max(-100000, Math.Min(100000, pixel));
        private static float Clamp(float v, float min, float max) => Math.Max(min, Math.Min(max, v));
        private static Pen MakePen(Color color, int width, ChartDashStyle style) {
            var pen = new Pen(color, Math.Max(1, width));
            switch (style) {
                case ChartDashStyle.Dash: pen.DashStyle = DashStyle.Dash; break;
                case ChartDashStyle.DashDot: pen.DashStyle = DashStyle.DashDot; break;
                case ChartDashStyle.DashDotDot: pen.DashStyle = DashStyle.DashDotDot; break;
                case ChartDashStyle.Dot: pen.DashStyle = DashStyle.Dot; break;
            }
            return pen;
        }
        #endregion

        #region Hit test, cursors and zoom
        /// <summary>
        /// A data point within a few pixels of (x, y) in the area's plot, else the edge of the plot
        /// where the axes lie, else Nothing.
        /// </summary>
        public HitTestResult HitTest(int x, int y, bool ignoreTransparent) {
            return HitTest(x, y, ignoreTransparent, ChartElementType.DataPoint, ChartElementType.Axis)[0];
        }
        /// <summary>
        /// One result: the first hit among the requested kinds of element.
        /// </summary>
        public HitTestResult[] HitTest(int x, int y, bool ignoreTransparent, params ChartElementType[] requestedElement) {
            EnsureLayout();
            var result = new HitTestResult();
            var area = AreaAt(x, y);
            if (area != null) {
                var plot = area.PlotRectangle;
                double best = HitDistance;
                if (requestedElement.Contains(ChartElementType.DataPoint)) {
                    var toX = area.AxisX.PixelMapper();
                    var toY = area.AxisY.PixelMapper();
                    foreach (var s in SeriesOf(area)) {
                        for (int i = 0; i < s.Points.Count; i++) {
                            var p = s.Points[i];
                            if (IsDrawable(p)) {
                                double d = Math.Sqrt(Math.Pow(toX(p.XValue) - x, 2) + Math.Pow(toY(p.YValues[0]) - y, 2));
                                if (d <= best) {
                                    best = d;
                                    result = new HitTestResult { ChartElementType = ChartElementType.DataPoint, ChartArea = area, Series = s, PointIndex = i, Object = p };
                                }
                            }
                        }
                    }
                }
                // A point inside the plot with no data point near it and away from the left and
                // bottom edges stays Nothing here, with only ChartArea set. The .NET chart reports
                // such a point as PlottingArea.
                if (result.ChartElementType == ChartElementType.Nothing && requestedElement.Contains(ChartElementType.Axis)) {
                    if (Math.Abs(x - plot.Left) <= HitDistance) {
                        result = new HitTestResult { ChartElementType = ChartElementType.Axis, ChartArea = area, Object = area.AxisY };
                    } else if (Math.Abs(y - plot.Bottom) <= HitDistance) {
                        result = new HitTestResult { ChartElementType = ChartElementType.Axis, ChartArea = area, Object = area.AxisX };
                    }
                }
                result.ChartArea = area;
            }
            return new[] { result };
        }
        private ChartArea AreaAt(int x, int y) {
            return ChartAreas.FirstOrDefault(a => Rectangle.Inflate(a.PlotRectangle, HitDistance, HitDistance).Contains(x, y));
        }

        protected override void OnMouseDown(MouseEventArgs e) {
            EnsureLayout();
            var area = e.Button == MouseButtons.Left ? AreaAt(e.X, e.Y) : null;
            if (area != null) {
                foreach (var cursor in new[] { area.CursorX, area.CursorY }) {
                    if (cursor.IsUserEnabled) {
                        cursor.SetCursorPixelPosition(e.Location, true);
                    }
                }
                if (area.CursorX.IsUserSelectionEnabled || area.CursorY.IsUserSelectionEnabled) {
                    selectionArea = area;
                    selectionStart = selectionEnd = e.Location;
                }
            }
            base.OnMouseDown(e);
        }
        protected override void OnMouseMove(MouseEventArgs e) {
            if (selectionArea != null) {
                selectionEnd = e.Location;
                Invalidate();
            }
            base.OnMouseMove(e);
        }
        /// <summary>
        /// A drag of more than a few pixels zooms each zoomable axis whose cursor allows selection.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e) {
            var area = selectionArea;
            selectionArea = null;
            if (area != null) {
                if (Math.Abs(e.X - selectionStart.X) > HitDistance && area.CursorX.IsUserSelectionEnabled) {
                    ZoomByUser(area.AxisX, selectionStart.X, e.X);
                }
                if (Math.Abs(e.Y - selectionStart.Y) > HitDistance && area.CursorY.IsUserSelectionEnabled) {
                    ZoomByUser(area.AxisY, selectionStart.Y, e.Y);
                }
                Invalidate();
            }
            base.OnMouseUp(e);
        }
        private void ZoomByUser(Axis axis, int pixelFrom, int pixelTo) {
            if (axis.ScaleView.Zoomable) {
                axis.ScaleView.Zoom(axis.PixelPositionToValue(pixelFrom), axis.PixelPositionToValue(pixelTo));
                // Only AxisViewChanged is raised after the zoom. The .NET chart also raises
                // AxisViewChanging before it, and the cursor's selection range events.
                AxisViewChanged?.Invoke(this, new ViewEventArgs(axis));
            }
        }
        #endregion

        public void SaveImage(string imageFileName, ChartImageFormat format) {
            using (var bmp = new Bitmap(Math.Max(1, Width), Math.Max(1, Height))) {
                using (var g = Graphics.FromImage(bmp)) {
                    Draw(g, new Rectangle(0, 0, bmp.Width, bmp.Height));
                }
                laidOut = false;
                // The format argument is not used, so the file is always written as PNG. The .NET
                // chart writes the image in the format it is given.
                bmp.Save(imageFileName, ImageFormat.Png);
            }
        }
    }
}
