/*
 * Checks that Decrypter reads back what Crypter writes. Each test validates a Crypter over four
 * values with the CRC slot at index 1 and saves the result to a file or a buffer. That output is
 * loaded into a Decrypter, whose Validate returns the two halves stringA and stringB. Single words
 * are corrupted to check that the CRC and inverted-copy checks fail with distinct messages, and
 * calls made in the wrong order or with bad arguments are checked to be refused.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

public class DecrypterTests
{
    /// <summary>
    /// The same value seeds the CRC chain when the image is built and when it is checked again, so
    /// both sides compute the same CRC.
    /// </summary>
    private const uint PreconfigCRC = 0x12345678;

    private static Crypter.Crypter Validated()
    {
        var crypter = new Crypter.Crypter();
        // All four validators are null, so no value is checked, and Validate fills index 1 with
        // the CRC.
        crypter.Validate(new uint[] { 10, 0, 20, 30 }, new Crypter.IParamValidator[4], PreconfigCRC, 1);
        return crypter;
    }

    [Fact]
    public void LoadFromFileReadsWhatCrypterSaved()
    {
        var crypter = Validated();
        var prjBuf = new byte[] { 1, 2, 3, 4, 5 };
        var file = Path.GetTempFileName();
        try
        {
            crypter.SaveToFile(file, prjBuf);
            var decrypter = new Decrypter.Decrypter();
            Assert.Equal(prjBuf, decrypter.LoadFromFile(file));
            var (stringA, stringB) = decrypter.Validate(PreconfigCRC, 1);
            // Concatenating the two halves must give back SaveToBuffer, which holds A followed by
            // its inverted copy B.
            Assert.Equal(crypter.SaveToBuffer(), stringA.Concat(stringB).ToArray());
        }
        finally { File.Delete(file); }
    }

    // Index 1 is the CRC slot, 2 a value of A, 6 a value of B (A has four entries).
    [Theory]
    [InlineData(-1, null)]
    [InlineData(1, "Bad CRC")]
    [InlineData(2, "Bad CRC")]
    [InlineData(6, "StringA and StringB do not match")]
    public void LoadFromBufValidatesCrcAndInvertedCopy(int corrupt, string error)
    {
        // Eight words: A in words 0 to 3 and the inverted B in words 4 to 7.
        var buf = Validated().SaveToBuffer();
        if (corrupt >= 0)
            buf[corrupt] ^= 0x100;
        var decrypter = new Decrypter.Decrypter();
        decrypter.LoadFromBuf(buf);
        if (error == null)
            Assert.Equal(buf.Take(4), decrypter.Validate(PreconfigCRC, 1).stringA);
        else
            Assert.Equal(error, Assert.Throws<InvalidOperationException>(() => decrypter.Validate(PreconfigCRC, 1)).Message);
    }

    [Fact]
    public void BadInputIsRefused()
    {
        var decrypter = new Decrypter.Decrypter();
        // Validate before any load is an InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => decrypter.Validate(PreconfigCRC, 1));
        // A three-word buffer is refused at load time, before any Validate.
        Assert.Throws<ArgumentException>(() => decrypter.LoadFromBuf(new uint[3]));
        decrypter.LoadFromBuf(Validated().SaveToBuffer());
        // A negative CRC index is refused even when the loaded image is good.
        Assert.Throws<ArgumentException>(() => decrypter.Validate(PreconfigCRC, -1));
    }
}
