using System.Globalization;
using System.IO.Ports;

namespace HgLoggerPlusUtilities
{
    public static class Utilities
    {
        /// <summary>
        ///     A double as an SQL literal: NaN is NULL, the decimal mark is always a period.
        /// </summary>
        public static string DoubleToDbSQLString(double value)
        {
            return double.IsNaN(value) ? "NULL" : value.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        ///     Right-aligns a string in a column of the given width, e.g. ("1.5", 5) gives "  1.5".
        /// </summary>
        public static string AddSpaceBeforeAString(string input, int width)
        {
            return (input ?? "").PadLeft(width);
        }

        /// <summary>
        ///     Doubles single quotes for a single-quoted SQL literal: it's becomes it''s.
        /// </summary>
        public static string SQLSingleQuotationFilter(string input)
        {
            return input?.Replace("'", "''");
        }

        /// <summary>
        ///     Pages needed for count items, e.g. 12 items of 5 per page give 3.
        /// </summary>
        public static int GetTotalPages(int count, int pageSize)
        {
            return (count + pageSize - 1) / pageSize;
        }

        /// <summary>
        ///     Closes the port if it is open; errors of a vanished port are ignored.
        /// </summary>
        public static void SafeCloseSerialPort(SerialPort port)
        {
            try
            {
                if (port != null && port.IsOpen)
                {
                    port.Close();
                }
            }
            catch (System.Exception)
            {
            }
        }
    }
}
