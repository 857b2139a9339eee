/*
 * Exercises ModbusViaTCP as a relay between a master and a slave over loopback TCP, and
 * ModbusMessage's frame decoding. ModbusRelayTests runs a minimal slave on a background thread
 * that answers function 3 requests and points the relay's master side at it. It then starts the
 * relay's server on a free port and sends one read from a TcpClient master. The tests check the
 * reply bytes, the request/response pair the relay queued and the relay's link map.
 * ModbusFrameTests builds frames by hand and checks how address offsets and byte-order settings
 * turn them into the standard form held in SendingMessage.
 */
using System.Net;
using System.Net.Sockets;
using System.Threading;
using WelmeTia.Modbus;
using Xunit;

namespace WelmeTia.Tests;

public sealed class ModbusRelayTests : IDisposable
{
    /// <summary>
    /// Port 0 lets the OS pick a free port, which the constructor reads back and hands to the relay
    /// as the slave's address.
    /// </summary>
    private readonly TcpListener _slave = new(IPAddress.Loopback, 0);
    private readonly ModbusViaTCP _relay = new();
    private TcpClient? _slaveLink;

    public ModbusRelayTests()
    {
        _slave.Start();
        _relay.TCPMasterRemoteIP = IPAddress.Loopback;
        _relay.TCPMasterRemotePort = (ushort)((IPEndPoint)_slave.LocalEndpoint).Port;
        // A background thread does not keep the test process alive if the link is still open when
        // a test ends.
        new Thread(ServeHoldingRegisters) { IsBackground = true }.Start();
    }

    public void Dispose()
    {
        _relay.Dispose();
        _slaveLink?.Close();
        _slave.Stop();
    }

    /// <summary>A Modbus TCP slave answering function 3: holding register n holds n.</summary>
    private void ServeHoldingRegisters()
    {
        try
        {
            // Only one connection is accepted, the relay's link to the slave;
            // AClosedSlaveLinkLeavesTheRelayMaps closes it through _slaveLink.
            _slaveLink = _slave.AcceptTcpClient();
            var stream = _slaveLink.GetStream();
            var request = new byte[12];
            // Each request is read as one 12-byte function 3 frame; a read returning any other
            // count, such as 0 when the link closes, ends the loop.
            while (stream.Read(request, 0, 12) == 12)
            {
                // Bytes 8-9 hold the start address, and only byte 11, the low byte of the register
                // count, is read.
                int address = request[8] << 8 | request[9], count = request[11];
                var reply = new byte[9 + 2 * count];
                Array.Copy(request, reply, 8);
                // The reply keeps the request's bytes 0-7, and its length field covers unit,
                // function, byte count and 2 bytes per register: for address 4 and count 2 that is
                // 3 + 4 = 7, giving the 13-byte reply 0,7,0,0,0,7,1,3,4,0,4,0,5.
                reply[5] = (byte)(3 + 2 * count);
                reply[8] = (byte)(2 * count);
                // Each register's high byte stays 0 and its low byte is its own address, which is
                // what makes register n hold n.
                for (var i = 0; i < count; i++) reply[10 + 2 * i] = (byte)(address + i);
                stream.Write(reply, 0, reply.Length);
            }
        }
        catch (Exception) { /* the link was closed */ }
    }

    private ushort StartRelayOnAFreePort()
    {
        // A listener on port 0 is started and stopped only to learn a port the OS considers free,
        // and the relay's server is then started on that port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = (ushort)((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Assert.True(_relay.StartTCPServer(IPAddress.Loopback, port, 2048, 10));
        return port;
    }

    /// <summary>A master reads holding registers 4 and 5 through the relay.</summary>
    private static byte[] ReadRegistersThroughRelay(ushort port)
    {
        using var master = new TcpClient();
        master.Connect(IPAddress.Loopback, port);
        // The timeout makes a reply that never comes fail the test with an exception instead of
        // hanging it.
        master.ReceiveTimeout = 5000;
        var stream = master.GetStream();
        // Transaction 7, protocol 0, length 6, unit 1, function 3, start address 4, two registers.
        stream.Write(new byte[] { 0, 7, 0, 0, 0, 6, 1, 3, 0, 4, 0, 2 }, 0, 12);
        var reply = new byte[13];
        // TCP may deliver the reply in pieces, so Read is repeated until all 13 bytes are in or a
        // read returns 0.
        for (int n = 0, got = 1; n < reply.Length && got > 0; n += got) got = stream.Read(reply, n, reply.Length - n);
        return reply;
    }

    internal static bool WaitFor(Func<bool> condition, int ms = 8000)
    {
        // Polls every 50 ms until the condition holds or about ms milliseconds of sleep have
        // passed, then returns one last evaluation, so a condition that turns true at the deadline
        // still counts.
        for (var t = 0; t < ms && !condition(); t += 50) Thread.Sleep(50);
        return condition();
    }

    [Fact]
    public void RelaysARequestToTheSlaveAndItsReplyBackLoggedAsOneSession()
    {
        var port = StartRelayOnAFreePort();

        Assert.Equal(new byte[] { 0, 7, 0, 0, 0, 7, 1, 3, 4, 0, 4, 0, 5 }, ReadRegistersThroughRelay(port));

        ModbusMessage? request = null, response = null;
        // The relay queues the request first and its response second; PeekMessage by the request's
        // IndexKey returns the entry holding that same response object, showing the two were
        // paired.
        Assert.True(_relay.ModbusComm.DequeueAMessage(ref request));
        Assert.True(_relay.ModbusComm.DequeueAMessage(ref response));
        Assert.Equal((4, 2), (request!.Message.DataAddress, request.Message.TotalNumberOfRequestData));
        Assert.Equal(new byte[] { 0, 4, 0, 5 }, response!.Message.RespondDataBody);
        Assert.Same(response, _relay.ModbusComm.PeekMessage(request.IndexKey).Response);
    }

    [Fact]
    public void AClosedSlaveLinkLeavesTheRelayMaps()
    {
        // After one relayed read the relay holds exactly one master link for its client; closing
        // the slave's end must remove it.
        ReadRegistersThroughRelay(StartRelayOnAFreePort());
        Assert.Single(_relay.TCPMasterListForClient);

        // The slave thread sets _slaveLink before it can answer, so it is non-null once a reply
        // has come back.
        _slaveLink!.Close();

        Assert.True(WaitFor(() => _relay.TCPMasterListForClient.IsEmpty));
    }

    [Fact]
    public void AServerBuiltByStartTCPServerRelaysToo()
    {
        // With TCPServer cleared, StartTCPServer has to build the server itself; byte 12 of the
        // reply is the low byte of register 5.
        _relay.TCPServer = null;
        var port = StartRelayOnAFreePort();

        Assert.Equal(5, ReadRegistersThroughRelay(port)[12]);
    }
}

public class ModbusFrameTests
{
    /// <summary>
    /// Default settings, the standard form that every parsed frame is converted to.
    /// </summary>
    private static readonly ModbusEndiannessAndAddressOffset Standard = new();

    /// <summary>
    /// Parse fixes the names and the last setting; the tests pass byte-order settings as body and
    /// offset settings as address.
    /// </summary>
    private static ModbusMessage Parse(byte[] frame, ModbusMessage.ModbusMessageType type, ModbusEndiannessAndAddressOffset body, ModbusEndiannessAndAddressOffset address)
        => new(frame, DateTime.Now, type, body, "src", "dest", address, Standard);

    [Fact]
    public void DecodesFramesAndConvertsOffsetsAndByteOrderToStandard()
    {
        var offsets = new ModbusEndiannessAndAddressOffset();
        // With these offsets the request's address 0x9C45, that is 40005, decodes to 4 and is
        // written back as 0,4 in SendingMessage.
        offsets.SetDefaultModbusSettingForResponse();
        var swapped = new ModbusEndiannessAndAddressOffset { Endianness = ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian };

        var request = Parse(new byte[] { 0, 1, 0, 0, 0, 6, 9, 3, 0x9C, 0x45, 0, 2 }, ModbusMessage.ModbusMessageType.Request, Standard, offsets).Message;
        // Under InsideLittleEndian each register's two bytes are swapped in SendingMessage, while
        // RespondDataBody keeps them as received.
        var response = Parse(new byte[] { 0, 1, 0, 0, 0, 7, 9, 3, 4, 0x34, 0x12, 0x78, 0x56 }, ModbusMessage.ModbusMessageType.Response, swapped, Standard).Message;
        // Seven bytes end after the unit id, with no function code, and are typed WrongResponse.
        var tooShort = Parse(new byte[] { 0, 1, 0, 0, 0, 2, 9 }, ModbusMessage.ModbusMessageType.Response, Standard, Standard).Message;

        Assert.Equal((9, 3, 4, 2), (request.UnitID, request.FuncCode, request.DataAddress, request.TotalNumberOfRequestData));
        Assert.Equal(new byte[] { 0, 4 }, request.SendingMessage.Skip(8).Take(2));
        Assert.Equal(new byte[] { 0x12, 0x34, 0x56, 0x78 }, response.SendingMessage.Skip(9));
        Assert.Equal(new byte[] { 0x34, 0x12, 0x78, 0x56 }, response.RespondDataBody);
        Assert.Equal(ModbusMessage.ModbusMessageType.WrongResponse, tooShort.MessageType);
        Assert.Equal(new ushort[] { 0x1234, 0x5678 }, Utilities_Modbus.BytesToUShortsForImcompatibleModbus(new byte[] { 0x34, 0x12, 0x78, 0x56 }, swapped));
    }

    [Fact]
    public void AWriteMultipleRequestKeepsItsByteCountWhenItsDataIsSwapped()
    {
        var swapped = new ModbusEndiannessAndAddressOffset { Endianness = ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian };
        // Function 0x10 writing two registers from address 0: byte 12 is the byte count 4,
        // followed by four data bytes.
        var frame = new byte[] { 0, 1, 0, 0, 0, 11, 1, 0x10, 0, 0, 0, 2, 4, 0x34, 0x12, 0x78, 0x56 };

        var request = Parse(frame, ModbusMessage.ModbusMessageType.Request, swapped, Standard).Message;

        // Only the data after the byte count is swapped; the count stays 4.
        Assert.Equal(new byte[] { 4, 0x12, 0x34, 0x56, 0x78 }, request.SendingMessage.Skip(12));
    }

    [Fact]
    public void LittleEndianSettingsConvertOnlyTheFieldsAFrameHas()
    {
        ModbusEndiannessAndAddressOffset Little(ModbusEndiannessAndAddressOffset.ModbusEndianness order) => new() { Endianness = order };
        var both = Little(ModbusEndiannessAndAddressOffset.ModbusEndianness.BothLittleEndian);
        var inside = Little(ModbusEndiannessAndAddressOffset.ModbusEndianness.InsideLittleEndian);
        var response = ModbusMessage.ModbusMessageType.Response;

        // Under BothLittleEndian a write-multiple echo still decodes address 5 and count 2, and a
        // one-register read reply keeps its bytes in SendingMessage.
        var writeEcho = Parse(new byte[] { 0, 1, 0, 0, 0, 6, 1, 0x10, 0, 5, 0, 2 }, response, both, Standard).Message;
        var oneRegister = Parse(new byte[] { 0, 1, 0, 0, 0, 5, 1, 3, 2, 0x12, 0x34 }, response, both, Standard).Message;
        // These two pass InsideLittleEndian as the constructor's last argument instead: a function
        // 6 request counts one register, and a read reply with byte count 4 reports 4.
        var writeOne = new ModbusMessage(new byte[] { 0, 1, 0, 0, 0, 6, 1, 6, 0, 5, 1, 2 }, DateTime.Now, ModbusMessage.ModbusMessageType.Request, Standard, "src", "dest", Standard, inside).Message;
        var read = new ModbusMessage(new byte[] { 0, 1, 0, 0, 0, 7, 1, 3, 4, 0, 0x68, 0, 0x69 }, DateTime.Now, response, Standard, "src", "dest", Standard, inside).Message;
        // The function 6 echo has its value 0x0100 swapped to 0,1 while address 3 stays; the
        // function 0x10 echo carries no data and stays 0,5,0,2.
        var writeOneEcho = Parse(new byte[] { 0, 1, 0, 0, 0, 6, 1, 6, 0, 3, 1, 0 }, response, inside, Standard).Message;
        var writeManyEcho = Parse(new byte[] { 0, 1, 0, 0, 0, 6, 1, 0x10, 0, 5, 0, 2 }, response, inside, Standard).Message;

        Assert.Equal((5, 2), (writeEcho.DataAddress, writeEcho.TotalNumberOfResponseData));
        Assert.Equal(new byte[] { 2, 0x12, 0x34 }, oneRegister.SendingMessage.Skip(8));
        Assert.Equal(1, writeOne.TotalNumberOfRequestData);
        Assert.Equal(4, read.TotalNumberOfResponseData);
        Assert.Equal(new byte[] { 0, 3, 0, 1 }, writeOneEcho.SendingMessage.Skip(8));
        Assert.Equal(new byte[] { 0, 5, 0, 2 }, writeManyEcho.SendingMessage.Skip(8));
    }
}
