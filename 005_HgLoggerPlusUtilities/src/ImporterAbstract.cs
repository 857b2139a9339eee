/*
 * Base for importers that buffer records in a thread-safe queue and then process them against the
 * database named by the connection string. Derived classes fill ImportQueue through AddARecord or
 * AddRecords, then run a duplicate check, a join-relation check and the import. Each of these has
 * sync and async forms with optional cancellation, and each returns a count.
 */
using System.Collections.Concurrent;

namespace HgLoggerPlusUtilities
{
    public abstract class ImporterAbstract
    {
        protected string ConnectionString { get; set; }

        protected ConcurrentQueue<RecordAbstract> ImportQueue = new ConcurrentQueue<RecordAbstract>();

        /// <summary>
        /// Reads the live queue size, so it drops while a pass drains the queue and rises again
        /// when records are put back.
        /// </summary>
        public int TotalRecords { get { return ImportQueue.Count; } }

        private ImporterAbstract() { }

        public ImporterAbstract(string connectionString)
        {
            this.ConnectionString = connectionString;
        }

        public abstract void AddRecords(IList<RecordAbstract> records);
        public abstract void AddARecord(RecordAbstract record);

        public abstract int StartImporting();

        public abstract int StartImporting(CancellationToken token);

        public abstract Task<int> StartImportingAsync();

        public abstract Task<int> StartImportingAsync(CancellationToken token);

        public abstract int CheckRecordsDuplication();

        public abstract int CheckRecordsDuplication(CancellationToken token);

        public abstract Task<int> CheckRecordsDuplicationAsync();

        public abstract Task<int> CheckRecordsDuplicationAsync(CancellationToken token);

        public abstract int CheckAndRebuildJoinRelation();

        public abstract int CheckAndRebuildJoinRelation(CancellationToken token);

        public abstract Task<int> CheckAndRebuildJoinRelationAsync();

        public abstract Task<int> CheckAndRebuildJoinRelationAsync(CancellationToken token);
    }
}
