// Stand-in for a 2600 or 2700 instrument with an AIM autosampler behind it, on one end of a pty
// pair made by socat (socat pty,raw,echo=0,link=A pty,raw,echo=0,link=B); written from what 007's
// Device26002700 sends and parses. The model (2600 or 2700) comes from the command line.
// Instrument frames, ESC '@' 'T' ':' <dev id> ',' <code><data> CR, are answered with a five-byte
// header (ESC '@' 'T' ':' 'R'), then <dev id>,<code>,<body> CR LF:
//   S<n>                      status: S<n>,<values of parameter n>; 1 is the identity (serial from
//                             parameter 97), 5 the heater limits, 20 the AD12 values (2600), 30 a
//                             detector frame (2700, 52 bytes as hex); an unknown n gets E01,S<n>
//   P<n>,<v>,...              sets parameter n (read back by S<n>): E00,P<n>
//   A<channel>,<value>,<s>    switches an output to value for s seconds (0: until done): E00,A<ch>
//   D, Z                      done, reset: outputs off, AD24 run ended: E00,D / E00,Z
//   G<n>                      starts an AD24 run of n lines, one a second (G0 ends it): E00,G<n>
//   R<k>                      line k of the run: R<k>,<k>,<10 counts> once measured, R<k>,<k>, before;
//                             E01,R<k> outside the run
// AD24 counts: a baseline of a tenth of full scale plus a peak 4 s into the run whose height
// follows the value of output 1 (heater A or the trap heater) while it is on (150 gives 1 V).
// Autosampler text lines (ending LF): conf_read(model) -> OK(AIM3300), position_read() ->
// OK(x,y,z), move_sample(rack, sample), move_xy(x, y), move_z(z), reset(), set_mat(n),
// set_rack(i, n) -> OK; an unknown command gets ERR(16), a wrong number of values ERR(17).
//   mono Instrument26002700.exe PTY [--model 2600|2700]   (default 2600)

using System.Globalization;
using System.Text;

namespace Instrument26002700
{
    internal static class Program
    {
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private static bool Is2600 = true;
        private static readonly Dictionary<int, string> Parameters = new();
        private static readonly Dictionary<int, (double Value, DateTime Until)> Outputs = new();
        private static DateTime RunStart;
        private static int RunLines;
        private static double X, Y, Z;

        private static int Main(string[] args)
        {
            string pty = null;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--model")
                    Is2600 = args[++i] == "2600";
                else
                    pty = args[i];
            }
            if (pty == null)
            {
                Console.Error.WriteLine("usage: Instrument26002700.exe PTY [--model 2600|2700]");
                return 2;
            }
            Parameters[97] = "0001";
            Parameters[5] = Is2600 ? "32,32,50,50" : "250,300,990,60,0,3600,600";

            using var input = new FileStream(pty, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1);
            using var output = new FileStream(pty, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1);
            Console.WriteLine($"{(Is2600 ? 2600 : 2700)} stand-in with an AIM 3300 on {pty}");
            var pending = new List<byte>();
            var chunk = new byte[256];
            int n;
            while ((n = input.Read(chunk, 0, chunk.Length)) > 0)
            {
                pending.AddRange(chunk.Take(n));
                // A frame starts with ESC and ends with CR; anything else is an autosampler line up to LF.
                while (pending.Count > 0)
                {
                    bool frame = pending[0] == 27;
                    int end = pending.IndexOf(frame ? (byte)13 : (byte)10);
                    if (end < 0)
                        break;
                    string text = Encoding.ASCII.GetString(pending.GetRange(0, end).ToArray()).Trim('\r');
                    pending.RemoveRange(0, end + 1);
                    string reply = frame ? Frame(text) : text.Trim().Length > 0 ? Sampler(text.Trim()) + "\n" : null;
                    if (reply == null)
                        continue;
                    Console.WriteLine($"{text.TrimStart('\x1b')} -> {reply.Trim().TrimStart('\x1b')}");
                    byte[] bytes = Encoding.ASCII.GetBytes(reply);
                    output.Write(bytes, 0, bytes.Length);
                    output.Flush();
                }
            }
            return 0;
        }

        /// <summary>Answers one instrument frame (without its CR); null when it is not one.</summary>
        private static string Frame(string text)
        {
            int comma = text.IndexOf(',');
            if (!text.StartsWith("\x1b@T:") || comma < 0 || comma + 1 >= text.Length)
                return null;
            string id = text.Substring(4, comma - 4), code = text.Substring(comma + 1, 1), data = text.Substring(comma + 2);
            string[] values = data.Split(',');
            string body = null;
            int.TryParse(values[0], NumberStyles.Integer, Inv, out int number);
            DateTime now = DateTime.Now;
            switch (code)
            {
                case "S" when Status(number, now) is string status:
                    body = status;
                    break;
                case "P" when values.Length > 1:
                    Parameters[number] = string.Join(",", values.Skip(1));
                    break;
                case "A" when values.Length == 3 && double.TryParse(values[1], NumberStyles.Float, Inv, out double value)
                              && int.TryParse(values[2], out int seconds):
                    Outputs[number] = (value, seconds == 0 ? DateTime.MaxValue : now.AddSeconds(seconds));
                    break;
                case "D":
                case "Z":
                    Outputs.Clear();
                    RunLines = 0;
                    break;
                case "G":
                    RunStart = now;
                    RunLines = number;
                    break;
                case "R" when number >= 1 && number <= RunLines:
                    body = (now - RunStart).TotalSeconds < number ? $"{number}," :
                        $"{number}," + string.Join(",", Enumerable.Range(0, 10).Select(j => Counts(number - 1 + j / 10.0, now)));
                    break;
                default:
                    return Reply(id, "E01", code + data);
            }
            return body == null ? Reply(id, "E00", code + values[0]) : Reply(id, code + values[0], body);
        }

        private static string Reply(string id, string code, string body) => $"\x1b@T:R{id},{code},{body}\r\n";

        private static string Status(int number, DateTime now)
        {
            switch (number)
            {
                case 1:
                    return Is2600 ? $"{Parameters[97]},1.2022.1,26,27" : $"{Parameters[97]},1.05,27,27,2700,2700,3,2";
                case 20 when Is2600:
                    // Raw AD12: MFC level, -, -, pump speed, pump current, lamp temperature, lamp intensity, lamp drive.
                    int mfc = (int)Output(12, now), pump = (int)Output(11, now);
                    return $"{mfc},0,0,{pump},{pump / 4},2000,{(int)(Volts(now) * 819)},2048";
                case 30 when !Is2600:
                    var frame = new byte[52];
                    frame[0] = 68;
                    frame[1] = 47;
                    uint signal = (uint)(Volts(now) / 4.096 * 3.75 * 1024 * 1024 * 2);
                    frame[7] = (byte)signal;
                    frame[8] = (byte)(signal >> 8);
                    frame[9] = (byte)(signal >> 16);
                    frame[50] = (byte)frame.Take(50).Sum(b => b);
                    return "52," + string.Join(",", frame.Select(b => b.ToString("X2")));
                default:
                    return Parameters.TryGetValue(number, out string values) ? values : null;
            }
        }

        private static double Output(int channel, DateTime now) =>
            Outputs.TryGetValue(channel, out var o) && o.Until > now ? o.Value : 0;

        /// <summary>The detector in volts, t seconds into the run.</summary>
        private static double Volts(double t, DateTime now)
        {
            double peak = t / 4 * Math.Exp(1 - t / 4);
            return 0.1 * (Is2600 ? 5.0 : 4.095) + Output(1, now) / 150 * peak;
        }

        private static double Volts(DateTime now) => Volts(RunLines > 0 ? (now - RunStart).TotalSeconds : 0, now);

        private static long Counts(double t, DateTime now) =>
            (long)(Volts(t, now) * (Is2600 ? 0x4000000 / 5.0 : 0x780000 / 4.095));

        /// <summary>Answers one autosampler command line.</summary>
        private static string Sampler(string line)
        {
            int open = line.IndexOf('(');
            if (open < 1 || !line.EndsWith(")"))
                return "ERR(16)";
            string name = line.Substring(0, open), inner = line.Substring(open + 1, line.Length - open - 2);
            double[] v = inner.Length == 0 ? new double[0] : inner.Split(',').Select(s => double.TryParse(s, NumberStyles.Float, Inv, out double d) ? d : double.NaN).ToArray();
            int wanted;
            switch (name)
            {
                case "conf_read": return inner == "model" ? "OK(AIM3300)" : "ERR(17)";
                case "position_read": wanted = 0; break;
                case "reset": wanted = 0; break;
                case "move_z": wanted = 1; break;
                case "set_mat": wanted = 1; break;
                case "move_sample": wanted = 2; break;
                case "move_xy": wanted = 2; break;
                case "set_rack": wanted = 2; break;
                default: return "ERR(16)";
            }
            if (v.Length != wanted || v.Any(double.IsNaN))
                return "ERR(17)";
            switch (name)
            {
                case "position_read": return string.Format(Inv, "OK({0},{1},{2})", X, Y, Z);
                case "reset": X = Y = Z = 0; break;
                case "move_z": Z = v[0]; break;
                case "move_sample":
                case "move_xy": X = v[0]; Y = v[1]; break;
            }
            return "OK";
        }
    }
}
