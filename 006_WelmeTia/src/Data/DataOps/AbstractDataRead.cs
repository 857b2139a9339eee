/*
 * Empty abstract base with only a protected constructor for subclassing.
 */
namespace WelmeTia.Data.DataOps
{
    public abstract class AbstractDataRead
    {
        protected AbstractDataRead()
        {
        }
    }
}
