namespace WelmeTia.Data.DataProcess.Peak;

/// <summary>
/// Enumerates Smoothing-Method.
/// </summary>
public enum SmoothingMethod
{
  /// <summary>
  /// Moving-Average
  /// </summary>
  MovingAverage,

  /// <summary>
  /// Exponential-Moving-Average
  /// </summary>
  ExponentialMovingAverage,
}
