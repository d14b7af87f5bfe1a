' Asks the device for the attributes, size and three timestamps of one file-system item and turns
' the reply into an ItemAttributesResponse. The constructor passes the path to FileSystemCommand,
' which runs ValidateParameters before it builds the 'F' payload. OnResponseReceived then reads
' the fields at fixed offsets and stores the result in Response.
Namespace WinCE.MSP

Friend NotInheritable Class FileAttributesCommand
    Inherits FileSystemCommand

    Public Sub New(ByVal path As String)
        MyBase.New(FSCommandType.File, path, Nothing)
    End Sub

    ''' <summary>
    ''' Rejects null, empty and relative paths. A device path counts as absolute only when it starts
    ''' with a backslash, so "\Windows" passes and "Windows" throws.
    ''' </summary>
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
    ''' Path-not-found becomes DirectoryNotFoundException here, although the base class would report
    ''' a file command's missing path as FileNotFoundException.
    ''' </summary>
    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case 3  ' ERROR_PATH_NOT_FOUND = 3
                Throw New System.IO.DirectoryNotFoundException
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetFileSystemItemAttributes
        End Get
    End Property

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim itLow, itHigh As Integer
        Dim attrib As Integer

        Dim pos As Integer = 16

        attrib = BitConverter.ToInt32(responseData, pos)
        Dim res As New ItemAttributesResponse(attrib)

        ' An attribute value of -1 marks a missing item, and then only the attributes are set.
        If Not attrib = -1 Then
            pos += 4
            itLow = BitConverter.ToInt32(responseData, pos)
            pos += 4
            itHigh = BitConverter.ToInt32(responseData, pos)

            ' Masking the low word stops sign extension: low -1 with high 1 gives &H1FFFFFFFF, not
            ' a negative size.
            res.Size = (CLng(itLow) And &HFFFFFFFFL) Or (CLng(itHigh) << 32)

            pos += 4
            res.CreationTime = DateTime.FromFileTime(BitConverter.ToInt64(responseData, pos))
            pos += 8
            res.LastAccessTime = DateTime.FromFileTime(BitConverter.ToInt64(responseData, pos))
            pos += 8
            res.LastWriteTime = DateTime.FromFileTime(BitConverter.ToInt64(responseData, pos))
        End If
        Response = res
        Return True
    End Function
End Class

End Namespace
