/*
 * Writes text items to files by appending each item's body, followed by its separator when one is
 * set. Items pass through base.Write with the queue this class supplies. WriteToTarget handles
 * them one at a time, while WriteBufferToFile joins a batch bound for one path into a single
 * write. Failures are reported through DebugTools.HandleException and RaiseOnErrorEvent and become
 * a false result.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Text;
using WelmeTia.Utilities;

namespace WelmeTia.Data.DataOps;

public class DataWriteToFileText : AbstractDataWriteToFile<WriteItemTextToFile, string, string>
{
  private ConcurrentQueue<WriteItemTextToFile> InternalConcurrentQueue { get; } = new();
  protected override ConcurrentQueue<WriteItemTextToFile> Queue => InternalConcurrentQueue;

  protected override bool WriteToTarget(WriteItemTextToFile item)
  {
    try
    {
      // An empty body is skipped and counted as a failure before any file is opened.
      if (item.Body == null || item.Body.Length <= 0) return false;
      using var sw = new StreamWriter(item.URI, true, item.Encoding);
      if (item.Seperator == null || item.Seperator.Length == 0)
      {
        sw.Write(item.Body);
      }
      else
      {
        sw.Write(new StringBuilder().Append(item.Body).Append(item.Seperator).ToString());
      }
      return true;
    }
    catch (Exception e)
    {
      DebugTools.HandleException(e);
      RaiseOnErrorEvent(e, $"Failed to save data to \"{item.URI}\".");
    }

    return false;
  }

  /// <summary>
  /// Drops every queued item without writing it.
  /// </summary>
  public override void CleanAll()
  {
    while (!InternalConcurrentQueue.IsEmpty)
    {
      InternalConcurrentQueue.TryDequeue(out _);
    }
  }

  protected override bool WriteToTarget(IEnumerable<WriteItemTextToFile> items)
  {
    var allDone = true;
    // Keeps writing after a failed item; the result is false if any item failed.
    foreach (var item in items)
    {
      if (!WriteToTarget(item))
        allDone = false;
    }

    return allDone;
  }

  public virtual void Write(string body, string seperator, string filepath, Encoding encoding)
  {
    base.Write(new WriteItemTextToFile(encoding, body, filepath, seperator));
  }

  public virtual void Write(string body, string seperator, string filepath)
  {
    base.Write(new WriteItemTextToFile(body, filepath, seperator));
  }

  public override bool WriteBufferToFile(string uri, List<WriteItemTextToFile> items)
  {
    try
    {
      if (items is {Count: > 0})
      {
        // The first item's encoding is used for the whole batch.
        var encoding = items[0].Encoding;
        var dir = Path.GetDirectoryName(uri);
        // GetDirectoryName gives null for a root path, which leads to a false result; an empty
        // string means a bare file name, which is written relative to the working directory
        // without creating a folder.
        if (dir != null)
        {
          if (dir.Length > 0 && !Directory.Exists(dir))
            Directory.CreateDirectory(dir);
          using var sw = new StreamWriter(uri, true, encoding);
          var sb = new StringBuilder();
          foreach (var item in items)
          {
            if (item.Seperator == null || item.Seperator.Length == 0)
            {
              sb.Append(item.Body);
            }
            else
            {
              sb.Append(new StringBuilder().Append(item.Body).Append(item.Seperator));
            }
          }

          sw.Write(sb.ToString());
          return true;
        }

        return false;
      }
    }
    catch (Exception e)
    {
      DebugTools.HandleException(e);
      RaiseOnErrorEvent(e, $"Failed to save data to \"{uri}\".");
    }

    return false;
  }
}
