using System;
using System.IO;
using System.Linq;
using FileHandling;
using Xunit;

public class FileHandlingTests
{
    [Fact]
    public void CryptedFileRoundTrip()
    {
        var buf = Enumerable.Range(0, 1000).Select(i => (byte)(i * 7)).ToArray();
        var file = Path.GetTempFileName();
        try
        {
            FileSystem.WriteCryptedFile(file, buf);
            Assert.NotEqual(buf, File.ReadAllBytes(file).Skip(52).Take(1000).ToArray());
            Assert.Equal(buf, FileSystem.ReadCryptedFile(file));
        }
        finally { File.Delete(file); }
    }

    // Offset 0 lies in the SHA-256 of the plain data, 52 in the first cipher block.
    [Theory]
    [InlineData(0)]
    [InlineData(52)]
    public void TamperedFileIsRefused(int offset)
    {
        var file = Path.GetTempFileName();
        try
        {
            FileSystem.WriteCryptedFile(file, new byte[100]);
            var bytes = File.ReadAllBytes(file);
            bytes[offset] ^= 1;
            File.WriteAllBytes(file, bytes);
            Assert.Throws<InvalidDataException>(() => FileSystem.ReadCryptedFile(file));
        }
        finally { File.Delete(file); }
    }

    [Fact]
    public void EmptyBufferIsNotWritten()
    {
        Assert.Throws<ArgumentException>(() => FileSystem.WriteCryptedFile(Path.Combine(Path.GetTempPath(), "never.bin"), new byte[0]));
    }
}
