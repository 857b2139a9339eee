/*
 * Keeps one raw data series together with its balancing, peak-detection and smoothing parameter
 * sets; each reference starts null until assigned.
 */
using WelmeTia.Data.DataProcess.Peak;

using static WelmeTia.ChartsDefinitions.ForInstrumentsTester;

namespace WelmeTia.Data.DataProcess
{
    /// <summary>
    /// To store raw data and its settings
    /// </summary>
    public class RAWDataAndSettings
    {
        public DataPoints CurrentOriginalDataPoints { get; set; } = null;
        public ParametersBalancing CurrentParametersBalancing { get; set; } = null;
        public ParametersDetectPeak CurrentParametersDetectPeak { get; set; } = null;
        public ParametersSmoothing CurrentParametersSmoothing { get; set; } = null;
    }
}
