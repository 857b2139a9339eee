/*
 * Shifts every Y of a DataPoints series by one constant from GetMaxAndMin, keeping X and
 * MiniatureLevels. Null input gives an empty series and false.
 */
using System;
using System.Linq;
using WelmeTia.Utilities;

namespace WelmeTia.Data.DataProcess.Filters
{
    /// <summary>
    /// 减去DataPoints的基线
    /// </summary>
    public static class SubtractBaselineFilter
    {
        public static bool SubtractBaseline(in DataPoints inDPs, out DataPoints outDPs)
        {
            bool b = false;

            if (inDPs != null)
            {
                outDPs = new DataPoints(inDPs.MiniatureLevels);

                // The first out value of GetMaxAndMin, called with 0 and Count, is subtracted from
                // every Y.
                UtilitiesForDataPoints.GetMaxAndMin(inDPs, 0, inDPs.Count, out var max, out _, out _, out _);

                for (var i = 0; i < inDPs.Count; i++)
                {
                    outDPs.AddXY(inDPs[i].X, inDPs[i].Y - max);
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
