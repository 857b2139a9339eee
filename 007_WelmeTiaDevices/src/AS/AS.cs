/*
 * Models the AIM 3200, 3300 and 3600 autosamplers. AutoSampler holds the per-model limit tables,
 * the standards, sample and wash-station racks, the mat and the error text table, while
 * AS_AIM3000Series turns requests into text commands ending in a carriage return and parses the
 * device's OK/ERR replies. Racks come either from rack-type lists, which RackFactory turns into
 * Rack objects and MatFactory into a mat, or straight from a given Mat. Sample moves are routed by
 * rack index to the wash-station rack, a standards rack or a sample rack, and that rack builds the
 * actual command. Each parse of a string reply fills its out parameters and raises exactly one
 * assigned handler, either an error category or success.
 */
using System.Globalization;
using System.Runtime.CompilerServices;

namespace WelmeTia.Devices.AS
{
    /// <summary>
    /// Abstract base: derived classes supply command text and reply parsing, while this class keeps
    /// rack lists, model limits and the error table.
    /// </summary>
    public abstract class AutoSampler
    {
        /// <summary>
        /// Values 0 to 2 also serve as indexes into the per-model tables below, in the same order
        /// as _AutoSamplerModelList.
        /// </summary>
        public enum AutoSamplerModel
        {
            AIM3200 = 0,
            AIM3300,
            AIM3600,
        }

        /// <summary>
        /// Device error codes fall in two runs, 0 to 25 and 100 to 106. Beginning, Divider1,
        /// Divider2 and Ending are aliases that mark the ends of those runs for
        /// GetErrorInformation.
        /// </summary>
        public enum ErrorNumber
        {
            Beginning = 0,
            NoError = 0,
            ElectronicsError = 1,
            ProgramMemoryChecksumError = 2,
            ConfigurationMemoryChecksumError = 3,
            RAMTestError = 4,
            AxisInitialisationError = 5,
            X_AxisPositionErrorCollisionWasDetected = 6,
            Y_AxisPositionErrorCollisionWasDetected = 7,
            Z_AxisPositionErrorCollisionWasDetected = 8,
            Reserved1 = 9,
            Reserved2 = 10,
            X_AxisMovementError = 11,
            Y_AxisMovementError = 12,
            Z_AxisMovementError = 13,
            Reserved3 = 14,
            Reserved4 = 15,
            InvalidCommand = 16,
            InvalidNumberOfParameters = 17,
            ParameterOutOfRange = 18,
            InvalidConfigurationVariable = 19,
            SpecifiedConfigurationValueOutOfRange = 20,
            EnvelopeError = 21,
            EEPROMReadError = 22,
            EEPROMWriteError = 23,
            TimedMoveError = 24,
            ProfileLengthError = 25,
            Divider1 = 25,
            Divider2 = 100,
            RackNumberError = 100,
            SampleNumberError = 101,
            MatTypeError = 102,
            RackTypeError = 103,
            DiluterConfigurationError = 104,
            DiluterCommunicationError = 105,
            UnknownAutoSamplerError = 106,
            Ending = 106,
        }

        /// <summary>
        /// Set by SetMat, by the Mat constructor or by MatFactory, and stays null when the Mat
        /// constructor is given null.
        /// </summary>
        protected Mat MatSettings;
        /// <summary>
        /// Null until SetWashstationPosition is called; GetCommandMoveToSample passes it only to
        /// sample racks.
        /// </summary>
        public NeedlePosition? WashstationPosition { get; protected set; } = null;
        /// <summary>
        /// Single-position rack reached with rack index 0 and sample index 0; the rack-type
        /// constructor also adds it to the mat it builds.
        /// </summary>
        protected Rack WashStationRack = new Rack_WashStation_1_By_1();
        /// <summary>
        /// SetRackSettings keeps each type list index-aligned with its Rack list; the Mat
        /// constructor and SetMat fill only the Rack lists.
        /// </summary>
        protected List<Rack.AutoSamplerRackType> StandardsRackTypeSettings = new List<Rack.AutoSamplerRackType>();
        protected List<Rack> StandardRacks = new List<Rack>();
        protected List<Rack.AutoSamplerRackType> SampleRackTypeSettings = new List<Rack.AutoSamplerRackType>();
        protected List<Rack> SampleRacks = new List<Rack>();


        /// <summary>
        /// Being private, it cannot be chained to by subclasses, so they must use one of the two
        /// public constructors.
        /// </summary>
        private AutoSampler()
        {

        }

        public AutoSamplerModel CurrentAutoSamplerModel { get; protected set; }

        /// <summary>
        /// Only the model changes; racks and mat stay as they are, while the Max properties follow
        /// the new model at once.
        /// </summary>
        public void ChangeCurrentAutoSamplerModel(AutoSamplerModel autoSamplerModel) => CurrentAutoSamplerModel = autoSamplerModel;

        public abstract ASCommand GetCommandModelStatus();

        public abstract ASCommand GetCommandReset();

        public abstract ASCommand GetCommandMoveUp();

        public abstract ASCommand GetCommandMoveDown();

        public abstract ASCommand GetCommandWashStation();

        public abstract ASCommand GetCommandMoveToXYPosition(NeedlePosition position);

        public abstract ASCommand GetCommandMoveToSample(SamplePosition position);

        public abstract ASCommand GetCommandCurrentNeedlePosition();

        public abstract ASCommand GetCommandSetMat(Mat.AutoSamplerMatType matType = Mat.AutoSamplerMatType.FlatPackSampleMat);

        public abstract ASCommand GetCommandSetRack(int rackIndex, int waysOfRack);

        public abstract bool ParseResponse(string response, out string responseBody, out bool isError, out int errorNumber, out string errorInformation);

        public abstract bool ParseResponse(byte[] response, out string responseBody, out bool isError, out int errorNumber, out string errorInformation);

        public abstract bool ParsePositionReadResponse(byte[] response, out NeedlePosition position, out bool isError, out int errorNumber, out string errorInformation);

        /// <summary>
        /// The model is stored first because SetStandardRackTypes reads its limits. Standards types
        /// are always applied, so null or empty leaves no standards racks; sample types are applied
        /// only when non-empty. The mat is then built from the resulting lists plus the
        /// wash-station rack.
        /// </summary>
        public AutoSampler(AutoSamplerModel model, IList<Rack.AutoSamplerRackType> standardsRackSettings, IList<Rack.AutoSamplerRackType> sampleRackSettings)
        {
            this.CurrentAutoSamplerModel = model;
            SetStandardRackTypes(standardsRackSettings);
            if (sampleRackSettings != null && sampleRackSettings.Count > 0)
                SetSampleRackTypes(sampleRackSettings);
            MatSettings = MatFactory.Create(model, StandardRacks, SampleRacks, washStationRacks: new List<Rack> { WashStationRack });
        }

        /// <summary>
        /// Copies the mat's racks into this instance's lists, while the type-settings lists stay
        /// empty. With a null mat no racks are set and CurrentMat stays null.
        /// </summary>
        public AutoSampler(AutoSamplerModel model, Mat mat)
        {
            CurrentAutoSamplerModel = model;
            if (mat != null)
            {
                SetStandardRacks(mat.StandardRacks);
                SetSampleRacks(mat.SampleRacks);
                MatSettings = mat;
            }
        }
        public void SetWashstationPosition(NeedlePosition postion) => WashstationPosition = postion;


        /// <summary>
        /// AS_AIM3000Series starts it at (0,0,0); ParsePositionReadResponse returns positions
        /// through its out parameter and does not assign this property.
        /// </summary>
        public abstract NeedlePosition CurrentNeedlePostion { get; protected set; }

        private static readonly List<string> _AutoSamplerModelList = new List<string>() { "AIM 3200", "AIM 3300", "AIM 3600" };

        /// <summary>
        /// Returns a fresh copy on each call, so callers cannot change the shared list.
        /// </summary>
        public static List<string> AutoSamplerModelList
        {
            get { return new List<string>(_AutoSamplerModelList); }
        }

        /// <summary>
        /// Per-model tables indexed through AutoSamplerModelToInt. For example, AIM3600 (index 2)
        /// allows 7 sample racks and 22 standards ways, while AIM3200 allows 2 and 10.
        /// </summary>
        private static readonly List<int> _MaxNumberOfWashStationRack = new List<int>() { 1, 1, 1 };
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static int GetMaxNumberOfWashStationRack(AutoSamplerModel model) => _MaxNumberOfWashStationRack[AutoSamplerModelToInt(model)];

        private static readonly List<int> _MaxNumberOfStandardRack = new List<int>() { 1, 1, 1 };
        private static readonly List<int> _MaxWaysOfStandardsRack = new List<int>() { 10, 22, 22 };
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static int GetMaxWaysOfStandardRack(AutoSamplerModel model) => _MaxWaysOfStandardsRack[AutoSamplerModelToInt(model)];

        private static readonly List<int> _MaxNumbersOfSampleRack = new List<int>() { 2, 3, 7 };
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static int GetMaxNumberOfSampleRack(AutoSamplerModel model) => _MaxNumbersOfSampleRack[AutoSamplerModelToInt(model)];
        public static int GetMaxNumberOfStandardRack(AutoSamplerModel model) => _MaxNumberOfStandardRack[AutoSamplerModelToInt(model)];

        /// <summary>
        /// Any value outside 0 to 2, such as (AutoSamplerModel)5, maps to 0, so lookups fall back
        /// to the AIM3200 limits instead of throwing. The bound is read from the standards-ways
        /// table, so all tables must keep the same length.
        /// </summary>
        private static int AutoSamplerModelToInt(AutoSamplerModel model)
        {
            int aid = (int)model;
            if (aid < 0 || aid > _MaxWaysOfStandardsRack.Count - 1)
                return 0;
            else
                return aid;
        }

        public int MaxNumberOfWashStationRack { get => GetMaxNumberOfWashStationRack(this.CurrentAutoSamplerModel); }

        public int MaxWaysOfStandardRack { get => GetMaxWaysOfStandardRack(this.CurrentAutoSamplerModel); }

        public int MaxNumberOfSampleRack { get => GetMaxNumberOfSampleRack(this.CurrentAutoSamplerModel); }


        /// <summary>
        /// These handlers are delegate-typed properties rather than events, so assigning one
        /// replaces any earlier handler. ParseResponse invokes them synchronously on the calling
        /// thread.
        /// </summary>
        public EventHandler<AutoSamplerTimeOutEventArgs>? OnAutoSamplerTimeOut { get; set; }
        public EventHandler<AutoSamplerErrorArgs>? OnAutoSamplerWrongRackNumber { get; set; }
        public EventHandler<AutoSamplerErrorArgs>? OnAutoSamplerWrongRackType { get; set; }
        public EventHandler<AutoSamplerErrorArgs>? OnAutoSamplerWrongSampleNumber { get; set; }
        public EventHandler<AutoSamplerErrorArgs>? OnAutoSamplerWrongMatType { get; set; }
        public EventHandler<AutoSamplerCollisionEventArgs>? OnAutoSamplerCollision { get; set; }
        public EventHandler<AutoSamplerErrorArgs>? OnAutoSamplerError { get; set; }
        public EventHandler<AutoSamplerSucceededEventArgs>? OnAutoSamplerSucceeded { get; set; }

        /// <summary>
        /// ChangeConnectStatus only stores the value it is given.
        /// </summary>
        public virtual bool IsConnected { get; protected set; } = false;
        public virtual void ChangeConnectStatus(bool newStatus) => IsConnected = newStatus;

        public abstract String Name { get; }

        public abstract String Description { get; }

        public Mat CurrentMat { get => MatSettings; }

        /// <summary>
        /// The limit is the model's standards rack count, which is 1 for every model, so only the
        /// first type in the list is used.
        /// </summary>
        protected virtual bool SetStandardRackTypes(IList<Rack.AutoSamplerRackType> rackSettings)
        {
            return SetRackSettings(ref StandardsRackTypeSettings, ref StandardRacks, rackSettings, GetMaxNumberOfStandardRack(this.CurrentAutoSamplerModel));
        }

        /// <summary>
        /// Null or empty input returns false and keeps the current racks; otherwise the list
        /// contents are replaced with the given Rack objects.
        /// </summary>
        protected virtual bool SetStandardRacks(IList<Rack> stdRacks)
        {
            bool isSet = false;
            if (stdRacks != null && stdRacks.Count > 0)
            {
                isSet = true;
                StandardRacks.Clear();
                StandardRacks.AddRange(stdRacks);
            }
            return isSet;
        }


        /// <summary>
        /// Public, unlike the standards setter. It rebuilds SampleRacks from at most
        /// MaxNumberOfSampleRack types but does not rebuild the mat.
        /// </summary>
        public virtual bool SetSampleRackTypes(IList<Rack.AutoSamplerRackType> rackSettings)
        {
            return SetRackSettings(ref SampleRackTypeSettings, ref SampleRacks, rackSettings, this.MaxNumberOfSampleRack);
        }
        protected virtual bool SetSampleRacks(IList<Rack> smpRacks)
        {
            bool isSet = false;
            if (smpRacks != null && smpRacks.Count > 0)
            {
                isSet = true;
                SampleRacks.Clear();
                SampleRacks.AddRange(smpRacks);
            }
            return isSet;
        }
        /// <summary>
        /// Returns a copy, so edits by the caller do not reach the stored settings.
        /// </summary>
        public virtual IList<Rack.AutoSamplerRackType> GetSampleRackTypes()
        {
            return new List<Rack.AutoSamplerRackType>(SampleRackTypeSettings);
        }


        /// <summary>
        /// The mat is stored even when its racks are rejected; the result reports only whether both
        /// rack lists were set.
        /// </summary>
        public virtual bool SetMat(Mat mat)
        {
            bool isSet = false;
            if (mat != null)
            {
                MatSettings = mat;
                isSet = SetRacksByMat(mat);
            }
            return isSet;
        }

        /// <summary>
        /// The &amp;&amp; stops early: if the mat has no standards racks, the sample racks are left
        /// unchanged and the result is false.
        /// </summary>
        protected virtual bool SetRacksByMat(Mat mat)
        {
            bool isSet = false;
            if (mat != null)
            {
                isSet = SetStandardRacks(mat.StandardRacks)
                    && SetSampleRacks(mat.SampleRacks);
            }
            return isSet;
        }

        /// <summary>
        /// Both target lists are cleared before validation, so rejected input leaves them empty. At
        /// most maxRacks entries are taken (the current model's limit for the racks set, e.g. 3
        /// sample racks or 1 standards rack on AIM3300), and later entries are ignored.
        /// </summary>
        protected bool SetRackSettings(ref List<Rack.AutoSamplerRackType> targetSettings, ref List<Rack> targetPacks, IList<Rack.AutoSamplerRackType> rackSettings, int maxRacks)
        {
            targetSettings.Clear();
            targetPacks.Clear();
            if (rackSettings == null || rackSettings.Count < 1 || targetPacks == null || targetSettings == null)
            {
                return false;
            }
            else
            {
                int rackArraySize = (rackSettings.Count > maxRacks) ? maxRacks : rackSettings.Count;
                for (int i = 0; i < rackArraySize; i++)
                {
                    targetSettings.Add(rackSettings[i]);
                    // Each type yields a new Rack from RackFactory, which keeps settings and racks
                    // at the same index.
                    targetPacks.Add(RackFactory.Create(rackSettings[i]));
                }
                return true;
            }

        }

        /// <summary>
        /// Indexes 0 to 25 equal the error numbers, and entries 26 to 32 hold numbers 100 to 106 in
        /// order; GetErrorInformation relies on this layout.
        /// </summary>
        protected static List<string> ErrorInformationList = new List<string>()
        {
              "No Error"
            , "Electronics error - The main PCB must be replaced"
            , "Program memory checksum error"
            , "Configuration memory checksum error"
            , "RAM Test error"
            , "Axis initialisation error"
            , "X-Axis position error - Collision was detected"
            , "Y-Axis position error - Collision was detected"
            , "Z-Axis position error - Collision was detected"
            , "Reserved"
            , "Reserved"
            , "X-axis movement error - Movement was detected on the X-axis without being commanded to move"
            , "Y-axis movement error - Movement was detected on the T-axis without being commanded to move"
            , "Z-axis movement error - Movement was detected on the Z-axis without being commanded to move"
            , "Reserved"
            , "Reserved"
            , "Invalid command"
            , "Invalid number of parameters - the command had too many or too few parameters"
            , "Parameter out of range - one of the parameters supplied by the command is out of range"
            , "Invalid configuration variable"
            , "Specified configuration value out of range"
            , "Envelope error - the probe was commanded to move to a position outside of its operating envelope"
            , "EEPROM read error"
            , "EEPROM write error"
            , "Timed move error - the probe did not perform the move in the required time"
            , "Profile length error - Vi, Vf, A and J parameters result in a profile too large to fit in memory"
            , "Rack number error - the specified rack number is out of range"
            , "Sample number error - the specified sample number is out of range."
            , "Mat type error - the specified mat type is invalid"
            , "Rack type error - the specified rack type is out of range"
            , "Diluter Configuration Error -the specified configuration is out of range"
            , "Diluter Communication Error - diluter failed to respond to communication from the Autosampler"
            , "Unknown auto sampler error"
        };

        /// <summary>
        /// Example: 101 gives index 101 + 25 + 1 - 100 = 27, the sample number text, while 12 is
        /// used as an index directly. Numbers in the gap such as 50, and negative numbers, return
        /// an empty string.
        /// </summary>
        public static string GetErrorInformation(int errNo)
        {
            if ((int)ErrorNumber.Beginning <= errNo && errNo <= (int)ErrorNumber.Divider1)
                return ErrorInformationList[errNo];
            else if ((int)ErrorNumber.Divider2 <= errNo && errNo <= (int)ErrorNumber.Ending)
                return ErrorInformationList[errNo + (int)ErrorNumber.Divider1 + 1 - (int)ErrorNumber.Divider2];
            else
                return "";
        }
    }
    public static class AutoSamplerFactory
    {
        /// <summary>
        /// Undefined model values throw here, unlike the limit lookups, which fall back to AIM3200.
        /// </summary>
        public static AutoSampler Create(AutoSampler.AutoSamplerModel autoSamplerModel, Mat mat)
        {
            return autoSamplerModel switch
            {
                AutoSampler.AutoSamplerModel.AIM3200 => new AS_AIM3200(mat),
                AutoSampler.AutoSamplerModel.AIM3300 => new AS_AIM3300(mat),
                AutoSampler.AutoSamplerModel.AIM3600 => new AS_AIM3600(mat),
                _ => throw new ArgumentOutOfRangeException(nameof(autoSamplerModel)),
            };
        }

        public static AutoSampler Create(AutoSampler.AutoSamplerModel autoSamplerModel, IList<Rack.AutoSamplerRackType> standardsRackSettings, IList<Rack.AutoSamplerRackType> sampleRackSettings)
        {
            return autoSamplerModel switch
            {
                AutoSampler.AutoSamplerModel.AIM3200 => new AS_AIM3200(standardsRackSettings, sampleRackSettings),
                AutoSampler.AutoSamplerModel.AIM3300 => new AS_AIM3300(standardsRackSettings, sampleRackSettings),
                AutoSampler.AutoSamplerModel.AIM3600 => new AS_AIM3600(standardsRackSettings, sampleRackSettings),
                _ => throw new ArgumentOutOfRangeException(nameof(autoSamplerModel)),
            };
        }
    }

    /// <summary>
    /// A default instance, with no text and IsStringCommand false, is what GetCommandMoveToSample
    /// returns when it cannot build a move.
    /// </summary>
    public class ASCommand
    {
        public bool IsStringCommand { get; internal set; } = false;

        /// <summary>
        /// Encoded again from StringCommand with the platform's default encoding on every read.
        /// </summary>
        public byte[]? BinaryCommand { get => StringCommandToBytes; }

        public string StringCommand { get; internal set; } = "";

        private byte[] StringCommandToBytes { get => System.Text.Encoding.Default.GetBytes(StringCommand); }
    }

    /// <summary>
    /// Shared implementation for the three models: each command is a text call ending in a carriage
    /// return, and replies start with OK or ERR.
    /// </summary>
    public class AS_AIM3000Series : AutoSampler
    {
        protected const string CommOKMark = "OK";
        protected const string CommERRMark = "ERR";

        /// <summary>
        /// Wash-station coordinates, sent by GetCommandWashStation as move_sample(0,0).
        /// </summary>
        private const int _WashStationX = 0;
        private const int _WashStationY = 0;
        /// <summary>
        /// Z targets used by GetCommandMoveUp and GetCommandMoveDown.
        /// </summary>
        public int NeedleUp_Z { get; set; } = 0;
        public int NeedleDown_Z { get; set; } = 150;

        public override NeedlePosition CurrentNeedlePostion { get; protected set; } = new NeedlePosition(0, 0, 0);

        private int _WaysOfStandards;
        public int WaysOfStandards
        {
            get
            {
                return _WaysOfStandards;
            }

            // Clamps the value to the range 1 to the model's standards ways. For example, on
            // AIM3200 a value of 15 becomes 10 and 0 becomes 1.
            protected set
            {
                if (value > GetMaxWaysOfStandardRack(this.CurrentAutoSamplerModel))
                    _WaysOfStandards = GetMaxWaysOfStandardRack(this.CurrentAutoSamplerModel);
                else if (value < 1)
                    _WaysOfStandards = 1;
                else
                    _WaysOfStandards = value;
            }
        }

        public AS_AIM3000Series(AutoSamplerModel model, IList<Rack.AutoSamplerRackType> standardsRackSettings, IList<Rack.AutoSamplerRackType> sampleRackSettings) : base(model, standardsRackSettings, sampleRackSettings)
        {

        }
        public AS_AIM3000Series(AutoSamplerModel model, Mat mat) : base(model, mat)
        {

        }

        public override ASCommand GetCommandModelStatus() => new ASCommand() { IsStringCommand = true, StringCommand = "conf_read(model)\r" };

        public override ASCommand GetCommandReset() => new ASCommand() { IsStringCommand = true, StringCommand = "reset()\r" };

        public override ASCommand GetCommandCurrentNeedlePosition() => new ASCommand() { IsStringCommand = true, StringCommand = "position_read()\r" };

        public override ASCommand GetCommandMoveDown() => new ASCommand() { IsStringCommand = true, StringCommand = $"move_z({NeedleDown_Z})\r" };

        /// <summary>
        /// X and Y are formatted with the invariant culture, so any fractional part is written with
        /// a point whatever the current culture.
        /// </summary>
        public override ASCommand GetCommandMoveToXYPosition(NeedlePosition position) => new ASCommand() { IsStringCommand = true, StringCommand = FormattableString.Invariant($"move_xy({position.X}, {position.Y})\r") };

        /// <summary>
        /// The rack index is checked against 0 to MaxNumberOfSampleRack inclusive and then routed.
        /// Index 0 with sample 0 goes to the wash-station rack, and an index below the standards
        /// count with a positive sample goes to that standards rack. Anything else indexes
        /// SampleRacks after the standards count is subtracted; with one standards rack, index 2
        /// maps to SampleRacks[1]. Out-of-range indexes, null racks and null rack commands all give
        /// an empty ASCommand.
        /// </summary>
        public override ASCommand GetCommandMoveToSample(SamplePosition position)
        {
            if (position.RackIndex < 0 || position.RackIndex > this.MaxNumberOfSampleRack)
                return new ASCommand();
            else
            {
                if (position.RackIndex == 0 && position.SampleIndex == 0) //wash station
                    return WashStationRack.GetCommandMoveToSample(position, CurrentAutoSamplerModel, null) ?? new ASCommand();

                else if (position.RackIndex < StandardRacks.Count && position.SampleIndex > 0) // standard
                    return StandardRacks[position.RackIndex]?.GetCommandMoveToSample(position, CurrentAutoSamplerModel, null) ?? new ASCommand();

                else if (position.RackIndex - StandardRacks.Count >= SampleRacks.Count)
                    return new ASCommand();

                else //sample
                    return SampleRacks[position.RackIndex - StandardRacks.Count]?.GetCommandMoveToSample(position, CurrentAutoSamplerModel, WashstationPosition) ?? new ASCommand();
            }


        }

        public override ASCommand GetCommandMoveUp() => new ASCommand() { IsStringCommand = true, StringCommand = $"move_z({NeedleUp_Z})\r" };

        public override ASCommand GetCommandWashStation() => new ASCommand() { IsStringCommand = true, StringCommand = $"move_sample({_WashStationX},{_WashStationY})\r" };

        /// <summary>
        /// The mat type is sent as the integer value of its enum member.
        /// </summary>
        public override ASCommand GetCommandSetMat(Mat.AutoSamplerMatType matType = Mat.AutoSamplerMatType.FlatPackSampleMat) => new ASCommand() { IsStringCommand = true, StringCommand = $"set_mat({(int)matType})\r" };

        public override ASCommand GetCommandSetRack(int rackIndex, int waysOfRack) => new ASCommand() { IsStringCommand = true, StringCommand = $"set_rack({rackIndex}, {waysOfRack})\r" };

        /// <summary>
        /// Outputs start as an unexplained error with number 0. The reply loses its carriage
        /// returns and brackets, then its OK or ERR mark. ERR followed by an integer sets that code
        /// and raises the handler for its category, and ERR 0 counts as success. Example:
        /// ERR(101)\r becomes 101, which sets SampleNumberError and raises
        /// OnAutoSamplerWrongSampleNumber.
        /// </summary>
        public override bool ParseResponse(string response, out string responseBody, out bool isError, out int errorNumber, out string errorInformation)
        {
            responseBody = "";
            isError = true;
            errorNumber = 0;
            errorInformation = GetErrorInformation(0); //"No Error";

            if (!string.IsNullOrWhiteSpace(response))
            {
                responseBody = response.Replace("\r", "");
                responseBody = responseBody.Replace("(", "");
                responseBody = responseBody.Replace(")", "");
                // The prefix is tested on the raw reply; Replace then removes every occurrence of
                // the mark from the body.
                if (response.StartsWith(CommOKMark))
                {
                    responseBody = responseBody.Replace(CommOKMark, "");
                    isError = false;
                }
                else
                if (response.StartsWith(CommERRMark))
                {
                    responseBody = responseBody.Replace(CommERRMark, "");
                    // Anything after ERR that is not a whole integer leaves the number at 0 and is
                    // reported below as 106.
                    if (int.TryParse(responseBody, out int err))
                    {
                        isError = (err != 0);
                        if (isError)
                        {
                            errorNumber = err;
                            errorInformation = GetErrorInformation(errorNumber);

                            switch (err)
                            {
                                case (int)ErrorNumber.X_AxisPositionErrorCollisionWasDetected:
                                case (int)ErrorNumber.Y_AxisPositionErrorCollisionWasDetected:
                                case (int)ErrorNumber.Z_AxisPositionErrorCollisionWasDetected:
                                    OnAutoSamplerCollision?.Invoke(this, new AutoSamplerCollisionEventArgs() { ErrorMessage = errorInformation });
                                    break;
                                case (int)ErrorNumber.MatTypeError:
                                    OnAutoSamplerWrongMatType?.Invoke(this, new AutoSamplerErrorArgs() { ErrorCode = err.ToString(), ErrorMessage = errorInformation });
                                    break;
                                case (int)ErrorNumber.SampleNumberError:
                                    OnAutoSamplerWrongSampleNumber?.Invoke(this, new AutoSamplerErrorArgs() { ErrorCode = err.ToString(), ErrorMessage = errorInformation });
                                    break;
                                case (int)ErrorNumber.RackNumberError:
                                    OnAutoSamplerWrongRackNumber?.Invoke(this, new AutoSamplerErrorArgs() { ErrorCode = err.ToString(), ErrorMessage = errorInformation });
                                    break;
                                case (int)ErrorNumber.RackTypeError:
                                    OnAutoSamplerWrongRackType?.Invoke(this, new AutoSamplerErrorArgs() { ErrorCode = err.ToString(), ErrorMessage = errorInformation });
                                    break;
                                // Any other nonzero code goes to the general handler, including
                                // codes with no table text such as 50, which get an empty message.
                                default:
                                    OnAutoSamplerError?.Invoke(this, new AutoSamplerErrorArgs() { ErrorCode = err.ToString(), ErrorMessage = errorInformation });
                                    break;
                            }
                        }
                    }
                }
            }

            // Blank replies, replies with neither prefix and unparseable ERR replies reach here;
            // they become UnknownAutoSamplerError and raise OnAutoSamplerError.
            if (isError && errorNumber == 0)
            {
                errorNumber = (int)ErrorNumber.UnknownAutoSamplerError;//106;
                errorInformation = GetErrorInformation(errorNumber);
                OnAutoSamplerError?.Invoke(this, new AutoSamplerErrorArgs() { ErrorCode = errorNumber.ToString(), ErrorMessage = errorInformation });
            }

            // On success errorInformation still holds the code-0 text, so that text is the message
            // passed.
            if (!isError)
                OnAutoSamplerSucceeded?.Invoke(this, new AutoSamplerSucceededEventArgs() { Message = errorInformation });

            return (!isError);
        }

        public override bool ParseResponse(byte[] response, out string responseBody, out bool isError, out int errorNumber, out string errorInformation)
        {
            responseBody = "";
            isError = true;
            errorNumber = 0;
            errorInformation = "";

            // A null reply returns false without raising any handler and with an empty
            // errorInformation, unlike the string overload.
            if (response != null)
            {
                // ASCII decoding turns bytes above 127 into question marks before parsing.
                string responseStr = System.Text.Encoding.ASCII.GetString(response);
                return ParseResponse(responseStr, out responseBody, out isError, out errorNumber, out errorInformation);
            }
            else
                return !isError;
        }

        /// <summary>
        /// Success needs a parsed reply with exactly three comma-separated numbers, with decimal
        /// points whatever the culture. Any other reply returns false with position (0,0,0).
        /// </summary>
        public override bool ParsePositionReadResponse(byte[] response, out NeedlePosition position, out bool isError, out int errorNumber, out string errorInformation)
        {
            position = new NeedlePosition(0, 0, 0);
            if (ParseResponse(response, out string responseBody, out isError, out errorNumber, out errorInformation))
            {
                // Example: OK(12.5,30,150)\r leaves 12.5,30,150, which splits into three parts and
                // gives position (12.5, 30, 150). Empty parts are dropped, and NumberStyles.Float
                // accepts spaces around each number.
                string[] splitedData = responseBody.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
                if (splitedData.Length == 3)
                {
                    if (double.TryParse(splitedData[0], NumberStyles.Float, CultureInfo.InvariantCulture, out double x) && double.TryParse(splitedData[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double y) && double.TryParse(splitedData[2], NumberStyles.Float, CultureInfo.InvariantCulture, out double z))
                    {
                        position = new NeedlePosition(x, y, z);
                        return true;
                    }
                }
            }
            return false;
        }

        public override string Name => "AIM 3000 Series Auto Sampler";

        public override String Description => "AIM 3000 Series Auto Sampler";
    }

    /// <summary>
    /// Each model class only fixes the model passed to the shared constructors and supplies its
    /// display names.
    /// </summary>
    public class AS_AIM3200 : AS_AIM3000Series
    {
        public AS_AIM3200(IList<Rack.AutoSamplerRackType> standardsRackSettings, IList<Rack.AutoSamplerRackType> sampleRackSettings
            ) : base(AutoSampler.AutoSamplerModel.AIM3200, standardsRackSettings, sampleRackSettings)
        {
        }

        public AS_AIM3200(Mat mat) : base(AutoSampler.AutoSamplerModel.AIM3200, mat)
        {
        }

        public override String Name => "AIM 3200 Auto Sampler";

        public override String Description => "AIM 3200 Auto Sampler";
    }

    public class AS_AIM3300 : AS_AIM3000Series
    {
        public AS_AIM3300(
            IList<Rack.AutoSamplerRackType> standardsRackSettings, IList<Rack.AutoSamplerRackType> sampleRackSettings
            ) : base(AutoSampler.AutoSamplerModel.AIM3300, standardsRackSettings, sampleRackSettings)
        {
        }

        public AS_AIM3300(Mat mat) : base(AutoSampler.AutoSamplerModel.AIM3300, mat)
        {
        }

        public override String Name => "AIM 3300 Auto Sampler";

        public override String Description => "AIM 3300 Auto Sampler";
    }

    public class AS_AIM3600 : AS_AIM3000Series
    {
        public AS_AIM3600(IList<Rack.AutoSamplerRackType> standardsRackSettings, IList<Rack.AutoSamplerRackType> sampleRackSettings
            ) : base(AutoSampler.AutoSamplerModel.AIM3600, standardsRackSettings, sampleRackSettings)
        {
        }

        public AS_AIM3600(Mat mat) : base(AutoSampler.AutoSamplerModel.AIM3600, mat)
        {
        }

        public override String Name => "AIM 3600 Auto Sampler";

        public override String Description => "AIM 3600 Auto Sampler";
    }

    /// <summary>
    /// Raised by ParseResponse on each successful string parse, carrying the code-0 message.
    /// </summary>
    public class AutoSamplerSucceededEventArgs : BaseAutoSamplerEventArgs
    {
        public string? Message { get; set; }
    }

    /// <summary>
    /// Raised for the X, Y and Z collision codes 6 to 8; only the message is set.
    /// </summary>
    public class AutoSamplerCollisionEventArgs : BaseAutoSamplerEventArgs
    {
        public string? ErrorMessage;
    }

    public class AutoSamplerRackNumberErrorEventArgs : EventArgs
    {
        public int RachNumber { get; set; } = 0;
    }

    public class AutoSamplerRackTypeErrorEventArgs : EventArgs
    {
        public int RackIndex { get; set; } = 0;
        public int RackWays { get; set; } = 0;
    }
    public class AutoSamplerSampleNumberErrorEventArgs : EventArgs
    {
        public SamplePosition? SampleNumber { get; set; }
    }

    public class AutoSamplerMatTypeErrorEventArgs : EventArgs
    {
        public Mat.AutoSamplerMatType MatType { get; set; }
    }
    /// <summary>
    /// Used by every other error handler; ErrorCode holds the numeric code as text, for example
    /// 101.
    /// </summary>
    public class AutoSamplerErrorArgs : BaseAutoSamplerEventArgs
    {
        public string? ErrorCode;
        public string? ErrorMessage;
    }
}
