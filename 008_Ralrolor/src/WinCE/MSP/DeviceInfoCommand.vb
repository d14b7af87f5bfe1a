' Requests device information and reads it from a fixed 32-byte ASCII field at byte 48 of the
' reply, dropping trailing NULs.
Imports System.Text

Namespace WinCE.MSP
    Friend NotInheritable Class DeviceInfoCommand
        Inherits Command

        ''' <summary>
        ''' Overrides the base without the 0x9F error check, ignores offset and length, and always
        ''' returns True.
        ''' </summary>
        Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
            Dim start As Integer = 48
            Const l As Integer = 32

            Dim raw As String = Encoding.ASCII.GetString(responseData, start, l)

            Dim info As String = raw.TrimEnd(Chr(0))

            Me.Response = New DeviceInfoResponse(info)

            Return True
        End Function
        Public Sub New()

        End Sub

        Public Overrides ReadOnly Property CommandType As RemoteDeviceCommandType
            Get
                Return RemoteDeviceCommandType.GetSetInfo
            End Get
        End Property

    End Class
End Namespace
