/*
 * Wraps one System.IO.Ports.SerialPort behind open, close, write and several read methods, and
 * reports transferred blocks, timeouts and most errors through events instead of throwing them to
 * the caller. OpenCOMPort must run first. It closes any previous port and builds a new one, and
 * every later read or write checks that _port exists, with most also checking that it is open.
 * Each sent or received block is passed to OnCOMPortCommunicating as a separate copy. Static
 * methods query WMI's Win32_SerialPort class to fill three shared lists that are index-aligned by
 * port name.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO.Ports;
using System.Management;
using System.Text;
using WelmeTia.Utilities;

namespace WelmeTia.IO.Ports
{
    public class SerialPort : IDisposable
    {
        /// <summary>
        /// These static lists are shared by all instances and rebuilt together by
        /// SearchAllCOMPortNamesAndVidPid, so entry n in each list describes the same port.
        /// </summary>
        public static readonly List<String> CurrentCOMPortNameList = new();
        public static readonly List<String> CurrentFullCOMPortNameList = new();
        public static readonly List<VID_PID> CurrentCOMPortsVidPidList = new();
        /// <summary>
        /// 蓝牙OBD和有线OBD通讯口超时参数
        /// </summary>
        public const int COMPortReadTimeout = 200;
        public const int COMPortWriteTimeout = 200;
        public const int COMPortAnswerDelay = 100;

        /// <summary>
        /// In bytes; it is set in the initializer in OpenCOMPort because SerialPort rejects changes
        /// to ReadBufferSize once the port is open.
        /// </summary>
        public const int COMPortReadBufferSize = 20480;//可以防止读取线圈式数据时报buffer超出范围错误，20190218

        public class COMPortGeneralErrorEventArgs : EventArgs
        {
            public string   Info            ;
            public DateTime TimeStamp       ;
        }

        public class COMPortCommunicationEventArgs : EventArgs
        {
            public CommunicationDirection  direction;
            public Byte[]                   body;
        }

        /// <summary>
        /// SimpleNoCase is the comparison used below to match WMI DeviceID and Name values against
        /// port names, ignoring case.
        /// </summary>
        public const StringComparison SimpleNoCase = StringComparison.OrdinalIgnoreCase;
        public const StringComparison SimpleCase = StringComparison.Ordinal;
        public const StringComparison NoCase = StringComparison.CurrentCultureIgnoreCase;

        #region events
        /// <summary>
        /// Forwards the underlying DataReceived notification with empty arguments, so handlers must
        /// fetch the bytes themselves through one of the read methods; System.IO.Ports raises it on
        /// a secondary thread.
        /// </summary>
        public event EventHandler<EventArgs>? OnCOMPortDataReceived;
        public event EventHandler<EventArgs>? OnCOMPortReadingTimeOut;
        public event EventHandler<COMPortCommunicationEventArgs>? OnCOMPortCommunicating;
        public event EventHandler<COMPortGeneralErrorEventArgs>? OnCOMPortGeneralError;
        public event EventHandler<COMPortGeneralErrorEventArgs>? OnCOMPortInvalidOperationError;
        public event EventHandler<COMPortGeneralErrorEventArgs>? OnCOMPortIOError;
        #endregion

        protected System.IO.Ports.SerialPort? _port = null;
        /// <summary>
        /// Milliseconds, set by OpenCOMPort; when above zero, ReadData(int, int) sleeps this long
        /// first and then polls in 25 ms steps instead of 1 ms.
        /// </summary>
        private int _extraReadDelayTime = 0;

        public enum CommunicationDirection { IN = 0, OUT = 1 }

        private void Port_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            OnCOMPortDataReceived?.Invoke(this, new EventArgs());
        }

        public System.IO.Ports.SerialPort? Port => _port;

        public string PortName => _port != null ? _port.PortName : "";

        /// <summary>
        /// -1 means no port object exists, which keeps it distinct from an open port with 0 bytes
        /// waiting.
        /// </summary>
        public int BytesToRead
        {
            get
            {
                if (_port != null)
                {
                    return (_port.BytesToRead);
                }
                return -1;
            }
        }

        // (20191017)修改端口打开方式,port成员变量采用逆向赋值，并add DataReceived关键操作
        public System.IO.Ports.SerialPort? OpenCOMPort(string COMPortName, int ExtraReadDelay = 0, int bRate = 38400,
                                       Parity cParity = Parity.None,
                                        StopBits cStopBits = StopBits.One,
                                        Handshake cHandshake = Handshake.None,
                                        int cDataBits = 8, int dDataReceivedThreshold = 10)
        {
            // Reopening always replaces the port object, so settings and the DataReceived
            // subscription never carry over from an earlier port.
            if (_port != null)
            {
                CloseCOMPort();
            }
            _port = new()
            {
                PortName = COMPortName,
                ReadTimeout = COMPortReadTimeout,
                WriteTimeout = COMPortWriteTimeout,
                ReadBufferSize = COMPortReadBufferSize,
                DataBits = cDataBits,
                BaudRate = bRate,
                Parity = cParity,
                StopBits = cStopBits,
                Handshake = cHandshake,
                RtsEnable = true
            };
            _extraReadDelayTime = ExtraReadDelay;
            // open COM port
            try
            {
                // If Open or a later step fails, the catch calls CloseCOMPort, which clears _port,
                // so the method returns null; callers can test the result for failure.
                _port.Open();
                try
                {
                    // DataReceived fires once at least this many bytes are buffered; the default
                    // here is 10.
                    _port.ReceivedBytesThreshold = dDataReceivedThreshold;
                }
                catch (NotImplementedException)
                {
                    // Mono has no setter for it; 1 is the default.
                }
                // The handler is attached only after a successful Open, and each port object is
                // new, so it is subscribed once.
                _port.DataReceived += Port_DataReceived;
            }
            catch (Exception ex)
            {
                // Error Opening COM Port
                DebugTools.HandleException(ex);
                // Close tha COM port if it is opened
                CloseCOMPort();
            }
            return _port;
        }

        // never return null, error message if there's any
        public string CloseCOMPort()
        {
            // The finally clears _port even when Close throws, so afterwards the instance never
            // holds a port; the caller gets the exception text, or "" when the close succeeded or
            // there was nothing to close.
            if (_port != null)
            {
                try
                {
                    // (20191017)直接关闭，不再一个一个的取消eventhandler
                    _port.Close();
                }
                // 20191031 打开补偿器时出现关闭串口时端口无法打开的问题，重载关闭接口
                catch (Exception e)
                {
                    return e.Message;
                }
                finally
                {
                    _port = null;
                }
            }
            return "";
        }

        public void DiscardInBuffer()
        {
            if (_port != null)
            {
                try
                {
                    // IsOpen is checked because DiscardInBuffer on a closed port throws
                    // InvalidOperationException, and only IOException is caught here.
                    if (_port != null && _port.IsOpen)
                        _port.DiscardInBuffer();
                }
                catch (System.IO.IOException e)
                {
                    DebugTools.HandleException(e);
                }
            }
        }

        public bool IsConnected()
        {
            return _port != null && _port.IsOpen;
        }

        /// <summary>
        /// Returns false without raising any event when data is null or the port is missing or
        /// closed; a write that exceeds WriteTimeout (200 ms) throws TimeoutException, which the
        /// general catch turns into false.
        /// </summary>
        public bool SendData(Byte[]? data)
        {
            Boolean retVal = false;
            if (data != null && _port != null && IsConnected())
            {
                try
                {
                    _port.Write(data, 0, data.Length);
                    retVal = true;
                    if (data != null)//20180619 suppress null value warning
                    {
                        OnCOMPortCommunicating?.Invoke(this, new COMPortCommunicationEventArgs()
                        {
                            direction = CommunicationDirection.OUT,
                            body = (Byte[])data.Clone()
                        });
                    }
                }
                // Send data failed
                catch (Exception e)
                {
                    DebugTools.HandleException(e);
                    retVal = false;
                }
            }
            return retVal;
        }

        public bool WriteText(string data)
        {
            Boolean retVal = false;
            if (!string.IsNullOrWhiteSpace(data) && IsConnected())
            {
                try
                {
                    // Encoding.ASCII replaces any character outside 7-bit ASCII with '?', so
                    // non-ASCII text is sent as question marks.
                    byte[] dataAsciiBytes = Encoding.Convert(Encoding.Default, Encoding.ASCII, Encoding.Default.GetBytes(data));
                    retVal = SendData(dataAsciiBytes);
                }
                catch (InvalidOperationException e)
                {
                    DebugTools.HandleException(e);
                    retVal = false;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Takes only what is already buffered and never waits for more; it returns null when
        /// nothing is waiting, and it reports failures through events instead of throwing.
        /// </summary>
        protected Byte[]? ReadDataInternal()
        {
            Byte[]? retVal = null;
            try
            {
                if (_port != null)
                {
                    int BytesReceived = _port.BytesToRead;

                    if (BytesReceived > 0)
                    {
                        retVal = new byte[BytesReceived];
                        _port.Read(retVal, 0, BytesReceived);
                        if (retVal != null)//suppress null value warnings
                        {
                            OnCOMPortCommunicating?.Invoke(this, new COMPortCommunicationEventArgs()
                            {
                                direction = CommunicationDirection.IN,
                                body = (Byte[])retVal.Clone()
                            });
                        }
                    }
                }
            }
            catch (TimeoutException)
            {
                OnCOMPortReadingTimeOut?.Invoke(this, new EventArgs());
            }
            catch (Exception e)
            {
                OnCOMPortGeneralError?.Invoke(this, new COMPortGeneralErrorEventArgs()
                {
                    Info = e.Message,
                    TimeStamp = DateTime.Now
                });
            }
            return retVal;
        }

        /// <summary>
        /// Reads one byte at a time until the last bytes received equal dataEndFlag or
        /// timeOutMilliSeconds of wall time have passed; only TimeoutException is caught, so other
        /// port exceptions reach the caller after the finally runs.
        /// </summary>
        public Byte[]? ReadData(Byte[]? dataEndFlag, int timeOutMilliSeconds = 300)
        {
            Byte[]? retVal = null;
            if (_port != null && IsConnected())
            {
                Queue<Byte> dataQueue = new();
                // Each ReadByte can block for the whole budget. The new timeout is not restored,
                // so later reads keep it.
                _port.ReadTimeout = timeOutMilliSeconds;
                try
                {
                    DateTime startTime = DateTime.Now;
                    Int32 data = 0;
                    while ((DateTime.Now - startTime).TotalMilliseconds < timeOutMilliSeconds)
                    {
                        data = _port.ReadByte();
                        if (data == -1)
                        {
                            break;//END OF STREAM
                        }
                        Byte dataValue = Convert.ToByte(data);
                        dataQueue.Enqueue(dataValue);
                        if (dataEndFlag != null && dataEndFlag.Length > 0)
                        {
                            // Matching starts only when the queue is longer than the flag.
                            // Example: flag {0x0D,0x0A} and queue {0x41,0x0D,0x0A} give i=2, which
                            // compares retVal[1] with 0x0D, then i=1, which compares retVal[2]
                            // with 0x0A; both match, so reading stops. A reply made up of only the
                            // flag bytes is never matched.
                            if (dataQueue.Count > dataEndFlag.Length)
                            {
                                Boolean needContinue = false;
                                // The snapshot is kept even when the flag does not match, so if
                                // time runs out the caller gets the partial data from the last
                                // check. Without a flag, the finally supplies the data instead.
                                retVal = dataQueue.ToArray();
                                int i = dataEndFlag.Length;
                                for (; i > 0; i--)
                                {
                                    int j = dataEndFlag.Length - i;
                                    if (retVal[retVal.Length - i] != dataEndFlag[j])
                                    {
                                        needContinue = true;
                                        break;
                                    }
                                }
                                if (!needContinue)
                                    break;
                            }
                        }
                    }
                }
                catch (TimeoutException)
                {
                    OnCOMPortReadingTimeOut?.Invoke(this, new EventArgs());
                }
                finally
                {
                    // With no end flag, everything read before the deadline or timeout is
                    // returned; if no byte arrived, the result stays null.
                    if ((dataEndFlag == null || dataEndFlag.Length == 0) && dataQueue.Count > 0)
                        retVal = dataQueue.ToArray();
                }
            }
            if (retVal != null)//suppress null value warnings
            {
                OnCOMPortCommunicating?.Invoke(this, new COMPortCommunicationEventArgs()
                {
                    direction = CommunicationDirection.IN,
                    body = (Byte[])retVal.Clone()
                });
            }
            return retVal;
        }

        /// <summary>
        /// Waits until at least expectedBytesToRead bytes are buffered or
        /// maxWaitingTimeMilliSeconds runs out, and then returns everything buffered through
        /// ReadDataInternal. A wait of 0 skips polling and reads at once, after the 1 ms pause.
        /// </summary>
        public Byte[]? ReadData(int maxWaitingTimeMilliSeconds = 0, int expectedBytesToRead = 0)
        {
            Byte[]? retVal = null;
            DateTime startTime = DateTime.Now;
            // The deadline is fixed before the extra delay below, so that delay uses up part of
            // the waiting budget.
            DateTime maxEndTime = startTime.AddMilliseconds(maxWaitingTimeMilliSeconds);
            Boolean needToExtraDelay = false;
            if (_extraReadDelayTime > 0)
            {
                ThreadingTools.TakeADelay(_extraReadDelayTime);
                needToExtraDelay = true;
            }
            try
            {
                if (_port != null && maxWaitingTimeMilliSeconds > 0)
                {
                    if (expectedBytesToRead > 0)
                    {
                        expectedBytesToRead--;//the total byte count to read is the expected count -1(the end char is not included)
                    }
                    while (DateTime.Now.CompareTo(maxEndTime) < 0)
                    {
                        // Example: expectedBytesToRead 5 is reduced to 4, so the loop ends once 5
                        // or more bytes are waiting; with 0 it ends as soon as any byte arrives.
                        if (_port.BytesToRead > expectedBytesToRead)
                        {
                            break;
                        }

                        if (needToExtraDelay)
                        {
                            ThreadingTools.TakeADelay(25);
                        }
                        else
                        {
                            ThreadingTools.TakeADelay(1);
                        }
                    }
                }
                // This short pause runs even when the polling loop was skipped or ended early.
                ThreadingTools.TakeADelay(1);
                retVal = ReadDataInternal();
            }
            catch (TimeoutException)
            {
                OnCOMPortReadingTimeOut?.Invoke(this, new EventArgs());
            }
            catch (Exception e)
            {
                OnCOMPortGeneralError?.Invoke(this, new COMPortGeneralErrorEventArgs()
                {
                    Info = e.Message,
                    TimeStamp = DateTime.Now
                });
            }
            return retVal;
        }

        /// <summary>
        /// Unlike DiscardInBuffer, this does not check IsOpen but catches every exception, so
        /// calling it on a closed port is only logged.
        /// </summary>
        public void CleanBuffer()
        {
            try
            {
                _port?.DiscardInBuffer();
            }
            catch (Exception e)
            {
                DebugTools.HandleException(e);
            }
        }

        /// <summary>
        /// A timeOut of zero or less sets ReadTimeout to -1 (infinite), so ReadLine blocks until
        /// the port's NewLine arrives. That timeout also stays set for later reads.
        /// </summary>
        public string? ReadLine(int timeOut = -1)
        {
            string? retVal = null;

            if (_port != null && IsConnected())
            {
                _port.ReadTimeout = timeOut > 0 ? timeOut : -1;
                try
                {
                    retVal = _port.ReadLine();

                    // Raise event
                    if (!string.IsNullOrEmpty(retVal))
                    {
                        // The event bytes are re-encoded with Encoding.Default, not the port's own
                        // Encoding, and the line terminator that ReadLine removed is not included.
                        OnCOMPortCommunicating?.Invoke(this, new COMPortCommunicationEventArgs()
                        {
                            direction = CommunicationDirection.IN,
                            body = Encoding.Default.GetBytes(retVal)
                        });
                    }
                }
                catch (InvalidOperationException ex1)
                {
                    OnCOMPortInvalidOperationError?.Invoke(this, new COMPortGeneralErrorEventArgs()
                    {
                        Info = ex1.Message,
                        TimeStamp = DateTime.Now
                    });
                    retVal = null;
                }
                catch (System.IO.IOException ex2)
                {
                    OnCOMPortIOError?.Invoke(this, new COMPortGeneralErrorEventArgs()
                    {
                        Info = ex2.Message,
                        TimeStamp = DateTime.Now
                    });
                    retVal = null;
                }
                catch (TimeoutException)
                {
                    OnCOMPortReadingTimeOut?.Invoke(this, new EventArgs());
                    retVal = null;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Returns null for timeouts, errors, and lines that are empty or only whitespace.
        /// </summary>
        public Byte[]? ReadLineToBytes(int timeOut = -1)
        {
            string? result = ReadLine(timeOut);
            if (result != null)
            {
                if (!string.IsNullOrWhiteSpace(result))
                {
                    return (Encoding.Default.GetBytes(result));
                }
            }
            return null;
        }

        private static void ClearAllLists()
        {
            CurrentCOMPortNameList.Clear();
            CurrentFullCOMPortNameList.Clear();
            CurrentCOMPortsVidPidList.Clear();
        }
        /// <summary>
        /// Every name from GetPortNames gets an entry in all three lists, even when WMI has no
        /// matching object; such ports get their bare name and an empty VID and PID.
        /// </summary>
        public static void SearchAllCOMPortNamesAndVidPid()
        {
            string[] portNames = System.IO.Ports.SerialPort.GetPortNames();
            // The using declaration keeps the searcher alive until the method returns, so
            // wmiObjects can still be enumerated once for each port name.
            using var searcher = new ManagementObjectSearcher("root\\cimv2", "SELECT * FROM Win32_SerialPort");
            ManagementObjectCollection wmiObjects = searcher.Get();
            ClearAllLists();
            foreach (string portName in portNames)
            {
                string? name = COMPortFullNameAndPidVidByID(wmiObjects, portName, out string vid, out string pid);
                CurrentCOMPortNameList.Add(portName);
                if (!string.IsNullOrWhiteSpace(name))
                {
                    CurrentFullCOMPortNameList.Add(portName + ": " + name);
                }
                else
                {
                    CurrentFullCOMPortNameList.Add(portName);
                }
                CurrentCOMPortsVidPidList.Add(new VID_PID() { VID = vid, PID = pid });
            }
        }

        /// <summary>
        /// Scans the WMI objects in order and stops at the first one whose DeviceID equals portID,
        /// ignoring case. It returns that object's Name, or null with empty vid and pid when
        /// nothing matches.
        /// </summary>
        public static string? COMPortFullNameAndPidVidByID(ManagementObjectCollection wmiObjects, string portID, out string vid, out string pid)
        {
            string? result = null;
            vid = string.Empty;
            pid = string.Empty;
            foreach (ManagementBaseObject? item in wmiObjects)
            {
                if (item != null)
                {
                    var deviceID = item["DeviceID"];
                    var deviceIDStr = deviceID.ToString();
                    if (deviceIDStr != null && deviceIDStr.Equals(portID, SimpleNoCase))
                    {
                        result = item["Name"].ToString();

                        string? deviceOnlyID = (string?)item["PNPDeviceID"].ToString();
                        if (deviceOnlyID != null && deviceOnlyID.Length > 0)
                        {
                            int vidTag = deviceOnlyID.IndexOf("VID_");
                            int pidTag = deviceOnlyID.IndexOf("PID_");
                            // Example: for "USB\VID_ABCD&PID_1234\5", vidTag is 4 and pidTag is
                            // 13, so the length must exceed 20. vid is then Substring(8,4), which
                            // gives "ABCD", and pid is Substring(17,4), which gives "1234".
                            // Checking only the later tag is enough because the earlier tag's four
                            // characters lie before it.
                            if (pidTag > -1 && vidTag > -1 && deviceOnlyID.Length > (vidTag > pidTag ? vidTag + 7 : pidTag + 7))
                            {
                                vid = deviceOnlyID.Substring(vidTag + 4, 4);
                                pid = deviceOnlyID.Substring(pidTag + 4, 4);
                            }
                        }
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Does the reverse lookup, from the WMI Name to the DeviceID. The whole Name must match,
        /// ignoring case, and an empty string means no port matched.
        /// </summary>
        public static string COMPortID(string portName)
        {
            string comPortName = string.Empty;
            using var searcher = new ManagementObjectSearcher("root\\cimv2", "SELECT * FROM Win32_SerialPort");
            foreach (ManagementBaseObject? item in searcher.Get())
            {
                var name = item["Name"];
                var nameStr = name.ToString();
                if (nameStr != null && nameStr.Equals(portName, SimpleNoCase))
                {
                    comPortName = item["DeviceID"].ToString();
                    break;
                }
            }
            return comPortName;
        }

        #region IDisposable Support
        bool disposedValue = false; // 要检测冗余调用

        /// <summary>
        /// Only the disposing path closes the port. disposedValue makes repeated Dispose calls do
        /// nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    CloseCOMPort();
                }

                disposedValue = true;
            }
        }
        public void Dispose()
        {
            Dispose(true);
            // Tells the runtime it need not run a finalizer for this object, since the port is
            // already released.
            GC.SuppressFinalize(this);
        }
        #endregion



    }
}
