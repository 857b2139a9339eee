/*
 * Abstract item pairing a target URI with the body to write there.
 */
namespace WelmeTia.Data.DataOps
{
    public abstract class AbstractWriteItem<TUri, TBody>
    {
        public abstract TUri URI { get; }
        public abstract TBody Body { get; }

        protected AbstractWriteItem()
        {
        }
    }
}
