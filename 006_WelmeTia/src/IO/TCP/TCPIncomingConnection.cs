using System.Net.Sockets;

namespace WelmeTia.IO.TCP
{
    /// <summary>
    /// A client socket accepted by TCPServer. Received chunks are raised one at a time, in order;
    /// a closed peer or a failed receive raises OnBeginReceiveFailed.
    /// </summary>
    public class TCPIncomingConnection
    {
        public event EventHandler<DataComingEventArgs>? OnDataComing;
        public event EventHandler<ClientFailedEventArgs>? OnBeginReceiveFailed;
        public event EventHandler<ClientFailedEventArgs>? OnBeginSendFailed;

        public Guid DeviceID { get; } = Guid.NewGuid();
        public Socket? ClientSocket { get; private set; }
        public DateTime LastActiveTime { get; set; } = DateTime.Now;
        /// <summary>
        /// IndexKey of the last request received, given to the reply that answers it.
        /// </summary>
        public Guid LastSessionId { get; set; } = Guid.Empty;

        private readonly byte[] _buffer;

        public TCPIncomingConnection(Socket socket, int bufferSize)
        {
            ClientSocket = socket;
            _buffer = new byte[bufferSize > 0 ? bufferSize : TCPServer.DefaultBufferSize];
        }

        internal void StartReceiving()
        {
            try
            {
                ClientSocket?.BeginReceive(_buffer, 0, _buffer.Length, SocketFlags.None, OnReceived, ClientSocket);
            }
            catch (Exception)
            {
                RaiseFailed(OnBeginReceiveFailed);
            }
        }

        private void OnReceived(IAsyncResult ar)
        {
            int size;
            try
            {
                size = ((Socket)ar.AsyncState!).EndReceive(ar);
            }
            catch (Exception)
            {
                size = 0;
            }

            if (size <= 0)
            {
                RaiseFailed(OnBeginReceiveFailed);
                return;
            }

            var data = new byte[size];
            Array.Copy(_buffer, data, size);
            LastActiveTime = DateTime.Now;
            OnDataComing?.Invoke(this, new DataComingEventArgs { Data = data });
            StartReceiving();
        }

        public bool Send(byte[] data)
        {
            try
            {
                ClientSocket!.BeginSend(data, 0, data.Length, SocketFlags.None, OnSent, ClientSocket);
                return true;
            }
            catch (Exception)
            {
                RaiseFailed(OnBeginSendFailed);
                return false;
            }
        }

        private void OnSent(IAsyncResult ar)
        {
            try
            {
                ((Socket)ar.AsyncState!).EndSend(ar);
            }
            catch (Exception)
            {
                RaiseFailed(OnBeginSendFailed);
            }
        }

        private void RaiseFailed(EventHandler<ClientFailedEventArgs>? handler)
        {
            // A connection closed here raises nothing.
            if (ClientSocket != null)
            {
                handler?.Invoke(this, new ClientFailedEventArgs { DeviceID = DeviceID });
            }
        }

        public void Close()
        {
            var socket = ClientSocket;
            ClientSocket = null;
            socket?.Close();
        }
    }
}
