/*
 * Drives Device26002700 against the Instrument26002700 program over a serial pty pair made by
 * socat, so connecting, identifying, sequences, needle moves and polling all go over a real port.
 * Each test builds a StandIn before Connect: the device opens its COM link, the instrument program
 * its INSTRUMENT link. Every test disconnects in a finally block, so the port is released before
 * the StandIn's Dispose kills both processes and deletes the folder. The tests need socat and mono
 * on the path and the instrument program built in Debug for net48.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using WelmeTia.Devices;
using WelmeTia.Devices.AS;
using WelmeTia.Devices.Sequence;
using Xunit;
using Step = WelmeTia.Devices.Types.Sequence2700CommandType;

namespace WelmeTiaDevices.Tests
{
    /// <summary>
    /// A 2700 on stubs/Instrument26002700 over a socat pty pair; the test process runs with the
    /// pty ioctl shim preloaded (see test.sh), without which Mono's SerialPort cannot open a pty.
    /// </summary>
    public class InstrumentTests
    {
        const Types.InstrumentTypeOf26002700 I2700 = Types.InstrumentTypeOf26002700.Instrument2700;

        /// <summary>socat and the stand-in, with their links in a folder of their own.</summary>
        sealed class StandIn : IDisposable
        {
            /// <summary>
            /// A fresh folder per instance keeps the pty links of different tests apart.
            /// </summary>
            readonly string folder = Path.Combine(Path.GetTempPath(), "instrument-" + Guid.NewGuid().ToString("N"));
            readonly Process socat, instrument;
            public string Port => Path.Combine(folder, "COM");

            public StandIn()
            {
                Directory.CreateDirectory(folder);
                // socat links one end of the pair as COM, the port the device opens, and the other
                // as INSTRUMENT for the instrument program.
                socat = Process.Start("socat", $"pty,raw,echo=0,link={Port} pty,raw,echo=0,link={folder}/INSTRUMENT");
                // The links appear asynchronously; this waits up to 50 x 100 ms = 5 s for the
                // instrument end.
                for (int i = 0; i < 50 && !File.Exists(Path.Combine(folder, "INSTRUMENT")); i++) Thread.Sleep(100);
                // Five levels up from the test output folder, then into the instrument program's
                // Debug net48 build.
                var exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..",
                    "stubs", "Instrument26002700", "bin", "Debug", "net48", "Instrument26002700.exe"));
                // The program is given its port and told to act as a 2700; its output is
                // redirected so its first line can mark that it has started.
                instrument = new Process { StartInfo = new ProcessStartInfo("mono", $"\"{exe}\" {folder}/INSTRUMENT --model 2700") { UseShellExecute = false, RedirectStandardOutput = true } };
                var opened = new ManualResetEventSlim();
                instrument.OutputDataReceived += (s, e) => opened.Set();
                instrument.Start();
                instrument.BeginOutputReadLine();
                // Any output line sets the event; no line within 10 s fails the test.
                Assert.True(opened.Wait(10000));
            }

            public void Dispose()
            {
                // The instrument program is killed before socat, and the folder with its links is
                // deleted last.
                instrument.Kill();
                socat.Kill();
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void InstrumentConnectsIdentifiesAndRunsASequenceToDone()
        {
            using var standIn = new StandIn();
            // The device is created and connected as a 2600; AutoCheckAndSetInstrumentType must
            // detect the 2700 the instrument program was started as.
            var device = new Device26002700(Types.InstrumentTypeOf26002700.Instrument2600);
            try
            {
                Assert.True(device.Connect(Types.InstrumentTypeOf26002700.Instrument2600, standIn.Port));
                Assert.Equal(I2700, device.AutoCheckAndSetInstrumentType());
                Assert.True(device.ReadSerialNumber(out var serial));
                Assert.Equal("0001", serial);

                var sampler = AutoSamplerFactory.Create(AutoSampler.AutoSamplerModel.AIM3300,
                    new[] { Rack.AutoSamplerRackType.Standards_AIM3300_1_By_6 }, new[] { Rack.AutoSamplerRackType.Original_3_By_7 });
                var run = new RunSequence(I2700, device, sampler, new SamplePosition(1, 1));
                run.AddACommand(CommandFactory.Create(I2700, (int)Step.AutoSamplerMove, "-2", "", 0, 1));
                run.AddACommand(CommandFactory.Create(I2700, (int)Step.TrapOvenTemp, "150", "", 0, 5));
                run.AddACommand(CommandFactory.Create(I2700, (int)Step.AD24Start, "", "", 0, 4));
                run.AddACommand(CommandFactory.Create(I2700, (int)Step.AutoSamplerMove, "0", "", 4, 5));
                // The status check must report an auto sampler attached before the sequence
                // starts.
                Assert.True(device.CheckInstrumentStatus(out bool hasSampler, out _));
                Assert.True(hasSampler);

                var readings = new List<double>();
                var frames = 0;
                var infos = new List<InformationEventArgs>();
                device.OnReceivedAD24Data += (s, e) => { lock (readings) readings.AddRange(e.Data); };
                device.OnReceived2700BoardData += (s, e) => Interlocked.Increment(ref frames);
                device.OnInformationEvent += (s, e) => { lock (infos) infos.Add(e); };
                var ended = false;
                run.OnSequenceEnded += (s, e) => ended = true;
                Assert.True(run.StartSequence(Types.MFCType.MFC500, false, false));
                // Polls for the end of the sequence every 20 ms for up to 30 s, calling
                // Application.DoEvents each time so Windows Forms messages queued on this thread
                // are processed while it waits.
                for (var deadline = DateTime.Now.AddSeconds(30); !ended && DateTime.Now < deadline; Thread.Sleep(20))
                    Application.DoEvents();

                Assert.True(ended);
                // No information event may be an error; one must come from an auto sampler move,
                // and the last must be the Done command's success report.
                Assert.DoesNotContain(infos, i => i.IsErrorMessage);
                Assert.Contains(infos, i => i.CommType == Types.CommandTypeOf26002700.AS_MoveCommand);
                Assert.Equal(Types.CommandTypeOf26002700.DoneCommand, infos.Last().CommType);
                Assert.StartsWith("Succeeded to initialize device", infos.Last().Info);
                // The counts follow the trap heater switched on at the start: rising to its peak.
                Assert.NotEmpty(readings);
                Assert.True(readings.Last() > readings.First());
                Assert.True(frames > 0);
            }
            finally
            {
                // Disconnect runs even when an assert fails, releasing the port before the using
                // declaration disposes the StandIn.
                device.Disconnect();
            }
        }

        [Fact]
        public void TheNeedleMovesAndReadsItsPositionWithDecimalPointsUnderACommaCulture()
        {
            using var standIn = new StandIn();
            var device = new Device26002700(I2700);
            var culture = CultureInfo.CurrentCulture;
            // The comma culture checks that commands to the sampler and its position reply keep
            // decimal points.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                Assert.True(device.Connect(I2700, standIn.Port));
                device.SetAutoSampler(AutoSamplerFactory.Create(AutoSampler.AutoSamplerModel.AIM3300,
                    new[] { Rack.AutoSamplerRackType.Standards_AIM3300_1_By_6 }, new[] { Rack.AutoSamplerRackType.Syrelor_3_By_8 }));
                // The wash station is read at (0,0,0) first; the sample lies at its rack offsets from it.
                Assert.True(device.SendASMoveCommand(new SamplePosition(1, 1), out _));
                Assert.True(device.SendASReadPositionCommand(out _, out var position));
                // Sample 1 of the 3 x 8 rack lies at its x offset from the wash station, compared
                // to six decimal places.
                Assert.Equal(WelmeTia.Utilities.AutoSamplerTools.Syrelor_3_By_8_Rack_SampleXPos(1, 1), position.X, 6);
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
                device.Disconnect();
            }
        }

        [Fact]
        public void StoppingPollingDuringALineReadLeavesThePortToDone()
        {
            using var standIn = new StandIn();
            var device = new Device26002700(I2700);
            try
            {
                Assert.True(device.Connect(I2700, standIn.Port));
                var lineRead = new ManualResetEventSlim();
                // Watches outgoing frames for an 'R' at index 7, the line read, and signals once
                // one is sent.
                device.OnRawDataCommunicating += (s, e) =>
                {
                    var body = e.rawCommunition.CommunicationBody;
                    if (e.rawCommunition.CommunicationDirection == Types.CommunicationDirection.OUT && body.Length > 7 && body[7] == 'R')
                        lineRead.Set();
                };
                Assert.True(device.StartAD24Polling(false, false));
                Assert.True(lineRead.Wait(5000));
                // The 2700's reply to the line read is in, while the read waits its 200 ms.
                Thread.Sleep(50);
                // Polling stops while that read is still waiting; the Done command must still
                // succeed, which shows the port is left usable.
                device.StopAD24Polling(false);
                Assert.True(device.SendDoneCommand(device.CurrentDevId, I2700));
            }
            finally
            {
                device.Disconnect();
            }
        }
    }
}
