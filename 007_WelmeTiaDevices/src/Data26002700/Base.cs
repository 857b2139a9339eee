/*
 * Declares two empty abstract internal classes, BaseImporter and BaseExporter.
 */
namespace WelmeTia.Devices.Data26002700
{
    internal abstract class BaseImporter
    {
    }

    internal abstract class BaseExporter
    {
    }
}
