using System;
using System.Globalization;
using System.Linq;
using System.Text;

namespace WelmeTia.Utilities
{
    /// <summary>
    /// Text and number conversions and the application culture settings.
    /// </summary>
    public static class StringTools
    {
        public const int LengthOfSerianNnumber = 4;

        /// <summary>
        /// 0001 to 9999
        /// </summary>
        public static bool Validate26002700SerialNumber(this string sn)
        {
            // Exactly four digits; char.IsDigit also accepts non-ASCII Unicode digits, and "0000"
            // passes.
            return (sn != null) ? (sn.Length == StringTools.LengthOfSerianNnumber && sn.All(char.IsDigit)) : false;
        }


        public static double StringToDouble(string input, CultureInfo cultureInfo = null)
        {
            if(cultureInfo == null) cultureInfo = CurrentAppCulturInfo;

            // Parsing uses the app culture unless another is given; a failed parse returns NaN, so
            // callers must check for NaN rather than catch an exception.
            if(!double.TryParse(input, NumberStyles.Float, cultureInfo, out double db))
                db = Double.NaN;//set to NaN if the transfer fails

            return db;
        }

        public static Int32 StringToInt32(string str)
        {
            // An unparsable or null string returns 0, which cannot be told apart from a real 0.
            if(Int32.TryParse(str, out int value))
            {
                return value;
            }

            return 0;
        }

        /// <summary>
        /// Null or empty input gives an empty string; decoding errors are reported and give null.
        /// </summary>
        public static string ByteArrayToString(this byte[] byteArray)
        {
            string ret = null;

            try
            {
                //The encoding can be applied from different sources, such as the encoding from website. There are different encoding standards
                //used in a lot of different places
                //Attention: If the encoding used to decode a string is not the same encoding which was used to enode this string, the decoded string value overall
                //will be garbage!!
                if(byteArray == null || byteArray.Length == 0)
                    ret = string.Empty;
                else
                    ret = Encoding.Default.GetString(byteArray);
            }
            catch(DecoderFallbackException ex)
            {
                DebugTools.HandleException(ex);
            }
            catch(System.ArgumentNullException ex)
            {
                DebugTools.HandleException(ex);
            }
            catch(System.ArgumentException ex)
            {
                DebugTools.HandleException(ex);
            }

            return ret;
        }

        public static string ByteArrayToHexString(byte[] byteArray, string separator = "")
        {
            return byteArray != null ? BitConverter.ToString(byteArray).Replace("-", separator) : null;
        }

        public static byte StringToAscByte(this string str)
        {
            // Returns the first ASCII byte, or 0 for null or empty; non-ASCII characters encode as
            // '?'.
            return (str != null && str.Length > 0) ? Encoding.ASCII.GetBytes(str)[0] : (byte)0;
        }

        public static byte[] StringToAscBytes(string str)
        {
            return (str != null && str.Length > 0) ? Encoding.ASCII.GetBytes(str) : null;
        }

        public static byte[] StringToBytes(this string str)
        {
            return (str != null && str.Length > 0) ? Encoding.Default.GetBytes(str) : null;
        }


        public static bool StringToDateTime(string format, string input, out DateTime dt)
        {
            return DateTime.TryParseExact(input, format, CultureInfo.InvariantCulture, DateTimeStyles.None, out dt);
        }

        public static string DoubleToString(double input, int precision = 3, string errorOutput = "N/A", CultureInfo cultureInfo = null)
        {
            // Equals treats NaN as equal to NaN, so this catches NaN, which == would not.
            if(input.Equals(Double.NaN)) return errorOutput;

            if(cultureInfo == null) cultureInfo = CurrentAppCulturInfo;

            // "F" + precision gives fixed-point notation, for example 2.5 with precision 3 gives
            // "2.500", using the culture's decimal separator.
            return input.ToString("F" + precision.ToString(), cultureInfo);
        }


        public static string IntToString(int input)
        {
            return input.ToString("D");
        }

        public static bool StringToBoolean(string str)
        {
            // Only null, "0" and "false" in any case with surrounding spaces give false; every
            // other string, including the empty string, gives true.
            if(str == null || str.ToLower().Trim() == "0" || str.ToLower().Trim() == "false") return false;

            return true;
        }

        public static byte[] StringToByteArray(string str)
        {
            try
            {
                // UTF-16 little-endian, two bytes per character.
                return str != null ? Encoding.Unicode.GetBytes(str) : null;
            }
            catch(EncoderFallbackException ex)
            {
                DebugTools.HandleExceptionWithExtraMessage("An EncoderFallbackException has been thrown at  public static byte[] StringToByteArray(string str): \r\n", ex);
            }
            catch(System.ArgumentNullException ex)
            {
                DebugTools.HandleException(ex);
            }

            return null;
        }


        public static string[] GetAllNumbersFromString(string strInput)
        {
            try
            {
                // Returns each run of digits as text, for example "a12b3" gives ["12", "3"]; a
                // null input is reported and gives null.
                var match = System.Text.RegularExpressions.Regex.Matches(strInput, @"(\d+)");
                string[] strOutput = null;

                strOutput = new string[match.Count];

                for(int I = 0, loopTo = match.Count - 1; I <= loopTo; I++)
                    strOutput[I] = match[I].Value;

                return strOutput;

            }
            catch (ArgumentNullException ex)
            {
                DebugTools.HandleException(ex);
            }
            catch(System.ArgumentException ex)
            {
                DebugTools.HandleException(ex);
            }

            return null;
        }

        public static string GenerateLogStringMillisecond(string info)
        {
            return new StringBuilder().
                                Append(SystemTools.LogTimeMillisecond()).
                                Append(" - ").
                                Append(info).
                                ToString();
        }

        //It is suggested to use CurrentAppCulturInfo in most cases unless you really know what you are doing!!
        public static CultureInfo CurrentSystemCultureInfo => CultureInfo.CurrentCulture;
        /// <summary>
        /// Settable app-wide culture; its default is the culture of the thread that first uses
        /// StringTools.
        /// </summary>
        public static CultureInfo CurrentAppCulturInfo { get; set; } = CurrentSystemCultureInfo;
        /// <summary>
        /// Fixed culture whose decimal separator is a period, used for parsing regardless of the
        /// user's culture.
        /// </summary>
        public static readonly CultureInfo CultureEn_CA = CultureInfo.CreateSpecificCulture("en-CA");

        /// <summary>
        /// Syrelor TDPs has to use Canadian Culture to parse double with a period "." as the decimal separator
        /// Windows Operating system choose the decimal separator based on the Culture and the parsing will fail with system culture
        /// To make sure it works correctly, this function always returns the culture no matter what culture the user has chosen.
        /// The CultureEn_CA is a constant always takes the period as the decimal separator
        /// </summary>
        public static CultureInfo GetPeriodDecimalSeparatorCulture()
        {
            return CultureEn_CA;
        }
    }
}
