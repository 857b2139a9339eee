namespace WelmeTia.Data.DataOps
{
    /// <summary>
    /// Base of the data readers and writers: failures are reported through OnError.
    /// </summary>
    public abstract class AbstractDataOps
    {
        public event EventHandler<ErrorEventArgs>? OnError;

        protected void RaiseOnErrorEvent(Exception ex, string extraMessage)
        {
            OnError?.Invoke(this, new ErrorEventArgs(ex, extraMessage));
        }
    }
}
