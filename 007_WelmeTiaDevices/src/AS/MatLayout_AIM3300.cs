/*
 * Mat layout for the AIM3300: the top 10% strip holds the wash stations in its left fifth and the
 * standards in the other four fifths, and the samples fill the lower 90% in one column. Capacities
 * come from AutoSampler helpers called with a fixed AIM3300 model.
 */
#nullable enable
using System.Drawing;

namespace WelmeTia.Devices.AS;

public class MatLayout_AIM3300 : MatLayout
{
    #region MatSizeAndMatParts
    public override int MaxNumberOfWashStations => AutoSampler.GetMaxNumberOfWashStationRack(AutoSampler.AutoSamplerModel.AIM3300);
    /// <summary>
    /// Reports the ways of a standards rack, through GetMaxWaysOfStandardRack.
    /// </summary>
    public override int MaxNumberOfStandardRacks => AutoSampler.GetMaxWaysOfStandardRack(AutoSampler.AutoSamplerModel.AIM3300);
    public override int MaxNumberOfSampleRacks => AutoSampler.GetMaxNumberOfSampleRack(AutoSampler.AutoSamplerModel.AIM3300);

    public override PointF WashStationsAreaPositionRatio => new PointF(0.0f, 0.0f);
    public override SizeF WashStationsAreaSizeRatio => new SizeF(0.2f, 0.1f);

    public override PointF StandardsAreaPositionRatio => new PointF(0.2f, 0.0f);
    public override SizeF StandardsAreaSizeRatio => new SizeF(0.8f, 0.1f);

    public override PointF SamplesAreaPositionRatio => new PointF(0.0f, 0.1f);
    public override SizeF SamplesAreaSizeRatio => new SizeF(1f, 0.9f);
    #endregion

    #region Sample Racks
    public override int ColumnsOfSampleRacks => 1;
    public override bool ColumnFirst => true;
    #endregion

    #region Racks allowed size per position
    private List<int> _AllowedRackSizeAtPositions = new List<int>();
    /// <summary>
    /// Builds a new list on each read; positions 0, 1 and 2 take racks up to sizes 3, 2 and 1.
    /// </summary>
    public override IList<int> AllowedRackSizeAtPositions => new List<int>
    {
        3, 2, 1,
    };

    /// <summary>
    /// Example: a size 3 rack fits at position 0 (3 &gt;= 3) but not at position 1 (2 &gt;= 3 is
    /// false); position 3 or higher throws.
    /// </summary>
    public override bool AllowOverSizeRack(int rackPositionIndex, int sizeOfRack) => AllowedRackSizeAtPositions[rackPositionIndex] >= sizeOfRack;
    #endregion
}
#nullable disable
