using System;
using System.Data.SQLite;

namespace HgLoggerPlusUtilities
{
    /// <summary>
    /// One row of the data database (Readings, Measurements, Sensors) as the importer and the
    /// exporter handle it: the SQL to insert it, to find a duplicate of it and to find the row it
    /// joins, and its line in the text export.
    /// </summary>
    public abstract class RecordAbstract
    {
        protected RecordAbstract(string connectionName, bool needsDuplicationCheck)
        {
            ConnectionName = connectionName;
            NeedsDuplicationCheck = needsDuplicationCheck;
        }

        /// <summary>
        ///     Row ID, written as 32 hex digits
        /// </summary>
        public Guid ID { get; set; } = Guid.NewGuid();

        public string ConnectionName { get; set; }

        public bool NeedsDuplicationCheck { get; set; }

        public bool NeedsJoinRelationCheck { get; set; }

        public virtual string GenerateInsertSQL() => "";

        /// <summary>
        ///     A query that returns a row when this record is already stored
        /// </summary>
        public virtual string GenerateDuplicationCheckSQL() => "";

        /// <summary>
        ///     A query whose first column is the ID of the row this record joins
        /// </summary>
        public virtual string GenerateJoinRelationCheckSQL() => "";

        /// <summary>
        ///     Gives the command the values that this record's SQL names as parameters
        /// </summary>
        public virtual void SetSQLParameters(SQLiteParameterCollection parameters) => parameters.Clear();

        public abstract string GenerateOriginalTextOutputLine();

        public virtual string GenerateOriginalTextOutputHeader() => "";
    }
}
