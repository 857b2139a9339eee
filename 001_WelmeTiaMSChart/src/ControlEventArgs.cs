/*
 * Event arguments that each carry one payload: a cursor-picked data point or a changed sample
 * peak, set once through the only public constructor.
 */
using System;
using WelmeTia.Data.DataProcess;

namespace WelmeTia.MSChart;

public class EventArgsCursorPointsChanged : EventArgs
{
    public DataPoint CurrentPickedCursorPoint;
    /// <summary>
    /// Being private, this leaves callers only the constructor that takes a point.
    /// </summary>
    private EventArgsCursorPointsChanged() { }
    public EventArgsCursorPointsChanged(DataPoint dataPoint)
    {
        this.CurrentPickedCursorPoint = dataPoint;
    }
}

public class EventArgsCustomizedPeakChanged : EventArgs
{
    public SamplePeak ChangedSamplePeak;
    /// <summary>
    /// Same pattern: a changed peak must be supplied.
    /// </summary>
    private EventArgsCustomizedPeakChanged() { }
    public EventArgsCustomizedPeakChanged(SamplePeak changedSamplePeak)
    {
        this.ChangedSamplePeak = changedSamplePeak;
    }
}
