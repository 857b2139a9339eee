/*
 * Drives 2600 and 2700 instruments, 2537 and UDM detector boards, and an attached auto sampler,
 * all over one serial port. Each instrument command is built as prefix, device ID, comma, command
 * code, optional data and CR. It is sent under COMPortAccessMutex, read back up to CR LF, and
 * judged by Check26002700_Response. A System.Timers timer drives polling: 2600/2700 read numbered
 * AD24 lines after a Go command and restart the Go when the count runs out, while detector types
 * queue raw bytes and rebuild checksummed frames. Connect or AutoCheckAndSetInstrumentType must
 * set CurrentInstrumentType first, because every switch here keys on it.
 */
using WelmeTia.Utilities;
using System.Timers;
using System.Collections.Generic;
using System;
using WelmeTia.Devices.DataFrame;
using System.Threading.Tasks;
using Types = WelmeTia.Devices.Types;
using System.IO.Ports;
using WelmeTia.IO.Ports;
using SerialPort = WelmeTia.IO.Ports.SerialPort;
using System.Text.RegularExpressions;
using Regex = System.Text.RegularExpressions.Regex;
using System.Threading;
using WelmeTia.Devices.AS;
using System.Collections.Concurrent;
using System.Globalization;
using System.Linq;

namespace WelmeTia.Devices
{
    /// <summary>
    /// Device 2600 and 2700 control
    /// </summary>
    public class Device26002700 : BaseDevice26002700
    {
        /// <summary>
        /// Success markers for auto sampler replies. CheckSucceededResponse accepts a cleaned reply
        /// that contains either text anywhere, so a reply with ERR(0) counts as success just like
        /// OK. A reply such as ERR(1) that holds neither marker does not.
        /// </summary>
        private const string AutoSamplerSuccessfulResponseOK = "OK";
        private const string AutoSamplerSuccessfulResponseERR = "ERR(0)";

        public const int COMPortsResponseDelayTime = 100;
        /// <summary>
        /// Milliseconds Port.ReadData waits for the CR LF end flag after a parameter set, status,
        /// done, go or read-AD command. The activate and reset senders pass a literal 1000 instead,
        /// so changing this value does not affect them.
        /// </summary>
        public const int COMPorts26002700CommandTimeOut = 1000;
        public const int COMPortsAutoSamplerResponseDelayTime = 1000;
        public const int COMPortsAutoSampler_Reset_ResponseDelayTime = 20000;

        /// <summary>
        /// Offsets of the first comma in a reply, before the device ID is counted.
        /// GetFirstComaIndexOfResponse adds CurrentDevId.Length, so with the two-byte ID a 2600
        /// gives 5 + 2 = 7 and a 2700 gives 4 + 2 = 6. Any other type falls back to the 2600 value.
        /// </summary>
        protected const int FirstComaIndexOf2600Response = 5;
        protected const int FirstComaIndexOf2700Response = 4;

        /// <summary>
        /// Frame markers checked by Process2700BoardFrame. A detector frame must start with a byte
        /// equal to HeaderOf2700DetectorFrame, and the byte right after it must equal
        /// LengthOf2700DetectorFrame; otherwise the partial frame is dropped and the search for a
        /// header starts again.
        /// </summary>
        protected const byte HeaderOf2700DetectorFrame = 68;
        protected const byte LengthOf2700DetectorFrame = 47;

        /// <summary>
        /// Valve numbers used to flush with carrier gas. FLushAirValveIndex returns 4 for a 2600
        /// and 11 for every other type, and SetCarrierGas2600/2700 use them as defaults. 11 is also
        /// the top valve Activate2700Valve1to11Command accepts.
        /// </summary>
        private const int FlushAirValveIndex2600 = 4;
        private const int FlushAirValveIndex2700 = 11;

        /// <summary>
        /// Re-entry guard for PollingWorkInThread: 1 means free, 0 means a tick is running. Because
        /// it is static, one guard serves every Device26002700 in the process. While one instance's
        /// tick runs, a tick of any other instance returns at once without polling.
        /// </summary>
        private static int canEnter = 1;

        /// <summary>
        /// DevId: this can be selected from a textbox, but default is "10"
        /// </summary>
        public static List<byte> DefaultDeviceID { get; } = new List<byte> {
            "1".StringToAscByte(),
            "0".StringToAscByte(),
        };

        /// <summary>
        /// Passed to every ReadFrameOf2700Board built here, so it selects how detector frames are
        /// decoded, whether they come from the byte stream or from the 2700 status reply. The
        /// constructor sets it from boardADCType, Old by default.
        /// </summary>
        public Types.BoardADCType CurrentBoardADCType { get; set; }

        /// <summary>
        /// Target of the auto sampler commands. While it is null, every SendAS method raises its
        /// failure info event and returns false with a null response, and CheckAutoSampleStatus
        /// skips its ChangeConnectStatus call.
        /// </summary>
        public AutoSampler AutoSamplerDevice { get; private set; }
        /// <summary>
        /// Swaps the auto sampler after construction. The next SendAS call uses the new object,
        /// including that object's own WashstationPosition.
        /// </summary>
        public void SetAutoSampler(AutoSampler autoSampler)
        {
            AutoSamplerDevice = autoSampler;
        }

        public Types.MFCType CurrentMFCType { get; set; } = Types.MFCType.MFC500;

        /// <summary>
        /// Backing int for IsPolling, kept as 0 or 1 so Interlocked.Exchange can write it from the
        /// timer thread and from callers alike.
        /// </summary>
        private int _m_isPolling = 0;
        /// <summary>
        /// Number of the next AD24 line SendReadADDataCommand asks for, counted from 1. It rises by
        /// one only when a read returns digits, and PrepareAD24Polling puts it back to 1.
        /// </summary>
        protected int currentAD24ReadingLineCounter = 1;
        /// <summary>
        /// Number of lines the last Go command asked for. PollingWorkInThread reads single lines
        /// while the counter is below it, then finishes and restarts the Go cycle once the counter
        /// reaches it.
        /// </summary>
        protected int currentAD24ReadingLineTotal = 1;
        /// <summary>
        /// Marks that the next data event is the first after a reset start. StartAD24Polling sets
        /// it from needToReset, and it is passed with status, AD24 and detector frame events. It is
        /// cleared after the first AD24 line or detector frame is reported.
        /// </summary>
        protected bool IsTheFirstReading { get; set; } = true;


        public string UniqueID { get; set; } = Guid.NewGuid().ToString();
        public string FriendlyName { get; set; } = String.Empty;
        public string SerialNumber { get; set; } = string.Empty;

        /// <summary>
        /// Default setting for Polling Cycle (950 ms for AD24 and 75 ms for AD 2700) in constructor .
        /// </summary>
        public static int PollingCycleOfAD2426002700 { get; } = 950;
        /// <summary>
        /// Polling clock. System.Timers.Timer raises Elapsed on a thread-pool thread every
        /// interval, so ticks can overlap each other and run beside caller threads; this is why
        /// PollingWorkInThread uses the canEnter guard and every port exchange takes
        /// COMPortAccessMutex. The interval is 950 ms for 2600/2700 and 75 ms for detector types.
        /// </summary>
        protected System.Timers.Timer PollingTimer { get; } = new System.Timers.Timer();

        /// <summary>
        /// Tick interval for the 2537 and UDM detector types, set by StartAD24Polling. Each tick
        /// drains whatever bytes the port holds into the frame queue.
        /// </summary>
        public static int PollingCycleOf2700Board { get; } = 75;// 75 ms

        /// <summary>
        /// Comma byte that separates device ID, command code and fields. Get26002700ResponseBody
        /// and SendReadADDataCommand search replies for it, and ComaByteArray inserts it when
        /// commands are built.
        /// </summary>
        protected byte ComaByte { get; } = ",".StringToAscByte();
        protected List<byte> ComaByteArray { get; } = new List<byte>() {
            ",".StringToAscByte()
        }; 

        /// <summary>
        /// Four bytes that start every command frame. Get26002700ResponseBody also uses its Count:
        /// it expects a reply's device ID to begin one byte after a prefix of this length and to
        /// end right before the first comma. Changing the prefix length therefore changes reply
        /// parsing too.
        /// </summary>
        protected List<byte> CommandPrefix { get; } = new List<byte>()
        {
            (byte)(27),
            "@".StringToAscByte(),
            "T".StringToAscByte(),
            ":".StringToAscByte(),
        };

        /// <summary>
        /// Terminator GenerateCommand appends to every command frame.
        /// </summary>
        protected List<byte> CR { get; } = new List<byte>() { (byte)13 }; // Carriage Return

        protected List<byte> LF { get; } = new List<byte>() { (byte)10 }; // Line Feed

        protected List<byte> CRLF { get; } = new List<byte>() { (byte)13, (byte)10 }; // Carriage Return and Line Feed

        protected bool HasAutSampler { get; set; } = false;

        protected List<byte> AutoSamplerAuxReadCommand { get; } = new List<byte>()
        {
            "a".StringToAscByte(),
            "u".StringToAscByte(),
            "x".StringToAscByte(),
            "_".StringToAscByte(),
            "r".StringToAscByte(),
            "e".StringToAscByte(),
            "a".StringToAscByte(),
            "d".StringToAscByte(),
            "(".StringToAscByte(),
            ")".StringToAscByte(),
            (byte)13, //CR
        };

        protected List<byte> AutoSamplerOKResponse { get; } = new List<byte>()
        {
            "O".StringToAscByte(),
            "K".StringToAscByte(),
        };

        protected List<byte> AutoSamplerErrorResponse { get; } = new List<byte>()
        {
            "E".StringToAscByte(),
            "R".StringToAscByte(),
            "R".StringToAscByte(),
        };

        protected int ShortestLengthOfAutoSamplerCommand { get; } = 8;

        /// <summary>
        /// Text comma used only to join code and body in info event messages.
        /// </summary>
        protected string ComaString { get; } = ",";

        /// <summary>
        /// First byte that marks a reply code as a result code. Check26002700_Response accepts any
        /// reply whose code does not start with it, and judges codes that do against the E-code
        /// lists below.
        /// </summary>
        protected byte CommandResponseCode { get; } = "E".StringToAscByte();

        /// <summary>
        /// Complete result codes, compared byte by byte with the text between the reply's first two
        /// commas. E00 is always success. E01, E72 and E51 count as success only when the caller's
        /// passE01Error, passE72Error or passE51Error flag allows it, and E51 only on a 2700.
        /// </summary>
        protected List<byte> OkResponseCode { get; } = new List<byte> { "E".StringToAscByte(), "0".StringToAscByte(), "0".StringToAscByte() };
        protected List<byte> E01ErrorCode { get; } = new List<byte> { "E".StringToAscByte(), "0".StringToAscByte(), "1".StringToAscByte() };
        protected List<byte> E72ErrorCode { get; } = new List<byte> { "E".StringToAscByte(), "7".StringToAscByte(), "2".StringToAscByte() };
        protected List<byte> E51ErrorCode { get; } = new List<byte> { "E".StringToAscByte(), "5".StringToAscByte(), "1".StringToAscByte() };

        /// <summary>
        /// One-letter command codes placed after the device ID and comma: S status return, P
        /// parameter set, A activate, D done, G go, R read AD data and Z reset. Each is used by its
        /// own Generate method.
        /// </summary>
        protected List<byte> StatusReturnCommandCode { get; } = new List<byte> { "S".StringToAscByte() };
        protected List<byte> ParameterSetCommandCode { get; } = new List<byte> { "P".StringToAscByte() };
        protected List<byte> ActivateCommandCode { get; } = new List<byte> { "A".StringToAscByte() };
        protected List<byte> DoneCommandCode { get; } = new List<byte> { "D".StringToAscByte() };
        protected List<byte> GoCommandCode { get; } = new List<byte> { "G".StringToAscByte() };
        protected List<byte> ReadADDataCommandCode { get; } = new List<byte> { "R".StringToAscByte() };

        protected List<byte> ResetSyrelorInstrumentCommandCode { get; } = new List<byte> { "Z".StringToAscByte() };

        /// <summary>
        /// Lines requested by each Go command in the polling loop. 500 is also the highest count
        /// GenerateGoCommand and SendReadADDataCommand accept, so a larger value makes the Go
        /// command fail to generate.
        /// </summary>
        protected int CurrentNumberOfLineForGoCommand { get; set; } = 500;
        /// <summary>
        /// Line count for the Go command PrepareAD24Polling sends first on a 2600, ahead of the
        /// real Go command, so the instrument receives a zero-line Go before each new cycle.
        /// </summary>
        protected int StopGoCommand { get; set; } = 0; // Special Case: 0 line, a.k.a. no AD26 will be sent back.
        /// <summary>
        /// Device ID bytes sent with every command issued by the polling, status, EEPROM and serial
        /// number methods; its length also feeds GetFirstComaIndexOfResponse. The property can't be
        /// given a new array, but the bytes inside can be changed.
        /// </summary>
        public byte[] CurrentDevId { get; } = new byte[] { "1".StringToAscByte(), "0".StringToAscByte() };
        /// <summary>
        /// Default setting for Sequence Cycle (500 ms) in constructor .
        /// </summary>
        public int PollingCycleOfSequence26002700 { get; } = 500;

        public int SequenceCycleOfSequence26002700 { get; } = 100;

        /// <summary>
        /// End flag passed to Port.ReadData for every instrument reply. Get26002700ResponseBody
        /// drops the last two bytes of a reply, matching this flag's length.
        /// </summary>
        protected byte[] AcknowledgeFrameEndFlag { get; } = new byte[] { 13, 10 };
        public SerialPort Port { get; set; } = null;
        /// <summary>
        /// Serialises every exchange on the port across the polling timer and caller threads. A
        /// Mutex belongs to the thread that acquired it, so each sender releases it in a finally
        /// block on that same thread.
        /// </summary>
        private Mutex COMPortAccessMutex { get; } = new Mutex();

        /// <summary>
        /// Heater limits refreshed by CheckInstrumentStatus from the PWMHeaterMaxLimits status of a
        /// 2600. They keep these defaults when fewer than four numbers come back.
        /// </summary>
        protected int HeaterASafeValueSettingOf2600 { get; set; } = 50;
        protected int HeaterBSafeValueSettingOf2600 { get; set; } = 50;
        protected int HeaterATimeLimitOnHighValueOf2600 { get; set; } = 32;
        protected int HeaterBTimeLimitOnHighValueOf2600 { get; set; } = 32;

        /// <summary>
        /// 2700 limits refreshed by CheckInstrumentStatus from the HeaterTemperatureLimit status.
        /// They stay 0 until a reply with at least seven numbers arrives.
        /// </summary>
        protected double MaxTrapHeaterTempOf2700 { get; set; } = 0;
        protected double MaxGCOvenHeaterTempOf2700 { get; set; } = 0;
        protected double MaxPyroHeaterTempOf2700 { get; set; } = 0;
        protected double MaxHotPlateHeaterTempOf2700 { get; set; } = 0;
        protected int MaxGCOvenFanSpeedOf2700 { get; set; } = 0;
        protected int MinGCOvenFanSpeedOf2700 { get; set; } = 0;

        /// <summary>
        /// Bytes read from a detector-type port, waiting to be assembled into frames by
        /// Process2700BoardFrame. StopAD24Polling empties it whenever it does not send a Done
        /// command.
        /// </summary>
        protected ConcurrentQueue<byte> ReadingsOf2700BoardQueue { get; set; } = new ConcurrentQueue<byte>();
        /// <summary>
        /// Frame assembly state. 0 means hunting for a header and 1 means the length byte is due.
        /// From 2 up it is the index where the next frame byte goes, up to 51 for the last byte.
        /// </summary>
        private int FlagOfReadingsOf2700Board { get; set; } = 0;
      
        /// <summary>
        /// Max output value (mA) for device 2600
        /// </summary>
        public double MaxOutputOf2600 { get; } = 20;

        /// <summary>
        /// Min output value (mA) for device 2600
        /// </summary>
        public double MinOutputOf2600 { get; } = -20;

        /// <summary>
        /// Invalid output value (mA) for device 2600
        /// </summary>
        public static double InvalidOutputOf2600 { get; } = Double.MinValue;

        /// <summary>
        /// Device 2600 serial number length (some 2700 also has the same length)
        /// </summary>
        private const int LengthOfSerialNumber = 4;

        /// <summary>
        /// Constructor.
        /// </summary>
        public Device26002700(Types.InstrumentTypeOf26002700 instruType, 
            SerialPort comPort = null, 
            AutoSampler autoSampler = null,
            Types.BoardADCType boardADCType = Types.BoardADCType.Old)
            : base(instruType)
        {
            // Port is always non-null after construction, so IsConnected depends only on
            // Port.IsConnected until ClearAll sets Port to null.
            if (comPort == null)
                comPort = new SerialPort();

            CurrentBoardADCType = boardADCType;

            Port = comPort;
            // OpenCOMPort attaches the same two handlers when it recreates the port after
            // Disconnect, so raw traffic and general port errors keep reaching this instance's
            // events.
            Port.OnCOMPortGeneralError += COMPortGeneralErrorHandler;
            Port.OnCOMPortCommunicating += Port_OnCOMPortCommunicating;

            // The timer stays off until StartAD24Polling has prepared polling. 950 ms is only a
            // starting interval, replaced there for each instrument type.
            PollingTimer.Enabled = false;
            PollingTimer.Interval = Device26002700.PollingCycleOfAD2426002700; // default setting for 2600/2700
            PollingTimer.Elapsed += new ElapsedEventHandler(PollingTimerTick);

            // May be null; the auto sampler commands then fail until SetAutoSampler supplies an
            // object.
            AutoSamplerDevice = autoSampler;
        }

        /// <summary>
        /// Member variable - IsPolling
        /// </summary>
        public bool IsPolling
        {
            // True only when the backing int holds 1. The setter stores 1 or 0 with
            // Interlocked.Exchange.
            get
            {
                return _m_isPolling == 1;
            }
            // Clearing this is how the polling loop is told to stop: the next tick sees false and
            // calls StopAD24Polling(true).
            set
            {
                if (value)
                    Interlocked.Exchange(ref _m_isPolling, 1);
                else
                    Interlocked.Exchange(ref _m_isPolling, 0);
            }
        }


        /// <summary>
        /// Elapsed handler of PollingTimer. It runs on a thread-pool thread and does all of the
        /// polling work synchronously there.
        /// </summary>
        protected void PollingTimerTick(object sender, EventArgs e)
        {
            PollingWorkInThread();
        }

        /// <summary>
        /// One polling step. For 2600/2700 it reads the next AD24 line, or at the end of a Go cycle
        /// finishes the cycle and restarts it. For detector types it drains the port into the frame
        /// queue. A failed step clears IsPolling, and the following tick then stops polling and,
        /// for 2600/2700, sends Done.
        /// </summary>
        protected void PollingWorkInThread()
        {
            // CompareExchange swaps canEnter from 1 to 0 and returns the old value. An old value
            // of 0 means another tick is still running, which happens when a step outlasts the
            // interval: for example, a 2700 read with its 200 ms wait and up to 1000 ms read
            // timeout against a 950 ms tick. This tick is then skipped.
            if (Interlocked.CompareExchange(ref canEnter, 0, 1) == 0)
                return;

            try
            {
                if (IsPolling)
                {
                    bool sendSucceeded = false;

                    // Instrument types not listed, such as InvalidInstrument, leave sendSucceeded
                    // false, so the step clears IsPolling.
                    switch (CurrentInstrumentType)
                    {
                        case Types.InstrumentTypeOf26002700.Instrument2600:
                        case Types.InstrumentTypeOf26002700.Instrument2700:
                            if (currentAD24ReadingLineCounter < currentAD24ReadingLineTotal)
                            {
                                sendSucceeded = PollingWorkInThreadProc();
                            }
                            else
                            {
                                // The timer is turned off first so no tick fires during the last
                                // reads and the restart; StartAD24Polling turns it back on. Two
                                // more line reads follow with whatever the counter then holds.
                                // sendSucceeded ends up as the restart's result, and the restart
                                // resets the counter to 1 through PrepareAD24Polling without
                                // sending Done.
                                PollingTimer.Enabled = false;
                                sendSucceeded = PollingWorkInThreadProc();
                                sendSucceeded = PollingWorkInThreadProc();
                                sendSucceeded = StartAD24Polling(false, false);
                            }
                            break;

                        case Types.InstrumentTypeOf26002700.Instrument2700_2537Detector:
                        case Types.InstrumentTypeOf26002700.InstrumentUDMDetector:
                            // Detector types receive no commands while polling. Each tick just
                            // reads what has arrived and lets Process2700BoardFrame raise one
                            // event per complete frame.
                            sendSucceeded = ReadDataFrameFrom2700Detector(true);
                            break;
                    }
                    // The single & evaluates both flags. Either one being false ends polling by
                    // clearing IsPolling. IsPolling may also have been cleared during this step by
                    // StopAD24Polling on another thread.
                    if (IsPolling & sendSucceeded)
                    {
                        RaiseInstrumentIsPollingEvent();
                    }
                    else
                    {
                        IsPolling = false;
                    }
                }
                else
                {
                    // Reached when IsPolling was cleared before this tick. For 2600/2700 this
                    // sends Done, and for detectors it drains the frame queue; then the timer is
                    // turned off and the stopped event is raised.
                    StopAD24Polling(true);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and the guard below is still released, so one failing step
                // does not block later ticks.
                DebugTools.HandleException(ex);
            }

            // Reached after the try or the catch; it reopens the guard for the next tick.
            Interlocked.Exchange(ref canEnter, 1);
        }

        /// <summary>
        /// Reads one AD24 line and, only when that line carried data, follows it with a second
        /// request: the AD12 status on a 2600, or the detector frame through a status command on a
        /// 2700. The second request's outcome does not change the return value, which is the AD24
        /// read's result.
        /// </summary>
        private bool PollingWorkInThreadProc()
        {
            bool goingsucceeded = PollAD24Line(CurrentInstrumentType, out var gotAD24Data);
            if (CurrentInstrumentType == Types.InstrumentTypeOf26002700.Instrument2600)
            {
                if (gotAD24Data)
                {
                    CheckAD12StatusFor2600_20(CurrentDevId, out var retVal);
                }

            }
            else if (CurrentInstrumentType == Types.InstrumentTypeOf26002700.Instrument2700)
            {
                if (gotAD24Data)
                {
                    Read2700FrameVia2700Instrument();
                }

            }
            return goingsucceeded;
        }

        /// <summary>
        /// False after Disconnect, when Port is null, and while the port reports itself closed.
        /// </summary>
        public bool IsConnected() => Port != null && Port.IsConnected();

        /// <summary>
        /// Connect to a 2600 or 2700.
        /// </summary>
        /// <param name="instrumentType">Instrument type 2600 or 2700.</param>
        /// <param name="COMPortName">COM port name.</param>
        /// <param name="ExtraReadDelay">Extra delay for receiving data. This value is usually =0 for 2600 and need to be >0 for 2700.</param>
        /// <param name="bRate">Baudrate; Default 38400.</param>
        /// <param name="cParity">Parity; Default none.</param>
        /// <param name="cStopBits">Stop bits; Default 1.</param>
        /// <param name="cHandshake">Handshake; Default none.</param>
        /// <param name="cDataBits">Data bits; Default 8.</param>
        /// <param name="dDataReceivedThreshold">Data bits; Default 10.</param>
        /// <returns>Return true if succeeded.</returns>
        public bool Connect(Types.InstrumentTypeOf26002700 instrumentType,
            string COMPortName, int ExtraReadDelay = 0,
            int bRate = 38400,
            System.IO.Ports.Parity cParity = System.IO.Ports.Parity.None,
            System.IO.Ports.StopBits cStopBits = StopBits.One,
            Handshake cHandshake = Handshake.None,
            int cDataBits = 8,
            int dDataReceivedThreshold = 10)
        {
            // CurrentInstrumentType changes only when the port opened; on failure the previous
            // type stays in place.
            if (OpenCOMPort(COMPortName, ExtraReadDelay, bRate, cParity, cStopBits, cHandshake, cDataBits, dDataReceivedThreshold))
            {
                CurrentInstrumentType = instrumentType;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Open COM Port.
        /// </summary>
        /// <param name="COMPortName">COM port name, e.g."COM4" or "COM5".</param>
        /// <param name="ExtraReadDelay">Delay at milli second for read.</param>
        /// <param name="bRate">Baudrate; Default 38400.</param>
        /// <param name="cParity">Parity; Default none.</param>
        /// <param name="cStopBits">Stop bits; Default 1.</param>
        /// <param name="cHandshake">Handshake; Default none.</param>
        /// <param name="cDataBits">Data bits; Default 8.</param>
        /// <param name="dDataReceivedThreshold">Data bits; Default 10.</param>
        /// <returns>Return true if connected successfully.</returns>
        protected bool OpenCOMPort(string COMPortName, int ExtraReadDelay = 0,
            int bRate = 38400,
            System.IO.Ports.Parity cParity = System.IO.Ports.Parity.None,
            System.IO.Ports.StopBits cStopBits = StopBits.One,
            Handshake cHandshake = Handshake.None,
            int cDataBits = 8,
            int dDataReceivedThreshold = 10)
        {
            // ClearAll sets Port to null on disconnect, so a new port object is made here with the
            // same handlers the constructor attaches.
            if (Port == null)
            {
                Port = new SerialPort();
                Port.OnCOMPortGeneralError += COMPortGeneralErrorHandler;
                Port.OnCOMPortCommunicating += Port_OnCOMPortCommunicating;
            }

            // The settings go straight to the port wrapper. Success is judged afterwards by
            // IsConnected rather than by this call.
            Port.OpenCOMPort(COMPortName, ExtraReadDelay, bRate, cParity, cStopBits, cHandshake, cDataBits, dDataReceivedThreshold);

            return IsConnected();
        }


        /// <summary>
        /// Start auto data polling.
        /// </summary>
        /// <param name="needToReset">Need to send 'Reset' command.</param>
        /// <param name="needToCreateNewRawFile">Need to create new raw file name for raw data recording.</param>
        /// <returns></returns>
        public bool StartAD24Polling(bool needToReset, bool needToCreateNewRawFile )
        {
            // Stays false for types the switch does not list; in that case no started event is
            // raised and the timer stays off.
            bool isPrepared = false;

            // A reset start marks the next data as the first reading and raises the starting
            // event. The automatic restart at the end of each Go cycle passes false, so its data
            // events continue as one run.
            IsTheFirstReading = needToReset;
            if (IsTheFirstReading)
            {
                RaiseInstrumentStartingPollingEvent();
            }

            switch (CurrentInstrumentType)
            {
                case Types.InstrumentTypeOf26002700.Instrument2600:
                case Types.InstrumentTypeOf26002700.Instrument2700:
                    // The interval is set on every call because the detector types switch it to 75
                    // ms.
                    PollingTimer.Interval = PollingCycleOfAD2426002700;

                    // Drops any bytes left waiting from before this start.
                    Port?.DiscardInBuffer();
                    // The reset path needs Done to succeed and the Go preparation to report
                    // success. If Done fails, polling and the timer stay off and false is
                    // returned.
                    if (needToReset)
                    {
                        if (SendDoneCommand(CurrentDevId, CurrentInstrumentType))
                        {
                            if (PrepareAD24Polling(CurrentNumberOfLineForGoCommand, CurrentInstrumentType))
                            {
                                isPrepared = true;
                                IsPolling = true;
                            }
                        }
                    }
                    else
                    {
                        // The restart path ignores PrepareAD24Polling's result and always reports
                        // success, so only a later failed line read can end polling.
                        PrepareAD24Polling(CurrentNumberOfLineForGoCommand, CurrentInstrumentType);
                        isPrepared = true;
                        IsPolling = true;
                    }
                    break;

                case Types.InstrumentTypeOf26002700.Instrument2700_2537Detector:
                case Types.InstrumentTypeOf26002700.InstrumentUDMDetector:
                    // Detector types need no start command: stale bytes are dropped and the fast
                    // interval is set.
                    Port?.DiscardInBuffer();

                    PollingTimer.Interval = PollingCycleOf2700Board;

                    isPrepared = true;
                    IsPolling = true;
                    break;
            }

            // The started event is raised before the timer is enabled, so handlers see it before
            // any tick's data.
            if (isPrepared)
            {
                RaiseInstrumentStartedPollingEvent(needToCreateNewRawFile);

                PollingTimer.Enabled = true;
            }

            return isPrepared;
        }

        /// <summary>
        /// Sends the Go command that tells the instrument how many AD24 lines to expect, and resets
        /// the line counter. A 2600 first gets a zero-line Go. The SendGoCommand results are not
        /// checked, so prepared is true whenever no exception escapes.
        /// </summary>
        protected bool PrepareAD24Polling(int duration, WelmeTia.Devices.Types.InstrumentTypeOf26002700 instruType = Types.InstrumentTypeOf26002700.Instrument2600)
        {
            bool prepared = false;
            try
            {
                if (instruType == Types.InstrumentTypeOf26002700.Instrument2600)
                {
                    var isReset = SendGoCommand(CurrentDevId, StopGoCommand, instruType);
                }

                var isActivated = SendGoCommand(CurrentDevId, duration, instruType);

                currentAD24ReadingLineTotal = duration;
                currentAD24ReadingLineCounter = 1;

                prepared = true;
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
                return prepared;
            }

            return prepared;
        }

        /// <summary>
        /// Asks for the line the counter points at. The counter moves on inside
        /// SendReadADDataCommand, and only when that line held data.
        /// </summary>
        protected bool PollAD24Line(WelmeTia.Devices.Types.InstrumentTypeOf26002700 instruType, out bool gotAD24Data)
        {
            return SendReadADDataCommand(CurrentDevId, currentAD24ReadingLineCounter, instruType, out gotAD24Data);
        }

        /// <summary>
        /// Stop auto data polling.
        /// </summary>
        /// <param name="needToReset">Need to send 'Reset' command.</param>
        /// <returns></returns>
        public bool StopAD24Polling(bool needToReset)
        {
            // Always returns true: the finally sets the result whether or not an exception was
            // logged, and the stopped event is raised in every case.
            var result = false;

            try
            {
                // IsPolling is cleared before the timer is stopped. A tick already running that
                // reaches its final check after this point raises no polling event.
                IsPolling = false;

                PollingTimer.Enabled = false;

                // Done is sent only for a reset stop of a 2600 or 2700. Every other case,
                // including a 2600/2700 stop without reset, empties the detector byte queue
                // instead, so a later start does not parse leftover bytes.
                if (needToReset
                    && CurrentInstrumentType != Types.InstrumentTypeOf26002700.Instrument2700_2537Detector
                    && CurrentInstrumentType != Types.InstrumentTypeOf26002700.InstrumentUDMDetector)
                {
                    var cmdOK = SendDoneCommand(CurrentDevId, CurrentInstrumentType);
                }
                else
                {
                    while (!ReadingsOf2700BoardQueue.IsEmpty)
                    {
                        byte b;
                        ReadingsOf2700BoardQueue.TryDequeue(out b);
                    }
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            finally
            {
                result = true;
            }

            RaiseInstrumentStoppedPollingEvent();

            return result;
        }

        /// <summary>
        /// Closes the port and drops it; Connect can be called again afterwards.
        /// </summary>
        public void Disconnect()
        {
            ClearAll();
        }


        protected void ClearAll()
        {
            if (Port != null)
            {
                try
                {
                    Port.CloseCOMPort();
                    // Port is set to null only when CloseCOMPort did not throw. IsConnected()
                    // returns false afterwards, and OpenCOMPort creates a new port object with the
                    // same event handlers.
                    Port = null;
                }
                catch (Exception ex)
                {

                }
            }
            try
            {
                // ReleaseMutex throws unless the calling thread holds the mutex. That exception is
                // ignored so Disconnect completes.
                COMPortAccessMutex?.ReleaseMutex();
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Confirms the instrument answers and reloads its limits. A 2600 or 2700 gets Done and
        /// then a status request, and the digit runs in the reply body are copied into the limit
        /// properties. Detector types count as good without any exchange. The auto sampler is
        /// queried afterwards in every case, and hasAutoSampler is true only when both checks pass.
        /// </summary>
        public bool CheckInstrumentStatus(out bool hasAutoSampler, out string autoSamplerResponse)
        {
            bool hasGood = false;
            try
            {
                switch (CurrentInstrumentType)
                {
                    case Types.InstrumentTypeOf26002700.Instrument2600:
                        {
                            if (SendDoneCommand(CurrentDevId, CurrentInstrumentType))
                            {
                                var ParaNumberStr
                                    = Types.ParameterNumberStr(Types.ParameterListFor2600
                                                                    .PWMHeaterMaxLimits);

                                // hasGood reflects the status exchange alone; parsing below cannot
                                // turn it false. A digit run too long for int throws into the
                                // catch while hasGood is already true.
                                hasGood = SendStatusReturnCommand(CurrentDevId, out var resCommCodeAndName, out var response, out var resBody, ParaNumberStr, CurrentInstrumentType);
                                if (hasGood)
                                {
                                    // Takes every run of digits in order, so signs and decimal
                                    // points split values apart. Example: a body holding the
                                    // numbers 32, 32, 50 and 50 in that order gives four matches.
                                    // The A and B time limits get 32 and 32, and the A and B safe
                                    // values get 50 and 50.
                                    var match = Regex.Matches(resBody.ByteArrayToString() ?? string.Empty, "(\\d+)");
                                    if (match.Count > 3)
                                    {
                                        HeaterASafeValueSettingOf2600 = int.Parse(match[2].Value);
                                        HeaterBSafeValueSettingOf2600 = int.Parse(match[3].Value);
                                        HeaterATimeLimitOnHighValueOf2600 = int.Parse(match[0].Value);
                                        HeaterBTimeLimitOnHighValueOf2600 = int.Parse(match[1].Value);
                                    }
                                }
                            }
                        }
                        break;

                    case Types.InstrumentTypeOf26002700.Instrument2700:
                        {
                            if (SendDoneCommand(CurrentDevId, CurrentInstrumentType))
                            {
                                var ParaNumberStr
                                    = Types.ParameterNumberStr(Types.ParameterListFor2700.HeaterTemperatureLimit);

                                hasGood = SendStatusReturnCommand(CurrentDevId, out var resCommCodeAndName, out var response, out var resBody, ParaNumberStr, CurrentInstrumentType);
                                if (hasGood)
                                {
                                    // Needs at least seven digit runs. The first four become the
                                    // trap, GC oven, pyro and hot plate maxima; the fifth is
                                    // skipped; the sixth and seventh become the fan speed maximum
                                    // and minimum. A value such as 250.5 splits into 250 and 5,
                                    // which shifts every later field.
                                    var match = Regex.Matches(resBody.ByteArrayToString() ?? string.Empty, "(\\d+)");
                                    if (match.Count > 6)
                                    {
                                        MaxTrapHeaterTempOf2700 = double.Parse(match[0].Value);
                                        MaxGCOvenHeaterTempOf2700 = double.Parse(match[1].Value);
                                        MaxPyroHeaterTempOf2700 = double.Parse(match[2].Value);
                                        MaxHotPlateHeaterTempOf2700 = double.Parse(match[3].Value);

                                        MaxGCOvenFanSpeedOf2700 = int.Parse(match[5].Value);
                                        MinGCOvenFanSpeedOf2700 = int.Parse(match[6].Value);
                                    }
                                }
                            }
                        }
                        break;

                    case Types.InstrumentTypeOf26002700.Instrument2700_2537Detector:
                    case Types.InstrumentTypeOf26002700.InstrumentUDMDetector:
                        {
                            // Detector types have no status command here, so they count as good
                            // without any traffic.
                            hasGood = true;
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }

            // Queried even when the instrument check failed. It also updates the auto sampler's
            // connect status.
            var asResult = CheckAutoSampleStatus(out autoSamplerResponse);

            hasAutoSampler = hasGood & asResult;

            return hasGood;
        }


        /// <summary>
        /// Only a 2600 or 2700 queries the auto sampler. For other types the result is false,
        /// response stays empty, and ChangeConnectStatus receives false.
        /// </summary>
        public bool CheckAutoSampleStatus(out string response)
        {
            bool autoGood = false;
            response = string.Empty;
            if (CurrentInstrumentType == Types.InstrumentTypeOf26002700.Instrument2600 || CurrentInstrumentType == Types.InstrumentTypeOf26002700.Instrument2700)
            {
                autoGood = SendASModelStatusCommand(out response);
            }
            AutoSamplerDevice?.ChangeConnectStatus(autoGood);
            return autoGood;
        }

        /// <summary>
        /// Scales a raw AD count by a fixed full-scale factor per type: 5.0 over
        /// Constants.VoltCalcDenominatorFor2600 for a 2600, and 4.095 over
        /// VoltCalcDenominatorFor2700 for the 2700 and both detector types. A count equal to the
        /// denominator thus gives 5.0 or 4.095. Other types give 0.0.
        /// </summary>
        protected static double BaseLineConversion(long intReading, WelmeTia.Devices.Types.InstrumentTypeOf26002700 instruType)
        {
            var result = 0.0;
            switch (instruType)
            {
                case Types.InstrumentTypeOf26002700.Instrument2600:
                    result = intReading * 5.0 / Constants.VoltCalcDenominatorFor2600;
                    break;
                case Types.InstrumentTypeOf26002700.Instrument2700:
                case Types.InstrumentTypeOf26002700.Instrument2700_2537Detector:
                case Types.InstrumentTypeOf26002700.InstrumentUDMDetector:
                    result = intReading * 4.095 / Constants.VoltCalcDenominatorFor2700;
                    break;
            }
            return result;
        }

        /// <summary>
        /// Eight-bit additive checksum: sums the bytes from startIndex to endIndex inclusive and
        /// keeps the sum modulo 256. Example: bytes 200, 100 and 10 sum to 310, giving 54. Null
        /// input gives 0, and so does an index outside the array, which is also logged.
        /// </summary>
        protected static byte BytesAddCheckSum(byte[] readings, int startIndex, int endIndex)
        {
            byte result = 0;

            uint bytesSum = 0;
            try
            {
                if (readings != null)
                {
                    for (int i = startIndex; i <= endIndex; i++)
                    {
                        bytesSum += readings[i];
                    }
                    result = (byte)(bytesSum % 256);
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }

            return result;

        }

        /// <summary>
        /// Takes the port mutex, calls Port.ReadData(0, 0) and hands any data to
        /// Process2700BoardFrame. Success means only that the port was connected and no exception
        /// escaped, even when nothing arrived. A closed port or a busy mutex returns false, which
        /// ends polling in PollingWorkInThread.
        /// </summary>
        public bool ReadDataFrameFrom2700Detector(bool isBoardReading)
        {
            var sendOK = false;

            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {
                try
                {
                    if (Port != null && IsConnected())
                    {
                        var readings = Port.ReadData(0, 0);

                        if (readings != null) Process2700BoardFrame(readings, isBoardReading);
                        sendOK = true;
                    }
                    else
                    {
                        RaiseInfoEvent($"Device is not online.", WelmeTia.Devices.Types.CommandTypeOf26002700.Read2700Detector, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", WelmeTia.Devices.Types.CommandTypeOf26002700.Read2700Detector, true);
            }

            return sendOK;
        }

        /// <summary>
        /// Rebuilds detector frames from a byte stream in which frames can be split or run
        /// together. Bytes are appended to the shared queue, and parsing starts only once at least
        /// one frame's length is queued; each pass inspects at most the bytes queued at its start.
        /// A frame is the header, the length byte, 48 more bytes, a checksum at index 50 over
        /// indices 0 to 49, and a final byte at index 51. Each good frame raises one data event.
        /// </summary>
        public void Process2700BoardFrame(byte[] dtReadings, bool isBoardReading)
        {
            // Local frame buffer, so a frame is only completed within one call; indices up to 51
            // are written into it.
            byte[] result = new byte[ReadFrameOf2700Board.LengthOfDataFrameOf2700Board];

            if (dtReadings != null)
            {
                //Queueing
                for (int i = 0; i < dtReadings.Length; i++)
                {
                    ReadingsOf2700BoardQueue.Enqueue(dtReadings[i]);
                }
                // With fewer bytes than a frame, nothing is parsed; they wait for the next call.
                if (ReadingsOf2700BoardQueue.Count >= ReadFrameOf2700Board.LengthOfDataFrameOf2700Board)
                {
                    try
                    {
                        byte item = 0;
                        bool isEnough = true;

                        // j fixes how many bytes this pass may inspect. Every inspected byte is
                        // dequeued at the bottom of the loop, except a header left for the next
                        // call.
                        for (int j = ReadingsOf2700BoardQueue.Count, i = 0; i < j; i++)
                        {
                            if (ReadingsOf2700BoardQueue.TryPeek(out item))
                            {
                                // Hunting state: any byte other than the header is logged as
                                // dropped and discarded, one per iteration.
                                if (FlagOfReadingsOf2700Board == 0)
                                {
                                    if (item == WelmeTia.Devices.Device26002700.HeaderOf2700DetectorFrame)
                                    {
                                        result[0] = item;
                                        FlagOfReadingsOf2700Board = 1;

                                        // The header stays queued, so the next call finds it again.
                                        if (ReadingsOf2700BoardQueue.Count < ReadFrameOf2700Board.LengthOfDataFrameOf2700Board)
                                        {
                                            // If the queue no longer holds a whole frame from the
                                            // header on, the state is reset and the loop exits
                                            // before the dequeue. The header is then parsed again
                                            // on the next call, with more bytes behind it.
                                            FlagOfReadingsOf2700Board = 0;
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        try
                                        {
                                            // The exception is thrown and caught at once only to
                                            // hand it to DebugTools.HandleException; parsing
                                            // carries on with the next byte.
                                            throw new Wrong2700FrameExceptions($"Dropped a frame, current received bytes: {FlagOfReadingsOf2700Board} - header: {item} - {SystemTools.ReportTime()} at Process2700BoardFrame");
                                        }
                                        catch(Wrong2700FrameExceptions ex)
                                        {
                                            DebugTools.HandleException(ex);
                                        }
                                    }
                                }
                                else
                                {
                                    // A wrong length byte abandons the frame. The state returns to
                                    // hunting, and this byte is discarded without being tested as
                                    // a new header.
                                    if (FlagOfReadingsOf2700Board == 1 && item != WelmeTia.Devices.Device26002700.LengthOf2700DetectorFrame)
                                    {
                                        try
                                        {
                                            throw new Wrong2700FrameExceptions($"Found a wrong frame, current received bytes: {FlagOfReadingsOf2700Board} - header: {item} - {SystemTools.ReportTime()} at Process2700BoardFrame");
                                        }
                                        catch (Wrong2700FrameExceptions ex)
                                        {
                                            DebugTools.HandleException(ex);
                                        }
                                        FlagOfReadingsOf2700Board = 0;
                                    }
                                    else
                                    {
                                        // At state 51 the last byte is stored and the frame is
                                        // checked. Example: if indices 0 to 49 sum to 1234, index
                                        // 50 must hold 1234 mod 256 = 210 for the frame to be
                                        // accepted.
                                        if (FlagOfReadingsOf2700Board >= 51)
                                        {
                                            result[51] = item;

                                            //Check Sum and put into buffer
                                            if (WelmeTia.Devices.Device26002700.BytesAddCheckSum(result, 0, 49) == result[50])
                                            {

                                                var frameOf2700Board = new WelmeTia.Devices.DataFrame.ReadFrameOf2700Board(CurrentBoardADCType);
                                                // InputRawData decodes the buffer. Only a frame it
                                                // accepts raises the data event, which carries the
                                                // detector signal, the first-reading flag, the
                                                // frame, whether this is a board read, and whether
                                                // polling is on.
                                                if (frameOf2700Board.InputRawData(result))
                                                {
                                                    RaiseReceived2700BoardDataEvent(frameOf2700Board.DetectorSignalDouble,
                                                        IsTheFirstReading,
                                                        frameOf2700Board,
                                                        isBoardReading, IsPolling);
                                                    if (IsTheFirstReading)
                                                        IsTheFirstReading = false;
                                                    // After a good frame, this pass stops if fewer than
                                                    // a frame's length of the counted bytes remain after
                                                    // this one; they stay queued for the next call.
                                                    if (j - 1 - i < ReadFrameOf2700Board.LengthOfDataFrameOf2700Board)
                                                        isEnough = false;
                                                }
                                            }
                                            else
                                            {
                                                // A checksum mismatch drops the whole frame. Its
                                                // bytes are already dequeued and are not searched
                                                // again for a header.
                                                DebugTools.HandleExceptionWithExtraMessage("Checksum error", null);
                                            }
                                            // Back to hunting, whether the frame passed or failed.
                                            FlagOfReadingsOf2700Board = 0;
                                        }
                                        else
                                        {
                                            // States 1 to 50 store the byte at the index equal to
                                            // the state and then advance. State 1 only reaches
                                            // this point when the length byte is correct.
                                            result[FlagOfReadingsOf2700Board] = item;
                                            FlagOfReadingsOf2700Board++;
                                        }

                                    }
                                }
                            }

                            // Removes the byte just peeked at, whichever branch ran.
                            ReadingsOf2700BoardQueue.TryDequeue(out item);

                            if (isEnough == false)
                                break;
                        }

                    }
                    catch (Exception ex)
                    {
                        // An exception ends this pass; the assembly state keeps its value into the
                        // next call.
                        DebugTools.HandleException(ex);
                    }

                }

            }
        }


        /// <summary>
        /// Reads one detector frame through the 2700 instead of from a raw stream: a status request
        /// for DetectorFrameRead returns the frame as comma-separated text. Exactly 53 fields are
        /// required. The first field is skipped, and the next ones, a frame's length of them, go to
        /// InputHexStringArray. The event reports the reading as neither first nor a board read.
        /// </summary>
        public bool Read2700FrameVia2700Instrument()
        {
            var result = false;

            var ParaNumberStr = Types.ParameterNumberStr(Types.ParameterListFor2700.DetectorFrameRead);

            if (SendStatusReturnCommand(CurrentDevId, out var resCommCodeAndName, out var response, out var resBody, ParaNumberStr, CurrentInstrumentType))
            {
                DataFrame.ReadFrameOf2700Board frameOf2700Board = new DataFrame.ReadFrameOf2700Board(CurrentBoardADCType);
                string str = resBody.ByteArrayToString();
                var strData = str?.Split(",".ToCharArray());

                // strData.Length == 53 already implies the other two tests. Any other count,
                // including a null body string, is logged as a dropped frame and false is
                // returned.
                if (strData != null && strData.Length > 0 && strData.Length == 53)
                {
                    string[] dtArray = new string[ReadFrameOf2700Board.LengthOfDataFrameOf2700Board];
                    Array.Copy(strData, 1, dtArray, 0, ReadFrameOf2700Board.LengthOfDataFrameOf2700Board);
                    if (frameOf2700Board.InputHexStringArray(dtArray))
                    {
                        RaiseReceived2700BoardDataEvent(frameOf2700Board.DetectorSignalDouble, false,
                            frameOf2700Board, false, IsPolling);
                        result = true;
                    }
                }
                else
                {
                    try
                    {
                        throw new Wrong2700FrameExceptions($"Dropped a frame, current received bytes: {strData?.Length} - {SystemTools.ReportTime()} at Process2700BoardFrame");
                    }
                    catch (Wrong2700FrameExceptions ex)
                    {
                        DebugTools.HandleException(ex);
                    }
                }
            }
            return result;
        }

        #region Auto Sampler:
        /// <summary>
        /// Sends free text to the auto sampler unchanged, with a line end added by
        /// SendAutoSamplerCommand. Like the other SendAS methods, it returns the cleaned reply in
        /// response.
        /// </summary>
        public bool SendASStringOutCommand(string sendingString, out string response)
        {
            response = null;
            if (AutoSamplerDevice != null)
            {
                if (SendAutoSamplerCommand(sendingString, Types.CommandTypeOf26002700.ScreenStringOutCommand, out response))
                {
                    RaiseInfoEvent("Succeeded to send String '" + sendingString + "' to Auto Sampler...", Types.CommandTypeOf26002700.ScreenStringOutCommand, false);
                    return true;
                }
            }
            RaiseInfoEvent("Failed to send String '" + sendingString + "' to Auto Sampler...", Types.CommandTypeOf26002700.ScreenStringOutCommand, true);
            return false;
        }

        /// <summary>
        /// The Up, Down, wash station, reset and status commands all follow this shape. The
        /// AutoSampler object supplies the command string, SendAutoSamplerCommand does the
        /// exchange, and an info event records success or failure.
        /// </summary>
        public bool SendASUpCommand(out string response)
        {
            response = null;
            if (AutoSamplerDevice != null)
            {
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandMoveUp().StringCommand, Types.CommandTypeOf26002700.AS_UpCommand, out response))
                {
                    RaiseInfoEvent("Succeeded to send Up command to Auto Sampler...", Types.CommandTypeOf26002700.AS_UpCommand, false);
                    return true;
                }
            }
            RaiseInfoEvent("Failed to send Up command to Auto Sampler.", Types.CommandTypeOf26002700.AS_UpCommand, true);
            return false;
        }

        public bool SendASDownCommand(out string response)
        {
            response = null;
            if (AutoSamplerDevice != null)
            {
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandMoveDown().StringCommand, Types.CommandTypeOf26002700.AS_DownCommand, out response))
                {
                    RaiseInfoEvent("Succeeded to send Down command to Auto Sampler...", Types.CommandTypeOf26002700.AS_DownCommand, false);
                    return true;
                }
            }
            RaiseInfoEvent("Failed to send Down command to Auto Sampler.", Types.CommandTypeOf26002700.AS_DownCommand, true);
            return false;
        }

        /// <summary>
        /// Moves the needle to a sample position. The wash station reads below run before the move,
        /// and each raises its own info events.
        /// </summary>
        public bool SendASMoveCommand(SamplePosition pos, out string response)
        {
            response = null;
            if (AutoSamplerDevice != null)
            {
                // A move is only sent once a wash station position is known: the first move reads
                // it at the wash station. Without one, a specific failure is reported, followed by
                // the general failure message.
                if (AutoSamplerDevice.WashstationPosition == null && SendASMoveToWashStationCommand(out _)
                    && SendASReadPositionCommand(out _, out NeedlePosition washPos))
                    AutoSamplerDevice.SetWashstationPosition(washPos);
                // Also true when the position is already known from an earlier move; no wash
                // station trip happens then.
                if (AutoSamplerDevice.WashstationPosition != null)
                {
                    if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandMoveToSample(pos).StringCommand, Types.CommandTypeOf26002700.AS_MoveCommand, out response))
                    {
                        RaiseInfoEvent("Succeeded to send Move command to Auto Sampler...", Types.CommandTypeOf26002700.AS_MoveCommand, false);
                        return true;
                    }
                }
                else
                {
                    RaiseInfoEvent("Failed to send Move command to Auto Sampler, no valid Wash Station Position.", Types.CommandTypeOf26002700.AS_MoveCommand, true);
                }
            }
            RaiseInfoEvent("Failed to send Move command to Auto Sampler.", Types.CommandTypeOf26002700.AS_MoveCommand, true);
            return false;
        }

        public bool SendASMoveToWashStationCommand(out string response)
        {
            response = null;
            if (AutoSamplerDevice != null)
            {
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandWashStation().StringCommand, Types.CommandTypeOf26002700.AS_WashstationCommand, out response))
                {
                    RaiseInfoEvent("Succeeded to send Move To Wash Station command to Auto Sampler...", Types.CommandTypeOf26002700.AS_WashstationCommand, false);
                    return true;
                }
            }
            RaiseInfoEvent("Failed to send Move To Wash Station command to Auto Sampler.", Types.CommandTypeOf26002700.AS_WashstationCommand, true);
            return false;
        }

        public bool SendASResetCommand(out string response)
        {
            response = null;
            if (AutoSamplerDevice != null)
            {
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandReset().StringCommand, Types.CommandTypeOf26002700.AS_ResetCommand, out response))
                {
                    RaiseInfoEvent("Succeeded to send Reset command to Auto Sampler...", Types.CommandTypeOf26002700.AS_ResetCommand, false);
                    return true;
                }
            }
            RaiseInfoEvent("Failed to send Reset command to Auto Sampler.", Types.CommandTypeOf26002700.AS_ResetCommand, true);
            return false;
        }

        public bool SendASModelStatusCommand(out string response)
        {
            response = null;
            if (AutoSamplerDevice != null)
            {
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandModelStatus().StringCommand, Types.CommandTypeOf26002700.AS_GetStatusCommand, out response))
                {
                    RaiseInfoEvent("Succeeded to send Status command to Auto Sampler...", Types.CommandTypeOf26002700.AS_GetStatusCommand, false);
                    return true;
                }
            }
            RaiseInfoEvent("Failed to send Status command to Auto Sampler.", Types.CommandTypeOf26002700.AS_GetStatusCommand, true);
            return false;
        }

        /// <summary>
        /// Reads the needle position. The read counts as successful only when the reply also parses
        /// into three numbers; otherwise readPos stays null and the failure event is raised even
        /// though the sampler answered.
        /// </summary>
        public bool SendASReadPositionCommand(out string response, out NeedlePosition readPos)
        {
            response = null;
            readPos = null;
            if (AutoSamplerDevice != null)
            {
                // Logged under the status command type, the same as SendASModelStatusCommand.
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandCurrentNeedlePosition().StringCommand, Types.CommandTypeOf26002700.AS_GetStatusCommand, out response))
                {
                    NeedlePosition pos;
                    if (ParsePositionReadResponse(response, out pos) && pos != null)
                    {
                        readPos = pos;
                        RaiseInfoEvent("Succeeded to send Read Postion command to Auto Sampler...", Types.CommandTypeOf26002700.AS_GetStatusCommand, false);
                        return true;
                    }
                }
            }
            RaiseInfoEvent("Failed to send Read Position command to Auto Sampler.", Types.CommandTypeOf26002700.AS_GetStatusCommand, true);
            return false;
        }

        /// <summary>
        /// Sets the mat type, then each rack size. All racks share one index space: standard racks
        /// come first from 0, and sample racks follow from the standard count. Example: 2 standard
        /// and 3 sample racks use indices 0 and 1, then 2, 3 and 4. If either rack list is null,
        /// the failure event follows even though the mat type was already sent.
        /// </summary>
        public bool SendASSetMatCommand(Mat mat, out string response)
        {
            response = null;
            if (AutoSamplerDevice != null && mat != null)
            {
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandSetMat(mat.MatType).StringCommand, Types.CommandTypeOf26002700.AS_SetMatRackCommands, out response))
                {
                    var countStdRacks = mat.StandardRacks != null ? mat.StandardRacks.Count : 0;
                    var countSampleRacks = mat.SampleRacks != null ? mat.SampleRacks.Count : 0;

                    if (mat.StandardRacks != null && mat.SampleRacks != null)
                    {
                        var doOk = true;
                        // The loop stops at the first failed rack command or the first null
                        // standard rack.
                        for (int i = 0; i < countStdRacks && doOk; i++)
                        {
                            if (mat.StandardRacks[i] != null)
                            {
                                doOk = SendASSetRackCommand(i, mat.StandardRacks[i].TotalWays, out response);
                            }
                            else
                            {
                                doOk = false;
                                break;
                            }
                        }
                        // A null sample rack is skipped, and its index stays unused while the
                        // racks after it keep their positions.
                        for (int i = 0; i < countSampleRacks && doOk; i++)
                        {
                            if (mat.SampleRacks[i] != null)
                            {
                                doOk = SendASSetRackCommand(i + countStdRacks, mat.SampleRacks[i].TotalWays, out response);
                            }
                        }

                        RaiseInfoEvent("Succeeded to set mat for Auto Sampler.", Types.CommandTypeOf26002700.AS_SetMatRackCommands, false);

                        return true;
                    }
                }

            }
            RaiseInfoEvent("Failed to set mat for Auto Sampler.", Types.CommandTypeOf26002700.AS_SetMatRackCommands, true);

            return false;
        }

        /// <summary>
        /// Rejects a negative rack index or a way count below 1 without sending anything.
        /// </summary>
        public bool SendASSetRackCommand(int rackIndex, int waysOfRack, out string response)
        {
            response = null;
            if (AutoSamplerDevice != null && rackIndex > -1 && waysOfRack > 0)
            {
                if (SendAutoSamplerCommand(AutoSamplerDevice.GetCommandSetRack(rackIndex, waysOfRack).StringCommand, Types.CommandTypeOf26002700.AS_SetMatRackCommands, out response))
                {
                    RaiseInfoEvent($"Succeeded to set rack ({rackIndex}, {waysOfRack}) for Auto Sampler.", Types.CommandTypeOf26002700.AS_SetMatRackCommands, false);

                    return true;
                }
            }
            RaiseInfoEvent($"Failed to set rack ({rackIndex}, {waysOfRack}) for Auto Sampler.", Types.CommandTypeOf26002700.AS_SetMatRackCommands, true);

            return false;
        }

        /// <summary>
        /// Shared exchange for all auto sampler commands, using text lines rather than the
        /// instrument's byte frames. The conditions short-circuit, so the mutex is only taken when
        /// the text is non-blank and the port is connected. A blank command, a closed port, or a
        /// mutex not free within 5 s returns false without an info event.
        /// </summary>
        private bool SendAutoSamplerCommand(string sendingString, Types.CommandTypeOf26002700 cmdType, out string response)
        {
            response = string.Empty;
            bool result = false;

            if (!string.IsNullOrWhiteSpace(sendingString) && Port != null && Port.IsConnected() && COMPortAccessMutex.WaitOne(5000))
            {
                try
                {
                    Port.DiscardInBuffer();
                    // Environment.NewLine ends the line, so the terminator depends on the platform
                    // the program runs on.
                    if (Port.WriteText(sendingString + Environment.NewLine))
                    {
                        // Waits up to 5000 ms for one line. A null read becomes empty and counts
                        // as failure.
                        response = Port.ReadLine(5000) ?? string.Empty;

                        if (!string.IsNullOrWhiteSpace(response))
                        {
                            // Removes the echoed command text, then every CR and LF. Example:
                            // sending abc and reading back abc OK leaves a space and OK, which
                            // passes the check.
                            response = response.Replace(sendingString.Replace("\r", "").Replace("\n", ""), "");

                            response = response.Replace("\r", "").Replace("\n", "");
                            
                            result = CheckSucceededResponse(response);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception becomes a failure info event with its message, and the mutex is
                    // still released in the finally.
                    RaiseInfoEvent("Exception " + ex.Message, cmdType, true);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }


            }

            return result;
        }

        /// <summary>
        /// Substring test, so a success marker anywhere in the reply counts; a reply of POSITION OK
        /// passes as well as one of just OK.
        /// </summary>
        private static bool CheckSucceededResponse(string reponse)
        {
            return reponse != null && (reponse.Contains(AutoSamplerSuccessfulResponseOK) || reponse.Contains(AutoSamplerSuccessfulResponseERR));
        }

        /// <summary>
        /// Strips OK and the parentheses, splits on commas with empty parts removed, and needs
        /// exactly three invariant-culture numbers. Example: OK(12.5,3,40) becomes 12.5,3,40,
        /// giving x 12.5, h 3 and z 40. NumberStyles.Float accepts surrounding spaces, signs and
        /// exponents. A fourth field or a non-number gives false and a null position.
        /// </summary>
        private static bool ParsePositionReadResponse(string response, out NeedlePosition pos)
        {
            bool isNeedlePosRead = false;
            pos = null;
            response = response.Replace(AutoSamplerSuccessfulResponseOK, "").Replace("(", "").Replace(")", "");

            var arr = response.Split(new[] { "," }, StringSplitOptions.RemoveEmptyEntries);

            if (arr.Length == 3)
            {
                double h;
                double x;
                double z;

                // The field order in the reply is x, h, z, and the NeedlePosition constructor is
                // called in the same order. The instrument writes decimal points whatever the
                // culture.
                if (double.TryParse(arr[0], NumberStyles.Float, CultureInfo.InvariantCulture, out x) && double.TryParse(arr[1], NumberStyles.Float, CultureInfo.InvariantCulture, out h) && double.TryParse(arr[2], NumberStyles.Float, CultureInfo.InvariantCulture, out z))
                {
                    pos = new NeedlePosition(x, h, z);
                    isNeedlePosRead = true;
                }
            }
            return isNeedlePosRead;
        }
        #endregion

        #region Communication, Serial port

        /// <summary>
        /// Raised for each raw byte block the port wrapper reports as sent or received, with the
        /// direction mapped to Types.CommunicationDirection.
        /// </summary>
        public event EventHandler<RawCommEventArgs> OnRawDataCommunicating;

        /// <summary>
        /// Passes port errors on unchanged through RaiseComm26002700COMPortGeneralErrorEvent.
        /// </summary>
        public void COMPortGeneralErrorHandler(object sender, SerialPort.COMPortGeneralErrorEventArgs e)
        {
            RaiseComm26002700COMPortGeneralErrorEvent(sender, e);
        }

        /// <summary>
        /// Any direction other than IN is reported as OUT.
        /// </summary>
        void Port_OnCOMPortCommunicating(object sender, SerialPort.COMPortCommunicationEventArgs e)
        {
            OnRawDataCommunicating?.Invoke(sender, new RawCommEventArgs()
            {
                rawCommunition = new RawCommunition
                (
                       e.direction == SerialPort.CommunicationDirection.IN ?
                            Types.CommunicationDirection.IN : Types.CommunicationDirection.OUT, e.body
                )
            });
        }
        #endregion

        /// <summary>
        /// Set parameter for 2600 in EEPROM - Aux Port Characteristics.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2600_03_AuxPortChar">Instance of status return EEPROM class for 2600.</param>
        /// <returns></returns>
        public bool SetParameter2600_03_AuxPortChar(byte[] DevId, StatusReturn2600_03_AuxPortChar statusReturn2600_03_AuxPortChar)
        {
            // A null settings object returns false without sending; otherwise the result is that
            // of SendParameterSetCommand. The type passed is CurrentInstrumentType rather than
            // 2600, so on a 2700 an E51 reply counts as success.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2600.AuxPortCharacteristics);
            if (statusReturn2600_03_AuxPortChar == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2600_03_AuxPortChar.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Set parameter for 2600 in EEPROM - PWM Heater Max Limits.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2600_05_PWMHeaterMaxLimits">Instance of status return EEPROM class for 2600.</param>
        /// <returns></returns>
        public bool SetParameter2600_05_PWMHeaterMaxLimits(byte[] DevId, StatusReturn2600_05_PWMHeaterMaxLimits statusReturn2600_05_PWMHeaterMaxLimits)
        {
            // GetParameterValues supplies the fields that follow the PWMHeaterMaxLimits parameter
            // number in the P command. This write does not refresh the heater values cached by
            // CheckInstrumentStatus.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2600.PWMHeaterMaxLimits);
            if (statusReturn2600_05_PWMHeaterMaxLimits == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2600_05_PWMHeaterMaxLimits.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Set parameter for 2600 in EEPROM - Output Channel Idle State.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2600_08_IdleState">Instance of status return EEPROM class for 2600.</param>
        /// <returns></returns>
        public bool SetParameter2600_08_IdleState(byte[] DevId, StatusReturn2600_08_IdleState statusReturn2600_08_IdleState)
        {
            // Same shape as the other setters, for OutputChannelIdleState; Set2600IdleState calls
            // it.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2600.OutputChannelIdleState);
            if (statusReturn2600_08_IdleState == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2600_08_IdleState.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }


        /// <summary>
        /// Set parameter for 2700 in EEPROM - Aux Port Characteristics.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2700_03_AuxPortChar">Instance of status return EEPROM class for 2700.</param>
        /// <returns></returns>
        public bool SetParameter2700_03_AuxPortChar(byte[] DevId, StatusReturn2700_03_AuxPortChar statusReturn2700_03_AuxPortChar)
        {
            // The 2700 setters use ParameterListFor2700 numbers and the same null check.
            // SetEEPROMSettings2700 calls this one first.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2700.AuxPortCharacteristics);
            if (statusReturn2700_03_AuxPortChar == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2700_03_AuxPortChar.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Set parameter for 2700 in EEPROM - Detector And Lamp Limits.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2700_06_DetectorAndLampLimits">Instance of status return EEPROM class for 2700.</param>
        /// <returns></returns>
        public bool SetParameter2700_06_DetectorAndLampLimits(byte[] DevId, StatusReturn2700_06_DetectorAndLampLimits statusReturn2700_06_DetectorAndLampLimits)
        {
            // Called second by SetEEPROMSettings2700, and only when the aux port write succeeded.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2700.DetectorAndLampLimits);
            if (statusReturn2700_06_DetectorAndLampLimits == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2700_06_DetectorAndLampLimits.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Set parameter for 2700 in EEPROM - Idle State.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2700_08_IdleState">Instance of status return EEPROM class for 2700.</param>
        /// <returns></returns>
        public bool SetParameter2700_08_IdleState(byte[] DevId, StatusReturn2700_08_IdleState statusReturn2700_08_IdleState)
        {
            // Reached through Set2700IdleState; SetEEPROMSettings2700 does not write the idle
            // state.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2700.IdleState);
            if (statusReturn2700_08_IdleState == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2700_08_IdleState.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Set parameter for 2700 in EEPROM - Pressure Sensor Parameters.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2700_09_PressureSensorParameters">Instance of status return EEPROM class for 2700.</param>
        /// <returns></returns>
        public bool SetParameter2700_09_PressureSensorParameters(byte[] DevId, StatusReturn2700_09_PressureSensorParameters statusReturn2700_09_PressureSensorParameters)
        {
            // Third link in SetEEPROMSettings2700's chain of writes.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2700.PressureSensorParameters);
            if (statusReturn2700_09_PressureSensorParameters == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2700_09_PressureSensorParameters.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Set parameter for 2700 in EEPROM - Water Detect Parameters.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2700_10_WaterDetectParameters">Instance of status return EEPROM class for 2700.</param>
        /// <returns></returns>
        public bool SetParameter2700_10_WaterDetectParameters(byte[] DevId, StatusReturn2700_10_WaterDetectParameters statusReturn2700_10_WaterDetectParameters)
        {
            // Fourth link in SetEEPROMSettings2700's chain of writes.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2700.WaterDetectParameter);
            if (statusReturn2700_10_WaterDetectParameters == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2700_10_WaterDetectParameters.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Set parameter for 2700 in EEPROM - Water Detect Alarm Action.
        /// </summary>
        /// <param name="DevId">DevID.</param>
        /// <param name="statusReturn2700_12_WaterDetectAlarmAction">Instance of status return EEPROM class for 2700.</param>
        /// <returns></returns>
        public bool SetParameter2700_12_WaterDetectAlarmAction(byte[] DevId, StatusReturn2700_12_WaterDetectAlarmAction statusReturn2700_12_WaterDetectAlarmAction)
        {
            // Last link in SetEEPROMSettings2700's chain, reached only if all earlier writes
            // succeeded.
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2700.WaterDetectAlarmAction);
            if (statusReturn2700_12_WaterDetectAlarmAction == null
                || !SendParameterSetCommand(DevId, out var resCommCodeAndName, out var resBody, paraNumber, statusReturn2700_12_WaterDetectAlarmAction.GetParameterValues(), CurrentInstrumentType))
                return false;

            return true;
        }

        /// <summary>
        /// Device 2600 parameter setting
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="ResCommCodeAndName">Response for command name.</param>
        /// <param name="ResBody">Response body.</param>
        /// <param name="ParaNumber">Parameter number.</param>
        /// <param name="ParaValue">Parameter value, which is a string array</param>
        /// <returns></returns>
        public bool SendParameterSetCommand(byte[] DevId, out byte[] ResCommCodeAndName, out byte[] ResBody, string ParaNumber, string[] ParaValue, Types.InstrumentTypeOf26002700 instruType = Types.InstrumentTypeOf26002700.Instrument2600)
        {
            // Writes one parameter: builds a P frame, exchanges it under the mutex, and judges the
            // reply with passE01Error and passE72Error off and passE51Error left at its default of
            // true. E00 succeeds on both types, and E51 also succeeds on a 2700.
            // ResCommCodeAndName and ResBody carry the parsed reply.
            ResCommCodeAndName = null;
            ResBody = null;
            bool sendOK = false;

            // Null when ParaValue is null or building throws. The setting event is raised before
            // the null check below.
            byte[] SendingCommand = GenerateParameterSetCommand(DevId, ParaNumber, ParaValue);

            RaiseInfoEvent($"Setting device status: " + SendingCommand.ByteArrayToString(), Types.CommandTypeOf26002700.ParameterSetCommand, false);

            // Waits at most Constants.MutexWaitingTime for other exchanges, such as a polling
            // tick, to finish. On timeout nothing is sent and the busy event is raised.
            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {

                try
                {
                    if (SendingCommand != null && SendingCommand.Length > 0)
                    {
                        if (Port != null && Port.IsConnected())
                        {
                            // Input is discarded before sending and again after reading, so a late
                            // or extra reply is not taken as the answer to the next command.
                            Port.DiscardInBuffer();
                            if (Port.SendData(SendingCommand))
                            {
                                // Reads until the CR LF end flag or the 1000 ms timeout. A null
                                // result is reported as no response.
                                byte[] result = Port.ReadData(AcknowledgeFrameEndFlag, COMPorts26002700CommandTimeOut);
                                Port.DiscardInBuffer();
                                if (result != null)
                                {
                                    if (Check26002700_Response(result, out var DeviceID, out ResCommCodeAndName, out ResBody, false, instruType, false))
                                    {
                                        RaiseInfoEvent($"Succeeded to set the parameters: " + SendingCommand.ByteArrayToString(),
                                            Types.CommandTypeOf26002700.ParameterSetCommand, false);
                                        sendOK = true;
                                    }
                                    else
                                    {
                                        RaiseInfoEvent($"Failed to set the parameters. - " + ResBody.ByteArrayToString(), Types.CommandTypeOf26002700.ParameterSetCommand, true);
                                    }
                                }
                                else
                                {
                                    RaiseInfoEvent($"No response from device.", Types.CommandTypeOf26002700.ParameterSetCommand, true);
                                }
                            }
                            else
                            {
                                RaiseInfoEvent($"Failed to send parameter setting command.", Types.CommandTypeOf26002700.ParameterSetCommand, true);
                            }
                        }
                        else
                        {
                            RaiseInfoEvent($"Device is not online.", Types.CommandTypeOf26002700.ParameterSetCommand, true);
                        }
                    }
                    else
                    {
                        RaiseInfoEvent($"Failed to generate parameter setting command.", Types.CommandTypeOf26002700.ParameterSetCommand, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", Types.CommandTypeOf26002700.ParameterSetCommand, true);
            }



            return sendOK;
        }

        /// <summary>
        /// Device 2600 status request
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="ResCommCodeAndName">Response for command name.</param>
        /// <param name="response">Response string.</param>
        /// <param name="ResBody">Response body.</param>
        /// <param name="ParaNumber">Parameter number.</param>
        /// <returns></returns>
        public bool SendStatusReturnCommand(byte[] DevId, out byte[] ResCommCodeAndName, out byte[] response, out byte[] ResBody, string ParaNumber, Types.InstrumentTypeOf26002700 instruType = Types.InstrumentTypeOf26002700.Instrument2600)
        {
            // Requests one status parameter: sends an S frame with the parameter number, waits 200
            // ms first when instruType is 2700, and parses the reply. On success it raises the
            // status event with the body, the raw reply, the parameter number and the
            // first-reading flag. The GetStatusReturn methods and CheckInstrumentStatus all go
            // through here.
            bool sendOK = false;
            ResCommCodeAndName = null;
            ResBody = null;
            response = null;

            byte[] SendingCommand = GenerateStatusReturnCommand(DevId, ParaNumber);

            RaiseInfoEvent("Requesting device status: " + SendingCommand.ByteArrayToString(), Types.CommandTypeOf26002700.StatusReturnCommand, false);

            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {
                try
                {
                    if (SendingCommand != null)
                    {
                        if (Port != null && Port.IsConnected())
                        {
                            Port.DiscardInBuffer();
                            if (Port.SendData(SendingCommand))
                            {
                                // Only the 2700 gets this wait before reading.
                                // CurrentInstrumentType is not consulted, so callers must pass the
                                // type themselves.
                                if (instruType == Types.InstrumentTypeOf26002700.Instrument2700)
                                {
                                    WelmeTia.Utilities.ThreadingTools.TakeADelay(200);
                                }
                                response = Port.ReadData(AcknowledgeFrameEndFlag, COMPorts26002700CommandTimeOut);
                                Port.DiscardInBuffer();
                                if (response != null)
                                {
                                    if (Check26002700_Response(response, out var DeviceID, out ResCommCodeAndName, out ResBody, false, instruType, false))
                                    {
                                        RaiseInfoEvent($"Response from device: " + ResCommCodeAndName.ByteArrayToString() + ComaString + ResBody.ByteArrayToString(),
                                            Types.CommandTypeOf26002700.StatusReturnCommand, false);
                                        // int.Parse needs a numeric ParaNumber. A non-numeric one
                                        // throws into the catch, leaving sendOK false even though
                                        // the reply was accepted.
                                        RaiseStatusReturnEvent(ResBody, response, int.Parse(ParaNumber), IsTheFirstReading, CurrentInstrumentType);
                                        sendOK = true;
                                    }
                                    else
                                    {
                                        RaiseInfoEvent($"Failed to request device status: " + ResCommCodeAndName.ByteArrayToString() + ComaString + ResBody.ByteArrayToString(), Types.CommandTypeOf26002700.StatusReturnCommand, true);
                                    }
                                }
                                else
                                {
                                    RaiseInfoEvent($"Failed to request device status.", Types.CommandTypeOf26002700.StatusReturnCommand, true);
                                }
                            }
                            else
                            {
                                RaiseInfoEvent($"Failed to request device status.", Types.CommandTypeOf26002700.StatusReturnCommand, true);
                            }
                        }
                        else
                        {
                            RaiseInfoEvent($"Device is not online.", Types.CommandTypeOf26002700.StatusReturnCommand, true);
                        }
                    }
                    else
                    {
                        RaiseInfoEvent($"Failed to generate status requesting command.", Types.CommandTypeOf26002700.StatusReturnCommand, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", Types.CommandTypeOf26002700.StatusReturnCommand, true);
            }


            return sendOK;
        }

        /// <summary>
        /// Device 2600 initialize
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <returns></returns>
        public bool SendDoneCommand(byte[] DevId, Types.InstrumentTypeOf26002700 instruType = Types.InstrumentTypeOf26002700.Instrument2600)
        {
            // Sends the D command used before status checks and at polling start and stop. An E01
            // reply is accepted as success, as well as E00.
            bool sendOK = false;

            byte[] SendingCommand = GenerateDoneCommand(DevId);

            RaiseInfoEvent($"Initializing device: " + SendingCommand.ByteArrayToString(), Types.CommandTypeOf26002700.DoneCommand, false);

            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {
                try
                {
                    if (SendingCommand != null)
                    {
                        if (Port != null && Port.IsConnected())
                        {
                            Port.DiscardInBuffer();
                            if (Port.SendData(SendingCommand))
                            {
                                byte[] result = Port.ReadData(AcknowledgeFrameEndFlag, COMPorts26002700CommandTimeOut);
                                Port.DiscardInBuffer();
                                if (result != null)
                                {
                                    if (Check26002700_Response(result, out var ResDeviceID, out var ResCommCodeAndName, out
                                        var ResBody, true, instruType, false))
                                    {
                                        RaiseInfoEvent($"Succeeded to initialize device: " + ResCommCodeAndName.ByteArrayToString() +
                                            ComaString + ResBody.ByteArrayToString(),
                                            Types.CommandTypeOf26002700.DoneCommand, false);
                                        sendOK = true;
                                    }
                                    else
                                    {
                                        RaiseInfoEvent($"Failed to initialize device : " + ResCommCodeAndName.ByteArrayToString() +
                                            ComaString + ResBody.ByteArrayToString()
                                            , Types.CommandTypeOf26002700.DoneCommand, true);
                                    }
                                }
                                else
                                {
                                    RaiseInfoEvent($"Failed to initialize device.", Types.CommandTypeOf26002700.DoneCommand, true);
                                }
                            }
                            else
                            {
                                RaiseInfoEvent($"Failed to initialize device.", Types.CommandTypeOf26002700.DoneCommand, true);
                            }
                        }
                        else
                        {
                            RaiseInfoEvent($"Device is not online.", Types.CommandTypeOf26002700.DoneCommand, true);
                        }
                    }
                    else
                    {
                        RaiseInfoEvent($"Failed to generate initialing command.", Types.CommandTypeOf26002700.DoneCommand, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", Types.CommandTypeOf26002700.DoneCommand, true);
            }

            return sendOK;
        }

        /// <summary>
        /// Device 2600 run
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="NumberOfLine">Number of line.</param>
        /// <returns></returns>
        public bool SendGoCommand(byte[] DevId, int NumberOfLine = 500, Types.InstrumentTypeOf26002700 instruType = Types.InstrumentTypeOf26002700.Instrument2600)
        {
            // Sends G with a line count from 0 to 500; outside that range the frame is null and
            // the generate failure is reported. E01 and E72 replies both pass as success here, and
            // E51 also passes on a 2700.
            bool sendOK = false;

            byte[] SendingCommand = GenerateGoCommand(DevId, NumberOfLine);

            RaiseInfoEvent($"Requesting data: " + SendingCommand.ByteArrayToString(), Types.CommandTypeOf26002700.GoCommand, false);
            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {
                try
                {
                    if (SendingCommand != null)
                    {
                        if (Port != null && Port.IsConnected())
                        {
                            Port.DiscardInBuffer();
                            if (Port.SendData(SendingCommand))
                            {
                                byte[] result = Port.ReadData(AcknowledgeFrameEndFlag, COMPorts26002700CommandTimeOut);
                                Port.DiscardInBuffer();
                                if (result != null)
                                {
                                    if (Check26002700_Response(result, out var ResDeviceID, out var ResCommCodeAndName, out var ResBody, true, instruType, true))
                                    {
                                        RaiseInfoEvent($"Succeeded to request AD24 data: " + ResCommCodeAndName.ByteArrayToString() + ComaString + ResBody.ByteArrayToString(), Types.CommandTypeOf26002700.GoCommand, false);
                                        sendOK = true;
                                    }
                                    else
                                    {
                                        RaiseInfoEvent($"Failed to request AD24 data: " + ResCommCodeAndName.ByteArrayToString() + ComaString + ResBody.ByteArrayToString(), Types.CommandTypeOf26002700.GoCommand, true);
                                    }
                                }
                                else
                                {
                                    RaiseInfoEvent($"Failed to request AD24 data.", Types.CommandTypeOf26002700.GoCommand, true);
                                }
                            }
                            else
                            {
                                RaiseInfoEvent($"Failed to request AD24 data.", Types.CommandTypeOf26002700.GoCommand, true);
                            }
                        }
                        else
                        {
                            RaiseInfoEvent($"Device is not online.", Types.CommandTypeOf26002700.GoCommand, true);
                        }
                    }
                    else
                    {
                        RaiseInfoEvent($"Failed to generate AD24 data requesting command.", Types.CommandTypeOf26002700.GoCommand, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", Types.CommandTypeOf26002700.GoCommand, true);
            }

            return sendOK;
        }

        /// <summary>
        /// Device 2600 read data
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="NumberOfReadingLine">Number for reading line.</param>
        /// <param name="gotAD24Data">Got AD24 data.</param>
        /// <returns></returns>
        public bool SendReadADDataCommand(byte[] DevId, int NumberOfReadingLine, WelmeTia.Devices.Types.InstrumentTypeOf26002700 instruType, out bool gotAD24Data)
        {
            // Reads one AD24 line: sends R with the line number, turns the digit runs after the
            // first comma of the body into scaled values, raises the data event, and advances the
            // line counter. sendOK is true for an accepted reply even without digits; gotAD24Data
            // then stays false and the same line is requested again.
            bool sendOK = false;
            gotAD24Data = false;

            if (NumberOfReadingLine < 0 || NumberOfReadingLine > 500)
            {
                RaiseInfoEvent($"Error: Number of line is {NumberOfReadingLine}. It must be a number between 0 and " + 500.ToString(), WelmeTia.Devices.Types.CommandTypeOf26002700.ReadADDataCommand, true);

                return false;
            }

            byte[] SendingCommand = GenerateReadADDataCommand(DevId, NumberOfReadingLine);

            RaiseInfoEvent($"Requesting data: " + SendingCommand.ByteArrayToString(), Types.CommandTypeOf26002700.ReadADDataCommand, false);

            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {
                try
                {
                    if (SendingCommand != null)
                    {
                        if (Port != null && Port.IsConnected())
                        {
                            Port.DiscardInBuffer();
                            if (Port.SendData(SendingCommand))
                            {
                                // The same 200 ms wait as for status requests, for the 2700 only.
                                if (instruType == Types.InstrumentTypeOf26002700.Instrument2700)
                                {
                                    WelmeTia.Utilities.ThreadingTools.TakeADelay(200);
                                }

                                byte[] result = Port.ReadData(AcknowledgeFrameEndFlag, COMPorts26002700CommandTimeOut);
                                Port.DiscardInBuffer();
                                if (result != null)
                                {
                                    if (Check26002700_Response(result, out var ResDeviceID, out var ResCommCodeAndName, out var ResBody, false, instruType, false))
                                    {
                                        if (ResBody != null)
                                        {
                                            // The body is split at its first comma. pt1, the text
                                            // before the comma, only appears in the logged sample;
                                            // pt2 holds the readings.
                                            int commaIndex =
                                                GenericTools.FindArrayIndex<byte>(ResBody, ComaByte);
                                            byte[] pt1 = null;
                                            pt1 = new byte[commaIndex];
                                            Array.Copy(ResBody, 0, pt1, 0, pt1.Length);
                                            byte[] pt2 = null;
                                            pt2 = new byte[ResBody.Length - commaIndex - 1];
                                            Array.Copy(ResBody, commaIndex + 1, pt2, 0, pt2.Length);

                                            string pt2Str = pt2.ByteArrayToString();
                                            // Each digit run becomes one reading; minus signs and
                                            // decimal points are not captured. Example: a pt2
                                            // holding 8388607 and 123 gives two counts, each
                                            // passed through BaseLineConversion.
                                            var match = Regex.Matches(pt2Str ?? "", "(\\d+)");

                                            if (match.Count > 0)
                                            {
                                                var logText = " - ";
                                                var logTextTemp = logText;
                                                var sample1 = pt1.ByteArrayToString() + ComaString + " ";
                                                List<double> ReadBaseLines = new List<double>();

                                                sample1 += pt2Str;

                                                logTextTemp += sample1;
                                                string matchValue = "";

                                                long readingBaseLine = 0;
                                                int i = 0;
                                                double temp = 0.0;

                                                // The loop converts every match but the last, and
                                                // the lines after it convert the last one, so each
                                                // match is used exactly once. With a single match
                                                // the loop body does not run.
                                                for (i = 0; i <= match.Count - 2; i++)
                                                {
                                                    matchValue = match[i].Value;
                                                    long.TryParse(matchValue, out readingBaseLine);
                                                    temp = BaseLineConversion(intReading: readingBaseLine, CurrentInstrumentType);
                                                    ReadBaseLines.Add(temp);
                                                }
                                                matchValue = match[i].Value;
                                                long.TryParse(matchValue, out readingBaseLine);
                                                temp = BaseLineConversion(intReading: readingBaseLine, CurrentInstrumentType);
                                                ReadBaseLines.Add(temp);

                                                // The event carries the raw body, the scaled values,
                                                // the line number just read and the first-reading
                                                // flag, which is cleared right after.
                                                RaiseReceived26002700DataEvent(ResBody, ReadBaseLines.ToArray(), currentAD24ReadingLineCounter, IsTheFirstReading);

                                                if (IsTheFirstReading)
                                                {
                                                    IsTheFirstReading = false;
                                                }

                                                // Only a line with digits advances the counter.
                                                currentAD24ReadingLineCounter++;

                                                gotAD24Data = true;
                                                
                                                sendOK = true;


                                            }
                                            else
                                            {
                                                // An accepted reply without digits is not a failure,
                                                // so polling goes on and retries this line.
                                                sendOK = true;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        RaiseInfoEvent($"Failed to read data: " + ResCommCodeAndName.ByteArrayToString() + ComaString + ResBody.ByteArrayToString(), Types.CommandTypeOf26002700.ReadADDataCommand, true);
                                    }
                                }
                            }
                            else
                            {
                                RaiseInfoEvent($"Failed to read data.", Types.CommandTypeOf26002700.ReadADDataCommand, true);
                            }
                        }
                        else
                        {
                            RaiseInfoEvent($"Device is not online.", Types.CommandTypeOf26002700.ReadADDataCommand, true);
                        }
                    }
                    else
                    {
                        RaiseInfoEvent($"Failed to generate data reading command...", Types.CommandTypeOf26002700.ReadADDataCommand, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", Types.CommandTypeOf26002700.ReadADDataCommand, true);
            }

            return sendOK;
        }

        /// <summary>
        /// Device 2600 activate
        /// </summary>
        /// <param name="SendingCommand">Sending command.</param>
        /// <returns></returns>
        public bool SendActivateCommand(byte[] SendingCommand, Types.InstrumentTypeOf26002700 instruType = Types.InstrumentTypeOf26002700.Instrument2600)
        {
            // Sends a prebuilt A frame from one of the Activate builders. E01 passes as success,
            // and the read timeout is a fixed 1000 ms.
            bool result = false;

            RaiseInfoEvent($"Sending Activate command: " + SendingCommand.ByteArrayToString(),
                Types.CommandTypeOf26002700.ActivateCommand, false);

            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {
                try
                {
                    if (SendingCommand != null)
                    {
                        if (Port != null && Port.IsConnected())
                        {
                            Port.DiscardInBuffer();
                            if (Port.SendData(SendingCommand))
                            {
                                byte[] response = Port.ReadData(AcknowledgeFrameEndFlag, 1000);
                                Port.DiscardInBuffer();

                                if (response != null)
                                {
                                    if (Check26002700_Response(response, out var DeviceID, out var ResCommCodeAndName, out var ResBody, true, instruType, false))
                                    {
                                        RaiseInfoEvent($"Response from device: " + ResCommCodeAndName.ByteArrayToString() + ComaString + ResBody.ByteArrayToString(),
                                            Types.CommandTypeOf26002700.ActivateCommand, false);
                                        result = true;
                                    }
                                    else
                                    {
                                        RaiseInfoEvent($"Failed to activate device: " + ResCommCodeAndName.ByteArrayToString() + ComaString + ResBody.ByteArrayToString()
                                            , Types.CommandTypeOf26002700.ActivateCommand, true);
                                    }
                                }
                                else
                                {
                                    RaiseInfoEvent($"Failed to receive response.", Types.CommandTypeOf26002700.ActivateCommand, true);
                                }
                            }
                            else
                            {
                                RaiseInfoEvent($"Failed to send command.", Types.CommandTypeOf26002700.ActivateCommand, true);
                            }
                        }
                        else
                        {
                            RaiseInfoEvent($"Device is not online.", Types.CommandTypeOf26002700.ActivateCommand, true);
                        }
                    }
                    else
                    {
                        RaiseInfoEvent($"Empty command.", Types.CommandTypeOf26002700.ActivateCommand, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", Types.CommandTypeOf26002700.ActivateCommand, true);
            }

            return result;
        }

        /// <summary>
        /// Reset Syrelor Instrument
        /// </summary>
        /// <param name="DevId">DevId.</param>
        public bool SendResetSyrelorInstrumentCommand(byte[] DevId, Types.InstrumentTypeOf26002700 instruType = Types.InstrumentTypeOf26002700.Instrument2700)
        {
            // Sends the Z command. It defaults to the 2700 type, and E01 passes as success, as for
            // Done and Activate.
            var result = false;
            byte[] SendingCommand = GenerateResetSyrelorInstrumentCommand(DevId);
            RaiseInfoEvent($"Reset Syrelor device: " + SendingCommand.ByteArrayToString(), Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, false);
            if (COMPortAccessMutex.WaitOne(Constants.MutexWaitingTime))
            {
                try
                {
                    if (SendingCommand != null)
                    {
                        if (Port != null && Port.IsConnected())
                        {
                            Port.DiscardInBuffer();
                            if (Port.SendData(SendingCommand))
                            {
                                byte[] response = Port.ReadData(AcknowledgeFrameEndFlag, 1000);
                                Port.DiscardInBuffer();
                                if (response != null)
                                {
                                    if (Check26002700_Response(response, out var ResDeviceID, out var ResCommCodeAndName, out
                                        var ResBody, true,
                                        instruType, false))
                                    {
                                        RaiseInfoEvent($"Succeeded to reset device: " + ResCommCodeAndName.ByteArrayToString() +
                                            ComaString + ResBody.ByteArrayToString(),
                                            Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, false);
                                        result = true;
                                    }
                                    else
                                    {
                                        RaiseInfoEvent($"Failed to reset device: " + ResCommCodeAndName.ByteArrayToString() +
                                            ComaString + ResBody.ByteArrayToString()
                                            , Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, true);
                                    }
                                }
                                else
                                {
                                    RaiseInfoEvent($"Failed to reset device.", Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, true);
                                }
                            }
                            else
                            {
                                RaiseInfoEvent($"Failed to reset device.", Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, true);
                            }
                        }
                        else
                        {
                            RaiseInfoEvent($"Device is not online.", Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, true);
                        }
                    }
                    else
                    {
                        RaiseInfoEvent($"Failed to generate resetting command.", Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, true);
                    }
                }
                catch (Exception ex)
                {
                    DebugTools.HandleException(ex);
                }
                finally
                {
                    COMPortAccessMutex.ReleaseMutex();
                }
            }
            else
            {
                RaiseInfoEvent($"COM port is busy.", Types.CommandTypeOf26002700.ResetSyrelorInstrumentCommand, true);
            }

            return result;
        }

        /// <summary>
        /// Generate command for 2600/2700.
        /// </summary>
        /// <param name="CommPrefix">Command prefix.</param>
        /// <param name="DeviceID">Device ID.</param>
        /// <param name="CommandCode">Command code.</param>
        /// <param name="DataContent">Content.</param>
        /// <returns>Return a byte array.</returns>
        public byte[] GenerateCommand(byte[] CommPrefix, byte[] DeviceID, byte[] CommandCode, byte[] DataContent = null)
        {
            // Frame layout: prefix, device ID, comma, command code, optional data, then CR.
            // Example: ID 10, code S and data 05 give the prefix followed by 1, 0, comma, S, 0, 5
            // and CR. Any exception while joining is logged and null is returned, which the
            // senders report as a generate failure.
            try
            {
                if (DataContent != null)
                    return CommPrefix.ToArray()
                        .MergeTwoArrays(DeviceID)
                        .MergeTwoArrays(ComaByteArray.ToArray())
                        .MergeTwoArrays(CommandCode)
                        .MergeTwoArrays(DataContent)
                        .MergeTwoArrays(CR.ToArray());
                else
                    return CommPrefix.ToArray()
                         .MergeTwoArrays(DeviceID)
                        .MergeTwoArrays(ComaByteArray.ToArray())
                        .MergeTwoArrays(CommandCode)
                        .MergeTwoArrays(CR.ToArray());
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }


        /// <summary>
        /// Generate status return command for 2600/2700.
        /// </summary>
        /// <param name="DeviceID">Device ID.</param>
        /// <param name="ParaNumber">Parameter Number.</param>
        /// <returns>Return a byte array of command.</returns>
        public byte[] GenerateStatusReturnCommand(
            byte[] DeviceID,
            string ParaNumber
            )
        {
            try
            {
                // The data is just the parameter number text, with no comma in front of it.
                return GenerateCommand(CommandPrefix.ToArray(), DeviceID, StatusReturnCommandCode.ToArray(), ParaNumber
                .StringToBytes());
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }

        /// <summary>
        /// Generate parameter set command for 2600/2700.
        /// </summary>
        /// <param name="DeviceID">Device ID.</param>
        /// <param name="ParaNumber">Parameter number.</param>
        /// <param name="ParaValue">Parameter value.</param>
        /// <returns>Return a byte array of command.</returns>
        public byte[] GenerateParameterSetCommand(
            byte[] DeviceID,
            string ParaNumber,
            string[] ParaValue
            )
        {
            // Builds the parameter number followed by a comma and each value in turn. Example:
            // number 05 with values 32 and 50 gives 05,32,50. A null ParaValue throws inside the
            // try, so null is returned.
            try
            {
                //Generate Parameter string:
                var paraByteArr = ParaNumber.StringToBytes();
                for (int i = 0; i < ParaValue.Length; i++)
                {
                    paraByteArr = paraByteArr.MergeTwoArrays(ComaByteArray.ToArray());
                    paraByteArr = paraByteArr.MergeTwoArrays(ParaValue[i].StringToBytes());
                }

                return GenerateCommand(CommandPrefix.ToArray(), DeviceID, ParameterSetCommandCode.ToArray(), paraByteArr);
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }

        /// <summary>
        /// Generate activate command for 2600/2700.
        /// </summary>
        /// <param name="DeviceID">Device ID.</param>
        /// <param name="ChannelNumber">Channel number.</param>
        /// <param name="InputValue">Input value.</param>
        /// <param name="Duration">Duration.</param>
        /// <returns>Return a byte array of command.</returns>
        public byte[] GenerateActivateCommand(
            byte[] DeviceID,
            string ChannelNumber,
            string InputValue,
            string Duration

            )
        {
            // The data is channel, value and duration joined by commas, for example 3,1,10.
            try
            {
                //Generate Parameter string:
                var paraByteArr = ChannelNumber.StringToBytes();
                paraByteArr = paraByteArr.MergeTwoArrays(ComaByteArray.ToArray());
                paraByteArr = paraByteArr.MergeTwoArrays(InputValue.StringToBytes());
                paraByteArr = paraByteArr.MergeTwoArrays(ComaByteArray.ToArray());
                paraByteArr = paraByteArr.MergeTwoArrays(Duration.StringToBytes());

                return GenerateCommand(CommandPrefix.ToArray(), DeviceID, ActivateCommandCode.ToArray(), paraByteArr);
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }

        /// <summary>
        /// Generate done command for 2600/2700.
        /// </summary>
        /// <param name="DeviceID">Device ID.</param>
        /// <returns>Return a byte array of command.</returns>
        public byte[] GenerateDoneCommand(byte[] DeviceID)
        {
            // Done carries no data, so the frame ends with the code and CR.
            try
            {
                return GenerateCommand(CommandPrefix.ToArray(), DeviceID, DoneCommandCode.ToArray(), null);
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }

        /// <summary>
        /// Generate reset Syrelor instrument command for 2600/2700.
        /// </summary>
        /// <param name="DeviceID">Device ID.</param>
        /// <returns>Return a byte array of command.</returns>
        public byte[] GenerateResetSyrelorInstrumentCommand(byte[] DeviceID)
        {
            try
            {
                return GenerateCommand(CommandPrefix.ToArray(), DeviceID, ResetSyrelorInstrumentCommandCode.ToArray(), null);
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }

        /// <summary>
        /// Generate go command for 2600/2700.
        /// </summary>
        /// <param name="DeviceID">Device ID.</param>
        /// <param name="NumberOfLine">Number of line.</param>
        /// <returns>Return a byte array of command.</returns>
        public byte[] GenerateGoCommand(byte[] DeviceID, int NumberOfLine = 500)
        {
            // Line counts from 0 to 500 are accepted; 0 is the count PrepareAD24Polling sends
            // first to a 2600. Example: 500 becomes the text 500 after the G.
            try
            {
                if (NumberOfLine >= 0 && NumberOfLine <= 500)
                    return GenerateCommand(CommandPrefix.ToArray(), DeviceID, GoCommandCode.ToArray(), NumberOfLine.ToString()
                    .StringToBytes());
                else
                    return null;
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }

        /// <summary>
        /// Generate read AD data command for 2600/2700.
        /// </summary>
        /// <param name="DeviceID">Device ID.</param>
        /// <param name="LineNumber">Line number.</param>
        /// <returns>Return a byte array of command.</returns>
        public byte[] GenerateReadADDataCommand(byte[] DeviceID, int LineNumber)
        {
            try
            {
                if (LineNumber > 0 && LineNumber <= 500)
                    return GenerateCommand(CommandPrefix.ToArray(), DeviceID, ReadADDataCommandCode.ToArray(), LineNumber
                    .ToString().StringToBytes());
                else
                    return null;
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }

        /// <summary>
        /// Activate 2600 FanA or FanB.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="isFanA">
        /// <para>isFanA = True - Fan A</para>
        /// <para>isFanA = False - Fan B</para></param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2600FanAOrBCommand(byte[] DevId, bool value, int duration, bool isFanA)
        {
            // Builds, but does not send, an activate frame for fan 1 or 2 (Fan1 when isFanA), with
            // value 1 for true and 0 for false. The duration must be from 1 to
            // Constants.MaxSetting2600DurationTime and DevId must be non-null; otherwise null is
            // returned.
            byte[] sendingCommand = null;
            string channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.Fan2).ToString();
            if (isFanA)
            {
                channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.Fan1).ToString();
            }

            var inputValue = "";
            if (value)
            {
                inputValue = "1";
            }
            else
            {
                inputValue = "0";
            }

            if (duration != 0
                && DevId != null
                && duration > 0
                && duration <= Constants.MaxSetting2600DurationTime)
            {
                return GenerateActivateCommand(DevId, channelNumber, inputValue, duration.ToString());
            }

            return sendingCommand;
        }

        /// <summary>
        /// Activate 2600 HeaterA or HeaterB.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="isHeaterA">
        /// <para>isHeaterA = True - Heater A</para>
        /// <para>isHeaterA = False - Heater B</para></param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2600HeaterAorBCommand(byte[] DevId, int value, int duration, bool isHeaterA)
        {
            // Heater A maps to channel PMW1 and heater B to PMW2. The value must lie from 0 to
            // Constants.MaxSetting2600HeaterValue and the duration from 1 to
            // MaxSetting2600DurationTime; otherwise the result is null.
            string channelNumber;
            if (!isHeaterA)
            {
                channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.PMW2).ToString();
            }
            else
            {
                channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.PMW1).ToString();
            }


            if (value >= 0 && value <= Constants.MaxSetting2600HeaterValue)
            {
                if (duration != 0
                && DevId != null
                && duration > 0
                && duration <= Constants.MaxSetting2600DurationTime)
                {
                    return GenerateActivateCommand(DevId, channelNumber, value.ToString(), duration.ToString());
                }
            }
            return null;
        }

        /// <summary>
        /// Activate 2600 Valve 1 to 4
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="valveIndex">Index of valves from 1 to 4.</param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2600Valve1to4Command(byte[] DevId, bool value, int duration, int valveIndex = 1)
        {
            // Unlike the fan and heater builders, this one accepts a duration of 0. Only valve
            // indices 1 to 4 produce a frame.
            byte[] sendingCommand = null;
            var inputValue = "0";
            if (value)
            {
                inputValue = "1";
            }
            else
            {
                inputValue = "0";
            }

            // Valve channels follow Fan2's channel number: valve 1 gets Fan2's number plus 1, up
            // to valve 4 at plus 4.
            string channelNumber = (valveIndex + Convert.ToInt32(Types.ActivateChannelListOf2600.Fan2)).ToString();

            if (valveIndex > 0
                && valveIndex <= 4)
            {
                if (DevId != null
                    && duration >= 0
                    && duration <= Constants.MaxSetting2600DurationTime)
                {
                    return GenerateActivateCommand(DevId, channelNumber, inputValue, duration.ToString());
                }
            }

            return sendingCommand;
        }

        /// <summary>
        /// Activate 2600 ExOptoA or ExOptoB.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="isOptoA">
        /// <para>isOptoA = True - Opto A</para>
        /// <para>isOptoA = False - Opto B</para></param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2600ExOptoAorBCommand(byte[] DevId, bool value, int duration, bool isOptoA)
        {
            // Opto A maps to ExtOpto1 and opto B to ExtOpto2, with the same 1 to
            // MaxSetting2600DurationTime duration rule as the fans.
            byte[] sendingCommand = null;
            string channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.ExtOpto2).ToString();
            if (isOptoA)
            {
                channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.ExtOpto1).ToString();
            }

            var inputValue = "";
            if (value)
            {
                inputValue = "1";
            }
            else
            {
                inputValue = "0";
            }

            if (duration != 0
                && DevId != null
                && duration > 0
                && duration <= Constants.MaxSetting2600DurationTime)
            {
                return GenerateActivateCommand(DevId, channelNumber, inputValue, duration.ToString());
            }

            return sendingCommand;
        }

        /// <summary>
        /// Activate 2600 DacA or DacB.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="isDacA">
        /// <para>isDacA = True - Dac A</para>
        /// <para>isDacA = False - Dac B</para></param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2600DacAorBCommand(byte[] DevId, int value, int duration, bool isDacA)
        {
            // DAC A drives channel DAC1Pump and DAC B drives DAC2MFC. The value must lie from 0 to
            // Constants.MaxSetting26002700DACValue.
            byte[] sendingCommand = null;
            string channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.DAC2MFC).ToString();
            if (isDacA)
            {
                channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2600.DAC1Pump).ToString();
            }


            if (value >= 0 && value <= Constants.MaxSetting26002700DACValue)
            {
                if (duration != 0
                && DevId != null
                && duration > 0
                && duration <= Constants.MaxSetting2600DurationTime)
                {
                    return GenerateActivateCommand(DevId, channelNumber, value.ToString(), duration.ToString());
                }
            }
            return null;
        }


        /// <summary>
        /// Activate 2700 Valve 1 to 11
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="valveIndex">Index of valves from 1 to FlushAirValveIndex2700.</param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2700Valve1to11Command(byte[] DevId, bool value, int duration, int valveIndex = 1)
        {
            // The channel number is the valve index itself, 1 to 11. The duration must lie between
            // Constants.MinimumActivateDurationOf2700 and MaximumActivateDurationOf2700; otherwise
            // null is returned.
            byte[] sendingCommand = null;

            if (valveIndex > 0 && valveIndex <= Device26002700.FlushAirValveIndex2700
                && duration >= Constants.MinimumActivateDurationOf2700 && duration <= Constants.MaximumActivateDurationOf2700)
            {
                string channelNumber = valveIndex.ToString();
                string inputValue = (value == true ? "1" : "0");
                string durationStr = duration.ToString();

                sendingCommand = GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
            }

            return sendingCommand;
        }

        /// <summary>
        /// Activate 2700 UserOut 0 to 5.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="userOutIndex">Index of UserOut from 0 to 5.</param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2700UserOut0To5Command(byte[] DevId, Types.ActivateChannelListOf2700 userOutIndex, bool value, int duration)
        {
            // Accepts only enum values whose numbers lie from UserOut0 to UserOut5 inclusive, so
            // the range depends on the order of those members in the enum. The channel sent is the
            // enum's number.
            byte[] sendingCommand = null;

            if (userOutIndex >= Types.ActivateChannelListOf2700.UserOut0
                && userOutIndex <= Types.ActivateChannelListOf2700.UserOut5
                && duration >= Constants.MinimumActivateDurationOf2700 && duration <= Constants.MaximumActivateDurationOf2700)
            {
                string channelNumber = Convert.ToInt32(userOutIndex).ToString();
                string inputValue = (value == true ? "1" : "0");
                string durationStr = duration.ToString();

                sendingCommand = GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
            }

            return sendingCommand;
        }

        /// <summary>
        /// Activate Heater 1 to 4.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <param name="heaterIndex">Index of heaters</param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2700Heater1To4Command(byte[] DevId, Types.ActivateChannelListOf2700 heaterIndex, double value, int duration)
        {
            // The value is written with one decimal in invariant culture; for example, 120 becomes
            // 120.0. Each heater has its own ceiling: trap 250, GC oven 300, pyro 990 and hot
            // plate 60. Negative values, other channels, or durations outside the 2700 limits give
            // null.
            byte[] sendingCommand = null;

            string channelNumber = Convert.ToInt32(heaterIndex).ToString();
            string inputValue = value.ToString("F1", CultureInfo.InvariantCulture);
            string durationStr = duration.ToString();

            if (heaterIndex == Types.ActivateChannelListOf2700.TrapHeater
                && value >= 0 && value <= 250
                && duration >= Constants.MinimumActivateDurationOf2700 && duration <= Constants.MaximumActivateDurationOf2700)
            {
                sendingCommand = GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
            }
            else if (heaterIndex == Types.ActivateChannelListOf2700.GCOvenHeater
            && value >= 0 && value <= 300
            && duration >= Constants.MinimumActivateDurationOf2700 && duration <= Constants.MaximumActivateDurationOf2700)
            {
                sendingCommand = GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
            }
            else if (heaterIndex == Types.ActivateChannelListOf2700.PyroHeater
           && value >= 0 && value <= 990
           && duration >= Constants.MinimumActivateDurationOf2700 && duration <= Constants.MaximumActivateDurationOf2700)
            {
                sendingCommand = GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
            }
            else if (heaterIndex == Types.ActivateChannelListOf2700.HotPlateHeater
           && value >= 0 && value <= 60
           && duration >= Constants.MinimumActivateDurationOf2700 && duration <= Constants.MaximumActivateDurationOf2700)
            {
                sendingCommand = GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
            }

            return sendingCommand;
        }

        /// <summary>
        /// Activate GCOven fan.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="value">Value.</param>
        /// <param name="duration">Duration.</param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2700GCOvenFanCommand(byte[] DevId, int value, int duration)
        {
            // The integer speed is also written with one decimal; for example, -1200 becomes
            // -1200.0. Speeds from 600 to 3600 in either sign are accepted, so -1200 passes while
            // 0 and 300 give null.
            byte[] sendingCommand = null;

            string channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2700.GCOwenFan).ToString();
            string inputValue = value.ToString("F1", CultureInfo.InvariantCulture);
            string durationStr = duration.ToString();

            if (((value >= 600 && value <= 3600) || (value >= -3600 && value <= -600))
                && duration >= Constants.MinimumActivateDurationOf2700 && duration <= Constants.MaximumActivateDurationOf2700)
            {
                sendingCommand = GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
            }

            return sendingCommand;
        }

        /// <summary>
        /// Activate Abort Sequence command.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <returns>Returns a byte array of command.</returns>
        public byte[] Activate2700AbortSequenceCommand(byte[] DevId)
        {

            // Abort always sends value 0 with duration 1, and applies no range checks.
            string channelNumber = Convert.ToInt32(Types.ActivateChannelListOf2700.AbortSequence).ToString();
            string inputValue = "0";
            string durationStr = "1";

            return GenerateActivateCommand(DevId, channelNumber, inputValue, durationStr);
        }

        /// <summary>
        /// Get the first coma position of response.
        /// </summary>
        /// <returns>Returns the index.</returns>
        public int GetFirstComaIndexOfResponse(Types.InstrumentTypeOf26002700 instruType)
        {
            // Adds the device ID length to the per-type offset. Types other than 2700 use the 2600
            // offset.
            int firstComaIndex;
            switch (instruType)
            {
                case Types.InstrumentTypeOf26002700.Instrument2600:
                    firstComaIndex = Device26002700.FirstComaIndexOf2600Response + CurrentDevId.Length;
                    break;
                case Types.InstrumentTypeOf26002700.Instrument2700:
                    firstComaIndex = Device26002700.FirstComaIndexOf2700Response + CurrentDevId.Length;
                    break;
                default:
                    firstComaIndex = Device26002700.FirstComaIndexOf2600Response + CurrentDevId.Length;
                    break;
            }

            return firstComaIndex;
        }

        /// <summary>
        /// Check 2600 response command return status.
        /// </summary>
        /// <param name="response">response.</param>
        /// <param name="Body">Response body.</param>
        /// <returns>Returns a bool.</returns>
        public bool Check26002700_Response(byte[] response, out byte[] DeviceID, out byte[] CommandCodeAndNumber, out byte[] Body, bool passE01Error, Types.InstrumentTypeOf26002700 instruType, bool passE72Error, bool passE51Error = true)
        {
            // Accepts only the 2600 and 2700 types; any other type returns false without parsing.
            // After splitting, a null body or an empty code is a failure. A code not starting with
            // E is accepted as it is, E00 is success, E01, E72 and E51 follow the pass flags, and
            // any other E code fails.
            bool result = false;
            Body = null;
            DeviceID = null;
            CommandCodeAndNumber = null;
            try
            {
                if (instruType == Types.InstrumentTypeOf26002700.Instrument2600 || instruType == Types.InstrumentTypeOf26002700.Instrument2700)
                {
                    Body = Get26002700ResponseBody(response, out DeviceID, out CommandCodeAndNumber, instruType);
                    if (Body != null && CommandCodeAndNumber != null && CommandCodeAndNumber.Length > 0)
                    {
                        if (CommandCodeAndNumber[0] == CommandResponseCode)
                        {
                            if (!GenericTools.CompareArrays(CommandCodeAndNumber, OkResponseCode.ToArray()))
                            {
                                if (passE01Error && GenericTools.CompareArrays(CommandCodeAndNumber, E01ErrorCode.ToArray()))
                                {
                                    result = true;
                                }
                                else if (passE72Error && GenericTools.CompareArrays(CommandCodeAndNumber, E72ErrorCode.ToArray()))
                                {
                                    result = true;
                                }
                                else if (instruType == Types.InstrumentTypeOf26002700.Instrument2700 & passE51Error &&
                                GenericTools.CompareArrays(CommandCodeAndNumber, E51ErrorCode.ToArray()))
                                {
                                    result = true;
                                }
                                else
                                    result = false;
                            }
                            else
                            {
                                result = true;
                            }
                        }
                        else
                        {
                            result = true;
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }

            return result;
        }

        /// <summary>
        /// Get 2600 response body.
        /// </summary>
        /// <param name="response">response.</param>
        /// <param name="DeviceID">Device ID.</param>
        /// <param name="CommandCodeAndNumber">Command code and number.</param>
        /// <returns>Return a byte array.</returns>
        public byte[] Get26002700ResponseBody(byte[] response, out byte[] DeviceID, out byte[] CommandCodeAndNumber, Types.InstrumentTypeOf26002700 instruType)
        {
            // Splits a reply into the device ID, the code between the first two commas, and the
            // body after the second comma minus the last two bytes. Example: a first comma at 7
            // gives a two-byte ID at indices 5 and 6. A second comma at 11 in a 20-byte reply
            // gives code bytes 8 to 10 and a body of 20 - 11 - 3 = 6 bytes, indices 12 to 17.
            DeviceID = null;
            CommandCodeAndNumber = null;
            try
            {
                var firstComaIndex = response.FindArrayIndex(ComaByte);
                // The device ID is expected to start one byte after the four-byte prefix, so the
                // first comma must sit at index 6 or later for an ID of at least one byte;
                // otherwise null is returned.
                var DevIdLen = firstComaIndex - (CommandPrefix.Count + 1);
                if (DevIdLen < 1)
                    return null;
                DeviceID = new byte[DevIdLen];
                Array.Copy(response, firstComaIndex - DevIdLen, DeviceID, 0, DevIdLen);

                var secondComaIndex = response.FindArrayIndex(ComaByte, firstComaIndex + 1);
                var CommandAndNumberLen = secondComaIndex - firstComaIndex - 1;
                CommandCodeAndNumber = new byte[CommandAndNumberLen];
                Array.Copy(response, secondComaIndex - CommandAndNumberLen, CommandCodeAndNumber, 0, CommandAndNumberLen);

                //Fixing body length from start of second coma to close tag
                var bodyLen = response.Length - secondComaIndex - 3;
                // A body shorter than one byte gives null, for example a reply that ends right
                // after the second comma and the end flag. Check26002700_Response treats null as
                // failure.
                if (bodyLen < 1)
                    return null;
                byte[] result = new byte[bodyLen];
                Array.Copy(response, secondComaIndex + 1, result, 0, bodyLen);

                return result;
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
            }
            return null;
        }
       
        /// <summary>
        /// Auto Connect and Check The Instrumenet Type Async
        /// </summary>
        /// <returns></returns>
        public async Task<WelmeTia.Devices.Types.InstrumentTypeOf26002700> AutoCheckAndSetInstrumentTypeAsync()
        {
            // Runs the blocking probe on a thread-pool thread so callers can await it; the probe
            // itself takes the port mutex for each request.
            var result = await Task.Run(() =>
            {
                return AutoCheckAndSetInstrumentType();
            });
            return result;
        }
        
        /// <summary>
        /// Auto Check The Instrumenet Type
        /// </summary>
        /// <returns></returns>
        public WelmeTia.Devices.Types.InstrumentTypeOf26002700 AutoCheckAndSetInstrumentType()
        {
            // Probes by reading the general device section, first as a 2600 and then as a 2700
            // with its 200 ms wait; the first valid parse decides. If neither is valid,
            // InvalidInstrument is stored, for which StartAD24Polling returns false and
            // CheckInstrumentStatus reports no instrument.
            Types.InstrumentTypeOf26002700 result;
            if (GetStatusReturn2600_01_GeneralDevice(CurrentDevId, out var eeprom2600GeneralDevice)
                && eeprom2600GeneralDevice != null && eeprom2600GeneralDevice.IsValid())
            {
                result = WelmeTia.Devices.Types.InstrumentTypeOf26002700.Instrument2600;
            }
            else if (GetStatusReturn2700_01_GeneralDevice(CurrentDevId, out var eeprom2700GeneralDevice)
    && eeprom2700GeneralDevice != null && eeprom2700GeneralDevice.IsValid())
            {
                result = Types.InstrumentTypeOf26002700.Instrument2700;
            }
            else
            {
                result = Types.InstrumentTypeOf26002700.InvalidInstrument;
            }

            CurrentInstrumentType = result;
            return result;
        }

        /// <summary>
        /// Read serial number.
        /// </summary>
        /// <param name="sn">Serial number output.</param>
        /// <returns>Return true if succeeded.</returns>
        public bool ReadSerialNumber(out string sn)
        {
            // Reads the section numbered as the 2600's GeneralDeviceCharacteristics for either
            // type. It then takes SerialNumber on a 2600 or HardwareSerialNumber on a 2700. sn is
            // set only when the value validates; on any failure it is empty.
            bool result = false;
            sn = string.Empty;
            string newSerialNumber = string.Empty;
            var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2600.GeneralDeviceCharacteristics);
            if (SendStatusReturnCommand(CurrentDevId, out var resCommCodeAndName, out var response, out var resBody, paraNumber, CurrentInstrumentType)
                                    && resBody != null)
            {
                switch (CurrentInstrumentType)
                {
                    case Types.InstrumentTypeOf26002700.Instrument2600:
                        var eepromStatus = new StatusReturn2600_01_GeneralDevice(resBody);
                        newSerialNumber = eepromStatus.SerialNumber;
                        break;
                    case Types.InstrumentTypeOf26002700.Instrument2700:
                        var eepromStatus2700 = new StatusReturn2700_01_GeneralDevice(resBody);
                        newSerialNumber = eepromStatus2700.HardwareSerialNumber;
                        break;
                }

                result = ValidateSerialNumber(newSerialNumber);
            }
            sn = result ? newSerialNumber : string.Empty;
            return result;
        }

        /// <summary>
        /// Validate the serial number.
        /// </summary>
        /// <param name="sn">Serial number to be validated.</param>
        /// <returns>Return true if validated.</returns>
        public bool ValidateSerialNumber(string sn) => sn.Validate26002700SerialNumber();

        /// <summary>
        /// Update the serial number.
        /// </summary>
        /// <param name="sn">Serial number to be updated.</param>
        /// <returns>Return true if updated.</returns>
        public bool UpdateSerialNumber(string sn)
        {
            bool result = false;
            // Nothing is sent unless the new value validates. The parameter number comes from
            // ParameterListFor2600 whatever the current type is.
            if (ValidateSerialNumber(sn))
            {
                var paraNumber = WelmeTia.Devices.Types.ParameterNumberStr(WelmeTia.Devices.Types.ParameterListFor2600.HardwareSerialNumber);
                var pars = new string[] { sn };
                result = SendParameterSetCommand(CurrentDevId, out var resCommCodeAndName, out var resBody, paraNumber, pars, CurrentInstrumentType);
            }
            return result;
        }

        /// <summary>
        /// Read EEPROM to class EEPROMSettings2600 for 2600.
        /// </summary>
        /// <param name="settings2600">Instance of the class returning settings.</param>
        /// <returns>Return true if read the class settings successfully.</returns>
        public bool GetEEPROMSettings2600(out EEPROMSettings2600 settings2600)
        {
            // A section that could not be read leaves result unchanged and keeps its default in
            // settings2600. The result is true only when the general section was read and every
            // section read reports valid.
            bool result = false;

            settings2600 = new EEPROMSettings2600();

            // Six status exchanges run in this fixed order, each waiting for the mutex and for its
            // own reply. The idle state section is not part of this set; Get2600IdleState reads
            // it.
            if (GetStatusReturn2600_01_GeneralDevice(CurrentDevId, out var eeprom2600GeneralDevice)
                && eeprom2600GeneralDevice != null)
            {
                settings2600.StatusReturn2600_1_GeneralDevice = eeprom2600GeneralDevice;

                result = eeprom2600GeneralDevice.IsValid();
            }

            if (GetStatusReturn2600_02_MainPortChar(CurrentDevId, out var eeprom2600MainPortChar)
                && eeprom2600MainPortChar != null)
            {
                settings2600.StatusReturn2600_2_MainPortChar = eeprom2600MainPortChar;

                result = result && eeprom2600MainPortChar.IsValid();
            }

            if (GetStatusReturn2600_03_AuxPortChar(CurrentDevId, out var eeprom2600AuxPortChar)
                && eeprom2600AuxPortChar != null)
            {
                settings2600.StatusReturn2600_03_AuxPortChar = eeprom2600AuxPortChar;

                result = result && eeprom2600AuxPortChar.IsValid();
            }


            if (GetStatusReturn2600_04_MainPortCharMisc(CurrentDevId, out var eeprom2600MainPortCharMisc)
                && eeprom2600MainPortCharMisc != null)
            {
                settings2600.StatusReturn2600_04_MainPortMiscChar = eeprom2600MainPortCharMisc;

                result = result && eeprom2600MainPortCharMisc.IsValid();
            }

            if (GetStatusReturn2600_05_PWMHeaterMaxLimits(CurrentDevId, out var eeprom2600PWMHeaterMaxLimits)
                && eeprom2600PWMHeaterMaxLimits != null)
            {
                settings2600.StatusReturn2600_05_PWMHeaterMaxLimits = eeprom2600PWMHeaterMaxLimits;

                result = result && eeprom2600PWMHeaterMaxLimits.IsValid();
            }

            if (GetStatusReturn2600_06_WatchDog_DAC_Cal(CurrentDevId, out var eeprom2600WatchDog_DAC_Cal)
                && eeprom2600WatchDog_DAC_Cal != null)
            {
                settings2600.StatusReturn2600_06_WatchDog_DAC_Cal = eeprom2600WatchDog_DAC_Cal;

                result = result && eeprom2600WatchDog_DAC_Cal.IsValid();
            }

            return result;
        }


        /// <summary>
        /// Save EEPROMSettings2600 to EEPROM for 2600.
        /// </summary>
        /// <param name="settings2600">Instance of the class returning settings.</param>
        /// <returns>Return true if read the class settings successfully.</returns>
        public bool SetEEPROMSettings2600(EEPROMSettings2600 settings2600)
        {
            if (settings2600 == null)
                return false;

            // Writes only the aux port and PWM heater sections, in that order. A null section or a
            // failed write stops the chain, so the heater limits are not written after an aux port
            // failure.
            bool result = settings2600.StatusReturn2600_03_AuxPortChar != null
                && SetParameter2600_03_AuxPortChar(CurrentDevId, settings2600.StatusReturn2600_03_AuxPortChar);

            result = result && settings2600.StatusReturn2600_05_PWMHeaterMaxLimits != null
                && SetParameter2600_05_PWMHeaterMaxLimits(CurrentDevId, settings2600.StatusReturn2600_05_PWMHeaterMaxLimits);

            return result;
        }

        /// <summary>
        /// Read EEPROM to class EEPROMSettings2700 for 2700.
        /// </summary>
        /// <param name="settings2700">Instance of the class returning settings.</param>
        /// <returns>Return true if read the class settings successfully.</returns>
        public bool GetEEPROMSettings2700(out EEPROMSettings2700 settings2700)
        {
            // Same rule as the 2600 reader: true only when the general section was read and valid
            // and every other section that was read is valid, while sections that fail to read are
            // skipped without changing the result. Six sections are read; the idle state is left
            // to Get2700IdleState.
            bool result = false;
            settings2700 = new EEPROMSettings2700();

            if (GetStatusReturn2700_01_GeneralDevice(CurrentDevId, out var eeprom2700GeneralDevice)
                && eeprom2700GeneralDevice != null)
            {
                settings2700.StatusReturn2700_01_GeneralDevice = eeprom2700GeneralDevice;

                result = eeprom2700GeneralDevice.IsValid();
            }


            if (GetStatusReturn2700_03_AuxPortChar(CurrentDevId, out var eeprom2700AuxPortChar)
                && eeprom2700AuxPortChar != null)
            {
                settings2700.StatusReturn2700_03_AuxPortChar = eeprom2700AuxPortChar;

                result = result && eeprom2700AuxPortChar.IsValid();
            }

            if (GetStatusReturn2700_06_DetectorAndLampLimits(CurrentDevId, out var eeprom2700DetectorAndLampLimits)
                && eeprom2700DetectorAndLampLimits != null)
            {
                settings2700.StatusReturn2700_06_DetectorAndLampLimits = eeprom2700DetectorAndLampLimits;

                result = result && eeprom2700DetectorAndLampLimits.IsValid();
            }

            if (GetStatusReturn2700_09_PressureSensorParameters(CurrentDevId, out var eeprom2700PressureSensorParameters)
                && eeprom2700PressureSensorParameters != null)
            {
                settings2700.StatusReturn2700_09_PressureSensorParameters = eeprom2700PressureSensorParameters;

                result = result && eeprom2700PressureSensorParameters.IsValid();
            }

            if (GetStatusReturn2700_10_WaterDetectParameters(CurrentDevId, out var eeprom2700WaterDetectParameters)
                && eeprom2700WaterDetectParameters != null)
            {
                settings2700.StatusReturn2700_10_WaterDetectParameters = eeprom2700WaterDetectParameters;

                result = result && eeprom2700WaterDetectParameters.IsValid();
            }

            if (GetStatusReturn2700_12_WaterDetectAlarmAction(CurrentDevId, out var eeprom2700WaterDetectAlarmAction)
                && eeprom2700WaterDetectAlarmAction != null)
            {
                settings2700.StatusReturn2700_12_WaterDetectAlarmAction = eeprom2700WaterDetectAlarmAction;

                result = result && eeprom2700WaterDetectAlarmAction.IsValid();
            }

            return result;
        }

        /// <summary>
        /// Save EEPROMSettings2700 to EEPROM for 2700.
        /// </summary>
        /// <param name="settings2700">Instance of the class returning settings.</param>
        /// <returns>Return true if read the class settings successfully.</returns>
        public bool SetEEPROMSettings2700(EEPROMSettings2700 settings2700)
        {

            if (settings2700 == null)
                return false;

            // Five sections are written in this order. The && chain stops at the first null
            // section or failed write, leaving the later sections unwritten.
            bool result = settings2700.StatusReturn2700_03_AuxPortChar != null
                && SetParameter2700_03_AuxPortChar(CurrentDevId, settings2700.StatusReturn2700_03_AuxPortChar);

            result = result && settings2700.StatusReturn2700_06_DetectorAndLampLimits != null
                && SetParameter2700_06_DetectorAndLampLimits(CurrentDevId, settings2700.StatusReturn2700_06_DetectorAndLampLimits);

            result = result && settings2700.StatusReturn2700_09_PressureSensorParameters != null
                && SetParameter2700_09_PressureSensorParameters(CurrentDevId, settings2700.StatusReturn2700_09_PressureSensorParameters);

            result = result && settings2700.StatusReturn2700_10_WaterDetectParameters != null
                && SetParameter2700_10_WaterDetectParameters(CurrentDevId, settings2700.StatusReturn2700_10_WaterDetectParameters);

            result = result && settings2700.StatusReturn2700_12_WaterDetectAlarmAction != null
                && SetParameter2700_12_WaterDetectAlarmAction(CurrentDevId, settings2700.StatusReturn2700_12_WaterDetectAlarmAction);

            return result;
        }

        /// <summary>
        /// <para>Get the information of EEPROM for the status "Output Channel Idle State" for 2600.
        /// It's OK if this function doesn't read correct data, that's only for reference.</para>
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="statusReturn2600_08_IdleState">Instance of status return EEPROM class for 2600.</param>
        /// <returns>Return true if read the class settings successfully.</returns>
        public bool Get2600IdleState(byte[] DevId, out StatusReturn2600_08_IdleState statusReturn2600_08_IdleState)
        {
            return GetStatusReturn2600_08_IdleState(DevId, out statusReturn2600_08_IdleState);
        }

        /// <summary>
        /// Set the information of EEPROM for the status "Output Channel Idle State" for 2600.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="statusReturn2600_08_IdleState">Instance of status return EEPROM class for 2600.</param>
        /// <returns>Return true if set the class settings successfully.</returns>
        public bool Set2600IdleState(byte[] DevId, StatusReturn2600_08_IdleState statusReturn2600_08_IdleState)
        {
            return SetParameter2600_08_IdleState(DevId, statusReturn2600_08_IdleState);
        }

        /// <summary>
        /// <para>Get the information of EEPROM for the status "Idle State" for 2700.
        /// It's OK if this function doesn't read correct data, that's only for reference.</para>
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="statusReturn2700_08_IdleState">Instance of status return EEPROM class for 2700.</param>
        /// <returns>Return true if read the class settings successfully.</returns>
        public bool Get2700IdleState(byte[] DevId, out StatusReturn2700_08_IdleState statusReturn2700_08_IdleState)
        {
            return GetStatusReturn2700_08_IdleState(DevId, out statusReturn2700_08_IdleState);
        }

        /// <summary>
        /// Set the information of EEPROM for the status "Idle State" for 2700.
        /// </summary>
        /// <param name="DevId">DevId.</param>
        /// <param name="statusReturn2700_08_IdleState">Instance of status return EEPROM class for 2700.</param>
        /// <returns>Return true if set the class settings successfully.</returns>
        public bool Set2700IdleState(byte[] DevId, StatusReturn2700_08_IdleState statusReturn2700_08_IdleState)
        {
            return SetParameter2700_08_IdleState(DevId, statusReturn2700_08_IdleState);
        }

        /// <summary>
        /// Flush valve for the current type: 4 on a 2600, 11 otherwise, detector types included.
        /// </summary>
        public int FLushAirValveIndex() => FLushAirValveIndex(CurrentInstrumentType);

        private static int FLushAirValveIndex(WelmeTia.Devices.Types.InstrumentTypeOf26002700 instrumentTypeOf26002700)
        {
            return instrumentTypeOf26002700 == Types.InstrumentTypeOf26002700.Instrument2600 ? FlushAirValveIndex2600 : FlushAirValveIndex2700;
        }

        public bool SetCarrierGas(int duration, int valveIndex)
        {
            // Dispatches by type. Detector and invalid types return false without sending.
            if (CurrentInstrumentType == Types.InstrumentTypeOf26002700.Instrument2600)
                return SetCarrierGas2600(duration, valveIndex);
            else if (CurrentInstrumentType == Types.InstrumentTypeOf26002700.Instrument2700)
                return SetCarrierGas2700(duration, valveIndex);
            return false;
        }

        public bool SetCarrierGas2600(int duration, int valveIndex = FlushAirValveIndex2600)
        {
            // Durations from 0 to 3000 are accepted here. 0 sends value 0 with duration 10, and a
            // positive duration sends value 1 for that duration. The builder's own limits still
            // apply, and a value past them yields a null frame.
            if (duration < 0 || duration > 3000) // Out of range
            {
                return false;
            }

            var sendingCommand = Activate2600Valve1to4Command(CurrentDevId, duration > 0,
                                duration > 0 ? duration : 10, valveIndex);
            return SendActivateCommand(sendingCommand, Types.InstrumentTypeOf26002700.Instrument2600);
        }

        public bool SetCarrierGas2700(int duration, int valveIndex = FlushAirValveIndex2700)
        {
            // Same mapping as the 2600 version: 500 sends value 1 for 500, and 0 sends value 0 for
            // 10. The 2700 builder also needs the duration within its minimum and maximum, or the
            // frame is null.
            if (duration < 0 || duration > 3000) // Out of range
            {
                return false;
            }

            var sendingCommand = Activate2700Valve1to11Command(CurrentDevId, duration > 0,
                                duration > 0 ? duration : 10, valveIndex);
            return SendActivateCommand(sendingCommand, Types.InstrumentTypeOf26002700.Instrument2700);
        }


        public bool ResetInstrument()
        {
            // Everything other than a 2600, including detector and invalid types, is reset through
            // the 2700 path.
            if (CurrentInstrumentType == Types.InstrumentTypeOf26002700.Instrument2600)
                return Reset2600();
            else
                return Reset2700();
        }

        public bool ResetInstrument(Types.InstrumentTypeOf26002700 instrumentType) => SendResetSyrelorInstrumentCommand(CurrentDevId, instrumentType);
        public bool Reset2600() => SendResetSyrelorInstrumentCommand(CurrentDevId, Types.InstrumentTypeOf26002700.Instrument2600);
        public bool Reset2700() => SendResetSyrelorInstrumentCommand(CurrentDevId, Types.InstrumentTypeOf26002700.Instrument2700);


        /// <summary>
        /// Check AD12 status for 2600.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <returns>Return true if check the status successfully.</returns>
        public bool CheckAD12StatusFor2600_20(byte[] DevId, out StatusReturn2600_20_AD12 ad12StatusReturn)
        {
            // Requests the low-resolution AD status with the default 2600 type, so no 200 ms wait
            // applies, and raises OnComm2600ReceivedAD12Scan with the parsed result. On a 2600,
            // the polling loop calls it after each AD24 line that carried data.
            ad12StatusReturn = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.ReturnCurrentLowResolutionADValue);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            // An accepted status reply always has a non-null body, so on this path the result
            // object is always built.
            if (ResBody != null)
                ad12StatusReturn = new StatusReturn2600_20_AD12(ResBody);

            OnComm2600ReceivedAD12Scan
                    ?.Invoke(this, new AD12ScanResultFor2600EventAge() { Result = ad12StatusReturn });
            return true;
        }


        /// <summary>
        /// Get instance of class StatusReturn2600_01_GeneralDevice.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2600_01_GeneralDevice">Instance of class StatusReturn2600_01_GeneralDevice.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2600_01_GeneralDevice(byte[] DevId, out StatusReturn2600_01_GeneralDevice statusReturn2600_01_GeneralDevice)
        {
            // Every 2600 getter follows this shape and uses the default 2600 type, whatever
            // CurrentInstrumentType is. True means the reply was accepted, and since acceptance
            // needs a body, the out object is then always built. AutoCheckAndSetInstrumentType
            // uses this one as its 2600 probe.
            statusReturn2600_01_GeneralDevice = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.GeneralDeviceCharacteristics);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            if (ResBody != null)
                statusReturn2600_01_GeneralDevice = new StatusReturn2600_01_GeneralDevice(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2600_02_MainPortChar.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2600_02_MainPortChar">Instance of class StatusReturn2600_02_MainPortChar.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2600_02_MainPortChar(byte[] DevId, out StatusReturn2600_02_MainPortChar statusReturn2600_02_MainPortChar)
        {
            // Main port characteristics section, the second one GetEEPROMSettings2600 reads.
            statusReturn2600_02_MainPortChar = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.MainPortCharacteristics);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            if (ResBody != null)
                statusReturn2600_02_MainPortChar = new StatusReturn2600_02_MainPortChar(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2600_03_AuxPortChar.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2600_03_AuxPortChar">Instance of class StatusReturn2600_03_AuxPortChar.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2600_03_AuxPortChar(byte[] DevId, out StatusReturn2600_03_AuxPortChar statusReturn2600_03_AuxPortChar)
        {
            // Aux port section; its matching writer is SetParameter2600_03_AuxPortChar.
            statusReturn2600_03_AuxPortChar = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.AuxPortCharacteristics);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            if (ResBody != null)
                statusReturn2600_03_AuxPortChar = new StatusReturn2600_03_AuxPortChar(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2600_04_MainPortCharMisc.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2600_04_MainPortCharMisc">Instance of class StatusReturn2600_04_MainPortCharMisc.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2600_04_MainPortCharMisc(byte[] DevId, out StatusReturn2600_04_MainPortCharMisc statusReturn2600_04_MainPortCharMisc)
        {
            // Main port misc section; SetEEPROMSettings2600 reads it through GetEEPROMSettings2600
            // but does not write it.
            statusReturn2600_04_MainPortCharMisc = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.MainPortMiscCharacteristics);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            if (ResBody != null)
                statusReturn2600_04_MainPortCharMisc = new StatusReturn2600_04_MainPortCharMisc(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2600_05_PWMHeaterMaxLimits.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2600_05_PWMHeaterMaxLimits">Instance of class StatusReturn2600_05_PWMHeaterMaxLimits.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2600_05_PWMHeaterMaxLimits(byte[] DevId, out StatusReturn2600_05_PWMHeaterMaxLimits statusReturn2600_05_PWMHeaterMaxLimits)
        {
            // The same section CheckInstrumentStatus requests to refresh the cached heater limits;
            // this getter returns it as an object instead.
            statusReturn2600_05_PWMHeaterMaxLimits = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.PWMHeaterMaxLimits);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            if (ResBody != null)
                statusReturn2600_05_PWMHeaterMaxLimits = new StatusReturn2600_05_PWMHeaterMaxLimits(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2600_06_WatchDog_DAC_Cal.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2600_06_WatchDog_DAC_Cal">Instance of class StatusReturn2600_06_WatchDog_DAC_Cal.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2600_06_WatchDog_DAC_Cal(byte[] DevId, out StatusReturn2600_06_WatchDog_DAC_Cal statusReturn2600_06_WatchDog_DAC_Cal)
        {
            // Watchdog and DAC calibration section, the last one GetEEPROMSettings2600 reads.
            statusReturn2600_06_WatchDog_DAC_Cal = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.WatchDogAndHWDACCalibration);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            if (ResBody != null)
                statusReturn2600_06_WatchDog_DAC_Cal = new StatusReturn2600_06_WatchDog_DAC_Cal(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2600_08_IdleState.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2600_08_IdleState">Instance of class StatusReturn2600_08_IdleState.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2600_08_IdleState(byte[] DevId, out StatusReturn2600_08_IdleState statusReturn2600_08_IdleState)
        {
            // Idle state section, reached through Get2600IdleState.
            statusReturn2600_08_IdleState = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2600.OutputChannelIdleState);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr)
                )
                return false;

            if (ResBody != null)
                statusReturn2600_08_IdleState = new StatusReturn2600_08_IdleState(ResBody);

            return true;
        }

        /// <summary>
        /// Check AD12 status for 2700.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <returns>Return true if check the status successfully.</returns>
        public bool CheckAD12StatusFor2700_20(byte[] DevId, out StatusReturn2700_20_AD12ReturnAllProcessValue ad12StatusReturn)
        {
            // 2700 counterpart of the AD12 check. It requests ReturnAllCurrentProcessValue with
            // the 2700 type, so the 200 ms wait and E51 acceptance apply, and raises
            // OnComm2700ReceivedAD12Scan.
            ad12StatusReturn = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.ReturnAllCurrentProcessValue);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                ad12StatusReturn = new StatusReturn2700_20_AD12ReturnAllProcessValue(ResBody);

            OnComm2700ReceivedAD12Scan
                    ?.Invoke(this, new AD12ScanResultFor2700EventAge() { Result = ad12StatusReturn });
            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2700_01_GeneralDevice.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2700_01_GeneralDevice">Instance of class StatusReturn2700_01_GeneralDevice.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2700_01_GeneralDevice(byte[] DevId, out StatusReturn2700_01_GeneralDevice statusReturn2700_01_GeneralDevice)
        {
            // The 2700 getters pass the 2700 type explicitly, so each waits 200 ms before reading
            // its reply. This one is also the 2700 probe in AutoCheckAndSetInstrumentType.
            statusReturn2700_01_GeneralDevice = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.GeneralDeviceCharacteristics);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                statusReturn2700_01_GeneralDevice = new StatusReturn2700_01_GeneralDevice(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2700_03_AuxPortChar.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2700_03_AuxPortChar">Instance of class StatusReturn2700_03_AuxPortChar.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2700_03_AuxPortChar(byte[] DevId, out StatusReturn2700_03_AuxPortChar statusReturn2700_03_AuxPortChar)
        {
            // Aux port section of the 2700, read second by GetEEPROMSettings2700 and written first
            // by SetEEPROMSettings2700.
            statusReturn2700_03_AuxPortChar = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.AuxPortCharacteristics);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                statusReturn2700_03_AuxPortChar = new StatusReturn2700_03_AuxPortChar(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2700_06_DetectorAndLampLimits.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2700_06_DetectorAndLampLimits">Instance of class StatusReturn2700_06_DetectorAndLampLimits.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2700_06_DetectorAndLampLimits(byte[] DevId, out StatusReturn2700_06_DetectorAndLampLimits statusReturn2700_06_DetectorAndLampLimits)
        {
            // Detector and lamp limits section, read third by GetEEPROMSettings2700.
            statusReturn2700_06_DetectorAndLampLimits = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.DetectorAndLampLimits);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                statusReturn2700_06_DetectorAndLampLimits = new StatusReturn2700_06_DetectorAndLampLimits(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2700_08_IdleState.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2700_08_IdleState">Instance of class StatusReturn2700_08_IdleState.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2700_08_IdleState(byte[] DevId, out StatusReturn2700_08_IdleState statusReturn2700_08_IdleState)
        {
            // Idle state section of the 2700, reached through Get2700IdleState rather than the
            // EEPROM settings reader.
            statusReturn2700_08_IdleState = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.IdleState);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                statusReturn2700_08_IdleState = new StatusReturn2700_08_IdleState(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2700_09_PressureSensorParameters.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2700_09_PressureSensorParameters">Instance of class StatusReturn2700_09_PressureSensorParameters.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2700_09_PressureSensorParameters(byte[] DevId, out StatusReturn2700_09_PressureSensorParameters statusReturn2700_09_PressureSensorParameters)
        {
            // Pressure sensor section, read fourth by GetEEPROMSettings2700.
            statusReturn2700_09_PressureSensorParameters = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.PressureSensorParameters);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                statusReturn2700_09_PressureSensorParameters = new StatusReturn2700_09_PressureSensorParameters(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2700_10_WaterDetectParameters.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2700_10_WaterDetectParameters">Instance of class StatusReturn2700_10_WaterDetectParameters.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2700_10_WaterDetectParameters(byte[] DevId, out StatusReturn2700_10_WaterDetectParameters statusReturn2700_10_WaterDetectParameters)
        {
            // Water detect parameters section, read fifth by GetEEPROMSettings2700.
            statusReturn2700_10_WaterDetectParameters = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.WaterDetectParameter);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                statusReturn2700_10_WaterDetectParameters = new StatusReturn2700_10_WaterDetectParameters(ResBody);

            return true;
        }

        /// <summary>
        /// Get instance of class StatusReturn2700_12_WaterDetectAlarmAction.
        /// </summary>
        /// <param name="DevId">Device ID.</param>
        /// <param name="statusReturn2700_12_WaterDetectAlarmAction">Instance of class StatusReturn2700_12_WaterDetectAlarmAction.</param>
        /// <returns>Return true if the reading is successful.</returns>
        public bool GetStatusReturn2700_12_WaterDetectAlarmAction(byte[] DevId, out StatusReturn2700_12_WaterDetectAlarmAction statusReturn2700_12_WaterDetectAlarmAction)
        {
            // Water detect alarm action section, the last one GetEEPROMSettings2700 reads.
            statusReturn2700_12_WaterDetectAlarmAction = null;
            string ParaNumberStr = WelmeTia.Devices.Types.ParameterNumberStr
(WelmeTia.Devices.
            Types.ParameterListFor2700.WaterDetectAlarmAction);

            if (!SendStatusReturnCommand(DevId, out var ResCommCodeAndName, out var response, out var ResBody, ParaNumberStr, Types.InstrumentTypeOf26002700.Instrument2700)
                )
                return false;

            if (ResBody != null)
                statusReturn2700_12_WaterDetectAlarmAction = new StatusReturn2700_12_WaterDetectAlarmAction(ResBody);

            return true;
        }
    }
}
