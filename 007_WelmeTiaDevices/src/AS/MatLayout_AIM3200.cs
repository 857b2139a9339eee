/*
 * Mat layout for the AIM3200: the top 15% strip holds the wash stations in its left fifth and the
 * standards in the other four fifths, and the samples fill the lower 85% in one column. Capacities
 * come from AutoSampler helpers called with a fixed AIM3200 model.
 */
#nullable enable
using System.Drawing;

namespace WelmeTia.Devices.AS;

public class MatLayout_AIM3200 : MatLayout
{
    #region MatSizeAndMatParts
    public override int MaxNumberOfWashStations => AutoSampler.GetMaxNumberOfWashStationRack(AutoSampler.AutoSamplerModel.AIM3200);
    /// <summary>
    /// Reports the ways of a standards rack, through GetMaxWaysOfStandardRack.
    /// </summary>
    public override int MaxNumberOfStandardRacks => AutoSampler.GetMaxWaysOfStandardRack(AutoSampler.AutoSamplerModel.AIM3200);
    public override int MaxNumberOfSampleRacks => AutoSampler.GetMaxNumberOfSampleRack(AutoSampler.AutoSamplerModel.AIM3200);

    public override PointF WashStationsAreaPositionRatio => new PointF(0.0f, 0.0f);
    public override SizeF WashStationsAreaSizeRatio => new SizeF(0.2f, 0.15f);

    public override PointF StandardsAreaPositionRatio => new PointF(0.2f, 0.0f);
    public override SizeF StandardsAreaSizeRatio => new SizeF(0.8f, 0.15f);

    public override PointF SamplesAreaPositionRatio => new PointF(0.0f, 0.15f);
    public override SizeF SamplesAreaSizeRatio => new SizeF(1f, 0.85f);
    #endregion

    #region Sample Racks
    public override int ColumnsOfSampleRacks => 1;
    public override bool ColumnFirst => true;
    #endregion

    #region Racks allowed size per position
    private List<Int32> _AllowedRackSizeAtPositions = new List<Int32>();
    /// <summary>
    /// Builds a new list on each read, so callers cannot change the limits; position 0 takes racks
    /// up to size 2, position 1 up to size 1.
    /// </summary>
    public override IList<int> AllowedRackSizeAtPositions => new List<Int32>
    {
        2, 1,
    };
    /// <summary>
    /// Example: a size 2 rack at position 1 gives 1 &gt;= 2, which is false; positions 2 and higher
    /// throw ArgumentOutOfRangeException.
    /// </summary>
    public override bool AllowOverSizeRack(int rackPositionIndex, int sizeOfRack) => AllowedRackSizeAtPositions[rackPositionIndex] >= sizeOfRack;
    #endregion
}
#nullable disable
