' Asks the device for its clock with an empty payload and turns the reply into a
' GetSystemTimeResponse holding a DateTime.
Imports Ralrolor.WinCE
Imports Ralrolor.WinCE.MSP


Namespace WinCE.MSP
Friend Class GetSystemTimeCommand
    Inherits Command

#Region "Constructors"
    Public Sub New()
        Payload = Nothing
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' False keeps SerialTransferAgent from asking for further fragments after the first reply.
    ''' </summary>
    Public Overrides ReadOnly Property IsDatapackCommand() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetSetClock
        End Get

    End Property

#End Region

#Region "Methods"
    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        ' The time fields are read from fixed index 14 of the reply, so the offset and length
        ' arguments are not used.
        Dim _time As DeviceTime = DeviceTime.Deserialize(responseData, 14)

        Response = New GetSystemTimeResponse(_time.ToDateTime())

        Return True
    End Function

#End Region

End Class
End Namespace
