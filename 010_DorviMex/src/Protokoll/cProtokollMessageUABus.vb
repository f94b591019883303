' Wraps one UA-Bus telegram as raw bytes, together with its decoded values, a validity result and
' a slot for extra info. The read-only properties read header fields from fixed offsets 0 to 6 of
' aui8Telegramm. When the array is missing or too short, they return a fallback instead of
' throwing.
Namespace Protokoll
Public Class cProtokollMessageUABus

	'UA-Bus Telegramm
	Public aui8Telegramm() As Byte
	Public aui8Values() As Byte
	Public tMessageType As EUABusMessageType
	Public AdditionalInfo As Object

	''' <summary>
	''' Because construction goes through vClearFields, a new message reports rNone until a decoder
	''' sets a result.
	''' </summary>
	Public Sub New()
		vClearFields()
	End Sub

	''' <summary>
	''' Lets one instance be reused for the next frame without keeping stale fields from the
	''' previous one.
	''' </summary>
	Public Sub vClearFields()
		aui8Telegramm = Nothing
		aui8Values = Nothing
		tMessageType = EUABusMessageType.rNone
		AdditionalInfo = Nothing
	End Sub

	''' <summary>
	''' The value comes from the two bytes at offsets 5 and 6, so the check needs at least 7 bytes;
	''' a 6-byte telegram gives 0.
	''' </summary>
	Public ReadOnly Property ui16FrameType() As UInt16
		Get
			If ((aui8Telegramm IsNot Nothing) _
						AndAlso (aui8Telegramm.Length >= 7)) Then
				Return HelperFunctions.Conversion.cConvert.ui16BytesToUShort(aui8Telegramm, 5)
			Else
				Return 0
			End If
		End Get
	End Property

	Public ReadOnly Property ui16FrameCount() As UInt16
		Get
			If ((aui8Telegramm IsNot Nothing) _
						AndAlso (aui8Telegramm.Length >= 4)) Then
				Return HelperFunctions.Conversion.cConvert.ui16BytesToUShort(aui8Telegramm, 2)
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' CType does not check the byte against the enum's members, so any value at offset 6 is passed
	''' through unchanged.
	''' </summary>
	Public ReadOnly Property eFrameTypeGroup() As cProtokollUABus.MsgRouter_EFrameTypeGrp_t
		Get
			If ((aui8Telegramm IsNot Nothing) _
						AndAlso (aui8Telegramm.Length >= 7)) Then
				Return CType(aui8Telegramm(6), cProtokollUABus.MsgRouter_EFrameTypeGrp_t)
			Else
				Return cProtokollUABus.MsgRouter_EFrameTypeGrp_t.Invalid
			End If
		End Get
	End Property

	Public ReadOnly Property eFrameTypeFunction() As Byte
		Get
			If ((aui8Telegramm IsNot Nothing) _
						AndAlso (aui8Telegramm.Length >= 6)) Then
				Return aui8Telegramm(5)
			Else
				Return CByte(&HFF)
			End If
		End Get
	End Property

	Public ReadOnly Property ui8NrOfBytes() As Byte
		Get
			If ((aui8Telegramm IsNot Nothing) _
						AndAlso (aui8Telegramm.Length >= 5)) Then
				Return aui8Telegramm(4)
			Else
				Return CByte(&H0)
			End If
		End Get
	End Property

	Public ReadOnly Property ui8SysbusAdr() As Byte
		Get
			If ((aui8Telegramm IsNot Nothing) _
						AndAlso (aui8Telegramm.Length >= 2)) Then
				Return aui8Telegramm(1)
			Else
				Return CByte(&H0)
			End If
		End Get
	End Property

	Public ReadOnly Property ui8Adress() As Byte
		Get
			If ((aui8Telegramm IsNot Nothing) _
						AndAlso (aui8Telegramm.Length >= 1)) Then
				Return aui8Telegramm(0)
			Else
				Return CByte(&H0)
			End If
		End Get
	End Property

End Class
End Namespace
