/*
 * A fixed window count and a list of window start indexes.
 */
using System.Collections.Generic;

namespace WelmeTia.Data.DataProcess
{
    public class PeakTimeWindowFor2700
    {
        public const int NumberOfWindows = 4;

        public readonly List<int> StartIndexOfWindows = new List<int>();
    }
}
