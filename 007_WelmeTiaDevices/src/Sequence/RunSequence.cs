/*
 * Runs a timed list of instrument commands against a 2600- or 2700-type device, and converts that
 * list to and from ETF, ETFX and one-line-per-command script text. StartSequence arms a WinForms
 * timer; each tick turns the elapsed seconds into a counter and, while the device is connected,
 * hands it with each command in the list to ProcessCommandItem. A command whose start time has
 * come is run once through ParseAndRunCommandItem, which maps its command type to a device or
 * autosampler call. A failed command, an offline device, a Done command or reaching
 * SequenceStopTime ends the run through StopSequence. Executed flags outlive a run, so a start
 * that follows an earlier start first re-arms the list through ResetSequenceStatus. The three
 * import methods collect commands in a temporary list and pass it to
 * RunSequenceTools.AddACommandList only when every command built from the text passes
 * RunSequenceTools.IsValidCommandItem.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using WelmeTia.Devices.AS;
using WelmeTia.Devices.DataFrame;
using WelmeTia.Utilities;
using static WelmeTia.Utilities.NumericTools;
using static WelmeTia.Utilities.StringTools;

namespace WelmeTia.Devices.Sequence
{
    public class RunSequence : BaseRunSequence, ICloneable
    {
        /// <summary>
        /// GenerateETFFile pads the file with filler blocks up to and including this index. A
        /// sequence of 50 or fewer commands therefore always ends with 51 step blocks; for example,
        /// 3 commands get 48 fillers. A sequence of 51 or more commands gets no padding.
        /// </summary>
        private const int MaxAmountOfETFBlocks = 50;
        /// <summary>
        /// The header and each step block are both written as 11 non-blank lines by
        /// GenerateETFFileBlock. ImportETFFile therefore walks the matched lines in strides of this
        /// size and finds every value at a fixed offset inside a block.
        /// </summary>
        private const int LinesOfETFBlock = 11;
        /// <summary>
        /// ImportETFFile compares the trimmed first line of each 11-line block with this marker to
        /// tell the header block from step blocks.
        /// </summary>
        private const string ETFHeaderQuatation = "[Header]";
        /// <summary>
        /// ImportETFXFile starts reading step blocks at this match index. That index falls right
        /// after the [ETFVersion] line and the six header fields that GenerateETFXFile writes.
        /// </summary>
        private const int LinesOfEFTXHeader = 7;
        /// <summary>
        /// A full ETFX step holds [Step n], start, channel, value, eguvalue, rawvalue, duration and
        /// notes. ImportETFXFile advances by this stride, and shortens it by two for a block whose
        /// duration line comes earlier.
        /// </summary>
        private const int LinesOfETFXBlock = 8;
        public const int MaxSettingDurationTime = 3000;
        /// <summary>
        /// GenerateScriptFile divides a 2600 heater value by this full-scale value to print a
        /// percentage, so a stored 127 prints as about 50.0 percent.
        /// </summary>
        public const int MaxSettingHeaterValue = 254;
        public const int MaxSettingNumberOfValves = 4;
        /// <summary>
        /// GenerateScriptFile divides a 2600 pump value by this full-scale value, so a stored 4095
        /// prints as 100.0 percent and 2048 as about 50.0 percent.
        /// </summary>
        public const int MaxSettingDACValue = 4095;
        public const int MaxSettingMFCRealValue = 500;

        /// <summary>
        /// This flag is true from a successful StartSequence until the next StopSequence. Outside
        /// test mode, ParseAndRunCommandItem runs commands only while it is set. ProcessCommandItem
        /// also only stops at SequenceStopTime while it is set, so the stop fires once per run.
        /// </summary>
        public bool IsSequenceRunning { get; protected set; } = false;
        /// <summary>
        /// Tracks whether AD24 polling that an AD24Start command began is still on.
        /// ProcessCommandItem stops the polling at that command's end time only while this is true.
        /// AD24Stop commands and StopSequence clear it, and a successful AD24Start sets it.
        /// </summary>
        protected bool IsAD24ReadingRunning { get; set; } = true;
        /// <summary>
        /// Each successful StartSequence sets this, so the next start clears every command's
        /// executed flag before running. CleanAll and ResetSequenceStatus clear it again.
        /// </summary>
        protected bool NeedToBeReset { get; set; } = false;
        /// <summary>
        /// This is a WinForms timer, so TimerTick is raised through the message loop of the thread
        /// that owns it. Its interval is copied from the device at each start, and it is enabled
        /// only between a successful start and the next stop.
        /// </summary>
        protected System.Windows.Forms.Timer SequenceTimer { get; set; } = null;
        /// <summary>
        /// All commands go to this device. When it is null, StartSequence returns false,
        /// IsConnected returns false, and StopSequence sends nothing but still raises
        /// OnSequenceEnded.
        /// </summary>
        public Device26002700? Comm26002700Device { get; protected set; } = null;
        /// <summary>
        /// The device's autosampler, so the run and the device's autosampler commands use one.
        /// </summary>
        public AutoSampler? AutoSamplerDevice => Comm26002700Device?.AutoSamplerDevice;
        /// <summary>
        /// Target for autosampler moves that are not sent to the wash station. While an autosampler
        /// is present and this is null, move commands return false, and that stops the run.
        /// </summary>
        public SamplePosition? SequenceSamplePosition { get; protected set; } = null;
        /// <summary>
        /// These two flags are copied from StartSequence's arguments. Every AD24Start command in
        /// that run passes them to StartAD24Polling.
        /// </summary>
        bool _ResetAD24InEverySequenceRun = false;
        bool _ChangeDataFileNameInEverySequenceRun = false;
        /// <summary>
        /// The constructor does not store a given autosampler. It hands the autosampler to the
        /// device instead, so AutoSamplerDevice always reads the device's own autosampler. With a
        /// null autosampler, the device keeps whatever autosampler it already had. The timer starts
        /// disabled and is wired to TimerTick once, so repeated starts reuse the same handler.
        /// </summary>
        public RunSequence(Types.InstrumentTypeOf26002700 instruType, Device26002700? device, AutoSampler? autoSampler, SamplePosition? samplePosition) : base(instruType)
        {
            SequenceTimer = new System.Windows.Forms.Timer()
            {
                Enabled = false
            };

            Comm26002700Device = device;
            if (autoSampler is not null)
                device?.SetAutoSampler(autoSampler);
            SequenceSamplePosition = samplePosition;
            SequenceTimer.Tick += new System.EventHandler(this.TimerTick);

        }
        /// <summary>
        /// Raised on every tick before any command is processed. It carries the elapsed seconds and
        /// SequenceStopTime as the total.
        /// </summary>
        public System.EventHandler<SequenceCountingEventArgs> OnSequenceCounting { get; set; }
        public System.EventHandler OnSequenceStarted { get; set; }
        public System.EventHandler OnSequenceEnded { get; set; }
        /// <summary>
        /// Carries messages for the user. TimerTick raises it with IsErrorMessage set when a
        /// command fails or the device is offline.
        /// </summary>
        public EventHandler<SequenceInformationEventArgs> OnSequenceInformation { get; set; }
        /// <summary>
        /// Carries the zero-based SequenceList index of the command that failed. It is raised just
        /// before TimerTick stops the run.
        /// </summary>
        public EventHandler<SequenceCommandErrorEventArgs>? OnSequenceCommandProcessError { get; set; }
        /// <summary>
        /// Raised by ScreenStringOut commands, with the command's ETF value as the output text.
        /// </summary>
        public EventHandler<SequenceStringOutEventArgs>? OnSequenceStringOut { get; set; }
        /// <summary>
        /// Both checks below are plain null tests. Here, "connected to an autosampler" only means
        /// that the device holds one.
        /// </summary>
        public bool IsConnectedToAutoSampler { get { return AutoSamplerDevice != null; } }
        public bool IsValidSamplePosition { get { return SequenceSamplePosition != null; } }
        /// <summary>
        /// A run starts only when four conditions hold: the device exists, its status check
        /// succeeds, no run is active, and the list holds at least one command. Otherwise the
        /// method returns false. In that case the only changes are the two AD24 flags and, when
        /// NeedToBeReset is set, the re-armed commands. The MFC type given here is what MFC
        /// commands use to convert their values during this run.
        /// </summary>
        public bool StartSequence(Types.MFCType MFCValueOf2600, bool resetAD24InEverySequenceRun, bool changeDataFileNameInEverySequenceRun)
        {
            _ResetAD24InEverySequenceRun = resetAD24InEverySequenceRun;
            _ChangeDataFileNameInEverySequenceRun = changeDataFileNameInEverySequenceRun;
            bool result = false;
            // A previous start leaves HasBeenExecuted set on every command that ran, and clearing
            // those flags here lets the same list run again. This happens before the device is
            // checked, so even a refused start re-arms the commands and drops NeedToBeReset.
            if (NeedToBeReset)
            {
                ResetSequenceStatus();
            }
            bool iStatus;
            string iStatusStr;

            if (Comm26002700Device != null && Comm26002700Device.CheckInstrumentStatus(out iStatus, out iStatusStr))
            {
                if (IsSequenceRunning == false && SequenceList.Count > 0)
                {
                    try
                    {
                        CurrentlyUsing2600MFCType = MFCValueOf2600;

                        if (SequenceTimer != null)
                            SequenceTimer.Interval = Comm26002700Device.SequenceCycleOfSequence26002700;

                        // TimerTick measures elapsed time from this moment. Command start times
                        // therefore count seconds from this call, not from the first tick.
                        StartTimeOfSequence = System.DateTime.Now;

                        if (SequenceTimer != null)
                            SequenceTimer.Enabled = true;

                        IsSequenceRunning = true;
                        NeedToBeReset = true;
                        result = true;

                        // Listeners hear of the start only after the timer, the start time and the
                        // flags are all set, so a handler already sees IsSequenceRunning as true.
                        OnSequenceStarted?.Invoke(this, new System.EventArgs());
                    }
                    catch (Exception ex)
                    {
                        DebugTools.HandleException(ex);
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Ends a run in order: it turns off AD24 polling if the device reports polling on,
        /// disables the timer, clears both running flags and sends the device a done command.
        /// OnSequenceEnded is raised from the finally block, so every call raises it. That includes
        /// a call with no device, a call that throws, and a call made when no run is active.
        /// </summary>
        public bool StopSequence()
        {
            bool result = false;
            try
            {
                if (Comm26002700Device != null)
                {
                    if (Comm26002700Device.IsPolling)
                        Comm26002700Device.StopAD24Polling(true);

                    if (SequenceTimer != null)
                        SequenceTimer.Enabled = false;

                    IsSequenceRunning = false;
                    IsAD24ReadingRunning = false;

                    // This done command is sent on every stop that has a device. That includes a
                    // stop caused by a Done command, which has already sent its own done command
                    // just before.
                    Comm26002700Device.SendDoneCommand(Comm26002700Device.CurrentDevId, Comm26002700Device.CurrentInstrumentType);
                    result = true;
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            finally
            {
                OnSequenceEnded?.Invoke(this, new EventArgs());
            }
            return result;
        }
        /// <summary>
        /// Builds a sequence on the same device, autosampler and sample position; the constructor
        /// hands that autosampler to the device again. The header fields, start and stop times and
        /// MFC type are copied. Each command is copied through Command.Clone. Run state is not
        /// copied: IsSequenceRunning, NeedToBeReset, the AD24 flags and the AD24 options take their
        /// defaults. The clone therefore starts idle, with a new disabled timer.
        /// </summary>
        public object Clone()
        {
            RunSequence item = new RunSequence(this.CurrentInstrumentType, this.Comm26002700Device, this.AutoSamplerDevice, this.SequenceSamplePosition)
            {
                SequenceName = this.SequenceName,
                CreateDate = this.CreateDate,
                ModifiedDate = this.ModifiedDate,
                Description = this.Description,
                RevWho = this.RevWho,
                InstrumentNameFor2700ETFX = this.InstrumentNameFor2700ETFX,
                MethodNameFor2700ETFX = this.MethodNameFor2700ETFX,
                LevelNameFor2700ETFX = this.LevelNameFor2700ETFX,
                StartTimeOfSequence = this.StartTimeOfSequence,
                SequenceStopTime = this.SequenceStopTime,
                CurrentlyUsing2600MFCType = this.CurrentlyUsing2600MFCType
            };

            int count = SequenceList.Count;

            for (int i = 0; i < count; i = i + 1)
            {
                item.SequenceList.Add((Command)SequenceList[i].Clone());
            }
            return item;
        }
        //A Command indexes timely from time counter
        public void TimerTick(object sender, EventArgs e)
        {
            // The counter is recomputed from StartTimeOfSequence on every tick rather than summed
            // from the timer interval, so late or skipped ticks do not make it drift. For example,
            // a tick 2.5 s after StartSequence sets CurrentCounter to 2.5, however many ticks came
            // before.
            DateTime beginTime = DateTime.Now;
            TimeSpan ts = beginTime - StartTimeOfSequence;

            CurrentCounter = ts.TotalSeconds;
            const string StopMessage = "The current sequence has been stopped.";

            // Counting is reported before any command runs, so listeners see the new time even on
            // a tick that then stops the run.
            OnSequenceCounting?.Invoke(this, new SequenceCountingEventArgs()
            {
                CounterOfTime = CurrentCounter,
                TotalOfTime = SequenceStopTime
            });

            try
            {

                // Every command is offered on every tick, in list order, and ProcessCommandItem
                // decides from the counter whether anything is due. List order therefore only
                // matters among commands that become due in the same tick.
                if (SequenceList != null && IsConnected())
                {
                    int count = SequenceList.Count;

                    for (int i = 0; i < count; i = i + 1)
                    {
                        // ProcessCommandItem leaves this true when nothing was due for the
                        // command. A false result together with a true flag means idle, not
                        // failure, and is ignored.
                        bool isEmptyCycle = false;

                        if (!ProcessCommandItem(CurrentCounter, SequenceList[i], ref isEmptyCycle, out byte[]? response, out byte[]? resBody))
                        {
                            if (!isEmptyCycle)
                            {
                                // The message names the failed command by its friendly name,
                                // looked up from the command's own instrument type and command
                                // type.
                                OnSequenceInformation?.Invoke(this, new SequenceInformationEventArgs() { Info = $"Failed to process command {CommandTools.GetFriendlyName(SequenceList[i].InstrumentType, SequenceList[i].SequenceCommandType)}. {StopMessage}", IsErrorMessage = true });
                                OnSequenceCommandProcessError?.Invoke(this, new SequenceCommandErrorEventArgs() { CommandNumber = i });

                                //Stop sequence
                                StopSequence();
                                // Leaving the loop here means no later command runs in the tick
                                // that stopped the run.
                                break;
                            }
                        }
                    }
                }
                else
                {
                    // A missing or disconnected device stops the run on the first tick that sees
                    // it. No command is offered in that tick.
                    OnSequenceInformation?.Invoke(this, new SequenceInformationEventArgs() { Info = $"Device is NOT online. {StopMessage}", IsErrorMessage = true });

                    //Stop sequence
                    StopSequence();
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
        }
        /// <summary>
        /// Checks one command against the counter in three steps. First it runs the command once
        /// when its start time is reached. Next it stops the AD24 polling that the command started
        /// when its end time is reached. Last it stops the whole run when SequenceStopTime is
        /// reached. Each step that acts sets isEmptyCycle to false and replaces the result, so the
        /// last step that acts decides the return value. Only status-reading commands fill the out
        /// buffers.
        /// </summary>
        public bool ProcessCommandItem(double counter, Command item, ref bool isEmptyCycle, out byte[]? response, out byte[]? resBody)
        {
            response = null;
            resBody = null;

            bool result = false;
            isEmptyCycle = true;

            // DblEqualOrLower compares the start time with the counter, using a tolerance of 0.1.
            // A due command runs at most once per run, because ParseAndRunCommandItem sets
            // HasBeenExecuted before it sends anything.
            if (!item.HasBeenExecuted && DblEqualOrLower(item.CommandStartTime, counter, 0.1))
            {
                result = ParseAndRunCommandItem(ref item, counter, out response, out resBody);
                isEmptyCycle = false;
            }
            // Only AD24Start commands act at their end time. Their polling is stopped once, and
            // because IsAD24ReadingRunning then turns false, later ticks do not stop it again.
            // Other command types do nothing here.
            if (item.HasBeenExecuted && DblEqualOrLower(item.CommandEndTime, counter, 0.1))
            {
                if ((item.SequenceCommandType == (int)Types.Sequence2600CommandType.AD24Start
                    || item.SequenceCommandType == (int)Types.Sequence2700CommandType.AD24Start)
                    && (item.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2600
                    || item.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2700)
                    && IsAD24ReadingRunning == true)
                {
                    Comm26002700Device?.StopAD24Polling(false);
                    IsAD24ReadingRunning = false;

                    result = true;
                    isEmptyCycle = false;
                }
            }

            //See if sequence needs to stop
            if (DblEqualOrLower(SequenceStopTime, counter, 0.1) && IsSequenceRunning)
            {
                result = StopSequence();
                isEmptyCycle = false;
            }
            return result;
        }
        /// <summary>
        /// Runs one command on the device and returns whether it succeeded. Any false result stops
        /// the run before the method returns. That covers a thrown exception, an instrument type
        /// that differs from the device's, and a command type with no case. With
        /// isSequenceCommandTest set, the command runs even when no run is active, and its executed
        /// flag is cleared afterwards so that it can be tested again.
        /// </summary>
        public bool ParseAndRunCommandItem(ref Command item, double counter, out byte[]? response, out byte[]? resBody, bool isSequenceCommandTest = false)
        {
            bool result = false;
            response = null;
            resBody = null;

            // Because | binds tighter than &&, this test reads: the item and device exist, either
            // a run is active or this is a command test, and the command has not run yet. When the
            // test fails, the method returns false without calling StopSequence.
            if ((item is not null && Comm26002700Device is not null) && IsSequenceRunning | isSequenceCommandTest && !item.HasBeenExecuted)
            {
                try
                {
                    // A command for another instrument type leaves result false and is not marked
                    // executed, so the run stops below. A matching command is marked executed
                    // before anything is sent. A send that fails or throws is therefore not
                    // retried on a later tick; the run stops instead.
                    if (item.InstrumentType == Comm26002700Device.CurrentInstrumentType)
                    {
                        //Run a command from the sequence!
                        item.HasBeenExecuted = true;
                        int duration;
                        string deviceName;
                        string description;
                        bool IsValidDevice;
                        int samplePosition;

                        if (item.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2600)
                        {
                            //Type 2600 is general device type for 2600 and 26001
                            //Instrument 26001 is used only when importing .26001 seq file
                            var cType = (Types.Sequence2600CommandType)item.SequenceCommandType;
                            // Convert.ToInt32 rounds the duration to the nearest whole number,
                            // with ties going to the even number: 2.5 s becomes 2 and 3.5 s
                            // becomes 4. The ETF writers, by contrast, round ties up.
                            duration = Convert.ToInt32(item.CommandEndTime - item.CommandStartTime);

                            switch (cType)
                            {
                                case Types.Sequence2600CommandType.HeaterA:
                                    // int.Parse throws on text that is not a number, and the catch
                                    // below turns that into a false result and a stopped run.
                                    // HeaterA passes true and HeaterB passes false to the same
                                    // builder.
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600HeaterAorBCommand(Comm26002700Device.CurrentDevId, int.Parse(item.CommandETFValue), duration, true), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.HeaterB:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600HeaterAorBCommand(Comm26002700Device.CurrentDevId, int.Parse(item.CommandETFValue), duration, false), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.FanA:
                                    // StringToBoolean converts the stored ETF value into the flag
                                    // passed to the device. Fans, valves and opto outputs all use
                                    // this form, with a final argument that picks the channel.
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600FanAOrBCommand(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, true), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.FanB:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600FanAOrBCommand(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, false), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.V1Vent:
                                    // Valves 1 to 4 share one builder, and the last argument is
                                    // the valve number named in each case label.
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600Valve1to4Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 1), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.V2LoadA:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600Valve1to4Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 2), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.V3Gas:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600Valve1to4Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 3), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.V4WashPmp:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600Valve1to4Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 4), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.Opt1Aux:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600ExOptoAorBCommand(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, true), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.Opt2Beep:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600ExOptoAorBCommand(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, false), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.Pump:
                                    // Pump and MFC share the DAC builder: Pump passes true and MFC
                                    // passes false. Pump sends the parsed ETF value as it is,
                                    // while MFC converts the value first.
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600DacAorBCommand(Comm26002700Device.CurrentDevId, int.Parse(item.CommandETFValue), duration, true), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.MFC:
                                    // The conversion uses the MFC type given to StartSequence, so
                                    // the DAC value sent depends on the MFC type chosen at start,
                                    // not only on the stored ETF value.
                                    int convertedValue = item.CommandMFCToDeviceValue(CurrentlyUsing2600MFCType);
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2600DacAorBCommand(Comm26002700Device.CurrentDevId, convertedValue, duration, false), item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.Reset:
                                    // Reset sends the same done command as Done, but it leaves the
                                    // run going.
                                    result = Comm26002700Device.SendDoneCommand(Comm26002700Device.CurrentDevId, item.InstrumentType);
                                    break;

                                case Types.Sequence2600CommandType.AD24Start:
                                    // IsAD24ReadingRunning follows the result of the start call.
                                    // After a failed start, ProcessCommandItem therefore does not
                                    // stop polling at this command's end time.
                                    result = Comm26002700Device.StartAD24Polling(_ResetAD24InEverySequenceRun, _ChangeDataFileNameInEverySequenceRun);
                                    IsAD24ReadingRunning = result;
                                    break;

                                case Types.Sequence2600CommandType.AD24Stop:
                                    result = Comm26002700Device.StopAD24Polling(false);
                                    IsAD24ReadingRunning = false;
                                    break;

                                case Types.Sequence2600CommandType.AD12Scan:
                                    // Only the success of the status read decides the result; the
                                    // AD12 data returned is not kept.
                                    result = Comm26002700Device.CheckAD12StatusFor2600_20(Comm26002700Device.CurrentDevId, out StatusReturn2600_20_AD12 aD12Data);
                                    break;

                                case Types.Sequence2600CommandType.Done:
                                    // Done ends the run straight after its own done command, so
                                    // commands later in the list do not run. StopSequence then
                                    // sends its own done command as well.
                                    result = Comm26002700Device.SendDoneCommand(Comm26002700Device.CurrentDevId, item.InstrumentType);
                                    //Stop sequence
                                    StopSequence();
                                    break;
                                case Types.Sequence2600CommandType.AS_UP:
                                    // With no autosampler attached, the command counts as a
                                    // success and nothing is sent. With one attached, the result
                                    // is false unless both the send and ParseResponse succeed.
                                    result = AutoSamplerDevice is null;
                                    if (IsConnectedToAutoSampler && AutoSamplerDevice is not null)
                                    {
                                        if (Comm26002700Device.SendASUpCommand(out string response85RF))
                                        {
                                            result = AutoSamplerDevice.ParseResponse(response85RF, out deviceName, out IsValidDevice, out samplePosition, out description);
                                        }
                                    }
                                    break;
                                case Types.Sequence2600CommandType.AS_Move:
                                    result = AutoSamplerDevice is null;
                                    // A move also needs SequenceSamplePosition. If it is null
                                    // while an autosampler exists, result stays false and the run
                                    // stops.
                                    if (IsConnectedToAutoSampler && SequenceSamplePosition is not null && AutoSamplerDevice is not null)
                                    {
                                        if (SendASMoveCommand(item, out string responseC5RD))
                                        {
                                            result = AutoSamplerDevice.ParseResponse(responseC5RD, out description, out IsValidDevice, out samplePosition, out deviceName);
                                        }
                                    }
                                    break;
                                case Types.Sequence2600CommandType.AS_Reset:
                                    result = AutoSamplerDevice is null;
                                    if (IsConnectedToAutoSampler && AutoSamplerDevice is not null)
                                    {
                                        if (Comm26002700Device.SendASResetCommand(out string response85RD))
                                        {
                                            result = AutoSamplerDevice.ParseResponse(response85RD, out deviceName, out IsValidDevice, out samplePosition, out description);
                                        }
                                    }
                                    break;
                                case Types.Sequence2600CommandType.AS_Down:
                                    result = AutoSamplerDevice is null;
                                    if (IsConnectedToAutoSampler && AutoSamplerDevice is not null)
                                    {
                                        if (Comm26002700Device.SendASDownCommand(out string response85RE))
                                        {
                                            result = AutoSamplerDevice.ParseResponse(response85RE, out description, out IsValidDevice, out samplePosition, out deviceName);
                                        }
                                    }
                                    break;
                                case Types.Sequence2600CommandType.ScreenStringOut:
                                    // The text only goes to listeners; nothing is sent to the
                                    // device.
                                    OnSequenceStringOut?.Invoke(this, new SequenceStringOutEventArgs() { OutputString = item.CommandETFValue });
                                    result = true;
                                    break;
                                default:
                                    break;
                            }

                        }
                        else if (item.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2700)
                        {
                            var cType = (Types.Sequence2700CommandType)item.SequenceCommandType;
                            // Durations here are rounded with ties to even, just as in the 2600
                            // branch.
                            duration = Convert.ToInt32(item.CommandEndTime - item.CommandStartTime);

                            // Only the status-reading cases below fill this buffer, along with
                            // response and resBody. Every other case leaves all three null.
                            byte[]? response86R1 = null;

                            switch (cType)
                            {
                                case Types.Sequence2700CommandType.TrapOvenTemp:
                                    // The four heaters share one builder that takes a double
                                    // setpoint and the channel named in each case. double.Parse
                                    // throws on bad text, and the catch turns that into a stopped
                                    // run.
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Heater1To4Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.TrapHeater, double.Parse(item.CommandETFValue), duration), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.GCOvenTemp:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Heater1To4Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.GCOvenHeater, double.Parse(item.CommandETFValue), duration), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.PyroTemp:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Heater1To4Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.PyroHeater, double.Parse(item.CommandETFValue), duration), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.HotPlateHeater:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Heater1To4Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.HotPlateHeater, double.Parse(item.CommandETFValue), duration), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V01:
                                    // Valves 1 to 11 share one builder, and the last argument is
                                    // the valve number from the case label.
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 1), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V02:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 2), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V03:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 3), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V04:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 4), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V05:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 5), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V06:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 6), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V07:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 7), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V08:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 8), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V09:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 9), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V10:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 10), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.V11:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700Valve1to11Command(Comm26002700Device.CurrentDevId, StringToBoolean(item.CommandETFValue), duration, 11), item.InstrumentType);
                                    break;
                                // SyringePump, SyringeReset, AutoSamplerWashPump and DDECapture
                                // count as successes without sending anything to the device.
                                case Types.Sequence2700CommandType.SyringePump:
                                    result = true;
                                    break;

                                case Types.Sequence2700CommandType.SyringeReset:
                                    result = true;
                                    break;
                                case Types.Sequence2700CommandType.SystemReset:
                                    // Of the 2700 cases, only SystemReset uses this reset call;
                                    // Done uses the done command.
                                    result = Comm26002700Device.SendResetSyrelorInstrumentCommand(Comm26002700Device.CurrentDevId, item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.AD24Start:
                                    result = Comm26002700Device.StartAD24Polling(_ResetAD24InEverySequenceRun, _ChangeDataFileNameInEverySequenceRun);
                                    IsAD24ReadingRunning = result;
                                    break;
                                case Types.Sequence2700CommandType.AD24Stop:
                                    result = Comm26002700Device.StopAD24Polling(false);
                                    IsAD24ReadingRunning = false;
                                    break;

                                case Types.Sequence2700CommandType.ProcessValueScan:
                                    // parametersToFilter is declared in this section. All switch
                                    // sections share one scope, so the later status cases assign
                                    // it without declaring it again. This case reads the status
                                    // through CheckAD12StatusFor2700_20 and does not pass the
                                    // filter on.
                                    string parametersToFilter = Types.ParameterNumberStr(Types.ParameterListFor2700.ReturnAllCurrentProcessValue);
                                    result = Comm26002700Device.CheckAD12StatusFor2700_20(Comm26002700Device.CurrentDevId, out StatusReturn2700_20_AD12ReturnAllProcessValue aD12Data2700);
                                    break;

                                case Types.Sequence2700CommandType.AutoSamplerUp:
                                    result = AutoSamplerDevice is null;
                                    if (IsConnectedToAutoSampler && AutoSamplerDevice is not null)
                                    {
                                        if (Comm26002700Device.SendASUpCommand(out string response85UP))
                                        {
                                            result = AutoSamplerDevice.ParseResponse(response85UP, out deviceName, out IsValidDevice, out samplePosition, out description);
                                        }
                                    }
                                    break;
                                case Types.Sequence2700CommandType.AutoSamplerMove:
                                    result = AutoSamplerDevice is null;
                                    if (IsConnectedToAutoSampler && SequenceSamplePosition is not null && AutoSamplerDevice is not null)
                                    {
                                        if (SendASMoveCommand(item, out string response85MV))
                                        {
                                            result = AutoSamplerDevice.ParseResponse(response85MV, out description, out IsValidDevice, out samplePosition, out deviceName);
                                        }
                                    }
                                    break;

                                case Types.Sequence2700CommandType.AutoSamplerDown:
                                    result = AutoSamplerDevice is null;
                                    if (IsConnectedToAutoSampler && AutoSamplerDevice is not null)
                                    {
                                        if (Comm26002700Device.SendASDownCommand(out string response85DN))
                                        {
                                            result = AutoSamplerDevice.ParseResponse(response85DN, out deviceName, out IsValidDevice, out samplePosition, out description);
                                        }
                                    }
                                    break;
                                case Types.Sequence2700CommandType.AutoSamplerWashPump:
                                    result = true;
                                    break;

                                case Types.Sequence2700CommandType.ValveStateScan:
                                    parametersToFilter = Types.ParameterNumberStr(Types.ParameterListFor2700.ValveState);
                                    // ValveStateScan and StatusBits differ only in the parameter
                                    // filter they send. Both hand the reply back through response
                                    // and resBody.
                                    result = Comm26002700Device.SendStatusReturnCommand(Comm26002700Device.CurrentDevId, out response86R1, out response, out resBody, parametersToFilter, item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.ScreenStringOut:
                                    OnSequenceStringOut?.Invoke(this, new SequenceStringOutEventArgs() { OutputString = item.CommandETFValue });
                                    result = true;
                                    break;
                                case Types.Sequence2700CommandType.StatusBits:
                                    parametersToFilter = Types.ParameterNumberStr(Types.ParameterListFor2700.CurrentStatusOf2700);
                                    result = Comm26002700Device.SendStatusReturnCommand(Comm26002700Device.CurrentDevId, out response86R1, out response, out resBody, parametersToFilter, item.InstrumentType);
                                    break;
                                case Types.Sequence2700CommandType.DDECapture:
                                    result = true;
                                    break;

                                case Types.Sequence2700CommandType.UserOut0:
                                    // User outputs 0 to 5 share one builder, taking the channel
                                    // from the case label and the on or off state from the ETF
                                    // value.
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700UserOut0To5Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.UserOut0, StringToBoolean(item.CommandETFValue), duration), item.InstrumentType);
                                    break;
                                case Types.Sequence2700CommandType.UserOut1:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700UserOut0To5Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.UserOut1, StringToBoolean(item.CommandETFValue), duration), item.InstrumentType);
                                    break;
                                case Types.Sequence2700CommandType.UserOut2:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700UserOut0To5Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.UserOut2, StringToBoolean(item.CommandETFValue), duration), item.InstrumentType);
                                    break;
                                case Types.Sequence2700CommandType.UserOut3:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700UserOut0To5Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.UserOut3, StringToBoolean(item.CommandETFValue), duration), item.InstrumentType);
                                    break;
                                case Types.Sequence2700CommandType.UserOut4:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700UserOut0To5Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.UserOut4, StringToBoolean(item.CommandETFValue), duration), item.InstrumentType);
                                    break;
                                case Types.Sequence2700CommandType.UserOut5:
                                    result = Comm26002700Device.SendActivateCommand(Comm26002700Device.Activate2700UserOut0To5Command(Comm26002700Device.CurrentDevId, Types.ActivateChannelListOf2700.UserOut5, StringToBoolean(item.CommandETFValue), duration), item.InstrumentType);
                                    break;

                                case Types.Sequence2700CommandType.Done:
                                    // The elapsed time at which Done ran is written through the
                                    // debug helper, with no exception attached.
                                    DebugTools.HandleExceptionWithExtraMessage($"------------------Run Done Command at {counter}s", null);
                                    result = Comm26002700Device.SendDoneCommand(Comm26002700Device.CurrentDevId, item.InstrumentType);
                                    //Stop sequence
                                    StopSequence();
                                    break;

                                default:
                                    break;
                            }
                        }
                        else if (item.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2700_2537Detector || item.InstrumentType == Types.InstrumentTypeOf26002700.InstrumentUDMDetector)
                        {
                            var bCommand = (Types.Sequence2700BoardCommandType)item.SequenceCommandType;
                            duration = Convert.ToInt32(item.CommandEndTime - item.CommandStartTime);
                        }

                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                //If result not success, stop sequence
                if (!result) StopSequence();
            }
            // In test mode the executed flag is cleared whether the command ran or not, so a
            // tested command stays runnable in a later real run.
            if (isSequenceCommandTest && item is not null)
            {
                item.HasBeenExecuted = false;
            }
            return result;

        }
        /// <summary>
        /// A move goes to the wash station when its ETF move value is 0 (2700) or when its rank
        /// among the moves makes it a wash station move (2600); any other move goes to the
        /// sequence's sample position.
        /// </summary>
        private bool SendASMoveCommand(Command item, out string response)
        {
            // For the 2600, the command's index in SequenceList is passed to
            // GetAutosampleMoveBehavior, so the rank is found by a list lookup each time the move
            // runs. For the 2700, only the trimmed text "0" selects the wash station.
            bool toWashStation = item.InstrumentType == Types.InstrumentTypeOf26002700.Instrument2700
                ? item.CommandETFValue.Trim() == "0"
                : GetAutosampleMoveBehavior(SequenceList.IndexOf(item)) == Types.AutosampleMoveBehavior.ToWashstation;
            // The null-forgiving operators rely on ParseAndRunCommandItem having checked the
            // device and sample position before it calls this method.
            return toWashStation ? Comm26002700Device!.SendASMoveToWashStationCommand(out response)
                : Comm26002700Device!.SendASMoveCommand(SequenceSamplePosition!, out response);
        }
        /// <summary>
        /// Returns true only when a device exists and reports itself connected. TimerTick stops the
        /// run whenever this is false.
        /// </summary>
        public bool IsConnected()
        {
            bool result = false;
            if (Comm26002700Device != null)
            {
                if (Comm26002700Device.IsConnected())
                {
                    result = true;
                }
            }
            return result;
        }
        /// <summary>
        /// An active run is stopped first, but only when the device is connected. Then the name,
        /// the commands and the stop time are cleared, and NeedToBeReset drops because an empty
        /// list has nothing to re-arm. ImportETFFile calls this before parsing, so a failed ETF
        /// import leaves the sequence empty.
        /// </summary>
        public void CleanAll()
        {
            if (IsSequenceRunning && IsConnected())
            {
                StopSequence();
            }
            SequenceName = "";
            SequenceList.Clear();
            SequenceStopTime = 0;
            NeedToBeReset = false;
        }
        /// <summary>
        /// Re-arms the list for another run. It stops an active run when the device is connected,
        /// then sets every command's CommandRestartTime to -1 and clears HasBeenExecuted, so
        /// ProcessCommandItem will run each command again.
        /// </summary>
        void ResetSequenceStatus()
        {
            if (IsSequenceRunning && IsConnected())
            {
                StopSequence();
            }
            NeedToBeReset = false;
            int count = SequenceList.Count;
            for (int i = 0; i < count; i = i + 1)
            {
                SequenceList[i].CommandRestartTime = -1;
                SequenceList[i].HasBeenExecuted = false;
            }

        }
        /// <summary>
        /// Builds a sequence that holds one default command for each friendly command name of the
        /// given instrument type; other instrument types get no commands added. No autosampler or
        /// sample position is given. Its autosampler commands therefore use whatever autosampler
        /// the device already holds, and they succeed without sending anything when the device has
        /// none.
        /// </summary>
        public static RunSequence GenerateACommandTestSequence(Types.InstrumentTypeOf26002700 instruType, Device26002700 device)
        {
            RunSequence result = new RunSequence(instruType, device, null, null);

            switch (instruType)
            {
                case Types.InstrumentTypeOf26002700.Instrument2600:
                    for (int i = 0; i < Definitions.Sequence2600CommandNames.Count; i++)
                    {
                        Command item = new Command()
                        {
                            InstrumentType = instruType,
                            SequenceCommandType = CommandTools.GetCommandTypeByFriendlyName(instruType, Definitions.Sequence2600CommandNames[i])
                        };
                        RunSequenceTools.AddACommand(result, item);
                    }
                    break;

                case Types.InstrumentTypeOf26002700.Instrument2700:
                    for (int i = 0; i < Definitions.Sequence2700CommandNames.Count; i++)
                    {
                        Command item = new Command()
                        {
                            InstrumentType = instruType,
                            SequenceCommandType = CommandTools.GetCommandTypeByFriendlyName(instruType, Definitions.Sequence2700CommandNames[i])
                        };
                        RunSequenceTools.AddACommand(result, item);
                    }
                    break;
            }
            return result;
        }
        /// <summary>
        /// Writes a header block, then one step block per command, with steps numbered from 0; an
        /// empty list gives an empty string. Times are rounded half up with Math.Floor(x + 0.5).
        /// For example, start 7.5 and end 10.2 write time 8 and duration 3, since 2.7 rounds to 3.
        /// Channel is the raw command type, and ImportETFFile reads back only channels 1 to 30.
        /// </summary>
        public string GenerateETFFile()
        {
            StringBuilder result = new StringBuilder();

            if (SequenceList.Count > 0)
            {
                // The header writes the command count as both the maximum and the current number
                // of steps, and it ignores value1 and value2.
                result.Append(GenerateETFFileBlock("", "", Description, ModifiedDate, RevWho, SequenceList.Count, true));
                int count = SequenceList.Count;
                for (int i = 0; i < count; i++)
                {
                    Command item = SequenceList[i];
                    result.Append(GenerateETFFileBlock(Convert.ToInt32(Math.Floor(item.CommandStartTime + 0.5)).ToString(), item.SequenceCommandType.ToString(), item.CommandETFValue, Convert.ToInt32(Math.Floor(item.CommandEndTime - item.CommandStartTime + 0.5)).ToString(), item.CommandNote, i));
                }
                // Filler blocks use time 9999 and channel 0, which ImportETFFile skips. Each
                // filler carries the command count as its label, so with 3 commands the block
                // [Step 3] appears 48 times after the real steps.
                for (int i = count; i <= MaxAmountOfETFBlocks; i++)
                {
                    result.Append(GenerateETFFileBlock("9999", "0", "0", "0", "", count));
                }
            }
            return result.ToString();
        }
        /// <summary>
        /// Each block is 11 text lines followed by one blank line. The import regex matches nothing
        /// on a blank line, and that keeps the 11-line stride in ImportETFFile aligned. In a step
        /// block, stepCount is the step label; in the header, it is the step count written twice.
        /// </summary>
        static string GenerateETFFileBlock(string value1, string value2, string value3, string value4, string value5, int stepCount, bool isHeader = false)
        {
            StringBuilder stringBuilder = new StringBuilder();

            if (isHeader)
            {
                stringBuilder.Append(ETFHeaderQuatation);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("Description1=Max steps");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value1,0=");
                stringBuilder.Append(stepCount);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description2=Num steps");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value2,0=");
                stringBuilder.Append(stepCount);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description3=Description");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value3,0=");
                stringBuilder.Append(value3);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description4=Rev Date");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value4,0=");
                stringBuilder.Append(value4);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description5=Rev Who");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value5,0=");
                stringBuilder.Append(value5);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append(Environment.NewLine);
            }
            else
            {
                stringBuilder.Append("[Step ");
                stringBuilder.Append(stepCount);
                stringBuilder.Append(']');
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description1=Time");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value1,0=");
                stringBuilder.Append(value1);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description2=Channel");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value2,0=");
                stringBuilder.Append(value2);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description3=Value");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value3,0=");
                stringBuilder.Append(value3);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description4=Duration");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value4,0=");
                stringBuilder.Append(value4);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("description5=Note");
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append("value5,0=");
                stringBuilder.Append(value5);
                stringBuilder.Append(Environment.NewLine);
                stringBuilder.Append(Environment.NewLine);
            }
            return stringBuilder.ToString();
        }
        /// <summary>
        /// Reads ETF text into 2600 commands, taking blocks of 11 non-blank lines in order. Exactly
        /// one [Header] block must appear. Each step with channel 1 to 30 becomes a command whose
        /// end time is its start plus a duration clamped at 0. The method returns false and adds
        /// nothing in several cases: 11 or fewer lines, a second header, no header, a number that
        /// does not parse, a truncated block, or a command that fails IsValidCommandItem.
        /// </summary>
        public bool ImportETFFile(string fileContent)
        {
            bool result = false;
            //[Header]
            //Description8 = Max steps
            //value8,0 = 50
            //description1 = Num steps
            //value1,0 = 50
            //description2 = Description
            //value2,0 = test product
            //description3 = Rev Date
            //value3,0 = 20201230
            //description4 = Rev Who
            //value4,0 =
            //

            //[Step 10]
            //description1 = Time
            //value1,0 = 8
            //description2 = Channel
            //value2,0 = 5
            //description3 = Value
            //value3,0 = 80
            //description4 = Duration
            //value4,0 = 1
            //description5 = Note
            //value5,0 = Sequence - Open valve 5

            //[Step 11]
            //description1 = Time
            //value1,0 = 9
            //description2 = Channel
            //value2,0 = 0
            //description3 = Value
            //value3,0 =
            //description4 = Duration
            //value4,0 = 2
            //description5 = Note
            //value5,0 =

            MatchCollection matches = Regex.Matches(fileContent, ".*[^\\s*\\r\\n]");
            // Each match from the pattern above is one non-blank line without its trailing
            // whitespace. Blank lines between blocks are dropped, so the offsets below count only
            // text lines.
            List<Command> ETFList = new List<Command>();

            //Each step/command needs 11 lines of strings, header contains 7 lines of strings.            
            if (matches.Count > LinesOfETFBlock)
            {
                //Clean all
                CleanAll();

                try
                {
                    bool hasHeader = false;

                    // The offsets follow the layout from GenerateETFFileBlock: label at +0, time
                    // at +2, channel at +4, value at +6, duration at +8 and note at +10, with
                    // description lines at the odd offsets. For example, the block that starts at
                    // match 11 reads its channel from match 15.
                    for (int i = 0; i < matches.Count; i = i + LinesOfETFBlock)
                    {
                        if (matches[i].Value.Trim() == ETFHeaderQuatation)
                        {
                            if (hasHeader == true) //Only one [Header] block is allowed in a .etf file
                            {
                                result = false;
                                break;
                            }
                            else
                            {
                                hasHeader = true;
                                // Trim and then Replace remove the key, so "value3,0=test product"
                                // becomes "test product".
                                Description = matches[i + 6].Value.Trim().Replace("value3,0=", "");
                                ModifiedDate = matches[i + 8].Value.Trim().Replace("value4,0=", "");
                                RevWho = matches[i + 10].Value.Trim().Replace("value5,0=", "");
                            }
                        }
                        else
                        {
                            // Channel and duration are parsed before the range check below. A
                            // skipped block with text that is not a number therefore still throws,
                            // and that fails the import.
                            int commandType = int.Parse(matches[i + 4].Value.Trim().Replace("value2,0=", ""));
                            double duration = double.Parse(matches[i + 8].Value.Trim().Replace("value4,0=", ""));

                            if (duration < 0) //Duration can't be less than 0
                            {
                                duration = 0;
                            }

                            // A block with channel 0 or channel 31 and above is skipped without an
                            // error, and the import goes on to the next block.
                            if (commandType > 0 && commandType < 31)
                            {
                                //ETF files only have commands that belong to instrument type 2600               
                                double startTime = double.Parse(matches[i + 2].Value.Trim().Replace("value1,0=", ""));

                                Command item = new Command()
                                {
                                    CommandStartTime = startTime,
                                    SequenceCommandType = commandType,
                                    InstrumentType = Types.InstrumentTypeOf26002700.Instrument2600,
                                    CommandETFValue = matches[i + 6].Value.Trim().Replace("value3,0=", ""),
                                    CommandEndTime = startTime + duration,
                                    CommandNote = matches[i + 10].Value.Trim().Replace("value5,0=", ""),
                                };

                                if (!RunSequenceTools.IsValidCommandItem(this, item))
                                {
                                    result = false;
                                    break;
                                }
                                else
                                {
                                    ETFList.Add(item);
                                }
                            }
                        }
                        // result turns true after every block that did not break the loop. A file
                        // holding only a header and filler blocks therefore succeeds with no
                        // commands.
                        result = true;
                    }

                    if (hasHeader == false) //.etf file must have one [Header] block
                    {
                        result = false;
                    }

                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                    result = false;
                }
            }

            //Only when everything is OK then we add ETFList to SequenceList
            if (result)
            {
                // The whole list is passed on only after every block has passed, so a failed
                // import adds none of its commands.
                RunSequenceTools.AddACommandList(this, ETFList);
            }

            return result;
        }
        /// <summary>
        /// Writes the seven-line ETFX header, then one 8-line block per command, with steps
        /// numbered from 0; an empty list gives an empty string. The header takes the sequence
        /// name, the date, the reviser and the 2700 level, instrument and method names. Unlike the
        /// ETF writer, it adds no filler blocks.
        /// </summary>
        public string GenerateETFXFile()
        {
            StringBuilder result = new StringBuilder();

            if (SequenceList.Count > 0)
            {
                //[ETFVersion]
                //DESCRIPTION=etf test-20201215
                //DATE=2020-12-15
                //REV=
                //LEVEL=LEVEL 0
                //INSTRUMENT=Instrument_1
                //METHOD=Method_1

                //[step 12]
                //start=23
                //channel=2
                //value=0.0%
                //eguvalue=0
                //rawvalue=0
                //duration=20
                //notes=

                //[step 13]
                //start=56
                //channel=5
                //value=ON
                //eguvalue=1
                //rawvalue=1
                //duration=1
                //notes=
                result.Append("[ETFVersion]" + Environment.NewLine);
                // DESCRIPTION carries SequenceName, whereas the ETF header carries Description.
                // ImportETFXFile reads it back into SequenceName.
                result.Append("DESCRIPTION=" + SequenceName + Environment.NewLine);
                result.Append("DATE=" + ModifiedDate + Environment.NewLine);
                result.Append("REV=" + RevWho + Environment.NewLine);
                result.Append("LEVEL=" + LevelNameFor2700ETFX + Environment.NewLine);
                result.Append("INSTRUMENT=" + InstrumentNameFor2700ETFX + Environment.NewLine);
                result.Append("METHOD=" + MethodNameFor2700ETFX + Environment.NewLine + Environment.NewLine);

                int count = SequenceList.Count;
                for (int i = 0; i < count; i++)
                {
                    result.Append(GenerateETFXFileBlock(i, SequenceList[i]));
                }

            }
            return result.ToString();
        }
        /// <summary>
        /// The three value lines depend on the channel. On/off channels write ON, 1 and 1 when the
        /// value is "1", and otherwise an empty value with 0 and 0. Channel 30 writes an empty
        /// value, eguvalue 0 and rawvalue -1. Any other channel copies the ETF value into all three
        /// lines.
        /// </summary>
        static string GenerateETFXFileBlock(int stepIndex, Command item)
        {
            StringBuilder result = new StringBuilder();
            result.Append("[Step " + stepIndex.ToString() + "]" + Environment.NewLine);
            result.Append("start=" + Convert.ToInt32(Math.Floor(item.CommandStartTime + 0.5)).ToString() + Environment.NewLine);
            result.Append("channel=" + item.SequenceCommandType.ToString() + Environment.NewLine);
            string currentString = "";

            // V01 to V11, channel 19 and UserOut0 to UserOut5 are written as on/off. Only the
            // exact trimmed text "1" counts as on, so a stored "2" or "ON" is written as off.
            if (item.SequenceCommandType >= (int)Types.Sequence2700CommandType.V01 && item.SequenceCommandType <= (int)Types.Sequence2700CommandType.V11 ||
                item.SequenceCommandType == 19 ||
                item.SequenceCommandType >= (int)Types.Sequence2700CommandType.UserOut0 && item.SequenceCommandType <= (int)Types.Sequence2700CommandType.UserOut5)
            {
                //For now item type is Instrument2700 and we don't have special cases inside 2800 commands like 26xx did.
                if (item.CommandETFValue.Trim() == "1")
                {
                    currentString = "ON";
                    result.Append("value=" + currentString + Environment.NewLine);
                    result.Append("eguvalue=" + "1" + Environment.NewLine);
                    result.Append("rawvalue=" + "1" + Environment.NewLine);
                }
                else
                {
                    result.Append("value=" + currentString + Environment.NewLine);
                    result.Append("eguvalue=" + "0" + Environment.NewLine);
                    result.Append("rawvalue=" + "0" + Environment.NewLine);
                }
            }
            else if (item.SequenceCommandType == 30)
            {
                // ImportETFXFile takes the ETF value from eguvalue, so a channel 30 step reads
                // back with the ETF value "0".
                result.Append("value=" + currentString + Environment.NewLine);
                result.Append("eguvalue=" + "0" + Environment.NewLine);
                result.Append("rawvalue=" + "-1" + Environment.NewLine);
            }
            else
            {
                // The ETF value text is copied unchanged into value, eguvalue and rawvalue. For
                // example, a 2700 heater value of 150 is written as 150 three times, and import
                // reads it back from eguvalue.
                result.Append("value=" + item.CommandETFValue + Environment.NewLine);
                result.Append("eguvalue=" + item.CommandETFValue + Environment.NewLine);
                result.Append("rawvalue=" + item.CommandETFValue + Environment.NewLine);
            }
            // Duration is end minus start, rounded half up: start 5 and end 7.4 write duration 2,
            // while end 7.5 writes 3.
            result.Append("duration=" + Convert.ToInt32(Math.Floor(item.CommandEndTime - item.CommandStartTime + 0.5)).ToString() + Environment.NewLine);
            result.Append("notes=" + item.CommandNote + Environment.NewLine + Environment.NewLine);

            return result.ToString();
        }
        public bool ImportETFXFile(string fileContent)
        {
            bool result = false;
            // For each line, the pattern takes everything up to the last character that is not
            // whitespace and not '*'. Each non-blank line gives one match and blank lines give
            // none, so positions count text lines only.
            MatchCollection matches = Regex.Matches(fileContent, ".*[^\\s*\\r\\n]");
            List<Command> ETFXList = new List<Command>();

            //Each step/command needs 8 lines of strings, header contains 7 lines of strings.                      
            if (matches.Count >= 15)
            {
                try
                {
                    SequenceName = matches[1].Value.Trim().Replace("DESCRIPTION=", "");
                    ModifiedDate = matches[2].Value.Trim().Replace("DATE=", "");
                    RevWho = matches[3].Value.Trim().Replace("REV=", "");
                    LevelNameFor2700ETFX = matches[4].Value.Trim().Replace("LEVEL=", "");
                    InstrumentNameFor2700ETFX = matches[5].Value.Trim().Replace("INSTRUMENT=", "");
                    MethodNameFor2700ETFX = matches[6].Value.Trim().Replace("METHOD=", "");

                    double duration = 0;
                    // result starts true here. Only a block that fails validation, or an exception
                    // from a malformed or truncated block, turns it false.
                    result = true;

                    // i moves forward by 8 per block, minus 2 inside the loop for a 6-line block.
                    // For example, two 6-line blocks start at 7 and 13, and a full block after
                    // them starts at 19.
                    for (int i = LinesOfEFTXHeader; i < matches.Count; i = i + LinesOfETFXBlock)
                    {
                        Command item = new Command();
                        bool hasToChangeIndex = false; //Duration might not be included if eguvalue==0
                        int lineOfBlock = 2;

                        string line7 = "";
                        // When fewer lines remain than a full block holds, line7 stays empty and
                        // the block is read in the 6-line form. If even that form runs past the
                        // end, the index error is caught and the import fails.
                        if (i + LinesOfETFXBlock - 2 < matches.Count)
                        {
                            line7 = matches[i + LinesOfETFXBlock - 2].Value.Trim();
                        }

                        if (!line7.IndexOf("duration=").Equals(0))
                        {
                            hasToChangeIndex = true;
                        }

                        item.InstrumentType = Types.InstrumentTypeOf26002700.Instrument2700;
                        item.CommandStartTime = double.Parse(matches[i + 1].Value.Trim().Replace("start=", ""));
                        item.SequenceCommandType = int.Parse(matches[i + 2].Value.Trim().Replace("channel=", ""));

                        if (hasToChangeIndex)
                        {
                            // In the 6-line form, match i+4 holds the duration and match i+5 holds
                            // the notes.
                            if (!double.TryParse(matches[i + LinesOfETFXBlock - 2 - lineOfBlock].Value.Trim().Replace("duration=", ""), out duration))
                            {
                                duration = 1; //if can't parse then duration = 1
                            }
                            if (duration < 0) //Duration can't be less than 0
                            {
                                duration = 0;
                            }
                            item.CommandETFValue = "0";
                            item.CommandEndTime = item.CommandStartTime + duration;
                            item.CommandNote = matches[i + LinesOfETFXBlock - 1 - lineOfBlock].Value.Trim().Replace("notes=", "");
                            // Stepping i back by 2 makes the next block start 6 lines after this
                            // one once the loop adds 8.
                            i = i - lineOfBlock;
                        }
                        else
                        {
                            if (!double.TryParse(line7.Replace("duration=", ""), out duration))
                            {
                                duration = 1; //if can't parse then duration = 1
                            }
                            if (duration < 0) //Duration can't be less than 0
                            {
                                duration = 0;
                            }
                            // In the full form, the ETF value comes from eguvalue rather than from
                            // the display value line, so a step written as ON reads back as "1"
                            // and OFF reads back as "0".
                            item.CommandETFValue = matches[i + 4].Value.Trim().Replace("eguvalue=", "");
                            item.CommandEndTime = item.CommandStartTime + duration;
                            item.CommandNote = matches[i + LinesOfETFXBlock - 1].Value.Trim().Replace("notes=", "");
                        }


                        // One invalid block ends the loop with result false, and nothing from this
                        // text is added.
                        if (!RunSequenceTools.IsValidCommandItem(this, item))
                        {
                            result = false;
                            break;
                        }
                        else
                        {
                            ETFXList.Add(item);
                        }
                    }

                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                    result = false;
                }
            }

            //Only when everything is OK then we add ETFXList to SequenceList
            if (result)
            {
                RunSequenceTools.AddACommandList(this, ETFXList);
            }

            return result;
        }
        /// <summary>
        /// Each line reads name, " From" start, " To" end, and then a value.
        /// </summary>
        public string GenerateScriptFile()
        {
            // Each command is formatted by the sequence's CurrentInstrumentType, not by the
            // command's own instrument type. For example, a 2600 HeaterA from 10 to 25.6 with
            // value 127 gives its script name, then " From 10 To 26 Value" and about 50.0 percent,
            // written in the current culture's percent format.
            StringBuilder result = new StringBuilder();
            int count = SequenceList.Count;

            for (int i = 0; i < count; i++)
            {
                // A command whose script name comes back empty is left out of the file. Done
                // commands are left out too, because their name is cleared below.
                string name = CommandTools.GetScriptNameByCommandType(SequenceList[i].InstrumentType, SequenceList[i].SequenceCommandType);
                string value = "";
                string fromPart = " From " + Convert.ToInt32(Math.Floor(SequenceList[i].CommandStartTime + 0.5)).ToString();
                // To carries the rounded end time, not the duration, and ImportScriptFile reads it
                // straight back as CommandEndTime.
                string toPart = " To " + Convert.ToInt32(Math.Floor(SequenceList[i].CommandEndTime + 0.5)).ToString();

                switch (CurrentInstrumentType)
                {
                    case Types.InstrumentTypeOf26002700.Instrument2600:
                        switch (SequenceList[i].SequenceCommandType)
                        {
                            case (int)Types.Sequence2600CommandType.HeaterA:
                            case (int)Types.Sequence2600CommandType.HeaterB:
                                // The percent text depends on the current culture, but
                                // ImportScriptFile reads only the first number from the value
                                // token.
                                value = " Value " + (int.Parse(SequenceList[i].CommandETFValue) / (double)MaxSettingHeaterValue).ToString("P1");
                                break;
                            case (int)Types.Sequence2600CommandType.FanA:
                            case (int)Types.Sequence2600CommandType.FanB:
                            case (int)Types.Sequence2600CommandType.V1Vent:
                            case (int)Types.Sequence2600CommandType.V2LoadA:
                            case (int)Types.Sequence2600CommandType.V3Gas:
                            case (int)Types.Sequence2600CommandType.V4WashPmp:
                            case (int)Types.Sequence2600CommandType.Opt1Aux:
                            case (int)Types.Sequence2600CommandType.Opt2Beep:
                                // Only the exact text "0" prints OFF. Any other value, including
                                // an empty one, prints ON.
                                if (SequenceList[i].CommandETFValue == "0")
                                {
                                    value = " Value OFF";
                                }
                                else
                                {
                                    value = " Value ON";
                                }
                                break;
                            case (int)Types.Sequence2600CommandType.Pump:
                                value = " Value " + (int.Parse(SequenceList[i].CommandETFValue) / (double)MaxSettingDACValue).ToString("P1");
                                break;
                            case (int)Types.Sequence2600CommandType.MFC:
                                // MFC values are written on the ETF flow scale of DeviceTools, which
                                // import reads back. For example, 4095 becomes 200.0 and 2048 becomes
                                // about 100.0, followed by "ml/m".
                                value = " Value " + DeviceTools.ETF_MFC_Value_To_FriendlyValue(int.Parse(SequenceList[i].CommandETFValue)).ToString("F1") + "ml/m";
                                break;
                            case (int)Types.Sequence2600CommandType.AD24Start:
                                // AD24Start is written with its From and To times but with no
                                // value.
                                value = "";
                                break;
                            case (int)Types.Sequence2600CommandType.Done:
                                name = "";
                                fromPart = "";
                                toPart = "";
                                value = "";
                                break;
                            default:
                                // Commands that have no special case keep their To time but lose
                                // their value.
                                value = "";
                                break;
                        }
                        break;
                    case Types.InstrumentTypeOf26002700.Instrument2700:
                        switch (SequenceList[i].SequenceCommandType)
                        {
                            case (int)Types.Sequence2700CommandType.UserOut0:
                            case (int)Types.Sequence2700CommandType.UserOut1:
                            case (int)Types.Sequence2700CommandType.UserOut2:
                            case (int)Types.Sequence2700CommandType.UserOut3:
                            case (int)Types.Sequence2700CommandType.UserOut4:
                            case (int)Types.Sequence2700CommandType.UserOut5:
                            case (int)Types.Sequence2700CommandType.V01:
                            case (int)Types.Sequence2700CommandType.V02:
                            case (int)Types.Sequence2700CommandType.V03:
                            case (int)Types.Sequence2700CommandType.V04:
                            case (int)Types.Sequence2700CommandType.V05:
                            case (int)Types.Sequence2700CommandType.V06:
                            case (int)Types.Sequence2700CommandType.V07:
                            case (int)Types.Sequence2700CommandType.V08:
                            case (int)Types.Sequence2700CommandType.V09:
                            case (int)Types.Sequence2700CommandType.V10:
                            case (int)Types.Sequence2700CommandType.V11:
                                if (SequenceList[i].CommandETFValue == "0")
                                {
                                    value = " Value OFF";
                                }
                                else
                                {
                                    value = " Value ON";
                                }
                                break;
                            case (int)Types.Sequence2700CommandType.TrapOvenTemp:
                            case (int)Types.Sequence2700CommandType.GCOvenTemp:
                            case (int)Types.Sequence2700CommandType.PyroTemp:
                            case (int)Types.Sequence2700CommandType.HotPlateHeater:
                                // 2700 heater values are written as stored, followed by the degree
                                // sign. ImportScriptFile reads the number back through
                                // UserFriendlyValueToETFValue.
                                value = " Value " + SequenceList[i].CommandETFValue + "℃";
                                break;
                            case (int)Types.Sequence2700CommandType.AutoSamplerMove:

                                // Move values 0, -1, -2 and -3 print the matching entry of
                                // Definitions.AutoSamplerMoveListFor2700, and any other value
                                // prints no value at all.
                                if (SequenceList[i].CommandETFValue.Trim() == "0")
                                {
                                    value = " Value " + Definitions.AutoSamplerMoveListFor2700[0];
                                }
                                else if (SequenceList[i].CommandETFValue.Trim() == "-1")
                                {
                                    value = " Value " + Definitions.AutoSamplerMoveListFor2700[1];
                                }
                                else if (SequenceList[i].CommandETFValue.Trim() == "-2")
                                {
                                    value = " Value " + Definitions.AutoSamplerMoveListFor2700[2];
                                }
                                else if (SequenceList[i].CommandETFValue.Trim() == "-3")
                                {
                                    value = " Value " + Definitions.AutoSamplerMoveListFor2700[3];
                                }
                                break;
                            case (int)Types.Sequence2700CommandType.AD24Start:
                                value = "";
                                break;
                            case (int)Types.Sequence2700CommandType.Done:
                                name = "";
                                fromPart = "";
                                toPart = "";
                                value = "";
                                break;
                            default:
                                value = "";
                                break;
                        }
                        break;
                }

                if (name != "")
                {
                    result.Append(name);
                    result.Append(fromPart);
                    result.Append(toPart);
                    result.Append(value);
                    result.Append(Environment.NewLine);
                }
            }

            return result.ToString();
        }
        /// <summary>
        /// Reads one command from each non-blank line in the form GenerateScriptFile writes. The
        /// commands are added only when every line parses and passes IsValidCommandItem; the first
        /// bad line ends the import with false and adds nothing. The script name is looked up with
        /// the sequence's CurrentInstrumentType, while value conversion and the stored
        /// InstrumentType use the InstrumentType argument. Notes are not read, and an empty text
        /// returns false.
        /// </summary>
        public bool ImportScriptFile(string fileContent, Types.InstrumentTypeOf26002700 InstrumentType)
        {
            bool result = false;

            List<Command> tempList = new List<Command>();

            //Lets fill result.SequenceList
            MatchCollection mc = Regex.Matches(fileContent, ".*[^\\s*\\r\\n]");
            int count = mc.Count;


            for (int i = 0; i < count; i++)
            {
                Command item = new Command();
                int index = 0;
                // Splits the line into whitespace-separated tokens. The pattern also produces
                // empty matches, which the IsNullOrWhiteSpace test skips, so index counts real
                // tokens only.
                MatchCollection mc2 = Regex.Matches(mc[i].Value, "[^[^\\s]*]*");
                int commandType = -1;
                double commandStartTime = -1;
                double commandEndTime = 0;
                string eTFValue = "";
                int count2 = mc2.Count;

                for (int j = 0; j < count2; j++)
                {
                    string txtContent = mc2[j].Value.Trim();
                    if (!string.IsNullOrWhiteSpace(txtContent))
                    {

                        // Tokens are read by position: 0 is the name, 2 the start, 4 the end and 6
                        // the value. Tokens 1, 3 and 5 are the From, To and Value words, which are
                        // not checked, and any token after 6 is ignored. For example, a valve name
                        // followed by "From 5 To 9 Value ON" gives start 5, end 9 and ETF value
                        // "1".
                        switch (index)
                        {
                            case 0:
                                commandType = CommandTools.GetCommandTypeByScriptName(this.CurrentInstrumentType, txtContent);
                                if (commandType == -1)
                                {
                                    result = false; //command name not valid
                                }
                                else
                                    result = true;
                                break;
                            case 2:
                                // After rounding half up, starts down to -0.5 pass. For example,
                                // -0.4 rounds to 0 and passes, while -0.6 rounds to -1 and fails
                                // the line. The command stores the value unrounded.
                                if (double.TryParse(txtContent, out commandStartTime))
                                {
                                    //Minimum 0.5 second
                                    if (Convert.ToInt32(Math.Floor(commandStartTime + 0.5)) < 0)
                                    {
                                        result = false;
                                    }
                                    else
                                    {
                                        result = true;
                                    }
                                }
                                else
                                {
                                    result = false;
                                }
                                break;
                            case 4:
                                // End times follow the same rounding rule as start times and are
                                // also stored unrounded.
                                if (double.TryParse(txtContent, out commandEndTime))
                                {
                                    //Minimum 0.5 second
                                    if (Convert.ToInt32(Math.Floor(commandEndTime + 0.5)) < 0)
                                    {
                                        result = false;
                                    }
                                    else
                                    {
                                        result = true;
                                    }
                                }
                                else
                                {
                                    result = false;
                                }
                                break;
                            case 6:
                                // ON and OFF match in any letter case and become "1" and "0".
                                // Autosampler move names also match in any case and become 0 to
                                // -3, which reverses GenerateScriptFile's 2700 mapping.
                                if (txtContent.ToUpper() == "ON")
                                {
                                    eTFValue = "1";
                                }
                                else if (txtContent.ToUpper() == "OFF")
                                {
                                    eTFValue = "0";
                                }
                                else if (txtContent.ToLower() == Definitions.AutoSamplerMoveListFor2700[0].ToLower())
                                {
                                    eTFValue = "0";
                                }
                                else if (txtContent.ToLower() == Definitions.AutoSamplerMoveListFor2700[1].ToLower())
                                {
                                    eTFValue = "-1";
                                }
                                else if (txtContent.ToLower() == Definitions.AutoSamplerMoveListFor2700[2].ToLower())
                                {
                                    eTFValue = "-2";
                                }
                                else if (txtContent.ToLower() == Definitions.AutoSamplerMoveListFor2700[3].ToLower())
                                {
                                    eTFValue = "-3";
                                }
                                else
                                {
                                    // The number is read from this value token, so "50.0%" or
                                    // "150℃" give 50.0 and 150.
                                    MatchCollection numbers = Regex.Matches(txtContent, @"\d*[\.\d]\d*");
                                    double num;

                                    // A value with no digits, or a first number that does not
                                    // parse, fails the line. The break leaves the index switch
                                    // before result is set true.
                                    if (numbers.Count > 0)
                                    {
                                        if (!double.TryParse(numbers[0].Value, out num))
                                        {
                                            result = false;
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        result = false;
                                        break;
                                    }
                                    // Only 2600 heater, pump and MFC values and 2700 heater values
                                    // are converted back into ETF units. Other commands of these
                                    // instrument types, and detector commands, keep the whole
                                    // value token, such as "50.0%", as their ETF value.
                                    switch (InstrumentType)
                                    {
                                        case Types.InstrumentTypeOf26002700.Instrument2600:

                                            switch (commandType)
                                            {
                                                case (int)Types.Sequence2600CommandType.HeaterA:
                                                case (int)Types.Sequence2600CommandType.HeaterB:
                                                case (int)Types.Sequence2600CommandType.Pump:
                                                    eTFValue = RunSequenceTools.UserFriendlyValueToETFValue(this, num, Types.InstrumentTypeOf26002700.Instrument2600, commandType);
                                                    break;
                                                case (int)Types.Sequence2600CommandType.MFC:
                                                    eTFValue = RunSequenceTools.UserFriendlyValueToETFValue(this, num, Types.InstrumentTypeOf26002700.Instrument2600, commandType);
                                                    break;
                                                default:
                                                    eTFValue = txtContent;
                                                    break;
                                            }
                                            break;
                                        case Types.InstrumentTypeOf26002700.Instrument2700:
                                            switch (commandType)
                                            {
                                                case (int)Types.Sequence2700CommandType.TrapOvenTemp:
                                                case (int)Types.Sequence2700CommandType.GCOvenTemp:
                                                case (int)Types.Sequence2700CommandType.PyroTemp:
                                                case (int)Types.Sequence2700CommandType.HotPlateHeater:
                                                    eTFValue = RunSequenceTools.UserFriendlyValueToETFValue(this, num, Types.InstrumentTypeOf26002700.Instrument2700, commandType);
                                                    break;
                                                default:
                                                    eTFValue = txtContent;
                                                    break;
                                            }
                                            break;
                                        case Types.InstrumentTypeOf26002700.Instrument2700_2537Detector:
                                        case Types.InstrumentTypeOf26002700.InstrumentUDMDetector:
                                            eTFValue = txtContent;
                                            break;
                                        default:
                                            break;
                                    }

                                }
                                // Every value token that gets this far sets result true, even for
                                // an instrument type with no case, which leaves eTFValue empty.
                                result = true;
                                break;
                        }
                        index++;
                    }

                    //if not valid, break!
                    if (!result)
                    {
                        // Token reading stops at the first failure, and the outer check below then
                        // ends the whole import.
                        break;
                    }
                }

                // The item is filled even when the line failed, but it is kept only after passing
                // both checks below.
                item.SequenceCommandType = commandType;
                item.InstrumentType = InstrumentType;
                item.CommandStartTime = commandStartTime;
                item.CommandEndTime = commandEndTime;
                item.CommandETFValue = eTFValue;

                //if not valid, break!
                if (!result)
                {
                    break;
                }

                //Check and see if the item is valid
                if (!RunSequenceTools.IsValidCommandItem(this, item))
                {
                    result = false;
                    break;
                }
                else
                {
                    tempList.Add(item);
                }
            }
            if (result)
            {
                RunSequenceTools.AddACommandList(this, tempList);
            }

            return result;
        }
    }
}
