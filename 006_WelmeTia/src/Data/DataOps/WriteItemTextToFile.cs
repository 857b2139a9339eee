/*
 * Carries one text write: a body, a target URI, a separator written after the body, and an
 * encoding. The three-argument constructor leaves Encoding at UTF-8, the other public one sets it,
 * and the parameterless one is private.
 */
using System.Text;

namespace WelmeTia.Data.DataOps;

public class WriteItemTextToFile : AbstractWriteItem<string, string>
{
  public override string URI { get; } = string.Empty;
  public override string Body { get; } = string.Empty;
  public virtual string Seperator { get; } = string.Empty;
  public virtual Encoding Encoding { get; } = Encoding.UTF8;

  private WriteItemTextToFile()
  {
    // Not allowed to use
  }

  public WriteItemTextToFile(string body, string uri, string seperator = "")
  {
    Body = body;
    Seperator = seperator;
    URI = uri;
  }

  public WriteItemTextToFile(Encoding encoding, string body, string uri, string seperator = "")
  {
    Body = body;
    Seperator = seperator;
    URI = uri;
    Encoding = encoding;
  }
}
