/*
 * Wraps two serial ports on top of ModbusBase, one for the Modbus slave side and one for the
 * client side, for RTU and ASCII traffic. The constructor subscribes six handlers on each port.
 * Each handler re-raises the matching public event with the original sender and arguments, so
 * subscribers see the port itself as sender rather than this object. Dispose detaches all twelve
 * handlers before disposing both ports, and a flag makes any later Dispose call do nothing. No
 * data is read or parsed here; the events only relay notifications.
 */
using WelmeTia.IO.Ports;

namespace WelmeTia.Modbus
{
    /// <summary>
    /// modbus通訊基體類別
    /// 繼承 ModbusBase
    /// 新增 ModbusViaSerialPort 的 Slave 與 Client 兩組 SerialPort以供 RTU與 ASCII 之通訊使用
    /// </summary>
    public class ModbusViaSerialPort : ModbusBase, IDisposable
    {
        /// <summary>
        /// Set once the first Dispose pass finishes; later calls skip all cleanup, so handlers are
        /// not removed twice and the ports are not disposed again.
        /// </summary>
        private bool disposedValue;

        /// <summary>
        /// slave COM port的參數與緩衝資料，用於modbus slave之資料串接
        /// </summary>
        protected SerialPort SlavePort { get; } = new SerialPort();//slave COM port

        /// <summary>
        /// client COM port的參數與緩衝資料，用於modbus client之資料串接
        /// </summary>
        protected SerialPort ClientPort { get; } = new SerialPort();//client COM port

        /// <summary>
        /// Both ports already exist when this body runs, because property initializers run before
        /// the constructor body. Wiring them here lets the public events fire as soon as either
        /// port raises anything.
        /// </summary>
        public ModbusViaSerialPort() : base()
        {
            // Slave-side wiring: each port event is forwarded by a handler in the SlavePort region
            // to the OnSlave event of the same kind.
            SlavePort.OnCOMPortDataReceived += SlavePort_OnCOMPortDataReceived;
            SlavePort.OnCOMPortReadingTimeOut += SlavePort_OnCOMPortReadingTimeOut;
            SlavePort.OnCOMPortCommunicating += SlavePort_OnCOMPortCommunicating;
            SlavePort.OnCOMPortGeneralError += SlavePort_OnCOMPortGeneralError;
            SlavePort.OnCOMPortInvalidOperationError += SlavePort_OnCOMPortInvalidOperationError;
            SlavePort.OnCOMPortIOError += SlavePort_OnCOMPortIOError;

            // Client-side wiring mirrors the slave side, with one handler per port event
            // forwarding to the OnClient events.
            ClientPort.OnCOMPortDataReceived += ClientPort_OnCOMPortDataReceived;
            ClientPort.OnCOMPortReadingTimeOut += ClientPort_OnCOMPortReadingTimeOut;
            ClientPort.OnCOMPortCommunicating += ClientPort_OnCOMPortCommunicating;
            ClientPort.OnCOMPortGeneralError += ClientPort_OnCOMPortGeneralError;
            ClientPort.OnCOMPortInvalidOperationError += ClientPort_OnCOMPortInvalidOperationError;
            ClientPort.OnCOMPortIOError += ClientPort_OnCOMPortIOError;
        }

        #region 只有 managed resource 的情況
        /// <summary>
        /// Standard dispose pattern: handlers are released and the ports disposed only when
        /// disposing is true; with false, only the flag is set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Handlers are detached before the ports are disposed, so any event a port
                    // raises while being disposed no longer reaches the public events.
                    SlavePort.OnCOMPortDataReceived -= SlavePort_OnCOMPortDataReceived;
                    SlavePort.OnCOMPortReadingTimeOut -= SlavePort_OnCOMPortReadingTimeOut;
                    SlavePort.OnCOMPortCommunicating -= SlavePort_OnCOMPortCommunicating;
                    SlavePort.OnCOMPortGeneralError -= SlavePort_OnCOMPortGeneralError;
                    SlavePort.OnCOMPortInvalidOperationError -= SlavePort_OnCOMPortInvalidOperationError;
                    SlavePort.OnCOMPortIOError -= SlavePort_OnCOMPortIOError;

                    ClientPort.OnCOMPortDataReceived -= ClientPort_OnCOMPortDataReceived;
                    ClientPort.OnCOMPortReadingTimeOut -= ClientPort_OnCOMPortReadingTimeOut;
                    ClientPort.OnCOMPortCommunicating -= ClientPort_OnCOMPortCommunicating;
                    ClientPort.OnCOMPortGeneralError -= ClientPort_OnCOMPortGeneralError;
                    ClientPort.OnCOMPortInvalidOperationError -= ClientPort_OnCOMPortInvalidOperationError;
                    ClientPort.OnCOMPortIOError -= ClientPort_OnCOMPortIOError;

                    // Both ports are created by this object's property initializers and are
                    // visible only to derived classes, so this object disposes them rather than
                    // leaving it to callers.
                    SlavePort.Dispose();
                    ClientPort.Dispose();
                }

                // Set even when disposing is false, so a second call in either mode does no work.
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            // 請勿變更此程式碼。請將清除程式碼放入 'Dispose(bool disposing)' 方法
            Dispose(disposing: true);
            // Tells the runtime that no finalizer work remains for this object.
            GC.SuppressFinalize(this);
        }
        #endregion
        /// <summary>
        /// Slave port收到Data執行的事件
        /// </summary>
        public event EventHandler<EventArgs>? OnSlaveCOMPortDataReceived;

        /// <summary>
        /// Slave port讀取超過設定時間執行的事件
        /// </summary>
        public event EventHandler<EventArgs>? OnSlaveCOMPortReadingTimeOut;

        /// <summary>
        /// Slave port 交談事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortCommunicationEventArgs>? OnSlaveCOMPortCommunicating;

        /// <summary>
        /// Slave port 一般錯誤事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortGeneralErrorEventArgs>? OnSlaveCOMPortGeneralError;

        /// <summary>
        /// Slave port 作業錯誤事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortGeneralErrorEventArgs>? OnSlaveCOMPortInvalidOperationError;

        /// <summary>
        /// Slave port 輸出入不預期事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortGeneralErrorEventArgs>? OnSlaveCOMPortIOError;

        /// <summary>
        /// Client port收到Data執行的事件
        /// </summary>
        public event EventHandler<EventArgs>? OnClientCOMPortDataReceived;

        /// <summary>
        /// Client port讀取超過設定時間執行的事件
        /// </summary>
        public event EventHandler<EventArgs>? OnClientCOMPortReadingTimeOut;

        /// <summary>
        /// Client port 交談事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortCommunicationEventArgs>? OnClientCOMPortCommunicating;

        /// <summary>
        /// Client port 一般錯誤事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortGeneralErrorEventArgs>? OnClientCOMPortGeneralError;

        /// <summary>
        /// Client port 作業錯誤事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortGeneralErrorEventArgs>? OnClientCOMPortInvalidOperationError;

        /// <summary>
        /// Client port 輸出入不預期事件
        /// </summary>
        public event EventHandler<SerialPort.COMPortGeneralErrorEventArgs>? OnClientCOMPortIOError;
        #region SlavePort事件

        /// <summary>
        /// Each slave handler passes sender and e through unchanged. The null-conditional invoke
        /// means nothing happens when no one is subscribed.
        /// </summary>
        private void SlavePort_OnCOMPortIOError(object?sender, SerialPort.COMPortGeneralErrorEventArgs e) 
        {
            OnSlaveCOMPortIOError?.Invoke(sender,e);
        }

        private void SlavePort_OnCOMPortInvalidOperationError(object? sender, SerialPort.COMPortGeneralErrorEventArgs e) 
        {
            OnSlaveCOMPortInvalidOperationError?.Invoke(sender, e);
        }

        private void SlavePort_OnCOMPortGeneralError(object? sender, SerialPort.COMPortGeneralErrorEventArgs e) 
        {
            OnSlaveCOMPortGeneralError?.Invoke(sender, e);
        }

        private void SlavePort_OnCOMPortCommunicating(object? sender, SerialPort.COMPortCommunicationEventArgs e) 
        {
            OnSlaveCOMPortCommunicating?.Invoke(sender, e);
        }

        private void SlavePort_OnCOMPortReadingTimeOut(object? sender, EventArgs e) 
        {
            OnSlaveCOMPortReadingTimeOut?.Invoke(sender, e);
        }

        /// <summary>
        /// Only the notification is relayed here; plain EventArgs carries no payload.
        /// </summary>
        private void SlavePort_OnCOMPortDataReceived(object? sender, EventArgs e) 
        {
            OnSlaveCOMPortDataReceived?.Invoke(sender, e);
        }
        #endregion

        #region ClientPort事件
        /// <summary>
        /// Client handlers relay the same way as the slave ones and keep the port as sender, so one
        /// subscriber attached to both sides can tell the two ports apart by sender.
        /// </summary>
        private void ClientPort_OnCOMPortIOError(object? sender, SerialPort.COMPortGeneralErrorEventArgs e)
        {
            OnClientCOMPortIOError?.Invoke(sender, e);
        }

        private void ClientPort_OnCOMPortInvalidOperationError(object? sender, SerialPort.COMPortGeneralErrorEventArgs e)
        {
            OnClientCOMPortInvalidOperationError?.Invoke(sender, e);
        }

        private void ClientPort_OnCOMPortGeneralError(object? sender, SerialPort.COMPortGeneralErrorEventArgs e)
        {
            OnClientCOMPortGeneralError?.Invoke(sender, e);
        }

        private void ClientPort_OnCOMPortCommunicating(object? sender, SerialPort.COMPortCommunicationEventArgs e)
        {
            OnClientCOMPortCommunicating?.Invoke(sender, e);
        }

        private void ClientPort_OnCOMPortReadingTimeOut(object? sender, EventArgs e)
        {
            OnClientCOMPortReadingTimeOut?.Invoke(sender, e);
        }

        private void ClientPort_OnCOMPortDataReceived(object? sender, EventArgs e)
        {
            OnClientCOMPortDataReceived?.Invoke(sender, e);
        }
        #endregion
    }
}
