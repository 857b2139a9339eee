using System.Drawing;
using System.Windows.Forms.DataVisualization.Charting;

namespace WelmeTia.MSChart;

/// <summary>
/// Holds shared styling for bands. Its defaults differ from those of StripLineOfCurve: a DashDotDot
/// border against DashDot, a White back colour and a LightGreen border against Color.Empty. Nothing
/// shown copies a style onto a StripLineOfCurve, so whoever applies it must copy each property.
/// </summary>
public class StripLineOfCurveStyle
{
	/// <summary>
	/// Default border dash style.
	/// </summary>
	public static ChartDashStyle DefaultBorderDashStyle => ChartDashStyle.DashDotDot;

	/// <summary>
	/// Default text alignment.
	/// </summary>
	public static StringAlignment DefaultTextAlignment => StringAlignment.Center;

	/// <summary>
	/// Default text orientation.
	/// </summary>
	public static TextOrientation DefaultTextOrientation => TextOrientation.Horizontal;

	/// <summary>
	/// Default border color.
	/// </summary>
	public static Color DefaultBorderColor => Color.LightGreen;

	/// <summary>
	/// Default border width.
	/// </summary>
	public static int DefaultBorderWidth => 1;

	/// <summary>
	/// Strip background color.
	/// </summary>
	public Color BackColor { get; set; } = Color.White;

	/// <summary>
	/// Border color.
	/// </summary>
	public Color BorderColor { get; set; } = DefaultBorderColor;

	/// <summary>
	/// Border width.
	/// </summary>
	public int BorderWidth { get; set; } = DefaultBorderWidth;

	/// <summary>
	/// Border dash style.
	/// </summary>
	public ChartDashStyle BorderDashStyle { get; set; } = DefaultBorderDashStyle;

	/// <summary>
	/// Relative to the strip text position.
	/// </summary>
	public StringAlignment TextAlignment { get; set; } = DefaultTextAlignment;

	/// <summary>
	/// Horizontal or vertical text orientation.
	/// </summary>
	public TextOrientation TextOrientation { get; set; } = DefaultTextOrientation;
}
