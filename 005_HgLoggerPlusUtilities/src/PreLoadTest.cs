using DocumentFormat.OpenXml.Drawing.Diagrams;
using DocumentFormat.OpenXml.Spreadsheet;
using System.IO.Ports;
using static System.Runtime.InteropServices.JavaScript.JSType;

namespace HgLoggerPlusUtilities
{
    public static class PreLoadTest
    {
        public static void Test()
        {
            
        }
    }
}
