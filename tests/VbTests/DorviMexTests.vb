''' <summary>
''' Runs the RS485 device stand-in (stubs/rs485device) on its own pty, linked as COM5 in a
''' folder of its own that also takes its file store, and opens connections to it as
''' DratarelUpdate's frmMain does.
''' </summary>
Public Class cDeviceStandIn
    Implements IDisposable

    Public ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "dorvimex-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly tProcess As Process
    Private ReadOnly ltConnections As New List(Of cConnectionDratarel)

    Public Sub New(strOptions As String)
        Directory.CreateDirectory(strFolder)
        Dim strRoot As String = AppDomain.CurrentDomain.BaseDirectory
        ' The search walks up from the test binaries, one folder at a time, until the script
        ' appears. TrimEnd removes the trailing "/" so that GetDirectoryName drops a whole folder,
        ' not just the separator.
        While Not File.Exists(Path.Combine(strRoot, "stubs/rs485device/rs485device.py"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd("/"c))
        End While
        Dim tInfo As New ProcessStartInfo("python3", String.Format("""{0}"" --link ""{1}/COM5"" --store ""{1}"" --time-limit 120 {2}",
                                          Path.Combine(strRoot, "stubs/rs485device/rs485device.py"), strFolder, strOptions))
        tInfo.UseShellExecute = False
        tInfo.RedirectStandardOutput = True
        tProcess = Process.Start(tInfo)
        ' The stand-in prints its link once it serves it.
        tProcess.StandardOutput.ReadLine()
    End Sub

    ''' <summary>
    ''' Client connections send commands. LocalServer connections receive the frames the device
    ''' sends by itself through DataIncoming.
    ''' </summary>
    Public Function tConnect(Optional eType As EProtokollConnectionType = EProtokollConnectionType.Client) As cConnectionDratarel
        Dim tConnection As New cConnectionDratarel(EPortType.RS485, EProtokollType.UABus, eType)
        Dim tPort As cPort_RS485 = CType(tConnection.tPort, cPort_RS485)
        ' The port reads strCOMPort and i32Baudrate only inside b1Connect, so both must be set
        ' before it is called.
        tPort.strCOMPort = strFolder & "/COM5"
        tPort.i32Baudrate = 921600
        ' b1Connect returns False when the open fails, so a missing link fails the test at this
        ' line.
        Assert.True(tConnection.tPort.b1Connect())
        ltConnections.Add(tConnection)
        Return tConnection
    End Function

    ''' <summary>
    ''' Ports close first: vDisconnect stops each reader thread (waiting up to 1000 ms) before the
    ''' pty goes away. A port a test already closed does nothing here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each tConnection In ltConnections
            tConnection.tPort.vDisconnect()
        Next
        If Not tProcess.HasExited Then tProcess.Kill()
        tProcess.WaitForExit()
        Directory.Delete(strFolder, True)
    End Sub
End Class

Public Class DorviMexTests

    Private Const ADMIN As String = "Admin"

    <Fact>
    Public Sub LoginWhoAmIAndLogout()
        Using tDevice As New cDeviceStandIn("")
            Dim tClient = tDevice.tConnect()
            ' Only the login sets up the session; WhoAmI then answers with the user name as ASCII
            ' bytes.
            Assert.True(tClient.tLogin(&HFF, ADMIN, "admin", 0).b1Success)
            Dim tMessage = tClient.tWhoAmI(&HFF, 0)
            Assert.True(tMessage.b1Success)
            Assert.Equal(ADMIN, Text.Encoding.ASCII.GetString(tMessage.aui8Values))
            Assert.True(tClient.tLogout(&HFF, 0).b1Success)
            ' After logout the same request is refused with LoginFirst, so WhoAmI depends on the
            ' login state.
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_LoginFirst, tClient.tWhoAmI(&HFF, 0).tError)
        End Using
    End Sub

    <Fact>
    Public Sub PingGivesSerialAndPartNumber()
        Using tDevice As New cDeviceStandIn("--serial SN4711 --part PN-0815")
            Dim tMessage = tDevice.tConnect().tPing(&HFF, 0, 1000, 1, 1000)
            Assert.True(tMessage.b1Success)
            ' For a ping, AdditionalInfo holds a cPingInfo; the cast throws if it holds anything
            ' else.
            Dim tPing As cProtokollUABus.cPingInfo = CType(tMessage.AdditionalInfo, cProtokollUABus.cPingInfo)
            Assert.Equal("SN4711", tPing.strSerialNumber)
            Assert.Equal("PN-0815", tPing.strPartNumber)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheVersionRecordOfADeviceType()
        Using tDevice As New cDeviceStandIn("--version 1=2.05.13:0:BDM-77")
            Dim tMessage = tDevice.tConnect().tGetVersionInfo(&HFF, 0, 1)
            Assert.True(tMessage.b1Success)
            Dim tVersion = cVersioninfo.Parse(tMessage.aui8Values, 0)
            ' The build part is printed with four digits, so 13 shows as "0013".
            Assert.Equal("2.05.0013", tVersion.tVersion.ToString())
            Assert.Equal("BDM-77", tVersion.strPartNo)
        End Using
    End Sub

    <Fact>
    Public Sub WritesAndReadsObjects()
        Using tDevice As New cDeviceStandIn("--od 0x2000.1=0A00 --od 0x2100.1=0100 --od 0x2100.2=0200")
            Dim tClient = tDevice.tConnect()
            Assert.True(tClient.tLogin(&HFF, ADMIN, "admin", 0).b1Success)
            Assert.True(tClient.tWriteSingleObject(&HFF, &H2000, 1, {&H34, &H12}, 0).b1Success)
            ' A read gives back exactly the bytes written before it.
            Assert.Equal({&H34, &H12}, tClient.tReadSingleObject(&HFF, &H2000, 1, 0).aui8Values)
            ' A RAM write of all subindexes is answered with &H3A0.
            Assert.True(tClient.tWriteSingleObjectAllSubIndex(&HFF, &H2100, {1, 0, 2, 0}, 0).b1Success)
            Assert.True(tClient.tWriteSingleObjectAllSubIndex(&HFF, &H2100, {5, 0, 6, 0}, 0, True).b1Success)
            ' Subindex 2 reads 6, 0, the second pair of the last write: the values list holds each
            ' subindex's bytes in order.
            Assert.Equal({6, 0}, tClient.tReadSingleObject(&HFF, &H2100, 2, 0).aui8Values)
            ' Too many values for one frame throw, and the next command still runs.
            Assert.Throws(Of OverflowException)(Function() tClient.tWriteSingleObject(&HFF, &H2000, 1, New Byte(249) {}, 0))
            ' After the OverflowException the object still holds the earlier bytes, and the
            ' connection still answers.
            Assert.Equal({&H34, &H12}, tClient.tReadSingleObject(&HFF, &H2000, 1, 0).aui8Values)
        End Using
    End Sub

    <Fact>
    Public Sub ResetSetDefaultAndFaultReset()
        Using tDevice As New cDeviceStandIn("")
            Dim tClient = tDevice.tConnect()
            Assert.True(tClient.tLogin(&HFF, ADMIN, "admin", 0).b1Success)
            Assert.True(tClient.tFaultReset(&HFF, 0, 3).b1Success)
            Assert.True(tClient.tSetDefault(&HFF, cConnectionDratarel.OD_EDefaultValues_t.OD_EDefaultValues_All, 0).b1Success)
            Assert.True(tClient.tReset(&HFF, 0).b1Success)
        End Using
    End Sub

    <Fact>
    Public Sub UploadsAFileToTheDevice()
        Using tDevice As New cDeviceStandIn("")
            Dim tClient = tDevice.tConnect()
            Assert.True(tClient.tLogin(&HFF, ADMIN, "admin", 0).b1Success)
            ' Fixed seeds make the random file the same on every run.
            Dim aui8File(599) As Byte
            Call New Random(3).NextBytes(aui8File)
            Dim strFile As String = Path.Combine(Directory.CreateDirectory(tDevice.strFolder & "/src").FullName, "tmp.bdm")
            File.WriteAllBytes(strFile, aui8File)
            ' 240-byte chunks use the plain file write, larger ones the extended one.
            For Each ui16Chunk As UInt16 In {240, 512}
                Dim li32Progress As New List(Of Integer)
                ' The callback records each progress percentage, and the last one must be 100.
                Assert.True(tClient.tDownloadFile(strFile, Sub(str, i32) li32Progress.Add(i32), 1, ui16Chunk).b1Success)
                Assert.Equal(100, li32Progress.Last())
                ' The stand-in keeps what it stored under the sent name.
                Assert.Equal(aui8File, File.ReadAllBytes(tDevice.strFolder & "/tmp.bdm"))
                ' Deleting the stored copy means the second chunk size cannot pass on the first
                ' pass's file.
                File.Delete(tDevice.strFolder & "/tmp.bdm")
            Next
            ' A .COD file goes up as <name>.PLC, without its first 334 bytes.
            File.WriteAllBytes(tDevice.strFolder & "/src/drive.cod", aui8File)
            Assert.True(tClient.tDownloadFile(tDevice.strFolder & "/src/drive.cod").b1Success)
            ' 600 bytes minus the 334 skipped leave 266 bytes in the .PLC file.
            Assert.Equal(aui8File.Skip(334), File.ReadAllBytes(tDevice.strFolder & "/drive.PLC"))
        End Using
    End Sub

    <Fact>
    Public Sub ProgramsTheFlashDirectly()
        Using tDevice As New cDeviceStandIn("--block-length 1024")
            Dim tClient = tDevice.tConnect()
            Assert.True(tClient.tLogin(&HFF, ADMIN, "admin", 0).b1Success)
            Dim tMessage = tClient.tProgrammingCmd(&HFF, 1, 0, cProtokollUABus.EProgrammDeviceCommand.StartDirect, 0)
            Assert.True(tMessage.b1Success)
            ' StartDirect answers with the block length set by --block-length, as a little-endian
            ' UInt32.
            Assert.Equal(1024UI, BitConverter.ToUInt32(tMessage.aui8Values, 0))
            Dim aui8Block(127) As Byte, aui8Ext(1023) As Byte
            Call New Random(5).NextBytes(aui8Block)
            Call New Random(6).NextBytes(aui8Ext)
            Assert.True(tClient.tBlockSend(&HFF, 1, &H1000, aui8Block, 0).b1Success)
            ' The extended block starts at 0x1080 = 0x1000 + 128, right after the first block.
            Assert.True(tClient.tBlockSendExt(&HFF, 1, &H1080, aui8Ext, 0).b1Success)
            ' The CRC is chained across both blocks. The first block's CRC, started at &HFFFF,
            ' comes back low byte first; BitConverter turns it into a UInt16, which becomes the
            ' start value for the second block.
            Dim aui8CRC = cCRC.ai8CalcChecksum(aui8Ext, BitConverter.ToUInt16(cCRC.ai8CalcChecksum(aui8Block, &HFFFF, False), 0), False)
            Dim ui32CRC As UInt32 = BitConverter.ToUInt16(aui8CRC, 0)
            Assert.True(tClient.tFinishProgramming(&HFF, 1, ui32CRC, 0).b1Success)
            Assert.True(tClient.tProgrammingCmd(&HFF, 1, 0, cProtokollUABus.EProgrammDeviceCommand.EndProgrammAndReset, 0).b1Success)
        End Using
    End Sub

    <Fact>
    Public Sub BootloaderStartMessageStartOrderAndEraseIndication()
        Using tDevice As New cDeviceStandIn("--bootloader --version 0x40=1.02.3:0:BL-1")
            Dim tClient = tDevice.tConnect()
            ' A device in its bootloader answers the login with frame type &HFFFF and the SDO
            ' device-state code.
            Dim tMessage = tClient.tLogin(&HFF, ADMIN, "admin", 0, 1)
            Assert.Equal(&HFFFF, tMessage.ui16FrameType)
            Assert.Equal(cDratarelMessage.EErrorTypes.eODOperationPending, tMessage.tError)
            ' The client closes before the server opens the same link, so only one reader takes
            ' its bytes at a time.
            tClient.tPort.vDisconnect()

            Dim tServer = tDevice.tConnect(EProtokollConnectionType.LocalServer)
            Dim tIncoming As New BlockingCollection(Of cDratarelMessage)
            ' Frames are queued from the port's thread so that the test thread can wait on them
            ' with a timeout.
            AddHandler tServer.DataIncoming, Sub(tFrame) tIncoming.Add(tFrame)
            ' The 0x706 frame carries a version record at offset 2, from the --version 0x40
            ' option, and a byte at offset 0 that the order sends back.
            Dim tReady = tWaitFor(tIncoming, &H706)
            Assert.Equal("1.02.0003", cVersioninfo.Parse(tReady.aui8Values, 2).tVersion.ToString())
            ' The order reuses the frame count of the 0x706 frame it answers.
            Assert.True(tServer.b1SendOrder(&HFF, tReady.ui16FrameCount, tReady.aui8Values(0), &H11223344UI))
            tServer.tPort.vDisconnect()

            ' The start order lets the bootloader take the programming start.
            Assert.True(tClient.tPort.b1Connect())
            Assert.True(tClient.tProgrammingCmd(&HFF, 0, 0, cProtokollUABus.EProgrammDeviceCommand.StartDirect, 0).b1Success)
            tClient.tPort.vDisconnect()
            Assert.True(tServer.tPort.b1Connect())
            ' After the programming start, the server side must receive a 0x707 frame.
            tWaitFor(tIncoming, &H707)
        End Using
    End Sub

    ''' <summary>
    ''' Frames of other types are taken and dropped. Each take waits up to 5000 ms, so the whole
    ''' wait can be longer while other frames keep arriving.
    ''' </summary>
    Private Shared Function tWaitFor(tIncoming As BlockingCollection(Of cDratarelMessage), ui16FrameType As UInt16) As cDratarelMessage
        Dim tFrame As cDratarelMessage = Nothing
        Do
            Assert.True(tIncoming.TryTake(tFrame, 5000), "no frame " & Hex(ui16FrameType))
        Loop Until tFrame.ui16FrameType = ui16FrameType
        Return tFrame
    End Function

    <Fact>
    Public Sub NakCodesReachTheCaller()
        Using tDevice As New cDeviceStandIn("")
            Dim tClient = tDevice.tConnect()
            Dim tMessage = tClient.tLogin(&HFF, ADMIN, "wrong", 0)
            ' A wrong password comes back as a NAK carrying the device's code, not as a GUI_*
            ' code.
            Assert.Equal(cDratarelMessage.EDratarelMessageType.rNAK, tMessage.tMessageType)
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_UsernamePasswordWrong, tMessage.tError)
            ' Object NAKs carry their code after the index and subindex.
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_SDO_OBJUNKNOWN, tClient.tReadSingleObject(&HFF, &H1234, 5, 0).tError)
            ' The extended block send's NAK (&H781), here for a missing login.
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_LoginFirst, tClient.tBlockSendExt(&HFF, 1, 0, {1}, 0).tError)
        End Using
    End Sub

    <Fact>
    Public Sub TimeoutBadChecksumAndClosedPortFailTheCommand()
        Using tDevice As New cDeviceStandIn("--address 1 --bad-crc 0x0101 --bad-crc 0x0408")
            Dim tClient = tDevice.tConnect()
            ' Nothing answers address 2.
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_GUI_Timeout, tClient.tGetVersionInfo(2, 0, 0, 2, 200).tError)
            ' After the timeout on address 2, the same connection still serves address 1.
            Assert.True(tClient.tGetVersionInfo(1, 0, 0, 1, 1000).b1Success)
            Dim tMessage = tClient.tPing(&HFF, 0, 0)
            ' The ping gets an answer, but its checksum fails, so the message type is
            ' rInvalidChecksum rather than a timeout.
            Assert.Equal(cDratarelMessage.EDratarelMessageType.rInvalidChecksum, tMessage.tMessageType)
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_GUI_InvalidChecksum, tMessage.tError)
            ' A file write (&H408) answered with a bad checksum fails the upload, though the close is
            ' acknowledged.
            Assert.True(tClient.tLogin(&HFF, ADMIN, "admin", 0).b1Success)
            File.WriteAllBytes(tDevice.strFolder & "/up.bin", New Byte(99) {})
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_GUI_InvalidChecksum, tClient.tDownloadFile(tDevice.strFolder & "/up.bin").tError)
            tClient.tPort.vDisconnect()
            ' With the port closed, b1Write returns False, and the command fails with NoConnection
            ' instead of waiting for a timeout.
            Assert.Equal(cDratarelMessage.EErrorTypes.Glbl_EErrors_GUI_NoConnection, tClient.tPing(&HFF, 0, 0).tError)
        End Using
    End Sub

End Class
