/*
 * Holds the enums that number instrument commands, parameters, channels and sequence steps, along
 * with display-name lists and the lookups that turn those numbers into names. Parameter numbers
 * have gaps, so each name method maps every numeric range to a list position with its own offset
 * instead of indexing directly. The autosampler helpers scan a BaseRunSequence for move steps and
 * derive each move's role from its rank among them. The instrument-type list is handed out only as
 * new lists, and Definitions copies the sequence-name lists on every call.
 */
using System.Collections.Generic;
using WelmeTia.Devices.Sequence;

namespace WelmeTia.Devices
{
  public static class Types
  {
    /// <summary>
    /// Order matters here. The first four entries match InstrumentTypeOf26002700 values 0–3 by
    /// position, and InstrumentTypeOf26002700EnumListForTekMLS takes positions 0 and 1. The fifth
    /// entry, Auto Sampler, has no enum member.
    /// </summary>
    private static List<string> _InstrumentTypeOf26002700EnumList { get; } = new List<string>()
    {
      "2600 Instrument",
      "2700 Instrument",
      "2700/2537 Detector",
      "UDM/New Universal Detector",
      "Auto Sampler"
    };

    /// <summary>
    /// Positions 0–9 hold parameters 1–10, positions 10–12 hold parameters 20–22, and the last
    /// position holds parameter 97. ParameterNameFor2600 depends on this layout, so inserting an
    /// entry shifts every later lookup.
    /// </summary>
    private static List<string> _ParameterSettingListFor2600Names { get; } = new List<string>()
    {
      "General Device Characteristics",
      "Main Port Characteristics",
      "Aux Port Characteristics",
      "Main Port Misc Characteristics",
      "PWM Heater Max Limits",
      "WatchDog And H/W DAC Calibration",
      "Reset String For AuxPort",
      "Output Channel Idle State",
      "AD24 Power Up Condition",
      "AD24 Current Condition",
      "Return Current Low Resolution AD Value",
      "Return Current Output Channel Setpoint",
      "Current Status Of 2600",
      "Hardware Serial Number"
    };

    /// <summary>
    /// Positions 0–9 hold parameters 1–10. Parameters 12, 14, 20–24, 26, 30, 31 and 97 then follow
    /// in that order. The per-range offsets in ParameterNameFor2700 depend on exactly this
    /// sequence.
    /// </summary>
    private static List<string> _ParameterSettingListFor2700Names { get; } = new List<string>()
    {
      "GeneralDeviceCharacteristics",
      "MainPortCharacteristics",
      "AuxPortCharacteristics",
      "MainPortMiscCharacteristics",
      "HeaterTemperatureLimit",
      "DetectorAndLampLimits",
      "ResetStringForAUXPort",
      "IdleState",
      "PressureSensorParameters",
      "WaterDetectParameter",
      "WaterDetectAlarmAction",
      "FaultSafeAction",
      "ReturnAllCurrentProcessValue",
      "CurrentControlSetpoint",
      "CurrentPIDStateAndValue",
      "PIDParameterSetting",
      "CurrentStatus",
      "ValveState",
      "DetectorFrameRead",
      "DetectorFrameWrite",
      "Hardware Serial Number"
    };

    /// <summary>
    /// Names follow Sequence2600CommandType in declaration order from HeaterA to ScreenStringOut,
    /// leaving out BeginFlag, Reserved and EndFlag. A name's position is not its command number.
    /// For example, Done sits at position 16 but is command 20, because the numbers skip 17–19 and
    /// 25–29.
    /// </summary>
    public static List<string> _Sequence2600CommandNames { get; } = new List<string>()
    {
      "Heater A",
      "Heater B",
      "Fan A",
      "Fan B",
      "V1 Vent",
      "V2 Load A",
      "V3 Gas",
      "V4 WashPmp",
      "Opt1 Aux",
      "Opt2 Beep",
      "Pump",
      "MFC",
      "Reset",
      "AD24 Start",
      "AD24 Stop",
      "AD12 Scan",
      "Done",
      "Autosampler Up",
      "Autosampler Move",
      "Autosampler Reset",
      "Autosampler Down",
      "Screen StringOut"
    };

    /// <summary>
    /// The names follow Sequence2700CommandType in declaration order from TrapOvenTemp to
    /// DDECapture. For example, Syringe Pump sits at position 15 but is command 18.
    /// </summary>
    internal static List<string> _Sequence2700CommandNames { get; } = new List<string>()
    {
      "Trap Oven Temp",
      "GC Oven Temp",
      "Pyro Temp",
      "Hot Plate Heater",
      "Valve 01",
      "Valve 02",
      "Valve 03",
      "Valve 04",
      "Valve 05",
      "Valve 06",
      "Valve 07",
      "Valve 08",
      "Valve 09",
      "Valve 10",
      "Valve 11",
      "Syringe Pump",
      "Syringe Reset",
      "Done",
      "Autosampler Up",
      "Autosampler Move",
      "Autosampler Down",
      "Autosampler Wash Pump",
      "System Reset",
      "AD24 Start",
      "AD24 Stop",
      "Process Value Scan",
      "Valve State Scan",
      "StatusBits",
      "UserOut 0",
      "UserOut 1",
      "UserOut 2",
      "UserOut 3",
      "UserOut 4",
      "UserOut 5",
      "Screen String Out",
      "DDE Capture"
    };

    /// <summary>
    /// The positions here equal the Sequence2700BoardCommandType values 0 and 1.
    /// </summary>
    internal static List<string> _Sequence2700BoardCommandNames { get; } = new List<string>()
    {
      "Begin Flag",
      "End Flag"
    };

    /// <summary>
    /// Indexed directly by AutosampleMoveBehavior values 0–2; DoNothing, value 3, has no entry.
    /// </summary>
    private static List<string> AutosamplerMoveBehaviorStringList { get; } = new List<string>()
    {
      "[To Sample]",
      "[To Rinse]",
      "[To Washstation]"
    };

    public static List<string> InstrumentTypeOf26002700EnumListForTekMLS
    {
      get
      {
        // Builds a new list with only the 2600 and 2700 entries on every get.
        return new List<string>() { Types._InstrumentTypeOf26002700EnumList[0], Types._InstrumentTypeOf26002700EnumList[1] };
      }
    }

    public static List<string> InstrumentTypeOf26002700EnumList
    {
      get
      {
        // Copies into a new list on every get, so callers can change the result without touching
        // the shared private list.
        List<string> stringList = new List<string>();
        stringList.AddRange(Types._InstrumentTypeOf26002700EnumList);
        return stringList;
      }
    }

    /// <summary>
    /// Maps a parameter number to its display name by range. Numbers 1–10 use position number − 1,
    /// numbers 20–22 use number − 10, and 97 uses the last entry. For example, 21 gives position
    /// 11, Return Current Output Channel Setpoint. Any other value, such as 15, returns an empty
    /// string.
    /// </summary>
    public static string ParameterNameFor2600(Types.ParameterListFor2600 index)
    {
      string name = "";
      if (index >= Types.ParameterListFor2600.GeneralDeviceCharacteristics && index <= Types.ParameterListFor2600.AD24CurrentCondition)
        name = Types._ParameterSettingListFor2600Names[(int) index - 1];
      else if (index >= Types.ParameterListFor2600.ReturnCurrentLowResolutionADValue && index <= Types.ParameterListFor2600.CurrentStatusOf2600)
      {
        // Subtracting 20 and adding 10 places parameter 20 at position 10, right after the ten
        // leading entries.
        int index2 = (int) index - 20 + 10;
        name = Types._ParameterSettingListFor2600Names[index2];
      }
      else if (index == Types.ParameterListFor2600.HardwareSerialNumber)
      {
        // Taking the last entry keeps 97 correct however many entries come before it.
        List<string> parameterSettingListFor2600Names = Types._ParameterSettingListFor2600Names;
        name = parameterSettingListFor2600Names[parameterSettingListFor2600Names.Count - 1];
      }
      return name;
    }

    public static string ParameterNumberStr(Types.ParameterListFor2600 num)
    {
      // Gives the enum's numeric value as decimal text; for example, HardwareSerialNumber gives
      // "97".
      return ((int) num).ToString();
    }

    /// <summary>
    /// Each branch subtracts the offset that closes the gaps below that number. Numbers 1–10
    /// subtract 1, 20–24 subtract 8 (20 gives position 12), 12 subtracts 2, 14 subtracts 3, 26
    /// subtracts 9, and 30 and 31 subtract 12 (30 gives position 18). The number 97 takes the last
    /// entry. Unlisted values such as 11 or 25 return an empty string.
    /// </summary>
    public static string ParameterNameFor2700(Types.ParameterListFor2700 index)
    {
      string name = "";
      if (index >= Types.ParameterListFor2700.GeneralDeviceCharacteristics && index <= Types.ParameterListFor2700.WaterDetectParameter)
        name = Types._ParameterSettingListFor2700Names[(int) index - 1];
      else if (index >= Types.ParameterListFor2700.ReturnAllCurrentProcessValue && index <= Types.ParameterListFor2700.CurrentStatusOf2700)
        name = Types._ParameterSettingListFor2700Names[(int) index - 8];
      else if (index == Types.ParameterListFor2700.WaterDetectAlarmAction)
        name = Types._ParameterSettingListFor2700Names[(int) index - 2];
      else if (index == Types.ParameterListFor2700.FaultSafeAction)
        name = Types._ParameterSettingListFor2700Names[(int) index - 3];
      else if (index == Types.ParameterListFor2700.ValveState)
        name = Types._ParameterSettingListFor2700Names[(int) index - 9];
      else if (index == Types.ParameterListFor2700.DetectorFrameRead || index == Types.ParameterListFor2700.DetectorFrameWrite)
        name = Types._ParameterSettingListFor2700Names[(int) index - 12];
      else if (index == Types.ParameterListFor2700.HardwareSerialNumber)
      {
        List<string> parameterSettingListFor2700Names = Types._ParameterSettingListFor2700Names;
        name = parameterSettingListFor2700Names[parameterSettingListFor2700Names.Count - 1];
      }
      return name;
    }

    public static string ParameterNumberStr(Types.ParameterListFor2700 num)
    {
      return ((int) num).ToString();
    }

    public static string AutosampleMoveBehaviorStr(Types.AutosampleMoveBehavior moveBehavior)
    {
      int index = (int) moveBehavior;
      if (index > -1 && index < Types.AutosamplerMoveBehaviorStringList.Count)
        return Types.AutosamplerMoveBehaviorStringList[index];
      // Any value outside 0–2, including DoNothing, falls back to the first entry, "[To Sample]".
      return Types.AutosamplerMoveBehaviorStringList[0];
    }

    /// <summary>
    /// Decides what an autosampler move step does from its rank among the sequence's move steps.
    /// The first move goes to the sample. The second goes to rinse only when there are three or
    /// more moves. Every later move goes to the wash station, as does the second of exactly two.
    /// For moves at positions 3, 7 and 12, position 7 gives ToRinse; with moves only at 3 and 7, it
    /// gives ToWashstation. A null or empty sequence, an out-of-range index or a step that is not a
    /// move gives DoNothing.
    /// </summary>
    public static Types.AutosampleMoveBehavior GetAutosampleMoveBehavior(BaseRunSequence sequence, int sequenceCmdIndex)
    {
      // AS_Move and AutoSamplerMove both equal 22, so this test accepts a move in either
      // instrument's numbering.
      if (sequence != null && sequence.Count > 0 && sequenceCmdIndex > -1 && sequenceCmdIndex < sequence.Count && (sequence[sequenceCmdIndex].SequenceCommandType == (int) Types.Sequence2600CommandType.AS_Move || sequence[sequenceCmdIndex].SequenceCommandType == (int) Types.Sequence2700CommandType.AutoSamplerMove))
      {
        IList<int> sampleMoveCmdIndexList = Types.AutosamplerCommandIndexList(sequence);
        // The step has just been confirmed as a move, and the list is built with the same test, so
        // the order found here is never −1.
        int asMoveCmdOrder = Types.GetAsMoveCmdOrder(sampleMoveCmdIndexList, sequenceCmdIndex);
        switch (asMoveCmdOrder)
        {
          case 0:
            return Types.AutosampleMoveBehavior.ToSample;
          case 1:
            // With only two moves, the second is treated as the last move and falls through to the
            // wash station.
            if (sampleMoveCmdIndexList.Count > 2)
              return Types.AutosampleMoveBehavior.ToRinse;
            break;
        }
        return Types.AutosampleMoveBehavior.ToWashstation;
      }
      return Types.AutosampleMoveBehavior.DoNothing;
    }

    /// <summary>
    /// Collects the positions of all move steps in ascending order. It does no null check; the
    /// caller above has already ruled out null.
    /// </summary>
    internal static List<int> AutosamplerCommandIndexList(BaseRunSequence sequence)
    {
      List<int> intList = new List<int>();
      for (int index = 0; index < sequence.Count; ++index)
      {
        if (sequence[index].SequenceCommandType == (int) Types.Sequence2600CommandType.AS_Move || sequence[index].SequenceCommandType == (int) Types.Sequence2700CommandType.AutoSamplerMove)
          intList.Add(index);
      }
      return intList;
    }

    /// <summary>
    /// Returns the zero-based rank of currentCmdIndex among the move positions; for example, 7 in
    /// [3, 7, 12] gives 1. It returns −1 when the list is null or empty, the index is negative, or
    /// the index is not a move position.
    /// </summary>
    internal static int GetAsMoveCmdOrder(IList<int> asMoveCmdIndexList, int currentCmdIndex)
    {
      if (asMoveCmdIndexList != null && asMoveCmdIndexList.Count > 0 && currentCmdIndex > -1)
      {
        for (int index = 0; index < asMoveCmdIndexList.Count; ++index)
        {
          if (currentCmdIndex == asMoveCmdIndexList[index])
            return index;
        }
      }
      return -1;
    }

    /// <summary>
    /// Indexed by SyrelorWorksheetItemFlag values 0 and 1; the extra last entry is the fallback for
    /// values outside that range.
    /// </summary>
    private static readonly List<string> SyrelorWorksheetItemFlagNames = new List<string>()
    {
      "No Peak",
      "OK",
      "Invalid"
    };

    public static string GetSyrelorWorksheetItemFlagName(Types.SyrelorWorksheetItemFlag flag)
    {
      // Begin and End alias NoPeak and OK, so only 0 and 1 pass this check. Any other value, such
      // as a cast 5, gets "Invalid".
      if (flag >= Types.SyrelorWorksheetItemFlag.Begin && flag <= Types.SyrelorWorksheetItemFlag.End)
        return Types.SyrelorWorksheetItemFlagNames[(int) flag];
      return Types.SyrelorWorksheetItemFlagNames[Types.SyrelorWorksheetItemFlagNames.Count - 1];
    }

    /// <summary>
    /// Values 1–12 coincide with Sequence2600CommandType HeaterA through MFC. There is no channel
    /// 0.
    /// </summary>
    public enum ActivateChannelListOf2600 : int
    {
      PMW1 = 1,
      PMW2 = 2,
      Fan1 = 3,
      Fan2 = 4,
      Valve1 = 5,
      Valve2 = 6,
      Valve3 = 7,
      Valve4 = 8,
      ExtOpto1 = 9,
      ExtOpto2 = 10, // 0x0000000A
      DAC1Pump = 11, // 0x0000000B
      DAC2MFC = 12, // 0x0000000C
    }

    /// <summary>
    /// Values 1–15 coincide with Sequence2700CommandType TrapOvenTemp through V11, and UserOut0–5
    /// share 40–45 with it. Values 16–18 and 21–39 have no member here.
    /// </summary>
    public enum ActivateChannelListOf2700 : int
    {
      TrapHeater = 1,
      GCOvenHeater = 2,
      PyroHeater = 3,
      HotPlateHeater = 4,
      Valve1 = 5,
      Valve2 = 6,
      Valve3 = 7,
      Valve4 = 8,
      Valve5 = 9,
      Valve6 = 10, // 0x0000000A
      Valve7 = 11, // 0x0000000B
      Valve8 = 12, // 0x0000000C
      Valve9 = 13, // 0x0000000D
      Valve10 = 14, // 0x0000000E
      Valve11 = 15, // 0x0000000F
      AbortSequence = 19, // 0x00000013
      GCOwenFan = 20, // 0x00000014
      UserOut0 = 40, // 0x00000028
      UserOut1 = 41, // 0x00000029
      UserOut2 = 42, // 0x0000002A
      UserOut3 = 43, // 0x0000002B
      UserOut4 = 44, // 0x0000002C
      UserOut5 = 45, // 0x0000002D
    }

    /// <summary>
    /// Values 0–2 index AutosamplerMoveBehaviorStringList. DoNothing is what
    /// GetAutosampleMoveBehavior returns for steps that are not moves.
    /// </summary>
    public enum AutosampleMoveBehavior : int
    {
      ToSample,
      ToRinse,
      ToWashstation,
      DoNothing,
    }

    public enum BoardADCType : int
    {
      Old,
      UDM,
    }

    /// <summary>
    /// Values 0–14 run consecutively, and Read2700Detector then jumps to 20, so the members do not
    /// form a contiguous range.
    /// </summary>
    public enum CommandTypeOf26002700 : int
    {
      StatusReturnCommand,
      ParameterSetCommand,
      ActivateCommand,
      DoneCommand,
      ResetSyrelorInstrumentCommand,
      GoCommand,
      ReadADDataCommand,
      ScreenStringOutCommand,
      AS_UpCommand,
      AS_DownCommand,
      AS_ResetCommand,
      AS_MoveCommand,
      AS_WashstationCommand,
      AS_GetStatusCommand,
      AS_SetMatRackCommands,
      Read2700Detector = 20, // 0x00000014
    }

    public enum CommunicationDirection : int
    {
      IN,
      OUT,
    }

    public enum EPA_MethodType : int
    {
      EPA1631,
      EPA2457,
      IO5,
      NaturalGas,
      EPA1630,
    }

    /// <summary>
    /// InvalidInstrument is 100, well apart from 0–3. Definitions.GetSequenceCommandNames returns
    /// null for anything except the first two values.
    /// </summary>
    public enum InstrumentTypeOf26002700 : int
    {
      Instrument2600,
      Instrument2700,
      Instrument2700_2537Detector,
      InstrumentUDMDetector,
      InvalidInstrument = 100, // 0x00000064
    }

    /// <summary>
    /// The numeric value is the full-scale flow that DeviceTools maps to 4095, so casting to int
    /// gives 200 or 500.
    /// </summary>
    public enum MFCType : int
    {
      MFC200 = 200, // 0x000000C8
      MFC500 = 500, // 0x000001F4
    }

    /// <summary>
    /// The gaps at 11–19 and 23–96 are the ones ParameterNameFor2600 translates when choosing list
    /// positions.
    /// </summary>
    public enum ParameterListFor2600 : int
    {
      GeneralDeviceCharacteristics = 1,
      MainPortCharacteristics = 2,
      AuxPortCharacteristics = 3,
      MainPortMiscCharacteristics = 4,
      PWMHeaterMaxLimits = 5,
      WatchDogAndHWDACCalibration = 6,
      ResetStringForAuxPort = 7,
      OutputChannelIdleState = 8,
      AD24PowerUpCondition = 9,
      AD24CurrentCondition = 10, // 0x0000000A
      ReturnCurrentLowResolutionADValue = 20, // 0x00000014
      ReturnCurrentOutputChannelSetpoint = 21, // 0x00000015
      CurrentStatusOf2600 = 22, // 0x00000016
      HardwareSerialNumber = 97, // 0x00000061
    }

    /// <summary>
    /// There are gaps at 11, 13, 15–19, 25, 27–29 and 32–96, and ParameterNameFor2700 handles each
    /// run of values separately.
    /// </summary>
    public enum ParameterListFor2700 : int
    {
      GeneralDeviceCharacteristics = 1,
      MainPortCharacteristics = 2,
      AuxPortCharacteristics = 3,
      MainPortMiscCharacteristics = 4,
      HeaterTemperatureLimit = 5,
      DetectorAndLampLimits = 6,
      ResetStringForAUXPort = 7,
      IdleState = 8,
      PressureSensorParameters = 9,
      WaterDetectParameter = 10, // 0x0000000A
      WaterDetectAlarmAction = 12, // 0x0000000C
      FaultSafeAction = 14, // 0x0000000E
      ReturnAllCurrentProcessValue = 20, // 0x00000014
      CurrentControlSetpoint = 21, // 0x00000015
      CurrentPIDStateAndValue = 22, // 0x00000016
      PIDParameterSetting = 23, // 0x00000017
      CurrentStatusOf2700 = 24, // 0x00000018
      ValveState = 26, // 0x0000001A
      DetectorFrameRead = 30, // 0x0000001E
      DetectorFrameWrite = 31, // 0x0000001F
      HardwareSerialNumber = 97, // 0x00000061
    }

    /// <summary>
    /// Reserved is −1, below BeginFlag at 0. EndFlag at 31 is above every step number, the highest
    /// being ScreenStringOut at 30.
    /// </summary>
    public enum Sequence2600CommandType : int
    {
      BeginFlag = 0,
      Reserved = -1, // 0xFFFFFFFF
      HeaterA = 1,
      HeaterB = 2,
      FanA = 3,
      FanB = 4,
      V1Vent = 5,
      V2LoadA = 6,
      V3Gas = 7,
      V4WashPmp = 8,
      Opt1Aux = 9,
      Opt2Beep = 10, // 0x0000000A
      Pump = 11, // 0x0000000B
      MFC = 12, // 0x0000000C
      Reset = 13, // 0x0000000D
      AD24Start = 14, // 0x0000000E
      AD24Stop = 15, // 0x0000000F
      AD12Scan = 16, // 0x00000010
      Done = 20, // 0x00000014
      AS_UP = 21, // 0x00000015
      AS_Move = 22, // 0x00000016
      AS_Reset = 23, // 0x00000017
      AS_Down = 24, // 0x00000018
      ScreenStringOut = 30, // 0x0000001E
      EndFlag = 31, // 0x0000001F
    }

    public enum Sequence2700BoardCommandType : int
    {
      BeginFlag,
      EndFlag,
    }

    /// <summary>
    /// Done (20), AutoSamplerUp (21), AutoSamplerMove (22) and AutoSamplerDown (24) share their
    /// numbers with the 2600 enum, so the move test in GetAutosampleMoveBehavior works for either.
    /// EndFlag at 401 follows DDECapture at 400.
    /// </summary>
    public enum Sequence2700CommandType : int
    {
      BeginFlag = 0,
      TrapOvenTemp = 1,
      GCOvenTemp = 2,
      PyroTemp = 3,
      HotPlateHeater = 4,
      V01 = 5,
      V02 = 6,
      V03 = 7,
      V04 = 8,
      V05 = 9,
      V06 = 10, // 0x0000000A
      V07 = 11, // 0x0000000B
      V08 = 12, // 0x0000000C
      V09 = 13, // 0x0000000D
      V10 = 14, // 0x0000000E
      V11 = 15, // 0x0000000F
      SyringePump = 18, // 0x00000012
      SyringeReset = 19, // 0x00000013
      Done = 20, // 0x00000014
      AutoSamplerUp = 21, // 0x00000015
      AutoSamplerMove = 22, // 0x00000016
      AutoSamplerDown = 24, // 0x00000018
      AutoSamplerWashPump = 25, // 0x00000019
      SystemReset = 30, // 0x0000001E
      AD24Start = 31, // 0x0000001F
      AD24Stop = 32, // 0x00000020
      ProcessValueScan = 33, // 0x00000021
      ValveStateScan = 34, // 0x00000022
      StatusBits = 35, // 0x00000023
      UserOut0 = 40, // 0x00000028
      UserOut1 = 41, // 0x00000029
      UserOut2 = 42, // 0x0000002A
      UserOut3 = 43, // 0x0000002B
      UserOut4 = 44, // 0x0000002C
      UserOut5 = 45, // 0x0000002D
      ScreenStringOut = 100, // 0x00000064
      DDECapture = 400, // 0x00000190
      EndFlag = 401, // 0x00000191
    }

    /// <summary>
    /// Begin and End are aliases that bound the valid range for GetSyrelorWorksheetItemFlagName.
    /// NoPeak equals Begin and OK equals End, so the enum has only two distinct values.
    /// </summary>
    public enum SyrelorWorksheetItemFlag : int
    {
      Begin = 0,
      NoPeak = 0,
      OK = 1,
      End = 1,
    }

    public enum SyrelorWorksheetItemType : int
    {
      Calibration,
      QC,
      Sample,
      Clean,
    }

    /// <summary>
    /// Byte-sized values; 4–6 and 9 have no member.
    /// </summary>
    public enum WriteCommandIndexOf2700Board : byte
    {
      SetPmtGain = 1,
      SetPmtOffset = 2,
      SetPmtHV = 3,
      SetLampTemperature = 7,
      SetLampDout = 8,
      SetPmtDataFilter = 10, // 0x0A
    }
  }
}
