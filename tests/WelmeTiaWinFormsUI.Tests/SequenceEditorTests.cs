/*
 * Drives the modal SequenceEditor dialog through Ui steps to check editing, time shifting, saving,
 * Save As and cancelling of 2600 and 2700 sequences, and that a saved file reads back through
 * ImportETFFile or ImportETFXFile. Sequence builds a sequence named Demo from friendly command
 * names. Commands flattens a sequence into name, raw value, start and end for comparison. Show
 * queues the steps, opens the dialog, which blocks until a step closes it, and then rethrows any
 * failed step. Type and the other reflection calls raise the grid events that typing into a cell
 * or adding a row would raise.
 */
using WelmeTia.Devices.Sequence;
using WelmeTia.WinFormsUI.CustomizedControls;
using Xunit;
using static WelmeTia.Devices.Types;

namespace WelmeTiaWinFormsUI.Tests;

public class SequenceEditorTests
{
    private readonly SequenceEditor editor = new();

    private DataGridView Grid => editor.Controls.OfType<DataGridView>().Single();

    private void Tool(string name) => editor.Controls.OfType<ToolStrip>().Single().Items[name].PerformClick();

    /// <summary>
    /// Each command type comes from GetCommandTypeByFriendlyName on a throwaway Command of the same
    /// instrument type. The description argument is always empty.
    /// </summary>
    private static RunSequence Sequence(InstrumentTypeOf26002700 type, params (string name, string value, int start, int end)[] commands)
    {
        var sequence = new RunSequence(type, null, null, null) { SequenceName = "Demo" };
        sequence.AddACommandList(commands.Select(c => CommandFactory.Create(type,
            new Command { InstrumentType = type }.GetCommandTypeByFriendlyName(c.name), c.value, "", c.start, c.end)).ToList());
        return sequence;
    }

    private static IEnumerable<(string, string, double, double)> Commands(RunSequence sequence) =>
        sequence.Cast<Command>().Select(c => (c.GetFriendlyName(), c.CommandETFValue, c.CommandStartTime, c.CommandEndTime));

    /// <summary>
    /// The steps must be queued before InitAndShowDialog, because that call does not return until
    /// the dialog closes.
    /// </summary>
    private void Show(ref RunSequence sequence, string file, out bool changed, out bool saved, params Action[] steps)
    {
        changed = saved = false;
        Ui.Steps(steps);
        editor.InitAndShowDialog("", ref sequence, ref file, ref changed, ref saved, Color.Green);
        Ui.ThrowIfAStepFailed();
    }

    /// <summary>
    /// Changes a cell as a user does. Mono's grid never reports a dirty cell, so this raises
    /// CurrentCellDirtyStateChanged as .NET's grid does on the first key.
    /// </summary>
    private void Type(int column, int row, string text)
    {
        Grid.CurrentCell = Grid[column, row];
        Grid[column, row].Value = text;
        var flags = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
        // Sets the private dirty flag, so the grid treats the cell as edited when the handler
        // runs.
        typeof(DataGridView).GetField("isCurrentCellDirty", flags).SetValue(Grid, true);
        typeof(DataGridView).GetMethod("OnCurrentCellDirtyStateChanged", flags).Invoke(Grid, [EventArgs.Empty]);
    }

    [Theory]
    [InlineData(InstrumentTypeOf26002700.Instrument2600, "Heater A", "127", "Pump", "2048", "Heater B", "64", "254")]
    [InlineData(InstrumentTypeOf26002700.Instrument2700, "Trap Oven Temp", "100.0", "GC Oven Temp", "200.0", "Pyro Temp", "25.0", "100.0")]
    public void EditedSequenceIsSavedAndReadsBackTheSame(InstrumentTypeOf26002700 type,
        string first, string firstValue, string second, string secondValue, string added, string editedValue, string addedValue)
    {
        // The first command runs from 0 to 30 s and the second from 10 to 40 s. The added row runs
        // from 5 to 15 s.
        var sequence = Sequence(type, (first, firstValue, 0, 30), (second, secondValue, 10, 40));
        var file = Path.GetTempFileName();

        Show(ref sequence, file, out var changed, out var saved,
            () =>
            {
                // The grid values 25 and 100 are stored as editedValue and addedValue. These are
                // 64 and 254 for the 2600, and 25.0 and 100.0 for the 2700.
                Grid[1, 0].Value = "25";
                var row = Grid.Rows.Add();
                (Grid[0, row].Value, Grid[1, row].Value, Grid[3, row].Value, Grid[4, row].Value) = (added, "100", "5", "15");
                Grid.CurrentCell = Grid[0, 0];
                Grid.ClearSelection();
                // Only row 0 is selected, so the shift applies to the first command alone. With
                // shifts of 2 and 4, its span of 0 to 30 becomes 2 to 34.
                Grid.Rows[0].Selected = true;
                Tool("toolStripButtonTimeShift");
            },
            () =>
            {
                var shifts = Ui.Top<TimeShifter>().Controls.OfType<NumericUpDown>().ToList();
                (shifts[0].Value, shifts[1].Value) = (2, 4);
                Ui.Press("OK");
            },
            () => Tool("toolStripButtonSave"),
            () => Ui.Press("Yes"),
            () => Tool("toolStripButtonCancel"));

        // Commands come back ordered by start time, so the added 5 to 15 step sits between the two
        // originals.
        var expected = new[] { (first, editedValue, 2d, 34d), (added, addedValue, 5d, 15d), (second, secondValue, 10d, 40d) };
        Assert.True(saved);
        Assert.Equal("Demo", sequence.SequenceName);
        Assert.Equal(expected, Commands(sequence));
        var back = new RunSequence(type, null, null, null);
        var text = File.ReadAllText(file);
        File.Delete(file);
        // The file format follows the instrument: ETFX for the 2700, ETF for the 2600.
        Assert.True(type == InstrumentTypeOf26002700.Instrument2700 ? back.ImportETFXFile(text) : back.ImportETFFile(text));
        Assert.Equal(expected, Commands(back));
    }

    [Fact]
    public void CancelLeavesTheCallersSequenceAsItWas()
    {
        var original = Sequence(InstrumentTypeOf26002700.Instrument2600, ("Heater A", "127", 0, 30));
        // Both variables hold the same reference, so Assert.Same can check that the ref argument
        // was not replaced.
        var sequence = original;

        Show(ref sequence, "", out var changed, out var saved,
            () => Type(1, 0, "25"),
            () => Tool("toolStripButtonCancel"),
            () => Ui.Press("Yes"));

        Assert.Same(original, sequence);
        Assert.Equal("127", sequence[0].CommandETFValue);
        // The edit is reported as a change even though it was cancelled and the value stays 127.
        Assert.True(changed);
        Assert.False(saved);
    }

    /// <summary>
    /// As Mono's grid reports them: a value typed into a row fires CellValueChanged alone, and the
    /// row the user adds fires UserAddedRow, not RowsAdded.
    /// </summary>
    [Fact]
    public void TypedValueAndUserAddedRowAsMonoReportsThemEnableSave()
    {
        var sequence = Sequence(InstrumentTypeOf26002700.Instrument2600, ("Heater A", "127", 0, 30));
        var file = Path.GetTempFileName();
        var save = editor.Controls.OfType<ToolStrip>().Single().Items["toolStripButtonSave"];
        var commands = new List<object>();

        Show(ref sequence, file, out _, out _,
            () =>
            {
                // The placeholder new row is passed to OnUserAddedRow with no RowsAdded event.
                // That event alone must enable Save.
                var added = Grid.Rows[Grid.NewRowIndex];
                typeof(DataGridView).GetMethod("OnUserAddedRow", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                    .Invoke(Grid, [new DataGridViewRowEventArgs(added)]);
                // The command names offered in the new row's first cell are collected, with a null
                // DataSource counting as none.
                commands.AddRange(((System.Collections.IEnumerable)((DataGridViewComboBoxCell)added.Cells[0]).DataSource ?? Array.Empty<object>()).Cast<object>());
                Assert.True(save.Enabled);
                Tool("toolStripButtonCancel");
            },
            () => Ui.Press("Yes"));
        Assert.Contains("Heater B", commands);

        Show(ref sequence, file, out var changed, out var saved,
            () =>
            {
                Grid.CurrentCell = Grid[1, 0];
                // Only the value is set, with no dirty-state event, so the edit is reported
                // through CellValueChanged alone.
                Grid[1, 0].Value = "25";
                Assert.True(save.Enabled);
                Tool("toolStripButtonSave");
            },
            () => Ui.Press("Yes"),
            () => Tool("toolStripButtonCancel"));
        File.Delete(file);
        Assert.True(saved);
        // The 25 typed in the second dialog is stored as 64.
        Assert.Equal("64", sequence[0].CommandETFValue);
    }

    [Fact]
    public void RowsSortedByEndTimeEditTheirOwnCommand()
    {
        var sequence = Sequence(InstrumentTypeOf26002700.Instrument2600, ("Heater A", "127", 0, 30), ("Heater B", "254", 10, 20));

        Show(ref sequence, "", out _, out _,
            () =>
            {
                // Sorting by column 4, the end time, puts Heater B (end 20, raw value 254) in row
                // 0. Typing Heater A over it must show 100.0, the 2600 display of 254 in the
                // theory above, rather than Heater A's 127. That shows the row still edits its own
                // command.
                Grid.Sort(Grid.Columns[4], System.ComponentModel.ListSortDirection.Ascending);
                Type(0, 0, "Heater A");
                Assert.Equal("100.0", Grid[1, 0].Value);
            },
            () => Tool("toolStripButtonCancel"),
            () => Ui.Press("Yes"));
    }

    [Fact]
    public void SaveAsSavesAndReturnsTheEditedSequence()
    {
        var sequence = Sequence(InstrumentTypeOf26002700.Instrument2600, ("Heater A", "127", 0, 30));
        // The file name without its extension must become the sequence's name after Save As.
        var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".ETF");
        // Mono's file dialog opens on the desktop folder first and refuses to save while that
        // folder is missing, as it is in a fresh home.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.GetTempPath());

        Show(ref sequence, "", out _, out var saved,
            () =>
            {
                Grid[1, 0].Value = "25";
                Tool("toolStripButtonSaveAs");
            },
            () =>
            {
                // The path is typed into the first editable combo box of the topmost form, then
                // Save is pressed.
                Ui.Top<Form>().Controls.OfType<ComboBox>().First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = file;
                Ui.Press("Save");
            },
            () => Tool("toolStripButtonCancel"));

        Assert.True(saved);
        Assert.Equal(Path.GetFileNameWithoutExtension(file), sequence.SequenceName);
        Assert.Equal("64", sequence[0].CommandETFValue);
        // The file holds the stored 64, not the typed 25.
        Assert.Contains("value3,0=64", File.ReadAllText(file));
        File.Delete(file);
    }
}
