Namespace Port
''' <summary>
''' Base of the ports. A port writes the protocol's frames and hands every byte it receives to
''' tProtokoll.b1Byte_Received.
''' </summary>
Public MustInherit Class cPort
	Public tProtokoll As Protokoll.cProtokoll

	Public MustOverride ReadOnly Property tPortType() As EPortType

	''' <summary>
	''' Opens the port. The parameters serve other port types; an RS485 port ignores them. Returns
	''' False when the port cannot be opened.
	''' </summary>
	Public MustOverride Function b1Connect(Optional ByVal b1Reconnect As Boolean = False, Optional ByVal strAddress As String = "", Optional ByVal tOption1 As Object = Nothing, Optional ByVal tOption2 As Object = Nothing) As Boolean

	''' <summary>
	''' Closes the port; does nothing when it is already closed.
	''' </summary>
	Public MustOverride Sub vDisconnect()

	Public MustOverride Function b1IsConnected() As Boolean

	''' <summary>
	''' Drops received bytes not yet read; does nothing when the port is closed.
	''' </summary>
	Public MustOverride Sub vDiscardBuffer()

	''' <summary>
	''' Returns False, without throwing, when the port is closed or the write fails.
	''' </summary>
	Public MustOverride Function b1Write(ByVal aui8Data() As Byte) As Boolean
End Class
End Namespace
