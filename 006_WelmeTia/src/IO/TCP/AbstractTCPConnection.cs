using System.Net.Sockets;

namespace WelmeTia.IO.TCP
{
    /// <summary>
    /// The receive loop and the send of a connected socket, for TCPIncomingConnection and
    /// TCPOutgoingConnection. Received chunks are raised one at a time, in order; a closed peer or
    /// a failed receive or send goes to the derived class with the socket it happened on.
    /// </summary>
    public abstract class AbstractTCPConnection
    {
        public event EventHandler<DataComingEventArgs>? OnDataComing;

        public Guid DeviceID { get; } = Guid.NewGuid();
        public DateTime LastActiveTime { get; set; } = DateTime.Now;

        protected byte[] Buffer = new byte[TCPServer.DefaultBufferSize];

        protected abstract void ReceiveFailed(Socket? socket);

        protected abstract void SendFailed(Socket? socket);

        protected void StartReceiving(Socket? socket)
        {
            try
            {
                socket!.BeginReceive(Buffer, 0, Buffer.Length, SocketFlags.None, OnReceived, socket);
            }
            catch (Exception)
            {
                ReceiveFailed(socket);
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
                ReceiveFailed(socket);
                return;
            }

            var data = new byte[size];
            Array.Copy(Buffer, data, size);
            LastActiveTime = DateTime.Now;
            OnDataComing?.Invoke(this, new DataComingEventArgs { Data = data });
            StartReceiving(socket);
        }

        protected bool Send(Socket? socket, byte[] data)
        {
            try
            {
                socket!.BeginSend(data, 0, data.Length, SocketFlags.None, OnSent, socket);
                return true;
            }
            catch (Exception)
            {
                SendFailed(socket);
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
                SendFailed(socket);
            }
        }
    }
}
