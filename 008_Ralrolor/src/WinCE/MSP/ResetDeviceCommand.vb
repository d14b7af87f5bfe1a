' Sends the Reset command type through the SetCommand base; no payload or response handling is
' defined here.
Imports Ralrolor.WinCE.MSP
Namespace WinCE.MSP 
Friend NotInheritable Class ResetDeviceCommand
    Inherits SetCommand

#Region "Constructors"
    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.Reset
        End Get
    End Property

#End Region

End Class
End Namespace
