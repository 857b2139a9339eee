/*
 * Carries a purge outcome to event listeners: a success flag, message text, row count and table
 * name, which is empty for the unreachable-records purge.
 */
using System;

namespace HgLoggerPlusUtilities
{
    public class PurgeDatabaseRowsFinishedEventArge : EventArgs
    {
        public bool Succeeded;
        public string ExtraInformation;
        public int RowsHaveBeenPurged;
        public string TableName;

        public PurgeDatabaseRowsFinishedEventArge(bool succeeded, string extraInfo, int rowsHaveBeenPurged, string tableName)
        {
            this.Succeeded = succeeded;
            this.ExtraInformation = extraInfo;
            this.RowsHaveBeenPurged = rowsHaveBeenPurged;
            this.TableName = tableName;
        }
    }
}
