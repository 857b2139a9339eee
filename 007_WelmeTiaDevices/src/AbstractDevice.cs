/*
 * Gives devices information and error callbacks; because they are plain delegate properties, any
 * caller can replace or invoke them.
 */
using System;
using System.Runtime.CompilerServices;

namespace WelmeTia.Devices
{
  public abstract class AbstractDevice
  {
    public EventHandler<InformationEventArgs> OnInformationEvent { get; set; }

    public EventHandler<ErrorInformationEventArgs> OnError { get; set; }
  }
}
