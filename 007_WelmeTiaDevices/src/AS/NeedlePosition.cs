namespace WelmeTia.Devices.AS;

/// <summary>
/// A needle position of the autosampler: X, Y and Z as the AIM replies and moves give them.
/// </summary>
public class NeedlePosition
{
    public double X { get; set; }
    public double Y { get; set; }
    public double Z { get; set; }

    public NeedlePosition(double x, double y, double z)
    {
        X = x;
        Y = y;
        Z = z;
    }
}
