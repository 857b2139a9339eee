using System;

namespace WelmeTia.Devices.AS;
#nullable enable
public class SamplePosition : IComparable<SamplePosition>
{
    /// <summary>
    /// -1 marks a position that has not been set; both indexes are valid only from 0 up.
    /// </summary>
    public int RackIndex { get; set; } = -1;
    public int SampleIndex { get; set; } = -1;

    public SamplePosition()
    {
    }

    public SamplePosition(int rackIndex, int sampleIndex)
    {
        SampleIndex = sampleIndex;
        RackIndex = rackIndex;
    }

    /// <summary>
    /// The position name "rack-sample", e.g. "1-3"; GetSamplePositionByPositionName reads it back.
    /// </summary>
    public override string ToString() => $"{RackIndex}-{SampleIndex}";

    /// <summary>
    /// Null when the name is not two indexes of 0 or more in the form ToString writes.
    /// </summary>
    public static SamplePosition? GetSamplePositionByPositionName(string name)
    {
        var parts = name?.Split('-');
        if (parts?.Length == 2 && int.TryParse(parts[0], out var rack) && int.TryParse(parts[1], out var sample) && rack >= 0 && sample >= 0)
            return new SamplePosition(rack, sample);
        return null;
    }

    /// <summary>
    /// Orders by rack first, then by sample; a null other sorts before this one.
    /// </summary>
    public int CompareTo(SamplePosition? other)
    {
        if (other != null)
        {
            if (RackIndex < other.RackIndex)
                return -1;
            else if (RackIndex == other.RackIndex)
            {
                if (SampleIndex < other.SampleIndex)
                    return -1;
                else if (SampleIndex == other.SampleIndex)
                    return 0;
            }
        }
        // Also reached when this position is greater than other.
        return 1;
    }
}
#nullable disable
