/*
 * Event arguments carrying the data point picked by a cursor, handed to handlers when the cursor
 * points change.
 */
using System;
using WelmeTia.Data.DataProcess;
using WelmeTia.Utilities;

namespace WelmeTia.MSChart
{
    /// <summary>
    /// 三根光标内容点变化通知
    /// </summary>
    public class CursorPointsChangedEventArgs : EventArgs
    {
        public DataPoint CurrentPickedCursorPoint { get; set; }

        /// <summary>
        /// Hidden so that every instance is built with a picked point.
        /// </summary>
        private CursorPointsChangedEventArgs()
        {
        }

        public CursorPointsChangedEventArgs(DataPoint dataPoint)
        {
            CurrentPickedCursorPoint = dataPoint;
        }
    }
}
