' Builds request frames for a bus protocol and routes the replies, over an RS485 port or over
' other port types such as TCP. Each frame has an address byte, a sysbus byte, a 16-bit frame
' count, a length byte, a function byte, a frame-type group byte, the payload and two CRC bytes.
' The length byte counts everything from the function byte up to the CRC. The b1UABus builders
' assemble the whole frame, and on ports other than RS485 RemoveAddressAndChecksum drops the
' address and CRC before the write. Replies arrive byte by byte through b1Byte_Received or whole
' through vTCP_Frame_Received, which restores the serial layout; both hand the frame to
' vMessage_Received, which checks CRC and frame count, then routes on group and function to a
' handler that fills the shared _tReceivedMessage and calls vDataIncoming. A client accepts only a
' reply carrying the frame count of the latest request built, so building a new request makes any
' still-missing earlier reply fail the frame-count check.
Imports DorviMex.Port
Imports System.Net.Sockets
Imports HelperFunctions.Conversion
Imports HelperFunctions.VersionInfo.cVersioninfo
Imports HelperFunctions.CRC
Imports ODLibrary.OD.cODDescription

Namespace Protokoll
    ''' <summary>
    ''' tPort, b1AnswerExpected, _tProtokollConnectionType, vDataIncoming and b1WriteDataToPort are
    ''' used here without being declared in this file. They come through the cProtokoll chain, and
    ''' every reply handler below depends on them to decide whether to act and how to report.
    ''' </summary>
    Public Class cProtokollUABus
        Inherits cProtokoll

        ''' <summary>
        ''' The one message object reused for every reply. vMessage_Received overwrites its
        ''' telegram, the handlers set its type and values, and vInitInputBuffer clears it before
        ''' each request, so at any moment it describes only the most recent frame.
        ''' </summary>
        Private _tReceivedMessage As cProtokollMessageUABus
        ''' <summary>
        ''' Serial receive buffer. BUFFERSIZE is 300 and VB uses it as the upper bound, so the array
        ''' holds 301 bytes, indices 0 to 300, filled from index 0 up to i32BytesReceived.
        ''' </summary>
        Public ai8Received(BUFFERSIZE) As Byte
        ''' <summary>
        ''' Number of bytes of the current frame held in ai8Received. It is set back to 0 after each
        ''' routed frame, on buffer overflow, by vDisposeData and by vInitInputBuffer, and each of
        ''' these starts assembly at index 0 again.
        ''' </summary>
        Private i32BytesReceived As Integer = 0
        Const BUFFERSIZE As Integer = 300
        ''' <summary>
        ''' Frame count of the last request built. ui16GetNextFrameCount advances it and
        ''' bCheckReceivedFrameCount compares replies with it; b1UABusSendStartOrder takes its count
        ''' from the caller and leaves this field alone.
        ''' </summary>
        Private ui16SendFrameCount As UInt16
        ''' <summary>
        ''' Holds the flag passed with the latest write. Every write in this file passes False,
        ''' either explicitly or through the optional default of b1WriteDataToPort_Internal.
        ''' </summary>
        Private bTestFrame As Boolean = False
        Private ui16ReceivedNumberOfBytes As UInt16

        ''' <summary>
        ''' The counter starts at 0, so the first request built carries frame count 1. The
        ''' connection type passed in goes to the base constructor, while the protocol type is fixed
        ''' to UABus here. The message object created here lives as long as this instance.
        ''' </summary>
        Sub New(ByVal tProtokollType As EProtokollConnectionType, ByVal b1IsModbusTCP As Boolean)
            MyBase.New(tProtokollType) 'Call parent constructor
            Me._tReceivedMessage = New cProtokollMessageUABus
            Me.b1WaitforEOF = True
            Me._tProtokollType = EProtokollType.UABus
            Me.ui16SendFrameCount = 0
            Me.ui16ReceivedNumberOfBytes = 0
        End Sub

        ''' <summary>
        ''' Increments before returning, so successive requests carry 1, 2 and so on up to 1023,
        ''' then 0, 1 again. Every builder except b1UABusSendStartOrder calls this exactly once, so
        ''' ui16SendFrameCount always names the latest request built.
        ''' </summary>
        Private Function ui16GetNextFrameCount() As UInt16
            Me.ui16SendFrameCount += 1
            ' Wrapping at 1024 keeps the count in the range 0 to 1023, which fits in the two
            ' little frame-count bytes with room to spare; 1023 is followed by 0, not 1024.
            If Me.ui16SendFrameCount = 1024 Then Me.ui16SendFrameCount = 0
            Return ui16SendFrameCount
        End Function

        ''' <summary>
        ''' An exact match against the last count sent, with no window. Example: after a ping goes
        ''' out with count 5, a reply carrying 4, such as a late answer to the previous request,
        ''' fails here and is reported as rInvalidFrameCount instead of being routed.
        ''' </summary>
        Private Function bCheckReceivedFrameCount(ByVal ui16ReceivedFrameCount As UInt16) As Boolean
            Return ui16ReceivedFrameCount = Me.ui16SendFrameCount
        End Function

        ''' <summary>
        ''' Values of the frame-type group byte at index 6. The builders write them and
        ''' vMessage_Received routes on them; SetupEth has no case in that dispatch and so falls
        ''' into its Case Else as an invalid group.
        ''' </summary>
        Enum MsgRouter_EFrameTypeGrp_t
            PingModule = &H1
            OD_EEPROM = &H2
            OD_RAM = &H3
            CMD = &H4
            CMD2 = &H8
            SetupEth = &H6
            SwProg = &H7
            UserMgmt = &H30
            IO = &H60
            Invalid = &HFF
        End Enum

        'overrides the protocol class
        Public Overrides Sub vDisposeData()
            ' Only the count is reset; the buffer bytes stay and are overwritten by the next
            ' frame, since b1Byte_Received reads only positions below i32BytesReceived.
            Me.i32BytesReceived = 0
        End Sub

        'overrides the protocol class
        Public Overrides Sub vTCP_Frame_Received(ByVal Telegramm() As Byte, ByVal tTCPClient As TcpClient)
            ' The frame arrives whole rather than byte by byte. Off RS485 it gets an address byte
            ' of 255 in front and a CRC computed over the new array at the end, giving the same
            ' positions the serial path has, so vMessage_Received and every handler can index
            ' fields identically for both transports.
            Me.vMessage_Received(Me.AddAddressAndChecksum(Telegramm))
        End Sub

        'overrides the protocol class
        Public Overrides Function b1Byte_Received(ByVal i8Inp As Byte) As Boolean

            ' Is our buffer full?
            If (Me.i32BytesReceived > BUFFERSIZE) Then
                ' Yes - This is an error.
                ' Start with a new message.
                Me.i32BytesReceived = 0
                ' Discard rest of data
                tPort.vDiscardBuffer()
                ' Overflow returns True, the same value a completed frame returns. The byte passed
                ' in is not stored, and the port's pending input is discarded. The test is
                ' greater-than rather than greater-or-equal because index 300 is still a valid
                ' slot in the 301-byte array.
                Return True
            End If

            ' No - Get the byte into our buffer.
            ai8Received(i32BytesReceived) = i8Inp
            i32BytesReceived = i32BytesReceived + 1
            ' The length byte sits at index 4, so nothing can be decided before it has arrived;
            ' waiting for 8 bytes also guarantees the function and group bytes are present.
            If Me.i32BytesReceived >= 8 Then
                'check the current length
                Dim thisLength As Byte
                thisLength = Me.ai8Received(4)
                ' Total frame size is the length byte plus the five header bytes before the
                ' function byte, plus two CRC bytes. Example: a bare reset reply with length byte
                ' 2 completes at 2 + 5 + 2 = 9 bytes. A length byte of 0 targets 7, which this
                ' branch never sees, so such input keeps filling the buffer until the overflow
                ' reset above.
                If Me.i32BytesReceived = thisLength + 5 + 2 Then

                    ' ai8GetReceived hands over a copy of just the filled part, so the message
                    ' object keeps its own array while ai8Received is reused; vMessage_Received
                    ' sets the count back to 0 once it finishes.
                    Me.vMessage_Received(Me.ai8GetReceived)

                    Return True
                End If
            End If

            ' False means the frame is still incomplete and more bytes are needed before anything
            ' is routed.
            Return False
        End Function

        ' Internal function to access WriteDataTOPort_Internal
        Private Function b1WriteDataToPort_Internal(ByVal aui8Telegramm() As Byte, Optional ByVal bTestFrame As Boolean = False) As Boolean
            ' Me. is needed because the parameter shadows the field of the same name. No result is
            ' taken from the inherited write, so this returns True in every case, and each
            ' builder's If bWriteOK test therefore returns the built telegram.
            Me.bTestFrame = bTestFrame
            Me.b1WriteDataToPort(aui8Telegramm)
            Return True
        End Function

        ' Get one Dataset and move it to the message object
        Private Sub vMessage_Received(ByVal aui8Telegramm() As Byte)
            ' Stored first because the frame count and group tested below are read from this same
            ' message object after the assignment, and every handler works on the telegram held
            ' here.
            Me._tReceivedMessage.aui8Telegramm = aui8Telegramm

            ' A failed CRC is reported only by a client that awaits an answer. Any other receiver,
            ' including a LocalServer, goes on to the group dispatch with the frame as received,
            ' because the Else branch below is empty.
            If b1CheckCRC(aui8Telegramm) = False Then 'checksum is wrong
                If Me.b1AnswerExpected = True And Me._tProtokollConnectionType = EProtokollConnectionType.Client Then
                    'discard message and restart listener
                    Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalidChecksum
                    ' The consumer learns of the bad checksum through vDataIncoming; the count is
                    ' then reset so the next byte starts a new frame, and Exit Sub skips the
                    ' dispatch entirely.
                    Me.vDataIncoming()
                    Me.i32BytesReceived = 0
                    Exit Sub
                Else    'situation with BDM cm-update request
                End If

            Else    ' Checksum ok, go ahead
                ' Only a client compares frame counts. Other connection types skip the comparison
                ' and go straight to the group dispatch once the CRC matches.
                If (Me._tProtokollConnectionType = EProtokollConnectionType.Client) Then
                    ' Check only incoming answers for the correct Framecount
                    If Not Me.bCheckReceivedFrameCount(Me._tReceivedMessage.ui16FrameCount) Then
                        ' The mismatch is reported like a bad checksum: the message type says why,
                        ' vDataIncoming is called, and no handler sees the frame.
                        Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalidFrameCount
                        Me.vDataIncoming()
                        Me.i32BytesReceived = 0
                        Exit Sub
                    End If
                End If
            End If

            'check FrameType
            Select Case Me._tReceivedMessage.eFrameTypeGroup
                'Commands
                Case MsgRouter_EFrameTypeGrp_t.PingModule
                    Me.vMessage_Received_Ping(aui8Telegramm)

                ' EEPROM and RAM groups share one handler. On the request side the group only
                ' records whether a write is permanent, and replies are decoded the same way
                ' either way.
                Case MsgRouter_EFrameTypeGrp_t.OD_EEPROM, MsgRouter_EFrameTypeGrp_t.OD_RAM
                    Me.vMessage_Received_OD(aui8Telegramm)

                ' Both commander groups go to one handler, which reads byte 6 again to choose
                ' between its basic and advanced function tables.
                Case MsgRouter_EFrameTypeGrp_t.CMD, MsgRouter_EFrameTypeGrp_t.CMD2
                    Me.vMessage_Received_Commander(aui8Telegramm)

                Case MsgRouter_EFrameTypeGrp_t.IO
                    Me.vMessage_Received_IO(aui8Telegramm)

                Case MsgRouter_EFrameTypeGrp_t.SwProg
                    Me.vMessage_Received_Prog(aui8Telegramm)

                Case MsgRouter_EFrameTypeGrp_t.UserMgmt
                    Me.vMessage_Received_UserManagement(aui8Telegramm)

                ' Group &HFF goes to the general NAK handler, which expects an error count at byte
                ' 7 followed by that many bytes.
                Case MsgRouter_EFrameTypeGrp_t.Invalid
                    ' If we are waiting for an answer then send back NAK
                    If Me.b1AnswerExpected = True And Me._tProtokollConnectionType = EProtokollConnectionType.Client Then
                        Me.vUABusGeneral_NAK(aui8Telegramm)
                    End If

                ' Any group without a case, SetupEth among them, is treated as invalid, which also
                ' discards pending port data; a non-client or a client not awaiting an answer
                ' ignores it.
                Case Else   ' Invalid function requested
                    If Me.b1AnswerExpected = True And Me._tProtokollConnectionType = EProtokollConnectionType.Client Then
                        Me.vUABusGeneral_Invalid(aui8Telegramm)
                    End If
            End Select

            ' Starting a new message.
            Me.i32BytesReceived = 0

        End Sub

#Region "Pingmessages"
        ''' <summary>
        ''' Acts only for a client awaiting an answer; otherwise the frame is dropped without
        ''' calling vDataIncoming. Replies use the request's function code shifted up one nibble:
        ''' b1UABusPing sends &amp;H1 and gets &amp;H10 or NAK &amp;H11, b1UABusGetVersionInfo sends
        ''' &amp;H2 and gets &amp;H20 or &amp;H21.
        ''' </summary>
        Private Sub vMessage_Received_Ping(ByVal aui8Telegramm() As Byte)
            If Not Me.b1AnswerExpected = True Then Exit Sub 'its not a server
            If Not Me._tProtokollConnectionType = EProtokollConnectionType.Client Then Exit Sub

            Dim ui8Function As Byte = aui8Telegramm(5)
            Select Case ui8Function
                Case &H10   'ping ACK
                    Me.vUABusPing_ACK(aui8Telegramm)
                Case &H20   'GetVersionInformation
                    Me.vUABusGetVersionInfo_Answer(aui8Telegramm)

                Case &H11, &H21
                    Me.vUABusGeneral_NAK(aui8Telegramm)

                Case Else '(&H12, &H13, &H14, &H15, &H16, &H17, &H18, &H19, &H1A, &H1B, &H1C, &H1D, &H1E, &H1F)
                    Me.vUABusGeneral_Invalid(aui8Telegramm)
            End Select
            Exit Sub

        End Sub
#End Region

#Region "OD Access"
        ''' <summary>
        ''' NAKs here go to vUABusODGeneral_NAK rather than the general NAK handler, because an OD
        ''' NAK keeps its error count at byte 10 and its bytes from 11, behind the index and
        ''' subindex positions.
        ''' </summary>
        Private Sub vMessage_Received_OD(ByVal aui8Telegramm() As Byte)
            If Not Me.b1AnswerExpected = True Then Exit Sub 'its not a server
            If Not Me._tProtokollConnectionType = EProtokollConnectionType.Client Then Exit Sub

            ' Byte 5 of a reply is the request's function code shifted up one nibble, with low
            ' nibble 0 for ACK and 1 for NAK. The OD read request &H1 is answered with &H10 or
            ' &H11, the write &H2 with &H20 or &H21, the read of all subindexes &H5 with &H50 or
            ' &H51, the write of all subindexes &HA with &HA0 or &HA1.
            Dim ui8Function As Byte = aui8Telegramm(5)
            Select Case ui8Function
                Case &H10   'OD Single ReadACK
                    Me.vUABusSingleObjectRead_Answer(aui8Telegramm)
                Case &H20   'OD Single Write
                    Me.vUABusSingleObjectWrite_ACK(aui8Telegramm)
                Case &HA0   'OD Single Write all subindexes
                    Me.vUABusSingleObjectWriteAllSubIndex_ACK(aui8Telegramm)
                Case &H50   'OD Read all subindexes ACK
                    Me.vUABusSingleObjectAllSubIndexRead_Answer(aui8Telegramm)

                Case &H11, &H21, &H51, &HA1   'NAK
                    Me.vUABusODGeneral_NAK(aui8Telegramm)

                Case Else '(&H12, &H13, &H14, &H15, &H16, &H17, &H18, &H19, &H1A, &H1B, &H1C, &H1D, &H1E, &H1F)
                    Me.vUABusGeneral_Invalid(aui8Telegramm)
            End Select
            Exit Sub

        End Sub
#End Region

#Region "Commander messages"
        ''' <summary>
        ''' Unlike the other handlers this one tests byte 6 itself. A frame whose byte 6 is neither
        ''' CMD nor CMD2 matches neither branch and returns without calling vDataIncoming, so the
        ''' consumer is not notified.
        ''' </summary>
        Private Sub vMessage_Received_Commander(ByVal aui8Telegramm() As Byte)
            If Not Me.b1AnswerExpected = True Then Exit Sub 'its not a server
            If Not Me._tProtokollConnectionType = EProtokollConnectionType.Client Then Exit Sub


            Dim ui8Commander As Byte
            Dim ui8Function As Byte
            ui8Commander = aui8Telegramm(6)
            ui8Function = aui8Telegramm(5)

            ' Basic commander replies follow the nibble shift of the requests built below: reset
            ' &H1 gives &H10, default &H2 gives &H20, file open &H7 gives &H70, file write &H8
            ' gives &H80 for both the old and the Ext form, file close &H9 gives &H90 and fault
            ' reset &HC gives &HC0. The codes ending in 1 are NAKs.
            If ui8Commander = MsgRouter_EFrameTypeGrp_t.CMD Then 'Commander Basic
                Select Case ui8Function
                    Case &H10   'Reset ACK
                        Me.vUABusReset_ACK(aui8Telegramm)
                    Case &H20   'Default ACK
                        Me.vUABusDefault_ACK(aui8Telegramm)
                    Case &H70   'File Open
                        Me.vUABusFileOpen_ACK(aui8Telegramm)
                    Case &H80   'File Write
                        Me.vUABusFileWrite_ACK(aui8Telegramm)
                    Case &H90   'File Close
                        Me.vUABusFileClose_ACK(aui8Telegramm)
                    Case &HC0   'FaultReset
                        Me.vUABusFaultReset_ACK(aui8Telegramm)

                    Case &H11, &H21, &H31, &H51, &H71, &H81, &H91, &HA1, &HB1, &HC1, &HD1, &HE1   'NAK
                        Me.vUABusGeneral_NAK(aui8Telegramm)

                    Case Else '(&H12, &H13, &H14, &H15, &H16, &H17, &H18, &H19, &H1A, &H1B, &H1C, &H1D, &H1E, &H1F)
                        Me.vUABusGeneral_Invalid(aui8Telegramm)
                End Select

            ElseIf ui8Commander = MsgRouter_EFrameTypeGrp_t.CMD2 Then 'Commander Advanced
                ' b1UABusSimulateModel sends function &H1 in group CMD2, so its ACK is &H10; the
                ' NAK list accepts &H11, &HC1 and &HD1.
                Select Case ui8Function
                    Case &H10   'Simulate model ACK
                        Me.vUABusSimulateModel_ACK(aui8Telegramm)

                    Case &H11, &HC1, &HD1   'NAK
                        Me.vUABusGeneral_NAK(aui8Telegramm)

                    Case Else '(&H12, &H13, &H14, &H15, &H16, &H17, &H18, &H19, &H1A, &H1B, &H1C, &H1D, &H1E, &H1F)
                        Me.vUABusGeneral_Invalid(aui8Telegramm)
                End Select

            End If
            Exit Sub

        End Sub
#End Region

#Region "IO Functions"

        ''' <summary>
        ''' IO replies have no success case: only &amp;H11 and &amp;H51 are recognised, both as
        ''' NAKs, and every other function code, an ACK included, is reported as invalid.
        ''' </summary>
        Private Sub vMessage_Received_IO(ByVal aui8Telegramm() As Byte)
            If Not Me.b1AnswerExpected = True Then Exit Sub 'its not a server
            If Not Me._tProtokollConnectionType = EProtokollConnectionType.Client Then Exit Sub

            Dim ui8Function As Byte = aui8Telegramm(5)
            Select Case ui8Function

                Case &H51   'NAK
                    Me.vUABusGeneral_NAK(aui8Telegramm)

                Case &H11   'NAK
                    Me.vUABusGeneral_NAK(aui8Telegramm)

                Case Else '(&H12, &H13, &H14, &H15, &H16, &H17, &H18, &H19, &H1A, &H1B, &H1C, &H1D, &H1E, &H1F)
                    Me.vUABusGeneral_Invalid(aui8Telegramm)
            End Select
            Exit Sub

        End Sub
#End Region

#Region "UserManagementmessages"
        ''' <summary>
        ''' Request and reply pairs: login &amp;H1 and &amp;H10, logout &amp;H9 and &amp;H90,
        ''' who-am-I &amp;H8 and &amp;H80, get key &amp;HB and &amp;HB0, reset admin password
        ''' &amp;HC and &amp;HC0. Each NAK code is its reply code plus 1.
        ''' </summary>
        Private Sub vMessage_Received_UserManagement(ByVal aui8Telegramm() As Byte)
            If Not Me.b1AnswerExpected = True Then Exit Sub 'its not a server
            If Not Me._tProtokollConnectionType = EProtokollConnectionType.Client Then Exit Sub

            Dim ui8Function As Byte = aui8Telegramm(5)
            Select Case ui8Function
                Case &H10   'Login ACK
                    Me.vUABusLogin_Answer(aui8Telegramm)
                Case &H90   'Logout ACK
                    Me.vUABusLogout_Answer(aui8Telegramm)
                Case &HB0   'get Key ACK
                    Me.vUABusGetKey_Answer(aui8Telegramm)
                Case &HC0   'resetAdminPW ACK
                    Me.vUABusResetAdminPW_Answer(aui8Telegramm)
                Case &H80   'WhoAmI ACK
                    Me.vUABusWhoAmI_Answer(aui8Telegramm)

                Case &H11, &H81, &H91, &HB1, &HC1 'NAK
                    Me.vUABusGeneral_NAK(aui8Telegramm)

                Case Else '(&H12, &H13, &H14, &H15, &H16, &H17, &H18, &H19, &H1A, &H1B, &H1C, &H1D, &H1E, &H1F)
                    Me.vUABusGeneral_Invalid(aui8Telegramm)
            End Select
            Exit Sub

        End Sub
#End Region

#Region "Programming of VRU-Devices"
        ''' <summary>
        ''' The only handler that also serves a LocalServer. A client awaiting an answer gets the
        ''' shifted reply codes of its own requests, while a LocalServer receives the unshifted
        ''' codes &amp;H6 and &amp;H7, the same values as BL_INDBL_READY and BL_ERASE_FINISHED. Any
        ''' other case, such as a client not expecting an answer, falls through both branches with
        ''' no notification.
        ''' </summary>
        Private Sub vMessage_Received_Prog(ByVal aui8Telegramm() As Byte)
            Dim ui8Function As Byte = aui8Telegramm(5)
            If Me.b1AnswerExpected = True And Me._tProtokollConnectionType = EProtokollConnectionType.Client Then
                ' Programming command &H1 answers &H10, block send &H2 answers &H20, finish &H3
                ' answers &H30, and the Ext block send &H8 answers &H80, which shares the block
                ' send ACK handler.
                Select Case ui8Function
                    'Programming
                    Case &H10   'ProgrammingCommandAck
                        Me.vUABusProgrammingCmd_ACK(aui8Telegramm)
                    Case &H20   'SendBlock_ACK
                        Me.vUABusBlockSend_ACK(aui8Telegramm)
                    Case &H30   'FinishProgramming_ACK
                        Me.vUABusFinishProgramming_ACK(aui8Telegramm)
                    Case &H80   'SendExtBlock_ACK
                        Me.vUABusBlockSend_ACK(aui8Telegramm)

                    Case &H31, &H11, &H21, &H81   ' NAK
                        Me.vUABusGeneral_NAK(aui8Telegramm)

                    Case Else    ' Invalid function requested
                        Me.vUABusGeneral_Invalid(aui8Telegramm)
                End Select

            ElseIf Me._tProtokollConnectionType = EProtokollConnectionType.LocalServer _
                            Then 'simulated module receives menssage
                Select Case ui8Function
                    'Programming
                    Case &H6    'Startmessage
                        Me.vUABusReceivedStartMessage(aui8Telegramm)
                    Case &H7    'Flash Erased
                        Me.vUABusReceivedFlashErased(aui8Telegramm)

                    Case Else    ' Invalid function requested
                        Me.vUABusGeneral_Invalid(aui8Telegramm)
                End Select

            End If

        End Sub

#End Region

        ''' <summary>
        ''' On RS485 the frame goes out exactly as built; on any other port type the address byte
        ''' and the two trailing CRC bytes are dropped. Example: a 9-byte reset frame becomes 6
        ''' bytes, original indices 1 to 6, so the sysbus byte leads and the length byte moves to
        ''' index 3.
        ''' </summary>
        Private Function RemoveAddressAndChecksum(ByVal telegramm As Byte()) As Byte()
            If Me.tPort.tPortType = EPortType.RS485 Then
                Return telegramm
            End If

            Dim aui8NewTel(telegramm.Length - 4) As Byte

            'Remove AddressByte
            For i = 0 To telegramm.Length - 4
                aui8NewTel(i) = telegramm(i + 1)
            Next
            Return aui8NewTel
        End Function

        ''' <summary>
        ''' The reverse step for incoming whole frames: the new array has three more slots, the
        ''' frame is shifted to start at index 1, index 0 becomes 255 and the last two slots take a
        ''' fresh CRC. Example: a 6-byte frame becomes 9 bytes with the length byte back at index 4.
        ''' </summary>
        Private Function AddAddressAndChecksum(ByVal telegramm As Byte()) As Byte()
            If Me.tPort.tPortType = EPortType.RS485 Then
                Return telegramm
            End If

            'Add AddressByte and ChecksumBytes
            Dim aui8CheckSum() As Byte
            Dim aui8NewTel(telegramm.Length + 2) As Byte
            'put message from 1 postion on
            For i = 0 To telegramm.Length - 1
                aui8NewTel(i + 1) = telegramm(i)
            Next
            aui8NewTel(0) = 255  'Fill in header
            ' The same call with the same arguments as every builder and b1CheckCRC, made while
            ' the last two slots still hold 0, just as the builders do.
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8NewTel, 65535, True)
            aui8NewTel(aui8NewTel.Length - 2) = aui8CheckSum(0)
            aui8NewTel(aui8NewTel.Length - 1) = aui8CheckSum(1)
            Return aui8NewTel
        End Function

        'BlinkCan starts the module
        Private Sub vUABusReceivedStartMessage(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Length As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            ' The values are the payload after function and group, the length byte minus 2 bytes
            ' from index 7. The frame counts as valid only when the stored telegram is exactly 75
            ' bytes, that is length byte 68 with 66 value bytes at indices 7 to 72; any other
            ' size, or an exception such as a length byte below 2 overflowing CByte, leaves
            ' bCreateOK False.
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                'get the Length
                ui8Length = CByte(Telegramm(4) - 2)
                ReDim aui8Values(ui8Length - 1)
                For i = 0 To ui8Length - 1
                    aui8Values(i) = Telegramm(7 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                'check for bigger length
                If Me._tReceivedMessage.aui8Telegramm.Length = 75 Then
                    bCreateOK = True
                End If
            Catch ex As Exception
            End Try

            ' On failure the type becomes rInvalid and the port buffer is discarded, but
            ' vDataIncoming is not called, so the consumer only sees valid start messages.
            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
            End If

        End Sub

        'For BDM with Ethernet, the commander starts sends this command to start the programming
        Public Function b1UABusSendStartOrder(ByVal ui8Adress As Byte, _
                    ByVal ui16FrameCount As UInt16, _
                    ByVal ui8Device As Byte, _
                    ByVal ui32Command As UInt32) As Boolean
            ' Differs from the other builders: the caller supplies the frame count, the sysbus
            ' byte is fixed at 0, vInitInputBuffer is not called, and the result is the write's
            ' Boolean rather than the frame. Length 8 covers function &H60, group, device, the
            ' fixed &H4 byte and four command bytes, 8 + 7 = 15 bytes in all.
            Dim aui8CheckSum() As Byte
            Dim aui8Telegramm(14) As Byte
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = &H0
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 8            'length
            aui8Telegramm(5) = &H60         'SW Command, Type 7
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.SwProg
            aui8Telegramm(7) = ui8Device            '7

            ' The same fixed &H4 that b1UABusProgrammingCmd and b1UABusFinishProgramming write at
            ' index 8, ahead of their four parameter bytes.
            aui8Telegramm(8) = &H4
            aui8Telegramm(9) = ui8LowByte(ui16LowWord(ui32Command))
            aui8Telegramm(10) = ui8HighByte(ui16LowWord(ui32Command))
            aui8Telegramm(11) = ui8LowByte(ui16HighWord(ui32Command))
            aui8Telegramm(12) = ui8HighByte(ui16HighWord(ui32Command))

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(13) = aui8CheckSum(0)
            aui8Telegramm(14) = aui8CheckSum(1)
            Return b1WriteDataToPort_Internal(Me.RemoveAddressAndChecksum(aui8Telegramm), False)
        End Function

        'BlinkCan answers with this if the programminmemory is erased for programming
        Private Sub vUABusReceivedFlashErased(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Length As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            ' Exactly one value byte is taken from index 7, and the frame is valid only as a
            ' 10-byte telegram, a length byte of 3 for function, group and that byte. Other sizes
            ' set rInvalid and discard the port buffer without notifying, as for the start
            ' message.
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                ui8Length = 1
                ReDim aui8Values(ui8Length - 1)
                For i = 0 To ui8Length - 1
                    aui8Values(i) = Telegramm(7 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                If Me._tReceivedMessage.aui8Telegramm.Length = 10 Then
                    bCreateOK = True
                End If
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
            End If
        End Sub

#Region "Pursuant"

#Region "General NAK"
        ''' <summary>
        ''' Reads an error payload of a count at index 7 followed by that many bytes. The type stays
        ''' rValid, so a NAK differs from an ACK only by the function code kept in the telegram. A
        ''' count of 0 gives an empty array; a count reaching past the frame throws, is caught, and
        ''' the frame is reported as rInvalid after the port buffer is discarded and the count
        ''' reset.
        ''' </summary>
        Private Sub vUABusGeneral_NAK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Value As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                ui8Value = Telegramm(7)
                'Resize the byte-array
                ReDim aui8Values(ui8Value - 1)
                'put values in new array
                For i = 0 To ui8Value - 1
                    aui8Values(i) = Telegramm(8 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "General Invalid"
        ''' <summary>
        ''' Used for unknown function codes and, for a client, unknown groups. It discards pending
        ''' port data and resets the count before notifying, so the consumer is told and the next
        ''' frame assembles from index 0.
        ''' </summary>
        Private Sub vUABusGeneral_Invalid(ByVal Telegramm() As Byte)
            Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
            Me.tPort.vDiscardBuffer()
            Me.vDisposeData()
            Me.vDataIncoming()
        End Sub
#End Region

#Region "OD NAK"
        ''' <summary>
        ''' Same handling as the general NAK, but the error count sits at index 10 and its bytes
        ''' start at 11, matching the OD reply layout read by vUABusSingleObjectRead_Answer.
        ''' </summary>
        Private Sub vUABusODGeneral_NAK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Value As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                ui8Value = Telegramm(10)
                'Resize the byte-array
                ReDim aui8Values(ui8Value - 1)
                'put values in new array
                For i = 0 To ui8Value - 1
                    aui8Values(i) = Telegramm(11 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "OD Single Object Read Subindex N"

        ' Single Object (Active Parameter) Read Object with Subindex
        ' Request: &H1
        ' Answer: &H10
        Public Function b1UABusSingleObjectRead(ByVal ui8Adress As Byte, ByVal ui16Index As UInt16, _
                            ByVal ui8SubIndex As Byte, ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Twelve bytes: five header bytes, a length of 5 for function &H1, group, index low,
            ' index high and subindex, then two CRC bytes, 5 + 7 = 12. The read always uses the
            ' OD_RAM group.
            Dim aui8Telegramm(11) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 5            'length
            aui8Telegramm(5) = &H1          'OD Read Request
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.OD_RAM          'OD Read with index
            aui8Telegramm(7) = ui8LowByte(ui16Index)
            aui8Telegramm(8) = ui8HighByte(ui16Index)
            aui8Telegramm(9) = ui8SubIndex

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(10) = aui8CheckSum(0)
            aui8Telegramm(11) = aui8CheckSum(1)
            ' Cleared after the frame is built and before it is written, so the reply assembles
            ' from index 0 into an empty message object; leftover bytes would move the reply's
            ' length byte away from index 4 and break the size test in b1Byte_Received. Every
            ' builder below except b1UABusSendStartOrder follows this order.
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            ' Because b1WriteDataToPort_Internal returns True in every case, this returns the full
            ' 12-byte frame with address and CRC, even where only 9 bytes were written to a
            ' non-RS485 port. The other builders return their frames the same way.
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Count at index 10, values from index 11, behind the three positions that carry index and
        ''' subindex in the request. The failure path omits vDisposeData; vMessage_Received resets
        ''' the count right after the handler anyway.
        ''' </summary>
        Private Sub vUABusSingleObjectRead_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Length As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                'get the Length
                ui8Length = Telegramm(10)
                ReDim aui8Values(ui8Length - 1)
                For i = 0 To ui8Length - 1
                    aui8Values(i) = Telegramm(11 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "OD Single Object Write Subindex N"
        ' ODWriteSingleObject with Subindex
        ' Request: &H2
        ' Reply: &H20
        Public Function b1UABusSingleObjectWrite(ByVal ui8Adress As Byte, ByVal ui16Index As UInt16, _
                                                 ByVal ui8SubIndex As Byte, ByVal aui8Values() As Byte, _
                                                 ByVal ui8SysbusAdr As Byte, Optional ByVal bPermanent As Boolean = False) As Byte()
            ' The frame is 13 + n bytes for n values: header 5, length 6 + n for function &H2,
            ' group, index low and high, subindex, count and values, CRC 2. Example: 4 values give
            ' length byte 10, values at 11 to 14 and CRC at 15 and 16. CByte(6 + n) throws
            ' OverflowException for n above 249, before anything is sent.
            Dim aui8CheckSum() As Byte
            'define the size of the Telegramm, dependent of the size of the values
            Dim aui8Telegramm(12 + aui8Values.Count) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(6 + aui8Values.Count)          'length
            aui8Telegramm(5) = &H2                  ' Commandtype &H2 = OD Write
            ' bPermanent only changes the group byte, OD_EEPROM for a permanent write and OD_RAM
            ' otherwise; both groups reach the same reply handler in vMessage_Received.
            If bPermanent Then
                aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.OD_EEPROM              'OD Write with index permanent
            Else
                aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.OD_RAM              'OD Write with index with index
            End If
            aui8Telegramm(7) = ui8LowByte(ui16Index)
            aui8Telegramm(8) = ui8HighByte(ui16Index)
            aui8Telegramm(9) = ui8SubIndex
            aui8Telegramm(10) = CByte(aui8Values.Count)
            For i = 0 To aui8Values.Count - 1
                aui8Telegramm(11 + i) = aui8Values(i)
            Next
            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(11 + aui8Values.Count) = aui8CheckSum(0)
            aui8Telegramm(12 + aui8Values.Count) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' The Try holds only the type assignment, so the reply is accepted as rValid without
        ''' reading any payload; aui8Values is not set here and keeps whatever the clearing before
        ''' the request left.
        ''' </summary>
        Private Sub vUABusSingleObjectWrite_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "OD Single Object Write all Subindexes"
        ' ODWriteSingleObject all Subindexes
        ' Request: &HA0
        ' Reply: &HA0
        Public Function b1UABusSingleObjectWriteAllSubIndex(ByVal ui8Adress As Byte, ByVal ui16Index As UInt16, _
                                                            ByVal aui8Values() As Byte, _
                                                            ByVal ui8SysbusAdr As Byte, Optional ByVal bPermanent As Boolean = False) As Byte()
            ' 12 + n bytes: length 5 + n for function &HA, group, index low and high, count and
            ' values. With no subindex byte the count moves to 9 and values start at 10. Example:
            ' 6 values give length byte 11 and CRC at 16 and 17.
            Dim aui8CheckSum() As Byte
            'define the size of the Telegramm, dependent of the size of the values
            Dim aui8Telegramm(11 + aui8Values.Count) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(5 + aui8Values.Count)          'length
            aui8Telegramm(5) = &HA                  ' Commandtype &HA = OD Write All Subindex
            If bPermanent Then
                aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.OD_EEPROM              'OD Write all subindex permanent
            Else
                aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.OD_RAM              'OD Write all subindex with index
            End If
            aui8Telegramm(7) = ui8LowByte(ui16Index)
            aui8Telegramm(8) = ui8HighByte(ui16Index)
            aui8Telegramm(9) = CByte(aui8Values.Count)
            For i = 0 To aui8Values.Count - 1
                aui8Telegramm(10 + i) = aui8Values(i)
            Next
            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(10 + aui8Values.Count) = aui8CheckSum(0)
            aui8Telegramm(11 + aui8Values.Count) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusSingleObjectWriteAllSubIndex_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "OD Read All Subindex"

        ' Single Object (Active Parameter) Read all Subindexes of an object
        ' Request: &H5
        Public Function b1UABusSingleObjectAllSubIndexRead(ByVal ui8Adress As Byte, ByVal ui16Index As UInt16, _
                                                           ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Eleven bytes: length 4 for function &H5, group OD_RAM and the two index bytes; no
            ' subindex is sent because all of them are read.
            Dim aui8Telegramm(10) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 4            'length
            aui8Telegramm(5) = &H5          'OD All Subindex Read Request
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.OD_RAM          'OD Read with index
            aui8Telegramm(7) = ui8LowByte(ui16Index)
            aui8Telegramm(8) = ui8HighByte(ui16Index)

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(9) = aui8CheckSum(0)
            aui8Telegramm(10) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike the single read there is no count byte; the number of values follows from the
        ''' length byte. Example: length byte 12 gives 8 values at indices 9 to 16, with the CRC at
        ''' 17 and 18.
        ''' </summary>
        Private Sub vUABusSingleObjectAllSubIndexRead_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Length As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                ' The values fill the frame from byte 9 to the CRC: the length byte less function,
                ' group and the two index bytes.
                ui8Length = Telegramm(4) - 4
                ReDim aui8Values(ui8Length - 1)
                For i = 0 To ui8Length - 1
                    aui8Values(i) = Telegramm(9 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "Reset"
        ' Commander reset
        ' Request: &H10
        ' Answer: &H10
        Public Function b1UABusReset(ByVal ui8Adress As Byte, ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Nine bytes with no payload: length 2 covers only function &H1 and group CMD.
            Dim aui8Telegramm(8) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 2            'length
            aui8Telegramm(5) = &H1          ' Commandtype 1 = Commander basic, 9 = Commander Advanced
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD          ': Reset

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(7) = aui8CheckSum(0)
            aui8Telegramm(8) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusReset_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "Default"
        ' Commander Default
        ' Request: &H20
        ' Answer: &H10
        Public Function b1UABusDefault(ByVal ui8Adress As Byte, _
                                        ByVal ui16ObjectType As UInt16, _
                                        ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Eleven bytes: length 4 for function &H2, group CMD and the two object-type bytes at
            ' 7 and 8.
            Dim aui8Telegramm(10) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 4            'length
            aui8Telegramm(5) = &H2          ' Commandtype 2 = Commander Medium
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD          ': Default
            aui8Telegramm(7) = ui8LowByte(ui16ObjectType)
            aui8Telegramm(8) = ui8HighByte(ui16ObjectType)

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(9) = aui8CheckSum(0)
            aui8Telegramm(10) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusDefault_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "FaultReset"
        ' Commander FaultReset
        ' Request: &HC0
        ' Answer: &H10
        Public Function b1UABusFaultReset(ByVal ui8Adress As Byte, _
                                          ByVal ui8SysbusAdr As Byte, _
                                          ByVal ui8Axis As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Ten bytes: length 3 for function &HC, group CMD and the single axis byte at index 7.
            Dim aui8Telegramm(9) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 3            'length
            aui8Telegramm(5) = &HC          ': FaultReset
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD          ': Write (no subindex)

            aui8Telegramm(7) = ui8Axis      'LSB = axis 1, MSB = axis 2

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(8) = aui8CheckSum(0)
            aui8Telegramm(9) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusFaultReset_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "Ping"
        ' Pingmodule
        ' Request: &H1
        ' Answer: &H10
        Public Function b1UABusPing(ByVal ui8Adress As Byte, _
                                    ByVal ui8SysbusAdr As Byte, _
                                    ByVal ui16Blinktime As UInt16) As Byte()
            Dim aui8CheckSum() As Byte
            ' Eleven bytes: length 4 for function &H1, group PingModule and the two blink-time
            ' bytes at 7 and 8.
            Dim aui8Telegramm(10) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 4            'length
            aui8Telegramm(5) = &H1          ': Ping
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.PingModule            ':
            aui8Telegramm(7) = ui8LowByte(ui16Blinktime)
            aui8Telegramm(8) = ui8HighByte(ui16Blinktime)

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(9) = aui8CheckSum(0)
            aui8Telegramm(10) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' One block of a ping reply as split by vUABusPing_ACK: number, data type, value length
        ''' and the raw value bytes. The properties interpret the value bytes from offset 0 through
        ''' cConvert, and the caller picks the property by block number, not by eDatatype.
        ''' </summary>
        Public Class cPingBlock
            Public ui8BlockNr As Byte
            Public ui8Length As Byte
            Public aui8Value() As Byte
            Public eDatatype As OD_EDataType_t

            Public ReadOnly Property strValue() As String
                Get
                    Return cConvert.strBytesToAscii(Me.aui8Value, 0, 0)
                End Get
            End Property

            Public ReadOnly Property ui32Value() As UInt32
                Get
                    Return cConvert.ui32BytesToUInt(Me.aui8Value, 0)
                End Get
            End Property

            Public ReadOnly Property ui16Value() As UInt16
                Get
                    Return cConvert.ui16BytesToUShort(Me.aui8Value, 0)
                End Get
            End Property

            Public ReadOnly Property ui8Value() As Byte
                Get
                    ' Only this accessor checks for a missing or empty value array, returning 0;
                    ' the other properties pass the array straight to cConvert.
                    If Not Me.aui8Value Is Nothing Then
                        If Me.aui8Value.Count > 0 Then
                            Return Me.aui8Value(0)
                        End If
                    End If
                    Return CByte(0)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Result of parsing a ping reply, stored in AdditionalInfo of the message object. Fields
        ''' whose block number is absent from the reply keep their defaults: 0, Nothing, or the
        ''' fresh cVersion and cCustomer objects created here.
        ''' </summary>
        Public Class cPingInfo

            Public strRAWData As String ' RAW byte data of ping message

            ' Parsed data
            ' (n) means new field
            Public ui32DeviceID As UInt32 ' (n) Device ID
            Public strSerialNumber As String ' (n) Serial Number
            Public strPartNumber As String
            Public strDeviceName As String ' (n) Device Name
            Public strAxisName As String
            Public ui32ModuleID_FCU As UInt32 ' (n) FCU Module ID
            Public ui32ModuleID_CM As UInt32  ' (n) CM Module ID
            Public ui32ModuleID_IO As UInt32  ' (n) IO Module ID
            Public ui32ModuleID_SEM As UInt32 ' (n) SEM Module ID
            Public ui32ModuleID_EncA As UInt32
            Public ui32ModuleID_Enc1 As UInt32 ' (n) Encoder 1 Module ID
            Public ui32ModuleID_Enc2 As UInt32 ' (n) Encoder 2 Module ID
            Public ui32ModuleID_BDM As UInt32 ' (n) BDM Module ID
            Public tVersion As New cVersion
            Public tCustomer As New cCustomer
            Public tCustomerVersion As New cVersion
            Public strSoftwareVersion As String
            Public aui8Capabilites() As Byte ' (n) Byte Array representing the supported communication- and application capabilities
            Public ui32SEM_SwMagic As UInt32      ' Only for SEM modules
            Public tSEM_SwVersion As New cVersion ' Only for SEM modules

            ''' <summary>
            ''' Block numbers as they appear at offset 0 of each ping block; vUABusPing_ACK maps
            ''' each to one field of cPingInfo.
            ''' </summary>
            Public Enum OD_EPingsblock_t
                ' - DeviceID: 4 Bytes Length
                OD_EPingsblock_DeviceID = 0
                ' - Serial Number: 8 Bytes Length
                OD_EPingsblock_Serialnumber = 1
                ' - Partnumber: 80 Bytes Length
                OD_EPingsblock_Partnumber = 2
                ' - Devicename: 80 Bytes Length
                OD_EPingsblock_DeviceName = 3
                ' - AxisName: 80 Bytes Length
                OD_EPingsblock_AxisName = 4
                ' - ModuleID FCU: 4 Bytes
                OD_EPingsblock_ModuleID_FCU = 5
                ' - ModuleID CM: 4 Bytes
                OD_EPingsblock_ModuleID_CM = 6
                ' - ModuleID IO: 4 Bytes
                OD_EPingsblock_ModuleID_IO = 7
                ' - ModuleID SEM: 4 Bytes
                OD_EPingsblock_ModuleID_SEM = 8
                ' - ModuleID Enc1: 4 Bytes
                OD_EPingsblock_ModuleID_EncA = 9

                ''' <summary>
                ''' Block 10 fills ui32ModuleID_Enc1 and block 74 fills ui32ModuleID_Enc2; 74 stands
                ''' apart from the run 0 to 18.
                ''' </summary>
                OD_EPingsblock_ModuleID_Enc = 10
                OD_EPingsblock_ModuleID_Enc2 = 74

                OD_EPingsblock_SoftwareVersion = 11
                OD_EPingsblock_SoftwareVersionCust = 12
                OD_EPingsblock_Customer = 13
                OD_EPingsblock_SoftwareVersionStr = 14
                OD_EPingsblock_ModuleID_BDM = 15

                OD_EPingblocks_Capabilities = 16

                OD_EPingblocks_SEM_SwMagic = 17
                OD_EPingblocks_SEM_SwVersion = 18
            End Enum

        End Class

        ''' <summary>
        ''' The same instance for every reply, so a reader holding it across requests sees it
        ''' cleared by the next vInitInputBuffer and refilled by the next reply.
        ''' </summary>
        Public ReadOnly Property tReceivedMessage() As cProtokollMessageUABus
            Get
                Return Me._tReceivedMessage
            End Get
        End Property

        ''' <summary>
        ''' Handles incoming Ping ACK Messages (Cmd 0x10)
        ''' </summary>
        ''' <param name="Telegramm">The byte array representing the incoming message</param>
        ''' <remarks></remarks>
        Private Sub vUABusPing_ACK(ByVal Telegramm() As Byte)

            Dim bCreateOK As Boolean = False

            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid

                Dim ui8Length As Byte

                ' The copy takes as many bytes as the length byte says, starting at index 7. The
                ' length byte also counts function and group, so the last two bytes copied are the
                ' frame's CRC. Example: length byte 20 copies indices 7 to 26 of a 27-byte frame,
                ' of which 25 and 26 are the CRC.
                ui8Length = Telegramm(4)

                Dim aui8Values(ui8Length - 1) As Byte

                For i32Counter As Integer = 0 To ui8Length - 1
                    aui8Values(i32Counter) = Telegramm(7 + i32Counter)
                Next

                ' Offset 0 of the values holds the number of ping blocks; the blocks follow back
                ' to back from offset 1.
                Dim ui8PingBlockCount As Byte = aui8Values(0)

                ' Sized by the announced count; a count larger than the blocks present makes a
                ' later read run past the values, which throws and fails the whole reply.
                Dim atPingBlocks(ui8PingBlockCount - 1) As cProtokollUABus.cPingBlock
                Dim ui8BlockStart As Byte = 1

                For i As Byte = 0 To ui8PingBlockCount - 1

                    ' Each block is laid out as number at offset 0, data type as a 4-byte integer
                    ' at offsets 1 to 4, value length at offset 5, then the value bytes from
                    ' offset 6.
                    Dim ui8BlockLength As Byte = aui8Values(ui8BlockStart + 5)
                    atPingBlocks(i) = New cProtokollUABus.cPingBlock
                    atPingBlocks(i).ui8BlockNr = aui8Values(ui8BlockStart)
                    atPingBlocks(i).eDatatype = cConvert.i32BytesToInt(aui8Values, ui8BlockStart + 1)
                    atPingBlocks(i).ui8Length = ui8BlockLength
                    ReDim atPingBlocks(i).aui8Value(ui8BlockLength - 1)

                    Array.Copy(aui8Values, ui8BlockStart + 6, _
                               atPingBlocks(i).aui8Value, 0, ui8BlockLength)

                    ' The next block starts after the 6 header bytes and the value. Example: a
                    ' first block at 1 with a 4-byte value occupies 1 to 10, so the next starts at
                    ' 11. The conversion to Byte throws once the offset passes 255, which makes
                    ' the reply rInvalid.
                    ui8BlockStart = CType(ui8BlockStart + ui8BlockLength + 6, Byte)
                Next

                ' Parse PingBlocks as defined in SchnittstellenbeschreibungFCU V2.7, Page 14
                ' The description contains some new data field, which are also built in.

                Dim tPingInfo As New cPingInfo
                ' The whole values array, including the block count and the trailing CRC bytes, is
                ' kept as text in strRAWData.
                tPingInfo.strRAWData = cConvert.strBytesToString(aui8Values, True, True, 0, -1)

                ' Blocks are matched by their own number, not by position, so their order in the
                ' reply does not matter; a number that appears twice leaves the later block's
                ' value in the field.
                For j As Byte = 0 To ui8PingBlockCount - 1
                    Select Case atPingBlocks(j).ui8BlockNr
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_DeviceID
                            tPingInfo.ui32DeviceID = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_Serialnumber
                            tPingInfo.strSerialNumber = atPingBlocks(j).strValue
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_Partnumber
                            tPingInfo.strPartNumber = atPingBlocks(j).strValue
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_DeviceName
                            tPingInfo.strDeviceName = atPingBlocks(j).strValue
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_AxisName
                            tPingInfo.strAxisName = atPingBlocks(j).strValue
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_FCU
                            tPingInfo.ui32ModuleID_FCU = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_CM
                            tPingInfo.ui32ModuleID_CM = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_IO
                            tPingInfo.ui32ModuleID_IO = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_SEM
                            tPingInfo.ui32ModuleID_SEM = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_EncA
                            tPingInfo.ui32ModuleID_EncA = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_Enc
                            tPingInfo.ui32ModuleID_Enc1 = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_Enc2
                            tPingInfo.ui32ModuleID_Enc2 = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_SoftwareVersion
                            tPingInfo.tVersion = cVersion.Parse(atPingBlocks(j).aui8Value, 0)
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_SoftwareVersionCust
                            tPingInfo.tCustomerVersion = cVersion.Parse(atPingBlocks(j).aui8Value, 0)
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_Customer
                            tPingInfo.tCustomer = cCustomer.Parse(atPingBlocks(j).aui8Value, 0)
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_SoftwareVersionStr
                            tPingInfo.strSoftwareVersion = atPingBlocks(j).strValue
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingsblock_ModuleID_BDM
                            tPingInfo.ui32ModuleID_BDM = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingblocks_Capabilities
                            tPingInfo.aui8Capabilites = atPingBlocks(j).aui8Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingblocks_SEM_SwMagic
                            tPingInfo.ui32SEM_SwMagic = atPingBlocks(j).ui32Value
                        Case cPingInfo.OD_EPingsblock_t.OD_EPingblocks_SEM_SwVersion
                            tPingInfo.tSEM_SwVersion = cVersion.Parse(atPingBlocks(j).aui8Value, 0)
                        ' Unknown block numbers are skipped without failing the reply.
                        Case Else
                            Continue For
                    End Select
                Next

                'the successfully parsed values are inserted into the "AdditionalInfo" object
                Me._tReceivedMessage.AdditionalInfo = tPingInfo

                'write values into the "value" object
                Me._tReceivedMessage.aui8Values = aui8Values
                ' Set only after parsing and both assignments have succeeded; any exception on the
                ' way leaves it False and takes the invalid path below.
                bCreateOK = True

            Catch ex As Exception

            End Try

            If bCreateOK Then
                'everything is fine with the incoming message.
                Me.vDataIncoming()
            Else
                'something went wrong with the incoming message.
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()
                Me.vDataIncoming()
            End If
        End Sub

#End Region

#Region "GetVersionInfo"
        ' Pingmodule
        ' Request: &H20
        ' Answer: &H20
        Public Function b1UABusGetVersionInfo(ByVal ui8Adress As Byte, _
                                    ByVal ui8SysbusAdr As Byte, _
                                    ByVal ui32DeviceType As UInt32) As Byte()
            Dim aui8CheckSum() As Byte
            ' Thirteen bytes: length 6 for function &H2, group PingModule and the four device-type
            ' bytes at 7 to 10.
            Dim aui8Telegramm(12) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 6            'length
            aui8Telegramm(5) = &H2          ': GetInfo
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.PingModule            ':
            aui8Telegramm(7) = ui8LowByte(ui16LowWord(ui32DeviceType))
            aui8Telegramm(8) = ui8HighByte(ui16LowWord(ui32DeviceType))
            aui8Telegramm(9) = ui8LowByte(ui16HighWord(ui32DeviceType))
            aui8Telegramm(10) = ui8HighByte(ui16HighWord(ui32DeviceType))

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(11) = aui8CheckSum(0)
            aui8Telegramm(12) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies the same span as vUABusPing_ACK, the length byte's count of bytes from index 7,
        ''' so the last two values are the frame's CRC; the bytes are handed on unparsed.
        ''' </summary>
        Private Sub vUABusGetVersionInfo_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Length As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                'get the Length
                ui8Length = Telegramm(4)
                ReDim aui8Values(ui8Length - 1)
                For i = 0 To ui8Length - 1
                    aui8Values(i) = Telegramm(7 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#End Region


#Region "Fileopertation"

#Region "File open"
        ' File Open
        ' Request: &H70
        ' Answer: &H10
        Public Function b1UABusFileOpen(ByVal ui8Adress As Byte, _
                                        ByVal strFilename As String, _
                                        ByVal ui32Filesize As UInt32, _
                                        ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' 14 + L bytes for a name of L characters: length 7 + L for function &H7, group, name
            ' length, name and four size bytes. Example: a 2-character name gives length byte 9,
            ' name length at 7, characters at 8 and 9, size at 10 to 13 and CRC at 14 and 15, 16
            ' bytes in all.
            Dim aui8Telegramm(13 + strFilename.Length) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(7 + strFilename.Length)        'Length
            aui8Telegramm(5) = &H7          'File manager
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD          ': File Open
            aui8Telegramm(7) = CByte(strFilename.Length)
            For i = 0 To strFilename.Length - 1
                ' Each character becomes one byte through Asc, so the name-length byte at 7 equals
                ' the character count; a name longer than 248 characters makes the CByte on the
                ' length byte throw before this loop.
                aui8Telegramm(8 + i) = CByte(Asc(strFilename.Chars(i)))
            Next
            aui8Telegramm(8 + strFilename.Length) = ui8LowByte(ui16LowWord(ui32Filesize))
            aui8Telegramm(9 + strFilename.Length) = ui8HighByte(ui16LowWord(ui32Filesize))
            aui8Telegramm(10 + strFilename.Length) = ui8LowByte(ui16HighWord(ui32Filesize))
            aui8Telegramm(11 + strFilename.Length) = ui8HighByte(ui16HighWord(ui32Filesize))

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(12 + strFilename.Length) = aui8CheckSum(0)
            aui8Telegramm(13 + strFilename.Length) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Reply &amp;H70; like the other bare ACK handlers it reads no payload. Its failure path
        ''' omits vDisposeData, which vMessage_Received makes up for by resetting the count
        ''' afterwards.
        ''' </summary>
        Private Sub vUABusFileOpen_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "File write oldversion"
        ' File Write
        ' Request: &H80
        ' Answer: &H20
        Public Function b1UABusFileWrite(ByVal ui8Adress As Byte, _
                                                ByVal ui32Filepos As UInt32, _
                                                ByVal aui8Data() As Byte, _
                                                ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' 14 + n bytes with a one-byte count at 11: length 7 + n for function &H8, group, four
            ' position bytes, count and data. For n above 248 CByte(6 + 1 + n) throws before
            ' anything is sent; b1UABusFileWriteExt carries larger blocks.
            Dim aui8Telegramm(13 + aui8Data.Length) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(6 + 1 + aui8Data.Length)           'Length
            aui8Telegramm(5) = &H8              'File manager
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD          ': File Write
            aui8Telegramm(7) = ui8LowByte(ui16LowWord(ui32Filepos))
            aui8Telegramm(8) = ui8HighByte(ui16LowWord(ui32Filepos))
            aui8Telegramm(9) = ui8LowByte(ui16HighWord(ui32Filepos))
            aui8Telegramm(10) = ui8HighByte(ui16HighWord(ui32Filepos))
            aui8Telegramm(11) = CByte(aui8Data.Length)
            For i = 0 To aui8Data.Length - 1
                aui8Telegramm(12 + i) = aui8Data(i)
            Next

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(12 + aui8Data.Length) = aui8CheckSum(0)
            aui8Telegramm(13 + aui8Data.Length) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function
#End Region

#Region "File write new version"

        ' File Write
        ' Request: &H80
        ' Answer: &H20
        Public Function b1UABusFileWriteExt(ByVal ui8Adress As Byte, _
                                                ByVal ui32Filepos As UInt32, _
                                                ByVal aui8Data() As Byte, _
                                                ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Same layout as b1UABusBlockSendExt: a 16-bit length split between index 4 and index
            ' 1, where the sysbus address would go, and a 16-bit data count at 11 and 12. The 0 at
            ' 13 is counted, so length is n + 9 for function, group, four position bytes, two
            ' count bytes and that 0; the frame is 16 + n bytes.
            Dim aui8Telegramm(15 + aui8Data.Length) As Byte

            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            ' Converting to UInt16 throws for data over 65535 bytes, and the sum on the next line
            ' throws once it passes 65535, that is for data over 65526 bytes.
            Dim ui16TypeCount As UInt16 = CType(aui8Data.Length, UInt16)
            Dim ui16Length As UInt16 = CType(ui16TypeCount + 9, UInt16)

            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8HighByte(ui16Length)
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = ui8LowByte(ui16Length)

            aui8Telegramm(5) = &H8      ' "file manager"
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD      ' "file write"
            aui8Telegramm(7) = ui8LowByte(ui16LowWord(ui32Filepos))
            aui8Telegramm(8) = ui8HighByte(ui16LowWord(ui32Filepos))
            aui8Telegramm(9) = ui8LowByte(ui16HighWord(ui32Filepos))
            aui8Telegramm(10) = ui8HighByte(ui16HighWord(ui32Filepos))
            aui8Telegramm(11) = ui8LowByte(ui16TypeCount)
            aui8Telegramm(12) = ui8HighByte(ui16TypeCount)
            aui8Telegramm(13) = &H0
            For i = 0 To aui8Data.Length - 1
                aui8Telegramm(14 + i) = aui8Data(i)
            Next

            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(14 + aui8Data.Length) = aui8CheckSum(0)
            aui8Telegramm(15 + aui8Data.Length) = aui8CheckSum(1)

            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))

            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function
        ''' <summary>
        ''' Handles &amp;H80, the reply to both the old and the Ext file write, since both send
        ''' function &amp;H8.
        ''' </summary>
        Private Sub vUABusFileWrite_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "File Close"
        ' File Close
        ' Request: &H90
        ' Answer: &H10
        Public Function b1UABusFileClose(ByVal ui8Adress As Byte, _
                                        ByVal ui16CRC As UInt16, _
                                        ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Eleven bytes: length 4 for function &H9, group and the two bytes of ui16CRC at 7 and
            ' 8, which are separate from the frame CRC at 9 and 10.
            Dim aui8Telegramm(10) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)

            aui8Telegramm(4) = 4            'length
            aui8Telegramm(5) = &H9          'File manager
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD          ': File Close
            aui8Telegramm(7) = ui8LowByte(ui16CRC)
            aui8Telegramm(8) = ui8HighByte(ui16CRC)

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(9) = aui8CheckSum(0)
            aui8Telegramm(10) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusFileClose_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#End Region

#Region "UserManagement"

#Region "Login"
        ' Login
        ' Request: &H10
        ' Answer: &H10
        Public Function b1UABusLogin(ByVal ui8Adress As Byte, _
                                    ByVal strUsername As String, _
                                    ByVal strPassword As String, _
                                    ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' 11 + u + p bytes: length 4 + u + p for function &H1, group, name length, name,
            ' password length and password. Example: a 2-character name and 4-character password
            ' give length 10, password length at 10, password at 11 to 14 and CRC at 15 and 16.
            Dim aui8Telegramm(10 + strUsername.Length + strPassword.Length) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(4 + strUsername.Length + strPassword.Length)         'length
            aui8Telegramm(5) = &H1          'UserManagement
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.UserMgmt         ': Login
            aui8Telegramm(7) = CByte(strUsername.Length)
            For i = 0 To strUsername.Length - 1
                aui8Telegramm(8 + i) = CByte(Asc(strUsername.Chars(i)))
            Next
            aui8Telegramm(8 + strUsername.Length) = CByte(strPassword.Length)
            For i = 0 To strPassword.Length - 1
                aui8Telegramm(9 + strUsername.Length + i) = CByte(Asc(strPassword.Chars(i)))
            Next

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(9 + strUsername.Length + strPassword.Length) = aui8CheckSum(0)
            aui8Telegramm(9 + strUsername.Length + strPassword.Length + 1) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function
        ''' <summary>
        ''' Same layout as the string overload, but the password is copied as raw bytes, so any byte
        ''' value can be sent; only the user name still goes through Asc.
        ''' </summary>
        Public Function b1UABusLogin(ByVal ui8Adress As Byte, _
                                    ByVal strUsername As String, _
                                    ByVal aui8PW() As Byte, _
                                    ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            Dim aui8Telegramm(10 + strUsername.Length + aui8PW.Length) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(4 + strUsername.Length + aui8PW.Length)         'length
            aui8Telegramm(5) = &H1          'UserManagement
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.UserMgmt         ': Login
            aui8Telegramm(7) = CByte(strUsername.Length)
            For i = 0 To strUsername.Length - 1
                aui8Telegramm(8 + i) = CByte(Asc(strUsername.Chars(i)))
            Next
            aui8Telegramm(8 + strUsername.Length) = CByte(aui8PW.Length)
            For i = 0 To aui8PW.Length - 1
                aui8Telegramm(9 + strUsername.Length + i) = aui8PW(i)
            Next

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(9 + strUsername.Length + aui8PW.Length) = aui8CheckSum(0)
            aui8Telegramm(9 + strUsername.Length + aui8PW.Length + 1) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusLogin_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "Logout"
        ' Logout
        ' Request: &H90
        ' Answer: &H90
        Public Function b1UABusLogOut(ByVal ui8Adress As Byte, _
                                    ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Nine bytes with no payload: length 2 for function &H9 and group UserMgmt.
            Dim aui8Telegramm(8) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 2            'length
            aui8Telegramm(5) = &H9          'Local Management
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.UserMgmt         ': UserManagement

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(7) = aui8CheckSum(0)
            aui8Telegramm(8) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusLogout_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "GetKey"

        ' Get ssh key for password encryption
        ' Request: &HB0
        ' Reply: &H10
        Public Function b1UABusGetKey(ByVal ui8Adress As Byte, _
                                      ByVal ui8SysbusAdr As Byte, _
                                      ByVal ui8Key As Byte) As Byte()
            Dim aui8CheckSum() As Byte

            ' A key of 255 marks the first request, which carries no payload: length 2 and 9
            ' bytes. Any other value is written at index 7, giving length 3, 10 bytes, and the CRC
            ' moved to 8 and 9.
            Dim bFirstRequest As Boolean = (ui8Key = 255)
            Dim ui8Length As Byte = CByte(IIf(bFirstRequest, 8, 9))

            ' ui8Length is the upper bound, so the array holds ui8Length + 1 elements, 9 or 10,
            ' and the CRC lands in its last two slots in both branches.
            Dim aui8Telegramm(ui8Length) As Byte

            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()

            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(IIf(bFirstRequest, 2, 3))         ' Length
            aui8Telegramm(5) = &HB          ' UserManagement ssh key request
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.UserMgmt

            If bFirstRequest Then ' First Request
                aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
                aui8Telegramm(7) = aui8CheckSum(0)
                aui8Telegramm(8) = aui8CheckSum(1)
            Else ' second request which contains the requested part of the key in ui8Key
                aui8Telegramm(7) = ui8Key
                aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
                aui8Telegramm(8) = aui8CheckSum(0)
                aui8Telegramm(9) = aui8CheckSum(1)
            End If


            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Values are the payload after function and group, the length byte minus 2 bytes from
        ''' index 7. Example: length byte 34 gives 32 key bytes at indices 7 to 38, with the CRC at
        ''' 39 and 40.
        ''' </summary>
        Private Sub vUABusGetKey_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim aui8Values() As Byte
            Dim i32Length As Integer
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                'get the Length
                i32Length = Telegramm(4) - 2
                ReDim aui8Values(i32Length - 1)
                For i = 0 To i32Length - 1
                    aui8Values(i) = Telegramm(7 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub

#End Region

#Region "Reset Admin PW"

        ' Reset the Admin password
        ' Request: &HC0
        ' Reply: &H10
        Public Function b1UABusResetAdminPW(ByVal ui8Adress As Byte, _
                                            ByVal aui8SignedHash() As Byte, _
                                            ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' 10 + h bytes for a hash of h bytes: length h + 3 for function &HC, group, hash
            ' length and hash. CByte on the length byte throws for hashes over 252 bytes.
            Dim aui8Telegramm(9 + aui8SignedHash.Length) As Byte
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()

            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(aui8SignedHash.Length + 3)         ' Length
            aui8Telegramm(5) = &HC          ' UserManagement
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.UserMgmt         ' Login
            aui8Telegramm(7) = CByte(aui8SignedHash.Length)

            For i = 0 To aui8SignedHash.Length - 1
                aui8Telegramm(8 + i) = aui8SignedHash(i)
            Next

            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(8 + aui8SignedHash.Length) = aui8CheckSum(0)
            aui8Telegramm(8 + aui8SignedHash.Length + 1) = aui8CheckSum(1)

            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))

            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusResetAdminPW_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub

#End Region

#Region "WhoAMI"
        ' Get actually logged independent of Interface type
        ' Request: &H210
        ' Reply: &H10
        Public Function b1UABusWhoAMI(ByVal ui8Adress As Byte, _
                                      ByVal ui8SysbusAdr As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' Nine bytes with no payload: length 2 for function &H8 and group UserMgmt.
            Dim aui8Telegramm(8) As Byte
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()

            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 2            ' Length
            aui8Telegramm(5) = &H8          ': UserManagement
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.UserMgmt         ': Login

            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(7) = aui8CheckSum(0)
            aui8Telegramm(8) = aui8CheckSum(1)

            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))

            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Count at index 7 and that many bytes from index 8, the same layout the general NAK
        ''' reads, so a count past the frame throws and takes the invalid path.
        ''' </summary>
        Private Sub vUABusWhoAmI_Answer(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Length As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                'get the Length
                ui8Length = Telegramm(7)
                ReDim aui8Values(ui8Length - 1)
                For i = 0 To ui8Length - 1
                    aui8Values(i) = Telegramm(8 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#End Region

#Region "Programming"

#Region "Programming Commands"
        ''' <summary>
        ''' Only the low byte of the chosen value goes out, at index 9 of b1UABusProgrammingCmd,
        ''' which is enough for every value 0 to 3.
        ''' </summary>
        Public Enum EProgrammDeviceCommand
            ' Start Programming the device
            StartDirect = 0
            ' Start Indirect programming. Not yet implemented
            StartIndirect = 1
            ' End programming the device
            EndProgramm = 2
            ' End programming of the device and reset it afterwards
            EndProgrammAndReset = 3
        End Enum

        ''' <summary>
        ''' Frame types (function | group &lt;&lt; 8) of the bootloader's own messages to a
        ''' LocalServer: the start message and flash erased. Constants, not an Enum, so C# can use
        ''' them as case labels on cDratarelMessage.ui16FrameType.
        ''' </summary>
        Public Class EAPIServiceIndication
            ''' <summary>
            ''' &amp;H706 is function &amp;H6 with group SwProg, &amp;H7, in the high byte, the
            ''' start message; &amp;H707 is function &amp;H7, flash erased, the two codes
            ''' vMessage_Received_Prog routes for a LocalServer.
            ''' </summary>
            Public Const BL_INDBL_READY As UInt16 = &H706
            Public Const BL_ERASE_FINISHED As UInt16 = &H707
        End Class

        ' Programmingcommands:
        ' Request: &H110
        ' Reply: &H20
        '
        ' ui8DeviceID: Devide ID to be programmed (Module type),
        '              e.g. 1 = FCU (see table 9 in 1297DV010)
        Public Function b1UABusProgrammingCmd(ByVal ui8Adress As Byte, _
                                              ByVal ui8SysbusAdr As Byte, _
                                              ByVal ui8DeviceID As Byte, _
                                              ByVal ui8ArrayIndex As Byte, _
                                              ByVal eCommand As EProgrammDeviceCommand) As Byte()
            Dim aui8CheckSum() As Byte
            ' Fifteen bytes: length 8 for function &H1, group SwProg, device, the fixed &H4, the
            ' command, the array index and two zero bytes at 11 and 12.
            Dim aui8Telegramm(14) As Byte
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()

            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 8            'Length
            aui8Telegramm(5) = &H1          'Commander
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.SwProg          'Programming
            aui8Telegramm(7) = ui8DeviceID            '7 = BDM (see table 9)
            'Attach additional JTAG commands (see JTAG instruction register, table 10)
            'Reset AVR
            aui8Telegramm(8) = &H4
            ' The command is widened to UInt32 only to reuse the byte helpers; its low byte is all
            ' that goes into the frame.
            aui8Telegramm(9) = ui8LowByte(ui16LowWord(CUInt(eCommand)))
            'For indirect programming the array index is required (which memory block)
            'only used for indirect programming
            aui8Telegramm(10) = ui8ArrayIndex
            aui8Telegramm(11) = 0
            aui8Telegramm(12) = 0

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(13) = aui8CheckSum(0)
            aui8Telegramm(14) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Count at index 8 and values from 9, one position later than the general NAK layout.
        ''' </summary>
        Private Sub vUABusProgrammingCmd_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Dim ui8Length As Byte
            Dim aui8Values() As Byte
            Dim i As Integer
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                'get the Length
                ui8Length = Telegramm(8)
                ReDim aui8Values(ui8Length - 1)
                For i = 0 To ui8Length - 1
                    aui8Values(i) = Telegramm(9 + i)
                Next
                'write values internally
                Me._tReceivedMessage.aui8Values = aui8Values
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub

#End Region

#Region "Block Send Ext"
        ' Blocksend with new formula
        ' Request: &H180
        ' Reply: &H20
        '
        ' ui8DeviceID: Devide ID to be programmed (Module type),
        '              e.g. 1 = FCU (see table 9 in 1297DV010)
        Public Function b1UABusBlockSendExt(ByVal ui8Adress As Byte, _
                                            ByVal ui8SysbusAdr As Byte, _
                                            ByVal ui8DeviceID As Byte, _
                                            ByVal ui32ByteAddress As UInt32, _
                                            ByVal aui8Data() As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            ' 16 + n bytes; length n + 9 for function &H8, group, device, four address bytes and
            ' two count bytes. Example: 300 data bytes give length 309, &H135, so index 4 holds
            ' &H35, index 1 holds &H1, and the CRC sits at 314 and 315.
            Dim aui8Telegramm(15 + aui8Data.Count) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            Dim ui16TypeCount As UInt16 = CType(aui8Data.Length, UInt16)
            Dim ui16Length As UInt16 = CType(ui16TypeCount + 9, UInt16)

            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            ' The high byte of the 16-bit length takes the slot where other frames carry the
            ' sysbus address, so ui8SysbusAdr does not appear in this frame.
            aui8Telegramm(1) = CByte(ui16Length >> 8)
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(ui16Length And &HFF)          'length
            aui8Telegramm(5) = &H8                  'Start

            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.SwProg                  ': Programming
            aui8Telegramm(7) = ui8DeviceID            '7 = BDM (see table 9)
            aui8Telegramm(8) = ui8LowByte(ui16LowWord(ui32ByteAddress))
            aui8Telegramm(9) = ui8HighByte(ui16LowWord(ui32ByteAddress))
            aui8Telegramm(10) = ui8LowByte(ui16HighWord(ui32ByteAddress))
            aui8Telegramm(11) = ui8HighByte(ui16HighWord(ui32ByteAddress))
            ' Data count as two bytes, low first, so blocks over 255 bytes fit, unlike the
            ' one-byte count of b1UABusBlockSend.
            aui8Telegramm(12) = CByte((aui8Data.Count And &HFF))
            aui8Telegramm(13) = CByte((aui8Data.Count >> 8))
            For i = 0 To aui8Data.Count - 1
                aui8Telegramm(14 + i) = aui8Data(i)
            Next

            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(14 + aui8Data.Count) = aui8CheckSum(0)
            aui8Telegramm(15 + aui8Data.Count) = aui8CheckSum(1)

            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))

            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

#End Region

#Region "Block Send"
        ' Blocksend:
        ' Request: &H120
        ' Reply: &H20
        '
        ' ui8DeviceID: Devide ID to be programmed (Module type),
        '              e.g. 1 = FCU (see table 9 in 1297DV010)
        Public Function b1UABusBlockSend(ByVal ui8Adress As Byte, _
                                            ByVal ui8SysbusAdr As Byte, _
                                            ByVal ui8DeviceID As Byte, _
                                            ByVal ui32ByteAddress As UInt32, _
                                            ByVal aui8Data() As Byte) As Byte()
            Dim aui8CheckSum() As Byte
            Dim aui8Telegramm(14 + aui8Data.Count) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = CByte(8 + aui8Data.Count)          'length
            aui8Telegramm(5) = &H2          ' Commandtype &H2 = Send block

            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.SwProg          ': Programming
            aui8Telegramm(7) = ui8DeviceID            '7 = BDM (see table 9)
            aui8Telegramm(8) = ui8LowByte(ui16LowWord(ui32ByteAddress))
            aui8Telegramm(9) = ui8HighByte(ui16LowWord(ui32ByteAddress))
            aui8Telegramm(10) = ui8LowByte(ui16HighWord(ui32ByteAddress))
            aui8Telegramm(11) = ui8HighByte(ui16HighWord(ui32ByteAddress))
            aui8Telegramm(12) = CByte(aui8Data.Count)
            For i = 0 To aui8Data.Count - 1
                aui8Telegramm(13 + i) = aui8Data(i)
            Next

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(13 + aui8Data.Count) = aui8CheckSum(0)
            aui8Telegramm(14 + aui8Data.Count) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        ''' <summary>
        ''' Handles both &amp;H20 and &amp;H80, the replies to block send and Ext block send, with
        ''' no payload read.
        ''' </summary>
        Private Sub vUABusBlockSend_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "Finish Programming"
        ' Finish Programmingcommand:
        ' Request: &H130
        ' Reply: &H30
        '
        ' ui8DeviceID: Devide ID to be programmed (Module type),
        '              e.g. 1 = FCU (see table 9 in 1297DV010)
        ' ui32CRC: CRC value of the programmed data
        Public Function b1UABusFinishProgramming(ByVal ui8Adress As Byte, _
                                              ByVal ui8SysbusAdr As Byte, _
                                              ByVal ui8DeviceID As Byte, _
                                              ByVal ui32CRC As UInt32) As Byte()
            Dim aui8CheckSum() As Byte
            ' Fifteen bytes: length 8 for function &H3, group, device, the fixed &H4 and the four
            ' bytes of ui32CRC at 9 to 12, separate from the frame CRC at 13 and 14.
            Dim aui8Telegramm(14) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 8            'length
            aui8Telegramm(5) = &H3          'Finish programming

            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.SwProg          ': Programming
            aui8Telegramm(7) = ui8DeviceID            '7 = BDM (see table 9)
            'Reset AVR
            aui8Telegramm(8) = &H4
            aui8Telegramm(9) = ui8LowByte(ui16LowWord(ui32CRC))
            aui8Telegramm(10) = ui8HighByte(ui16LowWord(ui32CRC))
            aui8Telegramm(11) = ui8LowByte(ui16HighWord(ui32CRC))
            aui8Telegramm(12) = ui8HighByte(ui16HighWord(ui32CRC))

            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(13) = aui8CheckSum(0)
            aui8Telegramm(14) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusFinishProgramming_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDataIncoming()
            End If
        End Sub
#End Region

#End Region

#Region "SimulateModel"
        ' Simulate Model
        Public Function b1UABusSimulateModel(ByVal ui8Adress As Byte, ByVal ui32SimulationTime As UInt32, _
                                    ByVal f32Eta As Single, ByVal f32Speed As Single, _
                                    ByVal f32Torque As Single, ByVal f32AmbientTemperature As Single, _
                                    ByVal bInitOilTemperature As Boolean, _
                                    ByVal ui8SysbusAdr As Byte) As Byte()
            ' Thirty bytes: length 23 for function &H1, group CMD2, four time bytes, four 4-byte
            ' floats and one flag byte. Each value's bytes are copied in the order cConvert
            ' returns them, four per value.
            Dim aui8Telegramm(29) As Byte
            'Increase FrameCount
            Dim ui16FrameCount As UInt16 = Me.ui16GetNextFrameCount()
            'Fill in the values
            aui8Telegramm(0) = ui8Adress
            aui8Telegramm(1) = ui8SysbusAdr
            aui8Telegramm(2) = ui8LowByte(ui16FrameCount)
            aui8Telegramm(3) = ui8HighByte(ui16FrameCount)
            aui8Telegramm(4) = 23                       'length
            aui8Telegramm(5) = &H1                      'Commander Advanced
            aui8Telegramm(6) = MsgRouter_EFrameTypeGrp_t.CMD2                      ': Simuate model
            Dim aui8Data() As Byte

            aui8Data = cConvert.aui8UInt32ToByteArray(ui32SimulationTime)
            Array.Copy(aui8Data, 0, aui8Telegramm, 7, 4)
            aui8Data = cConvert.aui8FloatToByteArray(f32Eta)
            Array.Copy(aui8Data, 0, aui8Telegramm, 11, 4)
            aui8Data = cConvert.aui8FloatToByteArray(f32Speed)
            Array.Copy(aui8Data, 0, aui8Telegramm, 15, 4)
            aui8Data = cConvert.aui8FloatToByteArray(f32Torque)
            Array.Copy(aui8Data, 0, aui8Telegramm, 19, 4)
            aui8Data = cConvert.aui8FloatToByteArray(f32AmbientTemperature)
            Array.Copy(aui8Data, 0, aui8Telegramm, 23, 4)
            ' The flag byte is 1 when bInitOilTemperature is True and 0 otherwise.
            aui8Telegramm(27) = CByte(IIf(bInitOilTemperature = True, 1, 0))

            Dim aui8CheckSum() As Byte
            ' Calculate CRC
            aui8CheckSum = cCRC.ai8CalcChecksum(aui8Telegramm, 65535, True)
            aui8Telegramm(28) = aui8CheckSum(0)
            aui8Telegramm(29) = aui8CheckSum(1)
            vInitInputBuffer()
            Dim bWriteOK As Boolean = Me.b1WriteDataToPort_Internal(RemoveAddressAndChecksum(aui8Telegramm))
            If bWriteOK Then Return aui8Telegramm
            Return Nothing
        End Function

        Private Sub vUABusSimulateModel_ACK(ByVal Telegramm() As Byte)
            Dim bCreateOK As Boolean = False
            Try
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rValid
                bCreateOK = True
            Catch ex As Exception
            End Try

            If bCreateOK Then
                Me.vDataIncoming()
            Else
                Me._tReceivedMessage.tMessageType = EUABusMessageType.rInvalid
                Me.tPort.vDiscardBuffer()
                Me.vDisposeData()

                Me.vDataIncoming()
            End If
        End Sub
#End Region

#Region "Private functions for reading frames"

        ' Check the CRC of a received telegram
        Public Shared Function b1CheckCRC(ByVal message() As Byte) As Boolean

            ' Recomputes the checksum over the whole frame with the same call the builders use and
            ' compares it with the last two bytes, first with the second to last. A frame shorter
            ' than two bytes makes the index lookups throw, and And evaluates both comparisons.
            Dim aui8CRCBytes() As Byte = New Byte(1) {}

            aui8CRCBytes = cCRC.ai8CalcChecksum(message, 65535, True)

            'compare given and calculated checksum
            If aui8CRCBytes(0) = message(message.Length - 2) And _
                    aui8CRCBytes(1) = message(message.Length - 1) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Resets all receive state before a request: message fields, count, all 301 bytes of
        ''' ai8Received and the port's pending input, so bytes already waiting are not taken as the
        ''' start of the reply.
        ''' </summary>
        Private Sub vInitInputBuffer()
            Me._tReceivedMessage.vClearFields()
            Me.i32BytesReceived = 0
            For i As Integer = 0 To BUFFERSIZE
                Me.ai8Received(i) = 0
            Next
            Me.tPort.vDiscardBuffer()
        End Sub
        ''' <summary>
        ''' Copies exactly the filled part of the buffer; a count of 0 gives upper bound -1 and an
        ''' empty array, although b1Byte_Received only calls this once a whole frame has been
        ''' counted.
        ''' </summary>
        Private Function ai8GetReceived() As Byte()
            Dim aui8Answer(Me.i32BytesReceived - 1) As Byte
            For i As Integer = 0 To Me.i32BytesReceived - 1
                aui8Answer(i) = Me.ai8Received(i)
            Next

            Return aui8Answer
        End Function
#End Region

    End Class
End Namespace
