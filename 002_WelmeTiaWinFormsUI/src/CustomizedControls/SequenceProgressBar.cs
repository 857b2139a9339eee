/*
 * Draws a timeline chart of named sequence steps as horizontal bars. Each bar is split into a done
 * part and a pending part at the current counter, next to a column of step labels and a scale of
 * dotted time marks. Callers add bars, set the sequence name and report progress through Counting.
 * Public entry points that touch the UI check InvokeRequired and post their work to the control's
 * thread. Drawing goes into a cached bitmap sized for the bar count, which is then copied onto the
 * inner panel, and the panel's height is set to match.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using WelmeTia.Utilities;

namespace WelmeTia.WinFormsUI.CustomizedControls
{
    public class SequenceProgressBar : UserControl
    {
        #region Variables
        const string TitlePrefix = "Current sequence:  ";
        const string EmptySequenceName = "[None]";
        private Bitmap _bitmap;
        private Graphics _graphics;
        /// <summary>
        /// Each row takes heightOfEveryBar + distanceBetweenTwoBars = 22 pixels; the drawing code
        /// uses this stride for bar lines, labels and grid lines.
        /// </summary>
        private const int heightOfEveryBar = 12;
        private const int distanceBetweenTwoBars = 10;
        private const int topSpaceOfPregressBars = 25;
        /// <summary>
        /// X coordinate where the bar area begins; everything to its left is the label column.
        /// </summary>
        private const int leftBeginningPosOfBarsArea = 350;//默认 350
        private const int distanceBetweenTwoMarkLines = 25;
        /// <summary>
        /// Used only to choose the mark spacing for long timelines, which keeps the number of time
        /// marks near this value.
        /// </summary>
        private const int maxMarkLines = 20;
        private const string SequenceCmdNameFontFamily = "Segoe UI";
        private const float SequenceCmdNameFontEmSize = 9;
        private const FontStyle SequenceCmdNameFontStyle = FontStyle.Bold;

        private const string TimeMarkerFontFamily = "Segoe UI";
        private const float TimeMarkerFontEmSize = 9;
        private const FontStyle TimeMarkerFontStyle = FontStyle.Regular;
        #endregion
        #region Common properties/methods
        /// <summary>
        /// Holds all bars plus the shared counter and sequence name that DrawProgressBarsUnsafe
        /// reads each time it draws.
        /// </summary>
        protected ProgressBarsCollection ProgressBars { get; set; } = new ProgressBarsCollection();

        /// <summary>
        /// Keeps the bars in insertion order and tracks the timeline range: StartPoint is only ever
        /// set to 0 here, and EndPoint is the largest bar end seen since the last Clear.
        /// </summary>
        protected sealed class ProgressBarsCollection : IEnumerable<ProgressBarItem>
        {
            public ProgressBarsCollection() { }
            List<ProgressBarItem> Items { get; } = new List<ProgressBarItem>();
            
            private int InternalGlobalStartPoint { get; set; } //不包括，只缓存起始序列的开始点，避免跨序列时重新计算起始点。
            /// <summary>
            /// Starts at 1 so the scale division in DrawProgressBarsUnsafe has a nonzero range even
            /// before any bar is added.
            /// </summary>
            private int InternalGlobalEndPoint { get; set; } = 1;
            private int InternalCurrentCounter { get; set; }
            private string InternalCurrentSequenceName { get; set; } = "";
            public string CurrentSequenceName
            {
                get { return InternalCurrentSequenceName; }
                set { InternalCurrentSequenceName = value; }
            }
            public int CurrentCounter
            {
                get { return InternalCurrentCounter; }
                set { InternalCurrentCounter = value; }
            }

            public int StartPoint
            {
                get { return InternalGlobalStartPoint; }
            }
            public int EndPoint
            {
                get { return InternalGlobalEndPoint; }
            }

            /// <summary>
            /// Normalises input before storing it. A blank name becomes "--", a negative start
            /// becomes 0, and an end before the start is pulled up to it. For example, ("", -3, -5)
            /// becomes "--" spanning 0 to 0, and the private overload then widens it to 0 to 1. The
            /// result is always true.
            /// </summary>
            public bool AddABar(string barName, int barStart, int barEnd, string description, Color barColor = new Color())
            {
                bool returnResult = true;

                if (string.IsNullOrWhiteSpace(barName)) { barName = "--"; }
                if (barStart < 0) { barStart = 0; }
                if (barEnd < barStart) { barEnd = barStart; }
                ProgressBarItem newItem = new ProgressBarItem(barName, barStart, barEnd, description, barColor);
                AddABar(newItem);
                return returnResult;
            }
            /// <summary>
            /// Any bar that is not longer than zero is widened to one unit. The first bar replaces
            /// the initial EndPoint of 1 with its own end, and later bars can only raise it.
            /// Returns false only for a null item.
            /// </summary>
            private bool AddABar(ProgressBarItem item)
            {
                bool returnResult = false;
                if (item != null)
                {
                    if (item.EndPoint <= item.StartPoint) { item.EndPoint = item.StartPoint + 1; }
                    if (Items.Count == 0)
                    {
                        InternalGlobalEndPoint = item.EndPoint;
                    }
                    else
                    {
                        if (InternalGlobalEndPoint < item.EndPoint) { InternalGlobalEndPoint = item.EndPoint; }
                    }
                    Items.Add(item);
                    returnResult = true;
                }
                return returnResult;
            }
            private bool DeleteABar(string barName)
            {
                bool returnResult = false;

                for (int i = 0; i < Items.Count; i++)
                {
                    // Names are compared after trimming both sides, and only the first match is
                    // handled.
                    if (Items[i].Name.Trim() == barName.Trim())
                    {
                        returnResult = DeleteABar(i);
                        break;
                    }
                }

                return returnResult;
            }
            private bool DeleteABar(int barIndex)
            {
                bool returnResult = true;
                if (InternalGlobalEndPoint == Items[barIndex].EndPoint)
                {
                    Items.RemoveAt(barIndex);
                    FindGlobalStartAndEndPoint();
                }
                return returnResult;
            }

            /// <summary>
            /// Scans every remaining bar and raises EndPoint to the largest end it finds.
            /// </summary>
            private void FindGlobalStartAndEndPoint()
            {
                int number = Items.Count;
                for (int i = 0; i < number; i++)
                {
                    if (InternalGlobalEndPoint < Items[i].EndPoint) { InternalGlobalEndPoint = Items[i].EndPoint; }
                }
            }

            public int Count
            {
                get { return Items.Count; }
            }
            /// <summary>
            /// The setter swaps the item as given; only AddABar and Clear change EndPoint.
            /// </summary>
            public ProgressBarItem this[int i]
            {
                get { return Items[i]; }
                set { Items[i] = value; }
            }
            public void CopyTo(int sourceIndex, ref ProgressBarItem[] destArray, int destIndex, int length)
            {
                Items.CopyTo(sourceIndex, destArray, destIndex, length);
            }
            /// <summary>
            /// Resets the range to 0..1 and the counter to 0 but keeps CurrentSequenceName.
            /// </summary>
            public void Clear()
            {
                Items.Clear();
                InternalGlobalStartPoint = 0;
                InternalGlobalEndPoint = 1;
                CurrentCounter = 0;
            }

            public ProgressBarItem[] ToArray()
            {
                return Items.ToArray();
            }

            IEnumerator<ProgressBarItem> IEnumerable<ProgressBarItem>.GetEnumerator() => Items.GetEnumerator();
            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => Items.GetEnumerator();
        }
        /// <summary>
        /// A plain data holder. A default (empty) Color means the bar uses the control's standard
        /// pending colour.
        /// </summary>
        protected class ProgressBarItem
        {
            private ProgressBarItem() { }
            public ProgressBarItem(string barName, int barStart, int barEnd, string description, Color barColor = new Color())
            {
                Name = barName;
                StartPoint = barStart;
                EndPoint = barEnd;
                Color = barColor;
                Description = description;
            }

            public string Name { get; set; } = "";
            public int StartPoint { get; set; }
            public int EndPoint { get; set; } = 1;
            public Color Color { get; set; }
            public string Description { get; set; } = "";
        }

        /// <summary>
        /// Hooks the drawing and layout to the panel's Paint and the control's SizeChanged and Load
        /// events.
        /// </summary>
        public SequenceProgressBar()
        {
            InitializeComponent();
            panelOfProgressBars.Paint += PanelOfProgressBars_Paint;
            SizeChanged += CustomizedProgressBar_SizeChanged;
            Load += CustomizedProgressBar_Load;
        }



        /// <summary>
        /// Frees the cached bitmap and its Graphics; DrawProgressBarsUnsafe recreates both the next
        /// time they are missing.
        /// </summary>
        protected void CustomizedDispose()
        {
            _bitmap?.Dispose();
            _graphics?.Dispose();
        }
        /// <summary>
        /// Every paint of the panel redraws the whole chart into the bitmap and copies it back.
        /// </summary>
        private void PanelOfProgressBars_Paint(object sender, PaintEventArgs e)
        {
            DrawProgressBars();
        }

        private void CustomizedProgressBar_SizeChanged(object sender, EventArgs e)
        {
            Relayout();
        }

        private void CustomizedProgressBar_Load(object sender, EventArgs e)
        {
            // With no sequence name set yet, the title shows "[None]".
            AddTitleSafe(ProgressBars.CurrentSequenceName);
        }

        #endregion
        #region Colors
        static Color BackColorOfProgressBars { get { return Color.White; } }
        static Color LeftPenColor { get { return Color.YellowGreen; } }
        static Color RightPenColor { get { return Color.Navy; } }
        static Color SequenceCmdNameColor { get { return Color.SaddleBrown; } }
        /// <summary>
        /// Time labels follow the control's ForeColor, and both fonts below take their unit from
        /// the control's Font.
        /// </summary>
        Color TimeMarkerColor { get { return this.ForeColor; } }
        GraphicsUnit SequenceCmdNameGraphicsUnit { get { return this.Font.Unit; } }
        GraphicsUnit TimeMarkerGraphicsUnit { get { return this.Font.Unit; } }
        #endregion

        #region Refresh and vary
        /// <summary>
        /// Can be called from any thread; off the UI thread the update is posted with BeginInvoke
        /// and this returns at once.
        /// </summary>
        public void Counting(int currentCounting,int totalTime, bool isRuning)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action(() => { CountingUnsafe(currentCounting, totalTime, isRuning); }));
            }
            else
            {
                CountingUnsafe(currentCounting, totalTime, isRuning);
            }
        }
        /// <summary>
        /// While running, stores the counter, redraws and shows e.g. "Name  -  Running - 40/100".
        /// When stopped, only the title changes, and the counter and bars keep their last state.
        /// </summary>
        private void CountingUnsafe(int currentCounting, int totalTime, bool isRuning)
        {
            if (isRuning)
            {
                ProgressBars.CurrentCounter = currentCounting;
                DrawProgressBars();
                AddTitleSafe(ProgressBars.CurrentSequenceName + "  -  Running - " + currentCounting.ToString(StringTools.CurrentAppCulturInfo) + "/" + totalTime.ToString(StringTools.CurrentAppCulturInfo));
            }
            else
            {
                AddTitleSafe(ProgressBars.CurrentSequenceName + "  -  Stopped");

            }
        }


        /// <summary>
        /// Empties the chart, shows "[None]" as the title and reapplies the layout.
        /// </summary>
        public void Init()
        {
            CleanAllSafe();
            Relayout();
        }
        /// <summary>
        /// Blank names become "[None]", so the title always has text after the prefix.
        /// </summary>
        private void AddTitleSafe(string sequenceName)
        {
            if (string.IsNullOrWhiteSpace(sequenceName)) { sequenceName = EmptySequenceName; }
            if (InvokeRequired)
            {
                BeginInvoke(new Action(() => { labelTitle.Text = TitlePrefix + sequenceName; }));
            }
            else
            {
                labelTitle.Text = TitlePrefix + sequenceName;
            }
        }
        /// <summary>
        /// 渲染
        /// </summary>
        private void Relayout()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action(() => { RelayoutUnsafe(); }));
            }
            else
            {
                RelayoutUnsafe();
            }
        }

        /// <summary>
        /// 重新设置显示区域
        /// </summary>
        private void RelayoutUnsafe()
        {
            panelOfProgressBars.Left = 3;
            panelOfProgressBars.Top = 40;
            panelOfProgressBars.Width = Width - 22;
            Height = panelOfProgressBars.Height + 47;
            labelTitle.Width = Width - 3;
        }
        /// <summary>
        /// Off the UI thread, the clear and the redraw are both posted to the same thread in this
        /// order, so the redraw sees the emptied collection.
        /// </summary>
        private void CleanAllSafe()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action(() => { ProgressBars.Clear(); }));
            }
            else
            {
                ProgressBars.Clear();
            }
            DrawProgressBars();
            AddTitleSafe("");
        }



        /// <summary>
        /// Stores the name for later titles, such as the ones Counting builds, and shows it now.
        /// </summary>
        public void SetCurrentSequenceName(string sequenceName)
        {
            ProgressBars.CurrentSequenceName = sequenceName;
            AddTitleSafe(sequenceName);
        }

        /// <summary>
        /// Returns the add result only when called on the UI thread. Otherwise the add is queued
        /// and false is returned at once.
        /// </summary>
        public bool AddAProgressBar(string barName, int startPoint, int endPoint, string description, bool refreshBars = false, Color barColor = new Color())
        {
            bool returnResult = true;
            if (InvokeRequired)
            {
                returnResult = false;
                BeginInvoke(new Action(() => { returnResult = AddAProgressBarUnsafe(barName, startPoint, endPoint, description, refreshBars, barColor); }));
            }
            else
            {
                returnResult = AddAProgressBarUnsafe(barName, startPoint, endPoint, description, refreshBars, barColor);
            }
            return returnResult;
        }
        /// <summary>
        /// Bars are not redrawn unless refreshBars is set, so several bars can be added and drawn
        /// once at the end.
        /// </summary>
        private bool AddAProgressBarUnsafe(string barName, int startPoint, int endPoint, string description, bool refreshBars = false, Color barColor = new Color())
        {
            bool returnResult = true;
            ProgressBars.AddABar(barName, startPoint, endPoint, description, barColor);
            if (refreshBars)
            {
                DrawProgressBars();
            }

            return returnResult;
        }

        /// <summary>
        /// 重绘进度条
        /// </summary>
        public void DrawProgressBars()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new Action(() => { DrawProgressBarsUnsafe(); }));
            }
            else
            {
                DrawProgressBarsUnsafe();
            }
        }



        private void DrawProgressBarsUnsafe()
        {
            // Height is 22 pixels per bar plus the 25-pixel title strip, e.g. 3 bars give 91. With
            // no bars it falls back to the panel's current height.
            var bitmapHeight = ProgressBars.Count * (heightOfEveryBar + distanceBetweenTwoBars) + topSpaceOfPregressBars;
            if (bitmapHeight <= topSpaceOfPregressBars){ bitmapHeight = this.Height-47; }
            // The bitmap is reused while it is tall enough and is only rebuilt when it is missing
            // or too short. Its width is always _maxWidth, so panels wider than that are not fully
            // drawn.
            if (_bitmap is null || _bitmap.Size.Height < bitmapHeight || _graphics is null)
            {
                CustomizedDispose();
                _bitmap = new Bitmap(_maxWidth, Math.Max(bitmapHeight, topSpaceOfPregressBars));
                _graphics = Utilities.SmoothGraphics(Graphics.FromImage(_bitmap));
            }
            if (_graphics is null) { return; }

            int margin = 1;

            _graphics.Clear(BackColorOfProgressBars);
            _graphics.PageUnit = GraphicsUnit.Pixel;

            int startX = leftBeginningPosOfBarsArea;
            int startY = 26;
            int height = bitmapHeight;
            int width = panelOfProgressBars.Width - 5 - startX;
            // The top strip and the label column are filled with the control's BackColor, so only
            // the bar area keeps the white background.
            Region region = new Region(new Rectangle(0, 0, panelOfProgressBars.Width, topSpaceOfPregressBars));//最上面的title栏
            SolidBrush emptyBrush = new SolidBrush(BackColor);
            _graphics.FillRegion(emptyBrush, region);

            Region region1 = new Region(new Rectangle(0, 0, startX, height));//左侧
            if (ProgressBars.Count > 0)
            {
                _graphics.FillRegion(emptyBrush, region1);//左侧
            }


            Pen pen5 = new(color: Color.Black, width: margin);
            _graphics.DrawPolygon(pen5, [     new PointF(x: 1,y: startY-1),
                                            new PointF(x: panelOfProgressBars.Width - 1,y: startY-1), 
                                            new PointF(x: panelOfProgressBars.Width - 1, y: height - 1),
                                            new PointF(x: 1, y: height - 1)
                                    ]);

            // Maps timeline units to pixels across the bar area. For example, a 602-pixel control
            // gives a 580-pixel panel and width 580-5-350 = 225; with EndPoint 100 the scale is
            // 2.25.
            double scale = (double)width / (ProgressBars.EndPoint - ProgressBars.StartPoint);
            Pen pen = new(color: LeftPenColor, width: 5);
            Pen pen2 = new(color: RightPenColor, width: 5);
            int barHeight = distanceBetweenTwoBars;
            
            // CurrentCounter is scaled without subtracting StartPoint, which matches the range
            // only because StartPoint stays 0.
            double currentPointX = ProgressBars.CurrentCounter * scale;


            for (int i = 0; i < ProgressBars.Count; i++)
            {
                // Continuing the example, a bar from 20 to 60 maps to 45..135, drawn at x
                // 395..485.
                var leftPointX = (ProgressBars[i].StartPoint - ProgressBars.StartPoint) * scale;
                var rightPoint = (ProgressBars[i].EndPoint - ProgressBars.StartPoint) * scale;
                // A bar given its own colour draws its pending part in it.
                using var barPen = ProgressBars[i].Color.IsEmpty ? null : new Pen(ProgressBars[i].Color, 5);
                // Color.Empty, the default for barColor, selects the standard navy pen.
                var pendingPen = barPen ?? pen2;
                // Three cases against the counter's position: the bar has not started (all
                // pending), the counter is inside it (split at the counter), or the bar is done
                // (all in the left pen's colour). With the counter at 40 (x offset 90), the 20..60
                // bar is split at x 440.
                if (leftPointX >= currentPointX)
                {
                    // Bar i is drawn at y = 26 + 10 + 22*i, so the first bar sits at y 36.
                    _graphics.DrawLine(pendingPen, startX + (int)leftPointX, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)), startX + (int)rightPoint, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)));
                }
                else if ((leftPointX < currentPointX) && (currentPointX < rightPoint))
                {
                    //画一段黄色
                    _graphics.DrawLine(pen, startX + (int)leftPointX, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)), startX + (int)currentPointX, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)));
                    //画一段蓝色
                    _graphics.DrawLine(pendingPen, startX + (int)currentPointX, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)), startX + (int)rightPoint, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)));
                }
                else
                {
                    _graphics.DrawLine(pen, startX + (int)leftPointX, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)), startX + (int)rightPoint, (startY + barHeight) + (i * (heightOfEveryBar + distanceBetweenTwoBars)));
                }
            }


            pen5.Dispose();
            pen.Dispose();
            pen2.Dispose();

            float X = 3;
            int TY = 5;
            Font sequenceCmdNameFont = new(SequenceCmdNameFontFamily, SequenceCmdNameFontEmSize, SequenceCmdNameFontStyle, unit: SequenceCmdNameGraphicsUnit);
            Font timeMarkerFont = new(TimeMarkerFontFamily, TimeMarkerFontEmSize, TimeMarkerFontStyle, unit: TimeMarkerGraphicsUnit);
            
            for (int i = 0; i < ProgressBars.Count; i++)
            {
                var barName = ProgressBars[i].Name;
                // A non-blank description replaces the bar name in the label column.
                if(!string.IsNullOrWhiteSpace(ProgressBars[i].Description)) { barName = ProgressBars[i].Description.Trim(); }
                // The label for row i starts at y = 28 + 22*i, 8 pixels above that row's bar line.
                var barNameY = (float)(startY + (heightOfEveryBar + distanceBetweenTwoBars) * i) + TY - 3;
                
                SolidBrush forwardBrush = new SolidBrush(SequenceCmdNameColor);

                _graphics.DrawString(barName, sequenceCmdNameFont, forwardBrush, X, barNameY);
                forwardBrush.Dispose();
            }

            if (ProgressBars.Count > 0)
            {
                //画蓝条旁边的竖线
                Pen penForRight = new(color: System.Drawing.Color.Black, width: 1) {  DashStyle = DashStyle.Solid };
                // Solid line separating the label column from the bar area.
                _graphics.DrawLine(penForRight, startX, startY, startX, (startY + height));

                //画水平的格子线
                for (int i = 1; i < (ProgressBars.Count); i++)
                {
                    // Grid lines between rows fall at y = 26 + 22*i, for i from 1 to Count-1.
                    int lineY = (int)Math.Floor(((heightOfEveryBar + distanceBetweenTwoBars) * i) + startY + 0.5);
                    _graphics.DrawLine(penForRight, 1, lineY, (leftBeginningPosOfBarsArea+width+3), lineY);
                }

                //画时间竖线
                int totalTime = ProgressBars.EndPoint;
                Pen pen3 = new(color: System.Drawing.Color.Navy, width: 1)
                {
                    DashStyle = DashStyle.Dot
                };

                // Chooses the spacing of time marks, which is never less than 5. An EndPoint under
                // 25 gives a step of 5. Up to 500 the step is 25, so 100 gives marks at 25, 50, 75
                // and 100. Above 500 the step is EndPoint/20 rounded down to a multiple of 5, so
                // 1234 gives 60 and 20 marks.
                int step;
                if (ProgressBars.EndPoint < 25) { step = distanceBetweenTwoMarkLines/5; }
                else if (ProgressBars.EndPoint > (maxMarkLines * distanceBetweenTwoMarkLines))
                {
                    step = (ProgressBars.EndPoint / maxMarkLines / 5) * 5;
                }
                else { step = distanceBetweenTwoMarkLines; }
                int senconds;
                int linePointX;
                float TX;
                int TYMinus;
                Font font = timeMarkerFont;
                // Integer division, so marks stop at the last whole step at or before EndPoint.
                var loopEnd = totalTime / step;
                for (int i = 1; i <= loopEnd; i++)
                {
                    senconds = step * i;
                    linePointX = (int)Math.Floor((startX + (senconds * scale))+0.5);
                    _graphics.DrawLine(pen3, linePointX, startY, linePointX, (startY + height));
                    SizeF sizeOfText = _graphics.MeasureString(senconds.ToString(StringTools.CurrentAppCulturInfo), font);
                    // Half the text width, rounded, so each number is centred on its mark line.
                    TX = (int)Math.Floor ((double)sizeOfText.Width/2 + 0.5);
                    // Places the number in the top title strip, just above the bar area.
                    TYMinus = 0 - distanceBetweenTwoBars + (int)Math.Floor(sizeOfText.Height);
                    SolidBrush forwardBrush = new SolidBrush(TimeMarkerColor);
                    _graphics.DrawString(senconds.ToString(StringTools.CurrentAppCulturInfo), font, forwardBrush, linePointX - TX, TYMinus);
                    forwardBrush.Dispose();
                }
                //画当前进度的时间点这条虚线
                Pen pen4 = new(color: Color.Black, width: 1){ DashStyle = DashStyle.DashDotDot };
                // Dash-dot marker at the current counter position, across all rows.
                _graphics.DrawLine(pen4, (startX + (int)currentPointX), startY, (startX + (int)currentPointX), (startY + height));
                pen4.Dispose();

                pen3.Dispose();
                penForRight.Dispose();
            }

            timeMarkerFont.Dispose();
            sequenceCmdNameFont.Dispose();

            emptyBrush.Dispose();
            region1.Dispose();
            region.Dispose();


            #region 显示
            // Copies only the panel-wide, bitmapHeight-tall part of the bitmap, then sizes the
            // panel to match. This is how the panel grows as bars are added.
            Rectangle rectangle = new Rectangle(0, 0, panelOfProgressBars.Width, bitmapHeight);
            using (Graphics panelGraphics = panelOfProgressBars.CreateGraphics())
            {
                panelGraphics.DrawImage(_bitmap, rectangle, rectangle, GraphicsUnit.Pixel);
            }
            panelOfProgressBars.Height = bitmapHeight;
            #endregion


        }
        #endregion
        #region Designer

        private void InitializeComponent()
        {
            panelOfProgressBars = new Panel();
            labelTitle = new Label();
            SuspendLayout();
            // 
            // panelOfProgressBars
            // 
            panelOfProgressBars.Location = new Point(24, 75);
            panelOfProgressBars.Name = "panelOfProgressBars";
            panelOfProgressBars.Size = new Size(536, 186);
            panelOfProgressBars.TabIndex = 1;
            // 
            // labelTitle
            // 
            labelTitle.Font = new Font("Microsoft Sans Serif", 14.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            labelTitle.Location = new Point(0, 12);
            labelTitle.Name = "labelTitle";
            labelTitle.Size = new Size(599, 22);
            labelTitle.TabIndex = 2;
            labelTitle.Text = "labelTitle";
            labelTitle.TextAlign = ContentAlignment.MiddleCenter;
            // 
            // CustomizedProgressBar
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(labelTitle);
            Controls.Add(panelOfProgressBars);
            DoubleBuffered = true;
            Name = "CustomizedProgressBar";
            Size = new Size(602, 286);
            ResumeLayout(false);
        }
        private Panel panelOfProgressBars;
        private System.ComponentModel.IContainer components = null;
        #endregion
        #region Overrides

        /// <summary>
        /// The cached bitmap and Graphics are freed whether or not disposing is true.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            CustomizedDispose();
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        #endregion
        private Label labelTitle;
        /// <summary>
        /// Fixed width of the cached drawing bitmap, in pixels.
        /// </summary>
        private readonly int _maxWidth = 1920;

    }
}

namespace WelmeTia.WinFormsUI.CustomizedControls
{
    /// <summary>
    /// Local helper used by the drawing code when it creates the bitmap's Graphics.
    /// </summary>
    internal static class Utilities
    {
        public static Graphics SmoothGraphics(Graphics input)
        {
            // Hands the Graphics to WinFormsUITools.SmoothGraphics and returns whatever that gives
            // back.
            return WelmeTia.Utilities.WinFormsUITools.SmoothGraphics(input);
        }
    }
}
