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
