/*
 * Holds an ordered command list for a run sequence plus naming and date metadata, and exposes it
 * as a collection: count, enumeration and indexed reads go straight to the list, while indexed
 * writes are passed to RunSequenceTools.UpdateACommand with this sequence and the index.
 */
using System.Collections;
using WelmeTia;

namespace WelmeTia.Devices.Sequence
{
    public abstract class BaseRunSequence : BaseDevice26002700, IEnumerable
    {
        internal List<Command> SequenceList { get; } = new List<Command>();
        /// <summary>
        /// 0 until a command raises it to its end time.
        /// </summary>
        internal double SequenceStopTime { get; set; } = 0;
        public string SequenceName { get; set; } = "";
        public Types.MFCType CurrentlyUsing2600MFCType { get; set; } = Types.MFCType.MFC500;
        /// <summary>
        /// These initializers run at construction, so the start time and both date strings record
        /// when the object was made, formatted in the current culture.
        /// </summary>
        protected DateTime StartTimeOfSequence { get; set; } = DateTime.Now;
        protected double CurrentCounter { get; set; } = 0;
        protected string CreateDate { get; set; } = DateTime.Now.ToString();
        protected string ModifiedDate { get; set; } = DateTime.Now.ToString();
        protected string Description { get; set; } = "";
        protected string RevWho { get; set; } = "";
        protected string InstrumentNameFor2700ETFX { get; set; } = "";
        protected string MethodNameFor2700ETFX { get; set; } = "";
        protected string LevelNameFor2700ETFX { get; set; } = "";

        public BaseRunSequence(Types.InstrumentTypeOf26002700 instruType) : base(instruType)
        {

        }

        public int Count
        {
            get { return SequenceList.Count; }
        }

        /// <summary>
        /// The enumerator is non-generic, so a foreach loop yields object unless its loop variable
        /// is typed as Command.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return SequenceList.GetEnumerator();
        }

        public Command this[int index]
        {
            get
            {
                // An index outside 0 to Count minus 1 throws from the list itself.
                return SequenceList[index];
            }
            set
            {
                RunSequenceTools.UpdateACommand(this, index, value);
            }
        }

        public Types.AutosampleMoveBehavior GetAutosampleMoveBehavior(int cmdIndex)
        {
            return Types.GetAutosampleMoveBehavior(this, cmdIndex);
        }
    }
}
