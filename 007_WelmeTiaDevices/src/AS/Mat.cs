/*
 * Holds what sits on an auto-sampler mat: lists of standards racks, sample racks and wash
 * stations, plus a MatLayout, the sampler model and the mat type. The public constructor sets
 * model and mat type first, then fills each list through its Set method and stores the layout.
 * Capacity properties are computed on every read from AutoSampler static helpers keyed by
 * SamplerModel, not from the layout. MatFactory builds instances with the layout that matches the
 * model.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace WelmeTia.Devices.AS;

#nullable enable

public class Mat
{
    public List<Rack> StandardRacks { get; private set; } = new List<Rack>();
    public List<Rack> SampleRacks { get; private set; } = new List<Rack>();
    public List<Rack> WashStations { get; private set; } = new List<Rack>();

    /// <summary>
    /// Starts as an AIM3300 layout, which the public constructor replaces through SetMatLayout; the
    /// private constructor keeps it.
    /// </summary>
    public MatLayout MatLayout { get; private set; } = new MatLayout_AIM3300();

    private Mat()
    {
    }

    public Mat(
        AutoSampler.AutoSamplerModel autoSamplerModel,
        IList<Rack> standardRacks,
        IList<Rack> sampleRacks,
        IList<Rack> washStationRacks,
        MatLayout matLayout,
        AutoSamplerMatType autoSamplerMatType = AutoSamplerMatType.FlatPackSampleMat
        )
    {
        SamplerModel = autoSamplerModel;
        MatType = autoSamplerMatType;

        SetStandardRacks(standardRacks);
        SetSampleRacks(sampleRacks);
        SetWashStation(washStationRacks);
        SetMatLayout(matLayout);
    }

    #region Properties
    /// <summary>
    /// Recomputed from SamplerModel on each read, so it tracks the init-only model and nothing
    /// else.
    /// </summary>
    public int MaxSampleRacks => AutoSampler.GetMaxNumberOfSampleRack(SamplerModel);
    public int MaxStandardRacks => AutoSampler.GetMaxNumberOfStandardRack(SamplerModel);
    public int MaxWashStationPacks => AutoSampler.GetMaxNumberOfWashStationRack(SamplerModel);

    public AutoSampler.AutoSamplerModel SamplerModel { get; init; }
    public AutoSamplerMatType MatType { get; init; }
    public string? MatTypeName => GetMatTypeName(MatType);

    public int MaxWaysOfStandardsRack => AutoSampler.GetMaxWaysOfStandardRack(SamplerModel);
    /// <summary>
    /// Calls the same helper as MaxSampleRacks, so the two always return the same value.
    /// </summary>
    public int MaxNumberOfSampleRack => AutoSampler.GetMaxNumberOfSampleRack(SamplerModel);
    #endregion

    /// <summary>
    /// Clears and then copies, so the list object is never replaced and later changes to the
    /// caller's list do not reach the mat; null leaves the list empty.
    /// </summary>
    public void SetStandardRacks(IList<Rack>? standardRacks)
    {
        StandardRacks.Clear();
        if (standardRacks != null)
        {
            StandardRacks.AddRange(standardRacks);
        }
    }
    public void SetSampleRacks(IList<Rack>? sampleRacks)
    {
        SampleRacks.Clear();
        if (sampleRacks != null) SampleRacks.AddRange(sampleRacks);
    }
    public void SetWashStation(IList<Rack>? washStationRacks)
    {
        WashStations.Clear();
        if (washStationRacks != null) WashStations.AddRange(washStationRacks);
    }
    public void SetMatLayout(MatLayout matLayout)
    {
        MatLayout = matLayout;
    }


    #region MatTypes
    public enum AutoSamplerMatType
    {
        FlatPackSampleMat = 0,
        IndexMouldedMat = 1,
        MicrotitreMat = 2,
        SPSMat = 3,
    }
    /// <summary>
    /// Names are indexed by the enum's numeric value, so this order must follow AutoSamplerMatType.
    /// </summary>
    private readonly static List<string> _SampleMatNameList = new List<string>() {
            "Flat Pack Sample Mat",
            "Index Moulded Mat",
            "Microtitre Mat",
            "SPS Mat",
        };

    public static string GetMatTypeName(AutoSamplerMatType matType)
    {
        int index = (int)matType;
        // Any value outside the list falls back to index 0; for example (AutoSamplerMatType)7
        // returns "Flat Pack Sample Mat".
        if (index < 0 || index > _SampleMatNameList.Count - 1)
            index = 0;

        return _SampleMatNameList[index];
    }
    #endregion

}
#nullable disable
