/*
 * Builds a save-as path that swaps a file's extension and, when that path already exists, searches
 * for a free numbered variant.
 */
using System.IO;
using System.Net.Mail;

namespace WelmeTia.Utilities
{
    public static class FileSystemTools
    {
        /// <summary>
        /// Returns false if the file already exists and another save as file name is suggested.
        /// </summary>
        public static bool TryGetSaveAsFileName(in string oriFilename, out string saveAsFilename, out string saveAsFilenameAlternative, in string newExtension)
        {
            bool ret;
            string directoryName = Path.GetDirectoryName(oriFilename) ?? "";
            string withoutExtension = Path.GetFileNameWithoutExtension(oriFilename);
            // newExtension is expected without a leading dot, since one is inserted here. A root
            // path or a bare file name gives an empty directory, so the result is then a relative
            // path.
            saveAsFilename = Path.Combine(directoryName, withoutExtension + "." + newExtension);
            ret = !File.Exists(saveAsFilename);
            saveAsFilenameAlternative = saveAsFilename;

            if(!ret)
            {
                bool op = false;
                int cnt = 1;

                while(!op)
                {
                    // Numbers start at 1 and rise until a free name is found. For example, if
                    // report.xml and report (1).xml both exist, the alternative is report (2).xml.
                    saveAsFilenameAlternative = Path.Combine(directoryName, withoutExtension + $" ({cnt++})" + "." + newExtension);
                    op = !File.Exists(saveAsFilenameAlternative);
                }
            }

            return ret;
        }
    }
}
