/*
 * Empty abstract writer base whose items must derive from AbstractWriteItem.
 */
namespace WelmeTia.Data.DataOps
{
    public abstract class AbstractDataWriteToDB<T, TUri, TBody>
        : AbstractDataWrite<T>
        where T : AbstractWriteItem<TUri, TBody>
    {
        protected AbstractDataWriteToDB()
        {
        }
    }
}
