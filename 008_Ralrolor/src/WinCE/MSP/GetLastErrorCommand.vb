' Fetches the device's last error code. The 32-bit value at offset 16 of the reply becomes an
' ErrorResponse, and the handler always returns True.
Namespace WinCE.MSP

Friend NotInheritable Class GetLastErrorCommand

    Inherits Command

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim errCode As Integer

        errCode = BitConverter.ToInt32(responseData, 16)

        Me.Response = New ErrorResponse(errCode)

        Return True
    End Function

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetLastException
        End Get
    End Property
End Class

End Namespace
