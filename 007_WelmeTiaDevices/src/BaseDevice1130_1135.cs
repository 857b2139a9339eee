/*
 * Empty abstract layer over AbstractDevice that only derived classes can construct.
 */
using System.Collections.Concurrent;
using WelmeTia.IO.Ports;

namespace WelmeTia.Devices
{
#nullable disable
    public abstract class BaseDevice1130_1135 : AbstractDevice
    {
        protected BaseDevice1130_1135()
        {
        }
    }
}
