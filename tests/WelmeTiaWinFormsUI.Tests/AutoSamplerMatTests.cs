/*
 * Builds autosampler mats for each AIM model and checks, through an AutoSamplerMat control, how
 * positions are selected, named and reported, how clicks behave with single select, and how
 * appearance set before Initialize reaches every rack. Aim puts one standards rack, the model's
 * maximum number of sample racks and one wash station on the mat. Click finds a circle's bounds
 * through the rack's private GetCircleBounds and raises a left click at its centre.
 */
using System.Reflection;
using WelmeTia.Devices.AS;
using WelmeTia.WinFormsUI.CustomizedControls;
using Xunit;

namespace WelmeTiaWinFormsUI.Tests;

public class AutoSamplerMatTests
{
    private static Rack R(Rack.AutoSamplerRackType type) => RackFactory.Create(type);

    private static Mat Aim(AutoSampler.AutoSamplerModel model) => MatFactory.Create(model,
        [R(Rack.AutoSamplerRackType.Standards_AIM3300_1_By_6)],
        Enumerable.Range(0, AutoSampler.GetMaxNumberOfSampleRack(model)).Select(_ => R(Rack.AutoSamplerRackType.Original_3_By_8)).ToList(),
        [R(Rack.AutoSamplerRackType.WashStation)]);

    private static AutoSamplerMat Show(Mat mat, bool allowMultiSelect = true)
    {
        var control = new AutoSamplerMat { Size = new Size(400, 400) };
        control.Initialize(mat, allowMultiSelect);
        return control;
    }

    private static AutoSamplerRack[] Racks(AutoSamplerMat mat) => mat.Controls.OfType<AutoSamplerRack>().ToArray();

    private static void Click(AutoSamplerRack rack, int way)
    {
        var bounds = (Rectangle)typeof(AutoSamplerRack).GetMethod("GetCircleBounds", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(rack, [way]);
        var centre = new Point(bounds.X + bounds.Width / 2, bounds.Y + bounds.Height / 2);
        typeof(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(rack, [new MouseEventArgs(MouseButtons.Left, 1, centre.X, centre.Y, 0)]);
    }

    [Theory]
    [InlineData(AutoSampler.AutoSamplerModel.AIM3200)]
    [InlineData(AutoSampler.AutoSamplerModel.AIM3300)]
    [InlineData(AutoSampler.AutoSamplerModel.AIM3600)]
    public void MatOfEachModelSelectsAndReportsPositionsByName(AutoSampler.AutoSamplerModel model)
    {
        var mat = Show(Aim(model));
        int last = AutoSampler.GetMaxNumberOfSampleRack(model);
        mat.SetSelectedStatus(0, 0, true);
        mat.SetSelectedStatus(0, 3, true);
        // The highest rack number equals the model's sample-rack count, and (last, 24) must be
        // reported as "last-24".
        mat.SetSelectedStatus(last, 24, true);

        // One standards rack and one wash station besides the sample racks make 2 + last rack
        // controls.
        Assert.Equal(2 + last, Racks(mat).Length);
        // Standards are rack 0 like the wash station, as the autosampler addresses them.
        Assert.Equal(["0-0", "0-3", $"{last}-24"], mat.GetSelectedSampleNameList);
        Assert.Equal([(0, 0), (0, 3), (last, 24)], mat.GetSelectedSamplePositionList.Select(p => (p.RackIndex, p.SampleIndex)));
        // After selecting (0,0) and (0,3), only the third of the first three standard flags is
        // expected to be set.
        Assert.Equal([false, false, true], mat.StandardSelectedStatus[0].Take(3));
    }

    [Fact]
    public void SingleSelectClickDropsThePicksOfOtherRacks()
    {
        var mat = Show(Aim(AutoSampler.AutoSamplerModel.AIM3300), allowMultiSelect: false);
        var changes = 0;
        mat.SampleSelectStatusChanged += (s, e) => changes++;
        var racks = Racks(mat);

        // Each of the three clicks raises SampleSelectStatusChanged. With multi-select off, only
        // the last click's pick, on racks[1], is left, reported as "0-2".
        Click(racks[2], 4);
        Click(racks[2], 6);
        Click(racks[1], 1);

        Assert.Equal(["0-2"], mat.GetSelectedSampleNameList);
        Assert.Equal(3, changes);
    }

    [Fact]
    public void AppearanceSetBeforeAMatReachesItsRacks()
    {
        // Both values are set before Initialize creates the racks, so Initialize must copy them
        // onto each rack it adds.
        var mat = new AutoSamplerMat { PressedForeColor = Color.Red, CircleSpacing = 3 };
        mat.Initialize(Aim(AutoSampler.AutoSamplerModel.AIM3300));

        Assert.All(Racks(mat), r => Assert.Equal((Color.Red, 3), (r.PressedForeColor, r.CircleSpacing)));
    }
}
