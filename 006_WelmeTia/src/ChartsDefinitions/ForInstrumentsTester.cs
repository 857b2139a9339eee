/*
 * Shared chart settings for the instrument tester: curve colours, names and initial visibility
 * indexed by ChartCurveType, Y-axis defaults, output limits, and a set of page sizes counted in
 * data points. The page-size enum, its label array and the index helpers keep the same order, so
 * an index from GetIndexByPageSize or GetTheBestFitPageIndex selects both the enum value and its
 * label in ChartPageSizeList. The helpers fall back to index 0 or the last index rather than
 * failing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace WelmeTia.ChartsDefinitions;

public static class ForInstrumentsTester
{
  public static readonly Color TheReadingsCurveColor = Color.RoyalBlue;
  public static readonly Color TheMovingAverageCurveColor = Color.Red;
  public static readonly Color TheBalancedCurveColor = Color.LightGreen;
  public static readonly Color TheFilterdCurveColor = Color.LimeGreen;

  /// <summary>
  /// EndFlag equals the number of real curve types (4), and the legend, friendly-name and enable
  /// arrays below hold one entry per type in this order.
  /// </summary>
  public enum ChartCurveType
  {
    Readings = 0,
    MovingAverage,
    Balanced,
    Filtered,
    EndFlag,
  };

  public static readonly double ChartStartTimeDelay = 0;
  public static readonly DateTime DefaultChartStartTime = new DateTime(2000, 1, 1, 0, 0, 0);
  public static double NumberOfPointsPerSecondFor26002700 => 10;
  /// <summary>
  /// This gives 6000 points at 10 points per second (600 × 10); the non-real-time interval below is
  /// 10 × 10 = 100.
  /// </summary>
  public static int LimitPointsOfRealTimeAndLoadingDataSDCalc =>
    Convert.ToInt32(600 * NumberOfPointsPerSecondFor26002700);
  public static int IntervalOfNonRealTimeSDCalc => Convert.ToInt32(10 * NumberOfPointsPerSecondFor26002700);

  public static readonly double AutoScaleFactorForMinSide = 0.05; // 5% the Y auto scale side
  public static readonly double AutoScaleFactorForMaxSide = 0.05; // 5% the Y auto scale side

  public static readonly string[] PointsOfMADropList = new[] { "2", "3", "4", "5", "6", "7", "8", "9", "10", "20", "40" };

  public static string[] ChartCurveLegendNameList { get; } =
    new string[] { "Readings", "M.A.", "Balanced", "Filtered" };

  public static bool[] ChartCurveInitialEnableStatus { get; } = new[] { true, false, false, false };

  internal static readonly string[] _ChartCurveFriendlyNameList = new[]
    { "Readings", "Moving Average", "Balanced Readings", "Filtered Readings" };

  /// <summary>
  /// Returns a new list on each access, so callers can change it without altering the array.
  /// </summary>
  public static List<string> ChartCurveFriendlyNameList =>
    new List<string>(_ChartCurveFriendlyNameList);

  public const int DefaultChartYScalePrecisionPMT = 4;
  public const int DefaultChartYScalePrecisionLampOut = 1;
  public const int DefaultChartYScalePrecisionLDR = 4;

  public const double DefaultChartYMinimum = 0;
  /// <summary>
  /// The defaults span 0 to 5 in steps of 0.5, which gives the ChartYScaleSteps count of 10
  /// divisions.
  /// </summary>
  public const double DefaultChartYMaximum = 5;
  public const double DefaultChartYInterval = 0.5;

  public const int ChartYScaleSteps = 10;

  public const double _AutoScaleFactor = 10;
  public const int ChartLineThickness = 2;

  public const double MaxOutput = 20;
  public const double MinOutput = -20;
  public const double InvalidOutput = double.MinValue;
  public const string DefaultChartSerieName = "Readings";

  /// <summary>
  /// Each value is the named duration in seconds times NumberOfPointsPerSecondFor26002700, for
  /// example OneMinute = 60 × 10 = 600.
  /// </summary>
  public enum ChartPageSizeEnum
  {
    TenSeconds = 100,
    TwentySeconds = 200,
    ThirtySeconds = 300,
    OneMinute = 600,
    TwoMinutes = 1200,
    FiveMinutes = 3000,
    TenMinutes = 6000,
    HalfAnHour = 18000,
    OneHour = 36000,
    TwoHours = 72000,
    FourHours = 144000,
    SixHours = 216000,
    TwelveHours = 432000,
    OneDay = 864000,
    TwoDays = 1728000,
    FourDays = 3456000,
    TenDays = 8640000
  };

  public static readonly ChartPageSizeEnum SuggestedMaxPageSizeWhenPolling = ChartPageSizeEnum.OneHour;

  internal static readonly string[] _ChartPageSizeList = new[]
  {
    "10 Seconds" //0
    , "20 Seconds" //1
    , "30 Seconds" //2
    , "1 Minute" //3
    , "2 Minutes" //4
    , "5 Minutes" //5
    , "10 Minutes" //6
    , "30 Minutes" //7
    , "1 Hour" //8
    , "2 Hours" //9
    , "4 Hours" //10
    , "6 Hours" //11
    , "12 Hours" //12
    , "1 Day" //13
    , "2 Days" //14
    , "4 Days" //15
    , "10 Days" //16
  };

  public static List<string> ChartPageSizeList =>
    new List<string>(_ChartPageSizeList);

  public static readonly Array ChartPageSizeEnumList = Enum.GetValues(typeof(ChartPageSizeEnum));

  /// <summary>
  /// Walks the enum values in order, counting until a match, so OneMinute gives 3; an undefined
  /// value runs past the end and is reset to 0.
  /// </summary>
  public static int GetIndexByPageSize(ChartPageSizeEnum pageSize)
  {
    var result = 0;
    foreach (var e in ChartPageSizeEnumList)
    {
      if (pageSize == (ChartPageSizeEnum)e)
      {
        break;
      }

      ++result;
    }

    if (result >= ChartPageSizeEnumList.Length)
      result = 0;

    return result;
  }

  public static ChartPageSizeEnum GetPageSizeByIndex(int index)
  {
    // An out-of-range index falls back to the first value, TenSeconds.
    var r = index >= 0 && index < ChartPageSizeEnumList.Length ? ChartPageSizeEnumList.GetValue(index) : ChartPageSizeEnumList.GetValue(0);
    return r == null ? ChartPageSizeEnum.FiveMinutes : (ChartPageSizeEnum)r;
  }

  /// <summary>
  /// Picks the smallest page size holding at least currentPageSize points: 250 gives ThirtySeconds
  /// at index 2, while anything above 8640000 gives the last index, 16.
  /// </summary>
  public static int GetTheBestFitPageIndex(int currentPageSize)
  {
    var enums = ForInstrumentsTester.ChartPageSizeEnumList;
    foreach (var obj in enums)
    {
      if (obj != null && (int)obj >= currentPageSize)
      {
        return GetIndexByPageSize((ChartPageSizeEnum)obj);
      }
    }

    return enums.Length - 1;
  }
}
