/*
 * Checks the string helpers, which parse and format doubles in the culture given, with NaN for
 * text that is no number and "N/A" for NaN. It also covers pulling digit runs out of text, the
 * serial-number check, hex output with a separator and the resource file name of the first
 * localizable culture.
 */
using System.Globalization;
using WelmeTia.Utilities;
using Xunit;

namespace WelmeTia.Tests;

public class ToolsTests
{
    [Fact]
    public void StringsConvertWithTheCultureTheyAreGiven()
    {
        var german = CultureInfo.GetCultureInfo("de-DE");
        var period = StringTools.GetPeriodDecimalSeparatorCulture();

        Assert.Equal(1.5, StringTools.StringToDouble("1,5", german));
        Assert.True(double.IsNaN(StringTools.StringToDouble("x", period)));
        Assert.Equal("2.500", StringTools.DoubleToString(2.5, 3, cultureInfo: period));
        Assert.Equal("N/A", StringTools.DoubleToString(double.NaN));
        Assert.Equal(new[] { "12", "3" }, StringTools.GetAllNumbersFromString("a12b3"));
        Assert.Equal((true, false), ("0123".Validate26002700SerialNumber(), "123".Validate26002700SerialNumber()));
        Assert.Equal("0A-FF", StringTools.ByteArrayToHexString(new byte[] { 10, 255 }, "-"));
        Assert.Equal("en-US_ResStrings", GlobalizationTools.GetResourcesStringsFileName(GlobalizationTools.LocalizableCultureNames[0]));
    }
}
