/*
 * Stores a series of X/Y samples with a color and a name, together with detected peaks and preset
 * peak areas. Besides the raw Points, it can keep downsampled copies for display. Each configured
 * level groups that many consecutive points into a bucket and keeps only the bucket's lowest and
 * highest point, and these buckets are updated as points are added or set. It also offers a
 * baseline-balanced view of Y that removes a straight tilt, estimated from the first and last 25
 * samples and cached until the points change.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using WelmeTia.Data.DataProcess.Peak;

namespace WelmeTia.Data.DataProcess;

public class DataPoints : System.Collections.IEnumerable
{
    public IList<double> GetYValues
    {
        get
        {
            var yValues = new List<double>();
            for (var i = 0; i < Points.Count; i++)
            {
                yValues.Add(Points[i].Y);
            }

            return yValues;
        }
    }
    public Color Color { get; set; }
    //寰呭浘鍍忛▉榫欐簮鏁版嵁鐐圭殑闆嗗悎&&寰呭浘鍍忛▉榫欐簮鍙婃杩廘anck鏂瑰紡鎵€璁＄畻鐨勫崄涓柟宄板€?
    public List<DataPoint> Points { get; } = new List<DataPoint>();
    public List<SamplePeak> Peaks { get; } = new List<SamplePeak>();

    /// <summary>
    /// Estimates the slope from the mean Y of the first 25 and last 25 points, dividing by count
    /// minus 25, since 50 / 2 is integer division. For example, 100 points with first mean 10 and
    /// last mean 35 give 25 / 75 ≈ 0.333. With fewer than 50 points the slope is 0 and the flag
    /// stays set, so the estimate is retried on the next call.
    /// </summary>
    private void CalcBalanceTan()
    {
        if (!NeedsToCalcBalanceTan) return;
        int count = Points.Count;
        if (count < 50)
        {
            balanceTan = 0;
        }
        else
        {
            double A = 0, B = 0;
            for (var j = 0; j < 25; j++)
            {
                A += Points[j].Y;
                B += Points[count - 1 - j].Y;
            }
            A /= 25;
            B /= 25;
            balanceTan = (B - A) / (count - 50 / 2);
            NeedsToCalcBalanceTan = false;
        }
    }

    /// <summary>
    /// Returns Y with the tilt removed around the middle index Count / 2, which stays unchanged.
    /// With 100 points and slope 0.333, index 0 gains about 16.7 and index 99 loses about 16.3. An
    /// index outside the list yields NaN.
    /// </summary>
    public double Balanced(int index)
    {
        if (NeedsToCalcBalanceTan) CalcBalanceTan();

        if (index > -1 && index < Points.Count)
            return Points[index].Y - balanceTan * (index - (Count / 2));
        return double.NaN;
    }
    public string Name { get; set; } = string.Empty;
    private bool NeedsToCalcBalanceTan { get; set; } = true;
    private double balanceTan;

    public DataPoints()
    {
    }
    /// <summary>
    /// Parallel lists with one entry per kept level, in the same order: the flat point list used
    /// for drawing, the min/max buckets behind it, whether the last update appended a new bucket,
    /// and the level itself, which is the number of points per bucket.
    /// </summary>
    public readonly List<List<DataPoint>> MiniatureDataPointsList = new List<List<DataPoint>>();
    private readonly List<List<MiniatureMinMaxPair>> _miniatureMinMaxPairsList = new List<List<MiniatureMinMaxPair>>();
    private readonly List<bool> _miniatureAddedNewPointsFlag = new List<bool>();
    private readonly List<int> _miniatureLevels = new List<int>();

    /// <summary>
    /// Retention peak areas are used to process and analyze the peak detection between display refresh.
    /// </summary>
    public List<PresetPeakAreaPosition> RetentionPeakAreas { get; } = new List<PresetPeakAreaPosition>();

    /// <summary>
    /// Points数组小图浏览数据点影响比较大，Zoom in搜寻原始数据点的时候，使用DataPoints中的Points, 这些数据点是原原始数据，不做任何改变
    /// </summary>
    /// <param name="miniatureLevels"></param>
    public DataPoints(int[]? miniatureLevels)
    {
        // Null means no downsampling, and levels of 2 or below are dropped. Sorting only the
        // levels keeps the parallel lists aligned, because at this point they are all still empty
        // and identical.
        if (miniatureLevels == null) return;
        foreach (var level in miniatureLevels)
        {
            if (level > 2)
            {
                _miniatureLevels.Add(level);
                _miniatureMinMaxPairsList.Add(new List<MiniatureMinMaxPair>());
                MiniatureDataPointsList.Add(new List<DataPoint>());
                _miniatureAddedNewPointsFlag.Add(false);
            }
        }
        _miniatureLevels.Sort((a, b) => a.CompareTo(b));
    }

    /// <summary>
    /// DataPoint列表中添加新点
    /// </summary>
    /// <param name="xValue"></param>
    /// <param name="yValue"></param>
    public void AddXY(double xValue, double yValue)
    {
        var dp = new DataPoint(xValue, yValue);
        // Runs before Points.Add, so Points.Count is the index the new point will take.
        if (IsUsingMiniature) CalcMiniature(Points.Count, dp);
        Points.Add(dp);
        NeedsToCalcBalanceTan = true;
    }

    /// <summary>
    /// 批量添加数据点
    /// </summary>
    /// <param name="dataPoints"></param>
    public void AddRange(IEnumerable<DataPoint> dataPoints)
    {
        var start = Points.Count;
        Points.AddRange(dataPoints);
        if (IsUsingMiniature)
            for (var k = start; k < Points.Count; k++) CalcMiniature(k, Points[k]);
        NeedsToCalcBalanceTan = true;
    }

    public void AddRange(DataPoints dataPoints) => AddRange(dataPoints.Points);

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => (System.Collections.IEnumerator)Points.GetEnumerator();

    public int Count => Points.Count;

    /// <summary>
    /// 数据点索引运算
    /// </summary>
    /// <param name="i"></param>
    /// <value></value>
    public DataPoint this[int i]
    {
        get => Points[i];
        // Copies X and Y into the stored point object rather than replacing it, so references to
        // it held by the miniature lists and buckets stay valid. The buckets are then re-tested
        // with the updated point. A null value is ignored.
        set
        {
            var currentPoint = Points[i];
            if (value != null)
            {
                currentPoint ??= new DataPoint();
                currentPoint.X = value.X;
                currentPoint.Y = value.Y;
                NeedsToCalcBalanceTan = true;
                if (IsUsingMiniature) CalcMiniature(i, currentPoint);
            }
        }
    }

    /// <summary>
    /// Keeps the configured levels, so the same object can be refilled with the same downsampling.
    /// </summary>
    public void Clear()
    {
        Points.Clear();
        Peaks.Clear();
        foreach (var list in MiniatureDataPointsList) list.Clear();
        foreach (var list in _miniatureMinMaxPairsList) list.Clear();
        for (var k = 0; k < _miniatureAddedNewPointsFlag.Count; k++) _miniatureAddedNewPointsFlag[k] = false;
    }

    public DataPoint[] ToArray()
    {
        return Points.ToArray();
    }

    /// <summary>
    /// Picks the level that fits the stored points into the display budget, counting two drawn
    /// points per bucket. For example, 100000 stored and 1000 shown give 100000 / 1000 / 2 = 50,
    /// which returns index 1 with levels 10, 100 and 1000. A result below 1 gives -1, meaning raw
    /// points. Anything past the largest level gives the last index, which is also -1 when no
    /// levels exist.
    /// </summary>
    public int GetActualMiniatureLevelIndex(int actualStoredPointsPerPage, int maxShowPointsPerPage)
    {
        var actualMiniatureLevel = actualStoredPointsPerPage / maxShowPointsPerPage / 2;
        if (actualMiniatureLevel < 1) return -1;

        for (var j = 0; j < _miniatureLevels.Count; j++)
        {
            if (actualMiniatureLevel <= _miniatureLevels[j])
                return j;
        }
        return _miniatureLevels.Count - 1;
    }
    /// <summary>
    /// 返回最合适的小图列表索引（基于DataPoints数组小图连续添加到最后）
    /// </summary>
    /// <param name="actualStoredPointsPerPage"></param>
    /// <param name="maxShowPointsPerPage"></param>
    /// <returns></returns>
    public int GetMiniatureLevelIndexFitsMost(int actualStoredPointsPerPage, int maxShowPointsPerPage)
    {
        // Caps the page size at the number of points actually held, so a short series is not
        // over-compressed.
        var actualStoredPointCount = Points.Count >= actualStoredPointsPerPage
            ? actualStoredPointsPerPage
            :Points.Count;
        return GetActualMiniatureLevelIndex(actualStoredPointCount, maxShowPointsPerPage);
    }

    public bool IsUsingMiniature => _miniatureLevels.Count > 0;
    public bool[] MiniatureAddedNewPointsFlag => _miniatureAddedNewPointsFlag.ToArray();
    /// <summary>
    /// 获取小图级别
    /// </summary>
    public int[] MiniatureLevels => _miniatureLevels.ToArray();

    /// <summary>
    /// 更新小图数据（当添加数据、修改数据时触发）
    /// </summary>
    /// <param name="index"></param>
    /// <param name="dp"></param>
    private void CalcMiniature(int index, DataPoint dp)
    {
        // For each level the point falls into bucket index / level, whose two drawn entries sit at
        // 2 * bucket and 2 * bucket + 1. For example, at level 10, index 37 is bucket 3, with
        // entries 6 and 7.
        for (int i = 0; i < _miniatureLevels.Count; i++)
        {
            var curIndex = index / _miniatureLevels[i];
            // An existing bucket is updated in place, and its two entries are rewritten only when
            // its min or max changed. The entries are ordered by X, so the drawn line runs left to
            // right.
            if (curIndex < _miniatureMinMaxPairsList[i].Count)
            {
                _miniatureAddedNewPointsFlag[i] = false;
                if (_miniatureMinMaxPairsList[i][curIndex].TestYValueMinMax(dp))
                {
                    MiniatureDataPointsList[i][curIndex * 2] = _miniatureMinMaxPairsList[i][curIndex].FirstPoint;
                    MiniatureDataPointsList[i][curIndex * 2 + 1] = _miniatureMinMaxPairsList[i][curIndex].SecondPoint;
                }
            }
            else
            {
                // Otherwise a new bucket is appended, which relies on indexes arriving in order so
                // that it becomes bucket curIndex. A point with NaN X or Y is not taken into the
                // bucket, and its two entries then become NaN points.
                _miniatureAddedNewPointsFlag[i] = true;
                var minMaxPair = new MiniatureMinMaxPair();
                minMaxPair.TestYValueMinMax(dp);
                if (minMaxPair._minDP != null)
                {
                    //最小值在第一个索引位置
                    MiniatureDataPointsList[i].Add(minMaxPair.FirstPoint);
                    //最大值在第二个索引位置
                    MiniatureDataPointsList[i].Add(minMaxPair.SecondPoint);
                }
                else
                {
                    //最小值在第一个索引位置
                    MiniatureDataPointsList[i].Add(dp);
                    //最大值在第二个索引位置
                    MiniatureDataPointsList[i].Add(dp);
                }
                _miniatureMinMaxPairsList[i].Add(minMaxPair);
            }
        }
    }
    /// <summary>
    /// 添加已报警的评碟Peak数据
    /// </summary>
    /// <param name="presetPeakAreaPositions"></param>
    public void SetRetentionPeakAreas(IList<PresetPeakAreaPosition> presetPeakAreaPositions)
    {
        // A null or empty list leaves the current areas in place instead of clearing them.
        if (presetPeakAreaPositions is { Count: > 0 })
        {
            RetentionPeakAreas.Clear();
            RetentionPeakAreas.AddRange(presetPeakAreaPositions);
        }
    }
    /// <summary>
    /// 依据Customized的左至右区间重新计算Sample Peak数据
    /// </summary>
    public List<SamplePeak> CalculateCustomizedResultsOfPeak()
    {
        // Customized begin and end indexes must lie within Points. Only the two edge values and
        // TotalAccumulationCustomized change on each peak, and the list returned is the same Peaks
        // instance.
        if (Peaks.Count > 0)
        {
            for (int i = 0; i < Peaks.Count; i++)
            {
                if (Peaks[i] != null)
                {
                    var LXPos = Peaks[i].BeginningPosCustomized;
                    var RXPos = Peaks[i].EndingPosCustomized;
                    Peaks[i].ValueOfCustomizedPeakBeginning = Points[LXPos].Y;
                    Peaks[i].ValueOfCustomizedPeakEnding = Points[RXPos].Y;

                    var samplePeak = Data.DataProcess.Peak.CalculatePeak.Calc(this, LXPos, RXPos, Peaks[i].StandardBaselineNoise, Peaks[i].PeakPosition, Peaks[i].PeakValue, 10d);
                    if (samplePeak != null)
                    {
                        Peaks[i].TotalAccumulationCustomized = samplePeak.TotalAccumulation;
                    }
                }
            }
        }
        return Peaks;
    }
}
