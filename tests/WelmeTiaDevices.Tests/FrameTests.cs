/*
 * Checks the 2700 board and status frame classes. It builds a write frame and parses a 52-byte
 * detector frame with its checksum. It parses comma-separated status replies into fields and turns
 * settings back into text. One test switches the current culture to de-DE to show that commands
 * and written-back values keep a decimal point, and one round-trips PWM heater limits through
 * GetParameterValues.
 */
using System.Globalization;
using System.Text;
using WelmeTia.Devices;
using WelmeTia.Devices.AS;
using WelmeTia.Devices.DataFrame;
using Xunit;

namespace WelmeTiaDevices.Tests
{
    public class FrameTests
    {
        // A 52-byte detector frame: header 68, length 47, signal in bytes 7-9, checksum in byte 50.
        internal static byte[] DetectorFrame(byte signalHigh)
        {
            var frame = new byte[52];
            frame[0] = 68;
            frame[1] = 47;
            frame[9] = signalHigh;
            // Byte 50 is the sum of bytes 0-49 kept to one byte; with signal byte 0x78 it is 68 +
            // 47 + 120 = 235.
            for (int i = 0; i < 50; i++) frame[50] += frame[i];
            return frame;
        }

        [Fact]
        public void BoardFramesBuildAndParseTheirLayouts()
        {
            var write = new WriteFrameOf2700Board(Types.BoardADCType.Old) { SetPmtGainInt = 1000 };
            // Gain 1000 appears as 0xE8, 0x03, its low byte first.
            Assert.Equal(new byte[] { 0x43, 0x04, 0x00, 0x01, 0xE8, 0x03, 0x00, 0x33, 0x45 }, write.Output);

            var read = new ReadFrameOf2700Board(Types.BoardADCType.Old);
            Assert.True(read.InputRawData(DetectorFrame(0x78)));
            // 0x78 in byte 9 is the top byte of the 24-bit signal: 0x780000 = 7864320.
            Assert.Equal(7864320u, read.DetectorSignalUInteger);
            Assert.Equal(4.096, read.DetectorSignalDouble, 6);
            var bad = DetectorFrame(0x78);
            // A checksum off by one rejects the frame.
            bad[50]++;
            Assert.False(read.InputRawData(bad));
            Assert.False(read.InputHexStringArray(Enumerable.Repeat("1F", 10).ToArray()));
            // Rejected input leaves the last good reading in place.
            Assert.Equal(7864320u, read.DetectorSignalUInteger);
        }

        [Fact]
        public void StatusReturnsParseTheReplyFields()
        {
            // Eight comma-separated fields, with the serial number first and the protocol version
            // last; two fields are not valid.
            var general = new StatusReturn2700_01_GeneralDevice("1234,1.05,27,0,A,B,3,2");
            Assert.True(general.IsValid());
            Assert.Equal("1234", general.HardwareSerialNumber);
            Assert.Equal("2", general.ProtocolVersion);
            Assert.False(new StatusReturn2700_01_GeneralDevice("1234,1.05").IsValid());

            // Twenty-five fields; the asserts read positions 0, 6, 10 and 11.
            var values = "150.5,200,300,45,01,1,1200,900,0,0,1.25,OK,12.5,1.1,40.5,100,1.01,1.02,1.03,0,2.5,230.1,22.5,0.1,00.0";
            var ad12 = new StatusReturn2700_20_AD12ReturnAllProcessValue(values);
            Assert.True(ad12.IsValid());
            Assert.Equal(150.5, ad12.TrapHeatrerTemperature);
            Assert.Equal(1200, ad12.CoolingFanSpeed);
            Assert.Equal(1.25, ad12.PMTSignal);
            Assert.Equal("OK", ad12.DetectorLampStatus);
        }

        [Fact]
        public void SetpointsAndWriteBackValuesKeepTheirPointUnderACommaCulture()
        {
            var culture = CultureInfo.CurrentCulture;
            // de-DE writes a comma as decimal separator, so formatting that followed the current
            // culture would show here; the finally block restores the thread's culture for later
            // tests.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                // Twenty-five zeros make a parseable idle state before the trap heater value is
                // set.
                var idle = new StatusReturn2700_08_IdleState(string.Join(",", Enumerable.Repeat("0", 25))) { TrapHeaterIdleTemperature_Display = 150.5 };
                Assert.Equal("150.5", idle.GetParameterValues()[0]);
                var device = new Device26002700(Types.InstrumentTypeOf26002700.Instrument2700);
                var command = device.Activate2700Heater1To4Command(device.CurrentDevId, Types.ActivateChannelListOf2700.TrapHeater, 150.5, 60);
                // The command ends with the temperature and the time once any trailing CR/LF is
                // trimmed.
                Assert.EndsWith(",150.5,60", Encoding.ASCII.GetString(command).TrimEnd('\r', '\n'));
                var sampler = AutoSamplerFactory.Create(AutoSampler.AutoSamplerModel.AIM3300,
                    new[] { Rack.AutoSamplerRackType.Standards_AIM3300_1_By_6 }, new[] { Rack.AutoSamplerRackType.Original_3_By_7 });
                Assert.True(sampler.ParsePositionReadResponse(Encoding.ASCII.GetBytes("OK(10.5,20,40)\r"), out var position, out _, out _, out _));
                Assert.Equal(10.5, position.X);
                Assert.StartsWith("move_xy(10.5, 20)", sampler.GetCommandMoveToXYPosition(position).StringCommand);
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void EepromSettingsRoundTripThroughParameterValues()
        {
            var limits = new StatusReturn2600_05_PWMHeaterMaxLimits("100,200,60,70");
            // 5000 is set on heater A's time but comes back as 3000, while the values parsed from
            // the text come back unchanged.
            limits.MaxHeaterATime_Display = 5000;
            var back = new StatusReturn2600_05_PWMHeaterMaxLimits(string.Join(",", limits.GetParameterValues()));
            Assert.True(back.IsValid());
            Assert.Equal(3000, back.MaxHeaterATime_Display);
            Assert.Equal(200, back.MaxHeaterBTime_Display);
            Assert.Equal(70, back.HeaterB_ActiveTriggerLevel_Display);
        }
    }
}
