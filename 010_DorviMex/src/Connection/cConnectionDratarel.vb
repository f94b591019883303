' Runs request/response commands against devices on an RS-485 UABus line and reports each outcome
' as a cDratarelMessage. Each public command packs its arguments into a cFunctionParameters
' subclass and passes it, with the matching private command function, to tRunCommand. tRunCommand
' holds the _SCommunication semaphore for each attempt, times the attempt and retries only on
' timeout. Inside that lock, a private command has cProtokollUABus send the frame, and
' tCheckResponse waits on ClientDataIncoming, then reads the protocol's last received message
' through tParseData_UABUS and checks it against the expected acknowledge frame type.
' tDownloadFile chains the file-open, chunked-write and close commands, and frames the device
' sends on its own reach the DataIncoming event.
#Region "Imports"
Imports DorviMex.Port
Imports DorviMex.Protokoll
Imports System.Threading
Imports HelperFunctions.CRC
Imports HelperFunctions.Conversion
Imports System.IO

#End Region

Namespace Connection


    ''' <summary>
    ''' The port, protocol, semaphore, reconnect budget and display name it works on are inherited
    ''' from cConnection and set up by the constructor. Callers test b1Success and tError on every
    ''' returned cDratarelMessage rather than catching exceptions, except where a command function
    ''' itself throws.
    ''' </summary>
    Public Class cConnectionDratarel
        Inherits cConnection

        ''' <summary>
        ''' This is the signature of every private command function. Because tRunCommand calls
        ''' through it, locking, timing and retrying are written once. With AddressOf, Visual Basic
        ''' binds to the private overload that matches this signature, not to the public method of
        ''' the same name.
        ''' </summary>
        Private Delegate Function tCommand_t(ByVal tParameters As cFunctionParameters) As cDratarelMessage
        
        ''' <summary>
        ''' Raised by vDataServerIncoming for each frame that the protocol reports on
        ''' ServerDataIncoming. Such a message has no request, so its aui8RequestMessage is Nothing.
        ''' </summary>
        Public Event DataIncoming(ByVal tDratarelMessage As cDratarelMessage)
        ''' <summary>
        ''' Raised by vUpdateProgress, which forwards the protocol layer's UpdateProgress text and
        ''' percentage unchanged.
        ''' </summary>
        Public Event UpdateBlocktransfer(ByVal strText As String, ByVal d64Percent As Decimal)
        ''' <summary>
        ''' Progress callback for tDownloadFile. It always receives an empty string, and the value
        ''' is 1 after the open, a rounded percentage from 2 to 100 during the writes, and 100 after
        ''' a successful close.
        ''' </summary>
        Public Delegate Sub pFvUploadFile_UpdateText(ByVal str As String, ByVal i32Value As Integer)

        ''' <summary>
        ''' Values that end up in cDratarelMessage.tError. The GUI_ codes for timeout, no
        ''' connection, invalid, wrong address, invalid frame count and invalid checksum are set
        ''' locally by tCheckResponse and tParseData_UABUS. A NAK instead copies the device's raw
        ''' 32-bit code, so tError can hold numbers not listed here, such as the one tDownloadFile
        ''' compares as a literal.
        ''' </summary>
        Public Enum EErrors As Integer
            Glbl_EErrors_NoError = &H0
            Glbl_EErrors_PowerCycleRequired = &H1000001
            Glbl_EErrors_SDO_DEVICESTATE = &H8000022

            ''' <summary>
            ''' tParseData_UABUS sets this when a NAK payload cannot be read as a 32-bit value.
            ''' </summary>
            Glbl_EErrors_GeneralError = &H7FFFFFFF

            Glbl_EErrors_UsernamePasswordWrong = &H15000001
            Glbl_EErrors_LoginFirst = &H15000002
            Glbl_EErrors_InsufficientFunctionPermissions = &H15000009

            ''' <summary>
            ''' When a chunk write fails with this code, tDownloadFile sends the same chunk again
            ''' instead of aborting the transfer.
            ''' </summary>
            Glbl_EErrors_SerF_Busy = &H1A000001

            Glbl_EErrors_SDO_OBJUNKNOWN = &H6020000

            ''' <summary>
            ''' This is the only error that tRunCommand retries, with a growing pause between
            ''' attempts.
            ''' </summary>
            Glbl_EErrors_GUI_Timeout = &H20000004       ' Message answer timeout
            Glbl_EErrors_GUI_NoConnection = &H20000005  ' User wants to send but no connection exists
            Glbl_EErrors_GUI_Invalid = &H20000006       ' Protokoll invalid answer
            Glbl_EErrors_GUI_WrongAdress = &H20000007   ' Answer with invalid address
            Glbl_EErrors_GUI_InvalidFrameCount = &H20000008   ' Answer with invalid framecount
            Glbl_EErrors_GUI_NotSupported = &H20000009
            Glbl_EErrors_GUI_InvalidChecksum = &H2000000A
            Glbl_EErrors_GUI_PemFileInvalid = &H2000000B
            Glbl_EErrors_GUI_CannotConnectServer = &H2000000C
            Glbl_EErrors_GUI_NoResponseFromLicenseServer = &H2000000D
            Glbl_EErrors_GUI_InvalidServerCertificate = &H2000000E
        End Enum

        ''' <summary>
        ''' Bit flags for tSetDefault, which can be combined with Or. For example, CommunicationObj
        ''' Or ApplicationObj gives 3, and All (&amp;HFFFF) converts to UInt16 as 65535 without
        ''' overflow.
        ''' </summary>
        Public Enum OD_EDefaultValues_t
            OD_EDefaultValues_CommunicationObj = &H1&
            OD_EDefaultValues_ApplicationObj = &H2&
            OD_EDefaultValues_CustomerObj = &H4&
            OD_EDefaultValues_OtherObj = &H8&
            OD_EDefaultValues_All = &HFFFF&
        End Enum

        ''' <summary>
        ''' Passed to tGetKey, which narrows it into the one-byte key field. Both values, 0 and 1,
        ''' fit.
        ''' </summary>
        Public Enum UserMgmt_EKeyUsage_t
            ResetAdminPW = 0
            LoginAdmin = 1
        End Enum

#Region "FunctionParameters"

        ''' <summary>
        ''' Base for every command's argument bundle. i32Timeout is the wait in milliseconds for one
        ''' reply in tCheckResponse, so the total time of a command also depends on the retry count.
        ''' Each private command casts back to the subclass it expects, so a mismatched subclass
        ''' throws InvalidCastException, which tRunCommand rethrows after releasing the lock.
        ''' </summary>
        Private Class cFunctionParameters
            Public ui8Address As Byte
            Public ui8SysbusAddress As Byte
            Public i32Timeout As Integer

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, i32Timeout As Integer)
                Me.ui8Address = ui8Address
                Me.ui8SysbusAddress = ui8SysbusAddress
                Me.i32Timeout = i32Timeout
            End Sub
        End Class

        ''' <summary>
        ''' Carries the key selector byte for tGetKey.
        ''' </summary>
        Private Class cFunctionParameters_Key
            Inherits cFunctionParameters

            Public ui8Key As Byte

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, ui8Key As Byte, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.ui8Key = ui8Key
            End Sub
        End Class

        ''' <summary>
        ''' Carries the blink time that tPing forwards to b1UABusPing.
        ''' </summary>
        Private Class cFunctionParameters_Ping
            Inherits cFunctionParameters

            Public ui16Blinktime As UInt16

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, ui16Blinktime As UInt16, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.ui16Blinktime = ui16Blinktime
            End Sub
        End Class

        Private Class cFunctionParameters_GetVersion
            Inherits cFunctionParameters

            Public ui32DeviceType As UInt32

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, ui32DeviceType As UInt32, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.ui32DeviceType = ui32DeviceType
            End Sub
        End Class

        Private Class cFunctionParameters_DefaultValues
            Inherits cFunctionParameters

            Public eObjectType As OD_EDefaultValues_t

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, eObjectType As OD_EDefaultValues_t, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.eObjectType = eObjectType
            End Sub
        End Class

        ''' <summary>
        ''' A single bundle serves the programming command, block send, extended block send and
        ''' finish programming. Each public wrapper fills only the fields its command forwards and
        ''' leaves the rest zero or Nothing.
        ''' </summary>
        Private Class cFunctionParameters_Prog
            Inherits cFunctionParameters

            Public ui8DeviceID As Byte
            Public ui8ArrayIndex As Byte
            Public eCommand As cProtokollUABus.EProgrammDeviceCommand
            Public ui32ByteAddress As UInt32
            Public aui8Data() As Byte
            Public ui32CRC As UInt32

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, ui8DeviceID As Byte, ui8ArrayIndex As Byte, eCommand As cProtokollUABus.EProgrammDeviceCommand, ui32ByteAddress As UInt32, aui8Data As Byte(), ui32CRC As UInt32, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.ui8DeviceID = ui8DeviceID
                Me.ui8ArrayIndex = ui8ArrayIndex
                Me.eCommand = eCommand
                Me.ui32ByteAddress = ui32ByteAddress
                Me.aui8Data = aui8Data
                Me.ui32CRC = ui32CRC
            End Sub
        End Class

        ''' <summary>
        ''' Shared by file open, write, extended write and close. The open wrapper fills name and
        ''' size, the write wrappers fill address and data, and the close wrapper fills only the
        ''' 16-bit CRC.
        ''' </summary>
        Private Class cFunctionParameters_File
            Inherits cFunctionParameters

            Public ui8FileNr As Byte
            Public strFileName As String
            Public ui32Size As UInt32
            Public ui32Address As UInt32
            Public aui8Data() As Byte
            Public ui16CRC As UInt16

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, ui8FileNr As Byte, strFileName As String, ui32Size As UInt32, ui32Address As UInt32, aui8Data As Byte(), ui16CRC As UInt16, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.ui8FileNr = ui8FileNr
                Me.strFileName = strFileName
                Me.ui32Size = ui32Size
                Me.ui32Address = ui32Address
                Me.aui8Data = aui8Data
                Me.ui16CRC = ui16CRC
            End Sub
        End Class

        Private Class cFunctionParameters_FaultReset
            Inherits cFunctionParameters

            Public ui8Axis As Byte

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, ui8Axis As Byte, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.ui8Axis = ui8Axis
            End Sub
        End Class

        ''' <summary>
        ''' Used by object reads and writes. For the write commands, bPermanent also selects which
        ''' acknowledge frame type tCheckResponse accepts.
        ''' </summary>
        Private Class cFunctionParameters_Object
            Inherits cFunctionParameters

            Public ui16Index As UInt16
            Public ui8SubIndex As Byte
            Public aui8Values() As Byte
            Public bPermanent As Boolean

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, ui16Index As UInt16, ui8SubIndex As Byte, aui8Values() As Byte, bPermanent As Boolean, i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.ui16Index = ui16Index
                Me.ui8SubIndex = ui8SubIndex
                Me.aui8Values = aui8Values
                Me.bPermanent = bPermanent
            End Sub
        End Class

        ''' <summary>
        ''' The login wrappers fill username plus either the string or the byte password.
        ''' tResetAdminPW fills only the signed hash.
        ''' </summary>
        Private Class cFunctionParameters_UserMgmt
            Inherits cFunctionParameters

            Public strUsername As String
            Public strPassword As String
            Public aui8PW As Byte()
            Public strnewPassword As String
            Public ui8Role As Byte
            Public ui64FunctionPermission As UInt64
            Public aui8SignedHash As Byte()

            Public Sub New(ui8Address As Byte, ui8SysbusAddress As Byte, strUsername As String, strPassword As String, aui8PW As Byte(), strnewPassword As String, ui8Role As Byte, ui64FunctionPermission As UInt64, aui8SignedHash As Byte(), i32Timeout As Integer)
                MyBase.New(ui8Address, ui8SysbusAddress, i32Timeout)
                Me.strUsername = strUsername
                Me.strPassword = strPassword
                Me.aui8PW = aui8PW
                Me.strnewPassword = strnewPassword
                Me.ui8Role = ui8Role
                Me.ui64FunctionPermission = ui64FunctionPermission
                Me.aui8SignedHash = aui8SignedHash
            End Sub

        End Class

#End Region

        ''' <summary>
        ''' Only EPortType.RS485 and EProtokollType.UABus are handled, so with those the name
        ''' becomes "RS485, UABus". i32MaxReconnects sets how many later commands may first check
        ''' the link and reconnect if it is down.
        ''' </summary>
        Public Sub New(ByVal tBusType As EPortType, ByVal tProtokollType As EProtokollType, ByVal tProtokollConnectionType As EProtokollConnectionType, Optional ByVal del_vLogFunction As vLogCommunicationErrorDelegate = Nothing, Optional ByVal i32MaxReconnects As Integer = 0)
            MyBase.New(del_vLogFunction, Nothing)
            Me._strName = ""

            ' tRunCommand spends one unit of this budget per call while it is positive, whether or
            ' not a reconnect was needed. The default of 0 therefore means commands never
            ' reconnect on their own.
            Me._i32MaxReconnects = i32MaxReconnects

            Select Case tBusType
                Case EPortType.RS485
                    _tPort = New cPort_RS485
                    Me._strName &= "RS485, "
            End Select

            Select Case tProtokollType
                Case EProtokollType.UABus
                    Me._tProtokoll = New cProtokollUABus(tProtokollConnectionType, True)
                    Me._strName &= "UABus"
            End Select

            ' Interconnect both layers
            Me._tProtokoll.tPort = Me._tPort
            Me._tPort.tProtokoll = Me._tProtokoll
            ' Must come after both fields are assigned, because vInitUABus reads the port type and
            ' the protocol's connection type.
            vInitUABus()
        End Sub


        ''' <summary>
        ''' strValue and dDate are accepted by the signature but are not part of the call passed to
        ''' the log delegate.
        ''' </summary>
        Public Sub AddCommunicationError(ByVal strAdr As String, ByVal tError As EErrors, ByVal i32Parameter As Integer, ByVal strDS As String, ByVal strValue As String, ByVal dDate As DateTime)
            ' The count is raised before the Try, so errors whose logging throws are still
            ' counted.
            Me.i32ConnectionErrorCount += 1

            Try
                If del_vLogCommunicationError IsNot Nothing Then 'CUSTOMER PROTOCOL
                    ' Convert.ToInt32 throws on text that is not numeric. The Catch swallows that,
                    ' so such an error is counted but not logged.
                    del_vLogCommunicationError("Inverter", strAdr, i32Parameter, Convert.ToInt32(strDS), "", tError.ToString, Me._strName)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Produces, for example, "RS485, UABus: " followed by the COM port name and the baud rate.
        ''' Non-RS485 ports yield only the name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim strTemp As String = Me._strName

            If tPort.tPortType = EPortType.RS485 Then
                strTemp &= ": " & CType(tPort, cPort_RS485).strCOMPort & ", " & CType(tPort, cPort_RS485).i32Baudrate.ToString
            Else
                strTemp &= ""
            End If

            Return strTemp
        End Function

        ''' <summary>
        ''' Sets serial framing to 8 data bits, even parity and one stop bit. This is applied only
        ''' when the port is a cPort_RS485.
        ''' </summary>
        Private Sub vInitUABus()
            If TypeOf (tPort) Is cPort_RS485 Then
                Dim tPortRS = CType(tPort, cPort_RS485)
                tPortRS.tPort.DataBits = 8
                tPortRS.tPort.Parity = IO.Ports.Parity.Even
                tPortRS.tPort.StopBits = IO.Ports.StopBits.One
                Try
                    ' In System.IO.Ports, a threshold of 1 raises DataReceived for every byte. A
                    ' ParityReplace of 0 turns off replacing bytes that have parity errors.
                    tPortRS.tPort.ReceivedBytesThreshold = 1
                    tPortRS.tPort.ParityReplace = 0
                Catch ex As NotImplementedException
                    ' Mono implements neither; its port is read by cPort_RS485's reader thread.
                End Try
                tPortRS.tPort.Encoding = System.Text.Encoding.UTF8

                If (_tProtokoll.tProtokollConnectionType = EProtokollConnectionType.LocalServer) Then
                    ' In LocalServer mode the driver read buffer is set to 500 bytes; other modes
                    ' keep the default.
                    tPortRS.tPort.ReadBufferSize = 500
                End If
            End If
        End Sub

        ''' <summary>
        ''' Updates a file on the inverter.
        ''' </summary>
        ''' <param name="strFilename">Fully qualified file name of the file to update.</param>
        ''' <param name="pFvUpdate">If assigned, this method will be used to update progress information.</param>
        Public Function tDownloadFile(strFilename As String, Optional ByVal pFvUpdate As pFvUploadFile_UpdateText = Nothing, Optional ui8BlockNodeID As Byte = 1,
                                  Optional ui16MaxSize As UInt16 = 128) As cDratarelMessage
            ' Determine file size

            Dim fInfo As FileInfo = New FileInfo(strFilename)

            ' If the file system denies access to the file or if the operating system denies opening the file because of distributed network congestion,
            ' the FileStream constructor throws an exception.

            ' Reading the input file
            Dim aui8File() As Byte

            ' The whole file is read into memory in one call, and CInt limits its length to the
            ' Int32 range. File.Open throws if the file is missing or locked, and that exception
            ' leaves this method unhandled.
            Using fsSource As FileStream = File.Open(strFilename, FileMode.Open, FileAccess.Read)
                Using brdr As New BinaryReader(fsSource)
                    aui8File = brdr.ReadBytes(CInt(fsSource.Length))
                End Using
            End Using

            ' for the .COD File everything above 334 is the .PLC File
            If strFilename.ToUpper().EndsWith(".COD") Then
                ' The upper bound is length minus one, so a 1000-byte .COD file yields a 666-byte
                ' array copied from offset 334. The size, chunks and CRC that follow all refer to
                ' this trimmed data.
                Dim aui8PLC As Byte() = New [Byte](aui8File.Length - 334 - 1) {}
                Array.Copy(aui8File, 334, aui8PLC, 0, aui8PLC.Length)
                aui8File = aui8PLC
            End If

            Dim strRemoteName As String = fInfo.Name
            If strFilename.ToUpper().EndsWith(".COD") Then
                ' Only the extension is replaced and the directory part is already dropped, so
                ' "C:\x\pump.cod" is opened on the device as "pump.PLC".
                strRemoteName = strRemoteName.Substring(0, strRemoteName.Length - 4) & ".PLC"
            End If

            ' Open file on device
            Dim tReturn As cDratarelMessage = tFileOpen(&HFF, strRemoteName, Convert.ToUInt32(aui8File.Length), 0, 1, 10000)
            ' All file commands use address &HFF, which makes tCheckResponse skip the address
            ' check, along with sysbus address 0 and a single attempt. The open waits 10 s for its
            ' reply. On the one literal error code it pauses 10 s and tries once more with a 1 s
            ' wait. Any other open failure returns at once, and no close is sent.
            If Not tReturn.b1Success Then
                If tReturn.tError = CType(&H1A000014, EErrors) Then
                    System.Threading.Thread.Sleep(10000)
                    tReturn = tFileOpen(&HFF, strRemoteName, Convert.ToUInt32(aui8File.Length), 0, 1, 1000)
                    If Not tReturn.b1Success Then
                        Return tReturn
                    End If
                Else
                    Return tReturn
                End If
            End If

            ' Reports 1 percent once the remote file is open.
            If pFvUpdate IsNot Nothing Then
                pFvUpdate("", 1)
            End If

            ' Write data to device
            Dim i32Address As Integer
            ' tFinalError keeps the first non-busy write failure so the loop can stop while the
            ' file still gets closed. i32Address starts at 0 by Visual Basic's default for
            ' Integer.
            Dim tFinalError As cDratarelMessage = Nothing
            Dim aui8Data As Byte()
            Dim i32Size As Integer
            Dim aui8CRC() As Byte
            Dim ui16CRC As UInt16

            ' With a 300-byte file and the default limit of 128, the chunks go to addresses 0, 128
            ' and 256 with sizes 128, 128 and 44. An empty file skips the loop and goes straight
            ' to the close.
            While i32Address < aui8File.Length
                i32Size = aui8File.Length - i32Address
                If i32Size > ui16MaxSize Then i32Size = ui16MaxSize

                ReDim aui8Data(i32Size - 1)

                For i = 0 To i32Size - 1
                    aui8Data(i) = aui8File(i32Address + i)
                Next

                ' A chunk limit above 240 switches to the extended write. The default of 128 uses
                ' the plain write, and both wait 1 s in a single attempt.
                If ui16MaxSize > 240 Then
                    tReturn = tFileWriteExt(&HFF, Convert.ToUInt32(i32Address), aui8Data, 0, 1, 1000)
                Else
                    tReturn = tFileWrite(&HFF, Convert.ToUInt32(i32Address), aui8Data, 0, 1, 1000)
                End If

                ' On SerF_Busy the address does not advance, so the same chunk is resent
                ' immediately without a delay. This repeats for as long as the device reports
                ' busy.
                If tReturn.b1Success Then
                    i32Address += i32Size
                ElseIf tReturn.tError <> EErrors.Glbl_EErrors_SerF_Busy Then
                    tFinalError = tReturn
                    Exit While
                End If

                If pFvUpdate IsNot Nothing Then
                    ' Progress runs from 2 to 100 in proportion to the bytes acknowledged. After
                    ' the first 128 of 300 bytes, 2 + 98 * 128 / 300 = 43.8, which rounds to 44.
                    ' The callback also fires on busy retries, repeating the same value.
                    pFvUpdate("", Convert.ToInt32(2.0 + (98 * i32Address / aui8File.Length)))
                End If
            End While


            ' Calculate CRC
            aui8CRC = cCRC.ai8CalcChecksum(aui8File, 0, False)
            ' The first two bytes of the checksum over the (possibly trimmed) data become the
            ' 16-bit CRC sent with the close.
            ui16CRC = cConvert.ui16BytesToUShort(aui8CRC, 0)

            ' The close is sent even after a failed chunk write, so the device is not left with an
            ' open file.
            tReturn = tFileClose(&HFF, ui16CRC, 0, 1, 1000)

            ' A failed chunk write is the result even when the close is acknowledged.
            If Not tReturn.b1Success OrElse tFinalError IsNot Nothing Then
                If tFinalError IsNot Nothing Then
                    Return tFinalError
                Else
                    Return tReturn
                End If
            End If

            ' 100 percent is reported only when every write and the close succeeded.
            If pFvUpdate IsNot Nothing Then
                pFvUpdate("", 100)
            End If

            Return tReturn
        End Function

#Region "Receive Functions"
        ''' <summary>
        ''' Runs on the protocol's ServerDataIncoming signal, parses the frame with no request
        ''' attached and raises DataIncoming with the result.
        ''' </summary>
        Private Sub vDataServerIncoming() Handles _tProtokoll.ServerDataIncoming
            Dim tReply As cDratarelMessage = tParseData_UABUS(Nothing)
            RaiseEvent DataIncoming(tReply)
        End Sub

        ''' <summary>
        ''' Returns False at once when the port is not connected. Otherwise it returns what
        ''' b1UABusSendStartOrder reports, and this method does not wait for any reply.
        ''' </summary>
        Public Function b1SendOrder(ByVal ui8Address As Byte, ByVal ui16FrameCount As UInt16, ByVal ui8Device As Byte, ByVal ui32Command As UInt32) As Boolean
            If (tPort.b1IsConnected = False) Then Return False

            ' Taking the same semaphore as tRunCommand keeps this send from interleaving with a
            ' command's request/response exchange.
            _SCommunication.WaitOne()
            Dim b1Ret As Boolean

            Try
                ' An exception here is swallowed, leaving b1Ret at False. Because the Release sits
                ' after the Try block, the lock is freed in both cases.
                b1Ret = CType(_tProtokoll, cProtokollUABus).b1UABusSendStartOrder(ui8Address, ui16FrameCount, ui8Device, ui32Command)
            Catch ex As Exception
            End Try

            _SCommunication.Release()
            Return b1Ret
        End Function

        ''' <summary>
        ''' Turns the protocol's last received frame into a cDratarelMessage. aui8RequestTelegram is
        ''' only copied into the reply. It is Nothing for frames that arrive without a request.
        ''' </summary>
        Private Function tParseData_UABUS(ByVal aui8RequestTelegram() As Byte) As cDratarelMessage
            ' This reads the protocol's shared tReceivedMessage, so the result is only meaningful
            ' right after a ClientDataIncoming or ServerDataIncoming signal and before another
            ' frame replaces it.
            Dim tProt As cProtokollUABus
            tProt = CType(_tProtokoll, cProtokollUABus)
            Dim tReply As New cDratarelMessage()
            tReply.ui8Address = tProt.tReceivedMessage.ui8Adress
            tReply.ui8NrOfBytes = tProt.tReceivedMessage.ui8NrOfBytes
            tReply.ui16FrameType = tProt.tReceivedMessage.ui16FrameType
            tReply.ui16FrameCount = tProt.tReceivedMessage.ui16FrameCount
            tReply.aui8RequestMessage = aui8RequestTelegram
            tReply.aui8RecieveMessage = tProt.tReceivedMessage.aui8Telegramm


            Select Case tProt.tReceivedMessage.tMessageType
                Case EUABusMessageType.rValid
                    ' Bit 0 of the frame type marks a NAK. For example, 273 And 1 = 1 is a NAK,
                    ' while 272 And 1 = 0 falls through to the ACK-or-request test below.
                    If (tReply.ui16FrameType And 1) = 1 Then
                        tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rNAK
                        Try
                            ' The device's error code is the first four bytes of the payload. A
                            ' payload too short or missing makes the conversion throw, and the
                            ' code becomes GeneralError.
                            tReply.tError = cConvert.ui32BytesToUInt(tProt.tReceivedMessage.aui8Values, 0)
                        Catch
                            tReply.tError = EErrors.Glbl_EErrors_GeneralError
                        End Try
                    Else
                        ' Frame types with bits 4 to 7 clear count as requests coming from the
                        ' device: 256 And &HF0 = 0 is a request, while 272 And &HF0 = 16 is an
                        ' ACK.
                        If (tProt.tReceivedMessage.ui16FrameType And &HF0) = 0 Then
                            tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rRequest
                            tReply.aui8Values = tProt.tReceivedMessage.aui8Values
                            tReply.AdditionalInfo = tProt.tReceivedMessage.AdditionalInfo
                            tReply.tError = EErrors.Glbl_EErrors_NoError
                        Else
                            tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rACK
                            tReply.aui8Values = tProt.tReceivedMessage.aui8Values
                            tReply.AdditionalInfo = tProt.tReceivedMessage.AdditionalInfo
                            tReply.tError = EErrors.Glbl_EErrors_NoError
                        End If
                    End If
                ' The remaining protocol states map one-to-one onto message types, each with its
                ' local GUI_ error code. Any state not listed is treated as invalid.
                Case EUABusMessageType.rNone
                    tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rNone
                    tReply.tError = EErrors.Glbl_EErrors_NoError
                Case EUABusMessageType.rInvalid
                    tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rInvalid
                    tReply.tError = EErrors.Glbl_EErrors_GUI_Invalid
                Case EUABusMessageType.rInvalidFrameCount
                    tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rInvalidFrameCount
                    tReply.tError = EErrors.Glbl_EErrors_GUI_InvalidFrameCount
                Case EUABusMessageType.rInvalidChecksum
                    tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rInvalidChecksum
                    tReply.tError = EErrors.Glbl_EErrors_GUI_InvalidChecksum
                Case Else
                    tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rInvalid
                    tReply.tError = EErrors.Glbl_EErrors_GUI_Invalid
            End Select

            Return tReply
        End Function

#End Region

#Region "Basic Send Functions"

        ''' <summary>
        ''' Returns the first successful reply, the first reply that fails with something other than
        ''' a timeout, or the last timed-out reply. If i32Retry is 0 or less, the loop never runs
        ''' and the result is Nothing.
        ''' </summary>
        Private Function tRunCommand(tCommand As tCommand_t, tParameters As cFunctionParameters, i32Retry As Integer) As cDratarelMessage

            ' While the reconnect budget is positive, every call checks the link first and
            ' reconnects if needed. With a budget of 3, only the first three commands get this
            ' check.
            If _i32MaxReconnects > 0 Then
                If Me.tPort.b1IsConnected() = False Then
                    Me.tPort.b1Connect(False, "", Nothing, Nothing)
                End If

                Me._i32MaxReconnects -= 1
            End If


            Dim tReply As cDratarelMessage = Nothing

            For i = 0 To i32Retry - 1
                ' The lock is held for the send and the wait for its reply. This keeps another
                ' thread's frame from replacing tReceivedMessage between them.
                Me._SCommunication.WaitOne()

                ' Elapsed time is stored in 100 ns ticks, so 2,500,000 means 250 ms including the
                ' reply wait.
                Dim i64Ticks As Long = Now.Ticks
                Try
                    tReply = tCommand(tParameters)
                Catch
                    ' A command that throws must not keep the lock from every later one.
                    Me._SCommunication.Release()
                    Throw
                End Try
                tReply.i64Ticks = Now.Ticks - i64Ticks

                ' For this error value the method sleeps one second while still holding the lock,
                ' stops retrying and returns this reply.
                If tReply.tError = 6 Then
                    Dim ui32WaitSeconds As UInt32 = tReply.i64Ticks / 100000
                    Thread.Sleep(1000)
                    Me._SCommunication.Release()
                    Exit For
                Else
                    ' The lock is released before the backoff sleep, so other commands can run
                    ' during the pause.
                    Me._SCommunication.Release()
                    If tReply.b1Success = True Then
                        Return tReply

                    ElseIf tReply.tError = EErrors.Glbl_EErrors_GUI_Timeout Then
                        If (i <> i32Retry - 1) Then
                            ' The backoff grows by 500 ms per attempt, with no sleep after the
                            ' last one. With the default of 5 tries, the pauses are 500, 1000,
                            ' 1500 and 2000 ms, on top of up to five reply waits.
                            Thread.Sleep((i + 1) * 500)
                        End If

                    Else
                        Return tReply
                    End If
                End If
            Next

            Return tReply
        End Function

        ''' <summary>
        ''' Called inside the lock right after the protocol has sent the request. aui8RequestMessage
        ''' is what the protocol returned for that send, and Nothing means no frame went out.
        ''' ui16ACK is the exact frame type expected on success; its NAK counterpart is the same
        ''' value with bit 0 set.
        ''' </summary>
        Private Function tCheckResponse(ByVal ui8Address As Byte, ByVal aui8RequestMessage() As Byte,
                                        ByVal ui16ACK As UInt16, ByVal i32Timeout As Integer) As cDratarelMessage

            Dim tReply As cDratarelMessage

            ' A closed port produces a NoConnection reply without waiting.
            If Me.tPort.b1IsConnected = False Then
                tReply = New cDratarelMessage
                tReply.aui8RequestMessage = aui8RequestMessage
                tReply.tError = EErrors.Glbl_EErrors_GUI_NoConnection
                tReply.b1Success = False
                Return tReply
            End If

            If aui8RequestMessage IsNot Nothing Then
                ' Waits up to i32Timeout milliseconds for the protocol to signal a received frame.
                ' If no frame arrives in time, the result is a Timeout reply, which tRunCommand
                ' may retry.
                If Me._tProtokoll.ClientDataIncoming.WaitOne(i32Timeout, False) = False Then
                    tReply = New cDratarelMessage
                    tReply.aui8RequestMessage = aui8RequestMessage
                    tReply.tError = EErrors.Glbl_EErrors_GUI_Timeout
                    tReply.b1Success = False
                    Return tReply
                End If

                ' The request bytes are only copied into the reply for the caller; parsing works
                ' on the received frame alone.
                tReply = tParseData_UABUS(aui8RequestMessage)

                Select Case tReply.tMessageType
                    Case cDratarelMessage.EDratarelMessageType.rACK
                        ' An ACK counts only when its frame type equals the expected one exactly.
                        ' An ACK of any other type becomes GUI_Invalid.
                        If tReply.ui16FrameType = ui16ACK Then
                            ' The first received byte must equal the target address unless the
                            ' target is &HFF, which turns this check off. Because this is And, not
                            ' AndAlso, both comparisons are always evaluated.
                            If (tReply.aui8RecieveMessage(0) <> ui8Address) And ui8Address <> &HFF Then
                                tReply.tError = EErrors.Glbl_EErrors_GUI_WrongAdress
                                tReply.b1Success = False
                                Return tReply
                            End If

                            tReply.b1Success = True

                            Return tReply
                        Else
                            tReply.tError = EErrors.Glbl_EErrors_GUI_Invalid
                            tReply.b1Success = False
                            Return tReply
                        End If

                    Case cDratarelMessage.EDratarelMessageType.rNAK
                        ' For an expected ACK of 272, a NAK is accepted as 273, and &HFFFF is also
                        ' accepted. In both cases tError keeps the device code read from the
                        ' payload.
                        If tReply.ui16FrameType = (ui16ACK Or 1) Or tReply.ui16FrameType = &HFFFF Then
                            tReply.b1Success = False
                            Return tReply

                        Else
                            tReply.tError = EErrors.Glbl_EErrors_GUI_Invalid
                            tReply.b1Success = False
                            Return tReply
                        End If

                    ' b1Success is not set on this path, so the caller sees whatever the new
                    ' message holds by default, while tError is InvalidFrameCount. tRunCommand
                    ' does not retry it, since it is not a timeout.
                    Case cDratarelMessage.EDratarelMessageType.rInvalidFrameCount
                        ' As far as I see: always allow this and put ignore to the GUI!
                        Return tReply
                        
                    ' The checksum error code comes from tParseData_UABUS. It fails at once, and
                    ' tRunCommand does not retry it.
                    Case cDratarelMessage.EDratarelMessageType.rInvalidChecksum
                        tReply.b1Success = False
                        Return tReply

                    Case Else
                        tReply.tError = EErrors.Glbl_EErrors_GUI_Invalid
                        tReply.b1Success = False
                        Return tReply
                End Select

            Else
                ' With no request bytes there is nothing to wait for, so the reply is marked
                ' invalid at once without touching ClientDataIncoming.
                tReply = New cDratarelMessage
                tReply.tMessageType = cDratarelMessage.EDratarelMessageType.rInvalid
                tReply.tError = EErrors.Glbl_EErrors_GUI_Invalid
                tReply.b1Success = False

            End If

            Return tReply
        End Function

        ''' <summary>
        ''' Builds a reply carrying only the NoConnection error, with every other field left at the
        ''' message's defaults.
        ''' </summary>
        Private Function tNotConnected() As cDratarelMessage
            Dim tMessage As New cDratarelMessage
            tMessage.tError = EErrors.Glbl_EErrors_GUI_NoConnection
            Return tMessage
        End Function

#End Region

#Region "Functions"

        'DRATAREL

        Public Function tPing(ByVal ui8Address As Byte, ui8SysbusAddress As Byte, ByVal ui16Blinktime As UInt16, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' Each public command follows this pattern: bundle the arguments, then let tRunCommand
            ' call the private overload through AddressOf. With the defaults of 5 tries and 1000
            ' ms, a silent device costs about 5 s of waiting plus 5 s of backoff.
            Dim tParams As New cFunctionParameters_Ping(ui8Address, ui8SysbusAddress, ui16Blinktime, i32Timeout)
            Return tRunCommand(AddressOf tPing, tParams, i32ReTry)
        End Function

        Public Function tGetVersionInfo(ByVal ui8Address As Byte, ui8SysbusAddress As Byte, ByVal ui32DeviceType As UInt32, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            Dim tParams As New cFunctionParameters_GetVersion(ui8Address, ui8SysbusAddress, ui32DeviceType, i32Timeout)
            Return tRunCommand(AddressOf tGetVersionInfo, tParams, i32ReTry)
        End Function

        'DRATAREL
        Private Function tPing(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Ping = DirectCast(tParameters, cFunctionParameters_Ping)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusPing(tPara.ui8Address, tPara.ui8SysbusAddress, tPara.ui16Blinktime)

            ' 272 is the acknowledge frame type accepted for a ping, so a matching NAK is 273.
            Return tCheckResponse(tPara.ui8Address, aui8Data, 272, tPara.i32Timeout)
        End Function

        Private Function tGetVersionInfo(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_GetVersion = DirectCast(tParameters, cFunctionParameters_GetVersion)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusGetVersionInfo(tPara.ui8Address, tPara.ui8SysbusAddress, tPara.ui32DeviceType)

            ' 288 is accepted as the acknowledge and 289 as the matching NAK.
            Return tCheckResponse(tPara.ui8Address, aui8Data, 288, tPara.i32Timeout)
        End Function

        'DRATAREL
        Public Function tReadSingleObject(ByVal ui8Address As Byte, ByVal ui16Index As UInt16, ByVal ui8SubIndex As Byte, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000, Optional ByVal bKeypadSimulation As Boolean = False) As cDratarelMessage
            ' A read carries no values and is never permanent. bKeypadSimulation is not passed on
            ' to the bundle.
            Dim tParams As New cFunctionParameters_Object(ui8Address, ui8SysbusAddress, ui16Index, ui8SubIndex, Nothing, False, i32Timeout)
            Return tRunCommand(AddressOf tReadSingleObject, tParams, i32ReTry)
        End Function

        'DRATAREL
        Public Function tWriteSingleObject(ByVal ui8Address As Byte, ByVal ui16Index As UInt16, ByVal ui8SubIndex As Byte, ByVal aui8Values() As Byte, ui8SysbusAddress As Byte, Optional ByVal bPermanent As Boolean = False, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000, Optional ByVal bKeypadSimulation As Boolean = False) As cDratarelMessage
            ' The bPermanent flag travels in the bundle and is used twice: it is sent to the
            ' device, and it selects the expected acknowledge type.
            Dim tParams As New cFunctionParameters_Object(ui8Address, ui8SysbusAddress, ui16Index, ui8SubIndex, aui8Values, bPermanent, i32Timeout)
            Return tRunCommand(AddressOf tWriteSingleObject, tParams, i32ReTry)
        End Function

        Public Function tWriteSingleObjectAllSubIndex(ByVal ui8Address As Byte, ByVal ui16Index As UInt16, ByVal aui8Values() As Byte, ui8SysbusAddress As Byte, Optional ByVal bPermanent As Boolean = False, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' The sub-index is fixed at 0 in the bundle, and the private command does not pass it
            ' to the protocol.
            Dim tParams As New cFunctionParameters_Object(ui8Address, ui8SysbusAddress, ui16Index, 0, aui8Values, bPermanent, i32Timeout)
            Return tRunCommand(AddressOf tWriteSingleObjectAllSubIndex, tParams, i32ReTry)
        End Function

        'DRATAREL
        Private Function tReadSingleObject(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Object = DirectCast(tParameters, cFunctionParameters_Object)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusSingleObjectRead(tPara.ui8Address, tPara.ui16Index, tPara.ui8SubIndex, tPara.ui8SysbusAddress)

            ' 784 is the acknowledge type accepted for a read, so a matching NAK is 785.
            Return tCheckResponse(tPara.ui8Address, aui8Data, 784, tParameters.i32Timeout)
        End Function

        'DRATAREL
        Private Function tWriteSingleObject(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Object = DirectCast(tParameters, cFunctionParameters_Object)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusSingleObjectWrite(tPara.ui8Address, tPara.ui16Index, tPara.ui8SubIndex, tPara.aui8Values, tPara.ui8SysbusAddress, tPara.bPermanent)

            Dim ui16ACK As UInt16 = 544 ' 512+32
            ' A permanent write accepts 544, or 545 as its NAK. A non-permanent write accepts 800,
            ' or 801.
            If tPara.bPermanent = False Then
                ui16ACK = 800 ' ACK+PERMANENT !!!
            End If

            Return tCheckResponse(tPara.ui8Address, aui8Data, ui16ACK, tPara.i32Timeout)
        End Function

        'DRATAREL
        Private Function tWriteSingleObjectAllSubIndex(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Object = DirectCast(tParameters, cFunctionParameters_Object)
            ' aui8Values is handed to the protocol as one payload for every sub-index of
            ' ui16Index.
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusSingleObjectWriteAllSubIndex(tPara.ui8Address, tPara.ui16Index, tPara.aui8Values, tPara.ui8SysbusAddress, tPara.bPermanent)

            ' As in tWriteSingleObject: &H2A0 for a permanent write, &H3A0 for a RAM write.
            Dim ui16ACK As UInt16 = 672
            If tPara.bPermanent = False Then
                ui16ACK = &H3A0
            End If

            Return tCheckResponse(tPara.ui8Address, aui8Data, ui16ACK, tPara.i32Timeout)
        End Function

        Public Function tReset(ByVal ui8Address As Byte, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' Reset needs no extra fields, so the plain base bundle is enough.
            Dim tParams As New cFunctionParameters(ui8Address, ui8SysbusAddress, i32Timeout)
            Return tRunCommand(AddressOf tReset, tParams, i32ReTry)
        End Function

        Public Function tSetDefault(ByVal ui8Address As Byte, ByVal eObjectType As OD_EDefaultValues_t, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' The object-type flags are kept as the enum here and converted only when the frame is
            ' built.
            Dim tParams As New cFunctionParameters_DefaultValues(ui8Address, ui8SysbusAddress, eObjectType, i32Timeout)
            Return tRunCommand(AddressOf tSetDefault, tParams, i32ReTry)
        End Function

        Public Function tFileOpen(ByVal ui8Address As Byte, ByVal strName As String, ByVal ui32Size As UInt32, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' Only the name and the announced size are filled for an open. The size is the byte
            ' count tDownloadFile will write.
            Dim tParams As New cFunctionParameters_File(ui8Address, ui8SysbusAddress, 0, strName, ui32Size, 0, Nothing, 0, i32Timeout)
            Return tRunCommand(AddressOf tFileOpen, tParams, i32ReTry)
        End Function

        Public Function tFileWrite(ByVal ui8Address As Byte, ByVal ui32Adress As UInt32, ByVal aui8Data() As Byte, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' The plain and extended writes build identical bundles and differ only in which
            ' protocol send method the private command calls.
            Dim tParams As New cFunctionParameters_File(ui8Address, ui8SysbusAddress, 0, Nothing, 0, ui32Adress, aui8Data, 0, i32Timeout)
            Return tRunCommand(AddressOf tFileWrite, tParams, i32ReTry)
        End Function

        Public Function tFileWriteExt(ByVal ui8Address As Byte, ByVal ui32Adress As UInt32, ByVal aui8Data() As Byte, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            Dim tParams As New cFunctionParameters_File(ui8Address, ui8SysbusAddress, 0, Nothing, 0, ui32Adress, aui8Data, 0, i32Timeout)
            Return tRunCommand(AddressOf tFileWriteExt, tParams, i32ReTry)
        End Function

        Public Function tFileClose(ByVal ui8Address As Byte, ByVal ui16CRC As UInt16, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' Only the CRC field is filled. tDownloadFile passes the checksum of the data it
            ' wrote.
            Dim tParams As New cFunctionParameters_File(ui8Address, ui8SysbusAddress, 0, Nothing, 0, 0, Nothing, ui16CRC, i32Timeout)
            Return tRunCommand(AddressOf tFileClose, tParams, i32ReTry)
        End Function

        Public Function tFaultReset(ByVal ui8Address As Byte, ByVal ui8SysbusAddress As Byte, ByVal ui8Axis As Byte, Optional ByVal i32ReTry As Integer = 5, Optional i32Timeout As Integer = 1000) As cDratarelMessage
            ' The axis number travels in its own bundle and is forwarded to b1UABusFaultReset.
            Dim tParams As New cFunctionParameters_FaultReset(ui8Address, ui8SysbusAddress, ui8Axis, i32Timeout)
            Return tRunCommand(AddressOf tFaultReset, tParams, i32ReTry)
        End Function

        Private Function tReset(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusReset(tParameters.ui8Address, tParameters.ui8SysbusAddress)
            ' &H410 is the only acknowledge type accepted after a reset.
            Return tCheckResponse(tParameters.ui8Address, aui8Data, &H410, tParameters.i32Timeout)
        End Function

        Private Function tSetDefault(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_DefaultValues = DirectCast(tParameters, cFunctionParameters_DefaultValues)
            ' The enum goes through CInt to UInt16, so Communication Or Application is sent as 3
            ' and All as 65535.
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusDefault(tPara.ui8Address, Convert.ToUInt16(CInt(tPara.eObjectType)), tPara.ui8SysbusAddress)
            Return tCheckResponse(tPara.ui8Address, aui8Data, 1056, tPara.i32Timeout)
        End Function

        Private Function tFileOpen(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_File = DirectCast(tParameters, cFunctionParameters_File)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusFileOpen(tPara.ui8Address, tPara.strFileName, tPara.ui32Size, tPara.ui8SysbusAddress)
            ' The open is acknowledged with &H470. tDownloadFile aborts the transfer without a
            ' close if this check fails.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H470, tPara.i32Timeout)
        End Function

        Private Function tFileWrite(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_File = DirectCast(tParameters, cFunctionParameters_File)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusFileWrite(tPara.ui8Address, tPara.ui32Address, tPara.aui8Data, tPara.ui8SysbusAddress)
            ' Both write variants accept the same acknowledge type, &H480, so callers cannot tell
            ' them apart by the reply.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H480, tPara.i32Timeout)
        End Function

        Private Function tFileWriteExt(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_File = DirectCast(tParameters, cFunctionParameters_File)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusFileWriteExt(tPara.ui8Address, tPara.ui32Address, tPara.aui8Data, tPara.ui8SysbusAddress)
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H480, tPara.i32Timeout)
        End Function

        Private Function tFileClose(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_File = DirectCast(tParameters, cFunctionParameters_File)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusFileClose(tPara.ui8Address, tPara.ui16CRC, tPara.ui8SysbusAddress)
            ' &H490 is accepted after the close. tDownloadFile treats this as the final result
            ' unless a chunk write failed first.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H490, tPara.i32Timeout)
        End Function

        Private Function tFaultReset(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_FaultReset = DirectCast(tParameters, cFunctionParameters_FaultReset)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusFaultReset(tPara.ui8Address, tPara.ui8SysbusAddress, tPara.ui8Axis)
            ' &H4C0 is the acknowledge type accepted for a fault reset on the chosen axis.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H4C0, tPara.i32Timeout)
        End Function

        'BLOCKTRANSFER
        Public Function tProgrammingCmd(ByVal ui8Address As Byte, ByVal ui8DeviceID As Byte, ByVal ui8ArrayIndex As Byte, ByVal eCommand As cProtokollUABus.EProgrammDeviceCommand, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' The array index and the command are only passed by this wrapper; the bundle's byte
            ' address, data and CRC stay empty.
            Dim tParams As New cFunctionParameters_Prog(ui8Address, ui8SysbusAddress, ui8DeviceID, ui8ArrayIndex, eCommand, 0, Nothing, 0, i32Timeout)
            Return tRunCommand(AddressOf tProgrammingCmd, tParams, i32ReTry)
        End Function

        Public Function tBlockSend(ByVal ui8Address As Byte, ui8DeviceID As Byte, ByVal ui32ByteAddress As UInt32, ByVal aui8Data() As Byte, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' StartDirect and array index 0 only fill the bundle. The private block send forwards
            ' just address, device, byte address and data.
            Dim tParams As New cFunctionParameters_Prog(ui8Address, ui8SysbusAddress, ui8DeviceID, 0, cProtokollUABus.EProgrammDeviceCommand.StartDirect, ui32ByteAddress, aui8Data, 0, i32Timeout)
            Return tRunCommand(AddressOf tBlockSend, tParams, i32ReTry)
        End Function

        Public Function tBlockSendExt(ByVal ui8Address As Byte, ui8DeviceID As Byte, ByVal ui32ByteAddress As UInt32, ByVal aui8Data() As Byte, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            Dim tParams As New cFunctionParameters_Prog(ui8Address, ui8SysbusAddress, ui8DeviceID, 0, cProtokollUABus.EProgrammDeviceCommand.StartDirect, ui32ByteAddress, aui8Data, 0, i32Timeout)
            Return tRunCommand(AddressOf tBlockSendExt, tParams, i32ReTry)
        End Function

        Public Function tFinishProgramming(ByVal ui8Address As Byte, ui8DeviceID As Byte, ByVal ui32CRC As UInt32, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' Finishing passes the 32-bit CRC, while the command field is only a filler.
            Dim tParams As New cFunctionParameters_Prog(ui8Address, ui8SysbusAddress, ui8DeviceID, 0, cProtokollUABus.EProgrammDeviceCommand.StartDirect, 0, Nothing, ui32CRC, i32Timeout)
            Return tRunCommand(AddressOf tFinishProgramming, tParams, i32ReTry)
        End Function

        'BLOCKTRANSFER
        Private Function tProgrammingCmd(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Prog = DirectCast(tParameters, cFunctionParameters_Prog)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusProgrammingCmd(tPara.ui8Address, tPara.ui8SysbusAddress, tPara.ui8DeviceID, tPara.ui8ArrayIndex, tPara.eCommand)
            ' The programming command is acknowledged with &H710.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H710, tPara.i32Timeout)
        End Function

        Private Function tBlockSend(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Prog = DirectCast(tParameters, cFunctionParameters_Prog)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusBlockSend(tPara.ui8Address, tPara.ui8SysbusAddress, tPara.ui8DeviceID, tPara.ui32ByteAddress, tPara.aui8Data)
            ' A plain block send is acknowledged with &H720, unlike the extended variant below.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H720, tPara.i32Timeout)
        End Function

        Private Function tBlockSendExt(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Prog = DirectCast(tParameters, cFunctionParameters_Prog)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusBlockSendExt(tPara.ui8Address, tPara.ui8SysbusAddress, tPara.ui8DeviceID, tPara.ui32ByteAddress, tPara.aui8Data)
            ' The extended block send expects &H780, so a reply to the plain variant would be
            ' rejected here as invalid.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H780, tPara.i32Timeout)
        End Function

        Private Function tFinishProgramming(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Prog = DirectCast(tParameters, cFunctionParameters_Prog)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusFinishProgramming(tPara.ui8Address, tPara.ui8SysbusAddress, tPara.ui8DeviceID, tPara.ui32CRC)
            ' The finish step is acknowledged with &H730.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H730, tPara.i32Timeout)
        End Function

        Public Function tLogin(ByVal ui8Address As Byte, ByVal strUsername As String, ByVal strPassword As String, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' The string-password login routes to the private tLogin. The byte-array overload
            ' below routes to tLoginByte, because two private overloads with the tCommand_t
            ' signature cannot share one name.
            Dim tParams As New cFunctionParameters_UserMgmt(ui8Address, ui8SysbusAddress, strUsername, strPassword, Nothing, Nothing, Nothing, Nothing, Nothing, i32Timeout)
            Return tRunCommand(AddressOf tLogin, tParams, i32ReTry)
        End Function

        Public Function tLogin(ByVal ui8Address As Byte, ByVal strUsername As String, ByVal aui8PW As Byte(), ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            Dim tParams As New cFunctionParameters_UserMgmt(ui8Address, ui8SysbusAddress, strUsername, Nothing, aui8PW, Nothing, Nothing, Nothing, Nothing, i32Timeout)
            ' The byte password goes in aui8PW, while strPassword stays Nothing.
            Return tRunCommand(AddressOf tLoginByte, tParams, i32ReTry)
        End Function

        Public Function tLogout(ByVal ui8Address As Byte, ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            Dim tParams As New cFunctionParameters(ui8Address, ui8SysbusAddress, i32Timeout)
            Return tRunCommand(AddressOf tLogout, tParams, i32ReTry)
        End Function

        Public Function tGetKey(ByVal ui8Address As Byte, ByVal ui8SysbusAddress As Byte, ByVal eKey As UserMgmt_EKeyUsage_t, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' eKey is narrowed into the bundle's Byte field. Both defined values fit.
            Dim tParams As New cFunctionParameters_Key(ui8Address, ui8SysbusAddress, eKey, i32Timeout)
            Return tRunCommand(AddressOf tGetKey, tParams, i32ReTry)
        End Function

        Public Function tResetAdminPW(ByVal ui8Address As Byte, ByVal aui8SignedHash As Byte(), ByVal ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            ' Only the signed hash is filled. All other user-management fields are Nothing or
            ' zero.
            Dim tParams As New cFunctionParameters_UserMgmt(ui8Address, ui8SysbusAddress, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, aui8SignedHash, i32Timeout)
            Return tRunCommand(AddressOf tResetAdminPW, tParams, i32ReTry)
        End Function

        Public Function tWhoAmI(ByVal ui8Address As Byte, ByVal ui8SysbusAddress As Byte, Optional ByVal i32ReTry As Integer = 5, Optional ByVal i32Timeout As Integer = 1000) As cDratarelMessage
            Dim tParams As New cFunctionParameters(ui8Address, ui8SysbusAddress, i32Timeout)
            Return tRunCommand(AddressOf tWhoAmI, tParams, i32ReTry)
        End Function

        Private Function tLogin(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_UserMgmt = DirectCast(tParameters, cFunctionParameters_UserMgmt)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusLogin(tPara.ui8Address, tPara.strUsername, tPara.strPassword, tPara.ui8SysbusAddress)
            ' Both login variants accept the same acknowledge type, &H3010.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H3010, tPara.i32Timeout)
        End Function

        Private Function tLoginByte(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_UserMgmt = DirectCast(tParameters, cFunctionParameters_UserMgmt)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusLogin(tPara.ui8Address, tPara.strUsername, tPara.aui8PW, tPara.ui8SysbusAddress)
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H3010, tPara.i32Timeout)
        End Function

        Private Function tLogout(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusLogOut(tParameters.ui8Address, tParameters.ui8SysbusAddress)
            ' Logout uses only the base bundle's addresses and accepts &H3090.
            Return tCheckResponse(tParameters.ui8Address, aui8Data, &H3090, tParameters.i32Timeout)
        End Function

        Private Function tGetKey(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_Key = DirectCast(tParameters, cFunctionParameters_Key)
            ' The key byte comes from the Key bundle, while the addresses and timeout are read
            ' through the base parameter.
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusGetKey(tParameters.ui8Address, tParameters.ui8SysbusAddress, tPara.ui8Key)
            Return tCheckResponse(tParameters.ui8Address, aui8Data, &H30B0, tParameters.i32Timeout)
        End Function

        Private Function tResetAdminPW(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim tPara As cFunctionParameters_UserMgmt = DirectCast(tParameters, cFunctionParameters_UserMgmt)
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusResetAdminPW(tPara.ui8Address, tPara.aui8SignedHash, tPara.ui8SysbusAddress)
            ' &H30C0 is accepted once the device has taken the signed hash.
            Return tCheckResponse(tPara.ui8Address, aui8Data, &H30C0, tPara.i32Timeout)
        End Function

        'DRATAREL
        Private Function tWhoAmI(ByVal tParameters As cFunctionParameters) As cDratarelMessage
            Dim aui8Data() As Byte = CType(_tProtokoll, cProtokollUABus).b1UABusWhoAMI(tParameters.ui8Address, tParameters.ui8SysbusAddress)
            ' &H3080 is the acknowledge type accepted for the identity query.
            Return tCheckResponse(tParameters.ui8Address, aui8Data, &H3080, tParameters.i32Timeout)
        End Function

#End Region

#Region "Event Functions"


        ''' <summary>
        ''' Forwards the protocol layer's progress reports to subscribers of UpdateBlocktransfer.
        ''' </summary>
        Public Sub vUpdateProgress(ByVal strText As String, ByVal d64Progress As Decimal) Handles _tProtokoll.UpdateProgress
            RaiseEvent UpdateBlocktransfer(strText, d64Progress)
        End Sub


        ''' <summary>
        ''' Returns the number in decimal text only. Glbl_EErrors_GUI_Timeout, for example, becomes
        ''' "536870916".
        ''' </summary>
        Public Function FstrGetErrorString(ByVal ui32CommErrorNr As Integer) As String
            Return ui32CommErrorNr.ToString()
        End Function

#End Region


    End Class
End Namespace
