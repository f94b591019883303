Namespace Connection

    ''' <summary>
    ''' The result of one command, or a frame the device sent by itself (DataIncoming). b1Success
    ''' is True only for the expected ACK; tError then is 0, else the device's NAK code or one of
    ''' the GUI_* codes.
    ''' </summary>
    Public Class cDratarelMessage
        Public ui8Address As Byte
        Public ui8NrOfBytes As Byte
        Public ui16FrameType As UInt16
        Public ui16FrameCount As UInt16
        Public aui8RequestMessage() As Byte
        Public aui8RecieveMessage() As Byte
        Public aui8Values() As Byte
        Public AdditionalInfo As Object
        Public tMessageType As EDratarelMessageType
        Public tError As EErrorTypes
        Public b1Success As Boolean
        Public i64Ticks As Long

        Public Enum EDratarelMessageType
            rNone
            rACK
            rNAK
            rRequest
            rInvalid
            rInvalidFrameCount
            rInvalidChecksum
        End Enum

        ''' <summary>
        ''' The codes of cConnectionDratarel.EErrors, plus two names the callers test:
        ''' eErrorInfoLine = &amp;H1000001, the device's "power cycle required" answer, and
        ''' eODOperationPending = &amp;H8000022, the SDO device-state code, which a device in its
        ''' bootloader gives while its application cannot serve a request.
        ''' </summary>
        Public Enum EErrorTypes As Integer
            Glbl_EErrors_NoError = cConnectionDratarel.EErrors.Glbl_EErrors_NoError
            Glbl_EErrors_PowerCycleRequired = cConnectionDratarel.EErrors.Glbl_EErrors_PowerCycleRequired
            Glbl_EErrors_SDO_DEVICESTATE = cConnectionDratarel.EErrors.Glbl_EErrors_SDO_DEVICESTATE
            Glbl_EErrors_GeneralError = cConnectionDratarel.EErrors.Glbl_EErrors_GeneralError
            Glbl_EErrors_UsernamePasswordWrong = cConnectionDratarel.EErrors.Glbl_EErrors_UsernamePasswordWrong
            Glbl_EErrors_LoginFirst = cConnectionDratarel.EErrors.Glbl_EErrors_LoginFirst
            Glbl_EErrors_InsufficientFunctionPermissions = cConnectionDratarel.EErrors.Glbl_EErrors_InsufficientFunctionPermissions
            Glbl_EErrors_SerF_Busy = cConnectionDratarel.EErrors.Glbl_EErrors_SerF_Busy
            Glbl_EErrors_SDO_OBJUNKNOWN = cConnectionDratarel.EErrors.Glbl_EErrors_SDO_OBJUNKNOWN
            Glbl_EErrors_GUI_Timeout = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_Timeout
            Glbl_EErrors_GUI_NoConnection = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_NoConnection
            Glbl_EErrors_GUI_Invalid = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_Invalid
            Glbl_EErrors_GUI_WrongAdress = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_WrongAdress
            Glbl_EErrors_GUI_InvalidFrameCount = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_InvalidFrameCount
            Glbl_EErrors_GUI_NotSupported = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_NotSupported
            Glbl_EErrors_GUI_InvalidChecksum = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_InvalidChecksum
            Glbl_EErrors_GUI_PemFileInvalid = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_PemFileInvalid
            Glbl_EErrors_GUI_CannotConnectServer = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_CannotConnectServer
            Glbl_EErrors_GUI_NoResponseFromLicenseServer = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_NoResponseFromLicenseServer
            Glbl_EErrors_GUI_InvalidServerCertificate = cConnectionDratarel.EErrors.Glbl_EErrors_GUI_InvalidServerCertificate
            eErrorInfoLine = Glbl_EErrors_PowerCycleRequired
            eODOperationPending = Glbl_EErrors_SDO_DEVICESTATE
        End Enum
    End Class
End Namespace
