/*
 * Deletes rows from a SQLite data database in one of two ways. The first deletes from one named
 * table for one connection name, with an optional extra condition. The second deletes from the
 * Sensors, Readings and Measurements tables every row whose connection name is not listed in
 * SerialConnections of a separate config database, or whose time column is null or out of range.
 * Each purge runs in a transaction, reports its outcome through an event and returns a row count.
 */
using System.Data.SQLite;
using System.Text;

namespace HgLoggerPlusUtilities
{
    public class PurgeDataTable
    {
        /// <summary>
        /// Raised by PurgeAsync with the outcome once its delete has run or failed.
        /// </summary>
        public event EventHandler<PurgeDatabaseRowsFinishedEventArge>? PurgeFinishedEvent;

        /// <summary>
        /// Raised by PurgeUnreachableRecordsAsync with an empty table name when its work ends,
        /// including when no connections are configured.
        /// </summary>
        public event EventHandler<PurgeDatabaseRowsFinishedEventArge>? PurgeUnreachableRowsFinishedEvent;

        protected virtual void RaisePurgeFinishedEvent(bool succeeded, string extraInfo, int rowsHaveBeenPurged, string tableName)
        {

            PurgeFinishedEvent?.Invoke(this, new PurgeDatabaseRowsFinishedEventArge(succeeded, extraInfo, rowsHaveBeenPurged, tableName));
        }

        protected virtual void RaiseUnreachableRowsFinishedEvent(bool succeeded, string extraInfo, int rowsHaveBeenPurged, string tableName)
        {

            PurgeUnreachableRowsFinishedEvent?.Invoke(this, new PurgeDatabaseRowsFinishedEventArge(succeeded, extraInfo, rowsHaveBeenPurged, tableName));
        }

        /// <summary>
        /// Hidden so that both connection strings must be given.
        /// </summary>
        private PurgeDataTable()
        {
        }

        public PurgeDataTable(string configConnectionString, string dataConnectionString)
        {
            this.ConfigConnectionString = configConnectionString;
            this.DataConnectionString = dataConnectionString;
        }

        public string ConfigConnectionString { get; set; }
        public string DataConnectionString { get; set; }

        private string GenerateSQL(string dataTabeName, string sqlCondition)
        {
            if (string.IsNullOrWhiteSpace(sqlCondition))
            {
                return $"DELETE FROM {dataTabeName} WHERE Name = @connectionName";
            }

            return $"DELETE FROM {dataTabeName} WHERE Name = @connectionName AND {sqlCondition}";
        }

        private static void AddConnectionNameParameters(SQLiteCommand cmd, IList<string> connectionNames)
        {
            for (int i = 0; i < connectionNames.Count; i++)
            {
                cmd.Parameters.AddWithValue("@name" + i, connectionNames[i]);
            }
        }

        /// <summary>
        /// Passes a token from a fresh source that nothing else holds, so this overload cannot be
        /// cancelled.
        /// </summary>
        public async Task<int> PurgeAsync(string dataTabeName, string connectionName, string sqlCondition)
        {
            CancellationTokenSource source;

            source = new CancellationTokenSource();
            return await PurgeAsync(dataTabeName, connectionName, sqlCondition, source.Token);
        }

        /// <summary>
        /// Returns the deleted row count, or 0 when the delete or commit throws. Exceptions from
        /// opening the connection are not caught here and reach the caller.
        /// </summary>
        public async Task<int> PurgeAsync(string dataTabeName, string connectionName, string sqlCondition,
            CancellationToken cancellationToken)
        {
            int rowsHaveBeenPurged = -1;

            using (SQLiteConnection conn = new SQLiteConnection(this.DataConnectionString))
            {
                conn.Open();

                if (conn == null)
                {
                    this.RaisePurgeFinishedEvent(false, "Invalid Database connection string: '" + this.DataConnectionString + "'", 0, dataTabeName);

                    return rowsHaveBeenPurged;
                }

                // The delete runs inside a transaction, so a failure rolls back every row it
                // touched.
                using (SQLiteTransaction? transaction = conn?.BeginTransaction())
                {
                    try
                    {
                        SQLiteCommand cmd;

                        cmd = conn.CreateCommand();
                        cmd.CommandText = this.GenerateSQL(dataTabeName, sqlCondition);
                        cmd.Parameters.AddWithValue("@connectionName", connectionName);

                        rowsHaveBeenPurged = await cmd.ExecuteNonQueryAsync(cancellationToken);

                        transaction?.Commit();

                        this.RaisePurgeFinishedEvent(true, $"Succeeded to purge {rowsHaveBeenPurged} rows of records from table {dataTabeName}.", rowsHaveBeenPurged, dataTabeName);
                    }
                    catch (Exception err)
                    {
                        // On any error the count is reported as 0, and the failure event carries
                        // the full exception text before the rollback.
                        rowsHaveBeenPurged = 0;

                        this.RaisePurgeFinishedEvent(false, "Failed to purge data from " + dataTabeName + " due to:\r\n" + err.ToString(), rowsHaveBeenPurged, dataTabeName);
                        transaction?.Rollback();
                    }
                }

                conn?.Close();
            }

            return rowsHaveBeenPurged;
        }

        public async Task<int> PurgeUnreachableRecordsAsync()
        {
            // The token comes from an unshared source, so this call runs to completion.
            return await PurgeUnreachableRecordsAsync(new CancellationTokenSource().Token);
        }

        /// <summary>
        /// Returns the total rows deleted from the three tables, or 0 if any delete throws. All
        /// three deletes share one transaction and are rolled back together.
        /// </summary>
        public async Task<int> PurgeUnreachableRecordsAsync(CancellationToken cancellationToken)
        {
            int reVal = 0;

            using (SQLiteConnection connConfig = new SQLiteConnection(this.ConfigConnectionString))
            {
                connConfig.Open();

                // dump all existing connections.
                using (SQLiteDataReader configReader = new SQLiteCommand("SELECT Name FROM SerialConnections", connConfig).ExecuteReader())
                {
                    // The config reader stays open while the data connection is used, because
                    // names are read row by row while the condition is built.
                    using (SQLiteConnection connData = new SQLiteConnection(this.DataConnectionString))
                    {
                        connData.Open();

                        StringBuilder sbConditions = new StringBuilder();
                        List<string> connectionNames = new List<string>();

                        while (configReader.Read())
                        {
                            // The placeholder index is taken before the name is added, so the
                            // first name gets @name0, matching AddConnectionNameParameters.
                            string parameterName = "@name" + connectionNames.Count;

                            connectionNames.Add(configReader.GetString(0));

                            // For two configured connections this builds ' Name <> @name0  AND
                            // Name <> @name1 '.
                            if (sbConditions.Length < 1)
                            {
                                sbConditions.Append($" Name <> {parameterName} ");
                            }
                            else
                            {
                                sbConditions.Append($" AND Name <> {parameterName} ");
                            }
                        }

                        // With no configured connections nothing is deleted, not even rows with
                        // null or out-of-range times, and success with 0 rows is reported.
                        if (sbConditions.Length > 0)
                        {
                            using (SQLiteTransaction? transaction = connData?.BeginTransaction())
                            {
                                try
                                {
                                    // AND binds tighter than OR. A row is therefore deleted when
                                    // its name matches none of the configured connections, or when
                                    // its time is null or at or beyond the tick values of
                                    // DateTime.MinValue or DateTime.MaxValue.
                                    SQLiteCommand cmdSensors = new SQLiteCommand($"DELETE FROM Sensors WHERE {sbConditions.ToString()} OR ComputerRxTimeLocal Is NULL " +
                                        $"OR ComputerRxTimeLocal <= {DateTime.MinValue.Ticks} OR ComputerRxTimeLocal >= {DateTime.MaxValue.Ticks}",
                                        connData);
                                    AddConnectionNameParameters(cmdSensors, connectionNames);
                                    reVal += await cmdSensors.ExecuteNonQueryAsync(cancellationToken);

                                    // Same rule for Readings, keyed on InstrumentRxTimeLocal.
                                    SQLiteCommand cmdReadings = new SQLiteCommand($"DELETE FROM Readings WHERE {sbConditions.ToString()} OR InstrumentRxTimeLocal Is NULL " +
                                        $"OR InstrumentRxTimeLocal <= {DateTime.MinValue.Ticks} OR InstrumentRxTimeLocal >= {DateTime.MaxValue.Ticks}",
                                        connData);
                                    AddConnectionNameParameters(cmdReadings, connectionNames);
                                    reVal += await cmdReadings.ExecuteNonQueryAsync(cancellationToken);

                                    // Same rule for Measurements, keyed on InstrumentTime.
                                    SQLiteCommand cmdMeasurements = new SQLiteCommand($"DELETE FROM Measurements WHERE {sbConditions.ToString()} OR InstrumentTime Is NULL " +
                                        $"OR InstrumentTime <= {DateTime.MinValue.Ticks} OR InstrumentTime >= {DateTime.MaxValue.Ticks}",
                                        connData);
                                    AddConnectionNameParameters(cmdMeasurements, connectionNames);
                                    reVal += await cmdMeasurements.ExecuteNonQueryAsync(cancellationToken);

                                    // send finished event.
                                    this.RaiseUnreachableRowsFinishedEvent(true, $"Succeeded to delete {reVal} rows of unreachable records.", reVal, "");

                                    transaction?.Commit();
                                }
                                catch (Exception err)
                                {
                                    // Any failure resets the total to 0, so callers never see a
                                    // partial count from the rolled-back deletes.
                                    reVal = 0;

                                    // send finished event.
                                    this.RaiseUnreachableRowsFinishedEvent(false, "Failed to purge unreachable data due to:\r\n" + err.ToString(), reVal, "");

                                    transaction?.Rollback();
                                }
                            }
                        }
                        else
                        {
                            reVal = 0;

                            // send finished event.
                            this.RaiseUnreachableRowsFinishedEvent(true, $"Succeeded to delete {reVal} rows of unreachable records.", reVal, "");
                        }

                        connData?.Close();
                    }
                }

                connConfig?.Close();
            }

            return reVal;
        }
    }
}
