/*
 * Gives callers one place to fetch instrument-type, parameter and sequence-command names, with
 * each member forwarding to Types.
 */
using System.Collections.Generic;

namespace WelmeTia.Devices
{
  public static class Definitions
  {
    public static readonly string[] AutoSamplerMoveListFor2700 = new string[4]
    {
      "WashStation",
      "Rinse",
      "Sample",
      "NextSample"
    };

    public static IList<string> InstrumentTypeOf26002700EnumList
    {
      get { return Types.InstrumentTypeOf26002700EnumList; }
    }

    public static string ParameterSettingNameFor2600(Types.ParameterListFor2600 index)
    {
      return Types.ParameterNameFor2600(index);
    }

    public static string ParameterSettingNameFor2700(Types.ParameterListFor2700 index)
    {
      return Types.ParameterNameFor2700(index);
    }

    /// <summary>
    /// Only the 2600 and 2700 have command-name lists. The 2537 detector, the UDM detector and
    /// InvalidInstrument all yield null, so callers must check the result before using it.
    /// </summary>
    public static IList<string> GetSequenceCommandNames(Types.InstrumentTypeOf26002700 type)
    {
      if (type == Types.InstrumentTypeOf26002700.Instrument2600)
        return Sequence2600CommandNames;
      if (type == Types.InstrumentTypeOf26002700.Instrument2700)
        return Sequence2700CommandNames;
      return null;
    }

    public static IList<string> Sequence2600CommandNames
    {
      // ToArray hands out a fresh array on each get, so changes made to it never reach the shared
      // list in Types.
      get { return Types._Sequence2600CommandNames.ToArray(); }
    }

    public static IList<string> Sequence2700CommandNames
    {
      get { return Types._Sequence2700CommandNames.ToArray(); }
    }

    public static IList<string> Sequence2700BoardCommandNames
    {
      get { return Types._Sequence2700BoardCommandNames.ToArray(); }
    }
  }
}
