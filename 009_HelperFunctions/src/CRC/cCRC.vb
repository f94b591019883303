Namespace CRC

''' <summary>
''' CRC-16/CCITT of the UABus frames: polynomial &amp;H1021, most significant bit first, no
''' reflection and no final XOR; the start value is the caller's (&amp;HFFFF for frames, 0 for a
''' file, or the previous result to chain blocks).
''' </summary>
Public Class cCRC

    ''' <summary>
    ''' Returns the CRC low byte first, as it is placed in a frame. With b1SkipCRCBytes the last two
    ''' bytes, the frame's CRC slots, are left out, so a sender (slots still zero) and a receiver
    ''' (slots filled) make the same call on the whole frame.
    ''' </summary>
    Public Shared Function ai8CalcChecksum(ByVal aui8Data() As Byte, ByVal ui16StartValue As UInt16, ByVal b1SkipCRCBytes As Boolean) As Byte()
        Dim ui32CRC As UInt32 = ui16StartValue
        Dim i32Length As Integer = aui8Data.Length
        If b1SkipCRCBytes Then i32Length -= 2

        For i32Byte As Integer = 0 To i32Length - 1
            ui32CRC = ui32CRC Xor (CUInt(aui8Data(i32Byte)) << 8)
            For i32Bit As Integer = 0 To 7
                If (ui32CRC And &H8000UI) <> 0 Then
                    ui32CRC = ((ui32CRC << 1) Xor &H1021UI) And &HFFFFUI
                Else
                    ui32CRC = (ui32CRC << 1) And &HFFFFUI
                End If
            Next
        Next

        Return New Byte() {CByte(ui32CRC And &HFF), CByte(ui32CRC >> 8)}
    End Function

End Class
End Namespace
