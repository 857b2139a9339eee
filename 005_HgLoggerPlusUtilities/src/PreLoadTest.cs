/*
 * Holds an empty static Test method; calling it does nothing.
 */
using DocumentFormat.OpenXml.Drawing.Diagrams;
using DocumentFormat.OpenXml.Spreadsheet;
using System.IO.Ports;

namespace HgLoggerPlusUtilities
{
    public static class PreLoadTest
    {
        public static void Test()
        {
            
        }
    }
}
