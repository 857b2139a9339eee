using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace WelmeTia.Utilities
{
    /// <summary>
    /// Names, times and machine facts for logs, reports and window titles.
    /// </summary>
    public static class SystemTools
    {
        public static string GetAppExecutableName()
        {
            return Path.GetFileName(Assembly.GetEntryAssembly()?.Location ?? Process.GetCurrentProcess().MainModule?.FileName ?? string.Empty);
        }

        public static string GetComputerName() => Environment.MachineName;

        /// <summary>
        /// "yyyy-MM-dd HH:mm", or with seconds; a file name needs only its ':' replaced.
        /// </summary>
        public static string LogTime(DateTime dt, bool withSeconds = false)
        {
            return dt.ToString(withSeconds ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd HH:mm", StringTools.CurrentAppCulturInfo);
        }

        public static string LogTimeMillisecond() => DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", StringTools.CurrentAppCulturInfo);

        public static string ReportTime() => LogTimeMillisecond();

        /// <summary>
        /// "app_computer_yyyyMMdd", one report file a program, computer and day.
        /// </summary>
        public static string LogFileNamePrefixGenerator()
        {
            return $"{Path.GetFileNameWithoutExtension(GetAppExecutableName())}_{GetComputerName()}_{DateTime.Now:yyyyMMdd}";
        }

        public static string GenerateMainFormTitleBase(bool withComputerName)
        {
            var assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            string title = $"{Path.GetFileNameWithoutExtension(GetAppExecutableName())} v{assembly.GetName().Version}";
            return withComputerName ? $"{title} - {GetComputerName()}" : title;
        }

        [StructLayout(LayoutKind.Sequential)]
        private class MEMORYSTATUSEX
        {
            public uint dwLength = (uint)Marshal.SizeOf(typeof(MEMORYSTATUSEX));
            public uint dwMemoryLoad;
            public ulong ullTotalPhys, ullAvailPhys, ullTotalPageFile, ullAvailPageFile, ullTotalVirtual, ullAvailVirtual, ullAvailExtendedVirtual;
        }

        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern bool GlobalMemoryStatusEx([In, Out] MEMORYSTATUSEX buffer);

        /// <summary>
        /// Physical memory in KB: from the kernel on Windows, from /proc/meminfo elsewhere (WMI
        /// is not there under Mono); 0 when neither answers.
        /// </summary>
        public static long GetTotalInstalledRAMInKB()
        {
            try
            {
                if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                {
                    var status = new MEMORYSTATUSEX();
                    return GlobalMemoryStatusEx(status) ? (long)(status.ullTotalPhys / 1024) : 0;
                }
                var line = File.ReadLines("/proc/meminfo").First(l => l.StartsWith("MemTotal:"));
                return long.Parse(line.Split((char[]?)null, StringSplitOptions.RemoveEmptyEntries)[1]);
            }
            catch (Exception ex)
            {
                DebugTools.HandleException(ex);
                return 0;
            }
        }
    }
}
