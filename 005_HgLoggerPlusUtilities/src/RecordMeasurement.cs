/*
 * Holds one instrument measurement record and turns it into three outputs: an SQL insert and
 * duplicate check for the Measurements table, a fixed-width text line, and OpenXML spreadsheet
 * rows. The time setters keep a tick value and a Unix-second value in step, so either one can be
 * assigned first. The text and Excel methods append optional extra columns for selected event
 * flags and cartridges, and the header, width and row methods must get the same selection lists so
 * that the columns line up. Several classification properties read the friendly activity name and
 * the cartridge letter to sort records into measurement, calibration, cleaning and QC groups.
 */
namespace HgLoggerPlusUtilities
{
    public class RecordMeasurement : RecordAbstract
    {
        /// <summary>
        /// Compared with the trimmed cartridge text, so "A " or " A" also count as cartridge A, but
        /// a lower-case "a" does not.
        /// </summary>
        const string CartridgeAName = "A";

        /// <summary>
        /// Picks between the Area and Mag wording for one magnitude column in the text and Excel
        /// headers; the data values written are the same either way.
        /// </summary>
        public DefinitionsAndTypes.MagnitudeHeader MagnitudeHeaderSelection { get; set; }

        public RecordMeasurement(string connectionName, bool needsDuplicationCheck, DefinitionsAndTypes.MagnitudeHeader magnitudeHeader = DefinitionsAndTypes.MagnitudeHeader.Area) : base(connectionName, needsDuplicationCheck)
        {
            MagnitudeHeaderSelection = magnitudeHeader;
        }

        /// <summary>
        /// Raw fixed-width instrument line; GenerateOriginalTextOutputLine returns it unchanged,
        /// and the text header method reads its Length, so it must be set before either is called.
        /// </summary>
        public string TransmissionLine { get; set; }

        #region General Data Area...

        protected string _Label;
        /// <summary>
        /// The getter returns a ready SQL literal, not the raw text: NULL when unset, otherwise the
        /// escaped value in single quotes. For example, O'Brien comes out as 'O''Brien' if the
        /// filter doubles quotes. For this reason GenerateInsertSQL puts {Label} in without adding
        /// quotes.
        /// </summary>
        public string Label
        {
            get
            {
                if (_Label == null) return "NULL";
                return @"'" + EscapeSql(_Label) + "'";
            }
            set
            {
                _Label = value;
            }
        }

        /// <summary>
        /// Every free-text value placed inside quotes in the generated SQL goes through this
        /// filter.
        /// </summary>
        private static string EscapeSql(string value) => Utilities.SQLSingleQuotationFilter(value);

        private long _DateTimeTicks;

        /// <summary>
        /// Values outside the open range between DateTime.MinValue.Ticks and
        /// DateTime.MaxValue.Ticks are ignored without an error, and the old value stays. The Unix
        /// copy is updated only for ticks after the Unix epoch. For example, epoch ticks plus 10 *
        /// TicksPerSecond gives 10, and the integer division drops any part of a second. Ticks at
        /// or before the epoch leave the earlier Unix value in place.
        /// </summary>
        public long InstrumentTime
        {
            get { return _DateTimeTicks; }
            set
            {
                if (value > System.DateTime.MinValue.Ticks && value < System.DateTime.MaxValue.Ticks)
                {
                    _DateTimeTicks = value;
                    // Conversion between instrument ticks and a unix time stamp
                    if (value > Constants.TicksOfUnixTimeStampZero)
                        _DateTimeUnixTimeStamp = (int)((value - Constants.TicksOfUnixTimeStampZero) / Constants.TicksPerSecond);
                }
            }
        }

        /// <summary>
        /// Both receive-time properties return the same stored instrument ticks; no time-zone
        /// conversion is applied here.
        /// </summary>
        public long InstrumentRxTimeLocal => _DateTimeTicks;
        public long InstrumentRxTimeUTC => _DateTimeTicks;

        private int _DateTimeUnixTimeStamp;
        /// <summary>
        /// Zero and negative values are ignored. A positive value n sets the ticks to epoch ticks
        /// plus n * TicksPerSecond; the cast to long stops the multiplication from overflowing int.
        /// </summary>
        public int InstrumentTimeUnix
        {
            get => _DateTimeUnixTimeStamp;
            set
            {
                if (value > 0)
                {
                    _DateTimeUnixTimeStamp = value;
                    _DateTimeTicks = (long)value * Constants.TicksPerSecond + Constants.TicksOfUnixTimeStampZero;
                }
            }
        }

        /// <summary>
        /// Like the tick versions, both return the same stored Unix value.
        /// </summary>
        public int InstrumentRxTimeUnixLocal => _DateTimeUnixTimeStamp;
        public int InstrumentRxTimeUnixUTC => _DateTimeUnixTimeStamp;

        /// <summary>
        /// Raw activity code, starting as an empty string; the two getters below pass it through
        /// different Constants lookups to turn it into a display name.
        /// </summary>
        private string _InstrumentActivity = "";

        /// <summary>
        /// This name is the one written to the database, while InstrumentAllActivity feeds the
        /// Excel row and every Is... check.
        /// </summary>
        public string InstrumentMeasurementsOnlyActivity => Constants.GetFriendlyMeasurementOnlyActivityName(_InstrumentActivity);
        public string InstrumentAllActivity
        {
            get => Constants.GetFriendlyActivityName(_InstrumentActivity);
            set
            {
                _InstrumentActivity = value;
            }
        }

        public string InstrumentCartridge { get; set; }
        public int InstrumentZeroSubtraction { get; set; }
        public string InstrumentDesorbtionFlag { get; set; }

        /// <summary>
        /// Also used as a column index: the extra event columns show the concentration under the
        /// column whose index equals this value.
        /// </summary>
        public int InstrumentEventFlag { get; set; }
        public int InstrumentABCycle { get; set; }

        public double InstrumentSampleVolume { get; set; }
        public double InstrumentBaselineVoltage { get; set; }
        public double InstrumentBaselineStdDev { get; set; }
        public double InstrumentPeakMaxVoltage { get; set; }
        public double InstrumentPeakArea { get; set; }
        public double InstrumentConcentration { get; set; }

        #endregion

        /// <summary>
        /// Builds a single INSERT with 21 columns. The order of the VALUES must match the column
        /// list exactly. Strings are escaped and quoted here, Label brings its own quotes or NULL,
        /// integers are inserted as they are, and doubles go through DoubleToDbSQLString so the
        /// output does not depend on the culture.
        /// </summary>
        public override string GenerateInsertSQL()
        {
            System.Text.StringBuilder SBuilder = new System.Text.StringBuilder();

            SBuilder.Append("INSERT INTO Measurements (ID, Name, Label, InstrumentTime, InstrumentRxTimeLocal, InstrumentRxTimeUTC, ");
            SBuilder.Append("InstrumentTimeUnix, InstrumentRxTimeUnixLocal, InstrumentRxTimeUnixUTC, ");
            SBuilder.Append("InstrumentActivity, InstrumentCartridge, InstrumentZeroSubtraction, InstrumentDesorbtionFlag, ");
            SBuilder.Append("InstrumentEventFlag, InstrumentABCycle, ");
            SBuilder.Append("InstrumentSampleVolume, InstrumentBaselineVoltage, ");
            SBuilder.Append("InstrumentBaselineStdDev, InstrumentPeakMaxVoltage, ");
            SBuilder.Append("InstrumentPeakArea, InstrumentConcentration)");

            SBuilder.Append(" VALUES ");

            SBuilder.Append('(');

            // ID uses the N format specifier inside quotes, and the connection name fills the Name
            // column that the duplicate check filters on.
            SBuilder.Append($"'{ID:N}', '{EscapeSql(ConnectionName)}', {Label}, {InstrumentTime}, {InstrumentRxTimeLocal}, {InstrumentRxTimeUTC}, ");
            SBuilder.Append($"{InstrumentTimeUnix}, {InstrumentRxTimeUnixLocal}, {InstrumentRxTimeUnixUTC}, ");
            // Activity is stored in its measurements-only friendly form; cartridge and desorption
            // flag are escaped and quoted like the connection name.
            SBuilder.Append($"'{EscapeSql(InstrumentMeasurementsOnlyActivity)}', '{EscapeSql(InstrumentCartridge)}', {InstrumentZeroSubtraction}, '{EscapeSql(InstrumentDesorbtionFlag)}',");
            SBuilder.Append($"{InstrumentEventFlag}, {InstrumentABCycle}, ");
            SBuilder.Append($"{Utilities.DoubleToDbSQLString(InstrumentSampleVolume)}, {Utilities.DoubleToDbSQLString(InstrumentBaselineVoltage)},");
            SBuilder.Append($"{Utilities.DoubleToDbSQLString(InstrumentBaselineStdDev)}, {Utilities.DoubleToDbSQLString(InstrumentPeakMaxVoltage)}, ");
            SBuilder.Append($"{Utilities.DoubleToDbSQLString(InstrumentPeakArea)}, {Utilities.DoubleToDbSQLString(InstrumentConcentration)} ");

            SBuilder.Append(')');

            return SBuilder.ToString();
        }

        /// <summary>
        /// Finds an existing row with the same instrument ticks and connection name. Any returned
        /// row means this record is already stored, and LIMIT 1 stops the query after the first
        /// match.
        /// </summary>
        public override string GenerateDuplicationCheckSQL()
        {
            return $"SELECT InstrumentTime FROM Measurements WHERE InstrumentTime = {InstrumentTime} AND Name = '{EscapeSql(ConnectionName)}' LIMIT 1";
        }

        /// <summary>
        /// Returns an empty string, so this record type supplies no join check query.
        /// </summary>
        public override string GenerateJoinRelationCheckSQL()
        {
            return "";
        }

        #region Transmission Output Area
        /// <summary>
        /// Builds the text header: the fixed base header, an optional 5-character pad, then one
        /// caption per selected flag. Event captions are limited to indexes 0 to 7 and cartridge
        /// captions to 0 and 1, the same limits GenerateTextOutputLineWithExtra uses, so each
        /// caption sits over its data column.
        /// </summary>
        public virtual string GenerateTextOutputHeaderWithExtra(System.Collections.Generic.IList<bool> eventStatusFilter, System.Collections.Generic.IList<bool> cartridgeSelection)
        {
            System.Text.StringBuilder SBuilder = new System.Text.StringBuilder();

            SBuilder.Append(GenerateOriginalTextOutputHeader());

            // The header and data are not the same line size - the event line of data never has the "Bat " characters, therefore we need to add that now. Note tht these are *fixed fomats*, and the actuall data is always only 85 characters - this line only happens on the event lines
            if (TransmissionLine.Length == 85) SBuilder.Append(Utilities.AddSpaceBeforeAString("", 5));

            // Metric Build .14 - Add extra headers if we are using them
            if (eventStatusFilter != null)
                for (int i = 0; i < eventStatusFilter.Count && i <= 7; i++)
                    if (eventStatusFilter[i])
                        SBuilder.Append(DefinitionsAndTypes.EventStatusTextHeader[i]);

            // Index 0 is the cartridge A column and index 1 is the cartridge B column, matching
            // the order the data line fills them.
            if (cartridgeSelection != null)
                for (int i = 0; i < cartridgeSelection.Count && i <= 1; i++)
                    if (cartridgeSelection[i])
                        SBuilder.Append(DefinitionsAndTypes.CartridgeSelectionTextHeader[i]);

            return SBuilder.ToString();
        }
        /// <summary>
        /// The two headers have the same length; only the magnitude caption differs, "Area" or a
        /// right-aligned "Mag", so the column positions do not change.
        /// </summary>
        public override string GenerateOriginalTextOutputHeader()
        {
            if (MagnitudeHeaderSelection == DefinitionsAndTypes.MagnitudeHeader.Area)
                return "  Date     Time   Typ  C Stat  AdTim     Vol    Bl  BlDev  MaxV    Area    ng/m3";
            else
                return "  Date     Time   Typ  C Stat  AdTim     Vol    Bl  BlDev  MaxV     Mag    ng/m3";
        }

        /// <summary>
        /// Appends the selected extra columns to the raw line, each 10 characters wide. For
        /// example, with event flags [true, false, true] and InstrumentEventFlag 2, column 0 is
        /// blank and column 2 holds the concentration at 3 decimals, or N/A, right-aligned. A blank
        /// column is still written for each selected flag, so the columns after it do not shift.
        /// </summary>
        public virtual string GenerateTextOutputLineWithExtra(System.Collections.Generic.IList<bool> eventStatusFilter, System.Collections.Generic.IList<bool> cartridgeSelection)
        {
            System.Text.StringBuilder SBuilder = new System.Text.StringBuilder();

            SBuilder.Append(GenerateOriginalTextOutputLine());

            // Metric Build .14 - Add event flag data in the correct columns if we are using them
            if (eventStatusFilter != null)
                for (int i = 0; i < eventStatusFilter.Count && i <= 7; i++)
                    if (eventStatusFilter[i])
                        if (InstrumentEventFlag == i)
                        SBuilder.Append(Utilities.AddSpaceBeforeAString(WelmeTia.Utilities.StringTools.DoubleToString(InstrumentConcentration, 3, "N/A", null), 10));
                        else SBuilder.Append(Utilities.AddSpaceBeforeAString("", 10));

            // The concentration goes into the A column for cartridge A and into the B column for
            // any other cartridge; the unused selected column gets 10 spaces.
            if (cartridgeSelection != null)
                for (int i = 0; i < cartridgeSelection.Count && i <= 1; i++)
                    if (cartridgeSelection[i])
                        if (i == 0)
                            if (IsCartridgeA)
                                SBuilder.Append(Utilities.AddSpaceBeforeAString(WelmeTia.Utilities.StringTools.DoubleToString(InstrumentConcentration, 3, "N/A", null), 10));
                            else SBuilder.Append("".PadLeft(10));
                        else if (IsCartridgeB)
                            SBuilder.Append(Utilities.AddSpaceBeforeAString(WelmeTia.Utilities.StringTools.DoubleToString(InstrumentConcentration, 3, "N/A", null), 10));
                        else SBuilder.Append("".PadLeft(10));
            return SBuilder.ToString();
        }

        /// <summary>
        /// Makes a text row that contains only the formatted mark time and no measurement values.
        /// </summary>
        public static string GenerateAnEmptyTextRow(System.DateTime dtMark)
        {
            return WelmeTia.Utilities.SystemTools.LogTime(dtMark);
        }

        public override string GenerateOriginalTextOutputLine() => TransmissionLine;
        #endregion

        #region Excel Data Export Area...

        /// <summary>
        /// Splits the comma-separated base header from Constants, dropping empty entries, then
        /// appends one caption per selected event flag and cartridge. This loop has no index limit,
        /// so the selection lists must not be longer than the caption arrays in
        /// DefinitionsAndTypes.
        /// </summary>
        public virtual DocumentFormat.OpenXml.Spreadsheet.Row GenerateExcelMeasurementRowOfHeader(System.Collections.Generic.IList<bool> eventStatusFilter = null, System.Collections.Generic.IList<bool> cartridgeSelection = null)
        {
            // Mag picks the Mag header; any other selection falls back to the Area header.
            System.Collections.Generic.List<string> HeaderColumns = new System.Collections.Generic.List<string>((MagnitudeHeaderSelection == DefinitionsAndTypes.MagnitudeHeader.Mag ? Constants.MeasurementExcelFileHeader_Mag :
                                                                                                                  Constants.MeasurementExcelFileHeader_Area).Split(new char[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries));

            if (eventStatusFilter != null)
                for (int i = 0; i < eventStatusFilter.Count; i++)
                    if (eventStatusFilter[i])
                        HeaderColumns.Add(DefinitionsAndTypes.EventStatusExcelHeader[i]);

            if (cartridgeSelection != null)
                for (int i = 0; i < cartridgeSelection.Count; i++)
                    if (cartridgeSelection[i])
                        HeaderColumns.Add(DefinitionsAndTypes.CartridgeSelectionExcelHeader[i]);

            return OfficeTools.GenerateRowOfHeader(HeaderColumns);
        }

        /// <summary>
        /// Writes 13 fixed cells at positions 0 to 12 in the order of the base header. Text fields
        /// become String cells, and numbers become Number cells formatted with a period decimal
        /// separator so the spreadsheet reads them as numbers whatever the local culture.
        /// </summary>
        public virtual DocumentFormat.OpenXml.Spreadsheet.Row GenerateExcelRowOfLine(System.Collections.Generic.IList<bool> eventStatusFilter = null, System.Collections.Generic.IList<bool> cartridgeSelection = null)
        {
            DocumentFormat.OpenXml.Spreadsheet.Row row = new DocumentFormat.OpenXml.Spreadsheet.Row();
            // The ticks are turned into a DateTime and written as text in the current culture's
            // format, not as a spreadsheet date number.
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(new System.DateTime(InstrumentTime).ToString()), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, 0);

            // Unlike the database insert, this uses the full friendly activity name.
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentAllActivity), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, 1);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentCartridge), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, 2);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentZeroSubtraction.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 3);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentDesorbtionFlag), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, 4);

            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentEventFlag.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 5);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentABCycle.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 6);

            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentSampleVolume.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 7);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentBaselineVoltage.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 8);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentBaselineStdDev.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 9);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentPeakMaxVoltage.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 10);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentPeakArea.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 11);
            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentConcentration.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, 12);

            // Extra cells start right after the 13 fixed cells. position moves only for selected
            // flags, so the extra cells stay in the same order as the captions added by the header
            // method.
            int position = 13;
            if (eventStatusFilter != null)
                for (int i = 0; i < eventStatusFilter.Count && i <= 7; i++)
                    if (eventStatusFilter[i])
                    {
                        // Only the column matching the record's event flag gets the concentration;
                        // the other selected columns get empty String cells so the columns stay
                        // aligned.
                        if (i == InstrumentEventFlag)
                            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentConcentration.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, position);
                        else
                            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(""), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, position);
                        position++;
                    }

            if (cartridgeSelection != null)
                for (int i = 0; i < cartridgeSelection.Count && i <= 1; i++)
                    if (cartridgeSelection[i])
                    {
                        // As in the text line, index 0 is filled for cartridge A and index 1 for
                        // any other cartridge.
                        if (i == 0)
                            if (IsCartridgeA)
                                row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentConcentration.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, position);
                            else row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(""), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, position);
                        else if (IsCartridgeB)
                            row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(InstrumentConcentration.ToString(WelmeTia.Utilities.StringTools.GetPeriodDecimalSeparatorCulture())), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number) }, position);
                        else row.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(""), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, position);
                        position++;
                    }
            return row;
        }

        /// <summary>
        /// Row with a single String cell holding the given time in the current culture's format and
        /// no measurement cells.
        /// </summary>
        public static DocumentFormat.OpenXml.Spreadsheet.Row GenerateAnEmptyExcelRowOfLine(System.DateTime dt)
        {
            DocumentFormat.OpenXml.Spreadsheet.Row rowOut = new DocumentFormat.OpenXml.Spreadsheet.Row();

            rowOut.InsertAt(new DocumentFormat.OpenXml.Spreadsheet.Cell() { CellValue = new DocumentFormat.OpenXml.Spreadsheet.CellValue(dt.ToString()), DataType = new DocumentFormat.OpenXml.EnumValue<DocumentFormat.OpenXml.Spreadsheet.CellValues>(DocumentFormat.OpenXml.Spreadsheet.CellValues.String) }, 0);
            return rowOut;
        }

        /// <summary>
        /// Starts from the base width list and adds one extra-column width per selected flag. The
        /// result must use the same selection lists as the header and data rows so that the widths
        /// match the columns.
        /// </summary>
        public virtual DocumentFormat.OpenXml.Spreadsheet.Columns GenerateExcelColumnsFormat(System.Collections.Generic.IList<bool> eventFlagsSelection, System.Collections.Generic.IList<bool> cartridgeSelection)
        {
            System.Collections.Generic.List<double> ColumnsWidth = new System.Collections.Generic.List<double>();
            ColumnsWidth.AddRange(Constants.Excel_DataExport_Measurement_Columns_Width);

            if (eventFlagsSelection != null)
                for (int i = 0; i < eventFlagsSelection.Count; i++)
                    if (eventFlagsSelection[i])
                        ColumnsWidth.Add(Constants.Excel_DataExport_Measurement_Extra_Column_Width);

            if (cartridgeSelection != null)
                for (int i = 0; i < cartridgeSelection.Count; i++)
                    if (cartridgeSelection[i])
                        ColumnsWidth.Add(Constants.Excel_DataExport_Measurement_Extra_Column_Width);

            return OfficeTools.GenerateColumnsFormat(ColumnsWidth);
        }
        #endregion Excel Output Area...

        /// <summary>
        /// True when the friendly activity is none of Span, Zero, Cleaning, Breakthrough, Recovery
        /// or Sample Plus Spike, so empty or unknown activities count as measurements.
        /// </summary>
        public virtual bool IsMeasurementData => (!IsCalibrationReading) && (!IsCleaning) && (!IsNatureGasQC);

        /// <summary>
        /// At present this uses the same test as IsCalibrationReading: span or zero.
        /// </summary>
        public virtual bool IsCalibrationReadingForEvaluation => IsSpan || IsZero;

        public virtual bool IsCalibrationReading => IsSpan || IsZero;

        public virtual bool IsNatureGasQC => IsBreakthrough || IsRecovery || IsSamplePlusSpike;

        /// <summary>
        /// InstrumentCartridge must be set before this is read, because Trim is called on it.
        /// </summary>
        public virtual bool IsCartridgeA => InstrumentCartridge.Trim() == CartridgeAName;

        /// <summary>
        /// Any cartridge text other than A counts as B, including an empty string.
        /// </summary>
        public virtual bool IsCartridgeB => !IsCartridgeA;

        /// <summary>
        /// All the activity checks compare the friendly name from InstrumentAllActivity without
        /// regard to case, not the raw stored code.
        /// </summary>
        public virtual bool IsCleaning => string.Compare(InstrumentAllActivity, "Cleaning", true) == 0;

        public virtual bool IsSpan => string.Compare(InstrumentAllActivity, "Span", true) == 0;

        public virtual bool IsZero => string.Compare(InstrumentAllActivity, "Zero", true) == 0;

        public virtual bool IsBreakthrough => string.Compare(InstrumentAllActivity, "Breakthrough", true) == 0;

        public virtual bool IsRecovery => string.Compare(InstrumentAllActivity, "Recovery", true) == 0;

        /// <summary>
        /// The whole three-word friendly name must match, spaces included.
        /// </summary>
        public virtual bool IsSamplePlusSpike => string.Compare(InstrumentAllActivity, "Sample Plus Spike", true) == 0;
        /// <summary>
        /// These combine the activity with the cartridge, so a span on any non-A cartridge counts
        /// as IsSpanB.
        /// </summary>
        public virtual bool IsSpanA => IsSpan && IsCartridgeA;
        public virtual bool IsSpanB => IsSpan && IsCartridgeB;

        /// <summary>
        /// Zero readings are split by cartridge in the same way as span readings: A when the
        /// trimmed cartridge text is A, B for any other value.
        /// </summary>
        public virtual bool IsZeroA => IsZero && IsCartridgeA;

        public virtual bool IsZeroB => IsZero && IsCartridgeB;
    }

}
