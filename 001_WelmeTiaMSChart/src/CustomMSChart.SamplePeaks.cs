/*
 * Event arguments carrying the sample peak whose user-defined position changed; the only public
 * constructor takes that peak.
 */
using System;
using System.Windows.Forms.DataVisualization.Charting;
using WelmeTia.Data.DataProcess;
using WelmeTia.Utilities;

namespace WelmeTia.MSChart
{
    /// <summary>
    /// 用户自定义的波峰位置发生改变时的通知
    /// </summary>
    public class CustomizedPeakChangedEventArgs : EventArgs
    {
        public SamplePeak ChangedSamplePeak { get; set; }

        /// <summary>
        /// Hidden so that every instance is built with a peak.
        /// </summary>
        private CustomizedPeakChangedEventArgs() { }      
        public CustomizedPeakChangedEventArgs(SamplePeak changedSamplePeak)
        {
            ChangedSamplePeak = changedSamplePeak;
        }
    }
}
