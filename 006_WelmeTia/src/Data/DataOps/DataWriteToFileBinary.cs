/*
 * Keeps byte-array items in its own concurrent queue and supplies the file operations the base
 * class needs. The background worker calls WriteBufferToFile to append each path's grouped bodies.
 * WriteToTarget writes a single body straight to a file without going through the queue.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;

namespace WelmeTia.Data.DataOps
{
    /// <summary>
    /// Writes byte arrays to file paths; the worker appends each path's queued bodies in order.
    /// </summary>
    public class DataWriteToFileBinary : AbstractDataWriteToFile<WriteItemBinaryToFile, string, byte[]>
    {
        protected ConcurrentQueue<WriteItemBinaryToFile> _ConcurrentQueue { get; }
            = new ConcurrentQueue<WriteItemBinaryToFile>();

        protected override ConcurrentQueue<WriteItemBinaryToFile> Queue
        {
            get
            {
                return _ConcurrentQueue;
            }
        }

        protected override bool WriteToTarget(WriteItemBinaryToFile item)
        {
            try
            {
                // A null or empty body writes nothing and returns false.
                if (item.Body != null && item.Body.Length != 0)
                {
                    // FileMode.Create truncates an existing file, so no old trailing bytes
                    // of the file remain.
                    using (FileStream fs = new FileStream(item.URI, FileMode.Create, FileAccess.Write, FileShare.None))
                    {
                        fs.Write(item.Body, 0, item.Body.Length);
                    }

                    return true;
                }
            }
            catch (Exception ex)
            {
                RaiseOnErrorEvent(ex, "");
            }
            return false;
        }

        public virtual void Write(byte[] body, string filepath)
        {
            base.Write(new WriteItemBinaryToFile(body, filepath));
        }

        /// <summary>
        /// Every item is attempted even after a failure, and the result is false if any one of them
        /// failed.
        /// </summary>
        protected override bool WriteToTarget(IEnumerable<WriteItemBinaryToFile> items)
        {
            var allDone = true;
            foreach (var item in items)
            {
                if (!WriteToTarget(item)) allDone = false;
            }
            return allDone;
        }

        public override void CleanAll()
        {
            // Empties only the queue. Lists already moved into the base class write buffer remain.
            while (_ConcurrentQueue.TryDequeue(out _)) { }
        }

        public override bool WriteBufferToFile(string uri, List<WriteItemBinaryToFile> items)
        {
            try
            {
                var dir = Path.GetDirectoryName(uri);
                // Path.GetDirectoryName gives null for a root or null path and an empty string for
                // a bare file name. A bare name is written relative to the current directory, so a
                // directory is created only when the name is non-empty.
                if (items is not { Count: > 0 } || dir == null) return false;
                if (dir.Length > 0) Directory.CreateDirectory(dir);
                using (var fs = new FileStream(uri, FileMode.Append, FileAccess.Write))
                {
                    // Append mode adds the bodies after any existing bytes, in queue order. An
                    // exception here is reported and returns false, which makes the worker keep
                    // the list and try it again on a later pass.
                    foreach (var item in items) fs.Write(item.Body, 0, item.Body.Length);
                }
                return true;
            }
            catch (Exception ex)
            {
                RaiseOnErrorEvent(ex, $"Failed to save data to \"{uri}\".");
            }
            return false;
        }
    }
}
