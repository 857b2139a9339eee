using WelmeTia.Data.DataProcess;

namespace WelmeTia.Data.DataProcess.Filters
{
    public class AdjustSlopeFilter
    {

        /// <summary>
        /// The method removes a linear drift estimated from the mean levels at both ends of the
        /// curve. It needs more than 10 points, and more than minimumPoints / 2.
        /// </summary>
        public static bool Calc(DataPoints readings, out DataPoints balancedReadings, int minimumPoints = 10)
        {
            bool calculated = false;
            if (readings != null && readings.Count > 10 && minimumPoints / 2 < readings.Count)
            {
                double slopeStart = 0.0;
                double slopeEnd = 0.0;
                int listCount = readings.Count;
                // minimumPoints/2 points are averaged at each end: five with the default of 10.
                for (int i = 0; i < minimumPoints / 2; i++)
                {
                    slopeStart += readings[i].Y;
                    slopeEnd += readings[listCount - 1 - i].Y;
                }
                slopeStart /= (minimumPoints / 2);
                slopeEnd /= (minimumPoints / 2);

                // The slope is the difference in end levels spread across the curve length.
                double slopeA = (slopeEnd - slopeStart) / (listCount - (minimumPoints / 2));

                balancedReadings = new DataPoints();
                int cnt = readings.Count;
                for (int i = 0; i < cnt; i++)
                {
                    // The correction pivots about the middle index, so the middle point keeps its
                    // value and the two ends move in opposite directions.
                    balancedReadings.AddXY(readings[i].X, readings[i].Y - slopeA * (i - listCount / 2));
                }

                calculated = true;
            }
            else
            {
                // On failure an empty curve is returned, never null.
                balancedReadings = new DataPoints();
            }

            return calculated;
        }
    }
}
