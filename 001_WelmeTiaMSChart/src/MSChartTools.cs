/*
 * Extension methods that bind, append or update points of a chart series. The bind and append
 * methods check InvokeRequired and, when called from another thread, queue the same call onto the
 * chart's UI thread with BeginInvoke, so the series is changed only on the thread that owns the
 * control. The update method does no such marshalling and must be called on the UI thread.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;
using WelmeTia.Utilities;

namespace WelmeTia.MSChart
{
    /// <summary>
    /// 测试的时候发生不同线程访问不一致性的错误,主要是访问chart的属性,web端封装的那个chart控件似乎是内置了控制的,所以我这里直接封装了
    /// </summary>
    public static class MSChartTools
    {
        /// <summary>
        /// 某个chart中的某个系列绑定数据集
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="seriesName"></param>
        /// <param name="data"></param>
        public static void DataBindForChartSerie(this Chart chart, string seriesName, IEnumerable data)
        {
            if (chart.InvokeRequired)
            {
                try
                {
                    // BeginInvoke returns at once, and the work runs later on the UI thread, where
                    // the call takes the else branch. An InvalidOperationException from
                    // BeginInvoke is passed to DebugTools.HandleException, and the data is not
                    // bound.
                    chart.BeginInvoke(new Action<Chart, string, IEnumerable>(DataBindForChartSerie), chart, seriesName, data);
                }
                catch (InvalidOperationException ex)
                {
                    DebugTools.HandleException(ex);
                }
            }
            else
            {
                // Each item must expose properties named X and Y; a series name that does not
                // exist throws from the Series indexer.
                chart.Series[seriesName].Points.DataBind(data, @"X", @"Y", null);
            }
        }
        
        /// <summary>
        /// 某个chart中的某个系列增加点
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="seriesName"></param>
        /// <param name="xValue"></param>
        /// <param name="yValue"></param>
        public static void ADDXYForChartSerie(this Chart chart, string seriesName, double xValue, double yValue)
        {
            if (chart.InvokeRequired)
            {
                try
                {
                    chart.BeginInvoke(new Action<Chart, string, double, double>(ADDXYForChartSerie), chart, seriesName,
                        xValue, yValue);
                }
                catch (InvalidOperationException ex)
                {
                    DebugTools.HandleException(ex);
                }
            }
            else
            {
                chart.Series[seriesName].Points.AddXY(xValue,yValue);
            }
        }

        public static void UpdateXYForChartSerie(this System.Windows.Forms.DataVisualization.Charting.Series series,
            int index, double xValue, double yValue)
        {
            // An index outside 0..Count-1 is ignored without error; for example, index 5 on a
            // five-point series changes nothing.
            if (-1 < index && index < series.Points.Count)
            {
                series.Points[index].XValue = xValue;
                series.Points[index].YValues[0] = yValue;
            }
        }
    }
}
