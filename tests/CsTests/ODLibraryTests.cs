using System;
using ODLibrary.OD;
using Xunit;
using OD = ODLibrary.OD.cODDescription.OD_EDataType_t;
using KP = ODLibrary.OD.cODDescription.KP_EDataType_t;

public class ODLibraryTests
{
    [Theory]
    [InlineData("255", OD.OD_EDataType_Uint8, 255, true)]
    [InlineData("256", OD.OD_EDataType_Uint8, 255, false)]
    [InlineData("0x80", OD.OD_EDataType_Int8, 255, true)]
    [InlineData("-1", OD.OD_EDataType_Uint16, 255, false)]
    [InlineData("5.0", OD.OD_EDataType_Int32, 255, false)]
    [InlineData("1e3", OD.OD_EDataType_Int64, 255, false)]
    [InlineData("0x1E", OD.OD_EDataType_Uint32, 255, true)]
    [InlineData("1.5e3", OD.OD_EDataType_Float32, 255, true)]
    [InlineData("1.5f", OD.OD_EDataType_Float32, 255, true)]
    [InlineData("0x10", OD.OD_EDataType_Float64, 255, false)]
    [InlineData("ABC", OD.OD_EDataType_VisibleString, 3, true)]
    [InlineData("ABCD", OD.OD_EDataType_String, 3, false)]
    [InlineData("", OD.OD_EDataType_Enum, 255, false)]
    [InlineData("1", OD.OD_EDataType_Structure, 255, false)]
    public void CheckValueByType(string value, OD type, byte length, bool valid)
    {
        Assert.Equal(valid, cODDescription.bCheckValueByType(value, type, length));
    }

    [Theory]
    [InlineData(KP.KP_EDataType_Bool, OD.OD_EDataType_Bool)]
    [InlineData(KP.KP_EDataType_Int64, OD.OD_EDataType_Int64)]
    [InlineData(KP.KP_EDataType_String, OD.OD_EDataType_String)]
    [InlineData(KP.KP_EDataType_Float_9Digit, OD.OD_EDataType_Float32)]
    [InlineData(KP.KP_EDataType_None, OD.OD_EDataType_None)]
    public void KeypadTypeMapsToDictionaryType(KP keypad, OD expected)
    {
        Assert.Equal(expected, cODDescription.ConvertDataTypeKP2OD(keypad));
    }

    // Text to little-endian value bytes and back; integers come back as hex of their width.
    [Theory]
    [InlineData(OD.OD_EDataType_Int8, "-30", "E2", "0xE2")]
    [InlineData(OD.OD_EDataType_Uint16, "0x1234", "3412", "0x1234")]
    [InlineData(OD.OD_EDataType_Int16, "-2", "FEFF", "0xFFFE")]
    [InlineData(OD.OD_EDataType_Int32, "45345", "21B10000", "0x0000B121")]
    [InlineData(OD.OD_EDataType_Uint64, "0xF", "0F00000000000000", "0x000000000000000F")]
    [InlineData(OD.OD_EDataType_Float32, "1.5f", "0000C03F", "1.5f")]
    [InlineData(OD.OD_EDataType_Float32, "2.5", "00002040", "2.5f")]
    [InlineData(OD.OD_EDataType_Float64, "2.25", "0000000000000240", "2.25")]
    [InlineData(OD.OD_EDataType_String, "AB", "4142", "AB")]
    [InlineData(OD.OD_EDataType_VisibleString, "AB", "024142", "AB")]
    [InlineData(OD.OD_EDataType_VisibleString, "", "00", "")]
    public void StringToValueAndBack(OD type, string text, string hex, string back)
    {
        var value = cODDescription.FvStringToValue(type, text);
        Assert.Equal(hex, BitConverter.ToString(value).Replace("-", ""));
        Assert.Equal(back, cODDescription.FvValueToString(type, value));
    }

    [Theory]
    [InlineData(OD.OD_EDataType_Uint8, "300")]
    [InlineData(OD.OD_EDataType_Uint16, "0x12345")]
    [InlineData(OD.OD_EDataType_Int32, "abc")]
    [InlineData(OD.OD_EDataType_Float32, "1,5f")]
    [InlineData(OD.OD_EDataType_Float32, "")]
    [InlineData(OD.OD_EDataType_Float64, "x")]
    [InlineData(OD.OD_EDataType_Enum, "1")]
    public void InvalidTextGivesNoValue(OD type, string text)
    {
        Assert.Null(cODDescription.FvStringToValue(type, text));
    }

    [Fact]
    public void UnknownTypeShowsNull()
    {
        Assert.Equal("NULL", cODDescription.FvValueToString(OD.OD_EDataType_Pad0, new byte[4]));
    }
}
