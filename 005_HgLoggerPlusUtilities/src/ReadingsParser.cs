using System;
using System.Text.RegularExpressions;
using WelmeTia.Utilities;

namespace HgLoggerPlusUtilities
{
    /// <summary>
    /// Classifies the lines of an analyser and the 1130/1135 lines as the logger does when it
    /// receives them.
    /// </summary>
    public static class ReadingsParser
    {
        private static readonly Regex AnalyserTimePattern = new Regex("[0-9]{2}-(?:1[0-2]|0[1-9])-(?:3[01]|[12][0-9]|0[1-9])[ \\t]+(?:2[0-3]|[01][0-9]):[0-5][0-9]:[0-5][0-9]");

        /// <summary>
        ///     Start and length of time, activity, cartridge, zero subtraction, desorption, event,
        ///     AB cycle, volume, baseline, baseline deviation, peak voltage, area and concentration
        ///     in a measurement line; lines longer than 83 characters carry the serial number's
        ///     wider fields.
        /// </summary>
        private static readonly int[,] MeasurementColumns = { { 0, 17 }, { 18, 4 }, { 23, 1 }, { 24, 1 }, { 25, 4 }, { 29, 1 }, { 31, 5 }, { 37, 7 }, { 45, 5 }, { 50, 7 }, { 58, 5 }, { 64, 7 }, { 73, 7 } };
        private static readonly int[,] MeasurementColumnsWithSerialNumber = { { 0, 17 }, { 18, 4 }, { 23, 1 }, { 24, 1 }, { 25, 4 }, { 29, 1 }, { 31, 5 }, { 37, 9 }, { 47, 5 }, { 53, 7 }, { 61, 5 }, { 67, 10 }, { 78, 7 } };

        /// <summary>
        ///     Fields of the 22 sensor values, in RecordSensor's order, in a sensor file line
        ///     "Time,values" and in a merge line "@1130,Time,SensorName,Sp1,Act,Sp2,..." whose
        ///     1135 values follow the sample flow.
        /// </summary>
        private static readonly int[] SensorsLineFields = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22 };
        private static readonly int[] MergeOutputFields = { 4, 3, 5, 7, 6, 8, 10, 9, 11, 13, 12, 14, 15, 17, 16, 18, 20, 19, 21, 23, 22, 24 };

        /// <summary>
        ///     False for a blank line. Otherwise recordReading holds the line with the analyser
        ///     time it carries (0 without one), and a measurement line also gives
        ///     recordMeasurement (same ID) and the type TransmissionLine; any other line is
        ///     Uncertain.
        /// </summary>
        public static bool CheckTransmissionLine(string line, string connectionName, out RecordMeasurement recordMeasurement, out RecordReading recordReading, out DefinitionsAndTypes.RecordFileType recordFileType)
        {
            recordMeasurement = null;
            recordReading = null;
            recordFileType = DefinitionsAndTypes.RecordFileType.WrongFormat;

            if (string.IsNullOrWhiteSpace(line))
            {
                return false;
            }

            recordReading = new RecordReading(connectionName, true) { TransmissionLine = line, InstrumentRxTimeLocal = AnalyserTime(line).Ticks };
            recordMeasurement = ParseMeasurement(line, connectionName);
            if (recordMeasurement != null)
            {
                recordMeasurement.ID = recordReading.ID;
                recordFileType = DefinitionsAndTypes.RecordFileType.TransmissionLine;
            }
            else
            {
                recordFileType = DefinitionsAndTypes.RecordFileType.Uncertain;
            }

            return true;
        }

        /// <summary>
        ///     Reads a data com plugin merge line "@1130,Time,SensorName,..." into a sensor record.
        /// </summary>
        public static bool CheckDataComPluginSensorMergeOutput(string line, string connectionName, out RecordSensor recordSensor, out DefinitionsAndTypes.RecordFileType recordFileType)
        {
            recordSensor = null;
            recordFileType = DefinitionsAndTypes.RecordFileType.WrongFormat;

            string[] fields = line?.Split(',');
            if (fields == null || fields.Length < 16 || fields[0] != "@1130")
            {
                return false;
            }

            recordSensor = ParseSensors(fields, fields[1], Constants.SensorsDataComPluginMergerOutputDateFormat, MergeOutputFields, connectionName);
            if (recordSensor != null)
            {
                recordFileType = DefinitionsAndTypes.RecordFileType.Sensors;
            }
            return recordSensor != null;
        }

        /// <summary>
        ///     Reads a line of the logger's sensor file, "yyyy-MM-dd HH:mm:ss" and 22 values.
        /// </summary>
        internal static RecordSensor ParseSensorsLine(string line, string connectionName)
        {
            string[] fields = line.Split(',');
            return fields.Length == 23 ? ParseSensors(fields, fields[0], Constants.SensorsLineDateFormat, SensorsLineFields, connectionName) : null;
        }

        /// <summary>
        ///     The "yy-MM-dd HH:mm:ss" stamp anywhere in the line, or DateTime.MinValue.
        /// </summary>
        internal static DateTime AnalyserTime(string line)
        {
            Match match = AnalyserTimePattern.Match(line.Trim());
            if (match.Success && StringTools.StringToDateTime(Constants.TransmissionLineDateFormat, Regex.Replace(match.Value, "[ \\t]+", " "), out DateTime dt))
            {
                return dt;
            }
            return DateTime.MinValue;
        }

        /// <summary>
        ///     Header lines ("  Date", ": ", "Time") and lines shorter than 80 characters are no
        ///     measurements, nor is a line whose time, event or cycle does not parse.
        /// </summary>
        private static RecordMeasurement ParseMeasurement(string line, string connectionName)
        {
            if (line.StartsWith("  Date", StringComparison.OrdinalIgnoreCase) || line.Contains(": ") || line.IndexOf("Time", StringComparison.OrdinalIgnoreCase) > -1)
            {
                return null;
            }

            string trimmed = line.Trim();
            if (trimmed.Length < Constants.LengthOfShortReadings)
            {
                return null;
            }

            int[,] columns = trimmed.Length > 83 ? MeasurementColumnsWithSerialNumber : MeasurementColumns;
            string padded = trimmed + new string(' ', 5);
            string[] fields = new string[columns.GetLength(0)];
            for (int i = 0; i < fields.Length; i++)
            {
                fields[i] = padded.Substring(columns[i, 0], columns[i, 1]).Trim();
            }

            if (!StringTools.StringToDateTime(Constants.TransmissionLineDateFormat, fields[0], out DateTime time) ||
                !int.TryParse(fields[5], out int eventFlag) || !int.TryParse(fields[6], out int abCycle))
            {
                return null;
            }

            var culture = StringTools.GetPeriodDecimalSeparatorCulture();
            return new RecordMeasurement(connectionName, true)
            {
                TransmissionLine = line,
                InstrumentTime = time.Ticks,
                InstrumentAllActivity = fields[1],
                InstrumentCartridge = fields[2],
                InstrumentZeroSubtraction = string.IsNullOrWhiteSpace(fields[3]) ? 0 : 1,
                InstrumentDesorbtionFlag = fields[4],
                InstrumentEventFlag = eventFlag,
                InstrumentABCycle = abCycle,
                InstrumentSampleVolume = StringTools.StringToDouble(fields[7], culture),
                InstrumentBaselineVoltage = StringTools.StringToDouble(fields[8], culture),
                InstrumentBaselineStdDev = StringTools.StringToDouble(fields[9], culture),
                InstrumentPeakMaxVoltage = StringTools.StringToDouble(fields[10], culture),
                InstrumentPeakArea = StringTools.StringToDouble(fields[11], culture),
                InstrumentConcentration = StringTools.StringToDouble(fields[12], culture)
            };
        }

        private static RecordSensor ParseSensors(string[] fields, string time, string timeFormat, int[] valueFields, string connectionName)
        {
            if (!StringTools.StringToDateTime(timeFormat, time.Trim(), out DateTime dt))
            {
                return null;
            }

            double v(int i) => valueFields[i] < fields.Length ? StringTools.StringToDouble(fields[valueFields[i]].Trim(), StringTools.GetPeriodDecimalSeparatorCulture()) : double.NaN;
            return new RecordSensor(connectionName, false)
            {
                RecordingDateTime = dt,
                Denuder = v(0), DenuderSp1 = v(1), DenuderSp2 = v(2),
                SampleLine = v(3), SampleLineSp1 = v(4), SampleLineSp2 = v(5),
                ExternalHeater = v(6), ExternalHeaterSp1 = v(7), ExternalHeaterSp2 = v(8),
                Case1130 = v(9), Case1130Sp1 = v(10), Case1130Sp2 = v(11),
                SampleFlow = v(12),
                Particulate = v(13), ParticulateSp1 = v(14), ParticulateSp2 = v(15),
                Pyrolizer = v(16), PyrolizerSp1 = v(17), PyrolizerSp2 = v(18),
                Case1135 = v(19), Case1135Sp1 = v(20), Case1135Sp2 = v(21)
            };
        }
    }
}
