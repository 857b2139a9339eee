using System.Drawing;
using System.Windows.Forms.DataVisualization.Charting;

namespace WelmeTia.MSChart
{
    /// <summary>
    /// 用于某个系列(曲线)的某个数据点(x轴坐标,y轴坐标)上增加标识,如半径为r的圆圈
    /// 图表的某一个系列的某个数据点进行标识标记
    /// </summary>
    public class MarkerOfDataPoint
    {

        /// <summary>
        /// 要标注的数据点(曲线上的点)索引
        /// </summary>
        public int IndexOfDataPoints { get; set; }

        /// <summary>
        /// 标记的颜色
        /// </summary>
        public Color MarkerColor { get; set; } = Color.Black;

        /// <summary>
        /// 标记的样式,圆圈,方形等
        /// </summary>
        public MarkerStyle MarkerStyle { get; set; } = MarkerStyle.Square;

        /// <summary>
        /// 标记的大小
        /// </summary>
        public int MarkerSize { get; set; }

    }
}
