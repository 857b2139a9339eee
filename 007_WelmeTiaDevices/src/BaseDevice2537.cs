/*
 * Memberless abstract subclass of AbstractDevice; its protected constructor serves derived classes
 * only.
 */
using System.Collections.Concurrent;

namespace WelmeTia.Devices
{
#nullable disable
    public abstract class BaseDevice2537 : AbstractDevice
    {
        protected BaseDevice2537() : base()
        {
        }
    }
}
