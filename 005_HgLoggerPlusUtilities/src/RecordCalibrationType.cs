/*
 * Names the two calibration kinds: zero and span.
 */
namespace HgLoggerPlusUtilities
{
    public enum RecordCalibrationType
    {
        Zero,
        Span
    }
}
