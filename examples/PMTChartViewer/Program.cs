using WelmeTia.MSChart;

namespace PMTChartViewer;

/// <summary>
/// Shows a PMTChart with the 2600/2700 RAW file named on the command line: PMTChartViewer.exe file.RAW
/// </summary>
internal static class Program
{
    [STAThread]
    private static void Main(string[] args)
    {
        var chart = new PMTChart { Dock = DockStyle.Fill };
        var form = new Form { Text = "PMT Chart Viewer", Width = 900, Height = 560 };
        form.Controls.Add(chart);
        form.Shown += (s, e) =>
        {
            if (args.Length > 0)
            {
                chart.AddHistoricalDataFromFile(8, args[0], out var fileName, out _);
                form.Text += " - " + fileName;
            }
        };
        Application.Run(form);
    }
}
