/*
 * Collects instrument records in two lists, one for measurements and one for calibrations, each
 * keyed and ordered by InstrumentTime. Read-only properties compute minimum, maximum and average
 * values over records filtered by cartridge A or B, and for calibrations also by zero or span.
 * From those averages they derive relative A-to-B differences and sensitivities. Records enter
 * through the constructor or AddRecords and leave through ClearRecords, and all three take the
 * same lock. GenerateEvaluationAsync writes both lists back out as text files in a target
 * directory, padding time gaps between measurements with empty rows spaced by the last known AB
 * cycle.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace HgLoggerPlusUtilities;

/// <summary>
/// Every property is recomputed from the current lists on each read and nothing is cached, so
/// results follow any later AddRecords or ClearRecords call.
/// </summary>
public class AnaylserEvaluator
{
    #region Members

    /// <summary>
    /// Counts only records whose IsCartridgeA is true. This count is the divisor for all the A
    /// measurement averages below.
    /// </summary>
    public int MeasurementCountA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Count();

    public int MeasurementCountB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Count();

    /// <summary>
    /// The cast truncates the minimum peak area to int, and the other area min and max properties
    /// do the same. Min or Max over an empty filtered set makes LINQ throw
    /// InvalidOperationException.
    /// </summary>
    public int MeasurementAreaMinA => 
        (int)_recordMeasurements.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentPeakArea);

    public int MeasurementAreaMinB =>
        (int)_recordMeasurements.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentPeakArea);

    public int MeasurementAreaMaxA =>
        (int)_recordMeasurements.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentPeakArea);

    public int MeasurementAreaMaxB =>
        (int)_recordMeasurements.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentPeakArea);

    /// <summary>
    /// The cast binds to the Sum, so this is integer division: a sum of 10 over 3 records gives 3,
    /// not 3.33. With no A records the division by zero throws DivideByZeroException.
    /// </summary>
    public int MeasurementAreaAverageA => 
        (int)_recordMeasurements.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentPeakArea) / MeasurementCountA;

    public int MeasurementAreaAverageB =>
        (int)_recordMeasurements.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentPeakArea) / MeasurementCountB;

    /// <summary>
    /// This is the relative difference scaled by the larger average: A=200 and B=150 give 50/200 =
    /// 0.25, and swapping them gives -0.25. Casting to double before dividing keeps the fraction
    /// that integer division would drop, and if both averages are 0 the result is NaN.
    /// </summary>
    public double MeasurementAreaDiff => 
        (double)(MeasurementAreaAverageA - MeasurementAreaAverageB) / System.Math.Max(MeasurementAreaAverageA, MeasurementAreaAverageB);

    /// <summary>
    /// The concentration, volume, baseline, baseline deviation and peak height groups below repeat
    /// the min, max and average pattern over measurement records for each cartridge.
    /// </summary>
    public double MeasurementConcMinA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentConcentration);

    public double MeasurementConcMinB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentConcentration);

    public double MeasurementConcMaxA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentConcentration);

    public double MeasurementConcMaxB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentConcentration);

    /// <summary>
    /// Divides by MeasurementCountA, which uses the same IsCartridgeA filter, so the sum and the
    /// count always cover the same records.
    /// </summary>
    public double MeasurementConcAverageA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentConcentration) / MeasurementCountA;

    public double MeasurementConcAverageB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentConcentration) / MeasurementCountB;

    /// <summary>
    /// This uses the same formula as MeasurementAreaDiff, (A - B) / max(A, B). Every Diff property
    /// in this class follows it.
    /// </summary>
    public double MeasurementConcDiff =>
        (MeasurementConcAverageA - MeasurementConcAverageB) / System.Math.Max(MeasurementConcAverageA, MeasurementConcAverageB);

    public double MeasurementVolumeMinA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentSampleVolume);

    public double MeasurementVolumeMinB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentSampleVolume);

    public double MeasurementVolumeMaxA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentSampleVolume);

    public double MeasurementVolumeMaxB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentSampleVolume);

    public double MeasurementVolumeAverageA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentSampleVolume) / MeasurementCountA;

    public double MeasurementVolumeAverageB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentSampleVolume) / MeasurementCountB;

    public double MeasurementVolumeDiff =>
        (MeasurementVolumeAverageA - MeasurementVolumeAverageB) / System.Math.Max(MeasurementVolumeAverageA, MeasurementVolumeAverageB);

    /// <summary>
    /// The baseline and baseline deviation groups have no Diff property; their averages feed only
    /// the sensitivity values.
    /// </summary>
    public double MeasurementBaselineMinA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentBaselineVoltage);

    public double MeasurementBaselineMinB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentBaselineVoltage);

    public double MeasurementBaselineMaxA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentBaselineVoltage);

    public double MeasurementBaselineMaxB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentBaselineVoltage);

    public double MeasurementBaselineAverageA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentBaselineVoltage) / MeasurementCountA;

    public double MeasurementBaselineAverageB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentBaselineVoltage) / MeasurementCountB;

    public double MeasurementBaselineDevMinA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentBaselineStdDev);

    public double MeasurementBaselineDevMinB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentBaselineStdDev);

    public double MeasurementBaselineDevMaxA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentBaselineStdDev);

    public double MeasurementBaselineDevMaxB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentBaselineStdDev);

    public double MeasurementBaselineDevAverageA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentBaselineStdDev) / MeasurementCountA;

    public double MeasurementBaselineDevAverageB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentBaselineStdDev) / MeasurementCountB;

    public double MeasurementPeakHeightMinA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentPeakMaxVoltage);

    public double MeasurementPeakHeightMinB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentPeakMaxVoltage);

    public double MeasurementPeakHeightMaxA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentPeakMaxVoltage);

    public double MeasurementPeakHeightMaxB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentPeakMaxVoltage);

    public double MeasurementPeakHeightAverageA =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentPeakMaxVoltage) / MeasurementCountA;

    public double MeasurementPeakHeightAverageB =>
        _recordMeasurements.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentPeakMaxVoltage) / MeasurementCountB;

    public double MeasurementPeakHeightDiff =>
        (MeasurementPeakHeightAverageA - MeasurementPeakHeightAverageB) / System.Math.Max(MeasurementPeakHeightAverageA, MeasurementPeakHeightAverageB);

    /// <summary>
    /// The baseline-corrected peak height is divided by the mean concentration and scaled by 1000.
    /// With peak 2.5, baseline 0.5 and concentration 4, this gives (2.0 / 4) * 1000 = 500.
    /// </summary>
    public double MeasurementSensitivityA => ((MeasurementPeakHeightAverageA - MeasurementBaselineAverageA) / MeasurementConcAverageA) * 1000d;

    public double MeasurementSensitivityB => ((MeasurementPeakHeightAverageB - MeasurementBaselineAverageB) / MeasurementConcAverageB) * 1000d;

    /// <summary>
    /// The relative difference of the two sensitivities, scaled by whichever is larger.
    /// </summary>
    public double MeasurementSensitivityDiff => (MeasurementSensitivityA - MeasurementSensitivityB) / System.Math.Max(MeasurementSensitivityA, MeasurementSensitivityB);

    /// <summary>
    /// The zero and span counts split each cartridge's calibrations by kind. They divide only the
    /// zero, span and peak height averages.
    /// </summary>
    public int CalibrationZeroCountA =>
        _recordCalibrations.Where(s => s.Value.IsZeroA).Count();

    public int CalibrationZeroCountB =>
        _recordCalibrations.Where(s => s.Value.IsZeroB).Count();

    public int CalibrationSpanCountA =>
        _recordCalibrations.Where(s => s.Value.IsSpanA).Count();

    public int CalibrationSpanCountB =>
        _recordCalibrations.Where(s => s.Value.IsSpanB).Count();

    /// <summary>
    /// Counts every A calibration, zero and span alike. It is the divisor for the calibration
    /// volume, baseline and baseline deviation averages.
    /// </summary>
    public int CalibrationCountA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Count();

    public int CalibrationCountB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Count();

    /// <summary>
    /// The zero min and max take peak area from zero records only and truncate it to int.
    /// </summary>
    public int CalibrationZeroMinA =>
        (int)_recordCalibrations.Where(s => s.Value.IsZeroA).Min(s => s.Value.InstrumentPeakArea);

    public int CalibrationZeroMinB =>
        (int)_recordCalibrations.Where(s => s.Value.IsZeroB).Min(s => s.Value.InstrumentPeakArea);

    public int CalibrationZeroMaxA =>
        (int)_recordCalibrations.Where(s => s.Value.IsZeroA).Max(s => s.Value.InstrumentPeakArea);

    public int CalibrationZeroMaxB =>
        (int)_recordCalibrations.Where(s => s.Value.IsZeroB).Max(s => s.Value.InstrumentPeakArea);

    /// <summary>
    /// Averages peak area over zero A records only, divided by CalibrationZeroCountA.
    /// </summary>
    public double CalibrationZeroAverageA =>
        _recordCalibrations.Where(s => s.Value.IsZeroA).Sum(s => s.Value.InstrumentPeakArea) / CalibrationZeroCountA;

    public double CalibrationZeroAverageB =>
        _recordCalibrations.Where(s => s.Value.IsZeroB).Sum(s => s.Value.InstrumentPeakArea) / CalibrationZeroCountB;

    /// <summary>
    /// The span min and max take peak area from span records only and truncate it to int.
    /// </summary>
    public int CalibrationSpanMinA =>
        (int)_recordCalibrations.Where(s => s.Value.IsSpanA).Min(s => s.Value.InstrumentPeakArea);

    public int CalibrationSpanMinB =>
        (int)_recordCalibrations.Where(s => s.Value.IsSpanB).Min(s => s.Value.InstrumentPeakArea);

    public int CalibrationSpanMaxA =>
        (int)_recordCalibrations.Where(s => s.Value.IsSpanA).Max(s => s.Value.InstrumentPeakArea);

    public int CalibrationSpanMaxB =>
        (int)_recordCalibrations.Where(s => s.Value.IsSpanB).Max(s => s.Value.InstrumentPeakArea);

    /// <summary>
    /// Averages peak area over span A records, divided by CalibrationSpanCountA.
    /// </summary>
    public double CalibrationSpanAverageA =>
        _recordCalibrations.Where(s => s.Value.IsSpanA).Sum(s => s.Value.InstrumentPeakArea) / CalibrationSpanCountA;

    public double CalibrationSpanAverageB =>
        _recordCalibrations.Where(s => s.Value.IsSpanB).Sum(s => s.Value.InstrumentPeakArea) / CalibrationSpanCountB;

    /// <summary>
    /// The relative span difference between cartridges, computed from the two span averages.
    /// </summary>
    public double CalibrationSpanDiff =>
        (CalibrationSpanAverageA - CalibrationSpanAverageB) / System.Math.Max(CalibrationSpanAverageA, CalibrationSpanAverageB);

    /// <summary>
    /// The volume, baseline and deviation statistics below filter calibrations by cartridge only,
    /// so zero and span records are mixed together.
    /// </summary>
    public double CalibrationVolumeMinA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentSampleVolume);

    public double CalibrationVolumeMinB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentSampleVolume);

    public double CalibrationVolumeMaxA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentSampleVolume);

    public double CalibrationVolumeMaxB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentSampleVolume);

    public double CalibrationVolumeAverageA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentSampleVolume) / CalibrationCountA;

    public double CalibrationVolumeAverageB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentSampleVolume) / CalibrationCountB;

    public double CalibrationVolumeDiff =>
        (CalibrationVolumeAverageA - CalibrationVolumeAverageB) / System.Math.Max(CalibrationVolumeAverageA, CalibrationVolumeAverageB);

    public double CalibrationBaselineMinA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentBaselineVoltage);

    public double CalibrationBaselineMinB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentBaselineVoltage);

    public double CalibrationBaselineMaxA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentBaselineVoltage);

    public double CalibrationBaselineMaxB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentBaselineVoltage);

    public double CalibrationBaselineAverageA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentBaselineVoltage) / CalibrationCountA;

    public double CalibrationBaselineAverageB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentBaselineVoltage) / CalibrationCountB;

    public double CalibrationBaselineDevMinA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Min(s => s.Value.InstrumentBaselineStdDev);

    public double CalibrationBaselineDevMinB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Min(s => s.Value.InstrumentBaselineStdDev);

    public double CalibrationBaselineDevMaxA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Max(s => s.Value.InstrumentBaselineStdDev);

    public double CalibrationBaselineDevMaxB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Max(s => s.Value.InstrumentBaselineStdDev);

    public double CalibrationBaselineDevAverageA =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeA).Sum(s => s.Value.InstrumentBaselineStdDev) / CalibrationCountA;

    public double CalibrationBaselineDevAverageB =>
        _recordCalibrations.Where(s => s.Value.IsCartridgeB).Sum(s => s.Value.InstrumentBaselineStdDev) / CalibrationCountB;

    /// <summary>
    /// Peak height filters to span records only, unlike the calibration baseline, which averages
    /// every calibration of the cartridge.
    /// </summary>
    public double CalibrationPeakHeightMinA =>
        _recordCalibrations.Where(s => s.Value.IsSpanA).Min(s => s.Value.InstrumentPeakMaxVoltage);

    public double CalibrationPeakHeightMinB =>
        _recordCalibrations.Where(s => s.Value.IsSpanB).Min(s => s.Value.InstrumentPeakMaxVoltage);

    public double CalibrationPeakHeightMaxA =>
        _recordCalibrations.Where(s => s.Value.IsSpanA).Max(s => s.Value.InstrumentPeakMaxVoltage);

    public double CalibrationPeakHeightMaxB =>
        _recordCalibrations.Where(s => s.Value.IsSpanB).Max(s => s.Value.InstrumentPeakMaxVoltage);

    /// <summary>
    /// Divides by the span count, matching the IsSpanA filter used for the sum.
    /// </summary>
    public double CalibrationPeakHeightAverageA =>
        _recordCalibrations.Where(s => s.Value.IsSpanA).Sum(s => s.Value.InstrumentPeakMaxVoltage) / CalibrationSpanCountA;

    public double CalibrationPeakHeightAverageB =>
        _recordCalibrations.Where(s => s.Value.IsSpanB).Sum(s => s.Value.InstrumentPeakMaxVoltage) / CalibrationSpanCountB;

    public double CalibrationPeakHeightDiff =>
        (CalibrationPeakHeightAverageA - CalibrationPeakHeightAverageB) / System.Math.Max(CalibrationPeakHeightAverageA, CalibrationPeakHeightAverageB);

    /// <summary>
    /// The concentration comes from the earliest span A record, because the list is sorted by
    /// InstrumentTime, and First throws InvalidOperationException when no such record exists. The
    /// baseline subtracted here averages all A calibrations, zero records included.
    /// </summary>
    public double CalibrationSensitivityA =>
        ((CalibrationPeakHeightAverageA - CalibrationBaselineAverageA) / _recordCalibrations.Where(s => s.Value.IsSpanA).First().Value.InstrumentConcentration) * 1000d;

    /// <summary>
    /// This mirrors CalibrationSensitivityA for cartridge B, using the earliest span B record's
    /// concentration.
    /// </summary>
    public double CalibrationSensitivityB =>
        ((CalibrationPeakHeightAverageB - CalibrationBaselineAverageB) / _recordCalibrations.Where(s => s.Value.IsSpanB).First().Value.InstrumentConcentration) * 1000d;

    /// <summary>
    /// The relative difference between the two calibration sensitivities, scaled by the larger one.
    /// </summary>
    public double CalibrationSensitivityDiff => (CalibrationSensitivityA - CalibrationSensitivityB) / System.Math.Max(CalibrationSensitivityA, CalibrationSensitivityB);

    #endregion


    #region Constructor
    /// <summary>
    /// Keyed by InstrumentTime, so iteration and First() follow time order and no two records in
    /// one list can share a time.
    /// </summary>
    private readonly SortedList<long, RecordMeasurement> _recordMeasurements = new ();
    private readonly SortedList<long, RecordMeasurement> _recordCalibrations = new();

    /// <summary>
    /// Guards the adding and clearing of both lists so that the two operations cannot interleave.
    /// </summary>
    private readonly object _lockObj = new object();


    /// <summary>
    /// Private, so instances can only be created through the constructor that takes record lists.
    /// </summary>
    private AnaylserEvaluator()
    {
        //not allow to use
    }

    private void CleanAll()
    {
        // Both lists are cleared under one lock, so no AddRecords call can run between the two
        // Clear calls.
        lock (_lockObj)
        {
            _recordMeasurements.Clear();
            _recordCalibrations.Clear();
        }
    }

    /// <summary>
    /// Either argument may be null, and AddRecords then simply skips that list.
    /// </summary>
    public AnaylserEvaluator(IList<RecordMeasurement> measurements, IList<RecordMeasurement> calibrations)
    {
        AddRecords(measurements, calibrations);
    }

    public void AddRecords(IList<RecordMeasurement> measurements, IList<RecordMeasurement> calibrations)
    {
        // A single lock covers both lists for the whole batch.
        lock (_lockObj)
        {
            if (measurements != null)
            {
                foreach (var s in measurements)
                {
                    // SortedList.Add throws ArgumentException when a time is already present.
                    // Records added before the duplicate stay in the list, and the calibration
                    // list is then not processed.
                    _recordMeasurements.Add(s.InstrumentTime, s);
                }
            }

            if (calibrations != null)
            {
                foreach (var s in calibrations)
                {
                    // Calibrations follow the same duplicate-time rule, and their keys are
                    // separate from the measurement keys.
                    _recordCalibrations.Add(s.InstrumentTime, s);
                }
            }
        }
    }

    /// <summary>
    /// Delegates to CleanAll, which empties both lists under the lock.
    /// </summary>
    public void ClearRecords()
    {
        CleanAll();
    }
    #endregion

    #region
    /// <summary>
    /// Runs the synchronous generation on the thread pool. The token is not passed to Task.Run;
    /// GenerateEvaluation checks it only once, at its start.
    /// </summary>
    public async Task<bool> GenerateEvaluationAsync(string targetFilePath, CancellationToken token)
    {
        return await Task.Run(() => GenerateEvaluation(targetFilePath, token));
    }

    /// <summary>
    /// Returns true only when both files were written, and false on early cancellation or on any
    /// exception.
    /// </summary>
    private bool GenerateEvaluation(string targetFilePath, CancellationToken token)
    {
        var r = false;
        // This is the only cancellation check; once past it, generation and writing run to
        // completion.
        if (token.IsCancellationRequested)
        {
            return r;
        }

        try
        {

            // targetFilePath is treated as a directory holding two fixed file names, and
            // File.CreateText replaces any existing files.
            var calfilePath = Path.Combine(targetFilePath, "TKOUT.CAL");
            var datfilePath = Path.Combine(targetFilePath, "TKOUT.DAT");

            // Both outputs are built fully in memory before any file is opened.
            var calOutput = new System.Text.StringBuilder();
            var datOutput = new System.Text.StringBuilder();

            #region CAL
            // Calibration lines are written in InstrumentTime order, with no gap filling.
            foreach (var s in _recordCalibrations)
            {
                calOutput.AppendLine(s.Value.GenerateOriginalTextOutputLine());
            }
            #endregion

            #region DAT
            // A value of -1 for lastCaptureTime means no record has been seen yet. A value of -1
            // for defaultABCycle means no cycle is known, so no gap is filled until some record
            // has supplied a positive InstrumentABCycle.
            long lastCaptureTime = -1;
            long defaultABCycle = -1;
            foreach (var s in _recordMeasurements)
            {
                if (lastCaptureTime != -1)
                {
                    var ticksDiff = s.Value.InstrumentTime - lastCaptureTime;
                    // Filler rows are added only when the gap exceeds one cycle. With cycle 10,
                    // last 100 and next 135, empty rows go at 110, 120 and 130, and the loop stops
                    // at 140; a gap of exactly 10 adds nothing.
                    if (defaultABCycle > 0 && ticksDiff > defaultABCycle)
                    {
                        lastCaptureTime += defaultABCycle;
                        while (lastCaptureTime < s.Value.InstrumentTime)
                        {
                            // new DateTime(long) reads the value as DateTime ticks, so filler rows
                            // carry times on the same tick scale as InstrumentTime.
                            datOutput.AppendLine(RecordMeasurement.GenerateAnEmptyTextRow(new System.DateTime(lastCaptureTime)));
                            lastCaptureTime += defaultABCycle;
                        }
                    }
                }

                // Resets to the actual record time, so filler spacing restarts from each real
                // record instead of drifting from the previous filler.
                lastCaptureTime = s.Value.InstrumentTime;
                // The cycle taken from this record governs the gap after it. A zero or negative
                // value keeps the previously known cycle.
                if (s.Value.InstrumentABCycle > 0)
                {
                    // Multiplies the record's cycle by Constants.TicksPerSecond so it can be
                    // compared with tick differences.
                    defaultABCycle = s.Value.InstrumentABCycle * Constants.TicksPerSecond;
                }


                datOutput.AppendLine(s.Value.GenerateOriginalTextOutputLine());
            }
            #endregion

            // If CreateText itself throws, the outer catch handles it, DAT writing is skipped and
            // the method returns false.
            var calWritten = false;
            using (var sw = File.CreateText(calfilePath))
            {
                // A write failure leaves calWritten false but does not stop the DAT file from
                // being attempted.
                try
                {
                    sw.Write(calOutput.ToString());
                    sw.Flush();
                    sw.Close();
                    calWritten = true;
                }
                catch (System.Exception)
                {
                  
                }
            }

            var datWritten = false;
            // Written after the CAL file and independently of its outcome.
            using (var sw = File.CreateText(datfilePath))
            {
                try
                {
                    sw.Write(datOutput.ToString());
                    sw.Flush();
                    sw.Close();
                    datWritten = true;
                }
                catch (System.Exception)
                {

                }
            }

            // Both flags must be true for the method to return true.
            r = datWritten && calWritten;
        }
        catch (System.Exception)
        {

        }

        // r stays false on cancellation, on any caught exception, or if either write failed.
        return r;
    }
    #endregion
}
