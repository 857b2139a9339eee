using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace WelmeTia.Utilities
{
    /// <summary>
    /// Culture names and resource file names used for localization.
    /// </summary>
    public static class GlobalizationTools
    {
        /// <summary>
        /// CultureInfo.CurrentCulture's name will be set when the app is first loaded. 
        /// </summary>
		 public const string DefaultCultrueName = "en-US";

        //!!! the filename and the content of the file doesn't have to consist with the name of the culture.
        //Do not use this key directly, but use GetResourcesStringsFileName(string cultureName) to append the suffix to cultureName and finally
        //generate a string for a file's name which contains resources string
        private const string ResourcesStringsFileName_Suffix = "_ResStrings";

        /// <summary>
        /// Append the suffix ResourcesStringsFileName_Suffix to cultureName to generate a string for a file's name
        /// which contains resources string
        /// </summary>
        public static string GetResourcesStringsFileName(string cultureName)
        {
            // For example "en-US" gives "en-US_ResStrings".
            return cultureName + ResourcesStringsFileName_Suffix;
        }

        /// <summary>
        /// The codes of all localizable cultures which are supported by the system.
        /// Only these supported cultures will be listed in the combobox for the Settings and other dialogs.
        /// Add culture's code to this list to support more localizable cultures
        /// 
        /// These localization language choices are not directly actionable on the application - the user has to restart the app for the
        /// changes to take effect.
        /// The CurrentCulture cannot be updated once a thread is started - once it is created, it's best to set it as the currentCulture.
        /// All threads start life with the default culture, you have to set the CurrentCulture to the threads you want. When you
        /// set it, all thread-derived IFormatProvider classes will pick it up.
        /// This is why on startup, we can test if the language has been changed and then update the CurrentThreadCulture to match the
        /// new language that the user picked as part of the Settings dialogue.
        /// </summary>
		private static readonly List<string> listOfLocalizableCultureNames = new List<string> { "en-US" };

        /// <summary>
        /// Read-only view over the private list; only "en-US" is listed now, so adding a culture
        /// means adding its name to listOfLocalizableCultureNames.
        /// </summary>
        public static ReadOnlyCollection<string> LocalizableCultureNames { get; } =
                new ReadOnlyCollection<string>(listOfLocalizableCultureNames);
    }
}
