using System;
using Crypter;
using Xunit;

public class CrypterTests
{
    internal sealed class Check : IParamValidator
    {
        private readonly ValidateResult _result;
        public Check(ValidateResult result) { _result = result; }
        public ValidateResult ValidateValue(uint val) { return _result; }
    }

    // crc32_e takes a value's bytes most significant first, so chaining the words "1234" and
    // "5678" must give the standard CRC-32 of the text "12345678".
    [Fact]
    public void Crc32ChainsLikeTheStandardCrc()
    {
        Assert.Equal(0x9AE0DAAFu, Crypter.Crypter.crc32_e(0x35363738, Crypter.Crypter.crc32_e(0x31323334, 0)));
    }

    // The pre-configuration CRC (CRC-32 of "1234") starts the chain, the CRC slot (index 1)
    // is skipped by validator and CRC alike, so the slot receives CRC-32 of "123456789012".
    [Fact]
    public void ValidateBuildsTheSafeImage()
    {
        var crypter = new Crypter.Crypter();
        var validators = new IParamValidator[] { new Check(ValidateResult.ok), new Check(ValidateResult.invalid), null };
        var b = crypter.Validate(new uint[] { 0x35363738, 0xDEADBEEF, 0x39303132 }, validators, 0x9BE3E0A3, 1);

        var expectedA = new uint[] { 0x35363738, 0x5D34EB96, 0x39303132 };
        Assert.True(crypter.IsValidated);
        Assert.Equal(new uint[] { ~expectedA[0], ~expectedA[1], ~expectedA[2] }, b);
        Assert.Equal(new uint[] { expectedA[0], expectedA[1], expectedA[2], b[0], b[1], b[2] }, crypter.SaveToBuffer());
    }

    [Fact]
    public void FailingValidatorLeavesNoImage()
    {
        var crypter = new Crypter.Crypter();
        var ok = new Check(ValidateResult.ok);
        crypter.Validate(new uint[] { 1, 2, 0 }, new IParamValidator[] { ok, ok, ok }, 0, 2);

        var ex = Assert.Throws<InvalidValueException>(() => crypter.Validate(new uint[] { 1, 7, 0 },
            new IParamValidator[] { ok, new Check(ValidateResult.mustBeEven), ok }, 0, 2));
        Assert.Equal(1, ex.Index);
        Assert.Equal(7u, ex.Value);
        Assert.Equal(ValidateResult.mustBeEven, ex.Result);
        Assert.False(crypter.IsValidated);
        Assert.Throws<InvalidOperationException>(() => crypter.SaveToBuffer());
        Assert.Throws<ArgumentException>(() => crypter.Validate(new uint[] { 1 }, new IParamValidator[2], 0, 0));
    }
}
