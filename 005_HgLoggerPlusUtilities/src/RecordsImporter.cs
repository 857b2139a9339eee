/*
 * Runs queued records against one SQLite database in three passes: dropping records that already
 * exist, filling the measurement link of sensor records from a lookup, and inserting records in a
 * single transaction. Each pass drains ImportQueue with TryDequeue until the queue is empty or
 * cancellation is requested. Records a pass keeps are put back by RestoreRecords ahead of any
 * records left in the queue, so later passes see the same order. The SQL and its parameters come
 * from each record's own methods. The async forms run the sync ones on the thread pool.
 */
using DocumentFormat.OpenXml;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Threading;
using System.Threading.Tasks;


namespace HgLoggerPlusUtilities
{
    public class RecordsImporter : ImporterAbstract
    {
        public RecordsImporter(string dataConnectionString) : base(dataConnectionString)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public override void AddARecord(RecordAbstract record)
        {
            // add the record to the import queue
            ImportQueue.Enqueue(record);
        }

        /// <summary>
        /// A null list is ignored; otherwise records are queued in list order.
        /// </summary>
        public override void AddRecords(IList<RecordAbstract> records)
        {
            if (records == null)
            {
                return;
            }

            foreach (RecordAbstract record in records)
            {
                this.AddARecord(record);
            }
        }

        public async override Task<int> CheckRecordsDuplicationAsync()
        {
            return await CheckRecordsDuplicationAsync(new CancellationTokenSource().Token);
        }

        /// <summary>
        /// The token is not passed to Task.Run, so it is only checked inside the dequeue loop.
        /// </summary>
        public async override Task<int> CheckRecordsDuplicationAsync(CancellationToken token)
        {
            return await Task.Run(() => {
                return CheckRecordsDuplication(token);
            });
        }

        public override int CheckRecordsDuplication()
        {
            return CheckRecordsDuplication(new CancellationTokenSource().Token);
        }

        /// <summary>
        /// Returns how many records are kept as new: those whose duplicate query returned no row,
        /// plus those that need no check. A record whose query finds a row is discarded; one whose
        /// query throws is kept but not counted. Example: with five queued, two found, one error
        /// and two not found, this returns 2 and the queue holds 3.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public override int CheckRecordsDuplication(CancellationToken token)
        {
            int reVal = 0;

            SQLiteConnection conn = new SQLiteConnection(this.ConnectionString);
            conn.Open();

            if (conn == null)
            {
                return reVal;
            }

            SQLiteCommand cmd = new SQLiteCommand(conn);
            ConcurrentQueue<RecordAbstract> newRecords = new ConcurrentQueue<RecordAbstract>();

            while (true)
            {
                // Stops on cancellation or an empty queue; records still queued stay there and end
                // up after the kept ones.
                if (token.IsCancellationRequested || !this.ImportQueue.TryDequeue(out RecordAbstract? record))
                {
                    break;
                }

                if (record.NeedsDuplicationCheck)
                {
                    cmd.CommandText = record.GenerateDuplicationCheckSQL();
                    record.SetSQLParameters(cmd.Parameters);

                    try
                    {
                        SQLiteDataReader reader = cmd.ExecuteReader();

                        // No row back means no existing copy was found in the database.
                        if (!reader.Read())
                        {
                            newRecords.Enqueue(record);

                            reVal++;
                        }

                        reader?.Close();
                        reader?.Dispose();
                    }
                    catch (Exception err)
                    {
                        newRecords.Enqueue(record);
                    }
                }
                else
                {
                    newRecords.Enqueue(record);

                    reVal++;
                }
            }

            // Kept records go back to the head of the queue, so the next pass handles them first.
            cmd?.Dispose();
            this.RestoreRecords(newRecords);
            conn?.Close();
            conn?.Dispose();

            return reVal;
        }

        /// <summary>
        /// The token comes from an unshared source, so this import cannot be cancelled.
        /// </summary>
        public async override Task<int> StartImportingAsync()
        {
            return await StartImportingAsync(new CancellationTokenSource().Token);
        }

        public async override Task<int> StartImportingAsync(CancellationToken token)
        {
            return await Task.Run(() => {
                return StartImporting(token);
            });
        }

        public override int StartImporting()
        {
            return StartImporting(new CancellationTokenSource().Token);
        }

        /// <summary>
        /// Inserts queued records in one transaction and returns how many inserts succeeded. An
        /// insert that throws is skipped and not counted, and it is not put back once the
        /// transaction commits. On cancellation, or on an exception outside a single insert,
        /// everything is rolled back, every dequeued record is restored to the head of the queue
        /// and 0 is returned.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public override int StartImporting(CancellationToken token)
        {
            int importedCount = 0;
            List<RecordAbstract> dequeued = new List<RecordAbstract>();

            using (SQLiteConnection conn = new SQLiteConnection(this.ConnectionString))
            {
                conn.Open();


                // insert each record
                using (SQLiteTransaction transaction = conn.BeginTransaction())
                {
                    using (SQLiteCommand cmd = new SQLiteCommand(conn))
                    {
                        try
                        {
                            while (true)
                            {
                                if (token.IsCancellationRequested || !this.ImportQueue.TryDequeue(out RecordAbstract? record))
                                {
                                    break;
                                }

                                // Recorded before the insert so that a rollback can restore every
                                // record taken from the queue, inserted or not.
                                dequeued.Add(record);
                                cmd.CommandText = record.GenerateInsertSQL();
                                record.SetSQLParameters(cmd.Parameters);

                                try
                                {
                                    cmd.ExecuteNonQuery();
                                    importedCount++;
                                }
                                catch (Exception err)
                                {
                                }
                            }

                            // roll back 
                            if (token.IsCancellationRequested)
                            {
                                // Cancellation is checked again after the loop, so a request that
                                // arrives even after the queue emptied still rolls back the whole
                                // batch.
                                importedCount = 0;
                                transaction?.Rollback();
                                this.RestoreRecords(dequeued);
                            }
                            else
                            {
                                transaction?.Commit();
                            }
                        }
                        catch (Exception err)
                        {
                            // It will stop all following import opterations.
                            importedCount = 0;
                            // The rollback undoes the inserts already made, so the restored
                            // records are not left behind in the database.
                            transaction?.Rollback();
                            this.RestoreRecords(dequeued);
                        }
                    }

                }

                conn?.Close();
            }

            return importedCount;
        }

        public async override Task<int> CheckAndRebuildJoinRelationAsync()
        {
            return await CheckAndRebuildJoinRelationAsync(new CancellationTokenSource().Token);
        }

        public async override Task<int> CheckAndRebuildJoinRelationAsync(CancellationToken token)
        {
            return await Task.Run(() => {
                return CheckAndRebuildJoinRelation(token);
            });
        }

        public override int CheckAndRebuildJoinRelation()
        {
            return CheckAndRebuildJoinRelation(new CancellationTokenSource().Token);
        }

        /// <summary>
        /// Keeps every record and returns how many RecordSensor records got IDMeasurement set from
        /// the first column of their join query's first row. Records that need no check, find no
        /// row, are not sensors or whose query throws are put back unchanged.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)]
        public override int CheckAndRebuildJoinRelation(CancellationToken token)
        {
            int reVal = 0;

            SQLiteConnection conn = new SQLiteConnection(this.ConnectionString);
            conn.Open();

            if (conn == null)
            {
                return reVal;
            }

            SQLiteCommand cmd = new SQLiteCommand(conn);
            ConcurrentQueue<RecordAbstract> newRecords = new ConcurrentQueue<RecordAbstract>();

            while (true)
            {
                if (token.IsCancellationRequested || !this.ImportQueue.TryDequeue(out RecordAbstract? record))
                {
                    break;
                }

                if (!record.NeedsJoinRelationCheck)
                {
                    newRecords.Enqueue(record);
                }
                else
                {
                    cmd.CommandText = record.GenerateJoinRelationCheckSQL();
                    record.SetSQLParameters(cmd.Parameters);

                    try
                    {
                        SQLiteDataReader reader = cmd.ExecuteReader();

                        // Only the first row is read; any further matching rows are ignored.
                        if (reader.Read())
                        {
                            if (record is RecordSensor)
                            {
                                ((RecordSensor)record).IDMeasurement = reader.GetGuid(0);
                                newRecords.Enqueue(record);

                                reVal++;
                            }
                            else
                            {
                                newRecords.Enqueue(record);
                            }
                        }
                        else
                        {
                            newRecords.Enqueue(record);
                        }

                        reader?.Close();
                        reader?.Dispose();
                    }
                    catch (Exception err)
                    {
                        newRecords.Enqueue(record);
                    }
                }
            }

            cmd?.Dispose();
            this.RestoreRecords(newRecords);
            conn?.Close();
            conn?.Dispose();

            return reVal;
        }

        /// <summary>
        /// Builds a new queue of the given records followed by whatever is still in ImportQueue,
        /// then swaps it in. Example: kept records A and B, with C still queued, give A, B, C.
        /// </summary>
        private void RestoreRecords(IEnumerable<RecordAbstract> records)
        {
            ConcurrentQueue<RecordAbstract> restored = new ConcurrentQueue<RecordAbstract>(records);
            while (this.ImportQueue.TryDequeue(out RecordAbstract? rest))
            {
                restored.Enqueue(rest);
            }
            this.ImportQueue = restored;
        }
    }
}
