''' <summary>
''' Tests of the helper library: an Intel HEX reader and writer, byte and text converters, string
''' parsers, the 64-byte version record, network adapter and IP lookups, date and Unix-time helpers,
''' INI access and IP settings read from a seeded registry. File-based tests write their input with
''' strTempFile and delete it in Finally, so a failing assertion leaves no file behind. The HEX
''' tests share astrHex: the first uses only its first four records plus an end record, the second
''' uses all of them. Network and registry results are checked against what NetworkInterface itself
''' reports at the same moment.
''' </summary>
Public Class HelperFunctionsTests

    ' Segment 0x0800: a 32-byte record at 0x10F0 spills from page 0x08001000 into 0x08001100, a
    ' type-05 record is ignored, one byte lands at 0x1300. Segment 0x8001 becomes 0xA001.
    Private Shared ReadOnly astrHex() As String = {
        ":020000040800F2",
        ":2010F000000102030405060708090A0B0C0D0E0F101112131415161718191A1B1C1D1E1FF0",
        ":0400000508001000DF",
        ":011300005A92",
        ":02000004800179",
        ":02001000AA55EF",
        ":00000001FF"}

    ''' <summary>
    ''' GetTempFileName already creates an empty file; WriteAllLines then replaces its contents, and
    ''' the caller must delete it.
    ''' </summary>
    Private Shared Function strTempFile(ByVal astrLines() As String) As String
        Dim strFile As String = Path.GetTempFileName()
        File.WriteAllLines(strFile, astrLines)
        Return strFile
    End Function

    <Fact>
    Public Sub HexFileReadIntoPagesAndFlatImage()
        ' Taking the first four records leaves segment 0x8001 out, so exactly three 0x100-byte
        ' pages are expected.
        Dim strFile As String = strTempFile(astrHex.Take(4).Concat({":00000001FF"}).ToArray())
        Try
            Dim tHex As New cHex(strFile)
            ' 0x0800 shifted up 16 bits plus 0x10F0 gives 0x080010F0, offset 0xF0 of page
            ' 0x08001000; the 32 bytes run to 0x08001110, so bytes 0 to 15 fill offsets 0xF0 to
            ' 0xFF and bytes 16 to 31 open the next page.
            Assert.Equal(New UInteger() {&H8001000UI, &H8001100UI, &H8001300UI}, tHex.GetBlocks.Select(Function(t) t.ui32Address).ToArray())
            ' Offset 0xEF lies inside a page but was never written, so it holds the page fill of
            ' 0xFF.
            Assert.Equal(CByte(&HFF), tHex.GetBlock(&H8001000UI).aui8Data(&HEF))
            Assert.Equal(CByte(15), tHex.GetBlock(&H8001000UI).aui8Data(&HFF))
            Assert.Equal(CByte(16), tHex.GetBlock(&H8001100UI).aui8Data(0))

            ' The flat image starts at 0x08001000 and is 0x400 long: four 0x100 pages, up to the
            ' end of the page that holds the byte at 0x1300.
            Dim aui8Raw As Byte() = tHex(&H8001000UI, &H1000UI)
            Assert.Equal(&H400, aui8Raw.Length)
            Assert.Equal(Enumerable.Range(0, 32).Select(Function(i) CByte(i)).ToArray(), aui8Raw.Skip(&HF0).Take(32).ToArray())
            ' Gaps differ by kind: 0x110 lies inside a loaded page and reads 0xFF, while 0x200 is
            ' a page no record touched and reads 0.
            Assert.Equal(CByte(&HFF), aui8Raw(&H110))
            Assert.Equal(CByte(0), aui8Raw(&H200))
            Assert.Equal(CByte(&H5A), aui8Raw(&H300))
        Finally
            File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub HexWriteAndExportToBinary()
        Dim strFile As String = strTempFile(astrHex)
        Dim strOut As String = Path.GetTempFileName()
        Try
            Dim tHex As New cHex(strFile)
            Assert.Equal(CByte(&H55), tHex.GetBlock(&HA0010000UI).aui8Data(&H11))

            ' Writing and reading back must keep the page addresses and the data unchanged.
            tHex.WriteHexFile(strOut)
            Dim tBack As New cHex(strOut)
            Assert.Equal(tHex.GetBlocks.Select(Function(t) t.ToString), tBack.GetBlocks.Select(Function(t) t.ToString))
            Assert.Equal(tHex.GetBlocks.SelectMany(Function(t) t.aui8Data), tBack.GetBlocks.SelectMany(Function(t) t.aui8Data))

            ' The export gives two 256-byte pages, each cut into 128-byte records of a 4-byte
            ' little-endian address plus the data: 4 × (4 + 128) = 528 bytes. The addresses
            ' therefore sit at offsets 0, 132, 264 and 396.
            Assert.True(tHex.ExportToBinary(strOut, &H8001000UI, &H8001100UI))
            Dim aui8Bin As Byte() = File.ReadAllBytes(strOut)
            Assert.Equal(2 * 264, aui8Bin.Length)
            Assert.Equal(&H8001000UI, BitConverter.ToUInt32(aui8Bin, 0))
            Assert.Equal(tHex.GetBlocks(0).aui8Data.Take(128), aui8Bin.Skip(4).Take(128))
            Assert.Equal(&H8001080UI, BitConverter.ToUInt32(aui8Bin, 132))
            Assert.Equal(&H8001100UI, BitConverter.ToUInt32(aui8Bin, 264))
        Finally
            File.Delete(strFile)
            File.Delete(strOut)
        End Try
    End Sub

    ' Bad checksum, unknown record type, odd digit count, missing ':' and a blank line.
    <Theory>
    <InlineData(":0100000001FF")>
    <InlineData(":0100000601F8")>
    <InlineData(":0100000001F")>
    <InlineData("0100000001FE")>
    <InlineData("")>
    Public Sub BadHexFileGivesNoPages(ByVal strLine As String)
        ' One bad line between a valid segment record and the end record is enough for GetBlocks
        ' to give Nothing rather than a partial list.
        Dim strFile As String = strTempFile({":020000040800F2", strLine, ":00000001FF"})
        Try
            Assert.Null(New cHex(strFile).GetBlocks)
        Finally
            File.Delete(strFile)
        End Try
    End Sub

    ' The signed/unsigned, hex/decimal branches of the text converters and bParse* run through
    ' ODLibrary's tests (tests/CsTests/ODLibraryTests.cs); these are the rest.
    <Fact>
    Public Sub ConvertTextAndBytes()
        Assert.Equal(New Byte() {&HE6}, cConvert.aui8ByteStringToByteArray("230"))
        ' 256 does not fit in a byte, so the result is Nothing, not a truncated value.
        Assert.Null(cConvert.aui8ByteStringToByteArray("256"))
        ' An upper-case "0X" prefix is refused.
        Assert.Null(cConvert.aui8LongStringToByteArray("0X1"))

        Dim aui8 As Byte() = {0, &H78, &H56, &H34, &H12}
        ' Offset 1 skips the leading zero, and the four bytes are read most significant first.
        Assert.Equal(&H78563412UI, cConvert.ui32BytesToUInt_BE(aui8, 1))
        Assert.Equal(-2S, cConvert.i16BytesToShort(New Byte() {&HFE, &HFF}))
        Assert.Equal("0x12345678", cConvert.strBytesToString(aui8, True, True, 1, 4))
        Assert.Equal(New Byte() {&H12, &H34}, cConvert.aui8StringToBytes("0x1234"))
        Assert.Equal(-1, cConvert.F_UI2SI(&HFFFFFFFFUI))
        Assert.Equal(1.0F, cConvert.f32BitsToFloat(&H3F800000UI))
        ' Conversion stops at the first zero byte, so the 0x43 after it is dropped.
        Assert.Equal("AB", cConvert.strBytesToAscii(New Byte() {&H41, &H42, 0, &H43}))
        ' A 300-byte input converts in full, so the result is not cut at a shorter length.
        Assert.Equal(New String("A"c, 300), cConvert.strBytesToAscii(Enumerable.Repeat(CByte(&H41), 300).ToArray()))
    End Sub

    <Fact>
    Public Sub ParseHexDecimalAndFailures()
        Assert.Equal(CByte(255), cParseFunctions.ui8Get("0xFF"))
        ' An out-of-range value gives 0 instead of throwing.
        Assert.Equal(CByte(0), cParseFunctions.ui8Get("256"))
        ' A hex value is taken as a bit pattern, so 0x80 becomes -128.
        Assert.Equal(CSByte(-128), cParseFunctions.i8Get("0x80"))
        ' Blanks around the number and a thousands separator are accepted.
        Assert.Equal(1000UI, cParseFunctions.ui32Get(" 1,000 "))
        Assert.Equal(16D, cParseFunctions.dGet("0x10"))
        Assert.Equal(1.5D, cParseFunctions.dGet("1.5"))
        ' dGet takes hex but not exponent notation, which gives 0; f32Get below behaves the other
        ' way round.
        Assert.Equal(0D, cParseFunctions.dGet("1e3"))
        Assert.Equal(1000.0F, cParseFunctions.f32Get("1e3"))
        Assert.Equal(0.0F, cParseFunctions.f32Get("0x10"))
        Assert.True(cParseFunctions.bGet("true"))
    End Sub

    ' Values at and above 0x80000000, a part number longer than its 20-byte field, a record at
    ' offset 192 of a page as the flasher reads it.
    <Fact>
    Public Sub VersionRecordRoundTrip()
        Dim tVI As New cVersioninfo With {
            .tVersion = cVersioninfo.cVersion.Parse("2.05.0013"),
            .tCustomer = cVersioninfo.cCustomer.Parse("12-345"),
            .tCustomerVersion = cVersioninfo.cVersion.Parse("1.00.0258"),
            .strPartNo = "ABCDEFGHIJKLMNOPQRSTUV",
            .eSWType = cVersioninfo.Prog_ESwType_t.Prog_ESwType_CBO_Move_Boot,
            .aui32SwTypeSpecific = {1UI, 2UI, 3UI, 4UI, &HFFFFFFFEUI},
            .ui16BuildNr = 513US, .ui16Revision = &HBEEFUS, .ui32ProgramCrc = &H89ABCDEFUI}
        Dim aui8 As Byte() = tVI.ToByteArray()
        ' The record is 64 bytes, and its last 8 bytes are little-endian: build 513 = 0x0201 gives
        ' 1, 2; then revision 0xBEEF; then the CRC.
        Assert.Equal(64, aui8.Length)
        Assert.Equal(New Byte() {1, 2, &HEF, &HBE, &HEF, &HCD, &HAB, &H89}, aui8.Skip(56).ToArray())

        Dim aui8Page(255) As Byte
        ' Offset 192 of a 256-byte page puts the record in the page's last 64 bytes.
        Array.Copy(aui8, 0, aui8Page, 192, 64)
        Dim tBack As cVersioninfo = cVersioninfo.Parse(aui8Page, 192)
        Assert.Equal("2.05.0013", tBack.tVersion.ToString)
        ' "2.05.0013" packs as major byte 0x02, minor byte 0x05 and a 16-bit build 0x000D, giving
        ' 0x0205000D.
        Assert.Equal(&H205000DUI, tBack.tVersion.ui32Version)
        Assert.Equal("12-345", tBack.tCustomer.ToString)
        Assert.Equal("1.00.0258", tBack.tCustomerVersion.ToString)
        ' The 22-character part number comes back cut to its 20-byte field.
        Assert.Equal("ABCDEFGHIJKLMNOPQRST", tBack.strPartNo)
        Assert.Equal(tVI.eSWType, tBack.eSWType)
        Assert.Equal(tVI.aui32SwTypeSpecific, tBack.aui32SwTypeSpecific)
        Assert.Equal(513US, tBack.ui16BuildNr)
        Assert.Equal(&HBEEFUS, tBack.ui16Revision)
        Assert.Equal(&H89ABCDEFUI, tBack.ui32ProgramCrc)
        Assert.Equal(aui8, tBack.ToByteArray())
    End Sub

    ' Name, kind, state and first IPv4 address of each adapter, as NetworkInterface reports them.
    Private Shared Function astrAdapters() As String()
        ' Each adapter is joined into one "|"-separated string so that whole snapshots can be
        ' compared; an adapter with no IPv4 address gets an empty last field, because
        ' FirstOrDefault gives Nothing.
        Return NetworkInterface.GetAllNetworkInterfaces().Select(Function(t) t.Name & "|" & t.NetworkInterfaceType.ToString & "|" & t.OperationalStatus.ToString & "|" &
            t.GetIPProperties.UnicastAddresses.Where(Function(a) a.Address.AddressFamily = AddressFamily.InterNetwork).Select(Function(a) a.Address.ToString).FirstOrDefault()).ToArray()
    End Function

    ' Other tests may add adapters meanwhile, so the library's answers count once the system held
    ' still around them. The address comes only from an adapter that is Up.
    <Fact>
    Public Sub AdapterListAndIPLookupFollowTheSystem()
        Dim astrBefore, astrLAN, astrIP As String()
        ' The library calls are repeated until the snapshots taken before and after them agree.
        Do
            astrBefore = astrAdapters()
            astrLAN = cWindows.astrGetLANAdapter()
            astrIP = astrBefore.Select(Function(s) cWindows.strGetIPAddressFromLANAdapter(cWindows.tGetLANAdapterByName(s.Split("|"c)(0)))).ToArray()
        Loop Until astrBefore.SequenceEqual(astrAdapters())
        Dim aastrParts = astrBefore.Select(Function(s) s.Split("|"c))
        ' The LAN list is every adapter except Loopback and Tunnel ones, in the order
        ' NetworkInterface gives them.
        Assert.Equal(aastrParts.Where(Function(p) p(1) <> "Loopback" AndAlso p(1) <> "Tunnel").Select(Function(p) p(0)), astrLAN)
        ' An adapter that is not Up must give "", even if it has an address.
        Assert.Equal(aastrParts.Select(Function(p) If(p(2) = "Up", p(3), "")), astrIP)
        Assert.Null(cWindows.tGetLANAdapterByName("no-such-adapter"))
        ' A host name is resolved to an address, while an IP text comes back unchanged.
        Assert.True(IPAddress.IsLoopback(IPAddress.Parse(cWindows.strHostname2IP("localhost"))))
        Assert.Equal("127.0.0.2", cWindows.strHostname2IP("127.0.0.2"))
        Assert.Equal("", cWindows.strIPValid("300.1.2.3"))
    End Sub

    <Fact>
    Public Sub DateUnixTimeAndGMTZone()
        Dim tDate As New DateTime(2024, 3, 5, 7, 8, 9)
        Assert.Equal("20240305", cWindows.strGetDateString(tDate))
        Assert.Equal("20240305070809", cWindows.strGetDateTimeString(tDate))
        ' The expected value matches the date's fields with no local-time offset applied.
        Assert.Equal(1709622489, cWindows.i32GetUnixTime(tDate))
        Assert.Equal(tDate, cWindows.i32GetDateFromUnixTime(1709622489))
        ' A date before the epoch gives 0, not a negative count.
        Assert.Equal(0, cWindows.i32GetUnixTime(New DateTime(1969, 12, 31)))
        ' 1709622489 came back as whole seconds above, while 1500L comes back as one and a half
        ' seconds past the epoch.
        Assert.Equal(New DateTime(1970, 1, 1, 0, 0, 1, 500), cWindows.i32GetDateFromUnixTime(1500L))
        Assert.Equal(8, cWindows.i32GetGMTZone(-4, -30))
        Assert.Equal(23, cWindows.i32GetGMTZone(5, 45))
        ' An offset with no zone of its own maps to the customer zone constant.
        Assert.Equal(cWindows.cI32CustomerGMTZone, cWindows.i32GetGMTZone(1, 15))
    End Sub

    <Fact>
    Public Sub IniReadAndWriteThroughTheStandIn()
        Dim strFile As String = strTempFile({"[General]", "Name=Drive", "Gain=1.25", "On=true"})
        Try
            Assert.Equal(1.25D, cWindows.ReadIniValueFloat("General", "Gain", strFile))
            Assert.True(cWindows.ReadIniValueBoolean("General", "On", strFile))
            ' Writing returns 1 when the stored value changed, and -1 when it already held that
            ' value and nothing was written.
            Assert.Equal(1, cWindows.WriteIniValueIntIfDiffers("Limits", "Speed", 1500, strFile))
            Assert.Equal(1500, cWindows.ReadIniValueInt("Limits", "Speed", strFile))
            Assert.Equal(-1, cWindows.WriteIniValueIntIfDiffers("Limits", "Speed", 1500, strFile))
            Assert.Equal(-1, cWindows.WriteIniValueIfDiffers("General", "Name", "Drive", strFile))
            Assert.Equal(1, cWindows.WriteIniValueIfDiffers("General", "Name", "Axis", strFile))
            ' The key exists, so the default "x" is not used.
            Assert.Equal("Axis", cWindows.ReadIniValue("General", "Name", strFile, "x"))
        Finally
            File.Delete(strFile)
        End Try
    End Sub

    ' Mono keeps HKLM in files; a store of its own keeps the seeded key away from the machine's
    ' registry and from other runs, and the variable naming it is put back after. Wrongly typed
    ' and missing values give "".
    <Fact>
    Public Sub ConfiguredIPSettingsFromSeededRegistry()
        Dim strStore As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim strOldStore As String = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", strStore)
        ' The first adapter's Id names its key under the Tcpip interfaces path, where the seeded
        ' values are read.
        Dim tNIC As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()(0)
        Dim strKey As String = "SYSTEM\CurrentControlSet\Services\Tcpip\Parameters\Interfaces\" & tNIC.Id
        Try
            Using tKey As RegistryKey = Registry.LocalMachine.CreateSubKey(strKey)
                tKey.SetValue("EnableDHCP", 1, RegistryValueKind.DWord)
                tKey.SetValue("IPAddress", {"192.0.2.5", "192.0.2.6"}, RegistryValueKind.MultiString)
                tKey.SetValue("SubNetMask", "255.255.255.0", RegistryValueKind.String)
                tKey.SetValue("NameServer", "192.0.2.2,192.0.2.3", RegistryValueKind.String)
            End Using
            ' EnableDHCP = 1 gives "DHCP". Only the first of the two addresses appears, and the
            ' name server string is passed on whole.
            Assert.Equal("DHCP;192.0.2.5;;;" & tNIC.Name & ";192.0.2.2,192.0.2.3", cWindows.strGetConfiguredIPSettings(tNIC))
        Finally
            ' With False, DeleteSubKeyTree does not throw when the key was never created.
            Registry.LocalMachine.DeleteSubKeyTree(strKey, False)
            If Directory.Exists(strStore) Then Directory.Delete(strStore, True)
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", strOldStore)
        End Try
    End Sub

End Class
