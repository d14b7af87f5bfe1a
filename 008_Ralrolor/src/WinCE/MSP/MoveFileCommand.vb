' Moves or renames a file on the device. Source and destination travel as the two tab-separated
' parameters of an 'F' payload, and the overwrite flag is the trailing data byte. Both paths must
' be absolute before the base constructor builds anything.
Namespace WinCE.MSP

Friend NotInheritable Class MoveFileCommand
    Inherits FileSystemCommand

    ''' <summary>The overwrite flag goes as the data byte, "1" or "0".</summary>
    Public Sub New(ByVal source As String, ByVal destination As String, ByVal overwrite As Boolean)
        MyBase.New(FSCommandType.File, source, destination, If(overwrite, "1"c, "0"c))
    End Sub

    ''' <summary>
    ''' Maps error 183 to an IOException for an existing destination. Path-not-found is treated as a
    ''' directory error here, where the base class would report a missing file.
    ''' </summary>
    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case 3  ' ERROR_PATH_NOT_FOUND = 3
                Throw New System.IO.DirectoryNotFoundException
            Case 183    ' ERROR_ALREADY_EXISTS = 183
                Throw New System.IO.IOException("Destination file already exists")
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

    ''' <summary>
    ''' The source is checked fully before the destination, so when both are bad, the source error
    ''' is the one thrown.
    ''' </summary>
    Protected Overrides Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
        If parameter1 Is Nothing Then
            Throw New ArgumentNullException
        ElseIf parameter1 = String.Empty Then
            Throw New ArgumentException("Invalid source")
        ElseIf Not parameter1(0) = "\"c Then
            Throw New ArgumentException("Source path must be absolute")
        End If
        If parameter2 Is Nothing Then
            Throw New ArgumentNullException
        ElseIf parameter2 = String.Empty Then
            Throw New ArgumentException("Invalid destination")
        ElseIf Not parameter2(0) = "\"c Then
            Throw New ArgumentException("Destination path must be absolute")
        End If
    End Sub

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.FileSystemItemMove
        End Get
    End Property
End Class

End Namespace
