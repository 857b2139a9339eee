// Stand-in for a 2537 mercury analyser on loopback (127.0.0.1).
// It sends the transmission lines of a text file to each TCP client, one line each LF-terminated,
// with a delay between lines, and reads and ignores what the client sends (the program's
// watchdog byte 0x00). Lines starting "@1130," in the file go out like any other line.
// For the analyser's ancillary values it serves Modbus TCP (function 03 read holding registers,
// 06 write single register, 16 write multiple registers) from a table of holding registers
// (40001-based, any address, 0 until set) that the command line sets and Modbus writes change.
//   mono Analyzer2537.exe FILE [--port 65003] [--delay 1000] [--modbus-port 502] [--reg 40001=123]...

using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Analyzer2537
{
    internal static class Program
    {
        private const int FirstRegister = 40001;
        private static readonly ushort[] Registers = new ushort[65536];
        private static string[] Lines;
        private static int DelayMs = 1000;

        private static int Main(string[] args)
        {
            string file = null;
            int port = 65003, modbusPort = 502;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--delay": DelayMs = int.Parse(args[++i]); break;
                    case "--modbus-port": modbusPort = int.Parse(args[++i]); break;
                    case "--reg":
                        string[] pair = args[++i].Split('=');
                        Registers[int.Parse(pair[0]) - FirstRegister] = unchecked((ushort)int.Parse(pair[1]));
                        break;
                    default: file = args[i]; break;
                }
            }
            if (file == null)
            {
                Console.Error.WriteLine("usage: Analyzer2537.exe FILE [--port 65003] [--delay ms] [--modbus-port 502] [--reg 40001=123]...");
                return 2;
            }
            Lines = File.ReadAllLines(file);

            var lineListener = new TcpListener(IPAddress.Loopback, port);
            var modbusListener = new TcpListener(IPAddress.Loopback, modbusPort);
            lineListener.Start();
            modbusListener.Start();
            Console.WriteLine($"2537 stand-in: {Lines.Length} lines from {file} on 127.0.0.1:{port}, Modbus TCP on 127.0.0.1:{modbusPort}");
            new Thread(() => Accept(modbusListener, ServeModbus)) { IsBackground = true }.Start();
            Accept(lineListener, SendLines);
            return 0;
        }

        private static void Accept(TcpListener listener, Action<NetworkStream> serve)
        {
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() =>
                {
                    using (client)
                    {
                        try { serve(client.GetStream()); }
                        catch (IOException) { }
                    }
                }) { IsBackground = true }.Start();
            }
        }

        /// <summary>Sends every line of the file, then reads until the client closes.</summary>
        private static void SendLines(NetworkStream stream)
        {
            Console.WriteLine("2537 client connected");
            var ignored = new byte[256];
            foreach (string line in Lines)
            {
                Thread.Sleep(DelayMs);
                while (stream.DataAvailable)
                    stream.Read(ignored, 0, ignored.Length);
                byte[] data = Encoding.ASCII.GetBytes(line + "\n");
                stream.Write(data, 0, data.Length);
            }
            Console.WriteLine($"2537 sent {Lines.Length} lines");
            while (stream.Read(ignored, 0, ignored.Length) > 0) { }
            Console.WriteLine("2537 client closed");
        }

        /// <summary>One request per MBAP frame; the reply keeps its transaction and unit IDs.</summary>
        private static void ServeModbus(NetworkStream stream)
        {
            var head = new byte[7];
            while (ReadFull(stream, head))
            {
                var pdu = new byte[Math.Max(0, (head[4] << 8 | head[5]) - 1)];
                if (!ReadFull(stream, pdu))
                    return;
                byte[] reply = Answer(pdu);
                var frame = new byte[7 + reply.Length];
                Array.Copy(head, frame, 7);
                frame[4] = (byte)((reply.Length + 1) >> 8);
                frame[5] = (byte)(reply.Length + 1);
                reply.CopyTo(frame, 7);
                stream.Write(frame, 0, frame.Length);
            }
        }

        private static byte[] Answer(byte[] pdu)
        {
            if (pdu.Length < 5)
                return new byte[] { (byte)((pdu.Length > 0 ? pdu[0] : 0) | 0x80), 3 };
            byte func = pdu[0];
            int start = pdu[1] << 8 | pdu[2];
            int count = pdu[3] << 8 | pdu[4];
            lock (Registers)
            {
                switch (func)
                {
                    case 3:
                        if (count < 1 || count > 125)
                            return new byte[] { 0x83, 3 };
                        if (start + count > Registers.Length)
                            return new byte[] { 0x83, 2 };
                        var read = new byte[2 + 2 * count];
                        read[0] = 3;
                        read[1] = (byte)(2 * count);
                        for (int i = 0; i < count; i++)
                        {
                            read[2 + 2 * i] = (byte)(Registers[start + i] >> 8);
                            read[3 + 2 * i] = (byte)Registers[start + i];
                        }
                        return read;
                    case 6:
                        Write(start, (ushort)count);
                        return pdu.Take(5).ToArray();
                    case 16:
                        // The byte count at pdu[5] is not checked here. The Modbus specification
                        // expects it to equal twice the register count and answers a mismatch with
                        // exception 3.
                        if (count < 1 || count > 123 || pdu.Length < 6 + 2 * count)
                            return new byte[] { 0x90, 3 };
                        if (start + count > Registers.Length)
                            return new byte[] { 0x90, 2 };
                        for (int i = 0; i < count; i++)
                            Write(start + i, (ushort)(pdu[6 + 2 * i] << 8 | pdu[7 + 2 * i]));
                        return pdu.Take(5).ToArray();
                    default:
                        return new byte[] { (byte)(func | 0x80), 1 };
                }
            }
        }

        private static void Write(int index, ushort value)
        {
            Registers[index] = value;
            Console.WriteLine($"Modbus write {index + FirstRegister} = {value}");
        }

        private static bool ReadFull(NetworkStream stream, byte[] buffer)
        {
            for (int done = 0, n; done < buffer.Length; done += n)
                if ((n = stream.Read(buffer, done, buffer.Length - done)) == 0)
                    return false;
            return true;
        }
    }
}
