/*
 * Holds the strip lines along the X axis and the data-point markers to draw together. Create
 * copies the items of the given lists into the instance's own lists and treats a null list as
 * empty, so adding to or removing from the caller's lists afterwards does not change the area.
 */
using System.Collections.Generic;
using WelmeTia.Data.DataProcess;

namespace WelmeTia.MSChart
{
    public class MarkedArea
    {
        /// <summary>
        /// Getter-only and set once, so the list object never changes; Create and callers change
        /// only its contents.
        /// </summary>
        private List<StripLineOfCurve> _StripLinesOfCurve_ToAxisX { get; } = new List<StripLineOfCurve>();
        public List<StripLineOfCurve> StripLinesOfCurve_ToAxisX
        {
            get
            {
                return _StripLinesOfCurve_ToAxisX;
            }
        }

        private List<MarkerOfDataPoint> _MarkerOfDataPoints { get; } = new List<MarkerOfDataPoint>();
        public List<MarkerOfDataPoint> MarkerOfDataPoints
        {
            get
            {
                return _MarkerOfDataPoints;
            }
        }

        public static MarkedArea Create(List<StripLineOfCurve> stripLineOfCurves_ToAxisX, List<MarkerOfDataPoint> markerOfDataPoints)
        {
            var markedArea = new MarkedArea();
            
            if (stripLineOfCurves_ToAxisX != null)
            {
                markedArea._StripLinesOfCurve_ToAxisX.AddRange(stripLineOfCurves_ToAxisX);
            }

            if (markerOfDataPoints != null)
            {
                markedArea._MarkerOfDataPoints.AddRange(markerOfDataPoints);
            }

            return markedArea;
        }

    }
}
