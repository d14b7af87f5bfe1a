' Lists the files under an absolute device path, with the search pattern as the second parameter
' of an 'F' request. Names arrive one per message and are collected into a single
' ItemListResponse, created when the first message arrives.
Namespace WinCE.MSP

Friend NotInheritable Class GetFileListCommand
    Inherits FileSystemCommand

    Public Sub New(ByVal path As String, ByVal searchPattern As String)
        MyBase.New(FSCommandType.File, path, searchPattern)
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

    ''' <summary>
    ''' Adds no codes of its own. Every error goes to FileSystemCommand, where path-not-found
    ''' becomes FileNotFoundException because this is a file command.
    ''' </summary>
    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim pos, checkedLenght As Integer

        CheckForError(responseData)

        If Response Is Nothing Then
            Response = New ItemListResponse()
        End If

        pos = 16
        ' Uses the same framing as the directory listing: ASCII from offset 16 up to six bytes
        ' before the end, with trailing zeros trimmed. For example, length 40 gives 18 bytes.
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
