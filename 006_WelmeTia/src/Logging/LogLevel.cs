namespace WelmeTia.Logging;

/// <summary>
/// Ordered by severity, so a numeric comparison against a threshold filters messages.
/// </summary>
public enum LogLevel
{
  /// <remark>
  /// Used to output detailed debug messages.
  /// </remark>
  TRACE = 0,

  /// <remark>
  /// Can be used any time.
  /// </remark>
  DEBUG = 1,

  /// <remark>
  /// Can be used any time.
  /// </remark>
  INFO = 2,

  /// <remark>
  /// A problem occurred. Ignoring block of data but continuing operation. "What does the user need to do differently?"
  /// </remark>
  WARN = 3,

  /// <remark>
  /// Can be used any time, if write your own component, you'll need to know what to do with a log message.
  /// </remark>
  ERROR = 4,

  /// <remark>
  /// Used in an online component, a component feeding system log with other components.
  /// Abort operation and return where recoverable, return exitcode to OS if not.
  /// graceful shutdown due to the unrecoverable error [.....] get out, so that you can restart your program / exit gracefully"
  /// </remark>
  FATAL = 5,

  /// <summary>
  /// Above every real level, so a threshold of NONE lets no message through.
  /// </summary>
  NONE = 6
};
