using System.Net;
using System.Net.Sockets;

namespace WelmeTia.IO.TCP
{
    /// <summary>
    /// A connection made from this side to a remote server. MasterSocket is null once closed.
    /// </summary>
    public class TCPOutgoingConnection : AbstractTCPConnection
    {
        public event EventHandler? OnConnectSuccessful;
        public event EventHandler? OnConnectFailed;
        public event EventHandler? OnBeginReceiveFailed;
        public event EventHandler? OnBeginSendFailed;
        public event EventHandler<DataComingEventArgs>? OnDataSending;

        public Socket? MasterSocket { get; private set; }

        /// <summary>
        /// Connects to remote:port, bound to local:localPort unless local is None or Any. With
        /// isDirectConnect the connect is synchronous and the result is its outcome; otherwise it
        /// returns true once the connect is started and the outcome comes as an event.
        /// </summary>
        public bool Connect(IPAddress remote, ushort port, bool isDirectConnect, IPAddress? local, ushort localPort, int bufferSize)
        {
            Close();
            Buffer = new byte[bufferSize > 0 ? bufferSize : TCPServer.DefaultBufferSize];
            var socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            MasterSocket = socket;
            try
            {
                if (local != null && !local.Equals(IPAddress.None) && !local.Equals(IPAddress.Any))
                {
                    socket.Bind(new IPEndPoint(local, localPort));
                }

                if (isDirectConnect)
                {
                    socket.Connect(new IPEndPoint(remote, port));
                    Connected(socket);
                    return MasterSocket != null;
                }

                socket.BeginConnect(new IPEndPoint(remote, port), OnConnected, socket);
                return true;
            }
            catch (Exception)
            {
                OnConnectFailed?.Invoke(this, EventArgs.Empty);
                Close();
                return false;
            }
        }

        private void OnConnected(IAsyncResult ar)
        {
            var socket = (Socket)ar.AsyncState!;
            try
            {
                socket.EndConnect(ar);
            }
            catch (Exception)
            {
                OnConnectFailed?.Invoke(this, EventArgs.Empty);
                Close();
                return;
            }
            Connected(socket);
        }

        private void Connected(Socket socket)
        {
            LastActiveTime = DateTime.Now;
            OnConnectSuccessful?.Invoke(this, EventArgs.Empty);
            StartReceiving(socket);
        }

        public bool Send(byte[] data)
        {
            if (!Send(MasterSocket, data)) return false;
            OnDataSending?.Invoke(this, new DataComingEventArgs { Data = data });
            return true;
        }

        protected override void ReceiveFailed(Socket? socket) => RaiseFailed(socket, OnBeginReceiveFailed);

        protected override void SendFailed(Socket? socket) => RaiseFailed(socket, OnBeginSendFailed);

        private void RaiseFailed(Socket? socket, EventHandler? handler)
        {
            // Only the current socket reports: one closed here, or replaced, raises nothing.
            if (socket != null && ReferenceEquals(socket, MasterSocket))
            {
                handler?.Invoke(this, EventArgs.Empty);
            }
        }

        public void Close()
        {
            var socket = MasterSocket;
            MasterSocket = null;
            socket?.Close();
        }
    }
}
