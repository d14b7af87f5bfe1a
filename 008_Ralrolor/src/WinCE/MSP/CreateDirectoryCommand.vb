' Asks the device to create a directory at one absolute path, with no second path or data byte.
Namespace WinCE.MSP
    Friend Class CreateDirectoryCommand
        Inherits FileSystemCommand

        Public Sub New(ByVal path As String)
            MyBase.New(FileSystemCommand.FSCommandType.Directory, path, Nothing)
        End Sub

        ''' <summary>
        ''' The path must be non-null, non-empty and begin with a backslash; otherwise
        ''' ArgumentNullException or ArgumentException is thrown.
        ''' </summary>
        Protected Overrides Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
            If parameter1 Is Nothing Then Throw New ArgumentNullException
            If parameter1 = String.Empty Then Throw New ArgumentException("Invalid path")
            If parameter1(0) <> "\"c Then Throw New ArgumentException("Path must be absolute")
        End Sub

        Public Overrides ReadOnly Property CommandType As RemoteDeviceCommandType
            Get
                Return RemoteDeviceCommandType.FileSystemItemCreate
            End Get
        End Property
    End Class
End Namespace
