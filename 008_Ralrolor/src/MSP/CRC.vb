Namespace MSP

    ''' <summary>
    ''' CRC-16 of MSP frames: polynomial &amp;H1021, most significant bit first, no final XOR.
    ''' The seed chains calls, so a frame's CRC is Calculate(Calculate(0, header, 0, 10), rest...).
    ''' </summary>
    Public NotInheritable Class CRC

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs count bytes of data, from offset on, through the CRC that seed holds so far.
        ''' </summary>
        Public Shared Function Calculate(ByVal seed As UInt16, ByVal data() As Byte, ByVal offset As Integer, ByVal count As Integer) As UInt16
            Dim value As Integer = seed
            For i As Integer = offset To offset + count - 1
                value = value Xor (CInt(data(i)) << 8)
                For b As Integer = 1 To 8
                    If (value And &H8000) <> 0 Then
                        value = ((value << 1) Xor &H1021) And &HFFFF
                    Else
                        value = (value << 1) And &HFFFF
                    End If
                Next
            Next
            Return CUShort(value)
        End Function

    End Class

End Namespace
