/*
 * Groups the status-return frames read for selected 2700 configuration channels into one object.
 * Each property stays null until a frame is assigned. Editable(false) and Display give read-only
 * flags and labels to code that reads DataAnnotations attributes.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.CompilerServices;
using WelmeTia.Devices.DataFrame;

namespace WelmeTia.Devices
{
  public class EEPROMSettings2700
  {
    /// <summary>
    /// The channels are declared in ascending order but skip 02, 04, 05, 07, 08 and 11, which have
    /// no property here.
    /// </summary>
    [Editable(false)]
    [Display(Name = "Channel 01 General Device", Description = "Channel 1 General Device")]
    public StatusReturn2700_01_GeneralDevice StatusReturn2700_01_GeneralDevice { get; set; } = null;

    [Editable(false)]
    [Display(Name = "Channel 03 Aux Port Characteristics", Description = "Channel 3 Aux Port Characteristics")]
    public StatusReturn2700_03_AuxPortChar StatusReturn2700_03_AuxPortChar { get; set; } = null;

    [Editable(false)]
    [Display(Name = "Channel 06 Detector and Lamp Limits", Description = "Channel 6 Detector and Lamp Limits")]
    public StatusReturn2700_06_DetectorAndLampLimits StatusReturn2700_06_DetectorAndLampLimits { get; set; } = null;

    [Editable(false)]
    [Display(Name = "Channel 09 Pressure Sensor Parameters", Description = "Channel 09 Pressure Sensor Parameters")]
    public StatusReturn2700_09_PressureSensorParameters StatusReturn2700_09_PressureSensorParameters { get; set; } = null;

    [Editable(false)]
    [Display(Name = "Channel 10 Water Detect Parameters", Description = "Channel 10 Water Detect Parameters")]
    public StatusReturn2700_10_WaterDetectParameters StatusReturn2700_10_WaterDetectParameters { get; set; } = null;

    [Editable(false)]
    [Display(Name = "Channel 12 Water Detect Alarm Actions", Description = "Channel 12 Water Detect Alarm Actions")]
    public StatusReturn2700_12_WaterDetectAlarmAction StatusReturn2700_12_WaterDetectAlarmAction { get; set; } = null;
  }
}
