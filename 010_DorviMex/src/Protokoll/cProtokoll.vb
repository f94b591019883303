Namespace Protokoll
Public Enum EProtokollType
	UABus
End Enum

Public Enum EProtokollConnectionType
	Client
	LocalServer
End Enum

''' <summary>
''' vClearFields sets rNone, so a message that has not been checked reads as rNone.
''' </summary>
Public Enum EUABusMessageType
	rNone
	rValid
	rInvalid
	rInvalidFrameCount
	rInvalidChecksum
End Enum

''' <summary>
''' Base of the protocols. The port hands every received byte to b1Byte_Received. A client
''' request sets b1AnswerExpected when it is written; the decoded reply (vDataIncoming) clears it
''' and signals ClientDataIncoming. On a LocalServer every decoded frame raises
''' ServerDataIncoming instead.
''' </summary>
Public MustInherit Class cProtokoll
	Protected _tProtokollType As EProtokollType
	Protected _tProtokollConnectionType As EProtokollConnectionType
	Protected b1WaitforEOF As Boolean
	Protected b1AnswerExpected As Boolean
	Public tPort As Port.cPort
	Public ClientDataIncoming As New Threading.AutoResetEvent(False)

	Public Event ServerDataIncoming()
	Public Event UpdateProgress(ByVal strText As String, ByVal d64Progress As Decimal)

	Public Sub New(ByVal tProtokollConnectionType As EProtokollConnectionType)
		_tProtokollConnectionType = tProtokollConnectionType
	End Sub

	Public ReadOnly Property tProtokollConnectionType() As EProtokollConnectionType
		Get
			Return _tProtokollConnectionType
		End Get
	End Property

	Public MustOverride Sub vDisposeData()
	Public MustOverride Sub vTCP_Frame_Received(ByVal Telegramm() As Byte, ByVal tTCPClient As System.Net.Sockets.TcpClient)
	Public MustOverride Function b1Byte_Received(ByVal i8Inp As Byte) As Boolean

	Protected Sub vDataIncoming()
		If _tProtokollConnectionType = EProtokollConnectionType.LocalServer Then
			RaiseEvent ServerDataIncoming()
		Else
			b1AnswerExpected = False
			ClientDataIncoming.Set()
		End If
	End Sub

	''' <summary>
	''' A signal left over from a late reply is cleared first, so it cannot answer this request.
	''' Returns False, without throwing, when the port is closed.
	''' </summary>
	Protected Function b1WriteDataToPort(ByVal aui8Telegramm() As Byte) As Boolean
		ClientDataIncoming.Reset()
		b1AnswerExpected = (_tProtokollConnectionType = EProtokollConnectionType.Client)
		Return tPort.b1Write(aui8Telegramm)
	End Function

	Public Shared Function ui8LowByte(ByVal ui16Value As UInt16) As Byte
		Return CByte(ui16Value And &HFF)
	End Function

	Public Shared Function ui8HighByte(ByVal ui16Value As UInt16) As Byte
		Return CByte(ui16Value >> 8)
	End Function

	Public Shared Function ui16LowWord(ByVal ui32Value As UInt32) As UInt16
		Return CUShort(ui32Value And &HFFFFUI)
	End Function

	Public Shared Function ui16HighWord(ByVal ui32Value As UInt32) As UInt16
		Return CUShort(ui32Value >> 16)
	End Function
End Class
End Namespace
