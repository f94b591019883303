' Loads an Intel HEX file into 256-byte pages aligned on 0x100, each first filled with a chosen
' blank byte. It then writes the pages back out as HEX, as a C array dump, as a flat image or as
' address-prefixed binary. Reading checks each record's checksum and tracks the upper address from
' extended linear address records. The sorted page list sits in ltBlocks: the constructor fills
' it, and the writers, exporters and lookups all read it, so a file must be read successfully
' first. FlstrHexFileLine, FvSetChecksum and strArrayToString turn pages back into record text.
Imports System.IO

Namespace Hex

Public Class cHex

    ''' <summary>
    ''' Skips the leading ":" and reads two hex characters per byte, so ":00000001FF" gives 00 00 00
    ''' 01 FF. Non-hex characters or an odd digit count end in the caught exception and Nothing.
    ''' </summary>
    Private Function Faui8GetBytesFromString(ByVal strLine As String) As Byte()
        Dim aui8Bytes As Byte()
        If strLine.Length < 2 Then Return Nothing

        ReDim aui8Bytes((strLine.Length - 1) / 2 - 1)

        Try
            Dim i32Byte As Integer = 0
            For i32St As Integer = 1 To (strLine.Length - 1) Step 2
                aui8Bytes(i32Byte) = Byte.Parse(strLine.Substring(i32St, 2), Globalization.NumberStyles.AllowHexSpecifier)
                i32Byte += 1
            Next
            Return aui8Bytes
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' A record is valid when the sum of all its bytes, checksum included, is a multiple of 256.
    ''' For 00 00 00 01 FF the sum is 0x100, so it passes.
    ''' </summary>
    Private Function FbCheckChecksum(ByVal aui8Bytes As Byte()) As Boolean
        Dim ui32Check As UInt32 = 0
        For i32Byte As Integer = 0 To aui8Bytes.Length - 1
            ui32Check += aui8Bytes(i32Byte)
        Next

        Return If((ui32Check Mod 256) = 0, True, False)

    End Function
    ''' <summary>
    ''' Stores in the last element the two's complement of the sum of the earlier bytes. A sum of 1
    ''' gives 0xFF; a sum of 0 gives 0 through the outer Mod.
    ''' </summary>
    Private Sub FvSetChecksum(ByVal aui8Bytes As Byte())
        Dim ui32Check As UInt32 = 0
        For i32Byte As Integer = 0 To aui8Bytes.Length - 2
            ui32Check += aui8Bytes(i32Byte)
        Next

        aui8Bytes(aui8Bytes.Length - 1) = Convert.ToByte((&H100 - (ui32Check Mod &H100)) Mod &H100)

    End Sub
    Private Function strArrayToString(ByVal aui8Data As Byte()) As String
        Dim str As String = ""
        For i32Byte As Integer = 0 To aui8Data.Length - 1
            str &= aui8Data(i32Byte).ToString("X2")
        Next
        Return str
    End Function
    ''' <summary>
    ''' Builds record text, without the ":", for one page. eHeader yields one extended linear
    ''' address record holding the upper 16 address bits; eProgram yields eight 32-byte data
    ''' records; any other type yields an empty list.
    ''' </summary>
    Private Function FlstrHexFileLine(ByVal eOrder As EBlockType, ByVal ui32Address As UInt32, ByVal aui8DataBytes As Byte()) As List(Of String)
        Dim lstrLines As New List(Of String)
        Dim aui8Bytes As Byte()

        Select Case eOrder
            Case EBlockType.eHeader
                ' For address 0x08001000 these seven bytes become 020000040800F2.
                ReDim aui8Bytes(6)
                aui8Bytes(0) = 2
                aui8Bytes(1) = &H0
                aui8Bytes(2) = &H0 ' Address
                aui8Bytes(3) = ERecordLineType.eExtendedLinearAddressRecord   ' Record Type
                aui8Bytes(4) = Convert.ToByte((ui32Address >> 24) And 255)
                aui8Bytes(5) = Convert.ToByte((ui32Address >> 16) And 255)
                FvSetChecksum(aui8Bytes)
                lstrLines.Add(strArrayToString(aui8Bytes))

            Case EBlockType.eProgram
                ' Each data record carries only the low 16 address bits, so the upper bits depend
                ' on the preceding header record. The data array must hold 256 bytes, or
                ' Array.Copy throws.
                For i32Line As Integer = 0 To 8 - 1
                    ' 32 bytes
                    ReDim aui8Bytes(36)
                    aui8Bytes(0) = &H20
                    aui8Bytes(1) = Convert.ToByte((ui32Address >> 8) And 255)
                    aui8Bytes(2) = Convert.ToByte((ui32Address >> 0) And 255)
                    aui8Bytes(3) = ERecordLineType.eDataRecord
                    Array.Copy(aui8DataBytes, 32 * i32Line, aui8Bytes, 4, 32)
                    FvSetChecksum(aui8Bytes)
                    lstrLines.Add(strArrayToString(aui8Bytes))
                    ui32Address += 32
                Next

        End Select

        Return lstrLines

    End Function

    ''' <summary>
    ''' Returns Nothing, dropping everything parsed so far, for a line without ":", a bad conversion
    ''' or checksum, or an unknown record type. Reading stops at the first end-of-file record.
    ''' </summary>
    Private Function ReadHexFileBlocks(ByVal strHexFile As String, ByVal ui8Null As Byte) As List(Of cHexBlock)
        Dim ltBlocks As New List(Of cHexBlock)
        Dim aui8Bytes As Byte()
        Dim ui32CurrentBase As UInt32 = 0
        Dim ui32MaxAddress As UInt32 = 0

        Using tSR As New IO.StreamReader(strHexFile, System.Text.Encoding.GetEncoding("Windows-1252"))

            ltBlocks.Clear()

            Do Until tSR.EndOfStream
                Dim strLine As String = tSR.ReadLine()

                If Not strLine.StartsWith(":") Then
                    ltBlocks.Clear()
                    Return Nothing
                End If

                aui8Bytes = Faui8GetBytesFromString(strLine)

                If aui8Bytes Is Nothing OrElse FbCheckChecksum(aui8Bytes) = False Then
                    ltBlocks.Clear()
                    Return Nothing
                End If

                Select Case aui8Bytes(3)
                    Case ERecordLineType.eDataRecord
                        ' The end offset wraps modulo 0x10000 within the current 64 KB segment.
                        Dim ui16BaseAddress As UInt16 = (Convert.ToUInt16(aui8Bytes(1)) << 8) + aui8Bytes(2)
                        Dim ui16EndAddress As UInt16 = Convert.ToUInt16((Convert.ToUInt32(ui16BaseAddress) + aui8Bytes(0)) Mod &H10000)

                        Dim ui16ByteSize1 As UInt16
                        Dim ui16ByteSize2 As UInt16 = 0

                        Dim tBlock1 As cHexBlock
                        Dim tBlock2 As cHexBlock

                        Dim ui16BaseAddressMask As UInt16 = Convert.ToUInt16(ui16BaseAddress And &HFF00)
                        Dim ui16EndAddressMask As UInt16 = Convert.ToUInt16(ui16EndAddress And &HFF00)

                        ' A missing page is created filled with ui8Null, so bytes no record writes
                        ' keep the blank value.
                        tBlock1 = ltBlocks.Find(Function(tOrder) (tOrder.ui32Address = (ui32CurrentBase + ui16BaseAddressMask)) And (tOrder.eBlocktype = EBlockType.eProgram))

                        If tBlock1 Is Nothing Then
                            tBlock1 = New cHexBlock With {.ui32Address = ui32CurrentBase + ui16BaseAddressMask,
                                                          .aui8Data = Enumerable.Repeat(ui8Null, 256).ToArray,
                                                          .eBlocktype = EBlockType.eProgram}
                            ltBlocks.Add(tBlock1)
                        End If

                        If tBlock1.ui32Address > ui32MaxAddress Then ui32MaxAddress = tBlock1.ui32Address

                        ' These are the bytes left in the first page. For example, offset 0x10F0
                        ' with 0x20 bytes gives 0x1100 - 0x10F0 = 16. Those 16 go to page 0x1000
                        ' at offsets 0xF0..0xFF, and the rest go to page 0x1100 at offsets 0..15.
                        Dim ui16MaxDataBytes As UInt16 = Convert.ToUInt16((ui16BaseAddressMask + 256) - ui16BaseAddress)
                        ui16ByteSize1 = aui8Bytes(0)

                        If ui16ByteSize1 > ui16MaxDataBytes Then
                            ui16ByteSize2 = ui16ByteSize1 - ui16MaxDataBytes
                            ui16ByteSize1 = ui16MaxDataBytes

                            tBlock2 = ltBlocks.Find(Function(tOrder) (tOrder.ui32Address = (ui32CurrentBase + ui16EndAddressMask)) And (tOrder.eBlocktype = EBlockType.eProgram))
                            If tBlock2 Is Nothing Then
                                tBlock2 = New cHexBlock With {.ui32Address = ui32CurrentBase + ui16EndAddressMask,
                                                              .aui8Data = Enumerable.Repeat(ui8Null, 256).ToArray,
                                                              .eBlocktype = EBlockType.eProgram}
                                ltBlocks.Add(tBlock2)
                            End If

                            For i32Count As Integer = 0 To ui16ByteSize2 - 1
                                ' Record data starts at index 4, after count, address and type.
                                tBlock2.aui8Data(i32Count) = aui8Bytes(ui16ByteSize1 + i32Count + 4)
                            Next
                        End If

                        For i32Count As Integer = 0 To ui16ByteSize1 - 1
                            tBlock1.aui8Data((ui16BaseAddress - ui16BaseAddressMask) + i32Count) = aui8Bytes(i32Count + 4)
                        Next

                    Case ERecordLineType.eEndOfFileRecord
                        Exit Do

                    Case ERecordLineType.eExtendedSegementAddressRecord, ERecordLineType.eStartSegmentAddressRecord
                        ' ignore

                    Case ERecordLineType.eExtendedLinearAddressRecord
                        ' A set high bit in the upper address byte also sets bit 0x20, so 0x80 is
                        ' stored as 0xA0.
                        If (aui8Bytes(4) And &H80) = 128 Then aui8Bytes(4) = aui8Bytes(4) Or &H20
                        Dim ui16BaseAddress As UInt16 = (Convert.ToUInt16(aui8Bytes(4)) << 8) + aui8Bytes(5)
                        ' Later data records are placed relative to this base; bytes 08 00 give
                        ' 0x08000000.
                        ui32CurrentBase = Convert.ToUInt32(ui16BaseAddress) << 16

                    Case ERecordLineType.eStartLinearAddressRecord
                        ' ignore

                    Case Else
                        ltBlocks.Clear()
                        Return Nothing

                End Select
            Loop
        End Using

        ' Resort Blocks
        ltBlocks.Sort(AddressOf cHexBlock.CompareAddress)

        ' Pages come back in ascending address order, which GetBlocks callers and ExportToBinary
        ' see.
        Return ltBlocks

    End Function

    ''' <summary>
    ''' Writes an extended linear address record whenever a page's upper 16 bits differ from the
    ''' previous page's. The UInt32.MaxValue start forces one before the first page unless that
    ''' page's upper bits are 0xFFFF.
    ''' </summary>
    Public Sub WriteHexFile(ByVal strHexFile As String)
        ' Resort Blocks
        ltBlocks.Sort(AddressOf cHexBlock.CompareAddress)

        Dim ui32Base As UInt32 = UInt32.MaxValue
        Dim lstrLines As List(Of String)

        Using tSW As New IO.StreamWriter(strHexFile, False, System.Text.Encoding.GetEncoding("Windows-1252"))
            For Each tBlock As cHexBlock In ltBlocks

                If (tBlock.ui32Address And &HFFFF0000) <> (ui32Base And &HFFFF0000) Then
                    lstrLines = FlstrHexFileLine(EBlockType.eHeader, tBlock.ui32Address, Nothing)
                    tSW.WriteLine(":" & lstrLines(0))
                End If

                lstrLines = FlstrHexFileLine(tBlock.eBlocktype, tBlock.ui32Address, tBlock.aui8Data)
                For Each strLine As String In lstrLines
                    tSW.WriteLine(":" & strLine)
                Next

                ui32Base = tBlock.ui32Address

            Next
            tSW.WriteLine(":00000001FF")
        End Using

    End Sub

    ''' <summary>
    ''' ltBlocks becomes Nothing if the file is rejected; ui8Null defaults to 0xFF.
    ''' </summary>
    Public Sub ReadHexFile(ByVal strHexFile As String, Optional ByVal ui8Null As Byte = 255)
        ' Read Hex File
        ltBlocks = ReadHexFileBlocks(strHexFile, ui8Null)
    End Sub

    ''' <summary>
    ''' Writes sixteen "0xNN, " entries per line. With a variable name, the lines are indented and
    ''' wrapped in a declaration sized ui32MaxSize, though entries only run to the end of the
    ''' highest page.
    ''' </summary>
    Public Sub WriteHexDumb(ByVal strFilename As String, ByVal ui32FileStartAddress As UInt32, ByVal ui32MaxSize As UInt32, Optional ByVal strVariableName As String = "")
        Using tSW As New IO.StreamWriter(strFilename)

            Dim aui8Dataview As Byte() = Me.GetRawData(ui32FileStartAddress, ui32MaxSize)
            Dim strStartoffset As String = ""

            If strVariableName <> "" Then
                strStartoffset = "  "
                tSW.WriteLine("static const uint8_t " & strVariableName & "[" & ui32MaxSize.ToString & "] = ")
                tSW.WriteLine("{")
            End If
            For ui32Addr16 As UInt32 = 0 To aui8Dataview.Length - 1 Step 16

                Dim strPrint As String
                strPrint = strStartoffset

                Dim ui32CntDataBytes As UInt32 = Math.Min(aui8Dataview.Length - ui32Addr16, 16)
                For ui32DataByte As UInt32 = 0 To ui32CntDataBytes - 1
                    strPrint &= "0x" & aui8Dataview(ui32Addr16 + ui32DataByte).ToString("X2") & ", "
                Next

                tSW.WriteLine(strPrint)

            Next
            If strVariableName <> "" Then
                tSW.WriteLine("};")
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Copies each program page to offset address minus start, then cuts the array at the highest
    ''' page end; gaps stay 0, not ui8Null. Every page must lie within start..start+ui32MaxSize-1.
    ''' Example: pages at 0x08000000 and 0x08000200 with that start give 0x300 bytes.
    ''' </summary>
    Default Public ReadOnly Property GetRawData(ByVal ui32FileStartAddress As UInt32, ByVal ui32MaxSize As UInt32) As Byte()
        Get
            Dim ui32MaxAddress As UInt32 = 0  ' up to ui32MaxAddress-1

            Dim aui8Data As Byte()
            ReDim aui8Data(ui32MaxSize - 1)

            For Each tBlock As cHexBlock In ltBlocks.FindAll(Function(torder2 As cHex.cHexBlock) torder2.eBlocktype = EBlockType.eProgram)
                Array.Copy(tBlock.aui8Data, 0, aui8Data, tBlock.ui32Address - ui32FileStartAddress, 256)
                If (tBlock.ui32Address + 256) > ui32MaxAddress Then ui32MaxAddress = tBlock.ui32Address + 256
            Next

            Dim ui32DumpArraySize As UInt32 = ui32MaxAddress - ui32FileStartAddress
            ReDim Preserve aui8Data(ui32DumpArraySize - 1)

            Return aui8Data

        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, so caller changes show in later writes.
    ''' </summary>
    Public ReadOnly Property GetBlocks() As List(Of cHexBlock)
        Get
            Return ltBlocks
        End Get
    End Property
    ''' <summary>
    ''' Matches only exact page starts, so 0x08000010 returns Nothing.
    ''' </summary>
    Public ReadOnly Property GetBlock(ByVal ui32Address As UInt32) As cHexBlock
        Get
            Return ltBlocks.Find(Function(block As cHexBlock) block.ui32Address = ui32Address)
        End Get
    End Property

    ''' <summary>
    ''' Writes each page whose start lies in the inclusive range as two pairs of a little-endian
    ''' UInt32 address and 128 data bytes, 264 bytes per page. A non-program page returns False
    ''' after earlier pages were written.
    ''' </summary>
    Public Function ExportToBinary(ByVal strFilename As String, ByVal ui32AddressMin As UInt32, ByVal ui32AddressMax As UInt32) As Boolean
        Dim bRet As Boolean = True
        Dim ltPages As List(Of cHexBlock) = ltBlocks.FindAll(Function(tBlock As cHexBlock) (tBlock.ui32Address >= ui32AddressMin) And (tBlock.ui32Address <= ui32AddressMax))

        Try
            Dim FS As New FileStream(strFilename, FileMode.Create)
            Using BS As New BinaryWriter(FS)

                Dim i32Page As Int32 = 1
                Dim strError As String = ""
                Dim ui32Address As UInt32

                For Each tBlock As cHexBlock In ltPages
                    Select Case tBlock.eBlocktype
                        Case EBlockType.eProgram

                            ' first half
                            ui32Address = tBlock.ui32Address
                            BS.Write(ui32Address)
                            BS.Write(tBlock.aui8Data, 0, 128)

                            ' second half
                            ui32Address += 128
                            BS.Write(ui32Address)
                            BS.Write(tBlock.aui8Data, 128, 128)

                        Case Else
                            strError = "Invalid Format!"

                    End Select

                    If strError <> "" Then Exit For

                    i32Page += 1

                Next

                If strError <> "" Then
                    bRet = False
                End If

            End Using

            FS.Close()

        Catch ex As Exception
            Return False
        End Try

        Return bRet
    End Function

    Private ltBlocks As List(Of cHexBlock)

    ''' <summary>
    ''' Reads at once; a rejected file leaves ltBlocks Nothing.
    ''' </summary>
    Public Sub New(ByVal strHexFile As String, Optional ByVal ui8Null As Byte = 255)
        ' Read Hex File
        Me.ReadHexFile(strHexFile, ui8Null)
    End Sub

    ''' <summary>
    ''' eHeader is only a request kind for FlstrHexFileLine; pages produced by reading are eProgram.
    ''' </summary>
    Public Enum EBlockType
        eNone = 0
        eHeader = 1
        eProgram = 2
    End Enum

    ''' <summary>
    ''' Values are the Intel HEX record type codes read from byte 3.
    ''' </summary>
    Public Enum ERecordLineType
        eDataRecord = 0
        eEndOfFileRecord = 1
        eExtendedSegementAddressRecord = 2
        eStartSegmentAddressRecord = 3
        eExtendedLinearAddressRecord = 4
        eStartLinearAddressRecord = 5
    End Enum

    Public Class cHexBlock
        Public eBlocktype As EBlockType
        Public ui32Address As UInt32
        Public aui8Data As Byte()

        Public Sub New()
            eBlocktype = EBlockType.eNone
            ui32Address = 0
        End Sub
        ''' <summary>
        ''' A size of zero or less leaves aui8Data Nothing.
        ''' </summary>
        Public Sub New(ByVal _eBlocktype As EBlockType, ByVal _ui32Address As UInt32, ByVal i32DataSize As Int32)
            eBlocktype = _eBlocktype
            ui32Address = _ui32Address
            If (i32DataSize > 0) Then ReDim aui8Data(i32DataSize - 1)
        End Sub

        ''' <summary>
        ''' Orders by ascending address, with Nothing entries sorted last.
        ''' </summary>
        Public Shared Function CompareAddress(ByVal tOrder1 As cHexBlock, ByVal tOrder2 As cHexBlock) As Integer
            Try
                If (tOrder1 Is Nothing) And (tOrder2 Is Nothing) Then Return 0
                If (tOrder1 Is Nothing) Then Return 1
                If (tOrder2 Is Nothing) Then Return -1

                If (tOrder1.ui32Address > tOrder2.ui32Address) Then Return 1
                If (tOrder1.ui32Address < tOrder2.ui32Address) Then Return -1
                Return 0
            Catch ex As Exception
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Gives "Data: 0x08000100" for a program page.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As String = ""

            If Me.eBlocktype = EBlockType.eProgram Then str = "Data"

            Return str & ": 0x" & ui32Address.ToString("X8")
        End Function
    End Class

End Class

End Namespace
