using System.Net;
using System.Net.Sockets;

namespace WelmeTia.IO.TCP
{
    /// <summary>
    /// A connection made from this side to a remote server. MasterSocket is null once closed.
    /// </summary>
    public class TCPOutgoingConnection
    {
        public event EventHandler? OnConnectSuccessful;
        public event EventHandler? OnConnectFailed;
        public event EventHandler? OnBeginReceiveFailed;
        public event EventHandler? OnBeginSendFailed;
        public event EventHandler<DataComingEventArgs>? OnDataComing;
        public event EventHandler<DataComingEventArgs>? OnDataSending;

        public Guid DeviceID { get; } = Guid.NewGuid();
        public Socket? MasterSocket { get; private set; }
        public DateTime LastActiveTime { get; set; } = DateTime.Now;

        private byte[] _buffer = new byte[TCPServer.DefaultBufferSize];

        /// <summary>
        /// Connects to remote:port, bound to local:localPort unless local is None or Any. With
        /// isDirectConnect the connect is synchronous and the result is its outcome; otherwise it
        /// returns true once the connect is started and the outcome comes as an event.
        /// </summary>
        public bool Connect(IPAddress remote, ushort port, bool isDirectConnect, IPAddress? local, ushort localPort, int bufferSize)
        {
            Close();
            _buffer = new byte[bufferSize > 0 ? bufferSize : TCPServer.DefaultBufferSize];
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

        private void StartReceiving(Socket socket)
        {
            try
            {
                socket.BeginReceive(_buffer, 0, _buffer.Length, SocketFlags.None, OnReceived, socket);
            }
            catch (Exception)
            {
                RaiseFailed(socket, OnBeginReceiveFailed);
            }
        }

        private void OnReceived(IAsyncResult ar)
        {
            var socket = (Socket)ar.AsyncState!;
            int size;
            try
            {
                size = socket.EndReceive(ar);
            }
            catch (Exception)
            {
                size = 0;
            }

            if (size <= 0)
            {
                RaiseFailed(socket, OnBeginReceiveFailed);
                return;
            }

            var data = new byte[size];
            Array.Copy(_buffer, data, size);
            LastActiveTime = DateTime.Now;
            OnDataComing?.Invoke(this, new DataComingEventArgs { Data = data });
            StartReceiving(socket);
        }

        public bool Send(byte[] data)
        {
            var socket = MasterSocket;
            try
            {
                socket!.BeginSend(data, 0, data.Length, SocketFlags.None, OnSent, socket);
                OnDataSending?.Invoke(this, new DataComingEventArgs { Data = data });
                return true;
            }
            catch (Exception)
            {
                RaiseFailed(socket, OnBeginSendFailed);
                return false;
            }
        }

        private void OnSent(IAsyncResult ar)
        {
            var socket = (Socket)ar.AsyncState!;
            try
            {
                socket.EndSend(ar);
            }
            catch (Exception)
            {
                RaiseFailed(socket, OnBeginSendFailed);
            }
        }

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
