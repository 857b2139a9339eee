/*
 * Holds one set of computed signal statistics and turns each into display text: extremes, spread,
 * peak width, height, area, rise and fall times, and baseline noise, plus the same extremes and
 * spread after baseline balancing. Every stored value starts as NaN, which marks it as not
 * computed. Each StringOut method returns NA_Output for NaN instead of a number. The copy
 * constructor and Clone give a separate snapshot of the stored values.
 */
using System.Drawing;
using Color = System.Drawing.Color;

namespace WelmeTia.Data.DataProcess;

public class CalcuResultsOf26002700
{
    /// <summary>
    /// Derived on every read rather than stored, so it follows later changes to _Max and _FWHM, and
    /// it is NaN whenever either of them is NaN.
    /// </summary>
    public double _PeakRatio => _Max / _FWHM;
    public string StringOutFallTime(int logPrecision = 1)
    {
        // double.Equals treats NaN as equal to NaN, unlike ==, so this test does catch the unset
        // value. The format string is built from the precision: 1 gives "F1", which turns 12.345
        // into "12.3".
        if (_FallTime.Equals(double.NaN)) { return NA_Output; }
        return _FallTime.ToString("F" + logPrecision);
    }
    public string StringOutRiseTime(int logPrecision = 1)
    {
        if (_RiseTime.Equals(double.NaN)) { return NA_Output; }
        return _RiseTime.ToString("F" + logPrecision);
    }
    public string StringOutPeakArea()
    {
        if (_PeakArea.Equals(double.NaN)) { return NA_Output; }
        // Area is always shown as a whole number, so 1234.6 becomes "1235".
        return _PeakArea.ToString("F0");
    }
    public string StringOutPeakRatio(int logPrecision = 6)
    {
        if (_PeakRatio.Equals(double.NaN)) { return NA_Output; }

        return _PeakRatio.ToString("F" + logPrecision);
    }
    public string StringOutPeakHeight(int logPrecision = 6)
    {
        if (_PeakHeight.Equals(double.NaN)) { return NA_Output; }

        return _PeakHeight.ToString("F" + logPrecision);
    }
    public string StringOutFWHM(int logPrecision = 6)
    {
        if (_FWHM.Equals(double.NaN)) { return NA_Output; }

        return _FWHM.ToString("F" + logPrecision);
    }
    public string StringOutTotalMin(int logPrecision = 6)
    {
        if (_Min.Equals(double.NaN)) { return NA_Output; }

        return _Min.ToString("F" + logPrecision);

    }
    public string StringOutTotalMax(int logPrecision = 6)
    {
        if (_Max.Equals(double.NaN)) { return NA_Output; }

        return _Max.ToString("F" + logPrecision);

    }
    public string StringOutStandardDeviation()
    {
        if (_StandardDeviation.Equals(double.NaN)) { return NA_Output; }

        // Standard deviation takes no precision argument and always uses three decimals through
        // StringOutStandardDeviatio.
        return StringOutStandardDeviatio(_StandardDeviation);

    }
    public string StringOutBalancedTotalMin(int logPrecision = 6)
    {
        if (_BalancedTotalMin.Equals(double.NaN)) { return NA_Output; }

        return _BalancedTotalMin.ToString("F" + logPrecision);

    }
    public string StringOutBalancedTotalMax(int logPrecision = 6)
    {
        if (_BalancedTotalMax.Equals(double.NaN)) { return NA_Output; }

        return _BalancedTotalMax.ToString("F" + logPrecision);

    }
    public string StringOutBalancedStandardDeviation()
    {
        if (_BalancedStandardDeviation.Equals(double.NaN)) { return NA_Output; }

        return StringOutStandardDeviatio(_BalancedStandardDeviation);

    }

    public string StringOutBalancedRange(int logPrecision = 6)
    {
        // The range needs both ends, so if either is unset the text is N/A rather than a NaN
        // difference. For example, max 5.25 and min 1.5 give "3.750000" at the default precision.
        if (_BalancedTotalMax.Equals(double.NaN) || _BalancedTotalMin.Equals(double.NaN)) { return NA_Output; }

        return (_BalancedTotalMax - _BalancedTotalMin).ToString("F" + logPrecision);

    }
    public string StringOutRange(int logPrecision = 6)
    {
        if (_Max.Equals(double.NaN) || _Min.Equals(double.NaN)) { return NA_Output; }

        return (_Max - _Min).ToString("F" + logPrecision);

    }
    public string StringOutBaselineNoise(int logPrecision = 6)
    {
        if (_BaselineNoise.Equals(double.NaN)) { return NA_Output; }

        return _BaselineNoise.ToString("F" + logPrecision);

    }
    private string StringOutStandardDeviatio(double sd)
    {
        return sd.ToString("F3");
    }
    /// <summary>
    /// Shared by all StringOut methods as the text for a value that was never set.
    /// </summary>
    public const string NA_Output = "N/A";
    public double _Min = double.NaN, _Max = double.NaN, _StandardDeviation = double.NaN;
    public double _FWHM = double.NaN, _PeakHeight = double.NaN, _PeakArea = double.NaN;
    public double _RiseTime = double.NaN, _FallTime = double.NaN;
    public double _BaselineNoise = double.NaN;
    public double _BalancedTotalMax { get; set; } = double.NaN;
    public double _BalancedTotalMin = double.NaN;
    public double _BalancedStandardDeviation = double.NaN;
    public CalcuResultsOf26002700() { }
    /// <summary>
    /// Copies the twelve stored values, so obj must not be null. _PeakRatio needs no copy because
    /// it is recomputed from _Max and _FWHM.
    /// </summary>
    public CalcuResultsOf26002700(CalcuResultsOf26002700 obj)
    {
        _Min = obj._Min;
        _Max = obj._Max;
        _StandardDeviation = obj._StandardDeviation;
        _FWHM = obj._FWHM;
        _PeakHeight = obj._PeakHeight;
        _PeakArea = obj._PeakArea;
        _RiseTime = obj._RiseTime;
        _FallTime = obj._FallTime;
        _BaselineNoise = obj._BaselineNoise;
        _BalancedTotalMin = obj._BalancedTotalMin;
        _BalancedTotalMax = obj._BalancedTotalMax;
        _BalancedStandardDeviation = obj._BalancedStandardDeviation;
    }
    public CalcuResultsOf26002700 Clone()
    {
        return new CalcuResultsOf26002700(this);
    }
}
