' Lists the physical port kinds; RS485 is the only one defined.
Namespace Port
Public Enum EPortType
	RS485
End Enum
End Namespace
