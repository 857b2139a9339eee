namespace WelmeTia.IO.TCP
{
    /// <summary>
    /// A client accepted by TCPServer.
    /// </summary>
    public class NewConnectionComingEventArgs : EventArgs
    {
        public TCPIncomingConnection? ClientSocket { get; set; }
    }

    /// <summary>
    /// Bytes received from (or sent to) a peer.
    /// </summary>
    public class DataComingEventArgs : EventArgs
    {
        public byte[] Data { get; set; } = Array.Empty<byte>();
    }

    /// <summary>
    /// The incoming connection whose receive or send failed.
    /// </summary>
    public class ClientFailedEventArgs : EventArgs
    {
        public Guid DeviceID { get; set; }
    }
}
