namespace WelmeTia.IO.Ports
{
    /// <summary>
    /// USB vendor and product IDs of a COM port.
    /// </summary>
    public class VID_PID
    {
        public string VID { get; set; } = "";
        public string PID { get; set; } = "";
    }
}
