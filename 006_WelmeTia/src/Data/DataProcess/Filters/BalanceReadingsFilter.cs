/*
 * Removes a straight-line drift from a curve by comparing the mean Y of its first and last
 * calcPoint/2 points and subtracting a line pivoted on the middle index. The result is a new
 * DataPoints with the same X values, named and coloured as the chosen curve type's balanced curve.
 * When readings is null or holds no more than calcPoint points, it returns false with an empty
 * DataPoints.
 */
using WelmeTia.Data.DataProcess;
using static WelmeTia.ChartsDefinitions.ForInstrumentsTester;

namespace WelmeTia.Data.DataProcess.Filters
{
    public class BalanceReadingsFilter
    {
        public static bool CalcBalanceReadings(DataPoints readings, out DataPoints balancedReadings, int calcPoint = 50,
            ChartCurveType curveType = ChartCurveType.Balanced)
        {
            bool calculated = false;
            if (readings != null && readings.Count > calcPoint)
            {
                double slopeStart = 0.0;
                double slopeEnd = 0.0;
                int listCount = readings.Count;
                balancedReadings = new DataPoints(readings.MiniatureLevels)
                {
                    Name = ChartCurveLegendNameList[(int)curveType],
                    Color = TheBalancedCurveColor
                };

                for (int i = 0; i < calcPoint / 2; i++)
                {
                    slopeStart += readings[i].Y;
                    slopeEnd += readings[listCount - 1 - i].Y;
                }
                slopeStart /= (calcPoint / 2);
                slopeEnd /= (calcPoint / 2);

                // Example: 100 points, start mean 1.0, end mean 2.0, calcPoint 50 gives slopeA =
                // 1.0 / 75 ≈ 0.0133, so point 0 rises by 0.667, point 99 falls by 0.653 and point
                // 50 is unchanged.
                double slopeA = (slopeEnd - slopeStart) / (listCount - (calcPoint / 2));

                int cnt = readings.Count;
                for (int i = 0; i < cnt; i++)
                {
                    balancedReadings.AddXY(readings[i].X, readings[i].Y - slopeA * (i - listCount / 2));
                }
                calculated = true;
            }
            else
            {
                balancedReadings = new DataPoints();
            }

            return calculated;
        }
    }
}
