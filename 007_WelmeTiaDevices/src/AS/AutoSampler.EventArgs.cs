/*
 * Event argument types for auto-sampler notifications; the timeout case carries an optional error
 * message.
 */
namespace WelmeTia.Devices.AS
{
    public class BaseAutoSamplerEventArgs : EventArgs
    {
    }

    public class AutoSamplerTimeOutEventArgs : BaseAutoSamplerEventArgs
    {
        public string? ErrorMessage { get; set; }
    }
}
