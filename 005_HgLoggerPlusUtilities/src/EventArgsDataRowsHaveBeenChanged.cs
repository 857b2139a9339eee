/*
 * Event arguments that carry a count of changed data rows, plus a matching handler delegate type.
 */
using System;

namespace HgLoggerPlusUtilities {
  public class EventArgsDataRowsHaveBeenChanged: EventArgs {
    /// <summary>
    /// Stays zero after construction until whoever raises the event assigns it.
    /// </summary>
    public int RowsHaveBeenChanged;

    public EventArgsDataRowsHaveBeenChanged() { }

    public delegate void OnDataRowsHaveBeenChangedDelegate(object sender, EventArgsDataRowsHaveBeenChanged e);
  }
}
