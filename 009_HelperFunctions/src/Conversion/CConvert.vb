Namespace Conversion
''' <summary>
''' All members are Shared. Multi-byte results and reads are little-endian (index 0 least
''' significant), except aui8StringToBytes, the _BE readers and the BitConverter-based float
''' helpers.
''' </summary>
Public Class cConvert


    ''' <summary>
    ''' Creates a byte array from a hexadecimal or decimal string
    ''' </summary>
    ''' <param name="strByte">text to convert, it must end with 1 or 2 decimal or hexadecimal characters</param>
    ''' <returns>1 byte array, if the text can't be converted return null</returns>
    ''' <remarks>Defined leading "0x"</remarks>
    Shared Function aui8ByteStringToByteArray(ByVal strByte As String) As Byte()
        Dim aui8Result(0) As Byte

        'hex string with leading 0x
        If strByte.Length >= 2 AndAlso strByte.Substring(0, 2) = "0x" Then
            Dim strHex As String = strByte.Substring(2, strByte.Length - 2)

            ' More than two digits return Nothing even when the extra digits are leading zeros,
            ' e.g. "0x00F".
            If strHex.Length > 2 Then Return Nothing

            ' Left-pads with zeros to exactly two digits. A bare "0x" becomes "00" and yields byte
            ' 0.
            For i32 As Integer = strHex.Length To 1
                strHex = "0" & strHex
            Next

            ' Digits that are not hex make Byte.Parse throw a FormatException instead of returning
            ' Nothing.
            aui8Result(0) = Byte.Parse(strHex.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Return aui8Result

            'try to convert i8 (decimal string like -30)
        Else
            Dim i8 As SByte
            Dim strDec As String

            ' Signed is tried first so negative text becomes two's complement, e.g. "-30" gives
            ' 0xE2. 0–127 give the same byte either way. 128–255 fail here and are taken by the
            ' unsigned branch, e.g. "230" gives 0xE6.
            If SByte.TryParse(strByte, i8) Then
                strDec = i8.ToString("X2")
                aui8Result(0) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                Return aui8Result

                'try to convert ui8 (decimal string like 230)
            Else
                Dim ui8 As Byte

                If Byte.TryParse(strByte, ui8) Then
                    strDec = ui8.ToString("X2")
                    aui8Result(0) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    Return aui8Result

                    'no valid sting
                Else
                    ' Empty text and text with an upper-case "0X" prefix end here.
                    Return Nothing
                End If
            End If


        End If

    End Function


    ''' <summary>
    ''' Convert hex byte values to an uint16
    ''' </summary>
    ''' <param name="ai8Bytes">array with bytes</param>
    ''' <param name="i32StartIndex">startindex offset</param>
    ''' <returns>hex value</returns>
    ''' <remarks>0xff, 0xff => 0x0000ffff</remarks>
    Shared Function ui16BytesToUShort(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As UInt16
        ' Reads 2 bytes little-endian: {&H34, &H12} is passed on as "0x1234". Fewer than 2 bytes
        ' after the start index give a shorter string.
        Dim strByte As String = strBytesToString(ai8Bytes, False, True, i32StartIndex, 2)
        Return cParseFunctions.ui16Get("0x" & strByte)
    End Function

    Shared Function ui16BytesToUShort_BE(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As UInt16
        ' Reads 2 bytes in array order, so {&H12, &H34} is passed on as "0x1234".
        Dim strByte As String = strBytesToString(ai8Bytes, False, False, i32StartIndex, 2)
        Return cParseFunctions.ui16Get("0x" & strByte)
    End Function


    ''' <summary>
    ''' convert byte array to Int16
    ''' </summary>
    ''' <param name="ai8Bytes">array with bytes, only int16 is read</param>
    ''' <param name="i32StartIndex">start bytes index</param>
    ''' <returns>Int16 value</returns>
    Shared Function i16BytesToShort(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As Int16
        Dim strByte As String = strBytesToString(ai8Bytes, False, True, i32StartIndex, 2)
        Return cParseFunctions.i16Get("0x" & strByte)
    End Function


    ''' <summary>
    ''' Creates a byte array from hex or decimal sting (2 bytes)
    ''' </summary>
    ''' <param name="strShort">text to convert, it must contains 1 to 4 hex or decimal characters</param>
    ''' <returns>array with 2 bytes, if the text can't be converted return null</returns>
    ''' <remarks>0xff => 0x00 0xff, 0x000f => 0x00 0x0f, 7 => 0x00 0x07, 123 => 0x00 0x7B</remarks>
    Shared Function aui8ShortStringToByteArray(ByVal strShort As String) As Byte()
        ' Output is little-endian: index 0 receives the last two hex digits, so "0x1234" gives
        ' {&H34, &H12}.
        Dim aui8Result(1) As Byte

        'hex string with leading 0x
        If strShort.Length >= 2 AndAlso strShort.Substring(0, 2) = "0x" Then
            Dim strHex As String = strShort.Substring(2, strShort.Length - 2)

            If strHex.Length > 4 Then Return Nothing

            ' Left-pads to four digits, so "0xF" becomes "000F" and gives {&H0F, &H00}.
            For i32 As Integer = strHex.Length To 3
                strHex = "0" & strHex
            Next

            aui8Result(1) = Byte.Parse(strHex.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(0) = Byte.Parse(strHex.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Return aui8Result

            'try to convert i16 (decimal string like -30)
        Else
            Dim i16 As Short
            Dim strDec As String

            ' Signed first, as in the one-byte version: "-2" gives "FFFE", which becomes {&HFE,
            ' &HFF}. 32768–65535 fail here and go to the UInt16 branch.
            If Short.TryParse(strShort, i16) Then
                strDec = i16.ToString("X4")
                aui8Result(1) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(0) = Byte.Parse(strDec.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
                Return aui8Result

                'try to convert ui16 (decimal string like 230)
            Else
                Dim ui16 As UInt16

                If UInt16.TryParse(strShort, ui16) Then
                    strDec = ui16.ToString("X4")
                    aui8Result(1) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(0) = Byte.Parse(strDec.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    Return aui8Result

                    'no valid sting
                Else
                    Return Nothing
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Convert hex byte values to an uint32
    ''' </summary>
    ''' <param name="ai8Bytes">array with bytes</param>
    ''' <param name="i32StartIndex">startindex offset</param>
    ''' <returns>hex value</returns>
    ''' <remarks>0xff, 0xff, 0xff => 0x00ffffff</remarks>
    Shared Function ui32BytesToUInt(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As UInt32
        ' Little-endian: the byte at the start index becomes the lowest two hex digits.
        Dim strByte As String = strBytesToString(ai8Bytes, False, True, i32StartIndex, 4)
        Return cParseFunctions.ui32Get("0x" & strByte)
    End Function
    ''' <summary>
    ''' Convert hex byte values to an uint32
    ''' </summary>
    ''' <param name="ai8Bytes">array with bytes</param>
    ''' <param name="i32StartIndex">startindex offset</param>
    ''' <returns>hex value</returns>
    ''' <remarks>0xff, 0xff, 0xff => 0x00ffffff</remarks>
    Shared Function ui32BytesToUInt_BE(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As UInt32
        ' Array order: {&H12, &H34, &H56, &H78} is passed on as "0x12345678".
        Dim strByte As String = strBytesToString(ai8Bytes, False, False, i32StartIndex, 4)
        Return cParseFunctions.ui32Get("0x" & strByte)
    End Function


    ''' <summary>
    ''' convert byte array to Int32
    ''' </summary>
    ''' <param name="ai8Bytes">array with bytes, only int32 is read</param>
    ''' <param name="i32StartIndex">start bytes index</param>
    ''' <returns>Int32 value</returns>
    Shared Function i32BytesToInt(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As Int32
        Dim strByte As String = strBytesToString(ai8Bytes, False, True, i32StartIndex, 4)
        Return cParseFunctions.i32Get("0x" & strByte)
    End Function



    ''' <summary>
    ''' Creates a byte array from hex or decimal sting (4 bytes)
    ''' </summary>
    ''' <param name="strInt">text to convert, it must contains 1 to 8 hex or decimal characters</param>
    ''' <returns>array with 4 bytes, if the text can't be converted return null</returns>
    ''' <remarks>0x01ffff=>0x00 0x00 0x01 0xFF, 45345 => 0x00 0x00 0xB1 0x21, etc.</remarks>
    Shared Function aui8IntStringToByteArray(ByVal strInt As String) As Byte()
        ' Little-endian as in the two-byte version: "45345" is "0000B121" and gives {&H21, &HB1,
        ' &H00, &H00}.
        Dim aui8Result(3) As Byte

        'hex string with leading 0x
        If strInt.Length >= 2 AndAlso strInt.Substring(0, 2) = "0x" Then
            Dim strHex As String = strInt.Substring(2, strInt.Length - 2)

            If strHex.Length > 8 Then Return Nothing

            For i32 As Integer = strHex.Length To 7
                strHex = "0" & strHex
            Next

            aui8Result(3) = Byte.Parse(strHex.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(2) = Byte.Parse(strHex.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(1) = Byte.Parse(strHex.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(0) = Byte.Parse(strHex.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Return aui8Result

            'try to convert i32 (decimal string like -30)
        Else
            Dim i32 As Integer
            Dim strDec As String

            ' "-1" yields FFFFFFFF. Values above Integer.MaxValue fall through to the UInt32
            ' branch.
            If Integer.TryParse(strInt, i32) Then
                strDec = i32.ToString("X8")

                aui8Result(3) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(2) = Byte.Parse(strDec.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(1) = Byte.Parse(strDec.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(0) = Byte.Parse(strDec.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier)
                Return aui8Result

                'try to convert ui32 (decimal string like 230)
            Else
                Dim ui32 As UInt32

                If UInt32.TryParse(strInt, ui32) Then
                    strDec = ui32.ToString("X8")

                    aui8Result(3) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(2) = Byte.Parse(strDec.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(1) = Byte.Parse(strDec.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(0) = Byte.Parse(strDec.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    Return aui8Result

                Else
                    Return Nothing
                End If
            End If
        End If


    End Function


    ''' <summary>
    ''' Convert hex byte values to an uint64
    ''' </summary>
    ''' <param name="ai8Bytes">array with bytes</param>
    ''' <param name="i32StartIndex">startindex offset</param>
    ''' <returns>hex value</returns>
    ''' <remarks>0xff, 0xff, 0xff => 0x00ffffff</remarks>
    Shared Function ui64BytesToU64(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As UInt64
        Dim strByte As String = strBytesToString(ai8Bytes, False, True, i32StartIndex, 8)
        Return cParseFunctions.ui64Get("0x" & strByte)
    End Function

    ''' <summary>
    ''' convert byte array to Int64
    ''' </summary>
    ''' <param name="ai8Bytes">array with bytes, only int64 is read</param>
    ''' <param name="i32StartIndex">start bytes index</param>
    ''' <returns>Int64 value</returns>
    Shared Function i64BytesTo64(ByVal ai8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As Int64
        Dim strByte As String = strBytesToString(ai8Bytes, False, True, i32StartIndex, 8)
        Return cParseFunctions.i64Get("0x" & strByte)
    End Function

    ''' <summary>
    ''' Creates a byte array from hex or decimal sting (8 bytes)
    ''' </summary>
    ''' <param name="strLong">text to convert, it must contain 1 to 16 hex or decimal characters</param>
    ''' <returns>array with 8 bytes</returns>
    ''' <remarks>0x0ffffff=>0x00 0x00 0x00 0x00  0x00 0xFF 0xFF, 45345 => 0x00 0x00 0xB1 0x21, etc.</remarks>
    Shared Function aui8LongStringToByteArray(ByVal strLong As String) As Byte()
        ' Same layout on 8 bytes: index 7 gets the first two of 16 hex digits, index 0 the last
        ' two.
        Dim aui8Result(7) As Byte

        'hex string with leading 0x
        If strLong.Length >= 2 AndAlso strLong.Substring(0, 2) = "0x" Then
            Dim strHex As String = strLong.Substring(2, strLong.Length - 2)

            If strHex.Length > 16 Then Return Nothing

            For i32 As Integer = strHex.Length To 15
                strHex = "0" & strHex
            Next

            aui8Result(7) = Byte.Parse(strHex.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(6) = Byte.Parse(strHex.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(5) = Byte.Parse(strHex.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(4) = Byte.Parse(strHex.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(3) = Byte.Parse(strHex.Substring(8, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(2) = Byte.Parse(strHex.Substring(10, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(1) = Byte.Parse(strHex.Substring(12, 2), Globalization.NumberStyles.AllowHexSpecifier)
            aui8Result(0) = Byte.Parse(strHex.Substring(14, 2), Globalization.NumberStyles.AllowHexSpecifier)
            Return aui8Result
        Else
            Dim i64 As Long
            Dim strDec As String

            If Long.TryParse(strLong, i64) Then
                strDec = i64.ToString("X16")

                aui8Result(7) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(6) = Byte.Parse(strDec.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(5) = Byte.Parse(strDec.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(4) = Byte.Parse(strDec.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(3) = Byte.Parse(strDec.Substring(8, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(2) = Byte.Parse(strDec.Substring(10, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(1) = Byte.Parse(strDec.Substring(12, 2), Globalization.NumberStyles.AllowHexSpecifier)
                aui8Result(0) = Byte.Parse(strDec.Substring(14, 2), Globalization.NumberStyles.AllowHexSpecifier)
                Return aui8Result

                'try to convert ui64 (decimal string like 230)
            Else
                Dim ui64 As UInt64

                If UInt64.TryParse(strLong, ui64) Then
                    strDec = ui64.ToString("X16")

                    aui8Result(7) = Byte.Parse(strDec.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(6) = Byte.Parse(strDec.Substring(2, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(5) = Byte.Parse(strDec.Substring(4, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(4) = Byte.Parse(strDec.Substring(6, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(3) = Byte.Parse(strDec.Substring(8, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(2) = Byte.Parse(strDec.Substring(10, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(1) = Byte.Parse(strDec.Substring(12, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    aui8Result(0) = Byte.Parse(strDec.Substring(14, 2), Globalization.NumberStyles.AllowHexSpecifier)
                    Return aui8Result

                    'no valid sting
                Else
                    Return Nothing
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Convert a byte array to ascii string
    ''' </summary>
    ''' <param name="aui8Bytes">bytes to convert</param>
    ''' <returns>ascii string</returns>
    ''' <remarks>Only visible ascii chars incl. space and all was until (and including) the first 0x00 will convert</remarks>
    Shared Function strBytesToAscii(ByVal aui8Bytes() As Byte, Optional ByVal i32StartIndex As Byte = 0, Optional ByVal i32Count As Byte = 0) As String
        ' Empty input returns "" before the count is computed.
        If aui8Bytes.Count < 1 Then Return ""

        ' A count of 0 means all bytes from the start index, which may be more than a Byte holds.
        Dim i32Length As Integer = i32Count
        If i32Count = 0 Then i32Length = aui8Bytes.Count - i32StartIndex

        ' The buffer always spans everything from the start index, even when a smaller count is
        ' given. The uncopied tail stays 0, so the zero search below also ends the text after the
        ' requested count.
        Dim aui8Temp(aui8Bytes.Count - i32StartIndex - 1) As Byte
        Array.Copy(aui8Bytes, i32StartIndex, aui8Temp, 0, i32Length)

        ' The text ends before the first 0x00, which is dropped. A 0x00 at the first position
        ' gives an empty string.
        Dim i32Index As Integer = Array.IndexOf(Of Byte)(aui8Temp, 0)
        If i32Index <> -1 Then
            ReDim Preserve aui8Temp(0 To i32Index - 1)
        End If

        ' Encoding.Default is the system ANSI code page, so bytes above 0x7F decode according to
        ' machine settings.
        Return System.Text.Encoding.Default.GetString(aui8Temp)

    End Function

    ''' <summary>
    ''' convert ascii text to byte array
    ''' </summary>
    ''' <param name="str">ascii string</param>
    ''' <param name="bUseVisibleString">true = first byte is the length of the hole string</param>
    ''' <returns>bytes</returns>
    Shared Function aui8AsciiToBytes(ByVal str As String, Optional ByVal bUseVisibleString As Boolean = False) As Byte()
        Dim bytes() As Byte = System.Text.Encoding.Default.GetBytes(str)

        If bUseVisibleString Then
            Dim ret(str.Length) As Byte
            ' The length byte is capped at 255, but all characters are still copied: "AB" gives
            ' {2, &H41, &H42}. The copy assumes one byte per character.
            ret(0) = CByte(Math.Min(str.Length, 255))
            For i32x = 0 To str.Length - 1
                ret(i32x + 1) = bytes(i32x)
            Next
            Return ret
        Else
            Return bytes
        End If

    End Function

	''' <summary>
	''' convert a string (0x12345678) to a byte array
	''' </summary>
	''' <remarks>string must start with '0x', convert will continue until the string end</remarks>
	Shared Function aui8StringToBytes(ByVal str As String) As Byte()
		' Text shorter than two characters reaches Substring before the length checks, and
		' Substring throws.
		If str.Substring(0, 2) <> "0x" Then Return Nothing
		If str.Length Mod 2 <> 0 Then Return Nothing
		If str.Length < 4 Then Return Nothing

		Dim aui8 As Byte()
		' Unlike the other string converters, bytes keep the order written: "0x1234" gives {&H12,
		' &H34}. The length is even here, so (Length - 2) / 2 is exact, and "0x12345678" gives 4
		' bytes.
		ReDim aui8((str.Length - 2) / 2 - 1)
		For i32x = 0 To aui8.Length - 1
			aui8(i32x) = Byte.Parse(str.Substring(2 + (i32x * 2), 2), Globalization.NumberStyles.AllowHexSpecifier)
		Next

		Return aui8
	End Function

    ''' <summary>
    ''' Convert a byte array to a string
    ''' </summary>
    ''' <param name="aui8Bytes">bytes for conversion</param>
    ''' <param name="bAdd0x">true: add 0x at start of the string</param>
    ''' <param name="b1Invers">True = read bytes from i32Length to index, false = read bytes from index to i32Length</param>
    ''' <param name="i32StartIndex">optional, first byte to convert</param>
    ''' <param name="i32Length">optional, amount of bytes to convert</param>
    ''' <returns>string with hex values</returns>
    Shared Function strBytesToString(ByVal aui8Bytes() As Byte, Optional ByVal bAdd0x As Boolean = True, Optional ByVal b1Invers As Boolean = True, _
                                        Optional ByVal i32StartIndex As Integer = 0, Optional ByVal i32Length As Integer = -1) As String
        Dim strHex As String = ""

        If i32Length = -1 Then
            i32Length = aui8Bytes.Length - i32StartIndex
        End If

        ' A length past the array end is clipped, so a short array yields fewer hex digits than
        ' requested. A start index past the end yields no digits.
        If i32Length > aui8Bytes.Length - i32StartIndex Then
            i32Length = aui8Bytes.Length - i32StartIndex
        End If

        If bAdd0x Then
            strHex &= "0x"
        End If

        ' Inverse order reads the last byte first, so a little-endian {&H34, &H12} gives "1234".
        If b1Invers Then
            For i As Integer = i32StartIndex + i32Length - 1 To i32StartIndex Step -1
                strHex &= aui8Bytes(i).ToString("X2")
            Next
        Else
            For i As Integer = i32StartIndex To i32StartIndex + i32Length - 1
                strHex &= aui8Bytes(i).ToString("X2")
            Next
        End If

        Return strHex
    End Function


    ''' <summary>
    ''' Convert uint64 to byte array
    ''' </summary>
    ''' <param name="ui64">value to dissolve</param>
    ''' <returns>8 bytes uint64 value</returns>
    Shared Function aui8ui64Toaui8(ByVal ui64 As UInt64) As Byte()
        Dim aui8(7) As Byte
        ' Index 0 holds the least significant byte: &H0102030405060708 gives {&H08, &H07, … ,
        ' &H01}.
        aui8(0) = CByte((ui64 >> 0) And &HFFUL)
        aui8(1) = CByte((ui64 >> 8) And &HFFUL)
        aui8(2) = CByte((ui64 >> 16) And &HFFUL)
        aui8(3) = CByte((ui64 >> 24) And &HFFUL)
        aui8(4) = CByte((ui64 >> 32) And &HFFUL)
        aui8(5) = CByte((ui64 >> 40) And &HFFUL)
        aui8(6) = CByte((ui64 >> 48) And &HFFUL)
        aui8(7) = CByte((ui64 >> 56) And &HFFUL)
        Return aui8
    End Function


    Shared Function i8BytesToSByte(ByVal ai8Bytes() As Byte) As SByte
        ' All bytes are converted, last first, so only a one-byte array fits an SByte. The two hex
        ' digits parse as two's complement, e.g. {&HE2} gives -30.
        Dim strByte As String = strBytesToString(ai8Bytes, False)
        Return SByte.Parse(strByte, Globalization.NumberStyles.AllowHexSpecifier)
    End Function


    Shared Function ui8BytesToByte(ByVal ai8Bytes() As Byte) As Byte
        ' Only the first element is read. An empty array throws.
        Return ai8Bytes(0)
    End Function

    Shared Function f32BytesToFloat(ByVal ai8Bytes() As Byte) As Single
        Try
            ' BitConverter reads in the machine's byte order. An array shorter than 4 bytes
            ' throws, which is caught and returns 0, the same as a real 0.0.
            Return BitConverter.ToSingle(ai8Bytes, 0)
        Catch
            Return 0
        End Try
    End Function

    Shared Function f64BytesToDouble(ByVal ai8Bytes() As Byte) As Double
        Try
            Return BitConverter.ToDouble(ai8Bytes, 0)
        Catch
            Return 0
        End Try
    End Function


    Shared Function aui8Int8ToByteArray(ByVal value As SByte) As Byte()
        ' "X2" on a negative SByte gives its two's-complement digits, so -1 becomes "FF" and the
        ' hex branch returns {&HFF}.
        Return aui8ByteStringToByteArray("0x" & value.ToString("X2"))
    End Function
    Shared Function aui8UInt8ToByteArray(ByVal value As Byte) As Byte()
        Return aui8ByteStringToByteArray("0x" & value.ToString("X2"))
    End Function

    Shared Function aui8Int16ToByteArray(ByVal value As Int16) As Byte()
        ' Negative values go out as two's complement, little-endian: -2 gives {&HFE, &HFF}.
        Return aui8ShortStringToByteArray("0x" & value.ToString("X4"))
    End Function
    Shared Function aui8UInt16ToByteArray(ByVal value As UInt16) As Byte()
        Return aui8ShortStringToByteArray("0x" & value.ToString("X4"))
    End Function

    Shared Function aui8Int32ToByteArray(ByVal value As Int32) As Byte()
        Return aui8IntStringToByteArray("0x" & value.ToString("X8"))
    End Function
    Shared Function aui8UInt32ToByteArray(ByVal value As UInt32) As Byte()
        Return aui8IntStringToByteArray("0x" & value.ToString("X8"))
    End Function

    Shared Function aui8Int64ToByteArray(ByVal value As Int64) As Byte()
        Return aui8LongStringToByteArray("0x" & value.ToString("X16"))
    End Function
    Shared Function aui8UInt64ToByteArray(ByVal value As UInt64) As Byte()
        Return aui8LongStringToByteArray("0x" & value.ToString("X16"))
    End Function

    Shared Function aui8FloatToByteArray(ByVal value As Single) As Byte()
        ' Unlike the integer helpers, which are fixed little-endian, GetBytes follows the
        ' machine's byte order.
        Return BitConverter.GetBytes(value)
    End Function

    Shared Function aui8DoubleToByteArray(ByVal value As Double) As Byte()
        Return BitConverter.GetBytes(value)
    End Function


#Region "Converting"

    ' Returns value of "x" as "System.Single" 
    ' (IEEE 754 single-precision floating point) 
    ' Dumps bitwise rep. of "x" before reconstitute as float 

    Shared Function f32BitsToFloat(ByVal x As UInt32) As Single
        ' The bytes are built little-endian and read back by BitConverter, so on a little-endian
        ' machine the bits carry over unchanged: &H3F800000 gives 1.0.
        Dim aui8 As Byte() = aui8UInt32ToByteArray(x)
        Return BitConverter.ToSingle(aui8, 0)
    End Function


    Shared Function f64BitsToDouble(ByVal x As UInt64) As Double
        ' On a little-endian machine &H3FF0000000000000 gives 1.0.
        Dim aui8 As Byte() = aui8UInt64ToByteArray(x)
        Return BitConverter.ToDouble(aui8, 0)
    End Function


    Shared Function i64DoubleToBits(ByVal x As Double) As Int64
        Return BitConverter.DoubleToInt64Bits(x)
    End Function


    ' Returns value of "x" (a 32-bit floating point) 
    ' as "bit pattern" in "System.Int32" 

    Shared Function i32FloatToBits(ByVal x As Single) As Int32
        ' The float bytes are read last-first into hex, so on a little-endian machine 1.0 is
        ' passed on as "0x3F800000".
        Dim aui8 As Byte() = BitConverter.GetBytes(x)
        Return i32BytesToInt(aui8, 0)
    End Function

    Shared Function F_UI2SI(ByVal ui32 As UInt32) As Int32
        ' Reinterprets the bits through hex: &HFFFFFFFF gives -1 and &H80000000 gives
        ' Int32.MinValue. Eight hex digits always fit, so no input throws.
        Return Int32.Parse(ui32.ToString("X8"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    Shared Function F_UI2SI(ByVal ui16 As UInt16) As Int16
        Return Int16.Parse(ui16.ToString("X4"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    Shared Function F_UI2SI(ByVal ui8 As Byte) As SByte
        Return SByte.Parse(ui8.ToString("X2"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    Shared Function F_SI2UI(ByVal i32 As Int32) As UInt32
        ' The reverse reinterpretation: -1 gives &HFFFFFFFF.
        Return UInt32.Parse(i32.ToString("X8"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    Shared Function F_SI2UI(ByVal i16 As Int16) As UInt16
        Return UInt16.Parse(i16.ToString("X4"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    Shared Function F_SI2UI(ByVal i8 As SByte) As Byte
        Return Byte.Parse(i8.ToString("X2"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    ''' <summary>
    ''' The first argument is the least significant byte: (&amp;H78, &amp;H56, &amp;H34, &amp;H12)
    ''' gives &amp;H12345678. Each byte fills its own 8 bits, so the additions never carry.
    ''' </summary>
    Shared Function ui32BytesToUInt(ByVal i8Byte4 As Byte, ByVal i8Byte3 As Byte, ByVal i8Byte2 As Byte, ByVal i8Byte1 As Byte) As UInt32
        Dim u As UInt32 = 0
        ' Widen before shifting: Visual Basic masks a Byte shift count to 0–7, so a Byte shifted
        ' by 24 would not move at all.
        u = Convert.ToUInt32(i8Byte1) << 24
        u = u + (Convert.ToUInt32(i8Byte2) << 16)
        u = u + (Convert.ToUInt32(i8Byte3) << 8)
        u = u + Convert.ToUInt32(i8Byte4)
        Return u
    End Function

    Shared Function i32BytesToInt(ByVal i8Byte4 As Byte, ByVal i8Byte3 As Byte, ByVal i8Byte2 As Byte, ByVal i8Byte1 As Byte) As Int32
        Return Int32.Parse(ui32BytesToUInt(i8Byte4, i8Byte3, i8Byte2, i8Byte1).ToString("X8"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function

    Shared Function i16BytesToShort(ByVal i8LowByte As Byte, ByVal i8HighByte As Byte) As Int16
        ' The first argument is the low byte: (&HFE, &HFF) gives -2.
        Return Int16.Parse(ui16BytesToUShort(i8LowByte, i8HighByte).ToString("X4"), Globalization.NumberStyles.AllowHexSpecifier)
    End Function


    Shared Function ui16BytesToUShort(ByVal i8LowByte As Byte, ByVal i8HighByte As Byte) As UInt16
        Dim u As UInt16 = 0
        ' Widening to UInt16 keeps the high byte after the 8-bit shift, and adding the low byte
        ' cannot carry.
        u = Convert.ToUInt16(i8HighByte) << 8
        u = u + Convert.ToUInt16(i8LowByte)
        Return u
    End Function

#End Region

    Shared Function FstrStringLimit(ByVal str As String, ByVal i32Limit As Integer) As String
        ' Strings at or under the limit come back unchanged.
        If str.Length > i32Limit Then str = str.Substring(0, i32Limit)
        Return str
    End Function


End Class
End Namespace
