/*
 * Base type for the racks on an auto-sampler mat, plus static helpers that classify rack types and
 * look up their names and sizes. The rack-type enum is split into numeric bands: 0 up to 99 are
 * sample racks, with 2 and above in that band also oversize, 100 up to 999 are standards racks,
 * and 1000 is the wash station. The helpers test bands rather than single values, and the name and
 * size lists are indexed by a value's offset into its band, so list order must match enum numbers.
 * Subclasses fix their geometry through the constructor and turn a SamplePosition into an
 * ASCommand.
 */
#nullable enable

using System.Xml.Linq;

namespace WelmeTia.Devices.AS;

public abstract class Rack
{
    /// <summary>
    /// Each divider shares its value with the first rack of its band, so the two names are aliases
    /// of one value.
    /// </summary>
    public enum AutoSamplerRackType
    {
        Sample_Rack_Divider = 0,
        Original_3_By_7 = 0,
        /// <summary>
        /// Takes 1, one past the preceding member's value of 0.
        /// </summary>
        Original_3_By_8,
        OverSize_Rack_devider = 2,
        Syrelor_3_By_5_OverSize_3X = 2,  //Syrelor 3 By 5 Over size rack for AIMSampler 3300.

        Standards_Rack_Divider = 100,
        Standards_AIM3300_1_By_6 = 100,

        WashStation = 1000,


        /// <summary>
        /// This value is at or above the standards divider, so GetRackName returns the standards name
        /// for it.
        /// </summary>
        Syrelor_3_By_8 = 10000,   // Modern syrelor sample rack - not tested with aim3300, but with a custom script aim3300 might be able to handle it, but this is a custom design

    }

    /// <summary>
    /// Indexed by the sample rack's enum value: 0 is 3x7, 1 is 3x8, 2 is the 3x5 oversize rack.
    /// </summary>
    private readonly static List<string> _SampleRackNameList = new List<string>() {
            "Syrelor 3 X 7 Rack",
            "Syrelor 3 X 8 Rack",
            "Syrelor 3 X 5 Oversize (3X) Rack",   //Syrelor 3 By 5 Over size rack for AIMSampler 3300.
        };

    private readonly static List<string> _StandardsRackNameList = new List<string>() {
            "Syrelor 1 X 6 Standards Rack",
        };

    private readonly static string _WashStationName = "Wash Station";

    /// <summary>
    /// Parallel to _SampleRackNameList: how many positions each sample rack takes, with 3 for the
    /// oversize rack.
    /// </summary>
    private readonly static List<int> _SampleRackSizeList = new List<int>() {
            1,
            1,
            3,
        };

    #region static Helpers

    public static string GetRackName(AutoSamplerRackType type)
    {
        switch (type)
        {
            // Checked first because 1000 is also at or above the standards divider and would
            // otherwise get a standards name.
            case AutoSamplerRackType.WashStation:
                return _WashStationName;

            default: // (all samples and other rack types that hasn't been predefined)
                // Standards are tested before samples because every standards value is also >= 0.
                // Example: Standards_AIM3300_1_By_6 (100) gives offset 0, "Syrelor 1 X 6 Standards
                // Rack".
                if (type >= AutoSamplerRackType.Standards_Rack_Divider)
                {
                    var index = type - AutoSamplerRackType.Standards_Rack_Divider;
                    if (index < 0 || index > _StandardsRackNameList.Count() - 1)
                        return _StandardsRackNameList[0];
                    else
                        return _StandardsRackNameList[index];
                }
                else if (type >= AutoSamplerRackType.Sample_Rack_Divider)
                {
                    // In the sample band the value is the index itself; an unlisted value such as
                    // 5 falls back to the first name, "Syrelor 3 X 7 Rack".
                    var index = (int)type;
                    if (index < 0 || index > _SampleRackNameList.Count() - 1)
                        return _SampleRackNameList[0];
                    else
                        return _SampleRackNameList[index];
                }
                // Reached only for values below 0, which end in the empty string.
                break;
        }

        return ""; //shoudn't be the case.
    }

    public static bool IsStandardRackType(AutoSamplerRackType rackType)
    {
        // The upper bound keeps the wash station (1000) and Syrelor_3_By_8 (10000) out of the
        // standards band.
        return (rackType >= AutoSamplerRackType.Standards_Rack_Divider && rackType < AutoSamplerRackType.WashStation);
    }

    public static bool IsSampleRackType(AutoSamplerRackType rackType)
    {
        // Syrelor_3_By_8 (10000) is in neither band, so this and IsStandardRackType both return
        // false for it.
        return (rackType < AutoSamplerRackType.Standards_Rack_Divider && rackType >= AutoSamplerRackType.Sample_Rack_Divider);
    }

    public static bool IsWashStationRackType(AutoSamplerRackType rackType)
    {
        return (rackType == AutoSamplerRackType.WashStation);
    }

    public static bool IsOverSizeRack(AutoSamplerRackType rackType)
    {
        // Any value from 2 up to 99 counts as oversize.
        return (rackType >= AutoSamplerRackType.OverSize_Rack_devider && rackType < AutoSamplerRackType.Standards_Rack_Divider);
    }

    public static int GetSampleRackSize(AutoSamplerRackType rackType)
    {
        // Values outside the sample band, such as standards racks and the wash station, get 0.
        if (rackType >= AutoSamplerRackType.Sample_Rack_Divider && rackType < AutoSamplerRackType.Standards_Rack_Divider)
        {
            return _SampleRackSizeList[(int)rackType];
        }
        return 0;
    }


    public static IList<string> GetSampleRackNameList()
    {
        // Returns a copy, so callers cannot change the static list.
        return new List<string>(_SampleRackNameList);
    }

    /// <summary>
    /// Keeps the names whose rack size fits: a limit of 2 gives the 3x7 and 3x8 names, 3 gives all
    /// three, and 0 gives an empty list.
    /// </summary>
    public static IList<string> GetSampleRackNameListByRackSize(int maxRackSize)
    {
        var result = new List<string>();
        for (var i = 0; i < _SampleRackSizeList.Count; i++)
        {
            if (_SampleRackSizeList[i] <= maxRackSize)
                result.Add(_SampleRackNameList[i]);
        }
        return result;
    }

    public static IList<string> GetStandardsRackNameList()
    {
        return new List<string>(_StandardsRackNameList);
    }



    /// <summary>
    /// Don't forget to +1 syrelor index when using AIM3300 code
    /// </summary>
    public static int SyrelorSampleIndexToAIMSampleIndex(int sampleIndex, int maxCols)
    {
        // 3300 AIM (NextSample) One Row:
        // time to split and encode
        var ra = (sampleIndex - 1) / maxCols; // syrelor needle position Row
        // Columns are counted from the far end, so positions mirror within each row: with 7
        // columns, sample 1 gives 0*7+7 = 7, 7 gives 1, 8 gives 14 and 9 gives 13.
        var rb = maxCols - (sampleIndex - 1) % maxCols; // syrelor needle position Column

        // The sample number
        var sampleNumber = (ra * maxCols) + rb;
        return sampleNumber;
    }

    #endregion

    private Rack()
    {
    }

    /// <summary>
    /// Stores the geometry as given; TotalWays is not checked against columns times rows.
    /// </summary>
    public Rack(bool isOriginal, bool isRackForStandards, int totalWays, int columns, int rows)
    {
        IsOriginalRack = isOriginal;
        IsRackForStandards = isRackForStandards;
        TotalWays = totalWays;
        Columns = columns;
        Rows = rows;
    }


    public abstract string Name { get; }
    public abstract AutoSamplerRackType RackType { get; }

    public bool IsRackForStandards { get; private set; }
    /// <summary>
    /// Derived from RackType on each read, as are IsOversizedRack and RackSize.
    /// </summary>
    public bool IsRackWashStation => IsWashStationRackType(RackType);
    public bool IsOriginalRack { get; private set; }
    public bool IsOversizedRack => IsOverSizeRack(RackType);

    public int TotalWays { get; private set; }
    public int Columns { get; private set; }
    public int Rows { get; private set; }
    public int RackSize => GetSampleRackSize(RackType);


    /// <summary>
    /// Subclasses return null, throw, or ignore arguments they do not use; see each override.
    /// </summary>
    public abstract ASCommand GetCommandMoveToSample(SamplePosition samplePosition, AutoSampler.AutoSamplerModel autoSamplerModel, NeedlePosition? washstationPosition = null);
}
#nullable disable
