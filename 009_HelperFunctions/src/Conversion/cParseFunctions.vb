' Converts text to numeric, boolean and date values through two families of shared functions. The
' Get functions trim the input and parse it. When parsing fails they fall back to zero, False or
' the default Date, so a failure cannot be told apart from a real zero. The bParse functions
' return a Nullable that has no value on failure, and the integer ones first pass the text through
' bCheckInvalidInt. In both families, integer parsers read a leading lowercase "0x" as hexadecimal
' and everything else under the en-US number rules of the shared tCultureEN.
Namespace Conversion

Public Class cParseFunctions

    ''' <summary>
    ''' Shared by every culture-aware parse below, fixing "." as the decimal point and "," as the
    ''' thousands separator whatever the machine culture is. Being a public mutable field, replacing
    ''' it changes all of them at once.
    ''' </summary>
    Public Shared tCultureEN As New System.Globalization.CultureInfo("en-US")

    ''' <summary>
    ''' Boolean.TryParse accepts only "True" or "False" in any letter case, so "1", "yes" or "" all
    ''' give False, the same as a parsed "False".
    ''' </summary>
    Public Shared Function bGet(ByVal str As String) As Boolean
        Dim bRet As Boolean = Nothing
        Dim bSuccess As Boolean

        ' A Nothing argument throws here, before any parsing; the same holds for every function in
        ' this class.
        str = str.Trim

        bSuccess = Boolean.TryParse(str, bRet)

        If bSuccess Then
            Return bRet

        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Integer Get functions share one pattern: trim, choose hex or decimal by prefix, and return 0
    ''' on any failure. Overflow counts as failure, so "300" gives 0 rather than a wrapped value.
    ''' </summary>
    Public Shared Function ui8Get(ByVal str As String) As Byte
        Dim bRet As Byte = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        ' The prefix test is case-sensitive, so "0X1F" goes to the decimal branch and fails,
        ' giving 0. After the prefix is stripped, AllowHexSpecifier takes bare hex digits only, so
        ' "0x" alone also fails.
        If str.StartsWith("0x") Then
            bSuccess = Byte.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            ' NumberStyles.Number allows surrounding spaces, a leading or trailing sign, thousands
            ' separators and a decimal point. So "+12" gives 12, while "-5" is out of range for
            ' Byte and gives 0.
            bSuccess = Byte.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' Hex input is read as a raw two's complement bit pattern, so "0xFF" gives -1 and "0x80" gives
    ''' -128. Decimal "-1" is read with its sign, while "-0x1" lacks the prefix and fails to 0.
    ''' </summary>
    Public Shared Function i8Get(ByVal str As String) As SByte
        Dim bRet As SByte = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            bSuccess = SByte.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            bSuccess = SByte.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' Same flow for 0..65535; "65,535" is accepted through the thousands separator of tCultureEN.
    ''' </summary>
    Public Shared Function ui16Get(ByVal str As String) As UInt16
        Dim bRet As UInt16 = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            bSuccess = UInt16.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            bSuccess = UInt16.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' Hex maps bit patterns to signed values: "0x8000" gives -32768 and "0x7FFF" gives 32767.
    ''' </summary>
    Public Shared Function i16Get(ByVal str As String) As Int16
        Dim bRet As Int16 = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            bSuccess = Int16.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            bSuccess = Int16.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' "0x100000000" exceeds the range and gives 0, indistinguishable from a parsed "0".
    ''' </summary>
    Public Shared Function ui32Get(ByVal str As String) As UInt32
        Dim bRet As UInt32 = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            bSuccess = UInt32.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            bSuccess = UInt32.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' "0xFFFFFFFF" gives -1, but decimal "4294967295" is out of range and returns 0.
    ''' </summary>
    Public Shared Function i32Get(ByVal str As String) As Int32
        Dim bRet As Int32 = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            bSuccess = Int32.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            bSuccess = Int32.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Both failure paths give a zero-tick Date, because New Date(0) and Nothing for Date are the
    ''' same value. Callers therefore cannot tell a parse failure from that date.
    ''' </summary>
    Public Shared Function tDateGet(ByVal str As String) As Date
        Dim bRet As Date = New Date(0)
        Dim bSuccess As Boolean

        str = str.Trim

        ' Hex text is refused outright instead of being handed to the date parser.
        If str.StartsWith("0x") Then
            Return bRet
        Else
            ' This overload parses under the current thread culture, not tCultureEN, so day and
            ' month order depend on the machine's settings.
            bSuccess = DateTime.TryParse(str, bRet)
        End If

        If bSuccess Then
            Return bRet

        Else
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Hex input is parsed as UInt64 and widened to Decimal, so "0xFF" gives 255 and no hex result
    ''' can be negative. Decimal input uses the en-US Number style, so "1,234.50" gives 1234.50.
    ''' </summary>
    Public Shared Function dGet(ByVal str As String) As Decimal
        Dim bRet As Decimal = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            Dim ui64Hex As UInt64
            bSuccess = UInt64.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, ui64Hex)
            ' On a failed hex parse ui64Hex holds 0, so bRet becomes 0, matching the value the
            ' failure branch returns.
            bRet = ui64Hex

        Else
            bSuccess = Decimal.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' Hex covers the full range: "0xFFFFFFFFFFFFFFFF" gives 18446744073709551615.
    ''' </summary>
    Public Shared Function ui64Get(ByVal str As String) As UInt64
        Dim bRet As UInt64 = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            bSuccess = UInt64.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            bSuccess = UInt64.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' Sixteen hex digits with the top bit set give a negative value, e.g. "0xFFFFFFFFFFFFFFFF"
    ''' gives -1.
    ''' </summary>
    Public Shared Function i64Get(ByVal str As String) As Int64
        Dim bRet As Int64 = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        If str.StartsWith("0x") Then
            bSuccess = Int64.TryParse(str.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, tCultureEN, bRet)

        Else
            bSuccess = Int64.TryParse(str, Globalization.NumberStyles.Number, tCultureEN, bRet)

        End If

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' No hex branch, so "0x10" fails and returns 0. NumberStyles.Float accepts a decimal point, an
    ''' exponent and a leading sign but no thousands separators, so "1e3" gives 1000 and "1,000"
    ''' gives 0.
    ''' </summary>
    Public Shared Function f32Get(ByVal str As String) As Single
        Dim bRet As Single = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        bSuccess = Single.TryParse(str, Globalization.NumberStyles.Float, tCultureEN, bRet)

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function
    ''' <summary>
    ''' Same rules as f32Get at double precision, so "2.5E-3" gives 0.0025.
    ''' </summary>
    Public Shared Function f64Get(ByVal str As String) As Double
        Dim bRet As Double = Nothing
        Dim bSuccess As Boolean

        str = str.Trim

        bSuccess = Double.TryParse(str, Globalization.NumberStyles.Float, tCultureEN, bRet)

        If bSuccess Then
            Return bRet

        Else
            Return 0

        End If

    End Function

    ''' <summary>
    ''' Pre-filter for the integer bParse functions. It returns False whenever the trimmed text
    ''' contains a "." at all, so it refuses "5.0", which NumberStyles.Number would otherwise accept
    ''' as 5.
    ''' </summary>
    Private Shared Function bCheckInvalidInt(ByVal strvalue As String) As Boolean

        strvalue = strvalue.Trim

        If strvalue.Contains(".") Then Return False                        ' Do not allow decials
        If strvalue.StartsWith("0x") = False Then
            ' The exponent test only runs without the "0x" prefix because "e" and "E" are valid
            ' hex digits: "0x1E" passes, "1E3" is refused.
            If (strvalue.Contains("e") Or strvalue.Contains("E")) Then Return False   ' Not allow exponents for non hex values
        End If

        Return True

    End Function

    ''' <summary>
    ''' Unlike ui8Get, failure yields an empty Nullable instead of 0, so "0" and "abc" can be told
    ''' apart. "0x1F" gives 31, while "256" and "1.0" give no value.
    ''' </summary>
    Public Shared Function bParseUInt8(ByVal strValue As String) As Nullable(Of Byte)
        Dim ui8Val As Byte
        Dim bRet As Boolean

        ' The check trims its own copy of the text, so running it before the Trim below does not
        ' change its outcome.
        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of Byte)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = Byte.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, ui8Val)

            If bRet = False Then Return New Nullable(Of Byte)

        Else
            ' allow hex value for exponential values only
            bRet = Byte.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, ui8Val)

            If bRet = False Then Return New Nullable(Of Byte)

        End If

        ' The Byte converts implicitly to a Nullable that has a value.
        Return ui8Val

    End Function
    ''' <summary>
    ''' Hex is read as a two's complement pattern as in i8Get, so "0x80" gives -128.
    ''' </summary>
    Public Shared Function bParseInt8(ByVal strValue As String) As Nullable(Of SByte)
        Dim i8Val As SByte
        Dim bRet As Boolean

        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of SByte)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = SByte.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, i8Val)

            If bRet = False Then Return New Nullable(Of SByte)

        Else
            ' allow hex value for exponential values only
            bRet = SByte.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, i8Val)

            If bRet = False Then Return New Nullable(Of SByte)

        End If

        Return i8Val

    End Function
    ''' <summary>
    ''' Same flow as bParseUInt8 for 0..65535; "65,535" passes the pre-filter and parses through the
    ''' thousands separator.
    ''' </summary>
    Public Shared Function bParseUInt16(ByVal strValue As String) As Nullable(Of UInt16)
        Dim ui16Val As UInt16
        Dim bRet As Boolean

        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of UInt16)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = UInt16.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, ui16Val)

            If bRet = False Then Return New Nullable(Of UInt16)

        Else
            ' allow hex value for exponential values only
            bRet = UInt16.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, ui16Val)

            If bRet = False Then Return New Nullable(Of UInt16)

        End If

        Return ui16Val

    End Function
    ''' <summary>
    ''' Same flow for Int16; "0xFFFF" gives -1, and "-32768" parses as decimal.
    ''' </summary>
    Public Shared Function bParseInt16(ByVal strValue As String) As Nullable(Of Int16)
        Dim i16Val As Int16
        Dim bRet As Boolean

        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of Int16)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = Int16.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, i16Val)

            If bRet = False Then Return New Nullable(Of Int16)

        Else
            ' allow hex value for exponential values only
            bRet = Int16.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, i16Val)

            If bRet = False Then Return New Nullable(Of Int16)

        End If

        Return i16Val

    End Function
    ''' <summary>
    ''' Same flow for UInt32; "-1" has no value because it is out of range.
    ''' </summary>
    Public Shared Function bParseUInt32(ByVal strValue As String) As Nullable(Of UInt32)
        Dim ui32Val As UInt32
        Dim bRet As Boolean

        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of UInt32)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = UInt32.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, ui32Val)

            If bRet = False Then Return New Nullable(Of UInt32)

        Else
            ' allow hex value for exponential values only
            bRet = UInt32.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, ui32Val)

            If bRet = False Then Return New Nullable(Of UInt32)

        End If

        Return ui32Val

    End Function
    ''' <summary>
    ''' Same flow for Int32: "0x7FFFFFFF" gives 2147483647, and "1E3" is refused by bCheckInvalidInt
    ''' before parsing.
    ''' </summary>
    Public Shared Function bParseInt32(ByVal strValue As String) As Nullable(Of Int32)
        Dim i32Val As Int32
        Dim bRet As Boolean

        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of Int32)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = Int32.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, i32Val)

            If bRet = False Then Return New Nullable(Of Int32)

        Else
            ' allow hex value for exponential values only
            bRet = Int32.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, i32Val)

            If bRet = False Then Return New Nullable(Of Int32)

        End If

        Return i32Val

    End Function
    ''' <summary>
    ''' Same flow for UInt64, with the full unsigned range available through hex.
    ''' </summary>
    Public Shared Function bParseUInt64(ByVal strValue As String) As Nullable(Of UInt64)
        Dim ui64Val As UInt64
        Dim bRet As Boolean

        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of UInt64)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = UInt64.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, ui64Val)

            If bRet = False Then Return New Nullable(Of UInt64)

        Else
            ' allow hex value for exponential values only
            bRet = UInt64.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, ui64Val)

            If bRet = False Then Return New Nullable(Of UInt64)

        End If

        Return ui64Val

    End Function
    ''' <summary>
    ''' Same flow for Int64, with hex read as a two's complement pattern.
    ''' </summary>
    Public Shared Function bParseInt64(ByVal strValue As String) As Nullable(Of Int64)
        Dim i64Val As Int64
        Dim bRet As Boolean

        If bCheckInvalidInt(strValue) = False Then Return New Nullable(Of Int64)

        strValue = strValue.Trim

        If strValue.StartsWith("0x") Then
            bRet = Int64.TryParse(strValue.Substring(2), Globalization.NumberStyles.AllowHexSpecifier,
                                                        tCultureEN, i64Val)

            If bRet = False Then Return New Nullable(Of Int64)

        Else
            ' allow hex value for exponential values only
            bRet = Int64.TryParse(strValue, Globalization.NumberStyles.Number,
                                                       tCultureEN, i64Val)

            If bRet = False Then Return New Nullable(Of Int64)

        End If

        Return i64Val

    End Function

    ''' <summary>
    ''' Floating-point counterpart of the Nullable parsers. It skips bCheckInvalidInt since decimals
    ''' and exponents are valid here.
    ''' </summary>
    Public Shared Function bParseFloat32(ByVal strValue As String) As Nullable(Of Single)
        Dim f32Val As Single
        Dim bRet As Boolean

        strValue = strValue.Trim
        If strValue.StartsWith("0x") Then Return New Nullable(Of Single) ' hex not allowed for floating values

        bRet = Single.TryParse(strValue, Globalization.NumberStyles.Float, tCultureEN, f32Val)
        If bRet = False Then Return New Nullable(Of Single)

        Return f32Val

    End Function
    ''' <summary>
    ''' Same as bParseFloat32 for Double: "-1.5e2" gives -150, while "1,5" gives no value because
    ''' Float style takes no thousands separator.
    ''' </summary>
    Public Shared Function bParseFloat64(ByVal strValue As String) As Nullable(Of Double)
        Dim f64Val As Double
        Dim bRet As Boolean

        strValue = strValue.Trim
        If strValue.StartsWith("0x") Then Return New Nullable(Of Double) ' hex not allowed for getFloat functions

        bRet = Double.TryParse(strValue, Globalization.NumberStyles.Float, tCultureEN, f64Val)
        If bRet = False Then Return New Nullable(Of Double)

        Return f64Val

    End Function

End Class

End Namespace
