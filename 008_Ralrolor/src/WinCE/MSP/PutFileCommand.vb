Imports System.IO
Namespace WinCE.MSP
''' <summary>
''' Handles the deployment of a file to a remote device.
''' </summary>
Friend NotInheritable Class PutFileCommand
    Inherits FileSystemCommand

    Private m_firstDatapack As Boolean      ' segnala l'invio del primo pacchetto dati

    Private m_file As FileStream
    Private m_toSend As Long
    Private m_packetNumber As Integer
    Private m_overwrite As Boolean

    Private m_SourcePath As String
    Private m_DestinationPath As String

    Public Property SourcePath() As String
        Get
            Return m_SourcePath
        End Get
        Private Set(ByVal value As String)
            m_SourcePath = value
        End Set
    End Property

    Public Property DestinationPath() As String
        Get
            Return m_DestinationPath
        End Get
        Private Set(ByVal value As String)
            m_DestinationPath = value
        End Set
    End Property

    ''' <param name="sourcePath__1">Path of the file on the local device</param>
    ''' <param name="destPath">Path of the file on the remote device to which the deployed file must be saved</param>
    Public Sub New(ByVal sourcePath__1 As String, ByVal destPath As String, ByVal overwrite As Boolean)
        ' The base payload built from the local path is replaced in GetNextMessage before anything
        ' is sent.
        MyBase.New(FSCommandType.File, sourcePath__1, Nothing)
        If sourcePath__1 Is Nothing Then
            Throw New ArgumentNullException
        ElseIf sourcePath__1 = String.Empty Then
            Throw New ArgumentException("Invalid sourcePath")
        End If
        If destPath Is Nothing Then
            Throw New ArgumentNullException
        ElseIf destPath = String.Empty Then
            Throw New ArgumentException("Invalid destPath")
        ElseIf Not destPath(0) = "\"c Then
            Throw New ArgumentException("destPath must be absolute")
        End If
        Me.SourcePath = sourcePath__1
        Me.DestinationPath = destPath
        Me.m_firstDatapack = True
        Me.m_overwrite = overwrite

    End Sub

    ''' <summary>
    ''' Releases the local file if the transfer stopped before the last fragment.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If Not Me.m_file Is Nothing Then
            Me.m_file.Close()
            Me.m_file = Nothing
        End If
        MyBase.Finalize()
    End Sub

    Public Overrides ReadOnly Property IsCompositeCommand() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case 183    ' ERROR_ALREADY_EXISTS = 183
                Throw New IOException
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

    Protected Overrides ReadOnly Property IsSetCommand() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Frees the local file when the transfer fails part way.
    ''' </summary>
    Public Overrides Sub OnCommandFailure()
        If Not Me.m_file Is Nothing Then
            Me.m_file.Close()
            Me.m_file = Nothing
        End If
    End Sub

    Public Overrides Function GetNextMessage() As Byte()
        ' all datapacks sent
        If Me.LastSent Then
            ' Return Nothing to avoid sending empty (1 byte) datapacks at last packet send
            Return Nothing
        Else
            ' 1st stage -> sends file info
            Dim position As Datapack.FragmentPosition
            Dim PayloadSize As Byte
            If Me.AllPathInfoSentSent = False Then
                Dim myPayload As New List(Of Byte)

                ' The first message names the target: "F", a tab, the ASCII destination path, a
                ' tab, the overwrite flag and a zero byte.
                myPayload.Add(CType(AscW("F"), Byte))
                myPayload.Add(CType(9, Byte))
                myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes(Me.DestinationPath))
                myPayload.Add(CType(9, Byte))
                ' 49 and 48 are the ASCII characters '1' and '0'.
                myPayload.Add(CType(If(Me.m_overwrite = True, 49, 48), Byte))
                myPayload.Add(CType(0, Byte))
                Me.Payload = myPayload.ToArray()

                position = Datapack.FragmentPosition.NotFragmented
                Me.AllPathInfoSentSent = True
                ' Makes the next call open the local file and start the data messages.
                Me.m_firstDatapack = True

                ' No More Flags
                PayloadSize = CType(0, Byte)
            Else
                ' 2nd stage -> sends file data
                ' Payload contains the entire content of the file, or a fragment of it
                ' Configures flags
                PayloadSize = CType(64, Byte)

                If Me.m_firstDatapack Then
                    Me.m_file = System.IO.File.OpenRead(Me.SourcePath)
                    Me.m_toSend = Me.m_file.Length
                    ' A file that fits one data message (251 bytes or less) is marked
                    ' NotFragmented; a longer file starts with First.
                    If Me.m_toSend <= 251 Then
                        position = Datapack.FragmentPosition.NotFragmented
                    Else
                        position = Datapack.FragmentPosition.First
                    End If
                    Me.m_firstDatapack = False
                Else
                    position = Datapack.FragmentPosition.Mid
                End If
                ' A zero-length file goes through with an empty payload as one message. Otherwise,
                ' when nothing is left, the method returns Nothing.
                If Me.m_toSend <= 0 Then
                    If Me.m_file.Length = 0 Then
                        ' If the file lenght is 0 we just setup a 0 arrays as payload and proceed to one fragment only process
                    Else
                        Return Nothing
                    End If

                End If

                ' Each data message carries at most 251 bytes. For example, a 600-byte file goes
                ' as 251 (First), 251 (Mid) and 98 (Last).
                Dim toFill As Integer = 251
                If Me.m_toSend <= toFill Then
                    toFill = CInt(Me.m_toSend)
                    ' A remainder that fits one message makes it Last, except for a single unfragmented
                    ' message.
                    If position <> Datapack.FragmentPosition.NotFragmented Then
                        position = Datapack.FragmentPosition.Last
                    End If
                End If
                Me.Payload = New Byte(toFill - 1) {}
                Dim res As Integer = Me.m_file.Read(Me.Payload, 0, toFill)
                ' Only the bytes actually read are subtracted.
                Me.m_toSend -= res
                ' On Last, or once the whole file has been read, the file is closed and LastSent
                ' is set, so the next call returns Nothing.
                If position = Datapack.FragmentPosition.Last OrElse Me.m_toSend <= 0 Then
                    Me.m_file.Close()
                    Me.m_file = Nothing
                    Me.LastSent = True
                End If
            End If

            ' The flags byte is the position bits OR 128 OR PayloadSize: 0 for the path message
            ' and 64 for data messages.
            Return BuildMessageBytes(position, CByte(CByte(position) Or 128 Or PayloadSize), CType(0, Byte))
        End If
    End Function

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetSetFileData
        End Get
    End Property

#Region "Protected implementation"
    Private LastSent As Boolean
    Private AllPathInfoSentSent As Boolean
#End Region
End Class
End Namespace
