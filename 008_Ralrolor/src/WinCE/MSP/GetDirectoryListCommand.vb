' Lists the entries under an absolute device path, with the search pattern sent as the second
' parameter or left out when it is Nothing. Each reply message carries one name.
' OnResponseReceived appends that name to one ItemListResponse, created on the first message, so
' Response builds up across messages.
Namespace WinCE.MSP

Friend NotInheritable Class GetDirectoryListCommand
    Inherits FileSystemCommand

    Public Sub New(ByVal path As String, ByVal searchPattern As String)
        MyBase.New(FSCommandType.Directory, path, searchPattern)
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

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim pos, checkedLenght As Integer

        CheckForError(responseData)

        If Response Is Nothing Then
            Response = New ItemListResponse()
        End If

        pos = 16
        ' The name starts at offset 16, and the last 6 bytes of the message are left out. For
        ' example, length 30 leaves 8 bytes. Trailing zero bytes are then trimmed, and empty names
        ' are skipped.
        checkedLenght = length - pos - 6
        Dim toAdd As String = System.Text.Encoding.ASCII.GetString(responseData, pos, checkedLenght).TrimEnd(New Char() {Chr(0)})
        If Not String.IsNullOrEmpty(toAdd) Then TryCast(Response, ItemListResponse).AddItem(toAdd)

        Return True
    End Function

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetFileSystemItemList
        End Get
    End Property
End Class

End Namespace
