/*
 * Shows the ways of one Rack as a grid of circles that the user picks by mouse, with one flag per
 * way in _selected. Mouse moves set _hoverWay, clicks flip flags, and both repaint through
 * Invalidate. OnPaint and WayAt share GetCircleBounds, so the drawn circles and the clickable
 * circles always agree. Code sees sample indices, not way numbers: SetSelectedStatus and
 * SampleIndexOf convert between the two in opposite directions. Every appearance setter goes
 * through SetAndRedraw.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using WelmeTia.Devices.AS;
using WelmeTia.Utilities;

namespace WelmeTia.WinFormsUI.CustomizedControls
{
    /// <summary>
    /// One rack of an AutoSamplerMat: draws the ways of a WelmeTia.Devices.AS Rack as Rows x Columns circles and
    /// lets the user pick them with the mouse. A wash station's only way is sample index 0; every
    /// other rack counts its ways from 1, row by row.
    /// </summary>
    public class AutoSamplerRack : UserControl
    {
        /// <summary>
        /// The appearance settings an AutoSamplerMat passes on to its racks.
        /// </summary>
        public enum PropertyType
        {
            CircleSpacing,
            Font,
            PressedPenWidth,
            PressedForeColor,
            PressedBackColor,
            MouseHoverPressedForeColor,
            MouseHoverPressedBackColor,
            UnpressedPenWidth,
            UnpressedForeColor,
            UnpressedBackColor,
            MouseHoverUnpressedForeColor,
            MouseHoverUnpressedBackColor,
        }

        /// <summary>
        /// Sized from rack.TotalWays once in the constructor and never resized, so the way count
        /// stays fixed for the control's lifetime.
        /// </summary>
        readonly bool[] _selected;
        /// <summary>
        /// -1 means no circle is under the mouse, the same miss value that WayAt returns.
        /// </summary>
        int _hoverWay = -1;

        public AutoSamplerRack(Rack rack, int rackIndex)
        {
            CurrentSampleRack = rack;
            RackIndex = rackIndex;
            _selected = new bool[rack.TotalWays];
            // Each hover change repaints every circle, and double buffering keeps that from
            // flickering; ResizeRedraw repaints on resize so the circle layout is recomputed.
            DoubleBuffered = true;
            ResizeRedraw = true;
        }

        /// <summary>
        /// Raised when the user picks or drops a sample with the mouse; changes made in code raise
        /// nothing.
        /// </summary>
        public event EventHandler SampleSelectStatusChanged;

        public Rack CurrentSampleRack { get; }
        public int RackIndex { get; }

        /// <summary>
        /// False: a new pick drops the other picks of this rack.
        /// </summary>
        public bool AllowMultiSelect { get; set; }

        public bool HasPickedSample => _selected.Any(s => s);

        /// <summary>
        /// One entry per way, in way order.
        /// </summary>
        public IList<bool> SelectedStatus => _selected.ToList();

        /// <summary>
        /// The SamplePosition names of the picked ways.
        /// </summary>
        public List<string> SelectedSampleNames => Enumerable.Range(0, _selected.Length)
            .Where(way => _selected[way])
            .Select(way => new SamplePosition(RackIndex, SampleIndexOf(way)).ToString())
            .ToList();

        /// <summary>
        /// A sample index outside the rack does nothing.
        /// </summary>
        public void SetSelectedStatus(int sampleIndex, bool status)
        {
            // This is the inverse of SampleIndexOf: on an ordinary rack, sample 3 is way 2; on a
            // wash station, sample 3 is way 3. On an ordinary rack, sample 0 becomes -1 and is
            // ignored.
            int way = CurrentSampleRack.IsRackWashStation ? sampleIndex : sampleIndex - 1;
            if (way >= 0 && way < _selected.Length)
            {
                _selected[way] = status;
                Invalidate();
            }
        }

        public void SafeDeselectAll()
        {
            // This may be called from any thread; off the UI thread it posts itself and returns at
            // once, so the clear happens later.
            if (InvokeRequired)
            {
                BeginInvoke(new Action(SafeDeselectAll));
                return;
            }

            // Like SetSelectedStatus, this raises no SampleSelectStatusChanged.
            Array.Clear(_selected, 0, _selected.Length);
            Invalidate();
        }

        #region Appearance

        int _circleSpacing = 8;
        public int CircleSpacing { get => _circleSpacing; set => SetAndRedraw(ref _circleSpacing, value); }

        int _pressedPenWidth = 4;
        public int PressedPenWidth { get => _pressedPenWidth; set => SetAndRedraw(ref _pressedPenWidth, value); }

        Color _pressedForeColor = Color.DarkBlue;
        public Color PressedForeColor { get => _pressedForeColor; set => SetAndRedraw(ref _pressedForeColor, value); }

        Color _pressedBackColor = DefaultBackColor;
        public Color PressedBackColor { get => _pressedBackColor; set => SetAndRedraw(ref _pressedBackColor, value); }

        Color _mouseHoverPressedForeColor = Color.Navy;
        public Color MouseHoverPressedForeColor { get => _mouseHoverPressedForeColor; set => SetAndRedraw(ref _mouseHoverPressedForeColor, value); }

        Color _mouseHoverPressedBackColor = Color.LightGray;
        public Color MouseHoverPressedBackColor { get => _mouseHoverPressedBackColor; set => SetAndRedraw(ref _mouseHoverPressedBackColor, value); }

        int _unpressedPenWidth = 2;
        public int UnpressedPenWidth { get => _unpressedPenWidth; set => SetAndRedraw(ref _unpressedPenWidth, value); }

        Color _unpressedForeColor = DefaultForeColor;
        public Color UnpressedForeColor { get => _unpressedForeColor; set => SetAndRedraw(ref _unpressedForeColor, value); }

        Color _unpressedBackColor = DefaultBackColor;
        public Color UnpressedBackColor { get => _unpressedBackColor; set => SetAndRedraw(ref _unpressedBackColor, value); }

        Color _mouseHoverUnpressedForeColor = DefaultForeColor;
        public Color MouseHoverUnpressedForeColor { get => _mouseHoverUnpressedForeColor; set => SetAndRedraw(ref _mouseHoverUnpressedForeColor, value); }

        Color _mouseHoverUnpressedBackColor = Color.LightGray;
        public Color MouseHoverUnpressedBackColor { get => _mouseHoverUnpressedBackColor; set => SetAndRedraw(ref _mouseHoverUnpressedBackColor, value); }

        /// <summary>
        /// The control repaints even when the new value equals the old one.
        /// </summary>
        void SetAndRedraw<T>(ref T field, T value)
        {
            field = value;
            Invalidate();
        }

        #endregion

        #region Drawing and mouse

        int SampleIndexOf(int way) => CurrentSampleRack.IsRackWashStation ? way : way + 1;

        /// <summary>
        /// The circles share one diameter that fits both directions and sit centred in the control.
        /// </summary>
        protected Rectangle GetCircleBounds(int way)
        {
            // Clamping to 1 avoids a division by zero when the rack reports no rows or columns.
            int cols = Math.Max(1, CurrentSampleRack.Columns);
            int rows = Math.Max(1, CurrentSampleRack.Rows);
            // For example, Width 200, Height 100, 4 columns, 2 rows and spacing 8 give
            // min((200-40)/4, (100-24)/2) = min(40, 38) = 38. On a tiny control the clamp to 1
            // lets circles spill outside the edges.
            int d = Math.Max(1, Math.Min(
                (Width - (cols + 1) * CircleSpacing) / cols,
                (Height - (rows + 1) * CircleSpacing) / rows));
            // The margin left over is split evenly: (200-152-24)/2 = 12 on the left, and
            // (100-76-8)/2 = 8 at the top.
            int left = (Width - cols * d - (cols - 1) * CircleSpacing) / 2;
            int top = (Height - rows * d - (rows - 1) * CircleSpacing) / 2;
            // Ways fill row by row. In the example above, way 5 sits in column 1 of row 1, at
            // (12+46, 8+46) = (58, 54).
            return new Rectangle(left + way % cols * (d + CircleSpacing), top + way / cols * (d + CircleSpacing), d, d);
        }

        /// <summary>
        /// This tests against the round circle, not its bounding square, and recomputes the layout
        /// for each way it checks.
        /// </summary>
        int WayAt(Point point)
        {
            for (int way = 0; way < _selected.Length; way++)
            {
                Rectangle r = GetCircleBounds(way);
                float dx = point.X - (r.X + r.Width / 2f), dy = point.Y - (r.Y + r.Height / 2f);
                // r.Width² / 4 is the squared radius, so this compares squared distances and needs
                // no square root.
                if (dx * dx + dy * dy <= r.Width * r.Width / 4f)
                    return way;
            }
            return -1;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = WinFormsUITools.SmoothGraphics(e.Graphics);
            // The frame is drawn one pixel inside the edges so its right and bottom lines stay
            // visible.
            g.DrawRectangle(SystemPens.ControlDark, 0, 0, Width - 1, Height - 1);

            for (int way = 0; way < _selected.Length; way++)
            {
                bool hover = way == _hoverWay;
                // Selection and hover together pick one of four colour pairs.
                Color fore = _selected[way]
                    ? (hover ? MouseHoverPressedForeColor : PressedForeColor)
                    : (hover ? MouseHoverUnpressedForeColor : UnpressedForeColor);
                Color back = _selected[way]
                    ? (hover ? MouseHoverPressedBackColor : PressedBackColor)
                    : (hover ? MouseHoverUnpressedBackColor : UnpressedBackColor);
                Rectangle r = GetCircleBounds(way);

                using (var brush = new SolidBrush(back))
                    g.FillEllipse(brush, r);
                // The pen is at least 1 pixel wide, so a width of 0 or less still draws an
                // outline.
                using (var pen = new Pen(fore, Math.Max(1, _selected[way] ? PressedPenWidth : UnpressedPenWidth)))
                    g.DrawEllipse(pen, r);
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            int way = WayAt(e.Location);
            // The control repaints only when the mouse crosses into a different circle or into
            // empty space.
            if (way != _hoverWay)
            {
                _hoverWay = way;
                Invalidate();
            }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            _hoverWay = -1;
            Invalidate();
        }

        /// <summary>
        /// A left click on a circle toggles it.
        /// </summary>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            int way = WayAt(e.Location);
            // Right and middle clicks, and clicks between circles, are ignored.
            if (e.Button != MouseButtons.Left || way < 0)
                return;

            // The new state is taken before the clear, so in single-select mode clicking the only
            // picked way leaves nothing picked, while clicking another way moves the pick there.
            bool picked = !_selected[way];
            if (!AllowMultiSelect)
                Array.Clear(_selected, 0, _selected.Length);
            _selected[way] = picked;
            Invalidate();

            SampleSelectStatusChanged?.Invoke(this, EventArgs.Empty);
        }

        #endregion
    }
}
