' Abstract base for a connection that holds the port and protocol objects, a one-slot semaphore,
' an en-US culture, two optional logging callbacks and the list of devices on the connection. The
' constructor leaves port and protocol as Nothing, so a derived class or a caller must assign them
' through tPort and tProtokoll before use.
Imports System.Globalization
Imports DorviMex.Protokoll
Imports DorviMex.Port

Namespace Connection
Public MustInherit Class cConnection
    Protected _tPort As Port.cPort
    Protected WithEvents _tProtokoll As Protokoll.cProtokoll
    ''' <summary>
    ''' Created with one free slot and a maximum of one, so at most one holder at a time once
    ''' callers wait on it.
    ''' </summary>
    Protected _SCommunication As Threading.Semaphore
    Protected _strName As String
    Protected Const DEFAULTTIMEOUT As Integer = 2500
    Protected i32ConnectionErrorCount As Integer
    ''' <summary>
    ''' A fixed en-US culture that does not depend on the machine's regional settings.
    ''' </summary>
    Protected tCultureEN As CultureInfo
    Protected del_vLogCommunicationError As vLogCommunicationErrorDelegate
    Protected del_vLogInformation As vLogInfomrationDelegate
    Protected _ltDevices As List(Of Device.cDevice)
    Protected _i32MaxReconnects As Integer = 0

    Public Property tPort() As Port.cPort
        Get
            Return _tPort
        End Get
        Set(ByVal value As Port.cPort)
            _tPort = value
        End Set
    End Property

    Public Property tProtokoll() As Protokoll.cProtokoll
        Get
            Return _tProtokoll
        End Get
        Set(ByVal value As Protokoll.cProtokoll)
            _tProtokoll = value
        End Set
    End Property

    ReadOnly Property i32GetConnectionErrorCount() As Integer
        Get
            Return i32ConnectionErrorCount
        End Get
    End Property

    Delegate Sub vLogCommunicationErrorDelegate(ByVal strType As String, ByVal strAdr As String, ByVal i32Parameter As Integer, ByVal i32DS As Integer, ByVal strValue As String, ByVal strError As String, ByVal strConnection As String)
    Delegate Sub vLogInfomrationDelegate(ByVal strInfo As String)


    Protected Sub New(ByVal del_vLogErrorFunction As vLogCommunicationErrorDelegate, ByVal del_vLogInfoFunction As vLogInfomrationDelegate)
        _tPort = Nothing
        _tProtokoll = Nothing
        _strName = ""
        i32ConnectionErrorCount = 0
        _SCommunication = New Threading.Semaphore(1, 1)
        tCultureEN = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        del_vLogCommunicationError = del_vLogErrorFunction
        del_vLogInformation = del_vLogInfoFunction
        _ltDevices = New List(Of Device.cDevice)
    End Sub


    ''' <summary>
    ''' Alle Devices an dieser Verbindung
    ''' </summary>
    Public ReadOnly Property ltDevices() As List(Of Device.cDevice)
        Get
            ' Returns a snapshot: adding to or clearing it leaves _ltDevices unchanged, though the
            ' device objects themselves are shared.
            Dim ltList As New List(Of Device.cDevice)
            ltList.AddRange(_ltDevices)
            Return ltList
        End Get
    End Property

    ''' <summary>
    ''' Always returns True and does not check for duplicates, so the same device can be listed
    ''' twice.
    ''' </summary>
    Public Function b1AddDevice(ByVal tDevice As Device.cDevice) As Boolean
        _ltDevices.Add(tDevice)
        Return True
    End Function

    Public Function b1ClearDevices() As Boolean
        _ltDevices.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Does nothing when no information callback was passed to the constructor.
    ''' </summary>
    Public Sub vLogInfo(ByVal str As String)
        If del_vLogInformation IsNot Nothing Then
            del_vLogInformation(str)
        End If
    End Sub
End Class
End Namespace
