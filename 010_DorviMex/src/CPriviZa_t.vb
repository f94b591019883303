' Discovers devices by UDP broadcast, sends a wink request to one device, and writes new IP
' settings to one device. Each public method resolves a local adapter's unicast address and binds
' a UdpClient to it on port 17220. It then sends one request built by its own sender and reads
' replies until a receive fails or times out. Each reply goes through vSearch_ParseData into a
' CDratarelDevice_t. A reply counts only when its type-10 field equals ui32TransactionID_Send, the
' counter the sender has just advanced, so the sender must run before the receive loop. Requests
' and replies share one layout: a four-byte header whose second byte is the field count, then
' fields of head and payload.
Imports System.Globalization
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Public Class CPriviZa_t
    ''' <summary>
    ''' Shared by all three public methods; each one replaces it with a new client and closes it at
    ''' the end of its run.
    ''' </summary>
    Private tClient As UdpClient
    Private tTargetEndPoint As IPEndPoint
    ''' <summary>
    ''' Each sender adds one to it before building its request, and every reply's type-10 field is
    ''' compared against it. It is never reset, so ids keep rising across calls on one instance.
    ''' With VB's default overflow checking, incrementing past UInteger.MaxValue throws.
    ''' </summary>
    Private ui32TransactionID_Send As UInteger

    Public Sub New(ByVal strTargetAddress As String)
        ' Only the destination is fixed here, and IPAddress.Parse throws FormatException for text
        ' that is not an address. The local adapter is chosen on each call from strDevice.
        tTargetEndPoint = New IPEndPoint(IPAddress.Parse(strTargetAddress), 17220)
    End Sub

    ''' <summary>
    ''' Returns an empty list when the named adapter yields no unicast address information. A call
    ''' lasts at least i32Timeout milliseconds, because the loop ends only when Receive times out or
    ''' fails.
    ''' </summary>
    Public Function SearchDevices(ByVal strDevice As String, Optional ByVal i32Timeout As Integer = 500) As List(Of CDratarelDevice_t)
        Dim aui8Data As Byte()
        Dim ltDevices As New List(Of CDratarelDevice_t)
        Dim tIPInfo As UnicastIPAddressInformation = HelperFunctions.Win.cWindows.tGetIPAddressInformation(HelperFunctions.Win.cWindows.tGetLANAdapterByName(strDevice))
        If tIPInfo IsNot Nothing Then
            ' Binding to the adapter's own address picks the interface the request leaves from. If
            ' port 17220 is already bound on that address, the constructor throws a
            ' SocketException.
            tClient = New UdpClient(New IPEndPoint(tIPInfo.Address, 17220))
            tClient.EnableBroadcast = True
            tClient.Client.ReceiveTimeout = i32Timeout
            tClient.MulticastLoopback = False
            Try
                vSearch_SendDataDratarel(tClient)
            Catch
                ' A send that throws leaves before the Close below, so the port is freed here.
                tClient.Close()
                Throw
            End Try
            Do
                Dim tRemote As IPEndPoint = Nothing
                Try
                    aui8Data = tClient.Receive(tRemote)
                    ' The socket can receive our own broadcast back, so packets whose sender
                    ' address equals the local address are dropped before parsing.
                    If tRemote.Address.ToString() = tIPInfo.Address.ToString() Then
                        Continue Do
                    End If
                Catch ex As Exception
                    ' Any receive error ends the collection, including the SocketException raised
                    ' when ReceiveTimeout expires.
                    Exit Do
                End Try
                Dim tDratarel As New CDratarelDevice_t()
                vSearch_ParseData(tDratarel, aui8Data)
                ' Replies to an earlier request carry an older id and are ignored. A device that
                ' answers twice is kept once, matched by MAC string; for example, two replies with
                ' "00:1A:2B:3C:4D:5E" give one entry.
                If tDratarel.TransID = ui32TransactionID_Send AndAlso ltDevices.Find(Function(x As CDratarelDevice_t) x.MAC = tDratarel.MAC) Is Nothing Then
                    ltDevices.Add(tDratarel)
                End If
            Loop
            tClient.Close()
        End If
        Return ltDevices
    End Function

    ''' <summary>
    ''' Builds a 12-byte request: a header with field count 1, then one field of type 10 and length
    ''' 4 that holds the newly incremented transaction id in bytes 8 to 11.
    ''' </summary>
    Private Sub vSearch_SendDataDratarel(ByVal tClient As UdpClient)
        Dim aui8Send(11) As Byte
        aui8Send(0) = 1
        aui8Send(1) = 1
        aui8Send(2) = 0
        aui8Send(3) = 0
        aui8Send(4) = 0
        aui8Send(5) = 10
        aui8Send(6) = 0
        aui8Send(7) = 4
        ui32TransactionID_Send += 1UI
        aui8Send(8) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16HighWord(ui32TransactionID_Send))
        aui8Send(9) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16HighWord(ui32TransactionID_Send))
        aui8Send(10) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16LowWord(ui32TransactionID_Send))
        aui8Send(11) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16LowWord(ui32TransactionID_Send))
        tClient.Send(aui8Send, 12, tTargetEndPoint)
    End Sub

    ''' <summary>
    ''' Fills tDratarel from a reply, and any field missing from the packet keeps its default.
    ''' Fields start at offset 4, and each has a 4-byte head whose second byte is the type and
    ''' fourth byte the payload length; the first and third head bytes are not read. Data that is
    ''' Nothing or shorter than 2 bytes is ignored.
    ''' </summary>
    Private Sub vSearch_ParseData(ByVal tDratarel As CDratarelDevice_t, ByVal aui8Data As Byte())
        Dim b1IPFound As Boolean = False
        Dim strValue As String = ""
        Dim ui8Length As Byte
        Dim ui8Count As Byte
        Dim i32Index As Integer
        Dim ui8StringIndex As Byte = 0
        Dim ui8Type As Byte

        If aui8Data Is Nothing OrElse aui8Data.Length < 2 Then
            Return
        End If
        ' The count is a Byte, so a count of 0 gives an upper bound of -1 and the loop does not
        ' run. A count larger than the fields present is stopped by the bounds checks below.
        ui8Count = aui8Data(1)
        i32Index = 4
        For i32Field As Integer = 0 To ui8Count - 1
            ' Stops at a truncated head or payload instead of reading past the end, and keeps the
            ' fields already parsed.
            If i32Index + 4 > aui8Data.Length Then
                Exit For
            End If
            ui8Type = aui8Data(i32Index + 1)
            ui8Length = aui8Data(i32Index + 3)
            If i32Index + 4 + ui8Length > aui8Data.Length Then
                Exit For
            End If
            ' A later type-1 field of length 6, once an IP has been read, is treated as a MAC; the
            ' first type-1 field is read as the IP.
            If ui8Type = 1 And b1IPFound And ui8Length = 6 Then
                ui8Type = 9
            End If
            ' A field too short for its type becomes type 0, which matches no Case and is skipped,
            ' so the fixed-width readers below stay inside the payload. For example, a type-9
            ' field of length 4 is dropped rather than read as six bytes.
            If ui8Length < i32MinFieldLength(ui8Type) Then
                ui8Type = 0
            End If
            strValue = ""
            Select Case ui8Type
                Case 7
                    ' Each payload byte becomes one character through Chr. The first type-7 field
                    ' becomes Username, the second DeviceClass, and later ones are read but
                    ' discarded.
                    For i As Integer = 0 To ui8Length - 1
                        strValue &= Chr(aui8Data(i32Index + 4 + i))
                    Next
                    Select Case ui8StringIndex
                        Case 0
                            tDratarel.Username = strValue
                        Case 1
                            tDratarel.DeviceClass = strValue
                    End Select
                    ui8StringIndex = CByte(ui8StringIndex + 1)
                Case 1
                    For i As Integer = 0 To 3
                        strValue &= aui8Data(i32Index + 4 + i).ToString()
                        If i <> 3 Then
                            strValue &= "."
                        End If
                    Next
                    tDratarel.IP = IPAddress.Parse(strValue)
                    b1IPFound = True
                Case 2
                    For i As Integer = 0 To 3
                        strValue &= aui8Data(i32Index + 4 + i).ToString()
                        If i <> 3 Then
                            strValue &= "."
                        End If
                    Next
                    tDratarel.SubnetMask = IPAddress.Parse(strValue)
                Case 3
                    For i As Integer = 0 To 3
                        strValue &= aui8Data(i32Index + 4 + i).ToString()
                        If i <> 3 Then
                            strValue &= "."
                        End If
                    Next
                    tDratarel.DNS = IPAddress.Parse(strValue)
                Case 4
                    For i As Integer = 0 To 3
                        strValue &= aui8Data(i32Index + 4 + i).ToString()
                        If i <> 3 Then
                            strValue &= "."
                        End If
                    Next
                    tDratarel.Gateway = IPAddress.Parse(strValue)
                Case 9
                    ' Writes each of six bytes as two uppercase hex digits joined by colons, the
                    ' format that the MACAddress property parses back into bytes.
                    For i As Integer = 0 To 5
                        strValue &= aui8Data(i32Index + 4 + i).ToString("X2")
                        If i <> 5 Then
                            strValue &= ":"
                        End If
                    Next
                    tDratarel.MAC = strValue
                Case 8
                    ' Combines the payload bytes most significant first, so 00 00 00 64 gives 100;
                    ' bytes after the fourth are ignored.
                    Dim ui32ModuleType As UInteger = 0UI
                    For i As Integer = 0 To 3
                        ui32ModuleType += Convert.ToUInt32(aui8Data(i32Index + 4 + i)) << (3 - i) * 8
                    Next
                    tDratarel.ModuleType = ui32ModuleType
                Case 10
                    ' Decoded the same way as the module type; this is the value the receive loops
                    ' compare with ui32TransactionID_Send.
                    Dim ui32TransID As UInteger = 0UI
                    For i As Integer = 0 To 3
                        ui32TransID += Convert.ToUInt32(aui8Data(i32Index + 4 + i)) << (3 - i) * 8
                    Next
                    tDratarel.TransID = ui32TransID
                Case 6
                    For i As Integer = 0 To ui8Length - 1
                        strValue &= Chr(aui8Data(i32Index + 4 + i))
                    Next
                    tDratarel.Hostname = strValue
                Case 5
                    ' Only the first payload byte is read: zero means False and any other value
                    ' means True.
                    If aui8Data(i32Index + 4) = 0 Then
                        tDratarel.DHCP = False
                    Else
                        tDratarel.DHCP = True
                    End If
                Case 12
                    For i As Integer = 0 To ui8Length - 1
                        strValue &= Chr(aui8Data(i32Index + 4 + i))
                    Next
                    tDratarel.Serialnumber = strValue
            End Select
            ' Skips past head and payload even for skipped fields; for example, a field at offset
            ' 4 with length 4 moves the index to 12.
            i32Index = i32Index + 4 + ui8Length
        Next
    End Sub

    ''' <summary>
    ''' Gives the minimum payload length for each type, matching what the readers in
    ''' vSearch_ParseData index. String types and unknown types return 0, so any length, including
    ''' zero, is accepted for them.
    ''' </summary>
    Private Shared Function i32MinFieldLength(ByVal ui8Type As Byte) As Integer
        Select Case ui8Type
            Case 1, 2, 3, 4, 8, 10
                Return 4
            Case 9
                Return 6
            Case 5
                Return 1
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' The first reply whose type-10 field matches the current transaction id ends the loop with
    ''' True. Returns False when the adapter is not found or no matching reply arrives within
    ''' i32Timeout.
    ''' </summary>
    Public Function Wink(ByVal strDevice As String, ByVal tDratarel As CDratarelDevice_t, Optional ByVal i32Timeout As Integer = 500) As Boolean
        Dim aui8Data As Byte()
        Dim b1Result As Boolean = False
        Dim tIPInfo As UnicastIPAddressInformation = HelperFunctions.Win.cWindows.tGetIPAddressInformation(HelperFunctions.Win.cWindows.tGetLANAdapterByName(strDevice))
        If tIPInfo IsNot Nothing Then
            tClient = New UdpClient(New IPEndPoint(tIPInfo.Address, 17220))
            tClient.EnableBroadcast = True
            tClient.Client.ReceiveTimeout = i32Timeout
            tClient.MulticastLoopback = False
            Try
                vWink_SendDataDratarel(tClient, tDratarel)
            Catch
                ' A send that throws leaves before the Close below, so the port is freed here.
                tClient.Close()
                Throw
            End Try
            Do
                Dim tAnswer As CDratarelDevice_t
                Dim tRemote As IPEndPoint = Nothing
                Try
                    aui8Data = tClient.Receive(tRemote)
                    If tRemote.Address.ToString() = tIPInfo.Address.ToString() Then
                        Continue Do
                    End If
                Catch ex As Exception
                    Exit Do
                End Try
                tAnswer = New CDratarelDevice_t()
                vWink_ParseData(tAnswer, aui8Data)
                If tAnswer.TransID = ui32TransactionID_Send Then
                    b1Result = True
                    Exit Do
                End If
            Loop
            tClient.Close()
        End If
        Return b1Result
    End Function

    Private Sub vWink_SendDataDratarel(ByVal tClient As UdpClient, ByVal tDratarel As CDratarelDevice_t)
        ' 30 bytes: header, transaction id field (type 10), MAC field (type 9, six bytes from
        ' tDratarel.MACAddress), then a type-8 field holding 10.
        Dim aui8Send(29) As Byte
        ' Header field count 3 matches the three fields that follow.
        aui8Send(0) = 7
        aui8Send(1) = 3
        aui8Send(2) = 0
        aui8Send(3) = 0
        ' Incremented before being written to bytes 8 to 11, so this request carries the id the
        ' receive loop compares against.
        ui32TransactionID_Send += 1UI
        aui8Send(4) = 0
        aui8Send(5) = 10
        aui8Send(6) = 0
        aui8Send(7) = 4
        aui8Send(8) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16HighWord(ui32TransactionID_Send))
        aui8Send(9) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16HighWord(ui32TransactionID_Send))
        aui8Send(10) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16LowWord(ui32TransactionID_Send))
        aui8Send(11) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16LowWord(ui32TransactionID_Send))
        aui8Send(12) = 0
        aui8Send(13) = 9
        aui8Send(14) = 0
        aui8Send(15) = 6
        Dim ui32Value As UInteger
        ' MACAddress parses tDratarel.MAC; a malformed string leaves zero bytes from the first bad
        ' part onward.
        For i As Integer = 0 To 5
            aui8Send(16 + i) = tDratarel.MACAddress(i)
        Next
        ui32Value = 10UI
        aui8Send(22) = 0
        aui8Send(23) = 8
        aui8Send(24) = 0
        aui8Send(25) = 4
        aui8Send(26) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16HighWord(ui32Value))
        aui8Send(27) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16HighWord(ui32Value))
        aui8Send(28) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16LowWord(ui32Value))
        aui8Send(29) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16LowWord(ui32Value))
        tClient.Send(aui8Send, 30, tTargetEndPoint)
    End Sub

    Private Sub vWink_ParseData(ByVal tDratarel As CDratarelDevice_t, ByVal aui8Data As Byte())
        ' Replies use the same field layout as search replies, so parsing is delegated.
        vSearch_ParseData(tDratarel, aui8Data)
    End Sub

    ''' <summary>
    ''' The default timeout is longer than for search and wink. On success, tDratarel takes the IP,
    ''' mask, MAC, gateway, DNS, DHCP flag and transaction id from the reply.
    ''' </summary>
    Public Function SetIPSettings(ByVal strDevice As String, ByVal tDratarel As CDratarelDevice_t, Optional ByVal i32Timeout As Integer = 5000) As Boolean
        Dim aui8Data As Byte()
        Dim b1Result As Boolean = False
        Dim tIPInfo As UnicastIPAddressInformation = HelperFunctions.Win.cWindows.tGetIPAddressInformation(HelperFunctions.Win.cWindows.tGetLANAdapterByName(strDevice))
        If tIPInfo IsNot Nothing Then
            tClient = New UdpClient(New IPEndPoint(tIPInfo.Address, 17220))
            tClient.EnableBroadcast = True
            tClient.Client.ReceiveTimeout = i32Timeout
            tClient.MulticastLoopback = False
            Try
                vSetIP_SendDataDratarel(tClient, tDratarel)
            Catch
                ' A send that throws leaves before the Close below, so the port is freed here.
                tClient.Close()
                Throw
            End Try
            Do
                Dim tAnswer As CDratarelDevice_t
                Dim tRemote As IPEndPoint = Nothing
                Try
                    aui8Data = tClient.Receive(tRemote)
                    If tRemote.Address.ToString() = tIPInfo.Address.ToString() Then
                        Continue Do
                    End If
                Catch ex As Exception
                    Exit Do
                End Try
                tAnswer = New CDratarelDevice_t()
                vSetIP_ParseData(tAnswer, aui8Data)
                ' The device's parsed reply overwrites tDratarel, so the caller sees the settings
                ' the device reported rather than the ones that were sent.
                If tAnswer.TransID = ui32TransactionID_Send Then
                    tDratarel.vCopyIPSettings(tAnswer)
                    b1Result = True
                    Exit Do
                End If
            Loop
            tClient.Close()
        End If
        Return b1Result
    End Function

    ''' <summary>
    ''' Builds eight fields after the header: MAC, transaction id, IP, mask, gateway, DNS, hostname
    ''' and DHCP flag. The size is 4 header + 10 MAC + 8 id + 4×8 addresses + 4 head + hostname
    ''' bytes + 5 for DHCP, so hostname "dev1" gives 67 bytes.
    ''' </summary>
    Private Sub vSetIP_SendDataDratarel(ByVal tClient As UdpClient, ByVal tDratarel As CDratarelDevice_t)
        Dim aui8Address As Byte()
        ' VB array bounds are upper indices, hence the -1. A Nothing hostname throws here, before
        ' anything is sent.
        Dim aui8Send(63 + tDratarel.Hostname.Length - 1) As Byte
        aui8Send(0) = 3
        aui8Send(1) = 8
        aui8Send(2) = 0
        aui8Send(3) = 0
        aui8Send(4) = 0
        aui8Send(5) = 9
        aui8Send(6) = 0
        aui8Send(7) = 6
        Dim ui8Index As Byte
        For i As Integer = 0 To 5
            aui8Send(8 + i) = tDratarel.MACAddress(i)
        Next
        ui32TransactionID_Send += 1UI
        aui8Send(14) = 0
        aui8Send(15) = 10
        aui8Send(16) = 0
        aui8Send(17) = 4
        aui8Send(18) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16HighWord(ui32TransactionID_Send))
        aui8Send(19) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16HighWord(ui32TransactionID_Send))
        aui8Send(20) = Protokoll.cProtokoll.ui8HighByte(Protokoll.cProtokoll.ui16LowWord(ui32TransactionID_Send))
        aui8Send(21) = Protokoll.cProtokoll.ui8LowByte(Protokoll.cProtokoll.ui16LowWord(ui32TransactionID_Send))
        ' ui8Index is a Byte, so each CByte step below throws OverflowException if the position
        ' passes 255. Because 58 bytes come before the hostname payload, the hostname can be at
        ' most 197 characters.
        ui8Index = 22

        aui8Send(ui8Index + 0) = 0
        aui8Send(ui8Index + 1) = 1
        aui8Send(ui8Index + 2) = 0
        aui8Send(ui8Index + 3) = 4
        ' Only the first four bytes of GetAddressBytes go into the payload.
        aui8Address = tDratarel.IP.GetAddressBytes()
        aui8Send(ui8Index + 4) = aui8Address(0)
        aui8Send(ui8Index + 5) = aui8Address(1)
        aui8Send(ui8Index + 6) = aui8Address(2)
        aui8Send(ui8Index + 7) = aui8Address(3)
        ui8Index = CByte(ui8Index + 8)

        aui8Send(ui8Index + 0) = 0
        aui8Send(ui8Index + 1) = 2
        aui8Send(ui8Index + 2) = 0
        aui8Send(ui8Index + 3) = 4
        aui8Address = tDratarel.SubnetMask.GetAddressBytes()
        aui8Send(ui8Index + 4) = aui8Address(0)
        aui8Send(ui8Index + 5) = aui8Address(1)
        aui8Send(ui8Index + 6) = aui8Address(2)
        aui8Send(ui8Index + 7) = aui8Address(3)
        ui8Index = CByte(ui8Index + 8)

        ' The gateway (type 4) is written before DNS (type 3); vSearch_ParseData matches fields by
        ' type, not by position.
        aui8Send(ui8Index + 0) = 0
        aui8Send(ui8Index + 1) = 4
        aui8Send(ui8Index + 2) = 0
        aui8Send(ui8Index + 3) = 4
        aui8Address = tDratarel.Gateway.GetAddressBytes()
        aui8Send(ui8Index + 4) = aui8Address(0)
        aui8Send(ui8Index + 5) = aui8Address(1)
        aui8Send(ui8Index + 6) = aui8Address(2)
        aui8Send(ui8Index + 7) = aui8Address(3)
        ui8Index = CByte(ui8Index + 8)

        aui8Send(ui8Index + 0) = 0
        aui8Send(ui8Index + 1) = 3
        aui8Send(ui8Index + 2) = 0
        aui8Send(ui8Index + 3) = 4
        aui8Address = tDratarel.DNS.GetAddressBytes()
        aui8Send(ui8Index + 4) = aui8Address(0)
        aui8Send(ui8Index + 5) = aui8Address(1)
        aui8Send(ui8Index + 6) = aui8Address(2)
        aui8Send(ui8Index + 7) = aui8Address(3)
        ui8Index = CByte(ui8Index + 8)

        aui8Send(ui8Index + 0) = 0
        aui8Send(ui8Index + 1) = 6
        aui8Send(ui8Index + 2) = 0
        aui8Send(ui8Index + 3) = CByte(tDratarel.Hostname.Length)
        For i As Integer = 0 To tDratarel.Hostname.Length - 1
            ' Asc gives the character code, and CByte throws for any code above 255; the caller's
            ' Catch then closes the client and rethrows.
            aui8Send(ui8Index + 4 + i) = CByte(Asc(tDratarel.Hostname(i)))
        Next
        ui8Index = CByte(ui8Index + CByte(4 + CByte(tDratarel.Hostname.Length)))

        aui8Send(ui8Index + 0) = 0
        aui8Send(ui8Index + 1) = 5
        aui8Send(ui8Index + 2) = 0
        aui8Send(ui8Index + 3) = 1
        ' IIf returns an Object, so CByte converts the chosen 1 or 0.
        aui8Send(ui8Index + 4) = CByte(IIf(tDratarel.DHCP, 1, 0))
        tClient.Send(aui8Send, 63 + tDratarel.Hostname.Length, tTargetEndPoint)
        ' Pauses 50 ms before the caller starts receiving; replies that arrive meanwhile wait in
        ' the socket's receive buffer.
        Threading.Thread.Sleep(50)
    End Sub

    Private Sub vSetIP_ParseData(ByVal tDratarel As CDratarelDevice_t, ByVal aui8Data As Byte())
        vSearch_ParseData(tDratarel, aui8Data)
    End Sub

    ''' <summary>
    ''' Holds one device's settings, either parsed from a reply or filled in for a request. Every
    ''' field is public and starts as a zero address, the all-zero MAC string, an empty string or 0.
    ''' </summary>
    Public Class CDratarelDevice_t
        Public IP As IPAddress = New IPAddress(0L)
        Public SubnetMask As IPAddress = New IPAddress(0L)
        Public MAC As String = "00:00:00:00:00:00"
        Public Gateway As IPAddress = New IPAddress(0L)
        Public DNS As IPAddress = New IPAddress(0L)
        Public DHCP As Boolean = False
        Public Hostname As String = ""
        Public TransID As UInteger = 0UI
        ''' <summary>
        ''' The parser in this file sets neither TypeID nor ModuleState.
        ''' </summary>
        Public TypeID As UInteger = 0UI
        Public Username As String = ""
        Public DeviceClass As String = ""
        Public ModuleState As UInteger = 0UI
        Public ModuleType As UInteger = 0UI
        Public Serialnumber As String = ""

        ''' <summary>
        ''' Parses MAC as colon-separated hex pairs. Any failure is swallowed and the bytes parsed
        ''' so far are kept, so "00:1A" gives 00 1A 00 00 00 00 because the third part is missing.
        ''' </summary>
        Public ReadOnly Property MACAddress() As Byte()
            Get
                Dim aui8MAC(5) As Byte
                Try
                    Dim astrParts As String() = MAC.Split(":"c)
                    For i As Integer = 0 To 5
                        aui8MAC(i) = Byte.Parse(astrParts(i), NumberStyles.AllowHexSpecifier)
                    Next
                Catch ex As Exception
                End Try
                Return aui8MAC
            End Get
        End Property

        ''' <summary>
        ''' Copies references rather than creating new IPAddress objects. Hostname, Username,
        ''' DeviceClass, ModuleType and Serialnumber are left untouched.
        ''' </summary>
        Public Sub vCopyIPSettings(ByVal tCopyDevice As CDratarelDevice_t)
            IP = tCopyDevice.IP
            SubnetMask = tCopyDevice.SubnetMask
            MAC = tCopyDevice.MAC
            Gateway = tCopyDevice.Gateway
            DNS = tCopyDevice.DNS
            DHCP = tCopyDevice.DHCP
            TransID = tCopyDevice.TransID
        End Sub

        Public Function DisplayMember() As String
            Return Username & " - " & IP.ToString()
        End Function

        Public Overrides Function ToString() As String
            Return DisplayMember()
        End Function

        ''' <summary>
        ''' Maps the decoded type-8 value to a bus name. Values 101, 104 and 111 all give EtherCAT,
        ''' and any unmapped value gives an empty string.
        ''' </summary>
        Public ReadOnly Property GetModuleTypeName() As String
            Get
                Select Case ModuleType
                    Case 100
                        Return "Ethernet / Modbus TCP"
                    Case 101
                        Return "EtherCAT"
                    Case 102
                        Return "Profinet"
                    Case 103
                        Return "Ethernet I/P"
                    Case 104
                        Return "EtherCAT"
                    Case 111
                        Return "EtherCAT"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property
    End Class
End Class
