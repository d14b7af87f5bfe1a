Imports System.IO
Namespace WinCE.MSP
''' <summary>
''' Handles retrieving of a file from the remote device
''' </summary>
Friend NotInheritable Class GetFileCommand
    Inherits FileSystemCommand

    ''' <summary>
    ''' The stream is open from the first (or only) fragment until the last one.
    ''' </summary>
    Private m_writer As FileStream
    Private m_SourcePath As String
    Private m_DestinationPath As String

    ''' <summary>
    ''' Full path of the file to retrieve on the remote device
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
    ''' Handles retrieving of a file from the remote device
    ''' </summary>
    ''' <param name="sourcePath__1">Full path of the file to retrieve on the remote device</param>
    ''' <param name="destPath">Full path to save the file on the local device</param>
    Public Sub New(ByVal sourcePath__1 As String, ByVal destPath As String)
        ' The base constructor builds a payload from the source path before the checks below. That
        ' payload is replaced at the end of this constructor.
        MyBase.New(FSCommandType.File, sourcePath__1, Nothing)
        If sourcePath__1 Is Nothing Then
            Throw New ArgumentNullException
        ElseIf sourcePath__1 = String.Empty Then
            Throw New ArgumentException("Invalid sourcePath")
        ElseIf Not sourcePath__1(0) = "\"c Then
            Throw New ArgumentException("sourcePath must be absolute")
        End If
        If destPath Is Nothing Then
            Throw New ArgumentNullException
        ElseIf destPath = String.Empty Then
            Throw New ArgumentException("Invalid destPath")
        End If
        Me.SourcePath = sourcePath__1
        Me.DestinationPath = destPath
        ' There is no tab in this payload: "F", the ASCII source path and a zero terminator. For
        ' example, "\a" gives 'F','\','a',0.
        Me.Payload = System.Text.Encoding.ASCII.GetBytes("F" & SourcePath & vbNullChar)
    End Sub

    ''' <summary>
    ''' Handles the response obtained from the remote device.
    ''' </summary>
    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        Dim checkedLenght As Byte
        Dim pos As Integer

        Try
            CheckForError(responseData)

            ' Byte 13 holds the fragment position and byte 14 the fragment length. The data starts at
            ' offset 16.
            Dim position As Datapack.FragmentPosition = CType(responseData(13), Datapack.FragmentPosition)

            Select Case position
                Case MSP.Datapack.FragmentPosition.First, MSP.Datapack.FragmentPosition.NotFragmented
                    ' File.Create truncates any existing destination. This command never checks for an
                    ' existing file.
                    m_writer = System.IO.File.Create(DestinationPath)
                Case MSP.Datapack.FragmentPosition.Mid
            End Select

            pos = 16
            ' A one-byte length limits each fragment to 255 data bytes.
            checkedLenght = responseData(14)

            m_writer.Write(responseData, pos, checkedLenght)
            Select Case position
                Case MSP.Datapack.FragmentPosition.NotFragmented, MSP.Datapack.FragmentPosition.Last
                    ' The stream is closed only on the last or only fragment, so fragments must arrive
                    ' in order.
                    m_writer.Close()
            End Select
        Catch
            If m_writer IsNot Nothing Then m_writer.Close()
            Throw
        End Try

        Return True
    End Function

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetSetFileData
        End Get
    End Property
End Class
End Namespace
