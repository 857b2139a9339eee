/*
 * Finds default method files stored as string resources, keyed by the method type name, a
 * backslash and a file name. GetDefaultEFTFile fetches one file's text by that key.
 * GetDefaultEtfFileList walks the current culture's resource set, keeps keys that name an .etf or
 * .etfx file under the given method, and returns them with the prefix removed.
 */
using System.Collections;
using System.Globalization;
using System.Resources;

namespace WelmeTia.Devices.EPA_Methods
{
    public static class ETF_Resources
    {
        internal const string Method_Filename_Divider = @"\";

        internal static List<string> EtfFileExtensions = new List<string>
        {
            ".etf", ".etfx"
        };

        public static string GetDefaultEFTFile(Types.EPA_MethodType methodType,
            string etfFileName)
        {
            // ResourceManager.GetString returns null when no resource has this key.
            return Properties.Resources.ResourceManager.GetString($"{methodType.ToString()}{Method_Filename_Divider}{etfFileName}");
        }

        public static IList<string> GetDefaultEtfFileList(Types.EPA_MethodType methodType)
        {
            List<string> etfList = new List<string>();
            ResourceSet resourcesSet = Properties.Resources.ResourceManager.
                GetResourceSet(CultureInfo.CurrentCulture, true, true);
            if (resourcesSet != null)
            {
                foreach (DictionaryEntry dict in resourcesSet)
                {
                    string? key = dict.Key?.ToString();
                    if (key != null && IsEtfFilename(key))
                    {
                        if (key.Contains($"{methodType.ToString()}{Method_Filename_Divider}"))
                        {
                            // Replace removes every occurrence of the prefix, so a key such as
                            // <method>\Default.etf yields Default.etf.
                            etfList.Add(key.Replace($"{methodType.ToString()}{Method_Filename_Divider}", ""));
                        }
                    }
                }
            }

            return etfList;
        }

        internal static bool IsEtfFilename(string filename)
        {
            foreach (string str in EtfFileExtensions)
            {
                // Compares lowercase forms and matches anywhere in the name, so ".etf" alone also
                // accepts .etfx and names with .ETF in the middle.
                if (filename.ToLower().Contains(str.ToLower()))
                    return true;
            }

            return false;
        }
    }
}
