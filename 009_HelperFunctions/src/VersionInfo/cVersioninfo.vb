' Converts a fixed 64-byte version record to and from an object. Parse copies 64 bytes from the
' given offset and reads each field at a fixed position. ToByteArray writes the same positions
' back into a fresh zero-filled array. The nested cVersion and cCustomer types each own a
' four-byte slice of the record, and both can also be parsed from or formatted to text. Layout: 0
' version, 4 customer, 8 customer version, 12 part number (20 bytes), 32 software type, 36 five
' type-specific words, 56 build number, 58 revision, 60 program CRC.
Imports HelperFunctions.Conversion
Imports System
Namespace VersionInfo
Public Class cVersioninfo

    ''' <summary>Major, Minor, Build</summary>
    Public tVersion As New cVersion

    ''' <summary>Customer, Application</summary>
    Public tCustomer As New cCustomer

    ''' <summary>Customer Version</summary>
    Public tCustomerVersion As New cVersion

    ''' <summary>auch Produktcode</summary>
    Public strPartNo As String = ""

    ''' <summary>Individuell für Software-Typ-Spezifisch</summary>
    Public aui32SwTypeSpecific(4) As UInt32

    ''' <summary>Firmens-Buildnummer</summary>
    Public ui16BuildNr As UInt16

    ''' <summary>Firmens-Revision</summary>
    Public ui16Revision As UInt16

    ''' <summary>Programm CRC</summary>
    Public ui32ProgramCrc As UInt32 = 0

    ''' <summary>Software-Typ für CAN</summary>
    Public eSWType As Prog_ESwType_t = Prog_ESwType_t.None


    ''' <summary>
    ''' The input must hold at least 64 bytes from i32Offset, otherwise Array.Copy throws. Copying
    ''' into a local 64-byte buffer lets every field below use offsets relative to the record start.
    ''' </summary>
    Public Shared Function Parse(ByVal aui8Bytes() As Byte, Optional ByVal i32Offset As Integer = 0) As cVersioninfo
        Dim ret As New cVersioninfo

        Dim aui8Temp(63) As Byte
        Array.Copy(aui8Bytes, i32Offset, aui8Temp, 0, aui8Temp.Length)

        ' BCD-Build, Minor, Major
        ret.tVersion = cVersioninfo.cVersion.Parse(aui8Temp, 0)

        ' Customer, Application
        ret.tCustomer = cVersioninfo.cCustomer.Parse(aui8Temp, 4)

        ' Customer Version
        ret.tCustomerVersion = cVersioninfo.cVersion.Parse(aui8Temp, 8)

        ' Teilenummer
        ret.strPartNo = cConvert.strBytesToAscii(aui8Temp, 12, 20)


        ' Software Typ
        ret.eSWType = CType(cConvert.i32BytesToInt(aui8Temp, 32), Prog_ESwType_t)

        ' Software Typ Spezifisch
        ReDim ret.aui32SwTypeSpecific(4)
        ' Five 32-bit words fill offsets 36 to 55. Word ii starts at 36 + ii*4, so word 4 starts
        ' at 52 and ends at 55, just before the build number.
        For ii = 0 To 4
            ret.aui32SwTypeSpecific(ii) = cConvert.ui32BytesToUInt(aui8Temp, 36 + ii * 4)
        Next


        ' Programm ID
        ret.ui16BuildNr = cConvert.ui16BytesToUShort(aui8Temp, 56)

        ' Programm Version
        ret.ui16Revision = cConvert.ui16BytesToUShort(aui8Temp, 58)

        ' CRC über das ganze Programm
        ret.ui32ProgramCrc = cConvert.ui32BytesToUInt(aui8Temp, 60)

        Return ret
    End Function


    ''' <summary>liefert immer 64 Byte</summary>
    Public Function ToByteArray() As Byte()
        ' A new array is zero-filled, so anything not written below stays 0. The 16-bit version
        ' and customer values are written low byte first: build 0x1234 puts 0x34 at offset 0 and
        ' 0x12 at offset 1.
        Dim aui8Array(63) As Byte
        Dim aui8Temp() As Byte

        aui8Array(0) = CByte(tVersion.ui16Build And &HFF)
        aui8Array(1) = CByte(tVersion.ui16Build >> 8)
        aui8Array(2) = tVersion.ui8Minor
        aui8Array(3) = tVersion.ui8Major

        aui8Array(4) = CByte(tCustomer.ui16Customer And &HFF)
        aui8Array(5) = CByte(tCustomer.ui16Customer >> 8)
        aui8Array(6) = CByte(tCustomer.ui16Application And &HFF)
        aui8Array(7) = CByte(tCustomer.ui16Application >> 8)

        aui8Array(8) = CByte(tCustomerVersion.ui16Build And &HFF)
        aui8Array(9) = CByte(tCustomerVersion.ui16Build >> 8)
        aui8Array(10) = tCustomerVersion.ui8Minor
        aui8Array(11) = tCustomerVersion.ui8Major

        ' The part number is clipped to 20 characters and shorter ones are zero-padded to fill
        ' offsets 12 to 31. For example, a 7-character part number occupies 12 to 18 and leaves 19
        ' to 31 zero.
        Dim i32PartNoLength As Integer
        If strPartNo.Length > 20 Then
            i32PartNoLength = 20
        Else
            i32PartNoLength = strPartNo.Length
        End If

        For i = 0 To i32PartNoLength - 1
            aui8Array(12 + i) = CByte(Asc(strPartNo(i)))
        Next

        For i = i32PartNoLength To 19
            aui8Array(12 + i) = 0
        Next

        ' Software Typ
        aui8Temp = cConvert.aui8Int32ToByteArray(CInt(eSWType))
        ' Each conversion returns bytes of which the first four are copied into place, so the byte
        ' order of offsets 32 to 63 is whatever cConvert produces.
        Array.Copy(aui8Temp, 0, aui8Array, 32, 4)

        For i = 0 To 4
            aui8Temp = cConvert.aui8UInt32ToByteArray(aui32SwTypeSpecific(i))
            Array.Copy(aui8Temp, 0, aui8Array, 36 + 4 * i, 4)
        Next

        Array.Copy(cConvert.aui8UInt16ToByteArray(ui16BuildNr), 0, aui8Array, 56, 2)
        Array.Copy(cConvert.aui8UInt16ToByteArray(ui16Revision), 0, aui8Array, 58, 2)

        ' CRC
        aui8Temp = cConvert.aui8UInt32ToByteArray(ui32ProgramCrc)
        Array.Copy(aui8Temp, 0, aui8Array, 60, 4)

        Return aui8Array
    End Function


    ''' <summary>
    ''' Four-byte version laid out as build (2 bytes), minor, major.
    ''' </summary>
    Public Class cVersion
        ' Product versioning information

        ''' <summary>Product Major </summary>
        Public ui8Major As Byte

        ''' <summary>Product Minor</summary>
        Public ui8Minor As Byte
        ''' <summary>Combined Product Build value</summary>
        Public ui16Build As UShort

        ''' <summary>
        ''' Pads minor to two digits and build to four. For example, major 2, minor 5, build 17
        ''' gives 2.05.0017.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ui8Major.ToString & "." _
                   & ui8Minor.ToString("D2") & "." _
                   & ui16Build.ToString("D4")
        End Function

        ''' <summary>Parst Build (2 Byte), Minor, Major aus dem Byte-Array</summary>
        Public Shared Function Parse(ByVal aui8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As cVersion
            Dim ret As New cVersion

            ' Product Build
            ret.ui16Build = cConvert.ui16BytesToUShort(aui8Bytes, i32StartIndex)

            ' Product Major, Minor
            ret.ui8Minor = aui8Bytes(i32StartIndex + 2)
            ret.ui8Major = aui8Bytes(i32StartIndex + 3)

            Return ret
        End Function

        ''' <summary>Parst Galvavan Alternative</summary>
        Public Shared Function ParseCM(ByVal aui8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As cVersion
            Dim ret As New cVersion

            ' Product Build
            ret.ui16Build = aui8Bytes(i32StartIndex + 2)

            ' Product Major, Minor
            ret.ui8Minor = aui8Bytes(i32StartIndex + 1)
            ret.ui8Major = aui8Bytes(i32StartIndex)

            Return ret
        End Function

        ''' <summary>Parst Major.Minor(2).Build(4)</summary>
        ''' <param name="str">Version im Format Major.Minor(2).Build(4)</param>
        Public Shared Function Parse(ByVal str As String) As cVersion
            Dim ret As New cVersion

            Dim astrSplit() As String

            astrSplit = str.Split(CChar("."))

            ' Text with one to three dot-separated parts fills major, minor and build in that
            ' order and leaves the rest zero. For example, 3.1 gives major 3, minor 1, build 0.
            ' Four or more parts leave all three fields zero.
            If (astrSplit.Length > 0) And (astrSplit.Length <= 3) Then
                ret.ui8Major = cParseFunctions.ui8Get(astrSplit(0))
                If astrSplit.Length > 1 Then ret.ui8Minor = cParseFunctions.ui8Get(astrSplit(1))
                If astrSplit.Length > 2 Then ret.ui16Build = cParseFunctions.ui16Get(astrSplit(2))
            End If

            Return ret
        End Function

        ''' <summary>liefert den 32 Bit Versionswert</summary>
        Public ReadOnly Property ui32Version() As UInt32
            Get
                ' Packs major into bits 24 to 31, minor into 16 to 23 and build into 0 to 15, so
                ' packed values order like the versions. For example, 2.05.0017 gives 33554432 +
                ' 327680 + 17 = 33882129.
                Return (CUInt(ui8Major) << 24) + (CUInt(ui8Minor) << 16) + ui16Build
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Customer and application numbers stored as two consecutive 16-bit values at the record's
    ''' offsets 4 and 6.
    ''' </summary>
    Public Class cCustomer

        ''' <summary>Kundennummer</summary>
        Public ui16Customer As UShort

        ''' <summary>Applikationsnummer</summary>
        Public ui16Application As UShort

        ''' <summary>
        ''' Text form is Customer-Application without padding, for example 12-3.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ui16Customer.ToString & "-" & ui16Application.ToString
        End Function

        Public Shared Function Parse(ByVal aui8Bytes() As Byte, Optional ByVal i32StartIndex As Integer = 0) As cCustomer
            Dim ret As New cCustomer

            ret.ui16Customer = cConvert.ui16BytesToUShort(aui8Bytes, i32StartIndex)
            ret.ui16Application = cConvert.ui16BytesToUShort(aui8Bytes, i32StartIndex + 2)

            Return ret
        End Function

        Public Shared Function Parse(ByVal str As String) As cCustomer
            Dim ret As New cCustomer

            Dim astrSplit() As String

            astrSplit = str.Split(CChar("-"))

            ' One or two dash-separated parts are accepted and a missing application stays 0.
            ' Three or more parts leave both numbers zero.
            If (astrSplit.Length > 0) And (astrSplit.Length <= 2) Then
                ret.ui16Customer = cParseFunctions.ui16Get(astrSplit(0))
                If astrSplit.Length > 1 Then ret.ui16Application = cParseFunctions.ui16Get(astrSplit(1))
            End If

            Return ret
        End Function

    End Class


    ''' <summary>
    ''' Software type stored at offset 32. Parse casts the raw 32-bit value without checking, so
    ''' values not listed here still arrive as unnamed enum values.
    ''' </summary>
    Public Enum Prog_ESwType_t
        ''' <summary>Boot Sw Agilo</summary>
        Prog_ESwType_CBO_Agile_Boot = &HDEAD33B0

        ''' <summary>Boot Sw Vertikal</summary>
        Prog_ESwType_CBO_Vert_Boot = &HDEAD36B0

        ''' <summary>Move Basic ZT</summary>
        Prog_ESwType_CBO_Move_Boot = &HDEAD38B0

        ''' <summary>default</summary>
        None = 0

        ''' <summary>
        ''' The two bootloader type bits, bit 18 and bit 28 as the names say: set in the boot codes
        ''' above, clear in the application they start. DratarelUpdate masks both before comparing
        ''' a bootloader's type with a file's.
        ''' </summary>
        eUA_CBO_Bootloader18 = &H40000
        eUA_CBO_Bootloader28 = &H10000000
    End Enum

End Class
End Namespace
