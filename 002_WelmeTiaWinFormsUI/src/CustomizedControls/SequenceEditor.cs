/*
 * Runs a modal Windows Forms dialog that either edits a timed command sequence or test-runs its
 * commands one at a time, shown in a six-column grid. InitAndShowDialog clones the caller's
 * sequence, sets the grid up for the chosen mode and shows the dialog. Its Load handler then lays
 * out the grid and fills it from the clone, tagging each row with the index of its command. In
 * edit mode, cell edits are written into the tagged command. Save and Save As re-read every row
 * through CheckValidationBeforeSave, rebuild the clone, generate its file text and write it, and
 * the clone is handed back to the caller only after a successful write. In test mode a row's Start
 * button runs that command, and a one-second timer counts down the row's remaining time;
 * IsFillingOutMode and hasSequenceBeenChanged are shared by most handlers to tell programmatic
 * writes from user edits.
 */
namespace WelmeTia.WinFormsUI.CustomizedControls
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;
    using WelmeTia.Devices;
    using WelmeTia.Devices.Sequence;
    using static WelmeTia.Devices.Types;
    using WelmeTia.Utilities;

    /// <summary>
    /// The grid is the working copy: saves rebuild the dialog's sequence from the grid rows rather
    /// than from the edits made to individual commands.
    /// </summary>
    public class SequenceEditor : Form
    {
        #region CONST

        /// <summary>
        /// Edit-mode titles always start with this prefix, then a dash and a name; test mode shows
        /// the other prefix alone, and only when no title is given.
        /// </summary>
        private const string EditFormTitle_Prefix = "Edit Sequence";
        private const string TestFormTitlePrefix = "Sequence Command Test";

        #endregion CONST

        #region Constructors and Destructors

        public SequenceEditor()
        {
            // InitializeComponent must run first, because the context menu and the event wiring
            // both use the grid and tool strip controls it creates.
            InitializeComponent();
            InitContentMenuStrip();
            InitEventHandlers();

            // Keeps the dialog above non-topmost windows for as long as it is open.
            TopMost = true;
        }

        /// <summary>
        /// Raised just before a test command is sent, with a message built from the command's
        /// generated description; the same argument object is then passed to the success or failure
        /// event.
        /// </summary>
        public event EventHandler<SequenceEditorEventArgs> OnSendingTestCommand;
        /// <summary>
        /// After each sending event, exactly one of these two follows, chosen by the result of
        /// ParseAndRunCommandItem.
        /// </summary>
        public event EventHandler<SequenceEditorEventArgs> OnSucceededSendingTestCommand;
        public event EventHandler<SequenceEditorEventArgs> OnFailedSendingTestCommand;

        #endregion Constructors and Destructors

        #region Public Methods and Operators

        /// <summary>
        /// Edit mode runs the dialog modally and then writes back the file name, a clone of the
        /// saved sequence (when saved) and the changed/saved flags; test mode writes nothing back through the
        /// ref arguments.
        /// </summary>
        public void InitAndShowDialog(string formTitle, ref RunSequence cs, ref string currentSequenceFileName, ref bool isChanged, ref bool isSaved, Color commandNameSelectionBackColor, bool isCmdTestMode = false)
        {
            // Both flags start false on every call, so the values written back to isChanged and
            // isSaved describe only this showing of the dialog.
            hasSequenceBeenChanged = false;
            hasSequenceBeenSaved = false;
            // Stored before anything else runs, because SetTitle, ReLayout, SequenceHasBeenChanged
            // and the Load handler all branch on this flag.
            isCommandTestMode = isCmdTestMode;
            CommandNameSelectionBackColor = commandNameSelectionBackColor;

            // The dialog edits its own copy, so the caller's sequence changes only through a save.
            _commSequence = (RunSequence)cs?.Clone();
            _currentSequenceFileName = currentSequenceFileName;

            // BeginInvoke needs a window handle; creating it here lets the test branch post
            // SortSequence before ShowDialog, and the posted call then runs from the dialog's
            // message loop.
            if (!IsHandleCreated)
            {
                CreateHandle();
            }

            // Edit mode shows an editable start-time column and hides the Start button column.
            // Users may append rows through the grid's new-row placeholder but may not delete them
            // from the keyboard, and only the two time columns sort on a header click.
            if (!isCmdTestMode)
            {
                dataGridViewEditSequence.Columns[startTimeColIndex].Visible = true;
                dataGridViewEditSequence.Columns[startButtonColIndex].Visible = false;

                SetTitle(formTitle);
                ReLayout();

                dataGridViewEditSequence.AllowUserToAddRows = true;
                dataGridViewEditSequence.AllowUserToDeleteRows = false;
                dataGridViewEditSequence.Columns[commandColIndex].ReadOnly = false;
                dataGridViewEditSequence.Columns[startTimeColIndex].ReadOnly = false;
                dataGridViewEditSequence.Columns[unitColIndex].ReadOnly = true;

                dataGridViewEditSequence.Columns[commandColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[valueColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[unitColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[startTimeColIndex].SortMode = DataGridViewColumnSortMode.Automatic;
                dataGridViewEditSequence.Columns[endTimeColIndex].SortMode = DataGridViewColumnSortMode.Automatic;
                dataGridViewEditSequence.Columns[startButtonColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;

                // Blocks until the form closes; every close passes through FormClosing, so it only
                // ends once ConfirmQuit agrees.
                _ = ShowDialog();

                // The dialog changes this name only on a successful Save As, so the caller gets
                // back either its own name or the name of the file just written.
                currentSequenceFileName = _currentSequenceFileName;
                // A saved sequence is returned as a clone; without a save the caller keeps its own.
                if (hasSequenceBeenSaved)
                    cs = (RunSequence)_commSequence.Clone();
                // A successful SaveFile clears the changed flag, so isChanged reports whether
                // edits were still unsaved when the dialog closed.
                isChanged = hasSequenceBeenChanged;
                isSaved = hasSequenceBeenSaved;
            }
            else
            {
                // Test mode hides the start-time column and shows the Start button column. The
                // command and start-time columns are read only, and no column sorts on a header
                // click.
                dataGridViewEditSequence.Columns[startTimeColIndex].Visible = false;
                dataGridViewEditSequence.Columns[startButtonColIndex].Visible = true;

                SetTitle(formTitle);
                ReLayout();

                dataGridViewEditSequence.AllowUserToAddRows = false;
                dataGridViewEditSequence.AllowUserToDeleteRows = false;
                dataGridViewEditSequence.Columns[commandColIndex].ReadOnly = true;
                dataGridViewEditSequence.Columns[startTimeColIndex].ReadOnly = true;
                dataGridViewEditSequence.Columns[unitColIndex].ReadOnly = true;

                dataGridViewEditSequence.Columns[commandColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[valueColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[unitColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[startTimeColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[endTimeColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;
                dataGridViewEditSequence.Columns[startButtonColIndex].SortMode = DataGridViewColumnSortMode.NotSortable;

                // The sort is posted so it runs from the message loop after ShowDialog has raised
                // Load and filled the grid, leaving the rows in ascending start-time order.
                _ = BeginInvoke((Action)SortSequence);

                // Creates one countdown slot per command, all at zero so every button shows its
                // normal text. The tick handler only uses these slots while their count equals the
                // grid's row count.
                HardwareTestCountingDownCounterList.Clear();
                HardwareTestCountingDownCounterList.AddRange(Enumerable.Repeat(0, cs.Count));

                // The timer runs only while the modal dialog is open; it is stopped, not disposed,
                // when ShowDialog returns, so a later test session restarts the same timer.
                StartCountingDownTimer();
                _ = ShowDialog();
                StopCountingDownTimer();
            }
        }

        /// <param name="title">
        /// Window title
        /// </param>
        ///
        ///
        /// <summary>
        /// Set window title
        /// </summary>
        ///
        public void SetTitle(string title = "")
        {
            // Examples: test mode with an empty title gives "Sequence Command Test"; edit mode
            // with title "A" gives "Edit Sequence - A"; with no title and sequence name "B", "Edit
            // Sequence - B"; with neither, "Edit Sequence - [New Sequence]".
            if (isCommandTestMode)
            {
                Text = string.IsNullOrWhiteSpace(title) ? TestFormTitlePrefix : title;
            }
            else
            {
                Text = !string.IsNullOrWhiteSpace(title)
                    ? $"{EditFormTitle_Prefix} - {title}"
                    : _commSequence != null && !string.IsNullOrWhiteSpace(_commSequence.SequenceName)
                        ? $"{EditFormTitle_Prefix} - {_commSequence.SequenceName}"
                        : $"{EditFormTitle_Prefix} - [New Sequence]";
            }
        }

        public void FillOutDataGridView()
        {
            // Suppresses change tracking in the cell handlers while rows are written. SetRowValues
            // also sets and clears this flag, so it is the final SequenceHasBeenChanged(false)
            // that leaves a freshly loaded grid marked unchanged.
            IsFillingOutMode = true;
            // A null sequence makes this comparison false, but the loop below then adds nothing,
            // so a null sequence and an empty one both end with a cleared grid.
            if (_commSequence?.Count < 1)
            {
                ClearAll();
            }
            else
            {
                ClearAll();
                for (var i = 0; _commSequence?.Count > i; i++)
                {
                    // Adding a row raises RowsAdded, which fills the command list and the N/A
                    // placeholders; SetRowValues then overwrites them with this command's values.
                    var index = dataGridViewEditSequence.Rows.Add();
                    // The row keeps the index of its command, which sorting and deleting rows leave
                    // intact.
                    dataGridViewEditSequence.Rows[index].Tag = i;
                    // The value and unit texts come from the command's generated description
                    // rather than from its stored ETF value.
                    _commSequence[i].GetAutoGeneratedETFCommandDescription(out var commandFriendlyValue, out var commandUnit);
                    // Times are rounded half up for display only, for example 2.5 shows as 3 and
                    // 2.4 as 2, while the command keeps its exact times.
                    SetRowValues(
                        _commSequence[i].GetFriendlyName(),
                        commandFriendlyValue,
                        commandUnit,
                        ((int)Math.Floor(_commSequence[i].CommandStartTime + 0.5d)).ToString(StringTools.CurrentAppCulturInfo),
                        ((int)Math.Floor(_commSequence[i].CommandEndTime + 0.5d)).ToString(StringTools.CurrentAppCulturInfo),
                        index);
                }
            }

            IsFillingOutMode = false;
            SequenceHasBeenChanged(false);
        }

        public void ClearAll()
        {
            // Only the grid rows are removed; _commSequence keeps its commands until a save
            // rebuilds it from the now empty grid.
            dataGridViewEditSequence.Rows.Clear();

            // Called last, so whatever the removal handlers set, clearing leaves the sequence
            // marked unchanged and the Save buttons disabled.
            SequenceHasBeenChanged(false);
        }

        public void ReLayout()
        {
            // The grid is sized from the form's outer size: a form 932 wide gives a grid 906 wide
            // (932 - 16 - 5 - 5), and the grid height is the form height less 72.
            dataGridViewEditSequence.Left = 5;
            dataGridViewEditSequence.Width = Width - 16 - 5 - dataGridViewEditSequence.Left;
            dataGridViewEditSequence.Height = Height - 48 - 24;

            // Clearing the header leaves the button column without a heading in both modes.
            dataGridViewEditSequence.Columns[startButtonColIndex].HeaderText = "";

            // In both modes the column shares add up to 1.00 of the grid width less 18. A 906-wide
            // grid gives 888, so edit mode gets widths 222, 186, 88, 195 and 195, and Floor leaves
            // a pixel or two unused.
            var totalColumnWidth = dataGridViewEditSequence.Width - 18;
            if (!isCommandTestMode)
            {
                dataGridViewEditSequence.Columns[commandColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.25d);
                dataGridViewEditSequence.Columns[valueColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.21d);
                dataGridViewEditSequence.Columns[unitColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.10d);
                dataGridViewEditSequence.Columns[startTimeColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.22d);
                dataGridViewEditSequence.Columns[endTimeColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.22d);
                dataGridViewEditSequence.Columns[endTimeColIndex].HeaderText = EndTimeHeaderText;
            }
            else
            {
                // Test mode hides the start-time column, so its share goes to the Start button
                // column, and the end-time column is relabelled as a duration.
                dataGridViewEditSequence.Columns[commandColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.27d);
                dataGridViewEditSequence.Columns[valueColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.18d);
                dataGridViewEditSequence.Columns[unitColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.12d);
                dataGridViewEditSequence.Columns[endTimeColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.18d);
                dataGridViewEditSequence.Columns[startButtonColIndex].Width = (int)Math.Floor(totalColumnWidth * 0.25d);

                dataGridViewEditSequence.Columns[endTimeColIndex].HeaderText = DurationHeaderText;
            }
        }

        public void InitANewRow(int rowIndex)
        {
            // The command cell is a combo box whose choices depend on the sequence's instrument
            // type, so nothing is set up when no sequence is loaded.
            var commandNameList = (DataGridViewComboBoxCell)dataGridViewEditSequence[commandColIndex, rowIndex];

            if (_commSequence == null)
            {
                return;
            }

            try
            {
                // Every other cell gets the N/A placeholder. For loaded rows, the dirty-state
                // handler replaces time cells still showing it with 0 and 1 once a command is
                // picked.
                commandNameList.DataSource = Definitions.GetSequenceCommandNames(_commSequence.CurrentInstrumentType);
                SetRowValues(
                    string.Empty,
                    NAInput,
                    NAInput,
                    NAInput,
                    NAInput,
                    rowIndex);
            }
            catch (Exception e)
            {
                // A failure here is shown to the user and logged, and the row stays as the grid
                // created it.
                _ = MessageBox.Show(e.Message);
                DebugTools.HandleException(e);
            }
        }

        /// <summary>
        /// A null argument leaves its column untouched, which lets callers update one cell at a
        /// time; the Start button cell is always written unless null is passed, and it defaults to
        /// the Start text.
        /// </summary>
        public void SetRowValues(string nameValue, string valueValue, string unitValue, string startTimeValue, string endTimeValue, int rowIndex, string startButtonValue = TestButtonText)
        {
            // Marks the writes below as programmatic so CellValueChanged does not flag the
            // sequence as edited; the flag is cleared unconditionally at the end, even when a
            // caller had set it earlier.
            IsFillingOutMode = true;

            string nameTooltip = null;

            if (nameValue != null)
            {
                var cmdNameCell = dataGridViewEditSequence[commandColIndex, rowIndex];
                // The selection colour is set on each command cell and overrides the column's
                // designer style, whose selection background is white.
                cmdNameCell.Style.SelectionBackColor = CommandNameSelectionBackColor;
                cmdNameCell.Value = nameValue.Trim();
                nameTooltip = nameValue.Trim();
            }

            if (valueValue != null)
            {
                dataGridViewEditSequence[valueColIndex, rowIndex].Value = valueValue.Trim();
            }

            if (unitValue != null)
            {
                dataGridViewEditSequence[unitColIndex, rowIndex].Value = unitValue.Trim();
            }

            if (startTimeValue != null)
            {
                dataGridViewEditSequence[startTimeColIndex, rowIndex].Value = startTimeValue.Trim();
            }

            if (endTimeValue != null)
            {
                dataGridViewEditSequence[endTimeColIndex, rowIndex].Value = endTimeValue.Trim();
            }

            if (startButtonValue != null)
            {
                var buttonCell = (DataGridViewButtonCell)dataGridViewEditSequence[startButtonColIndex, rowIndex];
                buttonCell.Value = startButtonValue;
                // The tooltip is the button text followed by the trimmed command name, so "Start"
                // with the name "X" gives "Start X"; without a name it is the button text alone.
                buttonCell.ToolTipText = startButtonValue;

                if (nameTooltip != null)
                {
                    buttonCell.ToolTipText = $"{buttonCell.ToolTipText} {nameTooltip}";
                }
            }

            IsFillingOutMode = false;
        }

        public void SequenceHasBeenChanged(bool isTrue)
        {
            // Test mode never tracks changes, so Save stays disabled there and ConfirmQuit never
            // prompts.
            if (isCommandTestMode)
            {
                return;
            }

            // Save and Save As are enabled exactly when the sequence is flagged as changed.
            hasSequenceBeenChanged = isTrue;
            if (isTrue)
            {
                toolStripButtonSave.Enabled = true;
                toolStripButtonSaveAs.Enabled = true;
            }
            else
            {
                toolStripButtonSave.Enabled = false;
                toolStripButtonSaveAs.Enabled = false;
            }
        }

        public bool CheckValidationBeforeSave(out List<Command> CommandList)
        {
            // Rows are read in their current display order, so the saved sequence follows the
            // grid's sort rather than the order in which the commands were loaded.
            var result = true;
            var onETFValue = "1";
            var offETFValue = "0";
            CommandList = new List<Command>();

            // In edit mode the last grid row is the new-row placeholder and is skipped; in test
            // mode adding rows is off, so every row is read.
            var addNewRow = !isCommandTestMode;
            for (var i = 0; i < dataGridViewEditSequence.Rows.Count - (addNewRow ? 1 : 0); i++)
            {
                var nameValue = dataGridViewEditSequence.Rows[i].Cells[commandColIndex].Value?.ToString();
                var valueValue = dataGridViewEditSequence.Rows[i].Cells[valueColIndex].Value?.ToString();
                // Both times must parse as numbers; a row where either fails ends validation
                // without any message to the user.
                if (!double.TryParse(dataGridViewEditSequence.Rows[i].Cells[startTimeColIndex].Value?.ToString(), out var startTimeValue) || !double.TryParse(dataGridViewEditSequence.Rows[i].Cells[endTimeColIndex].Value?.ToString(), out var endTimeValue))
                {
                    result = false;
                    break;
                }

                if (string.IsNullOrWhiteSpace(nameValue))
                {
                    result = false;
                    // Selecting the empty command cell points the user at the failing row before
                    // the warning appears.
                    dataGridViewEditSequence.Rows[i].Cells[commandColIndex].Selected = true;

                    _ = MessageBox.Show(dataGridViewEditSequence.Columns[commandColIndex].HeaderText + " column of a command cannot be empty.", "Incorrect Input", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    break;
                }

                // Without a sequence the command defaults to the 2600 instrument type, and numeric
                // values then give an empty ETF value.
                var cmdItem = new Command { InstrumentType = _commSequence?.CurrentInstrumentType ?? InstrumentTypeOf26002700.Instrument2600 };
                cmdItem.SequenceCommandType = cmdItem.GetCommandTypeByFriendlyName(nameValue);

                // String-output commands keep the cell text as it is; every other type needs a
                // value that maps to an ETF number.
                if (cmdItem.IsCommandTypeStringOut(cmdItem.SequenceCommandType))
                {
                    cmdItem.CommandETFValue = valueValue ?? "";
                }
                else
                {
                    // A dash is treated like ON and stored as "1"; the ON and OFF texts map to "1"
                    // and "0"; any other number is converted by the sequence for its instrument
                    // and command type.
                    if (valueValue == "-")
                    {
                        cmdItem.CommandETFValue = onETFValue;
                    }
                    else if (valueValue == Constants.BoolValueOnOutput)
                    {
                        cmdItem.CommandETFValue = onETFValue;
                    }
                    else if (valueValue == Constants.BoolValueOffOutput)
                    {
                        cmdItem.CommandETFValue = offETFValue;
                    }
                    else if (double.TryParse(valueValue, out var value))
                    {
                        cmdItem.CommandETFValue = _commSequence != null ? _commSequence.UserFriendlyValueToETFValue(value, _commSequence.CurrentInstrumentType, cmdItem.SequenceCommandType) : string.Empty;
                    }
                    else
                    {
                        // Any other text fails validation. CommandList then holds only the rows
                        // before the failing one, and the callers use the list only when the
                        // result is true.
                        result = false;
                        break;
                    }
                }

                cmdItem.CommandStartTime = startTimeValue;
                cmdItem.CommandEndTime = endTimeValue;

                CommandList.Add(cmdItem);
            }

            return result;
        }

        #endregion Public Methods and Operators

        #region Methods

        protected static string GetGeneratedTextContent(RunSequence sequence)
        {
            var content = "";
            // The 2700 instrument type produces ETFX text and every other type produces ETF text;
            // a null sequence yields an empty string, which the save handlers treat as nothing to
            // write.
            if (sequence is not null)
            {
                content = sequence.CurrentInstrumentType == InstrumentTypeOf26002700.Instrument2700 ? sequence.GenerateETFXFile() : sequence.GenerateETFFile();
            }

            return content;
        }

        protected bool SaveFile(string fileName, string fileContent)
        {
            var result = false;

            try
            {
                // The flags change only after the write succeeds; on an exception the user sees
                // the reason and both flags keep their values.
                File.WriteAllText(fileName, fileContent);
                hasSequenceBeenSaved = true;
                hasSequenceBeenChanged = false;
                result = true;
            }
            catch (Exception e)
            {
                _ = MessageBox.Show($"Failed to save file, the reason is: {e.Message}", "Failure", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                DebugTools.HandleException(e);
            }

            return result;
        }

        protected bool SaveAsFile(string fileContent)
        {
            var result = false;

            // Without a sequence there is no instrument type to pick a filter from, so the method
            // returns false without showing a dialog.
            if (_commSequence == null)
            {
                return result;
            }

            try
            {
                using var dlg = new SaveFileDialog();
                // The filter follows the instrument type, and the 2600 filter is the fallback for
                // any other type.
                if (_commSequence.CurrentInstrumentType == InstrumentTypeOf26002700.Instrument2600)
                {
                    dlg.Filter = Constants.ETFExtFilterOf2600;
                }
                else if (_commSequence.CurrentInstrumentType == InstrumentTypeOf26002700.Instrument2700)
                {
                    dlg.Filter = Constants.ETFXExtFilterOf2700;
                }
                else
                {
                    dlg.Filter = Constants.ETFExtFilterOf2600;
                }

                dlg.FilterIndex = 1;
                dlg.RestoreDirectory = true;

                // A cancelled dialog or a blank name returns false and leaves the file name and
                // the title unchanged.
                if (dlg.ShowDialog() == DialogResult.OK && !string.IsNullOrWhiteSpace(dlg.FileName))
                {
                    if (SaveFile(dlg.FileName, fileContent))
                    {
                        _currentSequenceFileName = dlg.FileName;
                        // The sequence is renamed after the chosen file: run1.etf names it run1,
                        // and the title becomes "Edit Sequence - run1".
                        _commSequence.SequenceName = Path.GetFileNameWithoutExtension(_currentSequenceFileName);

                        SetTitle(_commSequence.SequenceName);
                        result = true;
                    }
                }
            }
            catch (Exception e)
            {
                // Exceptions here are only logged; a failed write inside SaveFile has already been
                // reported by its own message box.
                DebugTools.HandleException(e);
            }

            return result;
        }

        protected bool ConfirmQuit()
        {
            var result = true;
            // In edit mode, unsaved edits need a Yes before the dialog closes; No is the default
            // button, so pressing Enter keeps the dialog open.
            if (hasSequenceBeenChanged && !isCommandTestMode)
            {
                if (MessageBox.Show($"The current sequence has been changed.{Environment.NewLine}Do you want to continue to quit WITHOUT saving any changes?", "Quit", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.No)
                {
                    result = false;
                }
            }

            return result;
        }

        protected void DeleteSelectedRows()
        {
            if (isCommandTestMode)
            {
                return;
            }

            if (dataGridViewEditSequence.CurrentCell != null)
            {
                var selectedRows = dataGridViewEditSequence.SelectedRows;
                if (selectedRows.Count > 0)
                {
                    // Nothing happens when the only selected row is the new-row placeholder at the
                    // end of the grid.
                    if (selectedRows.Count != 1 || selectedRows[0].Index != dataGridViewEditSequence.RowCount - 1)
                    {
                        var plurals = selectedRows.Count > 1 ? "s" : "";
                        if (MessageBox.Show($"Are you sure to delete the current selected row{plurals}?", $"Delete selected row{plurals}", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                        {
                            foreach (DataGridViewRow row in selectedRows)
                            {
                                var rowIndex = row.Index;
                                // The placeholder row is never removed, even when it is part of a
                                // multi-row selection.
                                if (rowIndex < dataGridViewEditSequence.RowCount - 1)
                                {
                                    try
                                    {
                                        // Removal raises RowsRemoved, which marks the sequence
                                        // changed; _commSequence keeps its commands until a save
                                        // rebuilds it from the grid.
                                        dataGridViewEditSequence.Rows.RemoveAt(rowIndex);
                                    }
                                    catch (ArgumentOutOfRangeException ex)
                                    {
                                        // A row that cannot be removed is logged, and the loop
                                        // goes on with the rest of the selection.
                                        DebugTools.HandleException(ex);
                                    }
                                    catch (InvalidOperationException ex)
                                    {
                                        DebugTools.HandleException(ex);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        protected void ShiftTimeForSelectedRows()
        {
            if (isCommandTestMode)
            {
                return;
            }

            if (dataGridViewEditSequence.CurrentCell != null)
            {
                var selectedRows = dataGridViewEditSequence.SelectedRows;
                if (selectedRows.Count > 0)
                {
                    if (selectedRows.Count != 1 || selectedRows[0].Index != dataGridViewEditSequence.RowCount - 1)
                    {
                        using (var ts = new TimeShifter())
                        {
                            // The shift dialog returns separate offsets for the start and end
                            // times; a cancel or two zero offsets leaves every row untouched.
                            if (ts.GetShiftTime(out var startTimeShift, out var endTimeShift) == DialogResult.OK)
                            {
                                if (startTimeShift == 0 && endTimeShift == 0)
                                {
                                    return;
                                }

                                foreach (DataGridViewRow row in selectedRows)
                                {
                                    if (row.Index < dataGridViewEditSequence.RowCount - 1)
                                    {
                                        // A time cell that is not a whole number is not shifted
                                        // and is taken as 0 instead, so a start of "2.5" becomes 0
                                        // before clamping.
                                        var startVal = 0;
                                        var endVal = 0;

                                        var cell = (DataGridViewTextBoxCell)dataGridViewEditSequence[startTimeColIndex, row.Index];
                                        if (cell is not null
                                            && cell.Value is not null
                                            && int.TryParse(cell.Value.ToString(), out var startValue))
                                        {
                                            startVal = startValue + startTimeShift;
                                        }

                                        cell = (DataGridViewTextBoxCell)dataGridViewEditSequence[endTimeColIndex, row.Index];
                                        if (cell is not null
                                            && cell.Value is not null
                                            && int.TryParse(cell.Value.ToString(), out var endValue))
                                        {
                                            endVal = endValue + endTimeShift;
                                        }

                                        // Start is clamped to 0 and end is forced past start. For
                                        // example, start 3 and end 5 shifted by -5 and -3 give
                                        // start 0 and end 2, while shifts of 0 and -3 give start 3
                                        // and end 2, so end becomes 4.
                                        if (startVal < 0)
                                        {
                                            startVal = 0;
                                        }

                                        if (startVal >= endVal)
                                        {
                                            endVal = startVal + 1;
                                        }

                                        // These writes are not marked as programmatic, so
                                        // CellValueChanged also flags the change; only the grid
                                        // text changes, and the new times reach the sequence at
                                        // the next save.
                                        cell = (DataGridViewTextBoxCell)dataGridViewEditSequence[startTimeColIndex, row.Index];
                                        if (cell is not null)
                                        {
                                            cell.Value = StringTools.IntToString(startVal);
                                        }

                                        cell = (DataGridViewTextBoxCell)dataGridViewEditSequence[endTimeColIndex, row.Index];
                                        if (cell is not null)
                                        {
                                            cell.Value = StringTools.IntToString(endVal);
                                        }
                                    }
                                }

                                SequenceHasBeenChanged(true);
                            }
                        }

                        // The re-sort is posted so it runs after the shift dialog has closed, and
                        // it happens even when that dialog was cancelled.
                        _ = BeginInvoke((Action)SortSequence);
                    }
                }
            }
        }

        protected bool RunASequenceCommand(int index)
        {
            if (_commSequence == null)
            {
                return false;
            }

            var result = true;

            // A clone is run, so the sequence's stored command is replaced only at the end, with
            // whatever state the run left in cmd.
            var cmd = (Command)_commSequence[index].Clone();

            // Only the return value of the description call goes into the message; its value and
            // unit outputs are discarded.
            var args = new SequenceEditorEventArgs
            {
                Message = $"Test Command: {cmd.GetAutoGeneratedETFCommandDescription(out var _, out var _)}"
            };
            OnSendingTestCommand?.Invoke(this, args);

            var ack = Array.Empty<byte>();
            var data = Array.Empty<byte>();
            // Runs with a time of 0 and the last flag set to true; the ack and data buffers it
            // returns are not used here.
            if (_commSequence.ParseAndRunCommandItem(ref cmd, 0d, out ack, out data, true))
            {
                OnSucceededSendingTestCommand?.Invoke(this, args);
                result = true;
            }
            else
            {
                OnFailedSendingTestCommand?.Invoke(this, args);
                result = false;
            }

            // The command is stored back whether or not the run succeeded, so any change
            // ParseAndRunCommandItem made through the ref parameter is kept.
            _commSequence[index] = (Command)cmd.Clone();

            return result;
        }

        protected void SortSequence()
        {
            // When no column is sorted yet, the grid is first sorted by start time ascending.
            if (dataGridViewEditSequence.SortedColumn == null)
            {
                dataGridViewEditSequence.Sort(dataGridViewEditSequence.Columns[startTimeColIndex], ListSortDirection.Ascending);
            }

            // Re-applies the current sort: the start-time column stays, any other sorted column is
            // replaced by the end-time column, and the direction is kept, with ascending as the
            // default. A grid sorted by end time descending stays that way after an edit.
            if (dataGridViewEditSequence.SortedColumn != null)
            {
                var sortColIndex = dataGridViewEditSequence.SortedColumn.Index == startTimeColIndex ? startTimeColIndex : endTimeColIndex;
                var sortOrder = dataGridViewEditSequence.SortOrder == SortOrder.Descending ? ListSortDirection.Descending : ListSortDirection.Ascending;
                dataGridViewEditSequence.Sort(dataGridViewEditSequence.Columns[sortColIndex], sortOrder);
            }
        }

        #endregion Methods

        /// <summary>
        /// True while code writes cells, so the value-changed and dirty-state handlers ignore those
        /// writes.
        /// </summary>
        private bool IsFillingOutMode { get; set; }

        #region Fields

        /// <summary>
        /// The dialog's own clone of the caller's sequence; grid rows refer to its commands by
        /// index through their Tag, and saves rebuild it from the grid.
        /// </summary>
        private RunSequence _commSequence;

        /// <summary>
        /// When empty or blank, Save has no target and falls through to Save As.
        /// </summary>
        private string _currentSequenceFileName;

        /// <summary>
        /// Height in pixels given to each row as it is added to the grid.
        /// </summary>
        private readonly int rowHeight = 25;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

        private DataGridViewButtonColumn StartButton;

        private readonly ContextMenuStrip contextMenuStrip = new();

        private ToolStripSeparator toolStripSeparator7;
        private ToolStripLabel toolStripLabel3;
        private ToolStripSeparator toolStripSeparator8;
        private ToolStripButton toolStripButtonDelete;
        private ToolStripSeparator toolStripSeparator5;
        private ToolStripSeparator toolStripSeparator6;
        private ToolStripLabel toolStripLabel1;
        private ToolStripSeparator toolStripSeparator2;
        private ToolStripButton toolStripButtonClearAll;
        private DataGridViewTextBoxColumn commandunit;
        private ToolStripButton toolStripButtonCancel;
        private ToolStripSeparator toolStripSeparator4;
        private ToolStripLabel toolStripLabel2;
        private ToolStripSeparator toolStripSeparator3;
        private ToolStripButton toolStripButtonSaveAs;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripButton toolStripButtonSave;
        private ToolStrip toolStrip1;
        private DataGridViewTextBoxColumn commandEnd;
        private DataGridViewTextBoxColumn commandStart;
        private DataGridViewTextBoxColumn commandValue;
        private DataGridViewComboBoxColumn commandName;
        /// <summary>
        /// Columns are added in the order commandName, commandValue, commandunit, commandStart,
        /// commandEnd, StartButton, and the column index constants below depend on that order.
        /// </summary>
        private DataGridView dataGridViewEditSequence;
        private ToolStripButton toolStripButtonTimeShift;
        private ToolStripLabel toolStripLabel4;
        private ToolStripSeparator toolStripSeparator9;
        private ToolStripSeparator toolStripSeparator10;

        /// <summary>
        /// A default only: InitAndShowDialog replaces it on every call, and SetRowValues applies it
        /// to each command cell it writes.
        /// </summary>
        protected Color CommandNameSelectionBackColor = Color.Green;

        /// <summary>
        /// Seconds left for each grid row in test mode; a non-zero entry makes the tick handler
        /// show a countdown on that row's button.
        /// </summary>
        private List<int> HardwareTestCountingDownCounterList { get; } = [];

        /// <summary>
        /// Column positions in the grid, matching the designer's column order; changing one without
        /// the other sends every cell access to the wrong column.
        /// </summary>
        protected const int commandColIndex = 0;

        protected const int valueColIndex = 1;

        protected const int unitColIndex = 2;

        protected const int startTimeColIndex = 3;

        protected const int endTimeColIndex = 4;

        protected const int startButtonColIndex = 5;

        /// <summary>
        /// True while the grid holds edits not yet written. It drives the Save buttons and the quit
        /// prompt, and is returned to the caller as isChanged.
        /// </summary>
        private bool hasSequenceBeenChanged;

        /// <summary>
        /// Set by a successful SaveFile; it tells InitAndShowDialog to hand the dialog's sequence
        /// back to the caller.
        /// </summary>
        private bool hasSequenceBeenSaved;

        /// <summary>
        /// Set on each InitAndShowDialog call; when it is true, most handlers return early or have
        /// their features turned off.
        /// </summary>
        private bool isCommandTestMode;

        /// <summary>
        /// Placeholder shown in new rows before a command is chosen; time cells still holding it
        /// get defaults when the command changes.
        /// </summary>
        protected const string NAInput = "N/A";

        protected const string TestButtonText = "Start";

        protected const string EndTimeHeaderText = "End Time";

        protected const string DurationHeaderText = "Duration (sec.)";

        #endregion Fields

        #region Dispose code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">
        /// true if managed resources should be disposed; otherwise, false.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            // Releases the designer components; base.Dispose then disposes the form and its child
            // controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion



        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            var dataGridViewCellStyle1 = new DataGridViewCellStyle();
            var resources = new ComponentResourceManager(typeof(SequenceEditor));
            dataGridViewEditSequence = new DataGridView();
            commandName = new DataGridViewComboBoxColumn();
            commandValue = new DataGridViewTextBoxColumn();
            commandunit = new DataGridViewTextBoxColumn();
            commandStart = new DataGridViewTextBoxColumn();
            commandEnd = new DataGridViewTextBoxColumn();
            StartButton = new DataGridViewButtonColumn();
            toolStrip1 = new ToolStrip();
            toolStripButtonSave = new ToolStripButton();
            toolStripSeparator1 = new ToolStripSeparator();
            toolStripButtonSaveAs = new ToolStripButton();
            toolStripSeparator3 = new ToolStripSeparator();
            toolStripLabel2 = new ToolStripLabel();
            toolStripSeparator4 = new ToolStripSeparator();
            toolStripButtonTimeShift = new ToolStripButton();
            toolStripSeparator8 = new ToolStripSeparator();
            toolStripLabel4 = new ToolStripLabel();
            toolStripSeparator9 = new ToolStripSeparator();
            toolStripButtonDelete = new ToolStripButton();
            toolStripSeparator10 = new ToolStripSeparator();
            toolStripLabel3 = new ToolStripLabel();
            toolStripSeparator7 = new ToolStripSeparator();
            toolStripButtonClearAll = new ToolStripButton();
            toolStripSeparator2 = new ToolStripSeparator();
            toolStripLabel1 = new ToolStripLabel();
            toolStripSeparator6 = new ToolStripSeparator();
            toolStripButtonCancel = new ToolStripButton();
            toolStripSeparator5 = new ToolStripSeparator();
            ((ISupportInitialize)dataGridViewEditSequence).BeginInit();
            toolStrip1.SuspendLayout();
            SuspendLayout();
            // 
            // dataGridViewEditSequence
            // 
            dataGridViewEditSequence.AllowUserToDeleteRows = false;
            dataGridViewEditSequence.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            dataGridViewEditSequence.Columns.AddRange(new DataGridViewColumn[] { commandName, commandValue, commandunit, commandStart, commandEnd, StartButton });
            dataGridViewEditSequence.Location = new System.Drawing.Point(10, 28);
            dataGridViewEditSequence.Name = "dataGridViewEditSequence";
            dataGridViewEditSequence.RowHeadersVisible = false;
            dataGridViewEditSequence.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dataGridViewEditSequence.Size = new System.Drawing.Size(761, 189);
            dataGridViewEditSequence.TabIndex = 0;
            // 
            // commandName
            // 
            dataGridViewCellStyle1.BackColor = System.Drawing.Color.White;
            dataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.White;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White;
            commandName.DefaultCellStyle = dataGridViewCellStyle1;
            commandName.HeaderText = "Command";
            commandName.Name = "commandName";
            commandName.Resizable = DataGridViewTriState.True;
            commandName.SortMode = DataGridViewColumnSortMode.Automatic;
            // 
            // commandValue
            // 
            commandValue.HeaderText = "Value";
            commandValue.Name = "commandValue";
            commandValue.Width = 150;
            // 
            // commandunit
            // 
            commandunit.HeaderText = "Unit";
            commandunit.Name = "commandunit";
            commandunit.ReadOnly = true;
            commandunit.Width = 70;
            // 
            // commandStart
            // 
            commandStart.HeaderText = "Start Time (sec.)";
            commandStart.Name = "commandStart";
            commandStart.Width = 150;
            // 
            // commandEnd
            // 
            commandEnd.HeaderText = "End Time (sec.)";
            commandEnd.Name = "commandEnd";
            commandEnd.Width = 150;
            // 
            // StartButton
            // 
            StartButton.HeaderText = "Run Button";
            StartButton.Name = "StartButton";
            StartButton.Resizable = DataGridViewTriState.True;
            StartButton.SortMode = DataGridViewColumnSortMode.Automatic;
            StartButton.Text = "Run";
            // 
            // toolStrip1
            // 
            toolStrip1.Items.AddRange(new ToolStripItem[] { toolStripButtonSave, toolStripSeparator1, toolStripButtonSaveAs, toolStripSeparator3, toolStripLabel2, toolStripSeparator4, toolStripButtonTimeShift, toolStripSeparator8, toolStripLabel4, toolStripSeparator9, toolStripButtonDelete, toolStripSeparator10, toolStripLabel3, toolStripSeparator7, toolStripButtonClearAll, toolStripSeparator2, toolStripLabel1, toolStripSeparator6, toolStripButtonCancel, toolStripSeparator5 });
            toolStrip1.Location = new System.Drawing.Point(0, 0);
            toolStrip1.Name = "toolStrip1";
            toolStrip1.Size = new System.Drawing.Size(916, 25);
            toolStrip1.TabIndex = 1;
            toolStrip1.Text = "toolStrip1";
            // 
            // toolStripButtonSave
            // 
            toolStripButtonSave.Enabled = false;
            toolStripButtonSave.ImageTransparentColor = System.Drawing.Color.Magenta;
            toolStripButtonSave.Name = "toolStripButtonSave";
            toolStripButtonSave.Size = new System.Drawing.Size(35, 22);
            toolStripButtonSave.Text = "Save";
            // 
            // toolStripSeparator1
            // 
            toolStripSeparator1.Name = "toolStripSeparator1";
            toolStripSeparator1.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripButtonSaveAs
            // 
            toolStripButtonSaveAs.Enabled = false;
            toolStripButtonSaveAs.ImageTransparentColor = System.Drawing.Color.Magenta;
            toolStripButtonSaveAs.Name = "toolStripButtonSaveAs";
            toolStripButtonSaveAs.Size = new System.Drawing.Size(51, 22);
            toolStripButtonSaveAs.Text = "Save As";
            // 
            // toolStripSeparator3
            // 
            toolStripSeparator3.Name = "toolStripSeparator3";
            toolStripSeparator3.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripLabel2
            // 
            toolStripLabel2.Name = "toolStripLabel2";
            toolStripLabel2.Size = new System.Drawing.Size(43, 22);
            toolStripLabel2.Text = "            ";
            // 
            // toolStripSeparator4
            // 
            toolStripSeparator4.Name = "toolStripSeparator4";
            toolStripSeparator4.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripButtonTimeShift
            // 
            toolStripButtonTimeShift.ImageTransparentColor = System.Drawing.Color.Magenta;
            toolStripButtonTimeShift.Name = "toolStripButtonTimeShift";
            toolStripButtonTimeShift.Size = new System.Drawing.Size(64, 22);
            toolStripButtonTimeShift.Text = "Shift Time";
            toolStripButtonTimeShift.ToolTipText = "Shift the times of the selected rows";
            // 
            // toolStripSeparator8
            // 
            toolStripSeparator8.Name = "toolStripSeparator8";
            toolStripSeparator8.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripLabel4
            // 
            toolStripLabel4.Name = "toolStripLabel4";
            toolStripLabel4.Size = new System.Drawing.Size(43, 22);
            toolStripLabel4.Text = "            ";
            // 
            // toolStripSeparator9
            // 
            toolStripSeparator9.Name = "toolStripSeparator9";
            toolStripSeparator9.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripButtonDelete
            // 
            toolStripButtonDelete.ImageTransparentColor = System.Drawing.Color.Magenta;
            toolStripButtonDelete.Name = "toolStripButtonDelete";
            toolStripButtonDelete.Size = new System.Drawing.Size(44, 22);
            toolStripButtonDelete.Text = "Delete";
            toolStripButtonDelete.ToolTipText = "Delete a selected row";
            // 
            // toolStripSeparator10
            // 
            toolStripSeparator10.Name = "toolStripSeparator10";
            toolStripSeparator10.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripLabel3
            // 
            toolStripLabel3.Name = "toolStripLabel3";
            toolStripLabel3.Size = new System.Drawing.Size(136, 22);
            toolStripLabel3.Text = "                                           ";
            // 
            // toolStripSeparator7
            // 
            toolStripSeparator7.Name = "toolStripSeparator7";
            toolStripSeparator7.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripButtonClearAll
            // 
            toolStripButtonClearAll.ImageTransparentColor = System.Drawing.Color.Magenta;
            toolStripButtonClearAll.Name = "toolStripButtonClearAll";
            toolStripButtonClearAll.Size = new System.Drawing.Size(55, 22);
            toolStripButtonClearAll.Text = "Clear All";
            // 
            // toolStripSeparator2
            // 
            toolStripSeparator2.Name = "toolStripSeparator2";
            toolStripSeparator2.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripLabel1
            // 
            toolStripLabel1.Name = "toolStripLabel1";
            toolStripLabel1.Size = new System.Drawing.Size(43, 22);
            toolStripLabel1.Text = "            ";
            // 
            // toolStripSeparator6
            // 
            toolStripSeparator6.Name = "toolStripSeparator6";
            toolStripSeparator6.Size = new System.Drawing.Size(6, 25);
            // 
            // toolStripButtonCancel
            // 
            toolStripButtonCancel.ImageTransparentColor = System.Drawing.Color.Magenta;
            toolStripButtonCancel.Name = "toolStripButtonCancel";
            toolStripButtonCancel.Size = new System.Drawing.Size(47, 22);
            toolStripButtonCancel.Text = "Cancel";
            // 
            // toolStripSeparator5
            // 
            toolStripSeparator5.Name = "toolStripSeparator5";
            toolStripSeparator5.Size = new System.Drawing.Size(6, 25);

            // 
            // FormEditSequence
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(7F, 17F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(916, 384);
            Controls.Add(toolStrip1);
            Controls.Add(dataGridViewEditSequence);
            Font = new System.Drawing.Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, 0);
            Icon = (Icon)resources.GetObject("$this.Icon");
            Margin = new Padding(3, 4, 3, 4);
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(804, 423);
            Name = "FormEditSequence";
            StartPosition = FormStartPosition.CenterParent;
            Text = "FormEditSequence";

            ((ISupportInitialize)dataGridViewEditSequence).EndInit();
            toolStrip1.ResumeLayout(false);
            toolStrip1.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }



        private void InitContentMenuStrip()
        {
            // Items are added only once, so calling this again does not duplicate the menu.
            if (contextMenuStrip.Items.Count == 0)
            {
                var item = contextMenuStrip.Items.Add("Shfit time for selected row(s)");
                item.Click += ShiftTimeContextMenu_Click;

                _ = contextMenuStrip.Items.Add(new ToolStripSeparator());

                item = contextMenuStrip.Items.Add("Delete selected row(s)");
                item.Click += DeleteRowContextMenu_Click;
            }
        }

        /// <summary>
        /// Menu clicks post their action so it runs after the menu has closed and the click event
        /// has returned.
        /// </summary>
        private void DeleteRowContextMenu_Click(object? sender, EventArgs e) => _ = BeginInvoke((Action)DeleteSelectedRows);
        private void ShiftTimeContextMenu_Click(object? sender, EventArgs e) => _ = BeginInvoke((Action)ShiftTimeForSelectedRows);

        public void ShowContextMenuStip(MouseEventArgs e)
        {
            // The menu opens only when the selection holds at least one real row; it uses the
            // mouse position from the grid event as coordinates on the form.
            if (dataGridViewEditSequence.SelectedRows.Count > 0)
            {
                if (dataGridViewEditSequence.SelectedRows.Count == 1 && dataGridViewEditSequence.SelectedRows[0].Index == dataGridViewEditSequence.RowCount - 1)
                {
                    return;
                }

                contextMenuStrip.Show(this, e.X, e.Y);
            }
        }



        private void InitEventHandlers()
        {
            // Every handler is attached once, from the constructor; attaching them a second time
            // would run each handler twice per event.
            dataGridViewEditSequence.RowsAdded += DataGridViewEditSequenceRowsAdded;
            dataGridViewEditSequence.UserAddedRow += DataGridViewEditSequenceUserAddedRow;
            dataGridViewEditSequence.RowsRemoved += DataGridViewEditSequenceRowsRemoved;
            dataGridViewEditSequence.CellValueChanged += DataGridViewEditSequence_CellValueChanged;
            dataGridViewEditSequence.SortCompare += DataGridViewEditSequenceSortCompare;
            dataGridViewEditSequence.CellEndEdit += DataGridViewEditSequence_CellEndEdit;
            dataGridViewEditSequence.CurrentCellDirtyStateChanged += DataGridView_CurrentCellDirtyStateChanged;
            dataGridViewEditSequence.CellContentClick += DataGridViewCellContentClick;
            dataGridViewEditSequence.MouseClick += DataGridViewEditSequence_MouseClick;


            toolStripButtonSave.Click += ToolStripButtonSaveClick;
            toolStripButtonSaveAs.Click += ToolStripButtonSaveAsClick;
            toolStripButtonCancel.Click += ToolStripButtonCancelClick;
            toolStripButtonClearAll.Click += ToolStripButtonClearAllClick;
            toolStripButtonDelete.Click += ToolStripButtonDeleteClick;
            toolStripButtonTimeShift.Click += ToolStripButtonTimeShift_Click;

            FormClosing += FormEditSequenceFormClosing;
            Load += FormEditSequenceLoad;
            SizeChanged += FormEditSequenceSizeChanged;
        }

        private void DataGridViewEditSequence_MouseClick(object? sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right)
            {
                // Only right clicks act, and the menu is shown after the click event has
                // completed.
                _ = BeginInvoke((Action<MouseEventArgs>)ShowContextMenuStip, [e]);
            }
        }

        /// <summary>
        /// Each finished edit re-sorts the grid; the sort is posted so it happens after the grid
        /// has left edit mode.
        /// </summary>
        private void DataGridViewEditSequence_CellEndEdit(object? sender, DataGridViewCellEventArgs e) => _ = BeginInvoke((Action)SortSequence);
        /// <summary>
        /// A committed edit marks the sequence changed: Mono's grid raises no
        /// CurrentCellDirtyStateChanged.
        /// </summary>
        private void DataGridViewEditSequence_CellValueChanged(object? sender, DataGridViewCellEventArgs e)
        {
            if (!IsFillingOutMode)
            {
                SequenceHasBeenChanged(true);
            }
        }

        /// <summary>
        /// Mono's grid raises no RowsAdded for the row the user adds, only this, for that row;
        /// .NET raises both, this one for the new placeholder row that RowsAdded initialised.
        /// </summary>
        private void DataGridViewEditSequenceUserAddedRow(object? sender, DataGridViewRowEventArgs e) =>
            DataGridViewEditSequenceRowsAdded(sender, new DataGridViewRowsAddedEventArgs(e.Row.Index, 1));
        private void DataGridViewEditSequenceRowsAdded(object? sender, DataGridViewRowsAddedEventArgs e)
        {
            // Also reached from UserAddedRow. e.RowIndex is the first added row and only that row
            // is set up, which fits the single-row adds made here and by the user.
            InitANewRow(e.RowIndex);
            dataGridViewEditSequence.Rows[e.RowIndex].Height = rowHeight;
            // Any added row marks the sequence changed, including rows added while filling;
            // FillOutDataGridView resets the flag afterwards.
            SequenceHasBeenChanged(true);
        }

        /// <summary>
        /// Any removal, including the one done by ClearAll, marks the sequence changed; ClearAll
        /// resets the flag afterwards.
        /// </summary>
        private void DataGridViewEditSequenceRowsRemoved(object? sender, DataGridViewRowsRemovedEventArgs e) => SequenceHasBeenChanged(true);

        private void DataGridViewEditSequenceSortCompare(object? sender, DataGridViewSortCompareEventArgs e)
        {
            // Time columns compare as integers rather than as text, so "9" sorts before "10";
            // other columns, and rows with a null time cell, use the grid's default comparison.
            if (e.Column.Index == startTimeColIndex || e.Column.Index == endTimeColIndex)
            {
                var val1 = dataGridViewEditSequence.Rows[e.RowIndex1].Cells[e.Column.Index].Value;
                var val2 = dataGridViewEditSequence.Rows[e.RowIndex2].Cells[e.Column.Index].Value;
                if (val1 is not null && val2 is not null)
                {
                    _ = int.TryParse(val1.ToString(), out var intVal1);
                    _ = int.TryParse(val2.ToString(), out var intVal2);

                    // Equal times compare as equal. Unparsable values count as 0 because
                    // TryParse leaves the out value at zero.
                    e.SortResult = intVal1.CompareTo(intVal2);
                    e.Handled = true;
                }
                else
                {
                    e.Handled = false;
                }
            }
            else
            {
                e.Handled = false;
            }
        }

        private void FormEditSequenceSizeChanged(object? sender, EventArgs e) => ReLayout();

        private void DataGridView_CurrentCellDirtyStateChanged(object? sender, EventArgs e)
        {
            // Programmatic writes are ignored, as is a state change with no current cell.
            if (IsFillingOutMode || dataGridViewEditSequence.CurrentCell == null)
            {
                return;
            }

            var colIndex = dataGridViewEditSequence.CurrentCell.ColumnIndex;
            var rowIndex = dataGridViewEditSequence.CurrentCell.RowIndex;
            // Fallbacks used when input is missing or invalid: value 1, start time 0, end time 1.
            var value = 1d;
            var time = 0d;
            var endTime = 1d;

            if (dataGridViewEditSequence.IsCurrentCellDirty)
            {
                SequenceHasBeenChanged(true);

                // The edited row updates its own command in the sequence; rows added by the user
                // have none and are read back only at save time.
                if (_commSequence != null && dataGridViewEditSequence.Rows[rowIndex].Tag is int commandIndex)
                {
                    var cmd = _commSequence[commandIndex];
                    if (cmd != null)
                    {
                        // Nothing is done while the edited cell has no value.
                        if (dataGridViewEditSequence.CurrentCell?.Value == null)
                        {
                            return;
                        }

                        // Committing moves the pending edit into the cell value, so the reads
                        // below see what the user typed or picked.
                        _ = dataGridViewEditSequence.CommitEdit(DataGridViewDataErrorContexts.LeaveControl);

                        if (dataGridViewEditSequence.Rows[rowIndex].Cells[commandColIndex].Value != null)
                        {
                            var val = dataGridViewEditSequence.Rows[rowIndex].Cells[commandColIndex].Value?.ToString();
                            // The command type is re-read from the command cell on every edit, and
                            // the cell is then rewritten with the command's own friendly name.
                            cmd.SequenceCommandType = cmd.GetCommandTypeByFriendlyName(val ?? "");

                            SetRowValues(cmd.GetFriendlyName(), null, null, null, null, rowIndex);
                        }

                        cmd.GetAutoGeneratedETFCommandDescription(out var commandFriendlyValue, out var commandUnit);

                        // A newly picked command takes its value and unit from its description,
                        // and time cells still showing N/A become 0 and 1.
                        if (colIndex == commandColIndex)
                        {
                            string startTimeStr = null;
                            string endTimeStr = null;
                            if (dataGridViewEditSequence.Rows[rowIndex].Cells[startTimeColIndex].Value?.ToString() == NAInput)
                            {
                                var tm = (int)Math.Floor(time + 0.5d);
                                startTimeStr = tm.ToString(StringTools.CurrentAppCulturInfo);
                            }

                            if (dataGridViewEditSequence.Rows[rowIndex].Cells[endTimeColIndex].Value?.ToString() == NAInput)
                            {
                                var tm = (int)Math.Floor(endTime + 0.5d);
                                endTimeStr = tm.ToString(StringTools.CurrentAppCulturInfo);
                            }

                            SetRowValues(null, commandFriendlyValue, commandUnit, startTimeStr, endTimeStr, rowIndex);
                        }
                        else
                        {
                            var valValueStr = dataGridViewEditSequence.CurrentCell.Value?.ToString() ?? "";
                            var isIncorrectValue = false;
                            var msg = string.Empty;

                            switch (colIndex)
                            {
                                case valueColIndex:
                                    // String-output commands take the raw text, and the cell is
                                    // not rewritten.
                                    if (cmd.IsCommandTypeStringOut(cmd.SequenceCommandType))
                                    {
                                        cmd.CommandETFValue = valValueStr;
                                    }
                                    else
                                    {
                                        // Commands whose value displays as a dash keep the dash,
                                        // whatever was typed.
                                        if (commandFriendlyValue == "-")
                                        {
                                            SetRowValues(null, "-", null, null, null, rowIndex);
                                        }
                                        else

                                        if (commandFriendlyValue.Equals("ON", StringComparison.CurrentCultureIgnoreCase) || commandFriendlyValue.Equals("OFF", StringComparison.CurrentCultureIgnoreCase))
                                        {
                                            // ON/OFF commands accept the two constants in any
                                            // letter case and store "1" or "0"; any other text
                                            // falls back to ON.
                                            var onOrOff = valValueStr.ToUpper(StringTools.CurrentAppCulturInfo);

                                            if (onOrOff == Constants.BoolValueOnOutput)
                                            {
                                                cmd.CommandETFValue = "1";
                                                SetRowValues(null, onOrOff, null, null, null, rowIndex);
                                            }
                                            else if (onOrOff == Constants.BoolValueOffOutput)
                                            {
                                                cmd.CommandETFValue = "0";
                                                SetRowValues(null, onOrOff, null, null, null, rowIndex);
                                            }
                                            else
                                            {
                                                cmd.CommandETFValue = "1";
                                                SetRowValues(null, Constants.BoolValueOnOutput, null, null, null, rowIndex);
                                            }
                                        }
                                        else
                                        {
                                            // Non-numeric input is reported and replaced by 1. The
                                            // value is then converted for the command's instrument
                                            // type and redisplayed from the command's description.
                                            if (!double.TryParse(valValueStr, out value))
                                            {
                                                isIncorrectValue = true;
                                                msg = $"{dataGridViewEditSequence.Columns[colIndex].HeaderText} must be a number.";

                                                value = 1d;
                                            }

                                            cmd.CommandETFValue = _commSequence != null ? _commSequence.UserFriendlyValueToETFValue(value, cmd.InstrumentType, cmd.SequenceCommandType) : string.Empty;

                                            cmd.GetAutoGeneratedETFCommandDescription(out commandFriendlyValue, out var commandUnit2);
                                            SetRowValues(null, commandFriendlyValue, null, null, null, rowIndex);
                                        }
                                    }
                                    break;

                                case startTimeColIndex:
                                case endTimeColIndex:
                                    // A null start cell is read as empty text, which fails parsing
                                    // and resets the start to 0.
                                    if (dataGridViewEditSequence.Rows[rowIndex].Cells[startTimeColIndex].Value == null)
                                    {
                                        valValueStr = "";
                                    }
                                    else
                                    {
                                        valValueStr = dataGridViewEditSequence.Rows[rowIndex].Cells[startTimeColIndex].Value?.ToString();
                                    }

                                    // Both time cases read the start cell first, so editing
                                    // either time re-validates both; start must round to 0 or
                                    // more, else it becomes 0.
                                    if (!double.TryParse(valValueStr, out value) || (int)Math.Floor(value + 0.5d) < 0)
                                    {
                                        isIncorrectValue = true;
                                        msg = $"{dataGridViewEditSequence.Columns[colIndex].HeaderText} must be a integer number that is greater then -1.";

                                        value = 0d;
                                    }

                                    cmd.CommandStartTime = value;
                                    var tmInt = (int)Math.Floor(cmd.CommandStartTime + 0.5d);
                                    SetRowValues(null, null, null, tmInt.ToString(StringTools.CurrentAppCulturInfo), null, rowIndex);

                                    if (dataGridViewEditSequence.Rows[rowIndex].Cells[endTimeColIndex].Value == null)
                                    {
                                        valValueStr = "";
                                    }
                                    else
                                    {
                                        var val = dataGridViewEditSequence.Rows[rowIndex].Cells[endTimeColIndex].Value?.ToString();

                                        valValueStr = val != null ? val : string.Empty;
                                    }

                                    // End must round strictly above start. Start "2.6" is stored
                                    // as 2.6 and shown as 3; an end of "3.2" rounds to 3, which is
                                    // not above 3, so the end becomes 3.6 and is shown as 4.
                                    if (!double.TryParse(valValueStr, out value) || (int)Math.Floor(value + 0.5d) <= (int)Math.Floor(cmd.CommandStartTime + 0.5d))
                                    {
                                        isIncorrectValue = true;
                                        msg = $"{dataGridViewEditSequence.Columns[colIndex].HeaderText} must be a integer number that is greater then {dataGridViewEditSequence.Columns[startTimeColIndex].HeaderText}";

                                        value = cmd.CommandStartTime + 1d;
                                    }

                                    cmd.CommandEndTime = value;
                                    tmInt = (int)Math.Floor(cmd.CommandEndTime + 0.5d);
                                    SetRowValues(null, null, null, null, tmInt.ToString(StringTools.CurrentAppCulturInfo), rowIndex);

                                    break;
                            }

                            if (isIncorrectValue)
                            {
                                // Invalid input is passed with the built message to the debug
                                // helper, after the cell has already been corrected.
                                DebugTools.HandleExceptionWithExtraMessage(msg, null);
                            }
                        }
                    }
                }
            }
        }

        private void DataGridViewCellContentClick(object? sender, DataGridViewCellEventArgs e)
        {
            // Only test mode reacts to cell clicks, and only in the Start button column.
            if (_commSequence == null || dataGridViewEditSequence.CurrentCell == null)
            {
                return;
            }

            if (isCommandTestMode)
            {
                var colIndex = dataGridViewEditSequence.CurrentCell.ColumnIndex;
                var rowIndex = dataGridViewEditSequence.CurrentCell.RowIndex;
                // The clicked row must map to a command in the sequence; the grid is sorted, so
                // the row's own command index is used.
                if (rowIndex < 0 || dataGridViewEditSequence.Rows[rowIndex].Tag is not int commandIndex)
                {
                    return;
                }

                if (colIndex == startButtonColIndex)
                {
                    // On success the row's countdown starts from the command's end time truncated
                    // to whole seconds, so 4.9 gives 4; the counter is indexed by grid row, the
                    // same index the timer uses to find the button.
                    if (RunASequenceCommand(commandIndex))
                    {
                        if (_commSequence[commandIndex] is Command cmd)
                        {
                            if (cmd is not null && rowIndex < HardwareTestCountingDownCounterList.Count)
                            {
                                HardwareTestCountingDownCounterList[rowIndex] = (int)cmd.CommandEndTime;
                            }
                        }
                    }
                }
            }
        }

        private void FormEditSequenceLoad(object? sender, EventArgs e)
        {
            // Test mode turns off the editing tools; Save and Save As stay disabled there because
            // change tracking is off.
            if (isCommandTestMode)
            {
                toolStripButtonClearAll.Enabled = false;
                toolStripButtonDelete.Enabled = false;
                toolStripButtonTimeShift.Enabled = false;
            }
            else
            {
                toolStripButtonClearAll.Enabled = true;
                toolStripButtonDelete.Enabled = true;
                toolStripButtonTimeShift.Enabled = true;
            }

            // Layout runs before filling so the column widths suit the mode; filling then ends
            // with the sequence marked unchanged.
            ReLayout();
            FillOutDataGridView();
        }

        private void ToolStripButtonSaveClick(object? sender, EventArgs e)
        {
            if (isCommandTestMode)
            {
                return;
            }

            // The grid rows, not the per-cell edits, are the source for saving: the sequence is
            // rebuilt from the validated rows before its text is generated.
            if (CheckValidationBeforeSave(out var list))
            {
                if (_commSequence == null) { return; }

                ApplyCommandList(list);
                var content = GetGeneratedTextContent(_commSequence);

                if (!string.IsNullOrWhiteSpace(content))
                {
                    // An existing file is overwritten only after confirmation; declining leaves
                    // the sequence marked changed, so quitting still prompts.
                    if (!string.IsNullOrWhiteSpace(_currentSequenceFileName))
                    {
                        if (MessageBox.Show($"Are you sure to overwrite {_currentSequenceFileName}?", "Save", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            _ = SaveFile(_currentSequenceFileName, content);
                        }
                    }
                    else
                    {
                        // A sequence without a file name goes through the Save As dialog.
                        _ = SaveAsFile(content);
                    }
                }
            }
            else
            {
                _ = MessageBox.Show("One or more command(s) may not be valid, the current sequence cannot be saved!", "Cannot Save", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private void ToolStripButtonSaveAsClick(object? sender, EventArgs e)
        {
            if (isCommandTestMode)
            {
                return;
            }

            // When validation fails, Save As does nothing and shows none of the warning that Save
            // shows.
            if (CheckValidationBeforeSave(out var list))
            {
                if (_commSequence == null) { return; }

                // Save As, like Save, rebuilds and writes the dialog's own sequence.
                ApplyCommandList(list);
                var content = GetGeneratedTextContent(_commSequence);

                if (!string.IsNullOrWhiteSpace(content))
                {
                    _ = SaveAsFile(content);
                }
            }
        }

        /// <summary>
        /// Rebuilds the dialog's sequence from the validated list, keeping its name, and refills
        /// the grid from it, so each row again holds the index of its command.
        /// </summary>
        private void ApplyCommandList(List<Command> list)
        {
            // The name is read before CleanAll and set again after it, so the rebuilt sequence
            // keeps it.
            var sequenceName = _commSequence.SequenceName;
            _commSequence.CleanAll();
            _commSequence.SequenceName = sequenceName;
            _commSequence.AddACommandList(list);
            // Refilling tags the rows 0 to n-1 in the new order and marks the grid unchanged; the
            // next line marks it changed again, and only a successful write clears that.
            FillOutDataGridView();
            SequenceHasBeenChanged(true);
        }

        private void ToolStripButtonCancelClick(object? sender, EventArgs e)
        {
            // Closing asks ConfirmQuit once, in FormClosing, and ends ShowDialog so that
            // InitAndShowDialog returns; a hidden modal form leaves the caller's window disabled
            // under Mono and asks twice there.
            Close();
        }

        private void ToolStripButtonClearAllClick(object? sender, EventArgs e)
        {
            // No is the default button; confirming clears only the grid, and ClearAll leaves the
            // sequence marked unchanged.
            if (MessageBox.Show("Are you sure to clear the current sequence?", "Clear current sequence", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
            {
                ClearAll();
            }
        }

        private void FormEditSequenceFormClosing(object? sender, FormClosingEventArgs e)
        {
            // Every close, from the Cancel button or from the window's close box, passes through
            // ConfirmQuit and can be refused.
            e.Cancel = !ConfirmQuit();
        }

        private void ToolStripButtonDeleteClick(object? sender, EventArgs e)
        {
            // Runs directly, while the context menu item posts the same call.
            DeleteSelectedRows();
        }

        private void ToolStripButtonTimeShift_Click(object? sender, EventArgs e) => _ = BeginInvoke((Action)ShiftTimeForSelectedRows);

        #region Counting Down Timer

        /// <summary>
        /// A Windows Forms timer, created on first use and then reused; its ticks run on the UI
        /// thread, so the tick handler can update grid cells directly.
        /// </summary>
        private Timer? countingDownTimer { get; set; }

        private void StartCountingDownTimer()
        {
            if (countingDownTimer == null)
            {
                countingDownTimer = new Timer();
                countingDownTimer.Tick += CountingDownTimer_Tick;
                countingDownTimer.Interval = 1_000; // 1 second
            }

            countingDownTimer.Start();
        }

        private void CountingDownTimer_Tick(object? sender, EventArgs e)
        {
            // Counters are applied only while their count equals the grid's row count, so counter
            // i drives the button in row i.
            if (isCommandTestMode && HardwareTestCountingDownCounterList.Count == dataGridViewEditSequence.RowCount)
            {
                for (var i = 0; i < HardwareTestCountingDownCounterList.Count; i++)
                {
                    var cell = dataGridViewEditSequence.Rows[i].Cells[startButtonColIndex];
                    if (cell is not null)
                    {
                        // A counter of 3 shows "Time Remaining: 3 sec.", then 2 and 1 on the next
                        // ticks, and the fourth tick shows the Start text again.
                        if (HardwareTestCountingDownCounterList[i] > 0)
                        {
                            cell.Value = $"Time Remaining: {HardwareTestCountingDownCounterList[i]} sec.";
                            HardwareTestCountingDownCounterList[i]--;
                        }
                        else
                        {
                            cell.Value = TestButtonText;
                        }
                    }
                }
            }
        }

        private void StopCountingDownTimer()
        {
            // Stopping leaves the timer and its counters in place for a later test session.
            countingDownTimer?.Stop();
        }

        #endregion Counting Down Timer
    }
}
