/*
 * Checks that AutoSamplerFactory builds each model's mat and that the resulting AutoSampler turns
 * sample positions into needle commands and parses its replies. Every sampler gets one AIM3300
 * standards rack plus the sample racks a test names. Rack 0 positions pass through as given and
 * sample racks go through their rack's numbering. An oversize rack is reached by x/y offsets from
 * a wash station position parsed from a sampler reply.
 */
using System.Text;
using WelmeTia.Devices.AS;
using Xunit;
using Model = WelmeTia.Devices.AS.AutoSampler.AutoSamplerModel;
using RackType = WelmeTia.Devices.AS.Rack.AutoSamplerRackType;

namespace WelmeTiaDevices.Tests
{
    public class AutoSamplerTests
    {
        static AutoSampler Create(Model model, params RackType[] sampleRacks) =>
            AutoSamplerFactory.Create(model, new[] { RackType.Standards_AIM3300_1_By_6 }, sampleRacks);

        [Theory]
        [InlineData(Model.AIM3200, 2, typeof(MatLayout_AIM3200))]
        [InlineData(Model.AIM3300, 3, typeof(MatLayout_AIM3300))]
        [InlineData(Model.AIM3600, 7, typeof(MatLayout_AIM3600))]
        public void EachModelBuildsItsMatAndNeedleMoves(Model model, int maxSampleRacks, System.Type layout)
        {
            // Two sample racks are placed even on the AIM3200, whose maximum is two.
            var sampler = Create(model, RackType.Original_3_By_7, RackType.Original_3_By_8);
            Assert.Equal(maxSampleRacks, sampler.MaxNumberOfSampleRack);
            Assert.IsType(layout, sampler.CurrentMat.MatLayout);
            Assert.Single(sampler.CurrentMat.WashStations);
            Assert.Equal(2, sampler.CurrentMat.SampleRacks.Count);

            // Rack 0 is the standards rack; its positions pass through unchanged, though (0,0) is
            // formatted without the space the others have.
            Assert.StartsWith("move_sample(0,0)", sampler.GetCommandMoveToSample(new SamplePosition(0, 0)).StringCommand);
            Assert.StartsWith("move_sample(0, 3)", sampler.GetCommandMoveToSample(new SamplePosition(0, 3)).StringCommand);
            // Syrelor numbering runs the columns of each row backwards: sample 1 of a 3 x 7 rack is AIM sample 7.
            Assert.StartsWith("move_sample(1, 7)", sampler.GetCommandMoveToSample(new SamplePosition(1, 1)).StringCommand);
            // The same reversal on the 3 x 8 rack: sample 9 is the first column of row 2, which
            // reversed is that row's eighth column, 8 + 8 = 16.
            Assert.StartsWith("move_sample(2, 16)", sampler.GetCommandMoveToSample(new SamplePosition(2, 9)).StringCommand);
        }

        [Fact]
        public void OversizeRackMovesRelativeToTheWashStation()
        {
            var sampler = Create(Model.AIM3300, RackType.Syrelor_3_By_5_OverSize_3X);
            // The reply gives x 10.5, y 20 and z 40; the out values after the position are
            // discarded.
            Assert.True(sampler.ParsePositionReadResponse(Encoding.ASCII.GetBytes("OK(10.5,20,40)\r"), out var position, out _, out _, out _));
            Assert.Equal(20, position.Y);
            // Before a wash station position is set, moving to a sample on the oversize rack
            // throws ArgumentNullException.
            Assert.Throws<System.ArgumentNullException>(() => sampler.GetCommandMoveToSample(new SamplePosition(1, 1)));

            sampler.SetWashstationPosition(position);
            // Sample 1 lies at the first entry of the full-size 3 x 5 offset lists, added to the
            // wash station's x and y.
            var x = 10.5 + WelmeTia.Utilities.AutoSamplerTools.FullSize_3_5_Rack_SampleXPosList[0];
            var y = 20 + WelmeTia.Utilities.AutoSamplerTools.FullSize_3_5_Rack_SampleYPosList[0];
            Assert.StartsWith($"move_xy({x}, {y})", sampler.GetCommandMoveToSample(new SamplePosition(1, 1)).StringCommand);
            // The rack's own move method has no AIM3200 implementation.
            Assert.Throws<System.NotImplementedException>(() =>
                new Rack_Syrelor_3_By_5_Oversize_3X().GetCommandMoveToSample(new SamplePosition(1, 1), Model.AIM3200, position));
        }

        [Fact]
        public void Aim3300KeepsOneStandardsRack()
        {
            // A second standards rack is not placed as rack 1: sample 1 of rack 1 still maps to
            // the 3 x 7 rack's reversed number 7.
            var sampler = AutoSamplerFactory.Create(Model.AIM3300,
                new[] { RackType.Standards_AIM3300_1_By_6, RackType.Standards_AIM3300_1_By_6 }, new[] { RackType.Original_3_By_7 });
            Assert.StartsWith("move_sample(1, 7)", sampler.GetCommandMoveToSample(new SamplePosition(1, 1)).StringCommand);
        }

        [Fact]
        public void RepliesRaiseTheirErrors()
        {
            var sampler = Create(Model.AIM3300, RackType.Original_3_By_7);
            string error = null;
            sampler.OnAutoSamplerWrongRackNumber += (s, e) => error = e.ErrorMessage;
            Assert.True(sampler.ParseResponse("OK\r", out _, out _, out _, out _));
            // An ERR(n) reply returns false with n as the error number, and 100 also raises
            // OnAutoSamplerWrongRackNumber.
            Assert.False(sampler.ParseResponse("ERR(100)\r", out _, out _, out int number, out _));
            Assert.Equal(100, number);
            Assert.StartsWith("Rack number error", error);
            // A reply matching neither form returns false with error number 106.
            Assert.False(sampler.ParseResponse("garbage", out _, out _, out number, out _));
            Assert.Equal(106, number);
        }
    }
}
