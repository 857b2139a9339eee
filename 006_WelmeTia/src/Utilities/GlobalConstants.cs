/*
 * Holds file-dialog filter strings for RAW files, each pairing a RAW-only filter with an all-files
 * filter as display|pattern pairs.
 */
namespace WelmeTia.Utilities;

public static class GlobalConstants
{
  public const string RawFileExtension = "*.RAW";
  public const string RawFileFilter2600 = "2600 " + "RAW files (*.RAW)|*.RAW|" + "All files (*.*)|*.*";
  public const string RawFileFilter2700 = "2700 " + "RAW files (*.RAW)|*.RAW|" + "All files (*.*)|*.*";
  public const string RawFileFilter26002700 = "2600/2700 " + "RAW files (*.RAW)|*.RAW|" + "All files (*.*)|*.*";
}
