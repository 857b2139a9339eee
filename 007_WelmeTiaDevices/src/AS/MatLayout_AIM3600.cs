/*
 * Mat layout for the AIM3600: the top 9% strip holds the wash stations in its left fifth and the
 * standards in the other four fifths, and the samples fill the lower 91% in two columns.
 * Capacities come from AutoSampler helpers called with a fixed AIM3600 model.
 */
#nullable enable
using System.Drawing;

namespace WelmeTia.Devices.AS;

public class MatLayout_AIM3600 : MatLayout
{
    #region MatSizeAndMatParts
    public override int MaxNumberOfWashStations => AutoSampler.GetMaxNumberOfWashStationRack(AutoSampler.AutoSamplerModel.AIM3600);
    /// <summary>
    /// Reports the ways of a standards rack, through GetMaxWaysOfStandardRack.
    /// </summary>
    public override int MaxNumberOfStandardRacks => AutoSampler.GetMaxWaysOfStandardRack(AutoSampler.AutoSamplerModel.AIM3600);
    public override int MaxNumberOfSampleRacks => AutoSampler.GetMaxNumberOfSampleRack(AutoSampler.AutoSamplerModel.AIM3600);

    public override PointF WashStationsAreaPositionRatio => new PointF(0.0f, 0.0f);
    public override SizeF WashStationsAreaSizeRatio => new SizeF(0.2f, 0.09f);

    public override PointF StandardsAreaPositionRatio => new PointF(0.2f, 0.0f);
    public override SizeF StandardsAreaSizeRatio => new SizeF(0.8f, 0.09f);

    public override PointF SamplesAreaPositionRatio => new PointF(0.0f, 0.09f);
    public override SizeF SamplesAreaSizeRatio => new SizeF(1f, 0.91f);
    #endregion

    #region Sample Racks
    public override int ColumnsOfSampleRacks => 2;
    public override bool ColumnFirst => true;
    #endregion

    #region Racks allowed size per position
    private List<int> _AllowedRackSizeAtPositions = new List<int>();
    /// <summary>
    /// Seven limits for positions 0 to 6, built anew on each read.
    /// </summary>
    public override IList<int> AllowedRackSizeAtPositions => new List<int>
    {
        3, 3, 2, 1,
        3, 2, 1
    };
    /// <summary>
    /// Example: a size 3 rack is allowed at position 4 (3 &gt;= 3) but not at position 3 (1 &gt;= 3
    /// is false); position 7 or higher throws.
    /// </summary>
    public override bool AllowOverSizeRack(int rackPositionIndex, int sizeOfRack) => AllowedRackSizeAtPositions[rackPositionIndex] >= sizeOfRack;
    #endregion
}
#nullable disable
