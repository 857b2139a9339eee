using System;

namespace WelmeTia.WinFormsUI
{
    /// <summary>
    /// The text SequenceEditor reports with a command test.
    /// </summary>
    public class SequenceEditorEventArgs : EventArgs
    {
        public string Message { get; set; } = "";
    }
}
