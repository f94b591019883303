/*
 * Converts values between text and raw byte arrays according to an OD_EDataType_t, and checks text
 * against a type before conversion. bCheckValueByType tests whether text parses for a type,
 * FvStringToValue turns text into bytes, and FvValueToString turns bytes back into text.
 * FvValueToString writes integers as fixed-width hex and floats as en-US decimals, with a trailing
 * "f" on Float32 that the validator and FvStringToValue both strip again. ConvertDataTypeKP2OD
 * maps KP_EDataType_t onto OD_EDataType_t. The nested enums, struct and classes describe data
 * types, drive lines and axes.
 */
using System;
using System.Globalization;
using HelperFunctions.Conversion;

namespace ODLibrary.OD
{
    public class cODDescription
    {
        /// <summary>
        /// Every float parse and format in this class reads this one static culture, so the text
        /// format does not depend on the machine locale; assigning a different culture here changes
        /// it for all callers.
        /// </summary>
        static public CultureInfo tCultureEN = new CultureInfo("en-US");

        #region Function

        /// <summary>
        /// Returns true only if strValue is acceptable for eDataType; ui8Length is consulted only
        /// for the two string types. strValue must be non-null for the string and Float32 cases,
        /// because .Length and TrimEnd are called on it directly.
        /// </summary>
        static public bool bCheckValueByType(string strValue, OD_EDataType_t eDataType, byte ui8Length = 255)
        {
            switch (eDataType)
            {
                // Bool is checked with the UInt8 parser, so any text that parses as a byte passes,
                // not only 0 and 1.
                case OD_EDataType_t.OD_EDataType_Bool: if (HelperFunctions.Conversion.cParseFunctions.bParseUInt8(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Uint8: if (HelperFunctions.Conversion.cParseFunctions.bParseUInt8(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Uint16: if (HelperFunctions.Conversion.cParseFunctions.bParseUInt16(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Uint32: if (HelperFunctions.Conversion.cParseFunctions.bParseUInt32(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Uint64: if (HelperFunctions.Conversion.cParseFunctions.bParseUInt64(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Int8: if (HelperFunctions.Conversion.cParseFunctions.bParseInt8(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Int16: if (HelperFunctions.Conversion.cParseFunctions.bParseInt16(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Int32: if (HelperFunctions.Conversion.cParseFunctions.bParseInt32(strValue) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Int64: if (HelperFunctions.Conversion.cParseFunctions.bParseInt64(strValue) == null) { return false; }; break;
                // OD_EDataType_Char has the same numeric value as OD_EDataType_String, so Char
                // values also land here. With the default ui8Length of 255, a 256-character string
                // fails.
                case OD_EDataType_t.OD_EDataType_String:
                case OD_EDataType_t.OD_EDataType_VisibleString:
                    if (strValue.Length > ui8Length) { return false; }; break;
                // Trailing "f" characters are removed first, so the "3.142f" text that
                // FvValueToString produces for Float32 passes this check.
                case OD_EDataType_t.OD_EDataType_Float32: if (HelperFunctions.Conversion.cParseFunctions.bParseFloat32(strValue.TrimEnd('f')) == null) { return false; }; break;
                case OD_EDataType_t.OD_EDataType_Float64: if (HelperFunctions.Conversion.cParseFunctions.bParseFloat64(strValue) == null) { return false; }; break;
                // Enum text is not parsed at all; any non-empty string is accepted.
                case OD_EDataType_t.OD_EDataType_Enum: if (string.IsNullOrEmpty(strValue)) { return false; }; break;
                // None, Pad0, Function and Structure have no case and always fail validation.
                default: return false;
            }

            return true;
        }

        /// <summary>
        /// KP_EDataType_t carries a float digit count that OD_EDataType_t has no place for. Every
        /// float variant, from FloatExp to Float_9Digit, therefore collapses to Float32, and
        /// converting back cannot recover the digit count.
        /// </summary>
        static public OD_EDataType_t ConvertDataTypeKP2OD(KP_EDataType_t eDataTypeKP)
        {
            // new OD_EDataType_t() is the zero value, OD_EDataType_None. KP_EDataType_None and any
            // value without a case below therefore return None.
            OD_EDataType_t eDataTypeOD = new OD_EDataType_t();
            switch (eDataTypeKP)
            {
                case KP_EDataType_t.KP_EDataType_Bool: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Bool; break; }
                case KP_EDataType_t.KP_EDataType_Uint8: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Uint8; break; }
                case KP_EDataType_t.KP_EDataType_Int8: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Int8; break; }
                case KP_EDataType_t.KP_EDataType_Uint16: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Uint16; break; }
                case KP_EDataType_t.KP_EDataType_Int16: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Int16; break; }
                case KP_EDataType_t.KP_EDataType_Uint32: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Uint32; break; }
                case KP_EDataType_t.KP_EDataType_Int32: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Int32; break; }
                case KP_EDataType_t.KP_EDataType_Uint64: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Uint64; break; }
                case KP_EDataType_t.KP_EDataType_Int64: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Int64; break; }
                case KP_EDataType_t.KP_EDataType_String: { eDataTypeOD = OD_EDataType_t.OD_EDataType_String; break; }
                case KP_EDataType_t.KP_EDataType_FloatExp: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_1Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_2Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_3Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_4Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_5Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_6Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_7Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_8Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                case KP_EDataType_t.KP_EDataType_Float_9Digit: { eDataTypeOD = OD_EDataType_t.OD_EDataType_Float32; break; }
                default: { break; }
            }

            return eDataTypeOD;
        }

        /// <summary>
        /// Returns null when eDataType has no case below (None, Enum, Pad0, Function, Structure).
        /// It also returns null when float or double parsing fails, so callers must check for null
        /// before using the bytes.
        /// </summary>
        static public byte[] FvStringToValue(OD_EDataType_t eDataType, string strValue)
        {
            byte[] aui8Value = null;

            switch (eDataType)
            {
                // Signed and unsigned types of the same width share one converter, here and in
                // each integer case below, so the signedness of eDataType does not change the
                // conversion path.
                case OD_EDataType_t.OD_EDataType_Bool:
                case OD_EDataType_t.OD_EDataType_Int8:
                case OD_EDataType_t.OD_EDataType_Uint8:
                    {
                        aui8Value = cConvert.aui8ByteStringToByteArray(strValue);
                        break;
                    }

                case OD_EDataType_t.OD_EDataType_Int16:
                case OD_EDataType_t.OD_EDataType_Uint16:
                    {
                        aui8Value = cConvert.aui8ShortStringToByteArray(strValue);
                        break;
                    }

                case OD_EDataType_t.OD_EDataType_Int32:
                case OD_EDataType_t.OD_EDataType_Uint32:
                    {
                        aui8Value = cConvert.aui8IntStringToByteArray(strValue);
                        break;
                    }

                case OD_EDataType_t.OD_EDataType_Int64:
                case OD_EDataType_t.OD_EDataType_Uint64:
                    {
                        aui8Value = cConvert.aui8LongStringToByteArray(strValue);
                        break;
                    }

                case OD_EDataType_t.OD_EDataType_Float32:
                    {
                        // Drops a trailing "f", the suffix that FvValueToString appends, so
                        // "1.5f" and "1.5" both parse as 1.5.
                        string str = strValue.TrimEnd('f');
                        float fValue = 0.0F;

                        // NumberStyles.Float accepts a sign, a decimal point and an exponent, so
                        // "1.5e3" parses to 1500. A failed parse leaves aui8Value null rather than
                        // storing zero.
                        if (float.TryParse(str, NumberStyles.Float, tCultureEN, out fValue))
                        {
                            aui8Value = cConvert.aui8FloatToByteArray(fValue);
                        }

                        break;
                    }

                case OD_EDataType_t.OD_EDataType_Float64:
                    {
                        // Both float branches use the same en-US culture, so text written with
                        // "," as the decimal separator is rejected.
                        double dValue = 0.0F;

                        if (double.TryParse(strValue, NumberStyles.Float, tCultureEN, out dValue))
                        {
                            aui8Value = cConvert.aui8DoubleToByteArray(dValue);
                        }

                        break;
                    }

                // String and VisibleString call the same converter and differ only in the boolean
                // second argument.
                case OD_EDataType_t.OD_EDataType_String:
                    {
                        aui8Value = cConvert.aui8AsciiToBytes(strValue, false);
                        break;
                    }

                case OD_EDataType_t.OD_EDataType_VisibleString:
                    {
                        aui8Value = cConvert.aui8AsciiToBytes(strValue, true);
                        break;
                    }

                default: { break; }
            }

            return aui8Value;
        }

        /// <summary>
        /// Integer types come back as "0x" plus fixed-width uppercase hex, and signed types are
        /// printed as their raw bits. For example, an Int16 whose two bytes are both 0xFF gives
        /// "0xFFFF", not "-1". Unlisted types give the literal text "NULL".
        /// </summary>
        static public string FvValueToString(OD_EDataType_t eDataType, byte[] aui8Value)
        {
            switch (eDataType)
            {
                case OD_EDataType_t.OD_EDataType_Bool:
                case OD_EDataType_t.OD_EDataType_Uint8:
                case OD_EDataType_t.OD_EDataType_Int8:
                    // Only the first byte is read, so the array must hold at least one byte. An
                    // Int8 byte of 0xFF prints as "0xFF".
                    return "0x" + aui8Value[0].ToString("X2");


                case OD_EDataType_t.OD_EDataType_Uint16:
                case OD_EDataType_t.OD_EDataType_Int16:
                    {
                        ushort ui16 = cConvert.ui16BytesToUShort(aui8Value, 0);
                        return "0x" + ui16.ToString("X4");
                    }

                case OD_EDataType_t.OD_EDataType_Uint32:
                case OD_EDataType_t.OD_EDataType_Int32:
                    {
                        uint ui32 = cConvert.ui32BytesToUInt(aui8Value, 0);
                        return "0x" + ui32.ToString("X8");
                    }

                case OD_EDataType_t.OD_EDataType_Uint64:
                case OD_EDataType_t.OD_EDataType_Int64:
                    {
                        ulong ui64 = cConvert.ui64BytesToU64(aui8Value, 0);
                        return "0x" + ui64.ToString("X16");
                    }

                case OD_EDataType_t.OD_EDataType_Float32:
                    {
                        float f32 = cConvert.f32BytesToFloat(aui8Value);
                        // "G4" keeps four significant digits, so 3.14159f becomes "3.142f".
                        // Passing that text back through FvStringToValue yields 3.142, not the
                        // original value.
                        return f32.ToString("G4", tCultureEN) + "f";
                    }

                case OD_EDataType_t.OD_EDataType_Float64:
                    {
                        double f64 = cConvert.f64BytesToDouble(aui8Value);
                        // "G8" keeps eight significant digits, so 1.0/3 becomes "0.33333333" and
                        // precision beyond that is lost in a round trip.
                        return f64.ToString("G8", tCultureEN);
                    }

                case OD_EDataType_t.OD_EDataType_String:
                    {
                        return cConvert.strBytesToAscii(aui8Value, 0, 0);
                    }
                case OD_EDataType_t.OD_EDataType_VisibleString:
                    {
                        string str = cConvert.strBytesToAscii(aui8Value, 0, 0);
                        // The first character of the decoded text is dropped. Math.Min keeps an
                        // empty result from throwing, because Substring(0) on "" returns "".
                        return str.Substring(Math.Min(1, str.Length));
                    }

                default:
                    // This covers Enum, Char-less types such as Pad0, Function, Structure and
                    // None.
                    return "NULL";
            }
        }
        #endregion

        #region Enum
        /// <summary>
        /// OD_EDataType_Char and OD_EDataType_String share the value 0x7FFFF, so they compare equal
        /// and cannot be told apart in a switch. Values are not contiguous and include negatives,
        /// so code must not treat them as array indexes.
        /// </summary>
        public enum OD_EDataType_t
        {
            OD_EDataType_None = 0x0000,

            OD_EDataType_Bool = 0x0001,

            OD_EDataType_Int8 = 0x10002,

            OD_EDataType_Int16 = 0x20003,

            OD_EDataType_Int32 = 0x30004,

            OD_EDataType_Uint8 = 0x40005,

            OD_EDataType_Uint16 = 0x50006,

            OD_EDataType_Uint32 = 0x60007,

            OD_EDataType_Float32 = 0x120008,

            OD_EDataType_Float64 = -0xFFEF,

            OD_EDataType_String = 0x7FFFF,

            OD_EDataType_Int64 = 0x100015,

            OD_EDataType_Uint64 = 0x11001B,

            OD_EDataType_Char = 0x7FFFF,

            OD_EDataType_Enum = 0x8FFFF,

            OD_EDataType_Pad0 = 0x20FFFF,

            OD_EDataType_Function = -0xFF00,

            OD_EDataType_Structure = -0xFEFF,

            OD_EDataType_VisibleString = -1,
        };

        public enum Glbl_EDriveLine_t
        {
            Glbl_EDriveLine_Undefined = 0x00,
            Glbl_EDriveLine_DRATAREL_Vert = 0x01,
            Glbl_EDriveLine_DRATAREL_Move = 0x02,

            Glbl_EDriveLine_All = 0xFF,
        };

        /// <summary>
        /// Values run contiguously from 0x00 to 0x14. ConvertDataTypeKP2OD has a case for every
        /// member except KP_EDataType_None.
        /// </summary>
        public enum KP_EDataType_t
        {
            KP_EDataType_None = 0x00,
            KP_EDataType_Bool = 0x01,
            KP_EDataType_Uint8 = 0x02,
            KP_EDataType_Int8 = 0x03,
            KP_EDataType_Uint16 = 0x04,
            KP_EDataType_Int16 = 0x05,
            KP_EDataType_Uint32 = 0x06,
            KP_EDataType_Int32 = 0x07,
            KP_EDataType_Uint64 = 0x08,
            KP_EDataType_Int64 = 0x09,
            KP_EDataType_String = 0x0A,
            KP_EDataType_FloatExp = 0x0B,
            KP_EDataType_Float_1Digit = 0x0C,
            KP_EDataType_Float_2Digit = 0x0D,
            KP_EDataType_Float_3Digit = 0x0E,
            KP_EDataType_Float_4Digit = 0x0F,
            KP_EDataType_Float_5Digit = 0x10,
            KP_EDataType_Float_6Digit = 0x11,
            KP_EDataType_Float_7Digit = 0x12,
            KP_EDataType_Float_8Digit = 0x13,
            KP_EDataType_Float_9Digit = 0x14,
        };
        #endregion

        #region Structure
        /// <summary>
        /// One plain record per data type that groups several names with three independent validity
        /// flags. As a struct, it is copied on assignment, so changing a copy's fields leaves the
        /// original unchanged.
        /// </summary>
        public struct OD_SDataType_t
        {
            public OD_EDataType_t eDataType;
            public string strName;
            public string strCName;
            public string strEnumName;
            public string strPre;
            public string strESIType;
            public bool bODValid;
            public bool bSourceValid;
            public bool bDevDatValid;

            /// <summary>
            /// Parameter order differs from field order: _strESIType comes last, after the three
            /// flags, so positional calls must follow this signature rather than the field layout.
            /// </summary>
            public OD_SDataType_t(
                OD_EDataType_t _eDataType,
                string _strName,
                string _strCName,
                string _strEnumName,
                string _strPre,
                bool _bODValid,
                bool _bSourceValid,
                bool _bDevDatValid,
                string _strESIType
                )
            {
                eDataType = _eDataType;
                strName = _strName;
                strCName = _strCName;
                strEnumName = _strEnumName;
                strPre = _strPre;
                strESIType = _strESIType;
                bODValid = _bODValid;
                bSourceValid = _bSourceValid;
                bDevDatValid = _bDevDatValid;
            }
        };



        /// <summary>
        /// Pairs a drive-line enum value with a display name and an enum name. ToString returns
        /// strName, so list controls and string formatting show the name.
        /// </summary>
        public class Glbl_CDriveLine_t
        {
            public Glbl_EDriveLine_t eDriveLine;
            public string strName;
            public string strEnumName;

            public Glbl_CDriveLine_t(
            Glbl_EDriveLine_t _eDriveLine,
            string _strName,
                string _strEnumName)
            {
                eDriveLine = _eDriveLine;
                strName = _strName;
                strEnumName = _strEnumName;
            }

            public override string ToString()
            {
                return strName;
            }

            /// <summary>
            /// Self returns the instance itself and Name returns strName. Code that reads members
            /// by property name can therefore pick either the whole object or its text.
            /// </summary>
            public Glbl_CDriveLine_t Self
            {
                get { return this; }
            }

            public string Name
            {
                get { return strName; }
            }
        };

        /// <summary>
        /// Pairs an axis number with a display name. ToString, Self and Name mirror
        /// Glbl_CDriveLine_t, so both classes can be shown and selected the same way.
        /// </summary>
        public class Glbl_CAxis_t
        {
            /// <summary>
            /// Stored as a byte, so axis numbers range from 0 to 255.
            /// </summary>
            public byte ui8Nr;
            public string strName;
            public Glbl_CAxis_t(byte _ui8Nr, string _strName)
            {
                ui8Nr = _ui8Nr;
                strName = _strName;
            }

            public override string ToString()
            {
                return strName;
            }

            public Glbl_CAxis_t Self
            {
                get { return this; }
            }

            public string Name
            {
                get { return strName; }
            }
        };

        #endregion
    }
}
