/*
 * Holds eight double QC settings as read-write properties; Clone returns a MemberwiseClone copy,
 * which copies every value because all the shown properties are doubles.
 */
using System;

namespace WelmeTia.Devices.Data26002700
{
    public class EPAQC_Parameters : ICloneable
    {
        public double BlankSubtraction { get; set; }
        public double Blank_SD_Percent { get; set; }
        public double Blank_RSD_Percent { get; set; }
        public double CalibrationFactor { get; set; }
        public double Recovery_Percent { get; set; }
        public double RecoveryX_Percent { get; set; }
        public double CalibrationFactor_SD_Percent { get; set; }
        public double CalibrationFactor_RSD_Percent { get; set; }

        public object Clone() => this.MemberwiseClone();
    }
}
