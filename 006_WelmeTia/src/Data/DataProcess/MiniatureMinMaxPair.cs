/*
 * Tracks the lowest and highest valid point of one downsampling bucket and hands them out in X
 * order.
 */
namespace WelmeTia.Data.DataProcess;

public class MiniatureMinMaxPair
{
    /// <summary>
    /// The opposite-extreme Y sentinels make the first valid point become both min and max, and a
    /// NaN X marks a side that is not yet set.
    /// </summary>
    internal DataPoint _minDP =new(double.NaN, double.MaxValue);
    internal DataPoint _maxDP = new(double.NaN, double.MinValue);

    /// <summary>
    /// Points with NaN X or Y are skipped, and the result is true only when the min or max changed.
    /// </summary>
    public bool TestYValueMinMax(DataPoint input)
    {
        if (double.IsNaN(input.Y) | double.IsNaN(input.X)) return false;
        var isUpdated = false;
        if (input.Y > _maxDP.Y) { _maxDP = input; isUpdated = true; }
        if (input.Y < _minDP.Y) { _minDP = input; isUpdated = true; }
        return isUpdated;
    }

    public DataPoint MinPoint { get => _minDP; private set => _minDP = value; }
    public DataPoint MaxPoint { get => _maxDP; private set => _maxDP = value; }
    /// <summary>
    /// The point with the smaller X comes first. If only one side is set, that point is returned,
    /// and if neither is set, a new NaN point is returned.
    /// </summary>
    public DataPoint FirstPoint {
        get
        {
            if (!double.IsNaN(_minDP.X) && !double.IsNaN(_maxDP.X))
                return _minDP.X < _maxDP.X ? _minDP : _maxDP;

            if (!double.IsNaN(_minDP.X)) return _minDP;
            if (!double.IsNaN(_maxDP.X)) return _maxDP;
            return new DataPoint(double.NaN, double.NaN);
        }
    }

    public DataPoint SecondPoint
    {
        get
        {
            if (!double.IsNaN(_minDP.X) && !double.IsNaN(_maxDP.X))
                return _minDP.X < _maxDP.X ? _maxDP : _minDP;

            if (!double.IsNaN(_minDP.X)) return _minDP;
            if (!double.IsNaN(_maxDP.X)) return _maxDP;
            return new DataPoint(double.NaN, double.NaN);
        }
    }
}
