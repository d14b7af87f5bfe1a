' A payload-free command carrying any given command type, so GetNextMessage builds a single
' 18-byte header-and-trailer message with LEN 0 and then returns Nothing.
Namespace WinCE.MSP

    Friend NotInheritable Class SendNext
        Inherits Command

        Private m_commandType As RemoteDeviceCommandType

        Public Sub New(ByVal type As RemoteDeviceCommandType)
            Me.Payload = Nothing

            m_commandType = type
        End Sub

        Public Overrides ReadOnly Property CommandType() As Ralrolor.WinCE.MSP.RemoteDeviceCommandType
            Get
                Return m_commandType
            End Get
        End Property

    End Class
End Namespace
