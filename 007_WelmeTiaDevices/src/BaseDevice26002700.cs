using System;
using System.Collections.Concurrent;
using System.Runtime.CompilerServices;
using WelmeTia.Devices.DataFrame;
using WelmeTia.IO.Ports;
using static WelmeTia.Devices.Types;

namespace WelmeTia.Devices
{
#nullable disable
    public abstract class BaseDevice26002700 : AbstractDevice
    {
        /// <summary>
        /// Private so that derived drivers must use the constructor that takes an instrument type.
        /// </summary>
        private BaseDevice26002700()
        {
        }

        /// <summary>
        /// Settable after construction, so a driver can switch between the 2600 and 2700 models.
        /// </summary>
        public InstrumentTypeOf26002700 CurrentInstrumentType { get; set; }
        /// <summary>
        /// Derived drivers must chain to this constructor, because the parameterless one is
        /// private.
        /// </summary>
        public BaseDevice26002700(InstrumentTypeOf26002700 instruType)
        {
            CurrentInstrumentType = instruType;
        }

        /// <summary>
        /// This Event is being raised to external application to handle the Instrument data.
        /// </summary>
        public EventHandler<ReceivedAD24DataEventArgs> OnReceivedAD24Data { get; set; }

        /// <summary>
        /// This Event is being raised to external application to handle the Instrument status data (battery voltage, FW version, etc.).
        /// </summary>
        public EventHandler<ReceivedStatusReturnEventArgs> OnReceivedStatus { get; set; }

        /// <summary>
        /// This Event is being raised to external application to handle the Instrument 2700 Board data (tc, vr, etc.).
        /// </summary>
        public EventHandler<Received2700BoardDataEventArgs> OnReceived2700BoardData { get; set; }

        /// <summary>
        /// This Event is being raised to external application to printout Starting Polling Message information;
        /// </summary>
        public EventHandler<PollingStatusEventAge> OnInstrumentStartingPolling { get; set; }

        /// <summary>
        /// This Event is being raised to external application to printout Started Polling Message information;
        /// </summary>
        public EventHandler<PollingStatusEventAge> OnInstrumentStartedPolling { get; set; }

        /// <summary>
        /// This Event is being raised to external application to printout Polling Message information;
        /// </summary>
        public EventHandler<PollingStatusEventAge> OnInstrumentIsPolling { get; set; }

        /// <summary>
        /// This Event is being raised to external application to printout Stopped Polling Message information;
        /// </summary>
        public EventHandler<PollingStatusEventAge> OnInstrumentStoppedPolling { get; set; }

        /// <summary>
        /// This Event is being raised to external application to handle COM1 or COM2 Port error;
        /// </summary>
        public EventHandler<SerialPort.COMPortGeneralErrorEventArgs> OnCOMPortGeneralError { get; set; }

        /// <summary>
        /// This Event is being raised to external application to handle the AD12 scan result from 2600;
        /// </summary>
        public EventHandler<AD12ScanResultFor2600EventAge> OnComm2600ReceivedAD12Scan { get; set; }

        /// <summary>
        /// This Event is being raised to external application to handle the AD12 scan result from 2700.
        /// </summary>
        public EventHandler<AD12ScanResultFor2700EventAge> OnComm2700ReceivedAD12Scan { get; set; }

        /// <summary>
        /// This Event is being raised to external application to handle the status returned by the Instrument.
        /// </summary>
        public EventHandler<ReceivedStatusReturnEventArgs> OnReceivedStatusReturn { get; set; }

        /// <summary>
        /// Raises the information event for external applications.
        /// </summary>
        /// <param name="info"></param>
        /// <param name="commType"></param>
        /// <param name="isErrorMessage"></param>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseInfoEvent(string info, CommandTypeOf26002700 commType, bool isErrorMessage = false)
        {
            // A null message raises nothing, neither the information event nor the error event.
            if (info != null)
            {
                // The information event fires before the error event, so subscribers to both see
                // the message there first.
                OnInformationEvent?.Invoke(this, new InformationEventArgs { Info = info, CommType = commType, IsErrorMessage = isErrorMessage });
                // Also raise error event if message is an error message
                if (isErrorMessage) RaiseErrorEvent(info, commType);
            }
        }

        /// <summary>
        /// Raises the error event for external applications.
        /// </summary>
        /// <param name="info"></param>
        /// <param name="commType"></param>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseErrorEvent(string info, CommandTypeOf26002700 commType)
        {
            if (info != null)
            {
                // Subscribers are notified before the exception is handed to the debug tools. If
                // that handling throws, they have still received the error.
                OnError?.Invoke(this, new ErrorInformationEventArgs { ErrorInfo = info, CommType = commType });

                // The command type is appended on a new line so the logged text shows which
                // command failed.
                Utilities.DebugTools.HandleException(new Utilities.InstrumentErrorInforException(info + "\nCommand Type:" + commType.ToString()));
            }

        }

        /// <summary>
        /// The Event Model for sending data to external applications for using.
        /// </summary>
        /// <param name="data"></param>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseReceived26002700DataEvent(byte[] rawData, double[] data, int readingLineCounter, bool isTheFirstReading)
        {
            // Both arrays must be non-null and non-empty, otherwise nothing is raised. A reading
            // with raw bytes but no converted values is dropped silently.
            if (rawData != null && rawData.Length != 0 && data != null && data.Length != 0)
                OnReceivedAD24Data?.Invoke(this, new ReceivedAD24DataEventArgs { RawData = rawData, Data = data, ReadingLineCounter = readingLineCounter, IsTheFirstReading = isTheFirstReading });
        }
        /// <summary>
        /// Unlike the other data events, this one raises without any check, so a null frame reaches
        /// subscribers as is.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseReceived2700BoardDataEvent(double dataPoint, bool isTheFirstReading, ReadFrameOf2700Board dataFrame, bool isBoardReading, bool isInstrumentPolling)
        {
            OnReceived2700BoardData?.Invoke(this, new Received2700BoardDataEventArgs { DataPoint = dataPoint, IsTheFirstReading = isTheFirstReading, DataFrame = dataFrame, IsBoardReading = isBoardReading, IsInstrumentPolling = isInstrumentPolling });
        }

        /// <summary>
        /// The Event Model for sending data to external applications for using.
        /// </summary>
        /// <param name="dataBody"></param>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseStatusReturnEvent(byte[] dataBody, byte[] response, int parameterNumber, bool flagOfFirstReadings, InstrumentTypeOf26002700 instrumentType)
        {
            // Only the data body is checked. A null or empty response is still passed through when
            // the body has data.
            if (dataBody != null && dataBody.Length != 0)
            {
                var args = new ReceivedStatusReturnEventArgs { DataBody = dataBody, Response = response, ParameterNumber = parameterNumber, FlagOfFirstReading = flagOfFirstReadings, InstrumentType = instrumentType };
                OnReceivedStatus?.Invoke(this, args);
                OnReceivedStatusReturn?.Invoke(this, args);
            }

        }

        /// <summary>
        /// The Event mode for notifying external applications.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseInstrumentStartingPollingEvent()
        {
            // Only the started event can ask for a new raw file; starting, polling and stopped
            // always send false.
            OnInstrumentStartingPolling?.Invoke(this, new PollingStatusEventAge { ToCreateNewRawFile = false });
        }

        /// <summary>
        /// The Event mode for notifying external applications.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseInstrumentStartedPollingEvent(bool needToCreateNewRawFile)
        {
            // The caller decides whether subscribers should open a new raw file when polling
            // begins.
            OnInstrumentStartedPolling?.Invoke(this, new PollingStatusEventAge { ToCreateNewRawFile = needToCreateNewRawFile });
        }

        /// <summary>
        /// The Event mode for notifying external applications.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseInstrumentIsPollingEvent()
        {
            OnInstrumentIsPolling?.Invoke(this, new PollingStatusEventAge { ToCreateNewRawFile = false });
        }

        /// <summary>
        /// The Event mode for notifying external applications.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseInstrumentStoppedPollingEvent()
        {
            OnInstrumentStoppedPolling?.Invoke(this, new PollingStatusEventAge { ToCreateNewRawFile = false });
        }

        /// <summary>
        /// The Event mode for notifying external applications.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void RaiseComm26002700COMPortGeneralErrorEvent(object sender, SerialPort.COMPortGeneralErrorEventArgs info)
        {
            // The sender is forwarded as given instead of this device, so subscribers see the port
            // or object that reported the error.
            OnCOMPortGeneralError?.Invoke(sender, info);
        }
    }
}
