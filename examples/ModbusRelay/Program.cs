// Example of WelmeTia's Modbus TCP relay on loopback: a master reads two holding registers from a
// tiny slave through ModbusViaTCP, and the request and reply that ModbusComm logged are printed.
using System.Net;
using System.Net.Sockets;
using System.Threading;
using WelmeTia.Modbus;
using WelmeTia.Utilities;

var slave = new TcpListener(IPAddress.Loopback, 0);
slave.Start();
var slaveThread = new Thread(() =>
{
    // The slave answers function 3 with each holding register holding 100 + its address.
    using var link = slave.AcceptTcpClient();
    var stream = link.GetStream();
    var request = new byte[12];
    while (stream.Read(request, 0, request.Length) == request.Length)
    {
        int first = request[8] << 8 | request[9], count = request[11];
        var reply = new byte[9 + 2 * count];
        Array.Copy(request, reply, 7);
        reply[5] = (byte)(3 + 2 * count);
        reply[7] = 3;
        reply[8] = (byte)(2 * count);
        for (var i = 0; i < count; i++) reply[10 + 2 * i] = (byte)(100 + first + i);
        stream.Write(reply, 0, reply.Length);
    }
}) { IsBackground = true };
slaveThread.Start();

using var relay = new ModbusViaTCP
{
    TCPMasterRemoteIP = IPAddress.Loopback,
    TCPMasterRemotePort = (ushort)((IPEndPoint)slave.LocalEndpoint).Port,
};
var probe = new TcpListener(IPAddress.Loopback, 0);
probe.Start();
var relayPort = (ushort)((IPEndPoint)probe.LocalEndpoint).Port;
probe.Stop();
if (!relay.StartTCPServer(IPAddress.Loopback, relayPort, 2048, 10))
{
    Console.WriteLine($"The relay could not listen on 127.0.0.1:{relayPort}.");
    return 1;
}
Console.WriteLine($"Relay on 127.0.0.1:{relayPort} -> slave on {slave.LocalEndpoint}");

using (var master = new TcpClient())
{
    master.Connect(IPAddress.Loopback, relayPort);
    master.ReceiveTimeout = 5000;
    var stream = master.GetStream();
    // Transaction 1, unit 1, function 3: read 2 holding registers from address 4.
    stream.Write(new byte[] { 0, 1, 0, 0, 0, 6, 1, 3, 0, 4, 0, 2 }, 0, 12);
    var answer = new byte[13];
    for (int n = 0, got = 1; n < answer.Length && got > 0; n += got) got = stream.Read(answer, n, answer.Length - n);
    Console.WriteLine($"Master received: {StringTools.ByteArrayToHexString(answer, " ")}");
}

ModbusMessage? message = null;
while (relay.ModbusComm.DequeueAMessage(ref message))
{
    var body = message!.Message;
    Console.WriteLine($"{body.MessageType,-8} {body.Source} -> {body.Destination}  unit {body.UnitID}, function {body.FuncCode} ({Utilities_Modbus.GetModbusFunctionCodeName(body.FuncCode)}), session {message.IndexKey}");
    Console.WriteLine($"         {StringTools.ByteArrayToHexString(body.RawMessage, " ")}");
}
// Closing the relay closes its link to the slave, whose read then ends.
relay.Dispose();
slaveThread.Join(5000);
// The closed links' callbacks end on pool threads, and Mono aborts a pool thread still running at exit.
ThreadPool.GetMaxThreads(out var maxWorkers, out _);
for (var i = 0; i < 100; i++)
{
    ThreadPool.GetAvailableThreads(out var idleWorkers, out _);
    if (idleWorkers == maxWorkers) break;
    Thread.Sleep(10);
}
return 0;
