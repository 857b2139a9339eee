/*
 * Bridges Modbus TCP traffic between masters and a slave. A TCPServer accepts connections from
 * masters, and for each incoming connection an outgoing connection is opened to a slave at
 * TCPMasterRemoteIP. Requests received on an incoming connection are logged as Request messages in
 * ModbusComm and sent on to the paired slave. Replies from the slave are logged as Response
 * messages tagged with the request's session id and sent back to the master. Two
 * ConcurrentDictionary maps hold each pairing in both directions, incoming DeviceID to outgoing
 * connection and outgoing DeviceID to incoming connection; the failure and timeout paths close
 * sockets and remove map entries.
 */
using System.Collections.Concurrent;
using System.Net;
using WelmeTia.IO.TCP;
using WelmeTia.Utilities;

namespace WelmeTia.Modbus
{
    public class ModbusViaTCP : ModbusBase, IDisposable
    {
        /// <summary>
        /// Guards Dispose so the server and the outgoing connections are closed only once.
        /// </summary>
        private bool disposedValue;

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Shuts down the listener and its clients, while the outgoing slave
                    // connections are closed in the loop below. Neither map is cleared here.
                    TCPServer?.CloseAll();

                    foreach (var wInSocket in TCPMasterListForClient)
                    {
                        wInSocket.Value.Close();
                    }
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            // 請勿變更此程式碼。請將清除程式碼放入 'Dispose(bool disposing)' 方法
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// TCP伺服器成功開服事件
        /// </summary>
        public EventHandler? OnTCPServerStarted;

        /// <summary>
        /// TCP伺服器開服失敗事件
        /// </summary>
        public EventHandler? OnStartTCPServerFailed;

        /// <summary>
        /// 新連線連入事件
        /// </summary>
        public EventHandler<NewConnectionComingEventArgs>? OnNewConnectionComing;

        /// <summary>
        /// Client事件::成功連上對主機服務
        /// </summary>
        public EventHandler? OnConnectedToTCPIncoming;

        /// <summary>
        /// Client事件::連線對主機服務失敗
        /// </summary>
        public EventHandler? OnConnectToTCPIncomingFailed;

        /// <summary>
        /// 設定TCP 連線逾時秒數(秒)
        /// </summary>
        public const double TCPClientConectionTimeOut = 10 * 60;

        /// <summary>
        /// TCP伺服器的連接埠
        /// </summary>
        public ushort TCPMasterRemotePort { get; set; }

        /// <summary>
        /// 作為TCP 伺服器的連接埠
        /// </summary>
        public ushort TCPServerPort { get; set; } = 0;

        /// <summary>
        /// 作為TCP 伺服器端的Local端IP地址
        /// </summary>
        public IPAddress TCPServerLocalIP { get; set; } = IPAddress.None;

        /// <summary>
        /// 作為TCP伺服器的接收緩衝暫存區大小
        /// </summary>
        public int TCPClientBufferSize { get; set; } = 2048;

        /// <summary>
        /// 作為TCP伺服器的能允許連入的最大連線數量
        /// </summary>
        public int TCPMaxConnections { get; set; } = 1000;

        /// <summary>
        /// 作為TCP客戶端的連接埠
        /// </summary>
        public ushort TCPMasterPort { get; set; } = 0;

        /// <summary>
        /// 作為TCP客戶端所連線伺服器的IP地址
        /// </summary>
        public IPAddress? TCPMasterRemoteIP { get; set; } = null;

        /// <summary>
        /// 作為TCP客戶端端的Local端IP地址
        /// </summary>
        public IPAddress TCPMasterLocalIP { get; set; } = IPAddress.None;

        /// <summary>
        /// 作為TCP客戶端端的Local端連接埠
        /// </summary>
        public ushort TCPMasterLocalPort { get; set; } = 0;

        /// <summary>
        /// 作為TCP客戶端端的接收緩衝暫存區大小
        /// </summary>
        public int TCPMasterBufferSize { get; set; } = 2048;

        /// <summary>
        /// TCP modbus server 實體
        /// </summary>
        public TCPServer? TCPServer { get; set; } = null;

        /// <summary>
        /// client連線串列，負責讀取Modbus Client的通訊
        /// </summary>
        public ConcurrentDictionary<Guid, TCPOutgoingConnection> TCPMasterListForClient { get; } = new ConcurrentDictionary<Guid, TCPOutgoingConnection>();

        /// <summary>
        /// client端作為TCPServer端使用的連線串列，負責有MasterServer主動連往slave時回傳
        /// </summary>
        public ConcurrentDictionary<Guid, TCPIncomingConnection> TCPClientListForTCPMaster { get; } = new ConcurrentDictionary<Guid, TCPIncomingConnection>();

        /// <summary>
        /// Modbus TCP 用類別
        /// </summary>
        public ModbusViaTCP()
        {
            // A server is created up front with the default constructor and its events are wired.
            // StartTCPServer therefore normally takes its reconfigure branch and reopens this same
            // instance instead of building a new one.
            TCPServer = new TCPServer();
            TCPServer.OnBeginAcceptFailed += OnTCPServerStartFailed;
            TCPServer.OnNewConnection += OnTCPServerNewConnectionComing;
            TCPServer.OnStartServerSuccessful += OnTCPServerOnStartServerSuccessful;
        }

        /// <summary>
        /// 作為TCP伺服器開啟伺服器失敗時觸發事件
        /// </summary>
        /// <param name="sender">執行者，此為 TCPServer文件，</param>
        /// <param name="e">Empty事件</param>
        private void OnTCPServerStartFailed(object? sender, EventArgs e)
        {
            // Raised with this object as sender, not the TCPServer, and before CloseAll tears the
            // server down.
            OnStartTCPServerFailed?.Invoke(this, new EventArgs());
            TCPServer?.CloseAll();
        }

        /// <summary>
        /// TCP伺服器有新連線連入時觸發事件
        /// </summary>
        /// <param name="sender">執行者，參考來源為 null</param>
        /// <param name="e">NewConnectionComingEventArgs 為 Socket 及 clientGuidID</param>
        private void OnTCPServerNewConnectionComing(object? sender, NewConnectionComingEventArgs e)
        {
            // Only a connection that carries a socket gets the request, receive-failure and
            // send-failure handlers; the public event below is raised either way.
            if (e.ClientSocket != null)
            {
                e.ClientSocket.OnDataComing += OnClientSocketDataComing;
                e.ClientSocket.OnBeginReceiveFailed += OnClientSockeBeginReceiveFailed;
                e.ClientSocket.OnBeginSendFailed += OnClientSockeDataSendFailed;
            }

            // The event args are passed on unchanged, with the sender replaced by this object.
            OnNewConnectionComing?.Invoke(this, e);
        }

        /// <summary>
        /// TCP modbus server 成功開啟伺服器後觸發的事件
        /// </summary>
        /// <param name="sender">執行者，參考來源為 TCPServer 文件，</param>
        /// <param name="e">Empty事件</param>
        private void OnTCPServerOnStartServerSuccessful(object? sender, EventArgs e)
        {
            OnTCPServerStarted?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// 作為TCP client，對server 端已連線的 socket 無法接收資料時觸發的事件
        /// 關閉 Socket ，清除連線
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTCPMasterBeginReceiveFailed(object? sender, EventArgs e)
        {
            // Only a sender that is a TCPOutgoingConnection is closed and unmapped; for any other
            // sender only the failure event is raised.
            TCPOutgoingConnection? w_TCPOutgoingConnection = sender as TCPOutgoingConnection;
            w_TCPOutgoingConnection?.Close();
            if (w_TCPOutgoingConnection != null)
            {
                // Removes the link from both maps so that no later request is routed to the dead
                // slave socket.
                RemoveSlaveLink(w_TCPOutgoingConnection);
            }
            w_TCPOutgoingConnection = null;
            OnConnectToTCPIncomingFailed?.Invoke(sender, new EventArgs());
        }

        /// <summary>
        /// Drops a slave link from both maps: TCPMasterListForClient is keyed by the paired
        /// master's DeviceID, so the entry is found by its value.
        /// </summary>
        private void RemoveSlaveLink(TCPOutgoingConnection link)
        {
            // Scans by value because the forward map's key is the master-side DeviceID, so every
            // entry pointing at this link is removed. Removing from a ConcurrentDictionary while
            // enumerating it does not throw.
            foreach (var w_pair in TCPMasterListForClient.Where(p => p.Value == link))
            {
                TCPMasterListForClient.TryRemove(w_pair.Key, out _);
            }
            // The reverse map is keyed directly by the outgoing connection's DeviceID.
            TCPClientListForTCPMaster.TryRemove(link.DeviceID, out _);
        }

        /// <summary>
        /// 作為TCP client，對server 端已連線的 socket 無法發送資料時觸發的事件
        /// 關閉 Socket ，清除連線
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTCPMasterOnBeginSendFailed(object? sender, EventArgs e)
        {
            TCPOutgoingConnection? w_TCPOutgoingConnection = sender as TCPOutgoingConnection;
            if (w_TCPOutgoingConnection != null)
            {
                // Unlike the receive and connect failure paths, this one matches entries by
                // DeviceID and stops after the first match. The connection is closed only if such
                // an entry is found.
                foreach (var wInsocket in TCPMasterListForClient)
                {
                    if (wInsocket.Value.DeviceID.Equals(w_TCPOutgoingConnection.DeviceID))
                    {
                        // The reverse entry goes first, then the socket is closed, then the
                        // forward entry is removed, all using the matching entry's keys.
                        TCPClientListForTCPMaster.TryRemove(wInsocket.Value.DeviceID, out _);
                        wInsocket.Value.Close();
                        TCPMasterListForClient.TryRemove(wInsocket.Key, out _);
                        break;
                    }
                }
            }
            // Raised whether or not a map entry was found, with the connection as sender.
            OnConnectToTCPIncomingFailed?.Invoke(sender, new EventArgs());
        }

        /// <summary>
        /// 作為TCP client，嘗試連線至TCP伺服器，連線失敗時觸發的事件
        /// 關閉 Socket ，清除連線
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTCPMasterOnConnectFailed(object? sender, EventArgs e)
        {
            // Same cleanup as the receive-failure path: close the connection, drop it from both
            // maps, then raise the failure event.
            TCPOutgoingConnection? w_TCPOutgoingConnection = sender as TCPOutgoingConnection;
            w_TCPOutgoingConnection?.Close();
            if (w_TCPOutgoingConnection != null)
            {
                RemoveSlaveLink(w_TCPOutgoingConnection);
            }
            w_TCPOutgoingConnection = null;
            OnConnectToTCPIncomingFailed?.Invoke(sender, new EventArgs());
        }

        /// <summary>
        /// 作為TCP client，嘗試連線至TCP伺服器，成功連上TCP伺服器時觸發的事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTCPMasterOnConnectSuccessful(object? sender, EventArgs e)
        {
            // The sender is the outgoing connection itself, not this object, unlike the
            // server-side events.
            OnConnectedToTCPIncoming?.Invoke(sender, new EventArgs());
        }

        /// <summary>
        /// 作為TCP client，接收到對連線中的 Socket 返回的資料時觸發的事件，
        /// 事件將塞入新的 Modbus 通訊訊息於modbus消息串列
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTCPMasterOnDataComing(object? sender, DataComingEventArgs e)
        {
            // Reply from a slave: find the master that asked, reuse its session id, log the reply,
            // and forward it to that master.
            TCPOutgoingConnection? w_TCPOutgoingConnection = sender as TCPOutgoingConnection;

            object? w_source = w_TCPOutgoingConnection?.MasterSocket?.RemoteEndPoint;
            object? w_destination;

            // This fresh id is kept only when no paired master is found. Otherwise it is replaced
            // by the master's last request id, so the response and its request share an IndexKey.
            System.Guid w_sessionID = Guid.NewGuid();
            Guid w_tcpOutgoingConnectionGuidID = Guid.Empty;

            DateTime w_Now = DateTime.Now;
            if (w_TCPOutgoingConnection != null)
            {
                w_TCPOutgoingConnection.LastActiveTime = w_Now;
                w_tcpOutgoingConnectionGuidID = w_TCPOutgoingConnection.DeviceID;
            }

            // Reverse lookup: the outgoing connection's DeviceID gives the incoming master
            // connection that sent the request.
            var w_tryget = TCPClientListForTCPMaster.TryGetValue(w_tcpOutgoingConnectionGuidID, out TCPIncomingConnection? w_tcpIncomingConnection);

            bool isSocketAvailable = false;

            if (w_tryget && w_tcpIncomingConnection != null)
            {
                w_sessionID = w_tcpIncomingConnection.LastSessionId;

                // A paired master whose socket is gone is dropped from the reverse map and gets no
                // forwarded reply.
                if (w_tcpIncomingConnection.ClientSocket != null)
                {
                    w_destination = w_tcpIncomingConnection.ClientSocket.RemoteEndPoint;
                    isSocketAvailable = true;
                }
                else
                {
                    _ = TCPClientListForTCPMaster.TryRemove(w_tcpOutgoingConnectionGuidID, out _);
                    w_destination = "";
                }
            }
            else
            {
                _ = TCPClientListForTCPMaster.TryRemove(w_tcpOutgoingConnectionGuidID, out _);
                w_destination = "";
            }

            /*Modbus Comm param from local*/
            ModbusComm.SlaveDataAddressEndianness.CopyFrom(SlaveDataAddressEndianness);
            // The slave-side byte-order settings are copied into ModbusComm before each message is
            // built, so a change to this object's settings applies from the next reply on.
            ModbusComm.SlaveDataBodyEndianness.CopyFrom(SlaveDataBodyEndianness);
            ModbusComm.SlaveDataTotalNumberEndianness.CopyFrom(SlaveDataTotalNumberEndianness);

            // Built with the slave endianness because it is a response from a slave; the source is
            // the slave's endpoint and the destination is the master's.
            var w_msg = new ModbusMessage(e.Data, w_Now, ModbusMessage.ModbusMessageType.Response, ModbusComm.SlaveDataBodyEndianness, w_source, w_destination, ModbusComm.SlaveDataAddressEndianness, ModbusComm.SlaveDataTotalNumberEndianness)
            {
                IndexKey = w_sessionID
            };

            // Logged before forwarding, so the reply appears in ModbusComm even when no master can
            // receive it.
            ModbusComm.EnqueueAMessage(w_msg);

            if (isSocketAvailable && w_tcpIncomingConnection != null)
            {
                w_tcpIncomingConnection.LastActiveTime = w_Now;
                // The master's LastActiveTime is refreshed here and the slave's above, so
                // CloseAllTimeoutClients keeps both sides of an active pair.
                w_tcpIncomingConnection.Send(w_msg.Message.SendingMessage);
            }

            // Raised with ModbusComm as sender after each reply, whether or not it was forwarded.
            OnNewModbusCommComing?.Invoke(ModbusComm, new EventArgs());//receiving
        }

        /// <summary>
        /// 作為TCP client，對伺服器發送資料時觸發的事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTCPMasterOnDataSending(object? sender, DataComingEventArgs e)
        {
        }

        /// <summary>
        /// 作為TCP client端(實作TCP Server行為)，對TCPMaster發送資料時觸發的事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnClientSocketDataSending(object? sender, DataComingEventArgs e)
        {
        }

        /// <summary>
        /// 作為TCP client端(實作TCP Server行為)，對TCPMaster已接收到資料時觸發的事件，
        /// 事件將塞入新的 Modbus 通訊訊息於modbus消息串列
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnClientSocketDataComing(object? sender, DataComingEventArgs e)
        {
            try
            {
                // Request from a master: find or open its slave connection, log the request, and
                // forward it.
                TCPIncomingConnection? w_TCPIncomingConnection = sender as TCPIncomingConnection;//來源
                object? w_source = w_TCPIncomingConnection?.ClientSocket?.RemoteEndPoint;//來源
                object? w_destination;//目的

                bool w_Tryget = false;
                TCPOutgoingConnection? w_TCPOutgoingConnection = null;
                // Forward lookup, keyed by the incoming connection's DeviceID.
                if (w_TCPIncomingConnection != null)
                    w_Tryget = TCPMasterListForClient.TryGetValue(w_TCPIncomingConnection.DeviceID, out w_TCPOutgoingConnection);

                // An existing pair is reused only if its slave socket still exists.
                if (w_Tryget && w_TCPOutgoingConnection != null && w_TCPOutgoingConnection.MasterSocket != null)
                {
                    w_destination = w_TCPOutgoingConnection.MasterSocket.RemoteEndPoint;
                }
                else
                {
                    // Otherwise the stale pair is dropped and a new connection is opened to the
                    // last configured slave address. Because the call passes no LocalIP,
                    // TCPMasterLocalIP keeps its value. TCPMasterLocalPort is reset to 0 and
                    // TCPMasterBufferSize to 2048.
                    if (w_TCPIncomingConnection != null)
                        TCPMasterListForClient.TryRemove(w_TCPIncomingConnection.DeviceID, out _);

                    if (TCPMasterRemoteIP != null)
                    {
                        w_TCPOutgoingConnection = ConnectToTCPModbusSlave(TCPMasterRemoteIP, TCPMasterRemotePort, true);
                    }

                    // The pair is recorded only when the new socket reports a remote endpoint;
                    // otherwise no map entry is made and the logged message has no slave endpoint.
                    if (w_TCPOutgoingConnection != null && w_TCPIncomingConnection != null && w_TCPOutgoingConnection.MasterSocket != null
                        && w_TCPOutgoingConnection.MasterSocket.RemoteEndPoint != null)
                    {
                        // TryAdd does not overwrite an existing key; the forward key for this
                        // master was removed above.
                        TCPMasterListForClient.TryAdd(w_TCPIncomingConnection.DeviceID, w_TCPOutgoingConnection);
                        TCPClientListForTCPMaster.TryAdd(w_TCPOutgoingConnection.DeviceID, w_TCPIncomingConnection);
                        w_destination = w_TCPOutgoingConnection.MasterSocket.RemoteEndPoint;
                    }
                    else
                    {
                        w_destination = "";
                    }
                }

                DateTime w_Now = DateTime.Now;

                /*Modbus Comm param from local*/
                ModbusComm.MasterDataAddressEndianness.CopyFrom(MasterDataAddressEndianness);
                // Master-side byte-order settings are copied in because this message is a request.
                ModbusComm.MasterDataBodyEndianness.CopyFrom(MasterDataBodyEndianness);
                ModbusComm.MasterDataTotalNumberEndianness.CopyFrom(MasterDataTotalNumberEndianness);

                var w_msg = new ModbusMessage(e.Data, w_Now, ModbusMessage.ModbusMessageType.Request, ModbusComm.MasterDataBodyEndianness, w_source, w_destination, ModbusComm.MasterDataAddressEndianness, ModbusComm.MasterDataTotalNumberEndianness);

                if (w_TCPIncomingConnection != null)
                {
                    // The request's IndexKey is stored on the master connection so the next slave
                    // reply can reuse it in OnTCPMasterOnDataComing. Only the latest request per
                    // connection is remembered.
                    w_TCPIncomingConnection.LastSessionId = w_msg.IndexKey;
                    w_TCPIncomingConnection.LastActiveTime = w_Now;
                }

                // Logged before forwarding, so the request is in ModbusComm even if the send below
                // throws.
                ModbusComm.EnqueueAMessage(w_msg);

                if (w_TCPOutgoingConnection != null)
                {
                    w_TCPOutgoingConnection.LastActiveTime = w_Now;
                    w_TCPOutgoingConnection.Send(w_msg.Message.SendingMessage);
                }

                OnNewModbusCommComing?.Invoke(ModbusComm, new EventArgs());//receiving
            }
            catch (ObjectDisposedException e1)
            {
                // A socket closed or disposed mid-request ends up here: the exception goes to
                // DebugTools and the remaining steps, including OnNewModbusCommComing, are
                // skipped.
                DebugTools.HandleException(e1);
            }
            catch (System.Net.Sockets.SocketException e2)
            {
                DebugTools.HandleException(e2);
            }
        }

        /// <summary>
        /// 作為TCP 伺服器，對客戶端發送資料失敗時觸發的事件
        /// 主動將斷開的連線於伺服器斷線，關閉通訊Socket
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnClientSockeDataSendFailed(object? sender, ClientFailedEventArgs e)
        {
            // On the server side, a failed send to a master closes only that client by DeviceID;
            // the pairing maps are not touched here.
            TCPServer?.CloseClient(e.DeviceID);
        }

        /// <summary>
        /// 作為TCP 伺服器，對客戶端發送資料成功時觸發的事件
        /// 目前TCP Client 是透過所連線的 TCP伺服器操控實作modbus Server的行為
        /// 也是因此操作簡單化，伺服器不需更多行為即可達到通訊
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnClientSockeDataSendSuccessful(object? sender, EventArgs e)
        {
        }

        /// <summary>
        /// 作為TCP 伺服器，對客戶端接收資料失敗時觸發的事件
        /// 主動關閉 Socket ，清除連線
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnClientSockeBeginReceiveFailed(object? sender, ClientFailedEventArgs e)
        {
            // Handled the same way as a failed send: the client is closed by DeviceID.
            TCPServer?.CloseClient(e.DeviceID);
        }

        /// <summary>
        /// 作為TCP 伺服器，對客戶端開始發送資料失敗時觸發的事件
        /// 主動關閉 Socket ，清除連線
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnClientSockeBeginSendFailed(object? sender, ClientFailedEventArgs e)
        {
            TCPServer?.CloseClient(e.DeviceID);
        }

        /// <summary>
        /// 作為TCP 伺服器( TCPServer)，開啟伺服服務
        /// </summary>
        /// <param name="LocalIP">伺服器的IP</param>
        /// <param name="Port">伺服器的消息連接埠</param>
        /// <param name="ClientSocketBufferSize">伺服器的客戶端Socket的緩衝資料大小</param>
        /// <param name="MaxConnections">最大連線數</param>
        /// <returns></returns>
        public bool StartTCPServer(IPAddress LocalIP, ushort Port, int ClientSocketBufferSize, int MaxConnections)
        {
            // Settings are stored on this object first, so they stay readable after the call
            // whichever branch runs.
            TCPServerPort = Port;
            TCPServerLocalIP = LocalIP;
            TCPClientBufferSize = ClientSocketBufferSize;
            TCPMaxConnections = MaxConnections;

            bool status;
            // Reached only when TCPServer has been set to null from outside, because the
            // constructor always creates one.
            if (TCPServer == null)
            {
                TCPServer = new TCPServer(TCPServerLocalIP, TCPServerPort, TCPClientBufferSize, TCPMaxConnections);
                TCPServer.OnBeginAcceptFailed += OnTCPServerStartFailed;
                TCPServer.OnNewConnection += OnTCPServerNewConnectionComing;
                TCPServer.OnStartServerSuccessful += OnTCPServerOnStartServerSuccessful;
                status = TCPServer.Open();
            }
            else
            {
                // The listening socket is closed before the endpoint and limits are replaced, then
                // Open binds again; the result is whatever Open returns.
                TCPServer.CloseServerSocket();
                TCPServer.LocalIPAdress = TCPServerLocalIP;
                TCPServer.ListenPort = TCPServerPort;
                TCPServer.BufferSizeOfClientSocket = TCPClientBufferSize;
                TCPServer.MaxConnections = TCPMaxConnections;
                status = TCPServer.Open();
            }

            return status;
        }

        /// <summary>
        /// 作為TCP 客戶端( TCPClient)，連線至指定伺服端
        /// </summary>
        /// <param name="RemoteIP">連線伺服器的IP</param>
        /// <param name="RemotePort">連線伺服器的連接埠</param>
        /// <param name="isDirectConnect">是否直接連線，連線至伺服器端</param>
        /// <param name="LocalIP">作為客戶端時的 IP</param>
        /// <param name="LocalPort">作為客戶端時的連接埠</param>
        /// <param name="BuffSize">作為客戶端時的緩衝暫存取大小</param>
        public TCPOutgoingConnection? ConnectToTCPModbusSlave(IPAddress RemoteIP, ushort RemotePort, bool isDirectConnect = true, IPAddress? LocalIP = null, ushort LocalPort = 0, int BuffSize = 2048)
        {
            // Returns null when Connect reports failure. The connection object is still created
            // and keeps its handlers attached.
            TCPOutgoingConnection? w_socket = null;
            // These settings are overwritten on every call. A later call, including the automatic
            // one from OnClientSocketDataComing, changes them for subsequent reconnects.
            TCPMasterRemoteIP = RemoteIP;
            TCPMasterRemotePort = RemotePort;
            // A null LocalIP keeps the previous TCPMasterLocalIP, which starts as IPAddress.None.
            if (LocalIP != null)
            {
                TCPMasterLocalIP = LocalIP;
            }
            TCPMasterLocalPort = LocalPort;
            TCPMasterBufferSize = BuffSize;
            TCPOutgoingConnection w_TCPOutgoingConnection = new TCPOutgoingConnection();
            w_TCPOutgoingConnection.OnBeginReceiveFailed += OnTCPMasterBeginReceiveFailed;
            w_TCPOutgoingConnection.OnBeginSendFailed += OnTCPMasterOnBeginSendFailed;
            w_TCPOutgoingConnection.OnConnectFailed += OnTCPMasterOnConnectFailed;
            w_TCPOutgoingConnection.OnConnectSuccessful += OnTCPMasterOnConnectSuccessful;
            w_TCPOutgoingConnection.OnDataComing += OnTCPMasterOnDataComing;
            w_TCPOutgoingConnection.OnDataSending += OnTCPMasterOnDataSending;

            // The returned connection is not added to either map here; OnClientSocketDataComing
            // records the pairing itself.
            if (w_TCPOutgoingConnection.Connect(TCPMasterRemoteIP, TCPMasterRemotePort, isDirectConnect, TCPMasterLocalIP, TCPMasterLocalPort, TCPMasterBufferSize))
            {
                w_socket = w_TCPOutgoingConnection;
            }
            return w_socket;
        }

        /// <summary>
        /// 關閉作為客戶端連線TCP伺服器的連線
        /// </summary>
        public void CloseAllTcpMasters()
        {
            // The null-conditional close tolerates null values. This map is cleared afterwards,
            // while TCPClientListForTCPMaster keeps its entries.
            foreach (var w_in in TCPMasterListForClient)
            {
                w_in.Value?.Close();
            }
            TCPMasterListForClient.Clear();
        }

        /// <summary>
        /// 關閉TCP伺服器服務給所有連線的客戶端連線
        /// </summary>
        public void CloseAllTcpClients()
        {
            // Closes only the incoming connections held in the reverse map, then empties it; the
            // forward map is left as is.
            foreach (var w_in in TCPClientListForTCPMaster)
            {
                w_in.Value.Close();
            }
            TCPClientListForTCPMaster.Clear();
        }

        /// <summary>
        /// 間隔時間檢查是否有連線作為主機或從機已超過預定時間，有則做關閉
        /// </summary>
        public void CloseAllTimeoutClients(double timeOutSeconds = TCPClientConectionTimeOut)
        {
            // One timestamp is taken for the whole sweep, and a connection is closed only when it
            // has been idle strictly longer than timeOutSeconds. For example, with the default of
            // 600 (10 * 60), an idle time of 601 s closes it and exactly 600 s does not.
            var w_Now = DateTime.Now;
            if (TCPServer != null)
            {
                // Timed-out server clients are collected first and closed in a second loop, after
                // the enumeration of TCPServer.Clients has ended.
                var w_list = new List<TCPIncomingConnection>();
                foreach (var w_in in TCPServer.Clients)
                {
                    if (w_in.Value != null)
                    {
                        var w_spend = w_Now - w_in.Value.LastActiveTime;
                        if (w_spend.TotalSeconds > timeOutSeconds)
                        {
                            w_list.Add(w_in.Value);
                        }
                    }
                }

                for (int i = 0; i < w_list.Count; i++)
                {
                    TCPServer?.CloseClient(w_list[i].DeviceID);
                }
                w_list.Clear();
            }

            // Outgoing slave links are closed as they are found but removed from the map
            // afterwards, by key.
            var w_inlist = new List<Guid>();
            foreach (var w_in in TCPMasterListForClient)
            {
                if (w_in.Value != null)
                {
                    var w_spend = w_Now - w_in.Value.LastActiveTime;
                    if (w_spend.TotalSeconds > timeOutSeconds)
                    {
                        w_in.Value.Close();
                        w_inlist.Add(w_in.Key);
                    }
                }
            }
            for (int i = 0; i < w_inlist.Count; i++)
            {
                _ = TCPMasterListForClient.TryRemove(w_inlist[i], out _);
            }
            w_inlist.Clear();

            // Same sweep for the reverse map. Each entry is checked on its own LastActiveTime, so
            // it can be removed while its partner's entry remains if the partner was active more
            // recently.
            var w_outlist = new List<Guid>();
            foreach (var w_in in TCPClientListForTCPMaster)
            {
                if (w_in.Value != null)
                {
                    var w_spend = w_Now - w_in.Value.LastActiveTime;
                    if (w_spend.TotalSeconds > timeOutSeconds)
                    {
                        w_in.Value.Close();
                        w_outlist.Add(w_in.Key);
                    }
                }
            }
            for (int i = 0; i < w_outlist.Count; i++)
            {
                _ = TCPClientListForTCPMaster.TryRemove(w_outlist[i], out _);
            }
            w_outlist.Clear();
        }

        public async Task CloseAllTimeoutClientsAsync(double timeOutSeconds = TCPClientConectionTimeOut)
        {
            // Runs the synchronous sweep on a thread-pool thread; the task completes when the
            // sweep does and carries any exception it throws.
            await Task.Run(() => CloseAllTimeoutClients(timeOutSeconds));
        }
    }
}
