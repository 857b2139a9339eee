/*
 * Base for one worksheet entry. Derived types run or cancel it, report its state, and convert it
 * to and from JSON and to Excel rows, while this class keeps the sample and rinse positions,
 * readings, scan results and a time-stamped run log. The control sequence that is actually run is
 * built on demand from the ETF sequence plus any extra AD12 scans defined for the worksheet. Items
 * order by SortId from highest to lowest.
 */
using System.Collections;
using WelmeTia.Data.DataProcess;
using WelmeTia.Devices.AS;
using WelmeTia.Devices.Data26002700;
using WelmeTia.Devices.DataFrame;
using WelmeTia.Devices.Sequence;
using static WelmeTia.Devices.Types;

namespace WelmeTia.Devices.Data26002700
{
    public abstract class SyrelorWorksheetItem : IComparable<SyrelorWorksheetItem>, ICloneable
    {
        public SyrelorWorksheetItemType ItemType;

        public abstract bool Run();
        public abstract bool Cancel();
        public abstract bool IsRunning { get; }
        public abstract bool IsFinished { get; }
        public abstract bool IsValidRow { get; }
        public abstract bool IsFinishedRow { get; }

        public abstract string GenerateJSON_RowHeader();
        /// <summary>
        /// It will generate JSON row or rows. One or multiple row(s), depend on the content. e.g: Cup, Vial.
        /// </summary>
        public abstract string GenerateJSON_Row();
        public abstract string GenerateJSON_RowTemplateWithSamplePosition();
        public abstract string GenerateJSON_RowTemplateWithoutSamplePosition();
        public abstract bool ImportJSON(string import);
        /// <summary>
        /// it will generate a row of header, just only for Excel file. 
        /// </summary>
        public abstract DocumentFormat.OpenXml.Spreadsheet.Row GenerateExcel_RowHeader();
        /// <summary>
        /// It will generate a row for the Excel file.
        /// </summary>
        public abstract DocumentFormat.OpenXml.Spreadsheet.Row GenerateExcel_Row();

        public abstract object Clone();

        /// <summary>
        /// Internal, so only code in this assembly can attach the log and counting handlers.
        /// </summary>
        internal EventHandler<WorksheetRunLogEventArgs>? OnRunLogComing { get; set; }
        internal EventHandler<SequenceCountingEventArgs>? OnSequenceCountingComing { get; set; }

        protected Dictionary<DateTime, StatusReturn>? InternalScanValues { get; set; }

        public RunSequence? ETF_ControlSequence { get; set; }

        /// <summary>
        /// Null when no ETF sequence is set. Otherwise each read clones that sequence and appends
        /// the command of every extra scan that has one, in list order, so a new sequence object is
        /// built on every access.
        /// </summary>
        public RunSequence? Actual_ControlSequence
        {
            get
            {
                if (ETF_ControlSequence == null)
                    return null;

                RunSequence actualSequence = (RunSequence)ETF_ControlSequence.Clone();
                foreach (ExtraAD12Scan extraAD12Scan in ExtraAD12ScansDefinitionOfWorksheet)
                {
                    if (extraAD12Scan != null && extraAD12Scan.AD12Command is not null)
                        RunSequenceTools.AddACommand(actualSequence, extraAD12Scan.AD12Command);
                }
                return actualSequence;
            }
        }

        public DateTime StartRunDateTime { get; set; }
        public DateTime EndRunDateTime { get; set; }

        public virtual void AddARunLog(string runLog)
        {
            if (!string.IsNullOrWhiteSpace(runLog))
            {
                DateTime stamp = DateTime.Now;
                // A stamp that is already taken is moved forward one tick until it is free. Two
                // entries logged in the same tick therefore stay distinct keys and keep their
                // order, for example T and T plus one tick.
                while (RunLog.ContainsKey(stamp))
                    stamp = stamp.AddTicks(1);
                RunLog.Add(stamp, runLog);
            }
        }

        /// <summary>
        /// Entries are sorted by stamp and written as stamp - text. The default format drops
        /// fractions of a second, so entries in the same second show the same time but keep their
        /// order.
        /// </summary>
        public virtual IList<string> GetRunLog(string dateTimeFormat = "yyyy-MM-dd HH:mm:ss")
        {
            List<KeyValuePair<DateTime, string>> sortedRunLog = RunLog.OrderBy(a => a.Key).ToList();
            List<string> sortedRunLogTextList = new List<string>();
            foreach (KeyValuePair<DateTime, string> item in sortedRunLog)
            {
                sortedRunLogTextList.Add(item.Key.ToString(dateTimeFormat) + " - " + item.Value);
            }

            return sortedRunLogTextList;
        }

        /// <summary>
        /// Compares other against this, which reverses the usual order, so SortId 5 sorts ahead of
        /// 2; a null other gives 1.
        /// </summary>
        public int CompareTo(SyrelorWorksheetItem? other)
        {
            if (other != null)
                return (other.SortId).CompareTo(this.SortId);
            else
                return 1;
        }

        protected DataPoints InternalRawData { get; set; } = new DataPoints();

        /// <summary>
        /// Created fresh for every instance and never reassigned.
        /// </summary>
        public Guid Id { get; } = Guid.NewGuid();

        public int SortId { get; set; } = 0;

        public string SampleID { get; set; } = "";

        public SamplePosition SamplePosition { get; set; } = new SamplePosition();

        public SamplePosition RinsePosition { get; set; } = new SamplePosition();

        public List<double> AD24_Readings { get; set; } = new List<double>();

        public List<StatusReturn> AD12ScanResults { get; set; } = new List<StatusReturn>();

        public List<ExtraAD12Scan> ExtraAD12ScansDefinitionOfWorksheet { get; set; } = new List<ExtraAD12Scan>();

        /// <summary>
        /// Keyed by timestamp; AddARunLog keeps the keys unique.
        /// </summary>
        protected virtual Dictionary<DateTime, string> RunLog { get; } = new Dictionary<DateTime, string>();

        /// <summary>
        /// Protected, so instances come only from derived types.
        /// </summary>
        protected SyrelorWorksheetItem()
        {
        }
    }
}
