/*
 * Pairs a transfer direction with the bytes that moved.
 */
using System.Runtime.CompilerServices;

namespace WelmeTia.Devices
{
  public class RawCommunition
  {
    private RawCommunition()
    {
    }

    /// <summary>
    /// Stores the caller's array itself, not a copy; the private setters prevent later
    /// reassignment.
    /// </summary>
    public RawCommunition(Types.CommunicationDirection direction, byte[] communicationBody)
    {
      this.CommunicationDirection = direction;
      this.CommunicationBody = communicationBody;
    }

    public Types.CommunicationDirection CommunicationDirection { get; private set; }

    public byte[] CommunicationBody { get; private set; }
  }
}
