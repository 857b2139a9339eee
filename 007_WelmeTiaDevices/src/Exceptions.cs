namespace WelmeTia.Devices
{
    /// <summary>
    /// A 2700 board frame that was dropped or found wrong while reading the detector stream.
    /// </summary>
    public class Wrong2700FrameExceptions : Exception
    {
        public Wrong2700FrameExceptions(string message) : base(message) { }
    }
}

namespace WelmeTia.Utilities
{
    /// <summary>
    /// An error that the 2600/2700 instrument reported in a reply.
    /// </summary>
    public class InstrumentErrorInforException : Exception
    {
        public InstrumentErrorInforException(string message) : base(message) { }
    }
}
