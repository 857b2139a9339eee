using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;

namespace WelmeTia.IO.TCP
{
    /// <summary>
    /// Listens on a local address and port; each accepted client becomes a TCPIncomingConnection
    /// kept in Clients under its DeviceID until it is closed.
    /// </summary>
    public class TCPServer
    {
        public const int DefaultBufferSize = 2048;
        public const int DefaultMaxConnections = 1000;

        public event EventHandler? OnStartServerSuccessful;
        public event EventHandler? OnBeginAcceptFailed;
        public event EventHandler<NewConnectionComingEventArgs>? OnNewConnection;

        public Socket? ServerSocket { get; private set; }

        /// <summary>
        /// Written by the accept thread, read by the callers' threads.
        /// </summary>
        public ConcurrentDictionary<Guid, TCPIncomingConnection> Clients { get; } = new ConcurrentDictionary<Guid, TCPIncomingConnection>();

        public IPAddress LocalIPAdress { get; set; } = IPAddress.Any;
        public ushort ListenPort { get; set; }
        public int BufferSizeOfClientSocket { get; set; } = DefaultBufferSize;
        public int MaxConnections { get; set; } = DefaultMaxConnections;

        public TCPServer()
        {
        }

        public TCPServer(IPAddress localIP, ushort port, int clientSocketBufferSize = DefaultBufferSize, int maxConnections = DefaultMaxConnections)
        {
            LocalIPAdress = localIP;
            ListenPort = port;
            BufferSizeOfClientSocket = clientSocketBufferSize;
            MaxConnections = maxConnections;
        }

        /// <summary>
        /// Closes any listener, then binds and listens again with the current settings; port 0
        /// leaves the server closed. IPAddress.None binds to every interface.
        /// </summary>
        public bool Open()
        {
            CloseServerSocket();
            if (ListenPort == 0)
            {
                return false;
            }

            try
            {
                var localIP = LocalIPAdress == null || LocalIPAdress.Equals(IPAddress.None) ? IPAddress.Any : LocalIPAdress;
                var socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                socket.Bind(new IPEndPoint(localIP, ListenPort));
                socket.Listen(MaxConnections);
                ServerSocket = socket;
                OnStartServerSuccessful?.Invoke(this, EventArgs.Empty);
                socket.BeginAccept(OnClientConnected, socket);
                return true;
            }
            catch (Exception)
            {
                CloseServerSocket();
                OnBeginAcceptFailed?.Invoke(this, EventArgs.Empty);
                return false;
            }
        }

        private void OnClientConnected(IAsyncResult ar)
        {
            var socket = (Socket)ar.AsyncState!;
            Socket? accepted = null;
            try
            {
                accepted = socket.EndAccept(ar);
            }
            catch (Exception)
            {
                // The listener was closed: the accept loop ends here. A connection that failed
                // before it was accepted leaves the listener open, and accepting goes on.
                if (!ReferenceEquals(socket, ServerSocket))
                {
                    return;
                }
            }

            if (accepted != null)
            {
                var client = new TCPIncomingConnection(accepted, BufferSizeOfClientSocket);
                Clients[client.DeviceID] = client;
                OnNewConnection?.Invoke(this, new NewConnectionComingEventArgs { ClientSocket = client });
                client.StartReceiving();
            }

            try
            {
                socket.BeginAccept(OnClientConnected, socket);
            }
            catch (Exception)
            {
                if (ReferenceEquals(socket, ServerSocket))
                {
                    OnBeginAcceptFailed?.Invoke(this, EventArgs.Empty);
                }
            }
        }

        public void CloseServerSocket()
        {
            var socket = ServerSocket;
            ServerSocket = null;
            socket?.Close();
        }

        public void CloseClient(Guid deviceID)
        {
            if (Clients.TryRemove(deviceID, out var client))
            {
                client.Close();
            }
        }

        public void CloseAll()
        {
            foreach (var id in Clients.Keys.ToList())
            {
                CloseClient(id);
            }
            CloseServerSocket();
        }
    }
}
