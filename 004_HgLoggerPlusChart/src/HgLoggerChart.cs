/*
 * A WinForms user control that charts time series read from a SQLite database, showing one
 * fixed-width time window (a "page") at a time, with a horizontal scroll bar that picks the page.
 * Init reads an SQL template for a chart preset from the config database and puts the instrument
 * name into it. It then finds the first and last record times, sets the scroll bar Maximum to the
 * last page index and loads that page. Loading a page adds a time filter before the template's
 * ORDER BY, rebuilds one series per non-time column and sets both axes from the page's Y minimum
 * and maximum. Callers report new rows through ANewMeasurementsLineComing or
 * ANewSensorsLineComing; while the scroll bar sits at its maximum, the view follows the new data.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SQLite;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;


namespace HgLoggerPlusChart { 
    public class HgLoggerChart : UserControl {

        // ---------------------------------------------------
        public static readonly int ChartLineThickness = 1; // line width: 1 pixels 
        /// <summary>
        /// Measurements and Sensors double as indexes into DatabaseTables; Begin and End only mark
        /// the valid range.
        /// </summary>
        public enum ChartType { Begin=-1, Measurements = 0, Sensors=1, End=2 }
        /// <summary>
        /// The Y axis is split into this many intervals, so the grid always has ten steps whatever
        /// the span.
        /// </summary>
        private const int StepsOfYScale = 10;
        /// <summary>
        /// Kept so ANewSensorsLineComing can fetch the template again for the live query.
        /// </summary>
        private string currentChartPreset;
        #region Chart Data
        // for the specific instrument being charted
        public enum TimeRange { Begin = -1, Hour, SixHours, TwelveHours, Day, ThreeDays, End }
        private string _currentSQLStatementForChart; // sample: "SELECT Measurements.InstrumentTime, Measurements.TaCh2, Measurements.TaCh3 FROM Measurements Where Name =  'Instrument'  ORDER BY Measurements.InstrumentTime"
        private ChartType _currentChartType;
        /// <summary>
        /// Guarded by totalSensorsTableRowsLockObj through the TotalSensorsTableRows property, so
        /// it can be read and written from different threads.
        /// </summary>
        private int _totalSensorsTableRows;
        /// <summary>
        /// Both values are written straight through out parameters of
        /// FindDateTimeTicksForTheFirstAndLastRecord; -1 means no row was found or the query
        /// failed.
        /// </summary>
        private long _dateTimeTicksForTheFirstRecord;
        private long _dateTimeTicksForTheLastRecord;

        // ------
        private bool IsUserScrolling { set; get; } = true;
        public string DefaultChartDateTimeFormat { set; get; } = "yyyy-MM-dd HH:mm:ss";
        /// <summary>
        /// Order must match ChartType: index 0 is Measurements, index 1 is Sensors.
        /// </summary>
        private readonly List<string> DatabaseTables = new List<string>() { "Measurements", "Sensors" };
        /// <summary>
        /// Token in stored preset SQL that GetGeneralSQLByChartPreset replaces with the quoted
        /// instrument name.
        /// </summary>
        public const string SQLConnectionPlaceHolder = "[HgLoggerPlusConnectionName]";
        /// <summary>
        /// A DateTime tick is 100 ns, so one second is ten million ticks; TimeRangeToTicks below
        /// builds page widths from this, indexed by TimeRange (Hour = 0 ... ThreeDays = 4).
        /// </summary>
        public const long TicksPerSecond = 10_000_000;
        // time range (the width of the chart)
        private readonly List<long> TimeRangeToTicks = new List<long>() { TicksPerSecond * 60 * 60, TicksPerSecond * 60 * 60 * 6, TicksPerSecond * 60 * 60 * 12, TicksPerSecond * 60 * 60 * 24, TicksPerSecond * 60 * 60 * 24 * 3 };
        /// <summary>
        /// Unclamped window of the page on screen; code reads it through beginCurrentPageTicks and
        /// endCurrentPageTicks, which keep it inside the DateTime range.
        /// </summary>
        private long _beginCurrentPageTicks;
        private long _endCurrentPageTicks;
        /// <summary>
        /// Used as the empty-page Y minimum default and, negated, as the fallback Y scale when
        /// there is no usable data.
        /// </summary>
        private const double YScalingMinDefault = 0.5;
        private const double YRangeDefault = 4;
        /// <summary>
        /// Number of decimals in Y axis labels, used to build the "F3" format string.
        /// </summary>
        public const int ChartYPrecision = 3;
        #endregion

        /// <summary>
        /// When true, axes follow the page's own min and max; when false, ManualSettingYScalingMin
        /// and ManualSettingYRange fix the Y axis.
        /// </summary>
        public bool AutoScaling { set; get; } = true;
        /// <summary>
        /// While AutoScaling is on, SetManualSettingScaleAndRange keeps overwriting these two with
        /// the automatic values, so turning it off starts from the last automatic range.
        /// </summary>
        public double ManualSettingYScalingMin { set; get; } = YScalingMinDefault;
        public double ManualSettingYRange { set; get; } = YRangeDefault;

        private System.ComponentModel.IContainer components = null;
        private HScrollBar hScrollBarChartX;
        private Chart chart1;

        // the full connection string like "Data Source=|DataDirectory|\HgLoggerPlus_Data.db;Version=3;BinaryGuid=False;Pooling=True;DateTimeFormat=Ticks"
        private string dbDataConnectionString { get; set; }
        /// <summary>
        /// The preset database that holds the ChartPreset table; the data connection string above
        /// is used for every Measurements and Sensors query.
        /// </summary>
        private string dbConfigConnectionString { get; set; }
        private string instrumentConnectionName { get; set; }
        /// <summary>
        /// Reads the SQL template stored under the preset name and replaces the placeholder with
        /// the instrument name in single quotes, doubling any quote inside (Tank'A becomes
        /// 'Tank''A'). It returns an empty string when the preset does not exist or a query error
        /// is caught. That empty string later makes GetSQLOfAPage return empty, and no page loads.
        /// A failure in Open is outside the try and reaches the caller.
        /// </summary>
        public string GetGeneralSQLByChartPreset(string preset, string instruConnName) {
            StringBuilder sb = new StringBuilder();

            using (SQLiteConnection sqliteConn = new SQLiteConnection(dbConfigConnectionString)) {
                sqliteConn.Open();
                try {
                    using (SQLiteCommand cmd = new SQLiteCommand(sqliteConn) { CommandText = "SELECT SQL FROM ChartPreset Where Name = @preset" }) {
                        cmd.Parameters.AddWithValue("@preset", preset ?? "");
                        using (SQLiteDataReader reader = cmd.ExecuteReader()) {
                            if (reader.Read()) {
                                string xampleSQLTemplate = reader.GetString(0);
                                // like: "SELECT Measurements.InstrumentTime, Measurements.TaCh2, Measurements.TaCh3 FROM Measurements Where Name = [HgLoggerPlusConnectionName] ORDER BY Measurements.InstrumentTime"
                                sb.Append(xampleSQLTemplate.Replace(SQLConnectionPlaceHolder, "'" + (instruConnName ?? "").Replace("'", "''") + "'")); // // like: "... FROM Measurements Where Name = 'Instrument' ..."
                            }
                        }
                    }
                    return sb.ToString();
                }
                catch (Exception) {
                }
                finally {
                    sqliteConn.Close();
                }
            }
            return sb.ToString();
        }
        /// <summary>
        /// Builds the query for one page by splitting the template at "ORDER BY" and putting a time
        /// range test in between. The template therefore needs an ORDER BY and a WHERE clause that
        /// the " And ..." text can extend. Measurements are filtered on InstrumentTime and Sensors
        /// on ComputerRxTimeLocal, with both bounds inclusive.
        /// </summary>
        private string GetSQLOfAPage(string generalSQL, ChartType chartType, long beginDateTimeTicks, long endDateTimeTicks) {
            if (string.IsNullOrWhiteSpace(generalSQL)) {
                return "";
            }

            string orderByKeyword = "ORDER BY";

            var tableName = DatabaseTables[(int)chartType];
            string[] splittedSQLForChart = generalSQL.Split(new string[] { orderByKeyword }, StringSplitOptions.None);
            StringBuilder result = new StringBuilder();

            result.Append(splittedSQLForChart[0]);
            if (chartType == ChartType.Measurements) {
                result.Append($" And {tableName}.InstrumentTime >= {beginDateTimeTicks} And {tableName}.InstrumentTime <= {endDateTimeTicks} "); // " And Measurements.InstrumentTime >=635830056000000000 And Measurements.InstrumentTime <= 635830884000000000 ";
            }
            else { //Sensors
                result.Append($" And {tableName}.ComputerRxTimeLocal >= {beginDateTimeTicks} And {tableName}.ComputerRxTimeLocal <= {endDateTimeTicks} ");
            }
            result.Append(orderByKeyword);
            result.Append(splittedSQLForChart[1]);

            return result.ToString();
        }
        /// <summary>
        /// Runs two one-row queries on the chart's time column, ascending and descending, to get
        /// the earliest and latest tick values for the instrument. With no matching row, or on a
        /// caught error, the result stays -1. A NULL time maps to DateTime.MinValue or MaxValue.
        /// When onlyNeedLastTicks is set, the first query is skipped and firstRecTicks stays -1.
        /// </summary>
        private void FindDateTimeTicksForTheFirstAndLastRecord(ChartType chartType, string connName, string dbConnStr, out long firstRecTicks, out long lastRecTicks, bool onlyNeedLastTicks = false) {
            firstRecTicks = -1;
            lastRecTicks = -1;

            string tableName = DatabaseTables[(int)chartType];
            string sqlStatementForTheFirstRecord;
            string sqlStatementForTheLastRecord;
            if (chartType == ChartType.Measurements) {
                sqlStatementForTheFirstRecord = $"SELECT {tableName}.InstrumentTime From {tableName} Where Name = @name ORDER BY {tableName}.InstrumentTime Limit 1";
                sqlStatementForTheLastRecord = $"SELECT {tableName}.InstrumentTime From {tableName} Where Name = @name ORDER BY {tableName}.InstrumentTime DESC Limit 1";
            }
            else {//Sensors
                sqlStatementForTheFirstRecord = $"SELECT {tableName}.ComputerRxTimeLocal From {tableName} Where Name = @name ORDER BY {tableName}.ComputerRxTimeLocal Limit 1";
                sqlStatementForTheLastRecord = $"SELECT {tableName}.ComputerRxTimeLocal From {tableName} Where Name = @name ORDER BY {tableName}.ComputerRxTimeLocal DESC Limit 1";
            }

            using ( SQLiteConnection sqliteConn = new SQLiteConnection(dbConnStr)) {
                sqliteConn.Open();
                try {
                    if (!onlyNeedLastTicks) {
                        using (SQLiteCommand cmd = new SQLiteCommand(sqliteConn) { CommandText = sqlStatementForTheFirstRecord }) {
                            cmd.Parameters.AddWithValue("@name", connName ?? "");
                            using (SQLiteDataReader reader = cmd.ExecuteReader()) {
                                if (reader.Read()) {
                                    if (!reader.IsDBNull(0)) {
                                        firstRecTicks = reader.GetInt64(0);
                                    } else {
                                        firstRecTicks = DateTime.MinValue.Ticks;
                                    }
                                }
                            }
                        }
                    }
                    using (SQLiteCommand cmd = new SQLiteCommand(sqliteConn) { CommandText = sqlStatementForTheLastRecord }) {
                        cmd.Parameters.AddWithValue("@name", connName ?? "");
                        using (SQLiteDataReader reader = cmd.ExecuteReader()) {
                            if (reader.Read()) {
                                if (!reader.IsDBNull(0)) {
                                    lastRecTicks = reader.GetInt64(0);
                                } else {
                                    lastRecTicks = DateTime.MaxValue.Ticks;
                                }
                            }
                        }
                    }
                 }
                catch (Exception) {
                }
                finally {
                    sqliteConn.Close();
                }
            }
        }

        // Find measurements count of the computer database
        private int GetRowsOfMeasurementsTable(string connName) {
            int counter = -1;

            using (SQLiteConnection sqliteConn = new SQLiteConnection(dbDataConnectionString)) {
                sqliteConn.Open();
                try {
                    using (SQLiteCommand cmd = new SQLiteCommand(sqliteConn) { CommandText = "SELECT COUNT() FROM Measurements Where Name = @name" }) {
                        cmd.Parameters.AddWithValue("@name", connName ?? "");
                        using (SQLiteDataReader reader = cmd.ExecuteReader()) {
                            if (reader.Read()) {
                                counter = reader.GetInt32(0);
                            }
                        }
                    }
                }
                catch (Exception) {
                }
                finally {
                    sqliteConn.Close();
                }
            }

            return counter; 
        }
        private readonly object totalSensorsTableRowsLockObj = new object();
        /// <summary>
        /// Setting the SQL also derives the chart type from it, so the two never disagree.
        /// </summary>
        public string currentGeneralSQLStatementForChart { 
            set { 
                _currentSQLStatementForChart=value;
                _currentChartType = GetChartTypeBySQLStatement(value);
            } 
            get { 
                return _currentSQLStatementForChart;
            } 
        }
        public ChartType currentChartType { 
            get { return _currentChartType; } 
        }
        public TimeRange currentTimeRange { set; get; }
        public int TotalSensorsTableRows { 
            get {
                lock (totalSensorsTableRowsLockObj) {
                    return _totalSensorsTableRows;
                }
            }
            set {
                lock (totalSensorsTableRowsLockObj) {
                    this._totalSensorsTableRows = value;
                }
            }
        }
        public int TotalMeasurementsTableRows { set; get; }

        public long dateTimeTicksForTheFirstRecord {
            get { return _dateTimeTicksForTheFirstRecord; }
        }
        public long dateTimeTicksForTheLastRecord {
            get { return _dateTimeTicksForTheLastRecord; }
        }

        /// <summary>
        /// Each name sits at the index of its TimeRange value, giving five entries in enum order.
        /// </summary>
        public string[] TimeRangeNameList {
            get {
                string[] names = new string[(int)TimeRange.End]; 
                names[(int)TimeRange.Hour] = "Hour";
                names[(int)TimeRange.SixHours] = "6-Hour";
                names[(int)TimeRange.TwelveHours] = "12-Hour";
                names[(int)TimeRange.Day] = "Day";
                names[(int)TimeRange.ThreeDays] = "3-Day";
                return names;
            }
        }
        /// <summary>
        /// Works out the tick window of a page: it starts pageIndex widths after the first record,
        /// and the last page is pulled back so that it ends exactly at the last record. Example
        /// with the first record at 0, the last at 2.5 h and an Hour range: page 1 gives 1 h to 2
        /// h. For page 2, 0.5 h remains, which is not more than one width, so the begin moves to
        /// 1.5 h and the page ends at 2.5 h. Invalid input leaves both outputs at -1.
        /// </summary>
        private void GetBeginAndEndTicksOfAPage(long theFirstRecDTTicks, long theLastRecDTTicks, TimeRange timeRange, int pageIndex, int totalPages, out long beginTicks, out long endTicks) {
            beginTicks = -1;
            endTicks = -1;

            if (theLastRecDTTicks > theFirstRecDTTicks && pageIndex <= totalPages && pageIndex > -1 && timeRange > TimeRange.Begin && timeRange < TimeRange.End) {
                long beginDTTicks = theFirstRecDTTicks;
                long endDTTicks = theLastRecDTTicks;

                long widthTicksOfAPage = TimeRangeToTicks[(int)timeRange];
                beginTicks = beginDTTicks + (pageIndex * widthTicksOfAPage);
                if (endDTTicks - beginTicks <= widthTicksOfAPage) {
                    beginTicks = endDTTicks - widthTicksOfAPage;
                }
                endTicks = beginTicks + widthTicksOfAPage;
            }

        }
        /// <summary>
        /// Returns the highest page index, not a count, and it is used directly as the scroll bar
        /// Maximum. Example with an Hour range: 2.5 h of data gives 2 (pages 0 to 2), and exactly 2
        /// h gives 1. Without more than one tick of data, or with an invalid range, the result is
        /// 0.
        /// </summary>
        private int GetTotalPages(long theFirstRecDTTicks, long theLastRecDTTicks, TimeRange timeRange) {
            int result = 0;
            if (timeRange > TimeRange.Begin && timeRange < TimeRange.End && theLastRecDTTicks > theFirstRecDTTicks) {
                long diff = theLastRecDTTicks - theFirstRecDTTicks;
                long pageTicks = TimeRangeToTicks[(int)timeRange];

                if ((diff % pageTicks) == 0) {
                    return (int)(diff / pageTicks) - 1;
                } else {
                    return (int)(diff / pageTicks);
                }
            }
            return result;
        }
        /// <summary>
        /// The last page holds the newest data, so a scroll bar at its maximum means the chart
        /// shows live data.
        /// </summary>
        private bool isShowingLiveData {
            get {
                return hScrollBarChartX.Value == hScrollBarChartX.Maximum;
            }
        }

        protected int PreviousHScrollOldValue { set; get; } = -1;
        /// <summary>
        /// Value is set to 0 before Maximum is set to 0, so Value never lies outside the allowed
        /// range.
        /// </summary>
        public HgLoggerChart() {
            InitializeComponent();
            hScrollBarChartX.Value = 0;
            hScrollBarChartX.Maximum = 0;
            AddEventHanlders();
        }
        private void AddEventHanlders() {
            this.Load += new System.EventHandler(this.HgLoggerChart_Load);
            this.SizeChanged += new System.EventHandler(this.HgLoggerChart_SizeChanged);
            this.hScrollBarChartX.Scroll += new ScrollEventHandler(this.HScrollBar1_Scroll);
        }
        /// <summary>
        /// Order matters: both connection strings must be stored before the preset SQL and the row
        /// count are read. The chart type comes from the SQL, and only then can the record time
        /// span be found for the right table. Scrolling is muted while the bar jumps to the last
        /// page, and then that page is loaded once.
        /// </summary>
        public void Init(string chartPreset, TimeRange timeRange, string dataConnStr, string cfgConnStr, string instruConnName, int totalSensorsRows) {
            currentChartPreset = chartPreset;
            ClearAllCharts();
            CleanScrollBar();

            dbDataConnectionString = dataConnStr;
            dbConfigConnectionString = cfgConnStr;

            instrumentConnectionName = instruConnName;
            currentGeneralSQLStatementForChart = GetGeneralSQLByChartPreset(chartPreset, instruConnName);
            currentTimeRange = timeRange;
            TotalMeasurementsTableRows = GetRowsOfMeasurementsTable(instruConnName);
            TotalSensorsTableRows = totalSensorsRows;
            FindDateTimeTicksForTheFirstAndLastRecord(this.currentChartType, instruConnName, dataConnStr, out _dateTimeTicksForTheFirstRecord, out _dateTimeTicksForTheLastRecord);
            IsUserScrolling = false;
            hScrollBarChartX.Maximum = GetTotalPages(dateTimeTicksForTheFirstRecord, dateTimeTicksForTheLastRecord, currentTimeRange);
            hScrollBarChartX.Value = hScrollBarChartX.Maximum;
            IsUserScrolling = true;

            LoadAPageOfDataIntoChart(hScrollBarChartX.Value);
        }
        /// <summary>
        /// With LargeChange 1, a WinForms scroll bar can reach Maximum itself, so the last page is
        /// reachable by dragging.
        /// </summary>
        private void CleanScrollBar() {
            PreviousHScrollOldValue = 0;
            hScrollBarChartX.Minimum = 0;
            hScrollBarChartX.Maximum = 0;
            hScrollBarChartX.LargeChange = 1;
        }

        // A chart can have several curves on the same chart 
        private void CleanAllCurves() {
            if (chart1.Series != null) {
                chart1.Series.Clear();
            }
        }

        /// <summary>
        /// Called off the UI thread, it queues itself with BeginInvoke and returns at once, so the
        /// styling and series clearing happen later. On the UI thread it restyles legend, border
        /// and axes and removes every series.
        /// </summary>
        private void ClearAllCharts() {
            if (chart1.InvokeRequired) {
                Action a = new System.Action(ClearAllCharts);
                chart1.BeginInvoke(a);
            } else {
                // legend
                chart1.Legends[0].DockedToChartArea = chart1.ChartAreas[0].Name;
                chart1.Legends[0].Docking = Docking.Right;
                chart1.Legends[0].IsDockedInsideChartArea = false;
                chart1.Legends[0].BorderDashStyle = ChartDashStyle.Dot;
                chart1.Legends[0].BackColor = Color.Transparent;

                // border
                chart1.BorderDashStyle = ChartDashStyle.Dot;
                chart1.BorderlineWidth = 1;
                chart1.BorderColor = Color.Black;

                // x
                chart1.ChartAreas[0].AxisX.LabelStyle.Format = this.DefaultChartDateTimeFormat;
                chart1.ChartAreas[0].AxisX.IsLabelAutoFit = true;
                chart1.ChartAreas[0].AxisX.MajorGrid.LineDashStyle = ChartDashStyle.Dot;
                chart1.ChartAreas[0].AxisY.MajorGrid.LineDashStyle = ChartDashStyle.Dot;

                // y
                chart1.ChartAreas[0].AxisY.LabelStyle.Format = "F" + ChartYPrecision.ToString();
                CleanAllCurves();
                chart1.ChartAreas[0].AxisY.IsLabelAutoFit = true;
            }
        }
        /// <summary>
        /// Adds a FastLine series with date/time X values. It does nothing and returns false for a
        /// blank name or a name already present, so duplicate column names give a single curve.
        /// </summary>
        private bool AddACurve(string name, string legendName) {
            bool result = false;

            if (!string.IsNullOrWhiteSpace(name) && !string.IsNullOrWhiteSpace(legendName) && chart1.Series.FindByName(name) == null) {
                chart1.Series.Add(name);
                chart1.Series[name].ChartType = SeriesChartType.FastLine;

                chart1.Series[name].LegendText = legendName;
                chart1.Series[name].XValueType = ChartValueType.DateTime;
                chart1.Series[name].BorderWidth = ChartLineThickness;
                result = true;
            }

            return result;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public bool NonRealTimeAddXY(double xValue, double yValue, int columnIndex) {
            bool result = false;
            try {
                chart1.Series[columnIndex].Points.AddXY(xValue, yValue);
                RenewMaxAndMinYValue(yValue);
                return true;
            }
            catch (Exception) {
            }

            return result;
        }
        /// <summary>
        /// Adds the point, then moves the page window so it ends at the last record and spans one
        /// TimeRange width. If the series' first point falls before the window start, that one
        /// point is dropped, so each call adds one point and removes at most one. Axes are then
        /// rescaled or the empty-page placeholder is drawn.
        /// </summary>
        public bool RealTimeAddXY(double xValue, double yValue, int columnIndex) {
            bool result = false;

            if (NonRealTimeAddXY(xValue, yValue, columnIndex)) {
                try {
                    _endCurrentPageTicks = dateTimeTicksForTheLastRecord;
                    _beginCurrentPageTicks = dateTimeTicksForTheLastRecord - TimeRangeToTicks[(int)currentTimeRange];
                    if (DateTime.FromOADate(chart1.Series[columnIndex].Points[0].XValue).Ticks < beginCurrentPageTicks) {
                        chart1.Series[columnIndex].Points.RemoveAt(0);
                    }

                    if (CheckEmptyPage()) {
                        DecorateEmptyPage();
                    }
                    AutoSetXandYScale(AutoScaling);
                    return true;
                }
                catch (Exception) {
                }
            }
            return result;
        }
        /// <summary>
        /// Clamps to the DateTime tick range so new DateTime(...) cannot throw; the -1 from an
        /// invalid page becomes 0 (DateTime.MinValue).
        /// </summary>
        private long beginCurrentPageTicks {
            get {
                if (_beginCurrentPageTicks < DateTime.MinValue.Ticks) {
                    return DateTime.MinValue.Ticks;
                }
                else if (_beginCurrentPageTicks > DateTime.MaxValue.Ticks) {
                    return DateTime.MaxValue.Ticks;
                }
                else {
                    return _beginCurrentPageTicks;
                }
            }
        }
        private long endCurrentPageTicks {
            get {
                if (_endCurrentPageTicks < DateTime.MinValue.Ticks) {
                    return DateTime.MinValue.Ticks;
                }
                else if (_endCurrentPageTicks > DateTime.MaxValue.Ticks) {
                    return DateTime.MaxValue.Ticks;
                }
                else {
                    return _endCurrentPageTicks;
                }
            }
        }

        private double MinYOfThePage { set; get; }
        private double MaxYOfThePage { set; get; }
        /// <summary>
        /// Y min and max start at the opposite extremes so the first value read sets both. The
        /// reader is opened before the series are cleared, so a query that fails keeps the old
        /// curves. Column 0 must hold time ticks, and column n goes to series n-1. Rows at the
        /// MinValue or MaxValue sentinel ticks and NULL cells are skipped. Returns true only when
        /// the query ran.
        /// </summary>
        private bool LoadAPageOfDataIntoChart(int pageIndex) {
            MinYOfThePage = Double.MaxValue;
            MaxYOfThePage = Double.MinValue;
            bool result = false;

            GetBeginAndEndTicksOfAPage(dateTimeTicksForTheFirstRecord, dateTimeTicksForTheLastRecord, currentTimeRange, pageIndex, GetTotalPages(dateTimeTicksForTheFirstRecord, dateTimeTicksForTheLastRecord, currentTimeRange), out _beginCurrentPageTicks, out _endCurrentPageTicks);
            string realSQLStatement = GetSQLOfAPage(currentGeneralSQLStatementForChart, currentChartType, beginCurrentPageTicks, endCurrentPageTicks);
            if (string.IsNullOrWhiteSpace(realSQLStatement)) {
                return result;
            }
            using (SQLiteConnection sqliteConn = new SQLiteConnection(dbDataConnectionString)) {
                sqliteConn.Open();
                try {
                    var cmd = new SQLiteCommand(realSQLStatement, sqliteConn);
                    using (SQLiteDataReader reader = cmd.ExecuteReader()) {
                        CleanAllCurves();
                        for (int columnIndex = 1; columnIndex < reader.FieldCount; columnIndex++) {
                            string curveName = reader.GetName(columnIndex).Trim();
                            AddACurve(curveName, curveName);
                        }
                        while (reader.Read()) {
                            long ticks = reader.GetInt64(0);
                            if (ticks < DateTime.MaxValue.Ticks && ticks > DateTime.MinValue.Ticks) {
                                var xValue = (new DateTime(ticks)).ToOADate();
                                for (int columnIndex = 1; columnIndex < reader.FieldCount; columnIndex++) {
                                    if (!reader.IsDBNull(columnIndex)) {
                                        double yValue = reader.GetDouble(columnIndex);
                                        NonRealTimeAddXY(xValue, yValue, columnIndex - 1);
                                    }
                                }
                            }
                        }
                        if (CheckEmptyPage()) {
                            DecorateEmptyPage();
                        } else {
                            AutoSetXandYScale(AutoScaling);
                        }
                        result = true;
                    }
                }
                catch (Exception) {
                }
                finally {
                    sqliteConn.Close();
                }
            }

            return result;
        }

        /// <summary>
        /// Also true when there are no series at all.
        /// </summary>
        private bool CheckEmptyPage() {
            for (int i = 0; i < chart1.Series.Count; i++) {
                if (chart1.Series[i].Points.Count > 0) {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Puts a zero point at the page start on every series so the axes still render. The Y axis
        /// then shows ManualSettingYScalingMin up to four units above it.
        /// </summary>
        private void DecorateEmptyPage() {
            DateTime dt = new DateTime(beginCurrentPageTicks);
            double xValue = dt.ToOADate();
            for (int i = 0; i < chart1.Series.Count; i++) {
                chart1.Series[i].Points.AddXY(xValue, 0);
            }
            SetXandYRange(YRangeDefault + ManualSettingYScalingMin, ManualSettingYScalingMin);
        }
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private void RenewMaxAndMinYValue(double val) {
            if (MaxYOfThePage < val) {
                MaxYOfThePage = val;
            }
            if (MinYOfThePage > val) {
                MinYOfThePage = val;
            }
            SetManualSettingScaleAndRange();
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private void SetManualSettingScaleAndRange() {
            if (AutoScaling) {
                ManualSettingYScalingMin = MinYOfThePage;
                ManualSettingYRange = MaxYOfThePage - MinYOfThePage;
            }
        }
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private void SetXandYRange(double maxY, double minY) {
            SetXRange();
            SetMaxAndMinOfYScale(maxY, minY);
        }
        /// <summary>
        /// Pins the X axis to the whole page window, even where data covers only part of it.
        /// </summary>
        private void SetXRange() {
            DateTime dt1 = new DateTime(beginCurrentPageTicks);
            DateTime dt2 = new DateTime(endCurrentPageTicks);
            chart1.ChartAreas[0].AxisX.Minimum = dt1.ToOADate();
            chart1.ChartAreas[0].AxisX.Maximum = dt2.ToOADate();
        }

        /// <summary>
        /// Example: a scale from -1.25 to 11.25 gives an interval of 1.25, ten steps.
        /// </summary>
        public void SetMaxAndMinOfYScale(double maxY, double minY) {
            GetMaxAndMinOfYScale(maxY, minY, out double maxYScale, out double minYScale);
            chart1.ChartAreas[0].AxisY.Maximum = maxYScale;
            chart1.ChartAreas[0].AxisY.Minimum = minYScale;
            var interval = (maxYScale - minYScale) / HgLoggerChart.StepsOfYScale;
            chart1.ChartAreas[0].AxisY.Interval = interval;
        }

        /// <summary>
        /// Pads the range so the data fills showAreaRatio of the axis. With max 10 and min 0,
        /// spacing is (10/0.8 - 10)/2 = 1.25, giving -1.25 to 11.25. A flat positive value v gives
        /// 0.5v to 1.5v (4 gives 2 to 6). Any other flat or inverted input falls back to -0.5 to
        /// 0.5, including the untouched extremes of a page with no points.
        /// </summary>
        private void GetMaxAndMinOfYScale(double maxY, double minY, out double maxYScale, out double minYScale, double showAreaRatio = 0.8) {
            maxYScale = -1;
            minYScale = -1;
            if (maxY > minY) {
                double spacing = (((maxY - minY) / showAreaRatio) - (maxY - minY)) / 2;
                maxYScale = maxY + spacing;
                minYScale = minY - spacing;
            }
            else {
                if (maxY > 0) {
                    maxYScale = maxY + maxY/2;
                    minYScale = minY - minY/2;
                } else {
                    maxYScale = YScalingMinDefault;
                    minYScale = -YScalingMinDefault;
                }
            }
        }
        /// <summary>
        /// The check is a case-sensitive substring test for "FROM Measurements"; any other
        /// non-empty SQL counts as Sensors.
        /// </summary>
        public HgLoggerChart.ChartType GetChartTypeBySQLStatement(string sqlStatement) {
            if (string.IsNullOrWhiteSpace(sqlStatement)) {
                return HgLoggerChart.ChartType.Measurements;
            }

            if(sqlStatement.Contains("FROM " + DatabaseTables[(int)ChartType.Measurements])) {
                return HgLoggerChart.ChartType.Measurements;
            }
            return HgLoggerChart.ChartType.Sensors;
        }
        public void AutoSetXandYScale() {
            AutoSetXandYScale(AutoScaling);
        }
        private void AutoSetXandYScale(bool autoScaling=true) {
            if (autoScaling) {
                SetXandYRange(MaxYOfThePage, MinYOfThePage);
            } else {
                SetXandYRange(this.ManualSettingYScalingMin+ this.ManualSettingYRange, this.ManualSettingYScalingMin);
            }
        }
        /// <summary>
        /// Turning zoom off first restores the computed scale and resets any zoom on both axes.
        /// Cursor selection and zoom on X and Y are then set to the same flag.
        /// </summary>
        public void EnableZoom(bool enable = true) {
            if (enable == false) {
                AutoSetXandYScale(AutoScaling);
                chart1.ChartAreas[0].AxisX.ScaleView.ZoomReset(0);
                chart1.ChartAreas[0].AxisY.ScaleView.ZoomReset(0);
            }
            chart1.ChartAreas[0].CursorX.IsUserEnabled = enable;
            chart1.ChartAreas[0].CursorX.Interval = 0;
            chart1.ChartAreas[0].CursorX.IsUserSelectionEnabled = enable;
            chart1.ChartAreas[0].AxisX.ScaleView.Zoomable = enable;
            chart1.ChartAreas[0].AxisX.ScrollBar.IsPositionedInside = true;
            chart1.ChartAreas[0].AxisX.ScrollBar.ButtonStyle = ScrollBarButtonStyles.SmallScroll;
            chart1.ChartAreas[0].AxisX.ScaleView.SmallScrollMinSize = 0;

            // also enable zoom in Y axis
            chart1.ChartAreas[0].CursorY.IsUserEnabled = enable;
            chart1.ChartAreas[0].CursorY.Interval = 0;
            chart1.ChartAreas[0].CursorY.IsUserSelectionEnabled = enable;
            chart1.ChartAreas[0].AxisY.ScaleView.Zoomable = enable;
            chart1.ChartAreas[0].AxisY.ScrollBar.IsPositionedInside = true;
            chart1.ChartAreas[0].AxisY.ScrollBar.ButtonStyle = ScrollBarButtonStyles.SmallScroll;
            chart1.ChartAreas[0].AxisY.ScaleView.SmallScrollMinSize = 0;
        }
        /// <summary>
        /// The chart fills the control above a full-width scroll bar docked at the bottom.
        /// </summary>
        public void Relayout() {
            chart1.Left = 0;
            chart1.Top = 0;
            chart1.Width = this.Width;
            chart1.Height = this.Height - hScrollBarChartX.Height;

            hScrollBarChartX.Left = 0;
            hScrollBarChartX.Top = this.Height - hScrollBarChartX.Height;
            hScrollBarChartX.Width = this.Width;
        }
        /// <summary>
        /// A value beyond Maximum is treated as the last page.
        /// </summary>
        public void HScrollBarChartXScrollHandler() {
            if (IsUserScrolling) {
                if (hScrollBarChartX.Value < hScrollBarChartX.Maximum) {
                    LoadAPageOfDataIntoChart(hScrollBarChartX.Value);
                }
                else {
                    LoadAPageOfDataIntoChart(hScrollBarChartX.Maximum);
                }
            }
        }

        /// <summary>
        /// Live state is captured first, because the steps below may raise Maximum and would make a
        /// viewer on the last page look as if scrolled back. When live, the template plus " DESC
        /// LIMIT 1" fetches only the newest row, which requires the template to end in an ORDER BY
        /// on the time column. That row's column 0 becomes the last record time.
        /// </summary>
        public void ANewSensorsLineComing() {
            bool isLiveDisplaying = isShowingLiveData;
            if (currentChartType == ChartType.Sensors) {
                // Both ends are read again, so a chart opened on an empty table and the page count of
                // a page the user is viewing follow the new rows.
                FindDateTimeTicksForTheFirstAndLastRecord(this.currentChartType, instrumentConnectionName, dbDataConnectionString, out _dateTimeTicksForTheFirstRecord, out _dateTimeTicksForTheLastRecord);
                if (isLiveDisplaying) {
                    System.Text.StringBuilder sb = new System.Text.StringBuilder();
                    sb.Append(this.GetGeneralSQLByChartPreset(currentChartPreset, instrumentConnectionName));
                    sb.Append(" DESC LIMIT 1");

                    using (SQLiteConnection sqliteConn = new SQLiteConnection(dbDataConnectionString)) {
                        sqliteConn.Open();
                        try {
                            using (SQLiteDataReader reader = new SQLiteCommand(sb.ToString(), sqliteConn).ExecuteReader()) {
                                if (reader.Read()) {
                                    _dateTimeTicksForTheLastRecord = reader.GetInt64(0);
                                    if (_dateTimeTicksForTheLastRecord > DateTime.MinValue.Ticks && _dateTimeTicksForTheLastRecord < DateTime.MaxValue.Ticks) {
                                        int totalPages = GetTotalPages(dateTimeTicksForTheFirstRecord, dateTimeTicksForTheLastRecord, currentTimeRange);
                                        // The bar moves forward only when a new page exists, and
                                        // Value follows so the view stays on the newest page.
                                        if (totalPages > hScrollBarChartX.Maximum) {
                                            IsUserScrolling = false;
                                            hScrollBarChartX.Maximum = totalPages;
                                            hScrollBarChartX.Value = totalPages;
                                            IsUserScrolling = true;
                                        }
                                        DateTime dt = new DateTime(_dateTimeTicksForTheLastRecord);
                                        double xValue = dt.ToOADate();

                                        // assuming first column is the time
                                        for (int columnIndex = 1; columnIndex < reader.FieldCount; columnIndex++) {
                                            if (!reader.IsDBNull(columnIndex)) {
                                                RealTimeAddXY(xValue, reader.GetDouble(columnIndex), columnIndex - 1);
                                            }
                                        }

                                    }
                                }
                                reader.Close();
                                reader.Dispose();
                            }
                        }
                        catch (Exception) {
                        }
                        finally {
                            sqliteConn.Close();
                        }
                    }
                    return;
                }
                // Not live: the range grows so the new page becomes reachable, but Value is left
                // where the user put it.
                int pages = GetTotalPages(dateTimeTicksForTheFirstRecord, dateTimeTicksForTheLastRecord, currentTimeRange);
                if (pages > hScrollBarChartX.Maximum) {
                    IsUserScrolling = false;
                    hScrollBarChartX.Maximum = pages;
                    IsUserScrolling = true;
                }
            }
        }
        /// <summary>
        /// Measurements update by reloading the whole last page rather than appending one point.
        /// Maximum only grows, and the view jumps to the newest page only if it was showing live
        /// data before the update.
        /// </summary>
        public void ANewMeasurementsLineComing() {
            if (currentChartType == ChartType.Measurements) {
                TotalMeasurementsTableRows = GetRowsOfMeasurementsTable(instrumentConnectionName);
                bool isLiveDisplaying = isShowingLiveData;
                // Both ends are read again: a chart opened on an empty table has no first record yet.
                FindDateTimeTicksForTheFirstAndLastRecord(this.currentChartType, instrumentConnectionName, dbDataConnectionString, out _dateTimeTicksForTheFirstRecord, out _dateTimeTicksForTheLastRecord);
                int totalPages = GetTotalPages(dateTimeTicksForTheFirstRecord, dateTimeTicksForTheLastRecord, currentTimeRange);

                if (totalPages > hScrollBarChartX.Maximum) {
                    IsUserScrolling = false;
                    hScrollBarChartX.Maximum = totalPages;
                    IsUserScrolling = true;
                }

                if (isLiveDisplaying) {
                    IsUserScrolling = false;
                    hScrollBarChartX.Value = totalPages;
                    IsUserScrolling = true;
                    LoadAPageOfDataIntoChart(totalPages);
                }
            }
        }

        private void HgLoggerChart_SizeChanged(object sender, EventArgs e) {
            Relayout();
        }
        private void HgLoggerChart_Load(object sender, EventArgs e) {
        }

        private void HScrollBar1_Scroll(object sender, ScrollEventArgs e) {
            // A page loads only on the event whose new value equals its old value, once per new
            // old value, so one click loads one page. Mono reports no old value (-1); its
            // EndScroll, which ends each click and drag, counts as that event.
            int oldValue = e.OldValue < 0 && e.Type == ScrollEventType.EndScroll ? e.NewValue : e.OldValue;
            // PreviousHScrollOldValue keeps the last old value that was handled, so later events
            // that report the same old value do nothing.
            if (PreviousHScrollOldValue != oldValue) { // overcome bad SmallChange behavior: fire two scrolls per click, one for click and one for complete
                if (e.NewValue == oldValue) {
                    HScrollBarChartXScrollHandler();
                }
                PreviousHScrollOldValue = oldValue;
            }
        }


        /// <summary>
        /// Writes the chart as drawn, without the scroll bar, to the given path.
        /// </summary>
        public void SaveImage(string path, ChartImageFormat format) {
            chart1.SaveImage(path,format );
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer-style layout; the positions and sizes set here are replaced by Relayout on each
        /// size change. SuppressExceptions keeps chart drawing errors from being thrown. The
        /// placeholder series is removed by ClearAllCharts in Init.
        /// </summary>
        private void InitializeComponent() {
            ChartArea chartArea1 = new ChartArea();
            Legend legend1 = new Legend();
            Series series1 = new Series();
            this.hScrollBarChartX = new HScrollBar();
            this.chart1 = new Chart();
            ((ISupportInitialize)(this.chart1)).BeginInit();
            this.SuspendLayout();
            // 
            // hScrollBarChartX
            // 
            this.hScrollBarChartX.Location = new Point(234, 359);
            this.hScrollBarChartX.Name = "hScrollBarChartX";
            this.hScrollBarChartX.Size = new Size(80, 17);
            this.hScrollBarChartX.TabIndex = 0;
            // 
            // chart1
            // 
            chartArea1.Name = "ChartArea1";
            this.chart1.ChartAreas.Add(chartArea1);
            legend1.Name = "Legend1";
            this.chart1.Legends.Add(legend1);
            this.chart1.Location = new Point(53, 19);
            this.chart1.Name = "chart1";
            series1.ChartArea = "ChartArea1";
            series1.Legend = "Legend1";
            series1.Name = "Series1";
            this.chart1.Series.Add(series1);
            this.chart1.Size = new Size(347, 287);
            this.chart1.SuppressExceptions = true;
            this.chart1.TabIndex = 1;
            this.chart1.Text = "chart1";
            // 
            // HgLoggerChart
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.chart1);
            this.Controls.Add(this.hScrollBarChartX);
            this.Name = "HgLoggerChart";
            this.Size = new Size(726, 400);
            ((ISupportInitialize)(this.chart1)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
