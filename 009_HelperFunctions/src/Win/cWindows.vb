' Static helpers for a Windows desktop program, grouped by region. The INI readers here all pass
' through ReadIniValue, with the typed readers handing over their default as text and parsing what
' comes back. The writers here pass through WritePrivateProfileString, which holds a shared
' semaphore around the native call, and the IfDiffers variants read first and skip unchanged
' values. The network helpers list adapters, read an adapter's configured TCP/IP settings from the
' registry or its live IPv4 address, and resolve host names. The remaining helpers build date
' stamps, convert Unix times, map UTC offsets to zone indices and normalize path endings.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Threading
Imports Microsoft.Win32
Namespace Win
Public Class cWindows


#Region "Ini-File Read and Write"

    ''' <summary>
    ''' One-slot semaphore shared across the process. WritePrivateProfileString takes it, so
    ''' concurrent profile writes made through that method run one after another.
    ''' </summary>
    Public Shared SSemaphore As New Semaphore(1, 1)

    ''' <summary>
    ''' ANSI profile read. It fills the caller's buffer, returns the number of characters copied
    ''' without the terminating null, and supplies lpDefault when the section or key is missing.
    ''' </summary>
    Declare Function GetPrivateProfileStringA Lib "kernel32" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Shared Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim i32Ret As Integer

        ' WaitOne blocks without a timeout until the slot is free. The slot is given back only
        ' after the native write has returned.
        SSemaphore.WaitOne()
        i32Ret = WritePrivateProfileStringIntern(lpApplicationName, lpKeyName, lpString, lpFileName)
        SSemaphore.Release()

        Return i32Ret
    End Function

    Public Declare Function WritePrivateProfileStringIntern Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer


    Public Shared Function ReadIniValueInt( _
    ByVal strSection As String, ByVal strKey As String, ByVal strFilename As String, _
    Optional ByVal i32DefaultValue As Integer = 0, _
    Optional ByVal i32BufferSize As Integer = 400 _
    ) As Integer

        Dim strTemp As String
        Dim i32Temp As Integer

        ' Passing the default as text means a missing key or file yields text that parses back to
        ' i32DefaultValue. Content that is not an integer also falls back to the default.
        strTemp = ReadIniValue(strSection, strKey, strFilename, i32DefaultValue.ToString, i32BufferSize)

        If Integer.TryParse(strTemp, i32Temp) Then
            Return i32Temp
        Else
            Return i32DefaultValue
        End If
    End Function

    Public Shared Function ReadIniValueBoolean( _
    ByVal strSection As String, ByVal strKey As String, ByVal strFilename As String, _
    Optional ByVal b1DefaultValue As Boolean = False, _
    Optional ByVal i32BufferSize As Integer = 400 _
    ) As Boolean

        Dim strTemp As String
        Dim b1Temp As Boolean

        strTemp = ReadIniValue(strSection, strKey, strFilename, b1DefaultValue.ToString, i32BufferSize)

        ' Boolean.TryParse accepts only True or False, in any letter case and with surrounding
        ' whitespace, so stored values such as 1 or yes return the default.
        If Boolean.TryParse(strTemp, b1Temp) Then
            Return b1Temp
        Else
            Return b1DefaultValue
        End If

    End Function

    'Vorsicht mit Umwandlung in String !!! 
    Public Shared Function ReadIniValueFloat( _
    ByVal strSection As String, ByVal strKey As String, ByVal strFilename As String, _
    Optional ByVal dDefaultValue As Decimal = 0, _
    Optional ByVal i32BufferSize As Integer = 400 _
    ) As Decimal

        Dim strTemp As String
        Dim dTemp As Decimal
        ' The fixed en-US culture makes the point the decimal separator on every machine, so 1.5
        ' reads as 1.5 even where the system uses a comma. Under NumberStyles.Number a comma
        ' counts as a group separator, so 1,5 reads as 15.
        Dim tCultureEN As System.Globalization.CultureInfo = _
        System.Globalization.CultureInfo.CreateSpecificCulture("en-US")


        strTemp = ReadIniValue(strSection, strKey, strFilename, dDefaultValue.ToString(tCultureEN), i32BufferSize)

        If Decimal.TryParse(strTemp, System.Globalization.NumberStyles.Number, tCultureEN, dTemp) Then
            Return dTemp
        Else
            Return dDefaultValue
        End If
    End Function


    Public Shared Function ReadIniValue( _
    ByVal strSection As String, ByVal strKey As String, ByVal strFilename As String, _
    ByVal strDefaultValue As String, _
    Optional ByVal i32BufferSize As Integer = 400) As String

        ' A missing file returns the default directly without calling the API.
        If Not System.IO.File.Exists(strFilename) Then
            Return strDefaultValue
        End If

        Dim sSummary As String
        Dim i32Len As Integer

        ' The space-filled buffer gives the native call room to write. The API copies at most
        ' i32BufferSize-1 characters, so longer values come back truncated, and the returned count
        ' cuts off the unused padding.
        sSummary = Space(i32BufferSize)
        i32Len = GetPrivateProfileStringA(strSection, strKey, strDefaultValue, sSummary, i32BufferSize, strFilename)

        Return sSummary.Substring(0, i32Len)
    End Function

    Public Shared Function WriteIniValueIfDiffers( _
    ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, ByVal strFilename As String _
    ) As Integer

        Dim b1KeyExists As Boolean
        Dim strVorher As String


        ' The existence check matters for empty values. A missing key reads back as the empty
        ' default, so without the check, writing an empty string to a missing key would be
        ' skipped. The method returns -1 when nothing was written, otherwise the API result.
        b1KeyExists = b1InitValueExist(strSection, strKey, strFilename)
        strVorher = ReadIniValue(strSection, strKey, strFilename, "")

        If (strVorher <> strValue) Or Not b1KeyExists Then
            Return WritePrivateProfileString(strSection, strKey, strValue, strFilename)
        Else
            Return -1   'nicht geschrieben
        End If
    End Function

    Public Shared Function WriteIniValueIntIfDiffers( _
    ByVal strSection As String, ByVal strKey As String, ByVal i32Value As Integer, ByVal strFilename As String _
    ) As Integer

        Dim b1KeyExists As Boolean
        Dim i32Vorher As Integer

        b1KeyExists = b1InitValueExist(strSection, strKey, strFilename)
        ' Integer.MaxValue is the read default. b1KeyExists keeps a missing key from counting as
        ' equal when i32Value is itself Integer.MaxValue. A key holding non-numeric text also
        ' reads as MaxValue and is rewritten.
        i32Vorher = ReadIniValueInt(strSection, strKey, strFilename, Integer.MaxValue)

        If (i32Vorher <> i32Value) Or Not b1KeyExists Then
            Return WritePrivateProfileString(strSection, strKey, i32Value.ToString, strFilename)
        Else
            Return -1   'nicht geschrieben
        End If
    End Function

    Public Shared Function b1InitValueExist(ByVal strSection As String, ByVal strKey As String, ByVal strFilename As String, Optional ByVal i32BufferSize As Integer = 100) As Boolean
        ' Sentinel default: a key counts as absent only when the read returns exactly this text. A
        ' key whose stored value equals the sentinel is therefore reported as absent.
        Dim strDefault As String = "^^^^^^^^"
        Dim strTest As String

        strTest = ReadIniValue(strSection, strKey, strFilename, strDefault, i32BufferSize)

        If (strTest = strDefault) Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "NetzwerkOps"

    ''' <summary>
    ''' Returns the address in canonical text form, or an empty string when it does not parse.
    ''' IPAddress.TryParse also accepts shortened numeric IPv4 forms, which come back expanded to
    ''' four dotted parts.
    ''' </summary>
    Public Overloads Shared Function strIPValid(ByVal strIP As String) As String
        Dim ipAddress As IPAddress = Nothing

        If IPAddress.TryParse(strIP, ipAddress) Then
            Return ipAddress.ToString
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Configured TCP/IP settings of one adapter. Each string holds the first registry entry, or
    ''' empty text when tGetConfiguredIPSettings found none.
    ''' </summary>
    Public Structure SIPSettings
        Dim b1DHCP As Boolean
        Dim strIP As String
        Dim strSubNetMask As String
        Dim strGateway As String
        Dim strDNS As String
    End Structure

    Public Shared Function tGetConfiguredIPSettings(ByVal tLANAdapter As NetworkInterface) As SIPSettings
        Dim strNICId As String
        Dim tRegistryKey As RegistryKey
        Dim tSIPSettings As New SIPSettings

        strNICId = tLANAdapter.Id

        Try
            ' Per-adapter TCP/IP settings live under the interface key named by the adapter's Id,
            ' opened read-only. If the key is absent nothing is filled in, so the struct keeps
            ' DHCP False and Nothing strings rather than empty ones.
            tRegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\Tcpip\Parameters\Interfaces\" & strNICId & "\", False)
            If Not tRegistryKey Is Nothing Then
                ' EnableDHCP is a DWORD: any non-zero value maps to True, and a missing value
                ' falls back to 0, giving False.
                tSIPSettings.b1DHCP = Convert.ToBoolean(tRegistryKey.GetValue("EnableDHCP", 0))

                Dim aTemp() As String = {}
                Dim strTemp() As String
                Dim b1Temp As Boolean = False

                Dim oObjectArray As Object
                ' IPAddress, SubNetMask and DefaultGateway are multi-string values read as
                ' String(), and only the first entry is kept. A missing value returns the empty
                ' array default, which leaves the field empty, as do an empty list or a value of
                ' another type.
                oObjectArray = tRegistryKey.GetValue("IPAddress", aTemp)
                If oObjectArray.GetType Is GetType(String()) Then
                    strTemp = CType(oObjectArray, String())
                    If strTemp.Length > 0 Then
                        tSIPSettings.strIP = strTemp(0)
                        b1Temp = True
                    End If
                End If
                If Not b1Temp Then
                    tSIPSettings.strIP = ""
                End If

                b1Temp = False
                oObjectArray = tRegistryKey.GetValue("SubNetMask", aTemp)
                If oObjectArray.GetType Is GetType(String()) Then
                    strTemp = CType(oObjectArray, String())
                    If strTemp.Length > 0 Then
                        tSIPSettings.strSubNetMask = strTemp(0)
                        b1Temp = True
                    End If
                End If
                If Not b1Temp Then
                    tSIPSettings.strSubNetMask = ""
                End If

                b1Temp = False
                oObjectArray = tRegistryKey.GetValue("DefaultGateway", aTemp)
                If oObjectArray.GetType Is GetType(String()) Then
                    strTemp = CType(oObjectArray, String())
                    If strTemp.Length > 0 Then
                        tSIPSettings.strGateway = strTemp(0)
                        b1Temp = True
                    End If
                End If
                If Not b1Temp Then
                    tSIPSettings.strGateway = ""
                End If

                b1Temp = False
                ' NameServer is read as a single string and copied whole. A missing value returns
                ' the String() default, which fails the type check and leaves the field empty.
                oObjectArray = tRegistryKey.GetValue("NameServer", aTemp)
                If oObjectArray.GetType Is GetType(String) Then
                    tSIPSettings.strDNS = CStr(oObjectArray)
                    b1Temp = True
                End If
                If Not b1Temp Then
                    tSIPSettings.strDNS = ""
                End If
                tRegistryKey.Close()
            End If
        Catch
            ' Any exception, such as missing registry access, blanks every field, so callers see
            ' an adapter with DHCP off and no addresses.
            tSIPSettings.b1DHCP = False
            tSIPSettings.strIP = ""
            tSIPSettings.strSubNetMask = ""
            tSIPSettings.strGateway = ""
            tSIPSettings.strDNS = ""
        End Try

        Return tSIPSettings
    End Function

    Public Shared Function strGetConfiguredIPSettings(ByVal tLANAdapter As NetworkInterface) As String
        Dim tSIPSettings As SIPSettings
        Dim strTemp As String

        tSIPSettings = tGetConfiguredIPSettings(tLANAdapter)
        strTemp = ""

        ' The result has six semicolon-separated fields: DHCP or NODHCP, IP, subnet mask, gateway,
        ' adapter name, DNS. Empty settings keep their separators, so a static adapter named LAN
        ' with nothing configured gives NODHCP;;;;LAN;
        If tSIPSettings.b1DHCP Then
            strTemp += "DHCP"
        Else
            strTemp += "NODHCP"
        End If
        strTemp += ";" + tSIPSettings.strIP
        strTemp += ";" + tSIPSettings.strSubNetMask
        strTemp += ";" + tSIPSettings.strGateway
        strTemp += ";" + tLANAdapter.Name
        strTemp += ";" + tSIPSettings.strDNS

        Return strTemp
    End Function

    Public Shared Function astrGetLANAdapter() As String()
        Dim atLAN As New List(Of String)
        ' Only loopback and tunnel interfaces are left out. Wireless and other non-Ethernet
        ' adapters are listed too, whatever their operational status.
        For Each tNetworkInterface As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            'list LAN adapters only (no VPN, etc.)
            If tNetworkInterface.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso tNetworkInterface.NetworkInterfaceType <> NetworkInterfaceType.Tunnel Then
                atLAN.Add(tNetworkInterface.Name)
            End If
        Next
        Return atLAN.ToArray()
    End Function

    Public Shared Function tGetLANAdapterByName(ByVal strName As String) As NetworkInterface
        For Each tNetworkInterface As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            ' Returns the first adapter whose name matches, or Nothing when none does.
            If tNetworkInterface.Name = strName Then
                Return tNetworkInterface
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function tGetIPAddressInformation(ByVal tNetworkInterface As NetworkInterface) As UnicastIPAddressInformation
        Dim tIPAddressInformation As UnicastIPAddressInformation

        If Not tNetworkInterface Is Nothing Then
            ' Takes the first IPv4 unicast address in the list. If the adapter is not up, the
            ' answer is Nothing as soon as that address is reached. Adapters without any IPv4
            ' address also give Nothing.
            If tNetworkInterface.GetIPProperties.UnicastAddresses.Count > 0 Then
                For ii = 0 To tNetworkInterface.GetIPProperties.UnicastAddresses.Count - 1
                    tIPAddressInformation = tNetworkInterface.GetIPProperties.UnicastAddresses.Item(ii)
                    If tIPAddressInformation.Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                        If tNetworkInterface.OperationalStatus = OperationalStatus.Up Then
                            Return tNetworkInterface.GetIPProperties.UnicastAddresses.Item(ii)
                        Else
                            Return Nothing
                        End If
                    End If
                Next
                Return Nothing
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function strGetIPAddressFromLANAdapter(ByVal tNetworkInterface As NetworkInterface) As String
        Dim tUnicastIPAddressInformation As UnicastIPAddressInformation

        ' An empty string stands for no usable IPv4 address, whether the adapter was Nothing, down
        ' or without IPv4.
        tUnicastIPAddressInformation = tGetIPAddressInformation(tNetworkInterface)
        If Not tUnicastIPAddressInformation Is Nothing Then
            Return tUnicastIPAddressInformation.Address.ToString
        End If

        Return ""
    End Function

    Public Shared Function strHostname2IP(ByVal strName As String) As String
        Dim strIP As String = ""

        Dim adressIP As IPAddress = Nothing
        ' Literal addresses skip DNS and are returned in canonical form. Otherwise the first
        ' address the resolver returns is used, which may be IPv6. A failed lookup throws from
        ' Dns.GetHostEntry because nothing here catches it.
        If IPAddress.TryParse(strName, adressIP) Then
            strIP = adressIP.ToString
        Else
            Dim ips As IPHostEntry = Dns.GetHostEntry(strName)
            If ips.AddressList.Length > 0 Then
                strIP = ips.AddressList(0).ToString
            End If
        End If

        Return strIP
    End Function

#End Region

#Region "DateTime"

    Public Shared Function strGetDateString(ByVal dDate As DateTime) As String

        Dim i32Temp As Integer

        ' Builds an eight-digit year-month-day stamp with zero padding, so month 3 and day 7
        ' become 03 and 07.
        strGetDateString = dDate.Year.ToString("0000")
        i32Temp = dDate.Month
        strGetDateString += i32Temp.ToString("00")
        i32Temp = dDate.Day
        strGetDateString += i32Temp.ToString("00")

        Return strGetDateString
    End Function

    Public Shared Function strGetDateTimeString(ByVal dDate As DateTime) As String
        strGetDateTimeString = strGetDateString(dDate)
        ' Appends hours, minutes and seconds in 24-hour form, two digits each, giving a
        ' fourteen-digit stamp.
        strGetDateTimeString += dDate.Hour.ToString("00")
        strGetDateTimeString += dDate.Minute.ToString("00")
        strGetDateTimeString += dDate.Second.ToString("00")

        Return strGetDateTimeString
    End Function

    ''' <summary>
    ''' Equals Int32.MaxValue. i32GetUnixTime returns 0 for times at or beyond it, as it does for
    ''' times before the epoch.
    ''' </summary>
    Public Const cI32Unixtime As Integer = 2147483647

#End Region

#Region "Time Zones"

    Public Shared Function i32GetUnixTime(ByVal dDate As DateTime) As Integer
        Dim dStart As Date = #1/1/1970#
        Dim sStartDifference As System.TimeSpan

        ' The subtraction ignores DateTime.Kind, so local and UTC values are treated alike. CInt
        ' rounds fractional seconds to the nearest even whole number: 1.5 s gives 2 and 2.5 s also
        ' gives 2.
        sStartDifference = dDate - dStart

        If (sStartDifference.TotalSeconds < cI32Unixtime) And (sStartDifference.TotalSeconds >= 0) Then
            Return CInt(sStartDifference.TotalSeconds)
        Else
            Return 0
        End If
    End Function

    Public Overloads Shared Function i32GetDateFromUnixTime(ByVal i32Unixtime As Integer) As DateTime
        Dim dStart As Date = #1/1/1970#
        Dim sStartDifference As System.TimeSpan

        ' Whole seconds since the epoch; negative input gives times before it. The result has Kind
        ' Unspecified, like the epoch literal.
        sStartDifference = New TimeSpan(0, 0, i32Unixtime)

        Return dStart.Add(sStartDifference)

    End Function

    Public Overloads Shared Function i32GetDateFromUnixTime(ByVal i64Unixtime As Long) As DateTime
        Dim dStart As Date = #1/1/1970#
        Dim sStartDifference As System.TimeSpan
        Dim i32seconds As Integer
        Dim i32ms As Integer

        Try
            ' Input is in milliseconds: 1500 gives 1 s and 500 ms, and -1500 gives -1 s and -500
            ' ms. If the seconds exceed Int32 range, the conversion throws, the exception is
            ' swallowed and both parts stay 0, so the epoch itself is returned.
            i32seconds = Convert.ToInt32(i64Unixtime \ 1000)
            i32ms = Convert.ToInt32(i64Unixtime Mod 1000)
        Catch

        End Try

        sStartDifference = New TimeSpan(0, 0, 0, i32seconds, i32ms)

        Return dStart.Add(sStartDifference)
    End Function

    ''' <summary>
    ''' Index of GMT +0:00 in the table below, returned for any offset the table does not list.
    ''' </summary>
    Public Const cI32CustomerGMTZone As Integer = 14

    Public Shared Function i32GetGMTZone(ByVal i32Hours As Integer, ByVal i32Minutes As Integer) As Integer
        ' Both arguments are combined into minutes, so both must carry the sign. Hours -3 and
        ' minutes -30 give -210 (index 10), while -3 and 30 give -150, which is unlisted and falls
        ' back to 14.
        Dim i32Time = i32Hours * 60 + i32Minutes

        Select Case i32Time
            Case -720
                Return 0    ' GMT -12:00 	Dateline
            Case -660
                Return 1    ' GMT -11:00 	Lafayette
            Case -600
                Return 2    ' GMT -10:00 	Hawaii
            Case -540
                Return 3    ' GMT -9:00 	Alaska
            Case -480
                Return 4    ' GMT -8:00 	Pacific Time (Los Angeles)
            Case -420
                Return 5    ' GMT -7:00 	Mountain Time (Arizona)
            Case -360
                Return 6    ' GMT -6:00 	Central Time (Chicago)
            Case -300
                Return 7    ' GMT -5:00 	Eastern Time (Lima, New York, Montreal)
            Case -270
                Return 8    ' GMT -4:30 	Caracas
            Case -240
                Return 9    ' GMT -4:00 	Eastern Canada, Brazil (West), La Paz
            Case -210
                Return 10    ' GMT -3:30 	Newfoundland
            Case -180
                Return 11    ' GMT -3:00 	Brazil (East), Greenland
            Case -120
                Return 12    ' GMT -2:00 	Mid-Atlantic
            Case -60
                Return 13    ' GMT -1:00 	Cape Verde Islands
            Case 0
                Return 14    ' GMT +0:00 	Europe: Dublin
            Case 60
                Return 15    ' GMT +1:00 	Central Europe: Berlin, Barcelona, Paris, Rome; West Central Africa: Lagos
            Case 120
                Return 16    ' GMT +2:00 	Eastern Europe: Athens; Sudan: Khartoum; Egypt: Cairo
            Case 180
                Return 17    ' GMT +3:00 	Eastern Africa: Addis Ababa; Moscow, St. Petersburg: Russia
            Case 210
                Return 18    ' GMT +3:30 	Iran: Tehran
            Case 240
                Return 19    ' GMT +4:00 	Armenia: Yerevan; Azerbaijan: Baku; Russia: Izhevsk, Samara; United Arab Emirates: Abu Dhabi, Muscat, Dubai
            Case 270
                Return 20    ' GMT +4:30 	Afghanistan: Kabul
            Case 300
                Return 21    ' GMT +5:00 	Kazakhstan: Ekaterinburg, Aqtau; Tajikistan: Dushanbe; Turkmenistan: Ashgabat; Uzbekistan: Tashkent
            Case 330
                Return 22    ' GMT +5:30 	India: Calcutta; Sri Lanka: Colombo
            Case 345
                Return 23    ' GMT +5:45 	Nepal: Katmandu
            Case 360
                Return 24    ' GMT +6:00 	Central Asia: Almaty, Novosibirsk; Bangladesh: Dhaka; Bhutan: Thimphu
            Case 390
                Return 25    ' GMT +6:30 	Burma, Rangoon
            Case 420
                Return 26    ' GMT +7:00 	Thailand: Bangkok; Indonesia: Jakarta, Pontornak; Vietnam: Hanoi; Russia: Krasnoyarsk
            Case 480
                Return 27    ' GMT +8:00 	China: Peking, Chungking, Hong Kong; Singapore; Taiwan: Taipei; Australia: Perth
            Case 540
                Return 28    ' GMT +9:00 	Japan: Tokyo; Korea: Seoul; Indonesia: Irian Jaya; Russia: Irkutsk
            Case 570
                Return 29    ' GMT +9:30 	Australia: Adelaide, Darwin
            Case 600
                Return 30    ' GMT +10:00 	Australia: Melbourne, Sydney, Brisbane
            Case 660
                Return 31    ' GMT +11:00 	Solomon Islands
            Case 720
                Return 32    ' GMT +12:00 	New Zealand: Wellington, Auckland
            Case 780
                Return 33    ' GMT +13:00 	Tonga
            Case Else
                Return cI32CustomerGMTZone

        End Select
    End Function

#End Region

#Region "Strings"

    ''' <summary>
    ''' Empty input becomes a lone backslash. Otherwise one is appended only when the last character
    ''' is not already a backslash, so repeated calls add nothing.
    ''' </summary>
    Public Shared Function strEnsureBackslash(ByVal strPath As String) As String
        If strPath.Length <> 0 Then
            If strPath.Substring(strPath.Length - 1, 1) <> "\" Then
                strPath += "\"
            End If
        Else
            strPath += "\"
        End If

        Return strPath
    End Function

    ''' <summary>
    ''' Same rule as strEnsureBackslash, applied to forward slashes.
    ''' </summary>
    Public Shared Function strEnsureSlash(ByVal strPath As String) As String
        If strPath.Length <> 0 Then
            If strPath.Substring(strPath.Length - 1, 1) <> "/" Then
                strPath += "/"
            End If
        Else
            strPath += "/"
        End If

        Return strPath
    End Function

#End Region

#Region "Math"

    ''' <summary>
    ''' Largest of three integers, found by chaining two Math.Max calls.
    ''' </summary>
    Public Shared Function Max3(ByVal int1 As Integer, ByVal int2 As Integer, ByVal int3 As Integer) As Integer
        Return Math.Max(Math.Max(int1, int2), int3)
    End Function

#End Region

End Class
End Namespace
