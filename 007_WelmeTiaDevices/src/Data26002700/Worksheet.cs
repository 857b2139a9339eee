global using DocumentFormat.OpenXml;
global using DocumentFormat.OpenXml.Spreadsheet;

global using WelmeTia.Devices.Data26002700;
global using WelmeTia.Devices.DataFrame;
global using WelmeTia.Devices.Sequence;
using DocumentFormat.OpenXml.Packaging;

namespace WelmeTia.Devices.Data26002700
{
    /// <summary>
    /// Base for runnable sample worksheets. Id is read-only and assigned only inside this type.
    /// </summary>
    public abstract class SyrelorWorksheet : ICloneable
    {
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private readonly Guid _id;
        public Guid Id => _id;

        public int SortId { get; set; }
        public string WorksheetId { get; set; }

        /// <summary>
        /// The project named information may add by user interface or import from the excel file.
        /// </summary>
        public abstract SyrelorWorksheetHeader Header { get; }

        public abstract List<SyrelorWorksheetItem> Items { get; }        

        public abstract DateTime StartRunDateTime { get; }
        public abstract DateTime EndRunDateTime { get; }

        public abstract SpreadsheetDocument ExportToExcel();

        public abstract string ExportToJSON();
        public abstract bool ImportFromJSON(string import);

        public List<ExtraAD12Scan> ExtraScansDefinitionOfWorksheet { get; set; } = new List<ExtraAD12Scan>();

        /// <summary>
        /// Sorts Items in place before reading the logs, so calling this also reorders the
        /// worksheet items.
        /// </summary>
        public virtual IList<string> GetRunLog()
        {
            Items.Sort();
            List<string> RunLog = new List<string>();
            foreach (var item in Items)
            {
                // Every item uses the same sortable timestamp format, so the joined log stays in
                // time order.
                RunLog.AddRange(item.GetRunLog("yyyy-MM-dd HH:mm:ss"));
            }
            return RunLog;
        }

        public abstract bool Run(RunSequence extraSeq);        
        public abstract bool Run(int beginRowIndex, int endRowIndex, RunSequence extraSeq);
        public abstract bool RunARow(int rowIndex, RunSequence extraSeq);
        
        public abstract bool Pause();
        public abstract bool Resume(RunSequence extraSeq);

        public abstract bool IsRunning { get; }
        public abstract bool IsFinished { get; }


        ///<summary>
        /// Gets or sets the EPA method type of this worksheet.
        ///</summary>
        public abstract Types.EPA_MethodType MethodType { get; protected set; }

        /// <summary>
        /// Determine if this sheet is full invial mode, if so the warning irregular message may not show, because the sample will be used up.
        /// </summary>
        public abstract bool IsInvial { get; }
        public abstract EPAQC_Parameters QC_Parameters { get; }

        public abstract object Clone();
    }

    public abstract class SyrelorWorksheetHeader
    {
        /// <summary>
        /// Generate the excel worksheet file.
        /// </summary>
        /// <returns>Excel worksheet file instance.</returns>
        public abstract IList<Row> GenerateExcel_Rows();

        public abstract string GenerateJSON();
        public abstract bool ImportJSON(string import);
    }
}
