/*
 * Sets out what every measurement method type must supply: a name, default and standard clean and
 * sample run sequences, and a list of further nonstandard sequences.
 */
using System.Collections.Generic;
using WelmeTia.Devices.Sequence;

namespace WelmeTia.Devices
{
  public abstract class BaseEPAMethod
  {
    public abstract string Name { get; }

    public abstract RunSequence DefaultCleanSequence { get; }

    public abstract RunSequence DefaultSampleSequence { get; }

    public abstract RunSequence StandardCleanSequence { get; }

    public abstract RunSequence StandardSampleSequence { get; }

    public abstract IList<RunSequence> NonstandardSequences { get; }
  }
}
