using System.Drawing;
using System.Windows.Forms.DataVisualization.Charting;

namespace WelmeTia.MSChart;

/// <summary>
/// Describes one highlighted band on a curve; the band position is kept both as data point indexes
/// and as strip interval values, and only the interval values reach the StripLine.
/// </summary>
public class StripLineOfCurve
{
	/// <summary>
	/// Creates a StripLine instance with specific settings.
	/// </summary>
	public static StripLine CreateAStripLine(double interval, double intervalOffset, DateTimeIntervalType intervalOffsetType, double stripWidth, DateTimeIntervalType stripWidthType, Color backColor, Color borderColor, int borderWidth, ChartDashStyle borderDashStyle, string text, StringAlignment textAlignment, TextOrientation textOrientation)
	{
		// Each argument is copied as given with no range or null check, so a zero interval, a
		// negative width or a null text reaches the StripLine unchanged.
		return new StripLine
		{
			Interval = interval,
			IntervalOffset = intervalOffset,
			IntervalOffsetType = intervalOffsetType,
			StripWidth = stripWidth,
			StripWidthType = stripWidthType,
			BackColor = backColor,
			BorderColor = borderColor,
			BorderWidth = borderWidth,
			BorderDashStyle = borderDashStyle,
			Text = text,
			TextAlignment = textAlignment,
			TextOrientation = textOrientation
		};
	}

	/// <summary>
	/// Creates a StripLine instance with a specified StripLineOfCurve instance.
	/// </summary>
	public static StripLine CreateAStripLine(StripLineOfCurve stripLineOfCurve)
	{
		// BeginPosAsDataPointIndex and EndPosAsDataPointIndex are not passed on, so the caller
		// must already have turned them into Interval, IntervalOffset and StripWidth. A null
		// argument throws here on the first property read.
		return CreateAStripLine(stripLineOfCurve.Interval, stripLineOfCurve.IntervalOffset, stripLineOfCurve.IntervalOffsetType, stripLineOfCurve.StripWidth, stripLineOfCurve.StripWidthType, stripLineOfCurve.BackColor, stripLineOfCurve.BorderColor, stripLineOfCurve.BorderWidth, stripLineOfCurve.BorderDashStyle, stripLineOfCurve.Text, stripLineOfCurve.TextAlignment, stripLineOfCurve.TextOrientation);
	}

	/// <summary>
	/// Start data point index
	/// </summary>
	public int BeginPosAsDataPointIndex { get; set; }

	/// <summary>
	/// End data point index
	/// </summary>
	public int EndPosAsDataPointIndex { get; set; }

	/// <summary>
	/// Strip interval as a fractional value.
	/// </summary>
	public double Interval { get; set; }

	/// <summary>
	/// Strip interval offset as a fractional value.
	/// </summary>
	public double IntervalOffset { get; set; }

	/// <summary>
	/// Width in axis value or TimeIntervalType.
	/// </summary>
	public double StripWidth { get; set; }

	/// <summary>
	/// Border width.
	/// </summary>
	public int BorderWidth { get; set; }

	/// <summary>
	/// Units for the interval offset. Auto is not supported for strip lines.
	/// </summary>
	public DateTimeIntervalType IntervalOffsetType { get; set; } = DateTimeIntervalType.Number;

	/// <summary>
	/// Units for the strip width. Auto is not supported for strip lines.
	/// </summary>
	public DateTimeIntervalType StripWidthType { get; set; } = DateTimeIntervalType.Number;

	/// <summary>
	/// Strip background color.
	/// </summary>
	public Color BackColor { get; set; } = Color.Empty;

	/// <summary>
	/// Border color.
	/// </summary>
	public Color BorderColor { get; set; } = Color.Empty;

	/// <summary>
	/// Border dashstyle.
	/// </summary>
	public ChartDashStyle BorderDashStyle { get; set; } = ChartDashStyle.DashDot;

	/// <summary>
	/// Strip text.
	/// </summary>
	public string Text { get; set; } = "";

	/// <summary>
	/// Relative to the strip text position.
	/// </summary>
	public StringAlignment TextAlignment { get; set; } = StringAlignment.Center;

	/// <summary>
	/// Horizontal or vertical text orientation.
	/// </summary>
	public TextOrientation TextOrientation { get; set; } = TextOrientation.Horizontal;
}
