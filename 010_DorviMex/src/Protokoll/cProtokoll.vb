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
End Namespace
