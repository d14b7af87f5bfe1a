Imports System.IO
Namespace WinCE.MSP
''' <summary>
''' Handles deployment of a file on the remote device
''' </summary>
Friend Class FileReceiveCommand
    Inherits Command

    Private m_SourcePath As String
    Private m_DestinationPath As String
    ''' <summary>
    ''' The stream is open from the first (or only) fragment until the last one. Each reply in
    ''' between appends to it.
    ''' </summary>
    Private m_writer As FileStream

    ''' <summary>
    ''' Full path of the file to receive on the remote device
    ''' </summary>
    Public Property SourcePath() As String
        Get
            Return m_SourcePath
        End Get
        Private Set(ByVal value As String)
            m_SourcePath = value
        End Set
    End Property

    ''' <summary>
    ''' Full path to save the file on the local device
    ''' </summary>
    Public Property DestinationPath() As String
        Get
            Return m_DestinationPath
        End Get
        Private Set(ByVal value As String)
            m_DestinationPath = value
        End Set
    End Property

    ''' <summary>
    ''' Handles receiving of a file from the remote device
    ''' </summary>
    ''' <param name="sourcePath">Full path of the file to receive on the remote device</param>
    ''' <param name="destPath">Full path to save the file on the local device</param>
    Public Sub New(ByVal sourcePath As String, ByVal destPath As String)
        Me.New(sourcePath, destPath, False)
    End Sub

    ''' <summary>
    ''' Handles receiving of a file from the remote device
    ''' </summary>
    ''' <param name="sourcePath__1">Full path of the file to receive on the remote device</param>
    ''' <param name="destPath">Full path to save the file on the local device</param>
    ''' <param name="overwrite">Specifies whether existing files have to be overwritten</param>
    Public Sub New(ByVal sourcePath__1 As String, ByVal destPath As String, ByVal overwrite As Boolean)
        ' Both paths are checked before the local disk is touched, so bad input deletes and
        ' creates nothing.
        If String.IsNullOrEmpty(sourcePath__1) Then
            Throw New ArgumentException("Invalid sourcePath")
        End If
        If String.IsNullOrEmpty(destPath) Then
            Throw New ArgumentException("Invalid destPath")
        End If
        ' An existing destination is deleted here only when overwrite is True. Otherwise the
        ' constructor throws and no request is built.
        If System.IO.File.Exists(destPath) Then
            If Not overwrite Then
                Throw New IOException("Destination file already exists")
            Else
                System.IO.File.Delete(destPath)
            End If
        End If
        ' Missing parent folders are created now, so File.Create in OnResponseReceived finds the
        ' folder.
        If Not System.IO.Directory.Exists(Path.GetDirectoryName(destPath)) Then
            System.IO.Directory.CreateDirectory(Path.GetDirectoryName(destPath))
        End If

        ' The payload is "F", a tab (9), the ASCII source path and a zero byte. For example,
        ' "\a.txt" gives 9 bytes.
        Dim myPayload As New List(Of Byte)
        myPayload.Add(CType(AscW("F"), Byte))
        myPayload.Add(CType(9, Byte))
        myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes(sourcePath__1))
        myPayload.Add(0)
        Me.Payload = myPayload.ToArray
        Me.SourcePath = sourcePath__1
        Me.DestinationPath = destPath
    End Sub

    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case 2  ' ERROR_FILE_NOT_FOUND = 2
                Throw New System.IO.FileNotFoundException
            Case 3  ' ERROR_PATH_NOT_FOUND = 3
                Throw New System.IO.DirectoryNotFoundException
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetSetFileData
        End Get
    End Property

    ''' <summary>
    ''' Handles the response obtained from the remote device.
    ''' </summary>
    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim checkedLenght As Byte
        Dim pos As Integer

        CheckForError(responseData)

        ' CheckForError may leave an ErrorResponse here. Returning False then keeps that fragment
        ' out of the file.
        If TypeOf Response Is ErrorResponse Then
            If m_writer IsNot Nothing Then m_writer.Close()
            Return False
        End If

        ' Byte 13 of the header holds the fragment position and byte 14 this fragment's data
        ' length. The data starts at offset 16.
        Dim position As Datapack.FragmentPosition = CType(responseData(13), Datapack.FragmentPosition)

        Select Case position
            Case MSP.Datapack.FragmentPosition.First, MSP.Datapack.FragmentPosition.NotFragmented
                ' A first or unfragmented reply creates or truncates the file. A Mid fragment
                ' writes to the stream opened earlier, so fragments must arrive in order.
                m_writer = System.IO.File.Create(DestinationPath)
            Case MSP.Datapack.FragmentPosition.Mid
        End Select

        pos = 16
        ' The length is a single byte, so one fragment carries at most 255 data bytes.
        checkedLenght = responseData(14)

        Try
            m_writer.Write(responseData, pos, checkedLenght)
        Catch
            m_writer.Close()
            Throw
        End Try
        Select Case position
            Case MSP.Datapack.FragmentPosition.NotFragmented, MSP.Datapack.FragmentPosition.Last
                ' The stream is closed only on the last or only fragment.
                m_writer.Close()
        End Select

        Return True
    End Function
End Class
End Namespace
