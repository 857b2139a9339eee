namespace WelmeTia.Data.DataProcess;

/// <summary>
/// 涓€鏉℃暟鎹偣
/// </summary>
public class DataPoint
{
    /// <summary>
    /// X 鏃堕棿鎴虫暟鎹?
    /// </summary>
    public double DateTime_X { get => X; set => X = value; }

    /// <summary>
    /// Y 瀹為檯鏀堕泦鍒扮殑娴嬪€兼暟鎹?
    /// </summary>
    public double Value_Y { get => Y; set => Y = value; }

    /// <summary>
    /// 鏍峰搧鐨勬椂闂存埑
    /// </summary>
    public double X { get; set; } = 0.0;

    /// <summary>
    /// 娴嬪€?
    /// </summary>
    public double Y { get; set; } = 0.0;

    public DataPoint()
    {
    }

    /// <summary>
    /// The source must not be null, because CopyFrom reads its X and Y directly.
    /// </summary>
    public DataPoint(DataPoint dataPoint) 
        => CopyFrom(dataPoint);

    public DataPoint(double xValue, double yValue) 
        => CopyFrom(xValue, yValue);
    /// <summary>
    /// 鎷疯礉鍙︿竴涓暟鎹偣鐨刋鍜孻
    /// </summary>
    /// <param name="dataPoint">娉ㄦ剰銆鏉ユ簮瀵硅薄涓嶈兘涓篘ull</param>
    public void CopyFrom(DataPoint dataPoint)
    {
        X = dataPoint.X;
        Y = dataPoint.Y;
    }
    public void CopyFrom(double xValue, double yValue)
    {
        X = xValue;
        Y = yValue;
    }
}
