' Asks the device whether a directory exists at an absolute path. The reply byte at 0x10 is read:
' zero gives ItemExistsResponse(True), and anything else gives False.
Namespace WinCE.MSP
    Friend NotInheritable Class DirectoryExistsCommand
        Inherits FileSystemCommand

        Public Sub New(ByVal path As String)
            MyBase.New(FileSystemCommand.FSCommandType.Directory, path, Nothing)
        End Sub

        Protected Overrides Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
            If parameter1 Is Nothing Then Throw New ArgumentNullException
            If parameter1 = String.Empty Then Throw New ArgumentException("Invalid path")
            If parameter1(0) <> "\"c Then Throw New ArgumentException("Path must be absolute")
        End Sub

        Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
            ' Offset 16 matches the datapack start 12 plus Datapack.PAYLOAD_OFFSET 4; offset and
            ' length are ignored, and the 0x9F error check is not made.
            Dim status As Byte = responseData(&H10)
            Response = New ItemExistsResponse(status = 0)
            Return True
        End Function

        Public Overrides ReadOnly Property CommandType As Ralrolor.WinCE.MSP.RemoteDeviceCommandType
            Get
                Return RemoteDeviceCommandType.GetFileSystemItemExists
            End Get
        End Property

    End Class
End Namespace
