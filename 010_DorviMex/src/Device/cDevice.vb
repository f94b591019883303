Namespace Device
''' <summary>
''' A device on a connection (element of cConnection.ltDevices).
''' </summary>
Public Class cDevice
End Class
End Namespace
