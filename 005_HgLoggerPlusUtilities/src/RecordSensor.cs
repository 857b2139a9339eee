using System;
using System.Data.SQLite;
using System.Text;
using DocumentFormat.OpenXml.Spreadsheet;
using WelmeTia.Utilities;

namespace HgLoggerPlusUtilities
{
    /// <summary>
    /// One reading of the 1130/1135 sensors: a row of the Sensors table and a line of the sensor
    /// file "Time,22 values".
    /// </summary>
    public class RecordSensor : RecordAbstract
    {
        /// <summary>
        ///     An output record is read from the database; any other is checked for duplicates and
        ///     joined to its measurement before it is inserted.
        /// </summary>
        public RecordSensor(string connectionName, bool isOutputRecord)
            : base(connectionName, !isOutputRecord)
        {
            NeedsJoinRelationCheck = !isOutputRecord;
        }

        /// <summary>
        ///     Computer's clock's ticks of the reading
        /// </summary>
        public long ComputerRxTimeLocal { get; set; }

        public DateTime RecordingDateTime
        {
            get => new DateTime(ComputerRxTimeLocal);
            set => ComputerRxTimeLocal = value.Ticks;
        }

        /// <summary>
        ///     ID of the measurement that was current when the reading was taken
        /// </summary>
        public Guid IDMeasurement { get; set; }

        public double Denuder { get; set; } = double.NaN;
        public double DenuderSp1 { get; set; } = double.NaN;
        public double DenuderSp2 { get; set; } = double.NaN;
        public double SampleLine { get; set; } = double.NaN;
        public double SampleLineSp1 { get; set; } = double.NaN;
        public double SampleLineSp2 { get; set; } = double.NaN;
        public double ExternalHeater { get; set; } = double.NaN;
        public double ExternalHeaterSp1 { get; set; } = double.NaN;
        public double ExternalHeaterSp2 { get; set; } = double.NaN;
        public double Case1130 { get; set; } = double.NaN;
        public double Case1130Sp1 { get; set; } = double.NaN;
        public double Case1130Sp2 { get; set; } = double.NaN;
        public double SampleFlow { get; set; } = double.NaN;
        public double Particulate { get; set; } = double.NaN;
        public double ParticulateSp1 { get; set; } = double.NaN;
        public double ParticulateSp2 { get; set; } = double.NaN;
        public double Pyrolizer { get; set; } = double.NaN;
        public double PyrolizerSp1 { get; set; } = double.NaN;
        public double PyrolizerSp2 { get; set; } = double.NaN;
        public double Case1135 { get; set; } = double.NaN;
        public double Case1135Sp1 { get; set; } = double.NaN;
        public double Case1135Sp2 { get; set; } = double.NaN;

        /// <summary>
        ///     The 22 values in the order of the Sensors table and of the file header
        /// </summary>
        private double[] Values => new[]
        {
            Denuder, DenuderSp1, DenuderSp2, SampleLine, SampleLineSp1, SampleLineSp2,
            ExternalHeater, ExternalHeaterSp1, ExternalHeaterSp2, Case1130, Case1130Sp1, Case1130Sp2,
            SampleFlow, Particulate, ParticulateSp1, ParticulateSp2, Pyrolizer, PyrolizerSp1, PyrolizerSp2,
            Case1135, Case1135Sp1, Case1135Sp2
        };

        #region SQLite related methods

        /// <summary>
        ///     The Sensors table's columns of the 22 values, in the order of <see cref="Values"/>
        /// </summary>
        private static readonly string[] ValueColumns =
        {
            "Denuder", "DenuderSp1", "DenuderSp2", "SampleLine", "SampleLineSp1", "SampleLineSp2",
            "ExternalHeater", "ExternalHeaterSp1", "ExternalHeaterSp2", "Case1130", "Case1130Sp1", "Case1130Sp2",
            "SampleFlow", "Particulate", "ParticulateSp1", "ParticulateSp2", "Pyrolizer", "PyrolizerSp1", "PyrolizerSp2",
            "Case1135", "Case1135Sp1", "Case1135Sp2"
        };

        public override string GenerateInsertSQL()
        {
            return $"INSERT INTO Sensors (ID, Name, ComputerRxTimeLocal, {string.Join(", ", ValueColumns)}, IDMeasurement) " +
                   $"VALUES (@ID, @Name, @Time, @{string.Join(", @", ValueColumns)}, @IDMeasurement)";
        }

        /// <summary>
        ///     The Sensors table keeps one row per connection name and time.
        /// </summary>
        public override string GenerateDuplicationCheckSQL()
        {
            return "SELECT ComputerRxTimeLocal FROM Sensors WHERE ComputerRxTimeLocal = @Time AND Name = @Name LIMIT 1";
        }

        /// <summary>
        ///     The latest measurement of the same connection at or before the reading
        /// </summary>
        public override string GenerateJoinRelationCheckSQL()
        {
            return "SELECT ID FROM Measurements WHERE Name = @Name AND InstrumentTime <= @Time ORDER BY InstrumentTime DESC LIMIT 1";
        }

        /// <summary>
        ///     The ID and measurement ID as 32 hex digits, a missing value or measurement as NULL
        /// </summary>
        public override void SetSQLParameters(SQLiteParameterCollection parameters)
        {
            base.SetSQLParameters(parameters);
            parameters.AddWithValue("@ID", ID.ToString("N"));
            parameters.AddWithValue("@Name", ConnectionName);
            parameters.AddWithValue("@Time", ComputerRxTimeLocal);
            double[] values = Values;
            for (int i = 0; i < values.Length; i++)
            {
                parameters.AddWithValue("@" + ValueColumns[i], double.IsNaN(values[i]) ? DBNull.Value : values[i]);
            }
            parameters.AddWithValue("@IDMeasurement", IDMeasurement == Guid.Empty ? DBNull.Value : IDMeasurement.ToString("N"));
        }

        #endregion

        #region Text and Excel output

        public override string GenerateOriginalTextOutputHeader()
        {
            return Constants.SensorsTextFileHeader;
        }

        /// <summary>
        ///     "yyyy-MM-dd HH:mm:ss" and the values with two decimals, as the logger writes its
        ///     sensor file
        /// </summary>
        public override string GenerateOriginalTextOutputLine()
        {
            var stringBuilder = new StringBuilder(RecordingDateTime.ToString(Constants.SensorsLineDateFormat));
            foreach (double value in Values)
            {
                stringBuilder.Append(',');
                stringBuilder.Append(value.ToString("F" + Constants.SensorTextDigits, StringTools.GetPeriodDecimalSeparatorCulture()));
            }
            return stringBuilder.ToString();
        }

        public virtual Columns GenerateExcelColumnsFormat()
        {
            return OfficeTools.GenerateColumnsFormat(Constants.Excel_DataExport_Sensor_Columns_Width);
        }

        public virtual Row GenerateExcelRowOfHeader()
        {
            return OfficeTools.GenerateRowOfHeader(Constants.SensorsExcelFileHeader.Split(','));
        }

        public virtual Row GenerateExcelRowOfLine()
        {
            var row = new Row();
            row.Append(new Cell
            {
                CellValue = new CellValue(RecordingDateTime.ToString(Constants.SensorsLineDateFormat)),
                DataType = CellValues.String
            });
            foreach (double value in Values)
            {
                row.Append(OfficeTools.GetASensorCellOfDoubleNumber(value));
            }
            return row;
        }

        #endregion
    }
}
