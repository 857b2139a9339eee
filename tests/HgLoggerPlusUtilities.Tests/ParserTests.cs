/*
 * Checks the parsing rules the imports and exports rely on. These cover ReadingsParser's static
 * checks of single analyser lines and data-com plugin sensor lines, and FileParser's recognition
 * of whole files and its timing of lines without a usable stamp. They also cover RecordRawDump's
 * reading of a raw dump block. The samples come from TestDb's Line and Ticks helpers, and "c" is
 * passed as the device name to each parser.
 */
using System.IO;
using Xunit;

namespace HgLoggerPlusUtilities.Tests
{
    /// <summary>
    /// The rules the imports and exports rest on: which line is what, and when it was sent.
    /// </summary>
    public class ParserTests
    {
        [Fact]
        public void ClassifiesAnalyserLines()
        {
            // Returns the line type together with a measurement and its raw reading, both built
            // from the same line.
            Assert.True(ReadingsParser.CheckTransmissionLine(TestDb.Line("12:10:00", "CONT", "A", 14.733, 1.482), "c", out RecordMeasurement measurement, out RecordReading reading, out var type));
            Assert.Equal(DefinitionsAndTypes.RecordFileType.TransmissionLine, type);
            // CONT is expected to read back as "Continuous", and the fixed fields of TestDb.Line
            // give cycle 300 and volume 7.5.
            Assert.Equal((TestDb.Ticks("12:10:00"), "Continuous", "A", "OK", 300, 7.5, 14.733, 1.482), (measurement.InstrumentTime, measurement.InstrumentAllActivity, measurement.InstrumentCartridge, measurement.InstrumentDesorbtionFlag, measurement.InstrumentABCycle, measurement.InstrumentSampleVolume, measurement.InstrumentPeakArea, measurement.InstrumentConcentration));
            // A shared ID ties the stored reading to its measurement.
            Assert.Equal(reading.ID, measurement.ID);

            // With the serial number the line is 85 characters and its fields are wider.
            Assert.True(ReadingsParser.CheckTransmissionLine("24-06-01 12:15:00 CONT B OK  0   300     7.500 0.016  0.0008 0.405     1234.5   1.461", "c", out measurement, out _, out _));
            Assert.Equal((1234.5, 1.461), (measurement.InstrumentPeakArea, measurement.InstrumentConcentration));

            // The header line is accepted, yet it yields no measurement, an Uncertain type and a
            // reading time of zero.
            Assert.True(ReadingsParser.CheckTransmissionLine(Constants.MeasurementTextFileHeader_Area_85_Bytes, "c", out measurement, out reading, out type));
            Assert.Equal((null, DefinitionsAndTypes.RecordFileType.Uncertain, 0L), (measurement, type, reading.InstrumentRxTimeLocal));
            // A blank line is rejected.
            Assert.False(ReadingsParser.CheckTransmissionLine(" ", "c", out _, out _, out _));
        }

        [Fact]
        public void ReadsMergeLinesOfTheDataComPlugin()
        {
            // Most sensors arrive as three values, mapped first to Sp1, second to the value itself
            // and third to Sp2. For example, 150.0,149.5,151.0 gives DenuderSp1 150.0, Denuder
            // 149.5 and DenuderSp2 151.0.
            Assert.True(ReadingsParser.CheckDataComPluginSensorMergeOutput("@1130,2024-06-01 12:11:00,S1,150.0,149.5,151.0,1,2,3,4,5,6,7,8,9,1.20,50.0,49.8,50.2,800,799.1,801,40,39.9,40.1,*", "c", out RecordSensor sensor, out var type));
            Assert.Equal(DefinitionsAndTypes.RecordFileType.Sensors, type);
            Assert.Equal((TestDb.Ticks("12:11:00"), 149.5, 150.0, 151.0, 1.2, 49.8, 39.9, 40.1), (sensor.ComputerRxTimeLocal, sensor.Denuder, sensor.DenuderSp1, sensor.DenuderSp2, sensor.SampleFlow, sensor.Particulate, sensor.Case1135, sensor.Case1135Sp2));
            // A 1135 line carrying only 13 values is rejected.
            Assert.False(ReadingsParser.CheckDataComPluginSensorMergeOutput("@1135,2024-06-01 12:11:00,S1,1,2,3,4,5,6,7,8,9,10,11,12,13", "c", out _, out _));
        }

        [Fact]
        public void SortsFilesAndTimesTheirLinesAsTheLoggerDoes()
        {
            var db = new TestDb();
            // One parser is reused for all three files, so CurrentFileType is checked right after
            // each Parse.
            var parser = new FileParser("c");

            Assert.True(parser.Parse(db.AnalyserFile));
            Assert.Equal((DefinitionsAndTypes.RecordFileType.TransmissionLine, "2537X-0042"), (parser.CurrentFileType, parser.SerialNumber));
            long TimeOf(string line) => parser.Records.OfType<RecordReading>().Single(r => r.TransmissionLine.StartsWith(line)).InstrumentRxTimeLocal;
            // A line before the first zero time goes 2 ms before it, a line without a stamp 2 ms after the last.
            Assert.Equal(TestDb.Ticks("11:51:59.998"), TimeOf("Start"));
            Assert.Equal(TestDb.Ticks("12:15:00.002"), TimeOf("BlCorr"));

            Assert.True(parser.Parse(db.SensorFile));
            Assert.Equal(DefinitionsAndTypes.RecordFileType.Sensors, parser.CurrentFileType);

            string junk = Path.Combine(db.Folder, "junk.txt");
            File.WriteAllText(junk, "no stamp here\r\n");
            // A file with no stamped line fails and is typed WrongFormat.
            Assert.False(parser.Parse(junk));
            Assert.Equal(DefinitionsAndTypes.RecordFileType.WrongFormat, parser.CurrentFileType);
        }

        [Fact]
        public void ReadsARawDumpWhoseMarkerCarriesText()
        {
            var dump = new RecordRawDump("c", false, DefinitionsAndTypes.AnalyserModel.Analyser2537ABS, DefinitionsAndTypes.MagnitudeHeader.Area);

            // The marker line carries a stamp after "RAWDUMP:", and the block ends at "RAW END:",
            // followed by the measurement line.
            Assert.True(dump.ParseRawDumpReadings(new[] { "RAWDUMP: 24-06-01 12:10:00", "1000 2000", "3000 -9999", Constants.RawDumpPeakTableHeader, "   1   0.017  120   0.412  150   0.018  180    30    14.733", "RAW END:", TestDb.Line("12:10:00", "CONT", "A", 14.733, 1.482) }));
            // Only two peak points are expected from the dump's values.
            Assert.Equal(new[] { 0.001, 0.002 }, dump.PeakDataPoints);

            var headerless = new RecordRawDump("c", false, DefinitionsAndTypes.AnalyserModel.Analyser2537ABS, DefinitionsAndTypes.MagnitudeHeader.Area);
            // Without the peak table header, the dump still parses and still generates rows.
            Assert.True(headerless.ParseRawDumpReadings(new[] { "RAWDUMP: 24-06-01 12:10:00", "1000 2000", "3000 -9999", "RAW END:", TestDb.Line("12:10:00", "CONT", "A", 14.733, 1.482) }));
            Assert.NotEmpty(headerless.GenerateRows());
        }
    }
}
