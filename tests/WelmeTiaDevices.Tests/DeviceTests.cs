/*
 * Checks Device26002700 without a connected port. A 2700 board detector frame split across two
 * reads must be rebuilt into one signal. A port-less device must report failure yet still raise
 * status events, and a RunSequence must share its auto sampler with the device.
 */
using System.Collections.Generic;
using WelmeTia.Devices;
using WelmeTia.Devices.AS;
using WelmeTia.Devices.Sequence;
using Xunit;

namespace WelmeTiaDevices.Tests
{
    public class DeviceTests
    {
        /// <summary>
        /// Subclassed only to expose the count of the board readings queue, which is checked after
        /// polling stops.
        /// </summary>
        class Device2700 : Device26002700
        {
            public Device2700() : base(Types.InstrumentTypeOf26002700.Instrument2700) { }
            public int Queued => ReadingsOf2700BoardQueue.Count;
        }

        [Fact]
        public void DetectorFramesAreRebuiltFromPieces()
        {
            var device = new Device2700();
            var signals = new List<double>();
            device.OnReceived2700BoardData += (s, e) => signals.Add(e.DataPoint);
            var frame = FrameTests.DetectorFrame(0x78);

            // Noise, then a header with fewer than 52 bytes queued: the frame completes on the next read.
            var first = new byte[31];
            // Byte 0 is noise before the header; the rest of the first buffer is the frame's first
            // 30 bytes.
            first[0] = 5;
            System.Array.Copy(frame, 0, first, 1, 30);
            device.Process2700BoardFrame(first, true);
            // The second buffer carries the remaining 22 frame bytes followed by 30 zero bytes.
            var rest = new byte[52];
            System.Array.Copy(frame, 30, rest, 0, 22);
            device.Process2700BoardFrame(rest, true);
            // Exactly one point is raised, and the 0x78 signal byte gives 4.096, the value
            // FrameTests checks for the same frame.
            Assert.Equal(new List<double> { 4.096 }, signals);

            // Stopping polling leaves nothing queued.
            Assert.True(device.StopAD24Polling(false));
            Assert.Equal(0, device.Queued);
        }

        [Fact]
        public void DeviceWithoutPortReportsFailures()
        {
            var device = new Device26002700(Types.InstrumentTypeOf26002700.Instrument2600);
            // Without Connect, reading the 2600 EEPROM settings returns false.
            Assert.False(device.GetEEPROMSettings2600(out _));

            ReceivedStatusReturnEventArgs status = null;
            device.OnReceivedStatusReturn += (s, e) => status = e;
            // The parameter number given here reaches the OnReceivedStatusReturn handler
            // unchanged.
            device.RaiseStatusReturnEvent(new byte[] { 49 }, null, 20, true, Types.InstrumentTypeOf26002700.Instrument2600);
            Assert.Equal(20, status.ParameterNumber);
        }

        [Fact]
        public void RunAndDeviceShareTheAutoSampler()
        {
            var device = new Device26002700(Types.InstrumentTypeOf26002700.Instrument2700);
            var sampler = AutoSamplerFactory.Create(AutoSampler.AutoSamplerModel.AIM3300,
                new[] { Rack.AutoSamplerRackType.Standards_AIM3300_1_By_6 }, new[] { Rack.AutoSamplerRackType.Original_3_By_7 });
            // Constructing the RunSequence hands the sampler to the device.
            var run = new RunSequence(Types.InstrumentTypeOf26002700.Instrument2700, device, sampler, new SamplePosition(1, 1));
            Assert.Same(sampler, device.AutoSamplerDevice);
            Assert.True(run.IsConnectedToAutoSampler);
        }
    }
}
