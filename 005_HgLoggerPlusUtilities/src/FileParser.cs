using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace HgLoggerPlusUtilities
{
    /// <summary>
    /// Reads a file of analyser transmission lines or a 1130/1135 sensor file into records to
    /// import. Analyser lines get their times as the live logger gives them.
    /// </summary>
    public class FileParser
    {
        private readonly string ConnectionName;

        public FileParser(string connectionName)
        {
            ConnectionName = connectionName;
        }

        public DefinitionsAndTypes.RecordFileType CurrentFileType { get; private set; } = DefinitionsAndTypes.RecordFileType.WrongFormat;

        public List<RecordAbstract> Records { get; } = new List<RecordAbstract>();

        /// <summary>
        ///     Taken from the CALIBRATION line, null without one
        /// </summary>
        public string SerialNumber { get; private set; }

        public Task<bool> ParseAsync(string path)
        {
            return Task.Run(() => Parse(path));
        }

        /// <summary>
        ///     False when the file cannot be read or holds no record of either kind.
        /// </summary>
        public bool Parse(string path)
        {
            Records.Clear();
            SerialNumber = null;
            CurrentFileType = DefinitionsAndTypes.RecordFileType.WrongFormat;

            string[] lines;
            try
            {
                lines = File.ReadAllLines(path);
            }
            catch (Exception)
            {
                return false;
            }

            int sensorLines = 0;
            DateTime previousAnalyserTime = DateTime.MinValue;
            var pendingLines = new Queue<string>();

            foreach (string line in lines)
            {
                RecordSensor sensor = ReadingsParser.ParseSensorsLine(line, ConnectionName);
                if (sensor != null)
                {
                    Records.Add(sensor);
                    sensorLines++;
                    continue;
                }
                if (string.IsNullOrWhiteSpace(line) || line == "- Test" || line.Trim() == Constants.SensorsTextFileHeader)
                {
                    continue;
                }
                if (line.StartsWith("@1130,"))
                {
                    if (ReadingsParser.CheckDataComPluginSensorMergeOutput(line, ConnectionName, out RecordSensor mergeSensor, out _))
                    {
                        Records.Add(mergeSensor);
                    }
                    continue;
                }

                // A start line's own stamp is ignored. A stamp marks the zero time when its
                // activity is one of these; lines before the first zero time are placed 2 ms
                // apart before it, lines after a stamp 2 ms apart after it.
                DateTime analyserTime = line.StartsWith(Constants.Calibration_StartFlag_2537X_Output_prefix) || line.StartsWith(Constants.Calibration_StartFlag_2537AB_Output_prefix)
                    ? DateTime.MinValue : ReadingsParser.AnalyserTime(line);
                DateTime zeroTime = DateTime.MinValue;
                if (analyserTime != DateTime.MinValue)
                {
                    previousAnalyserTime = analyserTime;
                    switch (AnalyserActivity(line))
                    {
                        case "cln": case "cont": case "zero": case "span": case "meas": case "bkth": case "recy": case "s+sp": case "setup_calibration":
                            zeroTime = analyserTime;
                            break;
                    }
                }

                if (zeroTime == DateTime.MinValue)
                {
                    if (previousAnalyserTime == DateTime.MinValue)
                    {
                        pendingLines.Enqueue(line);
                    }
                    else
                    {
                        previousAnalyserTime = previousAnalyserTime.AddSeconds(-Constants.FillOutAnalyserTimeOfNoTimeFlagReadings_Minus2_MiniSecond);
                        AddTransmissionLine(line, previousAnalyserTime);
                    }
                }
                else
                {
                    for (int count = pendingLines.Count; count > 0; count--)
                    {
                        AddTransmissionLine(pendingLines.Dequeue(), zeroTime.AddSeconds(Constants.FillOutAnalyserTimeOfNoTimeFlagReadings_Minus2_MiniSecond * count));
                    }
                    AddTransmissionLine(line, zeroTime);
                }
            }

            if (Records.Count > 0)
            {
                CurrentFileType = sensorLines == Records.Count ? DefinitionsAndTypes.RecordFileType.Sensors : DefinitionsAndTypes.RecordFileType.TransmissionLine;
            }
            return Records.Count > 0;
        }

        private void AddTransmissionLine(string line, DateTime analyserTime)
        {
            if (ReadingsParser.CheckTransmissionLine(line, ConnectionName, out RecordMeasurement measurement, out RecordReading reading, out DefinitionsAndTypes.RecordFileType recordFileType))
            {
                reading.InstrumentRxTimeLocal = analyserTime.Ticks;
                Records.Add(reading);
                if (recordFileType == DefinitionsAndTypes.RecordFileType.TransmissionLine)
                {
                    Records.Add(measurement);
                }
            }

            // The serial number stands between "S/N:" and "H/W" of the CALIBRATION line.
            if (line.StartsWith(Constants.Calibration_Output_prefix, StringComparison.OrdinalIgnoreCase))
            {
                int begin = line.IndexOf("S/N:") + 4;
                int end = line.IndexOf("H/W", begin);
                if (begin > 3 && end > -1)
                {
                    SerialNumber = line.Substring(begin, end - begin).Trim();
                }
            }
        }

        /// <summary>
        ///     "setup_calibration" for SETUP and CALIBRATION lines, else the activity column in
        ///     lower case
        /// </summary>
        private static string AnalyserActivity(string line)
        {
            string trimmed = line.Trim();
            if (trimmed.StartsWith(Constants.Setup_Output_prefix, StringComparison.OrdinalIgnoreCase) || trimmed.StartsWith(Constants.Calibration_Output_prefix, StringComparison.OrdinalIgnoreCase))
            {
                return Constants.Activity_SET_CAL_Init_ToLower;
            }
            return line.Length > 18 ? line.Substring(18, Math.Min(5, line.Length - 18)).Trim().ToLower() : "";
        }
    }
}
