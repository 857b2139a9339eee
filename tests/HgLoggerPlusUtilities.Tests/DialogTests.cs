/*
 * Drives the maintenance, export and evaluation dialogs, each against a fresh TestDb, by clicking
 * their buttons or by invoking their private job methods through reflection. It then checks the
 * rows and files those jobs leave behind. The jobs finish asynchronously, so every check first
 * goes through TestDb.Wait, which pumps the form's messages until a condition holds. That
 * condition is a change report caught by RowsChanged, IsATaskRunning turning false, a failure line
 * in the log, or a returned task completing. Click waits for a button to be enabled again, so
 * consecutive clicks on one form run their jobs one after another.
 */
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using HgLoggerPlusUtilities.Forms;
using Xunit;

namespace HgLoggerPlusUtilities.Tests
{
    /// <summary>
    /// The dialogs' jobs on the program's databases; they run under Xvfb.
    /// </summary>
    public class DialogTests
    {
        /// <summary>
        /// Binds a new maintenance dialog to the test device and to both connection strings of db;
        /// the caller owns the form and disposes it.
        /// </summary>
        private static FormDatabaseMaintenance Maintenance(TestDb db)
        {
            var form = new FormDatabaseMaintenance();
            form.InitShow(TestDb.Device, db.Data, db.Config);
            return form;
        }

        /// <summary>
        ///     Runs a job of the dialog and returns the rows it reports changed.
        /// </summary>
        private static int RowsChanged(FormDatabaseMaintenance form, Action job)
        {
            // Null rather than zero, so the wait can tell "no report yet" from a report of zero
            // rows, which a repeated import gives.
            int? rows = null;
            EventArgsDataRowsHaveBeenChanged.OnDataRowsHaveBeenChangedDelegate handler = (s, e) => rows = e.RowsHaveBeenChanged;
            // Subscribed before the job starts, so a report raised during the job or right after
            // it is not missed.
            form.OnDataRowsHaveBeenChanged += handler;
            job();
            // Fails the test after 30 seconds if the dialog never reports.
            TestDb.Wait(() => rows != null);
            // Detached so that later jobs on the same form do not also write into this call's
            // rows.
            form.OnDataRowsHaveBeenChanged -= handler;
            // Positive for rows added by an import and negative for rows removed by a purge, as
            // the tests below expect.
            return rows.Value;
        }

        /// <summary>
        ///     Clicks once the buttons are back from the last job.
        /// </summary>
        private static void Click(Form form, string name)
        {
            // Searches nested containers too, and throws if no control has that name.
            var button = (Button)form.Controls.Find(name, true)[0];
            // PerformClick does nothing while a button is disabled, so clicking before the
            // previous job re-enables it would silently skip the job.
            TestDb.Wait(() => button.Enabled);
            button.PerformClick();
        }

        [Fact]
        public void ImportsAnalyserAndSensorFilesOnceWithSensorsJoinedToTheirMeasurement()
        {
            var db = new TestDb();
            using var form = Maintenance(db);
            MethodInfo processDataFiles = typeof(FormDatabaseMaintenance).GetMethod("ProcessDataFiles", BindingFlags.NonPublic | BindingFlags.Instance);
            // When invoked, this array is wrapped in an object array so that it reaches
            // ProcessDataFiles as its single argument instead of being spread into two arguments.
            string[] files = { db.AnalyserFile, db.SensorFile };

            // The 8 lines of the analyser file become readings, and 5 of them (one zero, one span,
            // three continuous) also become measurements. The 2 sensor rows become sensors, giving
            // 15 in all; importing the same files again must add none.
            Assert.Equal(8 + 5 + 2, RowsChanged(form, () => processDataFiles.Invoke(form, new object[] { files })));
            Assert.Equal(0, RowsChanged(form, () => processDataFiles.Invoke(form, new object[] { files })));

            Assert.Equal(8, db.Count("Readings"));
            Assert.Equal(5, db.Count("Measurements"));
            Assert.Equal(2, db.Count("Sensors"));
            // The sensor row received at 12:11 is expected to point at the 12:10 measurement, the
            // last one before it in the sample.
            Assert.Equal(TestDb.Execute(db.Data, "SELECT ID FROM Measurements WHERE InstrumentTime = @p0", TestDb.Ticks("12:10:00")),
                TestDb.Execute(db.Data, "SELECT IDMeasurement FROM Sensors WHERE ComputerRxTimeLocal = @p0", TestDb.Ticks("12:11:00")));
            // The test expects the UTC receive time of that measurement to hold the same ticks as
            // its instrument time.
            Assert.Equal(TestDb.Ticks("12:10:00"), TestDb.Execute(db.Data, "SELECT InstrumentRxTimeUTC FROM Measurements WHERE InstrumentTime = @p0", TestDb.Ticks("12:10:00")));
        }

        [Fact]
        public void AnImportOrPurgeOnADatabaseThatCannotBeOpenedEndsAndReportsTheFailure()
        {
            var db = new TestDb();
            using var form = new FormDatabaseMaintenance();
            // The "missing" subfolder is never created, so neither job can open the readings
            // database.
            form.InitShow(TestDb.Device, $"Data Source={Path.Combine(db.Folder, "missing", "HgLoggerPlus.readings")}", db.Config);
            var log = form.Controls.Find("textBoxTransactionLog", true)[0];

            typeof(FormDatabaseMaintenance).GetMethod("ProcessDataFiles", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { new[] { db.AnalyserFile } });
            // Failures accumulate in the log, hence one "Failed: " after the import and two after
            // the purge.
            TestDb.Wait(() => !form.IsATaskRunning && Regex.Matches(log.Text, "Failed: ").Count == 1);

            Click(form, "buttonPurgeUnreachableData");
            TestDb.Wait(() => !form.IsATaskRunning && Regex.Matches(log.Text, "Failed: ").Count == 2);
        }

        [Fact]
        public void PurgesTheDevicesRowsInThePickedRange()
        {
            var db = new TestDb();
            db.Import();
            // A reading of another device at 12:00, which the purges must leave in place.
            TestDb.Execute(db.Data, "INSERT INTO Readings (ID, Name, InstrumentRxTimeLocal, ComputerRxTimeLocal) VALUES (@p0, 'other', @p1, @p1)", Guid.NewGuid().ToString("N"), TestDb.Ticks("12:00:00"));
            // The computer's clock runs an hour ahead of the analyser's.
            TestDb.Execute(db.Data, "UPDATE Readings SET ComputerRxTimeLocal = ComputerRxTimeLocal + @p0 WHERE Name = @p1", TimeSpan.TicksPerHour, TestDb.Device);
            using var form = Maintenance(db);

            // Confirms every question and keeps the range the picker offers.
            var pickedBegins = new List<DateTime>();
            // A Windows Forms timer ticks on the UI thread even while a modal dialog runs its own
            // message loop, so it can answer each question that a purge asks.
            using var answer = new System.Windows.Forms.Timer { Interval = 50 };
            answer.Tick += (s, e) =>
            {
                // Copied to an array first, because setting DialogResult closes the dialog and
                // changes Application.OpenForms during the loop.
                foreach (Form dialog in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToArray())
                {
                    if (dialog is FormDateTimePicker)
                    {
                        pickedBegins.Add(((DateTimePicker)dialog.Controls.Find("dateTimePickerBegin", true)[0]).Value);
                    }
                    // The range picker is accepted with OK, and every other modal question with
                    // Yes.
                    dialog.DialogResult = dialog is FormDateTimePicker ? DialogResult.OK : DialogResult.Yes;
                }
            };
            answer.Start();

            // Each purge reports the rows it removed as a negative count: all 8 readings, then 5
            // measurements, then 2 sensor rows of the device.
            Assert.Equal(-8, RowsChanged(form, () => Click(form, "buttonPurgeTransmissionLine")));
            Assert.Equal(-5, RowsChanged(form, () => Click(form, "buttonPurgeMeasurements")));
            Assert.Equal(-2, RowsChanged(form, () => Click(form, "buttonPurgeSensorsData")));

            Assert.Equal(1, db.Count("Readings", "other"));
            // At least one picker is expected to open one second before 12:00:00, the time of the
            // first measurement line in the sample file.
            Assert.Contains(new DateTime(TestDb.Ticks("12:00:00")).AddSeconds(-1), pickedBegins);
        }

        [Fact]
        public void PurgesRowsOfConnectionsThatNoLongerExist()
        {
            var db = new TestDb();
            db.Import();
            // Registering the device as a connection keeps its rows; the renamed sensor row and
            // the measurement without an instrument time are what the purge should drop.
            TestDb.Execute(db.Config, "INSERT INTO SerialConnections (Name) VALUES (@p0)", TestDb.Device);
            TestDb.Execute(db.Data, "UPDATE Sensors SET Name = 'removed' WHERE ComputerRxTimeLocal = @p0", TestDb.Ticks("12:11:00"));
            TestDb.Execute(db.Data, "UPDATE Measurements SET InstrumentTime = NULL WHERE InstrumentTime = @p0", TestDb.Ticks("12:30:00"));
            using var form = Maintenance(db);

            Click(form, "buttonPurgeUnreachableData");
            TestDb.Wait(() => !form.IsATaskRunning);

            // Expected: the renamed sensor row and the timeless measurement are gone, leaving 1
            // sensor row and 4 measurements, while all 8 readings stay.
            Assert.Equal(0, db.Count("Sensors", "removed"));
            Assert.Equal(1, db.Count("Sensors"));
            Assert.Equal(4, db.Count("Measurements"));
            Assert.Equal(8, db.Count("Readings"));
        }

        [Fact]
        public void ExportsADevicesRangeToTextFilesAndAWorkbook()
        {
            var db = new TestDb();
            db.Import();
            string folder = Directory.CreateDirectory(Path.Combine(db.Folder, "export")).FullName;
            using var form = new FormExportData();
            form.InitAndShow(db.Data, folder);
            ((RadioButton)form.Controls.Find("radioButtonMagnitudeHeaderMagnitude", true)[0]).Checked = true;

            // With the magnitude header picked, the .dat header shows a Mag column, and the
            // workbook's first two sheets title their twelfth column "Peak Magnitude".
            Click(form, "buttonExport");
            TestDb.Wait(() => !form.IsATaskRunning);

            // Single throws unless the export wrote exactly one file of each extension checked.
            string[] data = File.ReadAllLines(Directory.GetFiles(folder, "*.dat").Single());
            Assert.Contains("MaxV     Mag    ng/m3", data[0]);
            // After the header, the expected lines carry only the stamps 12:20 and 12:25, for
            // which the sample has no measurement, and then the 12:30 line.
            Assert.Equal(new[] { "2024-06-01 12:20", "2024-06-01 12:25" }, data.Skip(3).Take(2));
            Assert.StartsWith(TestDb.Line("12:30:00", "CONT", "A", 15.204, 1.530), data[5]);
            Assert.Equal(3, File.ReadAllLines(Directory.GetFiles(folder, "*.cal").Single()).Length);
            Assert.Contains("BlCorr                             0.012", File.ReadAllLines(Directory.GetFiles(folder, "*.msc").Single()));
            // The sensor export starts with the sensor header, then the 12:11 row with its 22
            // values as the sample file holds them.
            Assert.Equal(new[] { Constants.SensorsTextFileHeader, "2024-06-01 12:11:00," + string.Join(",", Enumerable.Repeat("50.00", 22)) }, File.ReadAllLines(Directory.GetFiles(folder, "*.sensor").Single()).Take(2));

            using var workbook = SpreadsheetDocument.Open(Directory.GetFiles(folder, "*.xlsx").Single(), false);
            Assert.Equal(new[] { "Data", "Calibration", "Miscellanenous", "Sensors" }, workbook.WorkbookPart.Workbook.Sheets.Elements<Sheet>().Select(s => s.Name.Value));
            // Only the first two sheets are checked for the header; ElementAt(11) is the twelfth
            // cell of the first row.
            foreach (Sheet sheet in workbook.WorkbookPart.Workbook.Sheets.Elements<Sheet>().Take(2))
            {
                Row header = ((WorksheetPart)workbook.WorkbookPart.GetPartById(sheet.Id)).Worksheet.Descendants<Row>().First();
                Assert.Equal("Peak Magnitude", header.Elements<Cell>().ElementAt(11).CellValue.Text);
            }
        }

        /// <summary>
        ///     Runs the dialog's evaluation of the analyser file as its Evaluate button does.
        /// </summary>
        private static bool Evaluate(FormEvaluateAnalyser form, TestDb db)
        {
            // InitAndShow points the dialog at the scratch folder, where the TKOUT files are later
            // expected.
            form.InitAndShow(db.Folder);
            // ProcessFilesAsync is private and returns Task<bool>; it is given the analyser file,
            // the output folder and a token that never cancels.
            var evaluation = (Task<bool>)typeof(FormEvaluateAnalyser).GetMethod("ProcessFilesAsync", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(form, new object[] { new[] { db.AnalyserFile }, db.Folder, CancellationToken.None });
            // Pumping messages instead of blocking on Result lets any continuation posted to the
            // form's thread run; Result is read only once the task has completed.
            TestDb.Wait(() => evaluation.IsCompleted);
            return evaluation.Result;
        }

        [Fact]
        public void EvaluatesAnAnalyserIntoTkoutFiles()
        {
            var db = new TestDb();
            using var form = new FormEvaluateAnalyser();
            Assert.True(Evaluate(form, db));
            // The serial number comes from the CALIBRATION line of the sample file.
            Assert.Equal("2537X-0042", form.Controls.Find("textBoxAnalyserSerialNumber", true)[0].Text);
            // TKOUT.CAL is expected to hold exactly the zero and span lines, in file order.
            Assert.Equal(new[] { TestDb.Line("12:00:00", "ZERO", "A", 0.002, 0.0), TestDb.Line("12:05:00", "SPAN", "B", 20.1, 12.0) }, File.ReadAllLines(Path.Combine(db.Folder, "TKOUT.CAL")));
            string[] measurements = File.ReadAllLines(Path.Combine(db.Folder, "TKOUT.DAT"));
            // Past its first two lines, TKOUT.DAT is expected to hold the 12:20 and 12:25 stamps
            // and then the 12:30 line.
            Assert.Equal(new[] { "2024-06-01 12:20", "2024-06-01 12:25", TestDb.Line("12:30:00", "CONT", "A", 15.204, 1.530) }, measurements.Skip(2));
        }

        [Fact]
        public void CalibrationStatisticsKeepTheFractionsOfVolumesAndVoltages()
        {
            var parser = new FileParser(TestDb.Device);
            Assert.True(parser.Parse(new TestDb().AnalyserFile));
            var records = parser.Records.OfType<RecordMeasurement>().ToList();
            var evaluator = new AnaylserEvaluator(records.Where(r => r.IsMeasurementData).ToList(), records.Where(r => r.IsCalibrationReadingForEvaluation).ToList());

            // Every sample line carries 7.500, 0.017, 0.0008 and 0.412 in these fields, so each
            // minimum or maximum must come back with these fractions unrounded.
            Assert.Equal((7.5, 0.017, 0.0008, 0.412), (evaluator.CalibrationVolumeMinA, evaluator.CalibrationBaselineMaxA, evaluator.CalibrationBaselineDevMinB, evaluator.CalibrationPeakHeightMaxB));
        }

        /// <summary>
        ///     A file holding its lines twice (the stand-in sends its file again on each reconnect)
        ///     ends the evaluation with its failure in the log.
        /// </summary>
        [Fact]
        public void EvaluationOfATimeHeldTwiceEndsAndReportsTheFailure()
        {
            var db = new TestDb();
            // Appending the whole file to itself puts every time stamp in it twice.
            File.AppendAllLines(db.AnalyserFile, File.ReadAllLines(db.AnalyserFile));
            using var form = new FormEvaluateAnalyser();
            // The evaluation returns false, and the log names the failure.
            Assert.False(Evaluate(form, db));
            Assert.Contains("Failed to generate evaluation data", form.Controls.Find("textBoxTransactionLog", true)[0].Text);
        }
    }
}
