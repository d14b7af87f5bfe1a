' Asks the device whether a file-system item exists and wraps the answer in an ItemExistsResponse.
' The path is checked during the base constructor, so a bad path throws before any payload is
' built.
Namespace WinCE.MSP

Friend NotInheritable Class FileExistsCommand
    Inherits FileSystemCommand

    Public Sub New(ByVal path As String)
        MyBase.New(FSCommandType.File, path, Nothing)
    End Sub

    Protected Overrides Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
        If Not parameter1 Is Nothing Then
            If parameter1 = String.Empty Then
                Throw New ArgumentException("Invalid path")
            End If

            If Not parameter1(0) = "\"c Then
                Throw New ArgumentException("Path must be absolute")
            End If
        Else
            Throw New ArgumentNullException
        End If
    End Sub

    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case 3 ' ERROR_PATH_NOT_FOUND = 3
                Throw New System.IO.DirectoryNotFoundException
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetFileSystemItemExists
        End Get
    End Property

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim res As Byte = responseData(16)
        ' The single byte at offset 16 is the answer: zero maps to Exists = True, and any other
        ' value maps to False.
        Me.Response = New ItemExistsResponse(res = 0)
        Return True
    End Function
End Class

End Namespace
