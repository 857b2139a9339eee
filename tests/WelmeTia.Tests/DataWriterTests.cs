/*
 * Tests the queued file writers: text and binary items reach their files in the order they were
 * queued, a force-stopped writer can be started again, and Stop reports false while an item it
 * failed to write is still buffered. Writes land after Write returns, so each test polls the files
 * with ModbusRelayTests.WaitFor before it asserts.
 */
using System.IO;
using WelmeTia.Data.DataOps;
using Xunit;

namespace WelmeTia.Tests;

public sealed class DataWriterTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so each test gets its own random temp folder,
    /// created here and deleted with all its files in Dispose.
    /// </summary>
    private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;

    public void Dispose() => Directory.Delete(_dir, true);

    [Fact]
    public void QueuedTextAndBinaryItemsReachTheirFilesInOrder()
    {
        string text = Path.Combine(_dir, "a.txt"), binary = Path.Combine(_dir, "a.bin");
        var textWriter = new DataWriteToFileText();
        var binaryWriter = new DataWriteToFileBinary();
        WelmeTia.Data.DataOps.ErrorEventArgs? error = null;
        binaryWriter.OnError += (s, e) => error = e;

        // The separator follows each item, so the file ends up as "1.5;2.5;", eight characters,
        // which is the length the wait checks for.
        textWriter.Write("1.5", ";", text);
        textWriter.Write("2.5", ";", text);
        binaryWriter.Write(new byte[] { 1, 2 }, binary);
        binaryWriter.Write(new byte[] { 3 }, binary);

        // A file exists as soon as the writer opens it, so the wait is for its whole content.
        Assert.True(ModbusRelayTests.WaitFor(() => File.Exists(text) && File.ReadAllText(text).Length == 8
            && File.Exists(binary) && File.ReadAllBytes(binary).Length == 3));
        // The non-short-circuit & calls Stop on both writers even when the first one returns
        // false.
        Assert.True(textWriter.Stop() & binaryWriter.Stop());
        Assert.Equal("1.5;2.5;", File.ReadAllText(text));
        Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(binary));
        Assert.Null(error);
    }

    [Fact]
    public void AWriterStartedAgainAfterStopWritesAgain()
    {
        var file = Path.Combine(_dir, "b.txt");
        var writer = new DataWriteToFileText();
        writer.ForceStop();

        // Start on a force-stopped writer must report success and then accept the next Write.
        Assert.True(writer.Start());
        writer.Write("x", "", file);

        Assert.True(ModbusRelayTests.WaitFor(() => File.Exists(file)));
    }

    [Fact]
    public void AWriterDoesNotStopWhileAnItemItFailedToWriteIsBuffered()
    {
        var writer = new DataWriteToFileText();
        var failed = false;
        writer.OnError += (s, e) => failed = true;

        // The target is a folder, so every write of the item fails.
        writer.Write("x", "", _dir);

        Assert.True(ModbusRelayTests.WaitFor(() => failed));
        // Stop reports false while the item that failed stays buffered.
        Assert.False(writer.Stop());
        writer.ForceStop();
    }
}
