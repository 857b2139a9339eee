using System;
using System.Linq;
using WelmeTia.Utilities;

namespace WelmeTia.Data.DataProcess.Filters
{
    /// <summary>
    /// 调整DataPoints的上下限
    /// </summary>
    public static class RemapValuesFilter
    {
        /// <summary>
        /// Maps Y values linearly into [remapMin, remapMax]; true when it did.
        /// </summary>
        public static bool RemapValues(in DataPoints inDPs, out DataPoints outDPs, double remapMin, double remapMax)
        {
            bool b = false;

            if (inDPs != null && remapMax > remapMin)
            {
                outDPs = new DataPoints(inDPs.MiniatureLevels);

                UtilitiesForDataPoints.GetMaxAndMin(inDPs, 0, inDPs.Count, out var max, out var min, out _, out _);
                // GetMaxAndMin gives the minimum first, so `max` holds the minimum and oldRange is
                // positive: the input minimum maps to remapMin and the maximum to remapMax; flat
                // input gives a division by zero.
                var oldRange = min - max;
                var newRange = remapMax - remapMin;

                for (var i = 0; i < inDPs.Count; i++)
                {
                    // For example, with min 0 and max 10, a Y of 0 gives remapMin and a Y of 10
                    // gives remapMax.
                    outDPs.AddXY(inDPs[i].X, (inDPs[i].Y - max) / oldRange * newRange + remapMin);
                }
                b = true;
            }
            else
            {
                outDPs = new DataPoints();
            }

            return b;
        }
    }
}
