using System.Reflection;
using WelmeTia.WinFormsUI.CustomizedControls;
using Xunit;

namespace WelmeTiaWinFormsUI.Tests;

public class SequenceProgressBarTests : IDisposable
{
    private readonly Form form = new() { Width = 900, Height = 400 };
    private readonly SequenceProgressBar bar = new() { Width = 800 };

    public SequenceProgressBarTests()
    {
        form.Controls.Add(bar);
        form.Show();
    }

    public void Dispose() => form.Dispose();

    private string Title => bar.Controls.OfType<Label>().Single().Text;

    /// <summary>
    /// The colour drawn at a time of the i-th bar: bars start 350 px in and span the panel less 355
    /// px for the sequence's end point (40 here); each bar is a 5 px line 22 px below the last.
    /// </summary>
    private Color At(int i, double time)
    {
        var bitmap = (Bitmap)typeof(SequenceProgressBar).GetField("_bitmap", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(bar);
        var panel = bar.Controls.OfType<Panel>().Single();
        return bitmap.GetPixel(350 + (int)(time * (panel.Width - 355) / 40), 36 + 22 * i);
    }

    [Fact]
    public void CountsThroughTwoBars()
    {
        bar.SetCurrentSequenceName("Demo");
        bar.AddAProgressBar("Heater A", 0, 10, "");
        bar.AddAProgressBar("Pump", 10, 40, "", refreshBars: true);

        bar.Counting(15, 40, true);
        Assert.Equal("Current sequence:  Demo  -  Running - 15/40", Title);
        Assert.Equal(Color.YellowGreen.ToArgb(), At(0, 5).ToArgb());
        Assert.Equal(Color.YellowGreen.ToArgb(), At(1, 12).ToArgb());
        Assert.Equal(Color.Navy.ToArgb(), At(1, 30).ToArgb());

        bar.Counting(40, 40, false);
        Assert.Equal("Current sequence:  Demo  -  Stopped", Title);
    }

    [Fact]
    public void ABarsOwnColourDrawsItsPendingPart()
    {
        bar.AddAProgressBar("Pump", 0, 40, "", true, Color.Red);
        bar.Counting(10, 40, true);

        Assert.Equal(Color.YellowGreen.ToArgb(), At(0, 5).ToArgb());
        Assert.Equal(Color.Red.ToArgb(), At(0, 30).ToArgb());
    }
}
