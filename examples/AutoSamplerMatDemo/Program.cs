// Example: an AIM3300 autosampler mat (wash station, a standards rack, three sample racks) and a
// 2600 sequence opened in the sequence editor. Click circles to pick positions; the picked
// position names are listed under the mat. An optional argument closes the demo after that many
// seconds.
using WelmeTia.Devices;
using WelmeTia.Devices.AS;
using WelmeTia.Devices.Sequence;
using WelmeTia.WinFormsUI.CustomizedControls;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        Application.EnableVisualStyles();

        var mat = MatFactory.Create(AutoSampler.AutoSamplerModel.AIM3300,
            [RackFactory.Create(Rack.AutoSamplerRackType.Standards_AIM3300_1_By_6)],
            [RackFactory.Create(Rack.AutoSamplerRackType.Original_3_By_7),
             RackFactory.Create(Rack.AutoSamplerRackType.Original_3_By_8),
             RackFactory.Create(Rack.AutoSamplerRackType.Original_3_By_8)],
            [RackFactory.Create(Rack.AutoSamplerRackType.WashStation)]);

        var form = new Form { Text = "AIM3300 mat", ClientSize = new Size(420, 470), StartPosition = FormStartPosition.Manual, Location = new Point(0, 0) };
        var matControl = new AutoSamplerMat { Location = new Point(5, 5), Size = new Size(410, 400) };
        var picked = new Label { Location = new Point(5, 410), Size = new Size(410, 55) };
        form.Controls.Add(matControl);
        form.Controls.Add(picked);
        matControl.Initialize(mat, allowMultiSelect: true);
        matControl.SampleSelectStatusChanged += (s, e) => picked.Text = "Picked: " + string.Join(", ", matControl.GetSelectedSampleNameList);
        matControl.SetSelectedStatus(0, 2, true);   // standard 2
        matControl.SetSelectedStatus(1, 5, true);   // rack 1, sample 5
        picked.Text = "Picked: " + string.Join(", ", matControl.GetSelectedSampleNameList);

        var sequence = new RunSequence(Types.InstrumentTypeOf26002700.Instrument2600, null, null, null) { SequenceName = "Demo" };
        sequence.AddACommandList([
            CommandFactory.Create(Types.InstrumentTypeOf26002700.Instrument2600, (int)Types.Sequence2600CommandType.HeaterA, "127", "", 0, 30),
            CommandFactory.Create(Types.InstrumentTypeOf26002700.Instrument2600, (int)Types.Sequence2600CommandType.V1Vent, "1", "", 5, 20),
            CommandFactory.Create(Types.InstrumentTypeOf26002700.Instrument2600, (int)Types.Sequence2600CommandType.Pump, "2048", "", 10, 40),
        ]);

        form.Shown += (s, e) => form.BeginInvoke(new Action(() =>
        {
            var fileName = "";
            bool changed = false, saved = false;
            using var editor = new SequenceEditor { StartPosition = FormStartPosition.Manual, Location = new Point(form.Right, 0) };
            editor.InitAndShowDialog("", ref sequence, ref fileName, ref changed, ref saved, Color.Green);
        }));

        if (args.Length > 0 && int.TryParse(args[0], out var seconds))
        {
            var timer = new System.Windows.Forms.Timer { Interval = seconds * 1000 };
            // One form a tick, the editor first, so its modal loop ends before the main form closes.
            timer.Tick += (s, e) => { timer.Interval = 100; Application.OpenForms[Application.OpenForms.Count - 1].Close(); };
            timer.Start();
        }

        Application.Run(form);
    }
}
