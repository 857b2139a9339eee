/*
 * A named, inclusive index range of a curve; DetectPeak counts its length as end − start + 1 and
 * copies kept ranges into new instances. The constructors and CopyFrom overloads set all three
 * fields together.
 */
namespace WelmeTia.Data.DataProcess.Peak
{
    public class PresetPeakAreaPosition
    {
        public PresetPeakAreaPosition()
        {
        }
        public PresetPeakAreaPosition(int peakStart, int peakEnd, string peakAreaName)
        {
            PeakStartIndex = peakStart;
            PeakEndIndex = peakEnd;
            PeakAreaName = peakAreaName;
        }

        public PresetPeakAreaPosition(PresetPeakAreaPosition input)
        {
            PeakStartIndex = input.PeakStartIndex;
            PeakEndIndex = input.PeakEndIndex;
            PeakAreaName = input.PeakAreaName;
        }

        public int PeakStartIndex { get; set; }
        public int PeakEndIndex { get; set; }
        public string PeakAreaName { get; set; } = string.Empty;
        public int PeakWidth
        {
            // Inclusive count when end is past start, e.g. 10..39 gives 30; a single-point or
            // reversed range gives −1.
            get => (PeakEndIndex - PeakStartIndex > 0 ? (PeakEndIndex - PeakStartIndex + 1) : (-1));
        }

        public void CopyFrom(int peakStart, int peakEnd, string peakAreaName)
        {
            PeakStartIndex = peakStart;
            PeakEndIndex = peakEnd;
            PeakAreaName = peakAreaName;
        }

        public void CopyFrom(PresetPeakAreaPosition input)
        {
            PeakStartIndex = input.PeakStartIndex;
            PeakEndIndex = input.PeakEndIndex;
            PeakAreaName = input.PeakAreaName;
        }
    }
}
