/*
 * Holds the shared settings for reading analyser logs and writing text and Excel exports: tick and
 * date-format values, fixed-width and comma-separated column headers, output digit counts,
 * line-length and time limits, raw-output marker strings, scale factors and Excel column widths.
 * The only logic is the activity-name lookup, which lowercases an abbreviation, looks it up in a
 * private dictionary and falls back to "-" for null or unknown input. DefinitionsAndTypes pairs
 * each enum with string arrays meant to be indexed by the enum's integer value, so enum members
 * and array entries must stay in the same order and count.
 */
using System;
using System.Collections.Generic;

namespace HgLoggerPlusUtilities
{
    public static class Constants
    {
        /// <summary>
        /// 621355968000000000 ticks is the DateTime.Ticks value of UnixTimeStampZero below, so
        /// subtracting it from a DateTime's ticks gives ticks since 1970.
        /// </summary>
        public const long TicksOfUnixTimeStampZero = 621355968000000000; // Ticks Of January 1st 1970 0:00 AM

        /// <summary>
        /// Evaluates to 10,000 × 1000 = 10,000,000 ticks.
        /// </summary>
        public const long TicksPerSecond = TimeSpan.TicksPerMillisecond * 1000L;

        /// <summary>
        /// Equal to TimeSpan.TicksPerMillisecond, that is 10,000 ticks.
        /// </summary>
        public const long FillOutAnalyserTimeOfNoTimeFlagReadingsTicksPer_1_MiniSecond = TimeSpan.TicksPerMillisecond; // Works for 2537 transmission line time

        /// <summary>
        /// Evaluates to 2 / 1000 × -1 = -0.002.
        /// </summary>
        public const double FillOutAnalyserTimeOfNoTimeFlagReadings_Minus2_MiniSecond = 2.0 / 1000.0 * (-1.0);

        /// <summary>
        /// Two-digit year, unlike the four-digit year in SensorsLineDateFormat.
        /// </summary>
        public const string TransmissionLineDateFormat = "yy-MM-dd HH:mm:ss";

        public const string SensorsLineDateFormat = "yyyy-MM-dd HH:mm:ss";

        /// <summary>
        /// Built with no DateTimeKind, so its Kind is Unspecified.
        /// </summary>
        public static readonly DateTime UnixTimeStampZero = new (1970, 1, 1);


        public const string SensorsDataComPluginMergerOutputDateFormat = "yyyy-MM-dd HH:mm:ss";

        /// <summary>
        /// 23 comma-separated columns: Time, 13 for the 1130 unit and 9 for the 1135 unit.
        /// </summary>
        public const string SensorsTextFileHeader = "Time,1130 Denuder temp,1130 Denuder temp sp. 1,1130 Denuder temp sp. 2,1130 Sample line temp," +
                                                    "1130 Sample line temp sp. 1,1130 Sample line temp sp. 2,1130 External heater temp,1130 External heater temp sp. 1," +
                                                    "1130 External heater temp sp. 2,1130 Case temp,1130 Case temp sp. 1,1130 Case temp sp. 2,1130 Sample flow," +
                                                    "1135 Particulate temp,1135 Particulate temp sp. 1,1135 Particulate temp sp. 2,1135 Pyrolizer temp," +
                                                    "1135 Pyrolizer temp sp. 1,1135 Pyrolizer temp sp. 2,1135 Case temp,1135 Case temp sp. 1,1135 Case temp sp. 2";

        /// <summary>
        /// Same text as SensorsTextFileHeader.
        /// </summary>
        public const string SensorsExcelFileHeader = "Time,1130 Denuder temp,1130 Denuder temp sp. 1,1130 Denuder temp sp. 2,1130 Sample line temp," +
                                                    "1130 Sample line temp sp. 1,1130 Sample line temp sp. 2,1130 External heater temp,1130 External heater temp sp. 1," +
                                                    "1130 External heater temp sp. 2,1130 Case temp,1130 Case temp sp. 1,1130 Case temp sp. 2,1130 Sample flow," +
                                                    "1135 Particulate temp,1135 Particulate temp sp. 1,1135 Particulate temp sp. 2,1135 Pyrolizer temp," +
                                                    "1135 Pyrolizer temp sp. 1,1135 Pyrolizer temp sp. 2,1135 Case temp,1135 Case temp sp. 1,1135 Case temp sp. 2";

        public const string RawDumpPeakTableHeader = "PEAK     SBL  STM     MAX MXTM     EBL  ETM WIDTH      AREA";

        /// <summary>
        /// The leading part of RawDumpPeakTableHeader, so a line matching the full header also
        /// starts with this prefix.
        /// </summary>
        public const string RawDumpPeakTableHeadePrefix = "PEAK     SBL  STM";                                    // Test Header only after this line

        public const string MeasurementTextFileHeader_Area_84_Bytes = "  Date     Time   Typ  C Stat  AdTim     Vol    Bl  BlDev  MaxV    Area   ng/m3";

        /// <summary>
        /// Compared with the Area_84 header, this one and the Area_85 header carry one more space
        /// before "ng/m3".
        /// </summary>
        public const string MeasurementTextFileHeader_Mag_85_Bytes = "  Date     Time   Typ  C Stat  AdTim     Vol    Bl  BlDev  MaxV     Mag    ng/m3";

        public const string MeasurementTextFileHeader_Area_85_Bytes = "  Date     Time   Typ  C Stat  AdTim     Vol    Bl  BlDev  MaxV    Area    ng/m3";

        public const string MeasurementExcelFileHeader_Mag = "Date Time,Activity,Cartridge,Zero Subtraction,Desorption,Event,AB Cycle,Sample Volume,Baseline Voltage,Baseline Std. Dev.,Peak Max. Voltage,Peak Magnitude,Concentration ng/m3";

        public const string MeasurementExcelFileHeader_Area = "Date Time,Activity,Cartridge,Zero Subtraction,Desorption,Event,AB Cycle,Sample Volume,Baseline Voltage,Baseline Std. Dev.,Peak Max. Voltage,Peak Area,Concentration ng/m3";

        public const int SampleVolumeTextDigits = 4;

        public const int PeakAreaMagTextDigits =  1;

        public const int SensorTextDigits = 2;

        public const int ConvertedRawDumpTextDigits = 6;

        public const int WidthOfConcentrationTextOutputAdExtra = 10; // This is 3 * 3 + 1, It assumes 4 ++ digits exists on the left most side of the decimal point

        public const int ExtraSpacesFor2537XHeader = 5;

        public const int LengthOfShortReadings = 80;

        public const int LengthOfLongReadings = 85;

        public const int MaximumTimeOfABCycle = 600; // 10 minutes

        public const int MinimumTimeOfABCycle = 150; // 2 minutes 30 secs

        /// <summary>
        /// 86400 seconds, the number of seconds in one day.
        /// </summary>
        public const int MaximumTimeGapOfMeasurementExport = 86400; // 1 day

        // For converted data
        public const string Activity_ZERO_Init_ToLower = "zero";

        public const string Activity_SPAN_Init_ToLower = "span";

        public const string Activity_CLN_Init_ToLower = "cln";

        public const string Activity_CONT_Init_ToLower = "cont";

        public const string Activity_MEAS_Init_ToLower = "meas";

        public const string Activity_BKTH_Init_ToLower = "bkth";

        public const string Activity_RECY_Init_ToLower = "recy";

        public const string Activity_SPSP_Init_ToLower = "s+sp";

        /// <summary>
        /// Not a key in ActivityInitToFriendlyName, so both lookup methods return "-" for it.
        /// </summary>
        public const string Activity_SET_CAL_Init_ToLower = "setup_calibration";

        /// <summary>
        /// Lowercases the input with ToLower and maps it through ActivityInitToFriendlyName; for
        /// example "MEAS" becomes "meas" and returns "Measuring". Null or any string outside the
        /// eight keys returns Activity_INVALID_Friendly ("-").
        /// </summary>
        public static string GetFriendlyActivityName(string initName)
        {
            if (initName != null)
            {
                if (ActivityInitToFriendlyName.TryGetValue(initName.ToLower(), out string friendlyName))
                {
                    return friendlyName;
                }
            }

            return Activity_INVALID_Friendly;
        }

        /// <summary>
        /// Works like GetFriendlyActivityName but only passes through zero, cln, cont and meas. For
        /// example "SPAN" is found in the dictionary yet returns "-" because it is not one of those
        /// four.
        /// </summary>
        public static string GetFriendlyMeasurementOnlyActivityName(string initName)
        {
            if (initName != null)
            {
                // Lowercased once so the dictionary lookup and the four comparisons below use the
                // same string.
                string lowerCasedInitActivityName = initName.ToLower();

                if (ActivityInitToFriendlyName.TryGetValue(lowerCasedInitActivityName, out string friendlyName))
                {
                    if (lowerCasedInitActivityName == Activity_ZERO_Init_ToLower ||
                        lowerCasedInitActivityName == Activity_CLN_Init_ToLower ||
                        lowerCasedInitActivityName == Activity_CONT_Init_ToLower ||
                        lowerCasedInitActivityName == Activity_MEAS_Init_ToLower)
                    {
                        return friendlyName;
                    }
                }
            }

            return Activity_INVALID_Friendly;
        }

        // For friendly output
        internal const string Activity_ZERO_Friendly = "Zero";

        internal const string Activity_SPAN_Friendly = "Span";

        internal const string Activity_CLN_Friendly = "Cleaning";

        internal const string Activity_CONT_Friendly = "Continuous";

        internal const string Activity_MEAS_Friendly = "Measuring";

        internal const string Activity_BKTH_Friendly = "Breakthrough";

        internal const string Activity_RECY_Friendly = "Recovery";

        internal const string Activity_SPSP_Friendly = "Sample Plus Spike";

        /// <summary>
        /// Returned for null, unknown, or filtered-out activity names.
        /// </summary>
        internal const string Activity_INVALID_Friendly = "-";

        /// <summary>
        /// Holds eight entries keyed by the lowercased abbreviations. The collection initializer
        /// calls Add, so a duplicate key throws while the type initializes, and every member of
        /// Constants would then be unusable.
        /// </summary>
        private static readonly Dictionary<string, string> ActivityInitToFriendlyName = new Dictionary<string, string>() { { Activity_CLN_Init_ToLower, Activity_CLN_Friendly  },
                                                                                                                            { Activity_ZERO_Init_ToLower, Activity_ZERO_Friendly  },
                                                                                                                            { Activity_CONT_Init_ToLower, Activity_CONT_Friendly  },
                                                                                                                            { Activity_MEAS_Init_ToLower, Activity_MEAS_Friendly  },
                                                                                                                            { Activity_SPAN_Init_ToLower, Activity_SPAN_Friendly  },
                                                                                                                            { Activity_BKTH_Init_ToLower, Activity_BKTH_Friendly  },
                                                                                                                            { Activity_RECY_Init_ToLower, Activity_RECY_Friendly  },
                                                                                                                            { Activity_SPSP_Init_ToLower, Activity_SPSP_Friendly  }};

        // For raw data
        public const string Setup_Output_prefix = "SETUP:";

        public const string Calibration_Output_prefix = "CALIBRATION:";

        public const string Calibration_StartFlag_2537X_Output_prefix = "Start      :";

        /// <summary>
        /// Same label as the 2537X prefix above but with fewer spaces before the colon, so each
        /// model needs its own prefix.
        /// </summary>
        public const string Calibration_StartFlag_2537AB_Output_prefix = "Start   :";

        public const string RawDumpBeginFlag = "RAWDUMP:";

        public const string RawDumpEndFlagTrim = "-9999";

        public const string RawDumpEndFlag = "RAW END:";

        public const string NoPeakTableInfo = "No Peak Detected";

        /// <summary>
        /// The text export flushes after this many measurement lines; the sensors export below uses
        /// half as many.
        /// </summary>
        public const int MaxLinesToFlushSaveForMeasurementTextExport = 100000;

        public const int MaxLinesToFlushSaveForSensorsTextExport = 50000;

        public const int Max_Days_for_AnalyserEvaluation = 6;

        public static readonly string PDFHelpFileName = "HgLogger Help Menu.pdf";

        public static readonly string AdobeReaderDownloadURL = "https://get.adobe.com/reader/";

        public static readonly string AdobeReaderName = "Adobe Acrobat Reader";


        //
        // Control output arguments
        //
        public const double DenuderTemp1130ModbusFactor = 10.0;

        public const double SampleLineTemp1130ModbusFactor = 10.0;

        public const double ExternalHeaterTemp1130ModbusFactor = 10.0;

        public const double CaseTemp1130ModbusFactor = 10.0;

        /// <summary>
        /// 100 times the factor used for the temperature values.
        /// </summary>
        public const double SampleFlow1130ModbusFactor = 1000.0;

        public const double ParticulateTemp1135ModbusFactor = 10.0;

        public const double PyrolizerTemp1135ModbusFactor = 10.0;

        public const double CaseTemp1135ModbusFactor = 10.0;

        //
        // Excel output columns setting in pixels
        //
        public static readonly double[] Excel_DataExport_Miscellaneous_Columns_Width = new double[] { 80.0 };

        /// <summary>
        /// One width per Excel column for the sensors export.
        /// </summary>
        public static readonly double[] Excel_DataExport_Sensor_Columns_Width = new double[] { 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0 };

        public static readonly double[] Excel_DataExport_RawDump_Columns_Width = new double[] { 20.0, 15.0, 15.0, 15.0, 15.0, 15.0, 15.0, 15.0, 15.0, 15.0, 15.0, 15.0, 15.0 };

        /// <summary>
        /// Refers to the same array instance as the raw-dump widths; readonly only fixes the
        /// reference, so changing an element here also changes the raw-dump widths.
        /// </summary>
        public static readonly double[] Excel_DataExport_Measurement_Columns_Width = Excel_DataExport_RawDump_Columns_Width;

        public static readonly double Excel_DataExport_Measurement_Extra_Column_Width = 20.0;


        public static readonly double[] Excel_Evaluation_Summary_Columns_Width = new double[] { 30.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0, 20.0 };

        // Broken as the chart cannot follow to resize
        public static readonly double[] Excel_Evaluation_Chart_Columns_Width = new double[] { 200.0 };
    }


    /// <summary>
    /// Groups the enums with the string arrays that name them; each array is read by casting an
    /// enum value to int.
    /// </summary>
    public class DefinitionsAndTypes
    {
        /// <summary>
        /// Four kinds of input file, including Uncertain and WrongFormat for files that cannot be
        /// classified as one of the two known kinds.
        /// </summary>
        public enum RecordFileType
        {
            TransmissionLine,
            Sensors,
            Uncertain,
            WrongFormat
        }

        //
        // C# Enum begins at 0, Executable at 1
        // Do not change this setting!
        //
        public enum OutputTypeSelection
        {
            Data,
            Calibration,
            RAW,
            Miscellanenous,
            Sensors,
            NatureGasQC,
            MicrosoftExcel
        }

        /// <summary>
        /// Eight members, one for each entry in EventStatusTextHeader and EventStatusExcelHeader.
        /// </summary>
        public enum EventStatus
        {
            Events0,
            Events1,
            Events2,
            Events3,
            Events4,
            Events5,
            Events6,
            Events7
        }

        //
        // C# Enum begins at 0, Executable at 1
        // Do not change this setting!
        //
        public enum CartridgeSelection
        {
            Cartridge_A,
            Cartridge_B
        }

        public enum MagnitudeHeader
        {
            Area,
            Mag
        }

        /// <summary>
        /// Its three members line up with AnalyserModelName by index, so Analyser2537X (1) maps to
        /// "2537 X/Xi".
        /// </summary>
        public enum AnalyserModel
        {
            Analyser2537ABS,
            Analyser2537X,
            Analyser2573XiNG
        }

        /// <summary>
        /// Each entry is four spaces plus the six-character label, giving a fixed width of ten
        /// characters for text columns.
        /// </summary>
        public static readonly string[] EventStatusTextHeader = { "    Event0", "    Event1", "    Event2", "    Event3", "    Event4", "    Event5", "    Event6", "    Event7" };

        public static readonly string[] EventStatusExcelHeader = { "Event 0", "Event 1", "Event 2", "Event 3", "Event 4", "Event 5", "Event 6", "Event 7" };

        // Default widths of text  " CartridgeA"  " CartridgeB", also default width of Excel "Cartridge A" "Cartridge B"
        public static readonly string[] CartridgeSelectionTextHeader = { " CartridgeA", " CartridgeB" };

        public static readonly string[] CartridgeSelectionExcelHeader = { "Cartridge A", "Cartridge B" };

        // Options are passed for arguments, so make sure this Global Output array is in the same order as US EPA spec
        public static readonly string[] OutputTypeSelectionName = { "Data", "Calibration", "RAW", "Miscellanenous", "Sensors", "Natural Gas QC", "Also save as Microsoft Excel Spreadsheet" };

        /// <summary>
        /// File extensions listed in the same order as the names above, so one OutputTypeSelection
        /// value indexes both arrays.
        /// </summary>
        public static readonly string[] OutputTypeSelectionExtensionFilename = { "dat", "cal", "raw", "msc", "sensor", "ngasqc", "xlsx" };

        // Software setttings
        public static readonly string[] AnalyserModelName = { "2537 A/B/S", "2537 X/Xi", "2537 Xi NG" };

        /// <summary>
        /// Each entry includes literal double-quote characters around the word, indexed by
        /// MagnitudeHeader.
        /// </summary>
        public static readonly string[] MagnitudeHeaderName = { "\"Area\"", "\"Mag\"" };
    }
}
