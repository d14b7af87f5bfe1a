' Sets the device clock by sending one non-datapack message whose payload is the 10-byte
' serialized DeviceTime. The reply carries nothing to parse, so OnResponseReceived just reports
' success.
Imports Ralrolor.WinCE
Imports Ralrolor.WinCE.MSP

Namespace WinCE.MSP
Friend NotInheritable Class SetSystemTimeCommand
    Inherits SetCommand

#Region "Fields"
    Private m_dataSent As Boolean
    Private m_time As DeviceTime
#End Region

#Region "Constructors"
    Public Sub New(time As DateTime)
        ' Milliseconds are dropped when the time is captured here.
        m_time = DeviceTime.FromDateTime(time)
    End Sub

#End Region

#Region "Methods"
    Public Overrides Function GetNextMessage() As Byte()
        ' The first call sends the time, and later calls return Nothing, which ends the transfer
        ' agent's send loop.
        If m_dataSent Then Return Nothing

        m_dataSent = True
        Payload = m_time.Serialize()

        Return BuildNonDatapackMessageBytes(&H80, &H0)
    End Function

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetSetClock
        End Get
    End Property

    Protected Overrides ReadOnly Property IsSetCommand() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsDatapackCommand() As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Return True
    End Function

End Class
End Namespace
