/*
 * Carries a byte payload and its target URI for a write; a null body becomes an empty array.
 */
using System;

namespace WelmeTia.Data.DataOps;

public class WriteItemBinaryToFile : AbstractWriteItem<string, byte[]>
{
  public override string URI { get; } = "";
  public override byte[] Body { get; } = Array.Empty<byte>();

  private WriteItemBinaryToFile()
  {
    // Not allowed to use
  }

  public WriteItemBinaryToFile(byte[]? body = null, string uri = "")
  {
    Body = body ?? Array.Empty<byte>();
    URI = uri;
  }
}
