using System.Net.Sockets;

namespace WelmeTia.IO.TCP
{
    /// <summary>
    /// A client socket accepted by TCPServer. A closed peer or a failed receive raises
    /// OnBeginReceiveFailed.
    /// </summary>
    public class TCPIncomingConnection : AbstractTCPConnection
    {
        public event EventHandler<ClientFailedEventArgs>? OnBeginReceiveFailed;
        public event EventHandler<ClientFailedEventArgs>? OnBeginSendFailed;

        public Socket? ClientSocket { get; private set; }
        /// <summary>
        /// IndexKey of the last request received, given to the reply that answers it.
        /// </summary>
        public Guid LastSessionId { get; set; } = Guid.Empty;

        public TCPIncomingConnection(Socket socket, int bufferSize)
        {
            ClientSocket = socket;
            Buffer = new byte[bufferSize > 0 ? bufferSize : TCPServer.DefaultBufferSize];
        }

        internal void StartReceiving() => StartReceiving(ClientSocket);

        public bool Send(byte[] data) => Send(ClientSocket, data);

        protected override void ReceiveFailed(Socket? socket) => RaiseFailed(OnBeginReceiveFailed);

        protected override void SendFailed(Socket? socket) => RaiseFailed(OnBeginSendFailed);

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
