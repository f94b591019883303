Namespace Port
''' <summary>
''' A serial (RS485) port. Received bytes are read by a background thread, since Mono never
''' raises SerialPort.DataReceived; the thread ends when the port is closed. The port is also
''' closed at process exit, since Mono's Environment.Exit waits forever for a thread in a read.
''' </summary>
Public Class cPort_RS485
	Inherits cPort

	Public tPort As New IO.Ports.SerialPort
	Public strCOMPort As String = "COM1"
	Public i32Baudrate As Integer = 115200
	Private tReader As Threading.Thread
	Private b1StopReader As Boolean

	Public Overrides ReadOnly Property tPortType() As EPortType
		Get
			Return EPortType.RS485
		End Get
	End Property

	Public Overrides Function b1Connect(Optional ByVal b1Reconnect As Boolean = False, Optional ByVal strAddress As String = "", Optional ByVal tOption1 As Object = Nothing, Optional ByVal tOption2 As Object = Nothing) As Boolean
		vDisconnect()
		Try
			tPort.PortName = strCOMPort
			tPort.BaudRate = i32Baudrate
			' The reader wakes at least every 100 ms to see whether it must stop.
			tPort.ReadTimeout = 100
			tPort.Open()
		Catch ex As Exception
			Return False
		End Try

		AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf vProcessExit
		b1StopReader = False
		tReader = New Threading.Thread(AddressOf vReadLoop)
		tReader.IsBackground = True
		tReader.Start()
		Return True
	End Function

	Private Sub vReadLoop()
		Dim aui8Buffer(299) As Byte
		Dim i32Count As Integer
		While Not b1StopReader
			Try
				i32Count = tPort.Read(aui8Buffer, 0, aui8Buffer.Length)
			Catch ex As TimeoutException
				Continue While
			Catch ex As Exception
				' The port was closed.
				Exit While
			End Try
			For i = 0 To i32Count - 1
				tProtokoll.b1Byte_Received(aui8Buffer(i))
			Next
		End While
	End Sub

	''' <summary>
	''' Stops the reader before closing, so no blocked read is left to take bytes meant for the
	''' next port opened on the same device.
	''' </summary>
	Public Overrides Sub vDisconnect()
		RemoveHandler AppDomain.CurrentDomain.ProcessExit, AddressOf vProcessExit
		b1StopReader = True
		If tReader IsNot Nothing AndAlso tReader IsNot Threading.Thread.CurrentThread Then
			tReader.Join(1000)
		End If
		tReader = Nothing
		If tPort.IsOpen Then tPort.Close()
	End Sub

	Private Sub vProcessExit(sender As Object, e As EventArgs)
		vDisconnect()
	End Sub

	Public Overrides Function b1IsConnected() As Boolean
		Return tPort.IsOpen
	End Function

	Public Overrides Sub vDiscardBuffer()
		If tPort.IsOpen Then tPort.DiscardInBuffer()
	End Sub

	Public Overrides Function b1Write(ByVal aui8Data() As Byte) As Boolean
		If Not tPort.IsOpen Then Return False
		Try
			tPort.Write(aui8Data, 0, aui8Data.Length)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function
End Class
End Namespace
