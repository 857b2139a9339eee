/*
 * Parses one raw dump block from a list of instrument text lines. It produces converted peak
 * voltages, a peak table header and line, and the measurement line that closes the block. It then
 * renders the record as plain text or as spreadsheet rows. ParseRawDumpReadings must run first,
 * because it fills the properties that GenerateOriginalTextOutputLine and GenerateRows read. Both
 * outputs handle properties left null when parsing never reached them. The analyser model given to
 * the constructor picks the count-to-volt scaling, and the magnitude header picks the column
 * caption in the text output.
 */
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Text;
using WelmeTia.Utilities;

namespace HgLoggerPlusUtilities
{
    public class RecordRawDump : RecordAbstract
    {

        /// <summary>
        /// Defaults to the construction time and is replaced only when the measurement line carries
        /// an instrument time inside DateTime's tick range.
        /// </summary>
        public DateTime RecordDateTime { get; set; } = DateTime.Now;

        private DefinitionsAndTypes.AnalyserModel _CurrentAnalyserModel;
        private DefinitionsAndTypes.MagnitudeHeader _CurrentMagnitudeHeader;

        public RecordRawDump(string connectionName, bool needsDuplicationCheck, DefinitionsAndTypes.AnalyserModel analyserModel, DefinitionsAndTypes.MagnitudeHeader magnitudeHeader) : base(connectionName, needsDuplicationCheck)
        {
            _CurrentAnalyserModel = analyserModel;
            _CurrentMagnitudeHeader = magnitudeHeader;
        }


        public string PeakTableHeader { get; set; }
        public string PeakTableLine { get; set; }

        public string MeasurementLine { get; set; }
        public RecordMeasurement MeasurementRecord { get; set; }

        public double[] PeakDataPoints { get; set; }

        public DefinitionsAndTypes.AnalyserModel CurrentAnalyserModel { get { return _CurrentAnalyserModel; } }
        public DefinitionsAndTypes.MagnitudeHeader CurrentMagnitudeHeader { get { return _CurrentMagnitudeHeader; } }


        /// <summary>
        /// Walks the lines in order, using the flags as a small state machine. The begin marker
        /// starts collecting counts, a line ending with the trimmed end flag stops collecting, and
        /// the header prefix arms capture of the next line as PeakTableLine. Returns true only when
        /// a transmission line follows the peak table. It returns false on null input or when no
        /// such line appears, and then the data properties keep their previous values.
        /// </summary>
        public bool ParseRawDumpReadings(IList<string> rawDumpReadings)
        {
            if (rawDumpReadings == null) return false;
            bool rawDumpRecordParsed = false;
            bool rawDumpFlag = false;
            bool rawDumpEndFlag = false;
            bool peakDataFlag = false;
            bool rawDumpLineEndFlag = false;
            List<double> peakDataTempList = new List<double>();

            for (int i = 0; i < rawDumpReadings.Count; i++)
            {
                // The marker checks run before the data branches, so marker lines are never read
                // as data, and a line that matches an earlier marker is not tested against later
                // ones.
                if (rawDumpReadings[i].StartsWith(Constants.RawDumpBeginFlag))
                {
                    rawDumpFlag = true;
                    continue;
                }
                else if (rawDumpReadings[i].EndsWith(Constants.RawDumpEndFlagTrim))
                {
                    rawDumpEndFlag = true;
                    continue;
                }
                else if (rawDumpReadings[i].StartsWith(Constants.RawDumpPeakTableHeadePrefix))
                {
                    peakDataFlag = true;
                    PeakTableHeader = rawDumpReadings[i];
                    continue;
                }
                else if (rawDumpReadings[i] == Constants.RawDumpEndFlag)
                {
                    rawDumpLineEndFlag = true;
                    continue;
                }

                // Inside the dump, every space-separated token that parses as an int becomes one
                // point and other tokens are skipped. For example, "12 x 34" yields two points.
                // The continue keeps dump lines away from the peak table and measurement branches.
                if (rawDumpFlag && !rawDumpEndFlag)
                {
                    string[] splitedString = rawDumpReadings[i].Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                    for(int j =0; j < splitedString.Length; j++)
                    {
                        if(int.TryParse(splitedString[j], out int rawPoint))
                        {
                            peakDataTempList.Add(RawDumpPointToVolt(rawPoint, CurrentAnalyserModel));
                        }
                    }
                    continue;
                }
                else if (peakDataFlag && !rawDumpLineEndFlag)
                {
                    if (rawDumpReadings[i] == Constants.RawDumpEndFlag)
                    {
                        PeakTableLine = null;
                    }
                    else
                    {
                        PeakTableLine = rawDumpReadings[i];
                    }
                    // Setting this flag after one line means only the first line after the header
                    // is taken as the peak table line; the following lines are tested as
                    // measurement lines.
                    rawDumpLineEndFlag = true;
                    continue;
                }
                else if (rawDumpLineEndFlag && ReadingsParser.CheckTransmissionLine(rawDumpReadings[i], ConnectionName, out RecordMeasurement recordMeasurement, out RecordReading recordReading, out DefinitionsAndTypes.RecordFileType recordFileType) && recordFileType == DefinitionsAndTypes.RecordFileType.TransmissionLine)
                {
                    /// 测量数据记录
                    MeasurementRecord = recordMeasurement;
                    MeasurementLine = rawDumpReadings[i];
                    // The collected points are published only here, so a dump without a matching
                    // transmission line never changes PeakDataPoints.
                    PeakDataPoints = peakDataTempList.ToArray();

                    // The DateTime constructor throws for ticks outside its range. The strict
                    // comparisons also leave a zero instrument time on the default value.
                    if (recordMeasurement.InstrumentTime > DateTime.MinValue.Ticks && recordMeasurement.InstrumentTime < DateTime.MaxValue.Ticks)
                    {
                        RecordDateTime = new DateTime(recordMeasurement.InstrumentTime);
                    }

                    rawDumpRecordParsed = true;
                    // Stops at the first measurement line, so any lines after it are ignored.
                    break;
                }
            }
            return rawDumpRecordParsed;
        }


        /// <summary>
        /// Runs once per integer token in the parse loop, which is why it carries the inlining
        /// hint.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        static double RawDumpPointToVolt(int rawInput, DefinitionsAndTypes.AnalyserModel analyserModel)
        {
            // 2537 X/Xi counts are scaled by 5 before conversion.
            if (analyserModel == DefinitionsAndTypes.AnalyserModel.Analyser2537X)
            {
                rawInput *= 5;
            }
            // The divisor is a double, so this divides in floating point. For example, 1234
            // becomes 0.001234 V, and on a 2537 X/Xi it becomes 0.00617 V.
            return rawInput / (1000 * 1000.00);
        }

        /// <summary>
        /// Writes the date, the points joined by spaces with a trailing space, the peak header, the
        /// peak line or the no-info text, a fixed column caption, the measurement line and a blank
        /// line. AppendLine with a null string writes only a newline, so a missing header still
        /// keeps the line layout.
        /// </summary>
        public override string GenerateOriginalTextOutputLine()
        {
            StringBuilder resultString = new StringBuilder();

            resultString.AppendLine(RecordDateTime.ToString());
            if (PeakDataPoints != null)
            {
                for(int i = 0; i < PeakDataPoints.Length; i++)
                {
                    resultString.Append(StringTools.DoubleToString(PeakDataPoints[i], Constants.ConvertedRawDumpTextDigits));
                    resultString.Append(" ");
                }
            }
            resultString.AppendLine();

            resultString.AppendLine(PeakTableHeader);
            resultString.AppendLine(PeakTableLine == null? Constants.NoPeakTableInfo : PeakTableLine);

            // The Area magnitude header puts an Area column where the Mag header has Mag.
            resultString.AppendLine(_CurrentMagnitudeHeader == DefinitionsAndTypes.MagnitudeHeader.Area ? "  Date     Time   Typ  C Stat  AdTim     Vol    Bl  BlDev  MaxV    Area    ng/m3" : "  Date     Time   Typ  C Stat  AdTim     Vol    Bl  BlDev  MaxV     Mag    ng/m3");
            // A missing measurement yields an empty line rather than dropping it, so every record
            // has the same number of lines.
            resultString.AppendLine(MeasurementLine == null? "" : MeasurementLine);
            resultString.AppendLine();

            return resultString.ToString();
        }

        /// <summary>
        /// Column widths come from one shared constant, so changing it affects every raw dump
        /// export.
        /// </summary>
        public virtual Columns GenerateExcelColumnsFormat()
        {
            return OfficeTools.GenerateColumnsFormat(Constants.Excel_DataExport_RawDump_Columns_Width);
        }

        /// <summary>
        /// Builds rows that match the text layout: date, points, header tokens and peak line
        /// tokens. The measurement header and line are added only when a measurement was parsed,
        /// and a blank row is always added last. Unlike the text output, the measurement caption
        /// here comes from MeasurementRecord and not from the magnitude header.
        /// </summary>
        public virtual IList<Row> GenerateRows()
        {
            List<Row> rows = new List<Row>();

            Row dateTimeRow = new Row();
            dateTimeRow.InsertAt<Cell>(
                        new Cell()
                        {
                            CellValue = new CellValue(RecordDateTime.ToString()),
                            DataType = CellValues.String
                        }, 0);
            rows.Add(dateTimeRow);

            #region PeakPoint Row
            Row peakIntegralRow = new Row();
            if (PeakDataPoints != null)
            {
                for (int i = 0; i < PeakDataPoints.Length; i++)
                {
                    // Points are formatted with a period decimal separator culture, so the Number
                    // cells hold the same text whatever the current culture is.
                    peakIntegralRow.InsertAt<Cell>(
                        new Cell()
                        {
                            CellValue = new CellValue(StringTools.DoubleToString(PeakDataPoints[i], Constants.ConvertedRawDumpTextDigits,"", StringTools.GetPeriodDecimalSeparatorCulture())),
                            DataType = CellValues.Number
                        }, i);
                }
            }
            rows.Add(peakIntegralRow);
            #endregion

            Row peakTableRow = new Row();
            // A null header splits into no tokens, but the empty row is still added so later rows
            // stay in place.
            string[] peakTableHeaderString = (PeakTableHeader ?? "").Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
            for(int i = 0; i < peakTableHeaderString.Length; i++)
            {
                peakTableRow.InsertAt<Cell>(
                        new Cell()
                        {
                            CellValue = new CellValue(peakTableHeaderString[i]),
                            DataType = CellValues.String
                        }, i);
            }
            rows.Add(peakTableRow);

            Row peakTableLineRow = new Row();
            // When no peak table line was captured, the row holds the same no-info text as the
            // text output.
            if (PeakTableLine == null)
            {
                peakTableLineRow.InsertAt<Cell>(
                    new Cell()
                    {
                        CellValue = new CellValue(Constants.NoPeakTableInfo),
                        DataType = CellValues.String
                    }, 0);
            }
            else
            {
                string[] peakTableLineArray = PeakTableLine.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                for (int i = 0; i < peakTableLineArray.Length; i++)
                {
                    // The first token is stored as text and every later token as a number.
                    peakTableLineRow.InsertAt<Cell>(
                        new Cell()
                        {
                            CellValue = new CellValue(peakTableLineArray[i]),
                            DataType = i == 0 ? CellValues.String : CellValues.Number
                        }, i);
                }
            }
            rows.Add(peakTableLineRow);

            // Both measurement rows are skipped together when parsing did not reach a transmission
            // line.
            if (MeasurementRecord != null)
            {
                rows.Add( MeasurementRecord.GenerateExcelMeasurementRowOfHeader());
                rows.Add(MeasurementRecord.GenerateExcelRowOfLine());
            }

            // The trailing blank row separates this record from the next one in the export.
            Row createEmptyRow = new Row();
            createEmptyRow.InsertAt<Cell>(
                        new Cell()
                        {
                            CellValue = new CellValue(""),
                            DataType = CellValues.String
                        }, 0);
            rows.Add(createEmptyRow);
            return rows;
        }
    }
}
