using System;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;

namespace HgLoggerPlusUtilities
{
    public class RecordReading : RecordAbstract
    {
        public RecordReading(string connectionName, bool needsDuplicationCheck)
            : base(connectionName, needsDuplicationCheck)
        {
            // no nothing
        }

        /// <summary>
        ///     Instrument's serial number
        /// </summary>
        public string SerialNumber { get; set; }

        /// <summary>
        ///     Instrument's clock's UNIX timestamp of the data reception
        /// </summary>
        public long InstrumentRxTimeLocal { get; set; }

        /// <summary>
        ///     Computer's clock's UNIX timestamp of the data reception
        /// </summary>
        public long ComputerRxTimeLocal => InstrumentRxTimeLocal; // We don't actually query computer's system clock for multiple reasons. We don't want to expose ourselves to time adjustment risks, unless the user is having the computer's clock synchronized with an external reference clock. At your own risk. The data end up going into the database which will show the timestamp in local timezone. No need to double check the Timezone. The same epoch applies to all timezones.

        /// <summary>
        ///     The line that came from the UART link
        /// </summary>
        public string TransmissionLine { get; set; }

        #region SQLite related methods

        /// <summary>
        ///     Generate SQL statement for inserting this record
        /// </summary>
        /// <returns>SQL statement</returns>
        public override string GenerateInsertSQL()
        {
            var stringBuilder = new StringBuilder();

            stringBuilder.Append("INSERT INTO Readings (ID, Name, InstrumentRxTimeLocal, ComputerRxTimeLocal, TransmissionLine) VALUES ");
            stringBuilder.Append($"('{ID:N}', ");

            // Name
            stringBuilder.Append("'");
            // Text values sit inside single-quoted SQL literals, so they go through
            // SQLSingleQuotationFilter. The numeric timestamps are appended without quotes.
            stringBuilder.Append(Utilities.SQLSingleQuotationFilter(ConnectionName));
            stringBuilder.Append("', ");

            stringBuilder.Append(InstrumentRxTimeLocal);
            stringBuilder.Append(", ");
            // ComputerRxTimeLocal returns InstrumentRxTimeLocal, so both columns always receive
            // the same value.
            stringBuilder.Append(ComputerRxTimeLocal);
            stringBuilder.Append(", ");
            stringBuilder.Append("'");
            stringBuilder.Append(Utilities.SQLSingleQuotationFilter(TransmissionLine));
            stringBuilder.Append("')");

            return stringBuilder.ToString();
        }

        /// <summary>
        ///     Generates duplication filtering SQL statement
        /// </summary>
        /// <returns>SQL statement</returns>
        public override string GenerateDuplicationCheckSQL()
        {
            // A reading counts as a duplicate when any row shares both the instrument timestamp
            // and the connection name. The line text is not compared, so a second line from the
            // same connection in the same second is treated as a duplicate.
            return
                $"SELECT InstrumentRxTimeLocal FROM Readings WHERE InstrumentRxTimeLocal = {InstrumentRxTimeLocal} AND Name = '{Utilities.SQLSingleQuotationFilter(ConnectionName)}' LIMIT 1";
        }

        /// <summary>
        ///     Generates join check SQL statement string
        /// </summary>
        /// <returns>SQL statement string</returns>
        public override string GenerateJoinRelationCheckSQL()
        {
            // An empty string means no join relation check applies to this record.
            return ""; // Not joining with other tables
        }

        #endregion


        #region Excel file row generation-related methods

        /// <summary>
        ///     Constructing file header 
        /// </summary>
        /// <returns>The file header</returns>
        public override string GenerateOriginalTextOutputHeader()
        {
            // Plain-text export has no header line, so the output holds only the received lines.
            return "";
        }

        /// <summary>
        ///     Generate the original text output line of this layer's data
        /// </summary>
        /// <returns></returns>
        public override string GenerateOriginalTextOutputLine()
        {
            // The line is returned exactly as received, so the text export reproduces the serial
            // stream line by line.
            return TransmissionLine;
        }

        /// <summary>
        ///     Generate the Excel row element of this layer's data
        /// </summary>
        /// <returns></returns>
        public virtual Row GenerateExcelRow()
        {
            var row = new Row(); // Row zero-based
            var cell1 = new Cell
            {
                CellValue = new CellValue(GenerateOriginalTextOutputLine() ),
                DataType = new EnumValue<CellValues>(CellValues.String)
            }; // A Column
            // The row holds a single string cell at index 0, which is column A.
            row.InsertAt(cell1, 0);
            return row;
        }

        /// <summary>
        ///     Generate the Excel column format elements of this layer's data
        /// </summary>
        /// <returns></returns>
        public virtual Columns GenerateExcelColumnsFormat()
        {
            return OfficeTools.GenerateColumnsFormat(Constants.Excel_DataExport_Miscellaneous_Columns_Width);
        }

        #endregion
    }
}
