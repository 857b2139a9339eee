// Stand-in for the 1130/1135 temperature and flow controllers: a Modbus RTU slave on one end of
// a pty pair made by socat (socat pty,raw,echo=0,link=A pty,raw,echo=0,link=B).
// It answers function 03 (read holding registers) and 06 (write single register) for slaves
// 11-14 (1130 denuder, sample line, external heater, case), 19 (1130 flow) and 21-23 (1135
// particulate, pyrolizer, case) on registers 40029 (process value), 40128 and 40130 (setpoints 1
// and 2), 40796 (control mode), 43841 and 44097 (setpoint function), keeping what is written.
// Values are UInt16: deg C x10, sL/min x1000 (slave 19). Other registers answer exception 02,
// other functions exception 01; other slaves get no answer.
//   mono Sensors1130.exe PTY [--pv SLAVE=VALUE]...   (VALUE in deg C or sL/min, e.g. --pv 11=80.5)

namespace Sensors1130
{
    internal static class Program
    {
        private static readonly int[] Slaves = { 11, 12, 13, 14, 19, 21, 22, 23 };
        private static readonly int[] Addresses = { 40029, 40128, 40130, 40796, 43841, 44097 };
        private static readonly Dictionary<(int Slave, int Address), ushort> Registers = new();

        private static int Main(string[] args)
        {
            foreach (int slave in Slaves)
                foreach (int address in Addresses)
                    Registers[(slave, address)] = 0;

            string pty = null;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--pv")
                {
                    string[] pair = args[++i].Split('=');
                    int slave = int.Parse(pair[0]);
                    double factor = slave == 19 ? 1000 : 10;
                    Registers[(slave, 40029)] = (ushort)Math.Round(double.Parse(pair[1], System.Globalization.CultureInfo.InvariantCulture) * factor);
                }
                else
                    pty = args[i];
            }
            if (pty == null)
            {
                Console.Error.WriteLine("usage: Sensors1130.exe PTY [--pv SLAVE=VALUE]...");
                return 2;
            }

            using var input = new FileStream(pty, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1);
            using var output = new FileStream(pty, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1);
            Console.WriteLine($"1130/1135 stand-in: Modbus RTU slaves {string.Join(",", Slaves)} on {pty}");
            var pending = new List<byte>();
            var chunk = new byte[256];
            int n;
            while ((n = input.Read(chunk, 0, chunk.Length)) > 0)
            {
                pending.AddRange(chunk.Take(n));
                // A request is 8 bytes, or 9 plus its byte count for functions 15 and 16; a frame
                // whose CRC fails loses its first byte until the stream is in step again.
                while (pending.Count >= 8)
                {
                    int length = pending[1] == 15 || pending[1] == 16 ? 9 + pending[6] : 8;
                    if (pending.Count < length)
                        break;
                    byte[] frame = pending.GetRange(0, length).ToArray();
                    if (Crc(frame, length - 2) != (frame[length - 2] | frame[length - 1] << 8))
                    {
                        pending.RemoveAt(0);
                        continue;
                    }
                    pending.RemoveRange(0, length);
                    byte[] reply = Answer(frame);
                    if (reply == null)
                        continue;
                    ushort crc = Crc(reply, reply.Length);
                    reply = reply.Concat(new[] { (byte)crc, (byte)(crc >> 8) }).ToArray();
                    output.Write(reply, 0, reply.Length);
                    output.Flush();
                }
            }
            return 0;
        }

        private static byte[] Answer(byte[] frame)
        {
            byte slave = frame[0], func = frame[1];
            if (!Slaves.Contains(slave))
                return null;
            int address = (frame[2] << 8 | frame[3]) + 40001;
            int value = frame[4] << 8 | frame[5];
            switch (func)
            {
                case 3:
                    if (value < 1 || value > 125)
                        return new byte[] { slave, 0x83, 3 };
                    var read = new List<byte> { slave, 3, (byte)(2 * value) };
                    for (int i = 0; i < value; i++)
                    {
                        if (!Registers.TryGetValue((slave, address + i), out ushort word))
                            return new byte[] { slave, 0x83, 2 };
                        read.Add((byte)(word >> 8));
                        read.Add((byte)word);
                    }
                    return read.ToArray();
                case 6:
                    if (!Registers.ContainsKey((slave, address)))
                        return new byte[] { slave, 0x86, 2 };
                    Registers[(slave, address)] = (ushort)value;
                    Console.WriteLine($"slave {slave}: {address} = {value}");
                    return frame.Take(6).ToArray();
                default:
                    return new byte[] { slave, (byte)(func | 0x80), 1 };
            }
        }

        /// <summary>CRC-16/Modbus: polynomial 0xA001 reflected, start 0xFFFF; sent low byte first.</summary>
        private static ushort Crc(byte[] data, int length)
        {
            ushort crc = 0xFFFF;
            for (int i = 0; i < length; i++)
            {
                crc ^= data[i];
                for (int bit = 0; bit < 8; bit++)
                    crc = (crc & 1) != 0 ? (ushort)(crc >> 1 ^ 0xA001) : (ushort)(crc >> 1);
            }
            return crc;
        }
    }
}
