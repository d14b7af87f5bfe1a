' Represents one Windows CE target reached over a serial link, built on the shared CDevice base.
' The constructor wires a SerialTransferAgent to the owning Communicator and forwards its
' communication errors as this object's own event. It then builds directory, file, registry and
' revision helpers that each hold a reference back to this device. File copies validate both paths
' locally and can optionally check or prepare paths on the device. They then send a transfer
' command through the agent and resend it while an exception with the bad-CRC message comes back,
' up to 50 attempts. Clock access and reset are single request-response exchanges, and the name,
' part number and serial number are registry reads through the helper.
Option Explicit On
Option Infer Off

Public Class WinCEDevice
    Inherits Ralrolor.CDevice

#Region " Properties "

#Region " Constants "

    Private Const DefaultBaudRate As Integer = 921600

#End Region

#Region " Fields "

    ''' <summary>
    ''' All five are assigned once, in the Owner constructor, through the private setters; outside
    ''' code can read them but not replace them.
    ''' </summary>
    Private m_Agent As Ralrolor.WinCE.MSP.SerialTransferAgent
    Private m_Directory As Ralrolor.WinCE.Directory
    Private m_File As Ralrolor.WinCE.File
    Private m_Registry As Ralrolor.WinCE.Registry
    Private m_RevisionInfo As Ralrolor.WinCE.RevisionInfo

#End Region

#Region " Events "

    ''' <summary>
    ''' Raised whenever the agent raises its own CommunicationError, with this device as sender and
    ''' empty event args, so subscribers never need a reference to the agent.
    ''' </summary>
    Friend Event CommunicationError As EventHandler

#End Region

#Region " Attributes "

    Friend Property Agent As Ralrolor.WinCE.MSP.SerialTransferAgent
        Get
            Return Me.m_Agent
        End Get
        Private Set(ByVal value As Ralrolor.WinCE.MSP.SerialTransferAgent)
            Me.m_Agent = value
        End Set
    End Property

    Public Property Directory As Ralrolor.WinCE.Directory
        Get
            Return Me.m_Directory
        End Get
        Private Set(ByVal value As Ralrolor.WinCE.Directory)
            Me.m_Directory = value
        End Set
    End Property

    Public Property File As Ralrolor.WinCE.File
        Get
            Return Me.m_File
        End Get
        Private Set(value As Ralrolor.WinCE.File)
            Me.m_File = value
        End Set
    End Property

    Friend Property Registry As Ralrolor.WinCE.Registry
        Get
            Return Me.m_Registry
        End Get
        Private Set(ByVal value As Ralrolor.WinCE.Registry)
            Me.m_Registry = value
        End Set
    End Property

    Friend Property RevisionInfo As Ralrolor.WinCE.RevisionInfo
        Get
            Return Me.m_RevisionInfo
        End Get
        Private Set(ByVal value As Ralrolor.WinCE.RevisionInfo)
            Me.m_RevisionInfo = value
        End Set
    End Property

#End Region

#End Region

#Region " Construction And Destruction "

    ''' <summary>
    ''' Always throws, so a device can only exist with an owner supplied through New(Owner).
    ''' </summary>
    Public Sub New()
        Throw New System.Exception("Parameterless construction not allowed.  An Owner must be defined.  Use CDevice.New(Owner) instead.")
    End Sub

    ''' <summary>
    ''' Always throws; callers share one instance instead of cloning it.
    ''' </summary>
    Public Sub New(ByVal CopyFrom As CDevice)
        Throw New System.Exception("Copy construction not allowed.  Use a reference to the original CDevice instance instead.")
    End Sub

    Public Sub New(ByVal Owner As Communicator)
        ' VB requires the base constructor call first, so a null Owner reaches CDevice.New before
        ' the check below rejects it.
        MyBase.New(Owner)

        If Owner Is Nothing Then
            Throw New System.Exception("An existing, non-null Owner must be provided")
        End If

        ' The agent is built from the same owner before the helpers below are given this device
        ' and before Init runs.
        Me.Agent = New Ralrolor.WinCE.MSP.SerialTransferAgent(Owner)
        AddHandler Me.Agent.CommunicationError, Sub() RaiseEvent CommunicationError(Me, EventArgs.Empty)

        Me.Directory = New Ralrolor.WinCE.Directory(Me)
        Me.File = New Ralrolor.WinCE.File(Me)
        Me.Registry = New Ralrolor.WinCE.Registry(Me)
        Me.RevisionInfo = New Ralrolor.WinCE.RevisionInfo(Me)

        ' Init is called only after every field has been set.
        Me.Init()
    End Sub

#End Region

#Region " Command Methods "

    ''' <summary>
    ''' Short form: no overwrite and no device-side checks.
    ''' </summary>
    Public Sub CopyFileToDevice(ByVal remotePath As String, ByVal localPath As String)
        Me.CopyFileToDevice(remotePath, localPath, False)
    End Sub

    ''' <summary>
    ''' Overwrite is chosen by the caller; device-side checks stay off.
    ''' </summary>
    Public Sub CopyFileToDevice(ByVal remotePath As String, ByVal localPath As String, ByVal overwrite As Boolean)
        Me.CopyFileToDevice(remotePath, localPath, overwrite, False)
    End Sub

    ''' <summary>
    ''' Arguments are remotePath then localPath, the reverse order of CopyFileFromDevice.
    ''' </summary>
    Friend Sub CopyFileToDevice(ByVal remotePath As String, ByVal localPath As String, ByVal overwrite As Boolean, ByVal doRemoteValidation As Boolean)

        If localPath Is Nothing Then
            Throw New ArgumentNullException
        End If

        If remotePath Is Nothing Then
            Throw New ArgumentNullException
        End If

        ' Trimming happens before the empty checks, so a path made only of spaces is rejected as
        ' empty rather than sent.
        localPath = localPath.Trim
        remotePath = remotePath.Trim

        If localPath = String.Empty Then
            Throw New ArgumentException
        End If

        If remotePath = String.Empty Then
            Throw New ArgumentException
        End If

        ' The host's invalid-character sets are applied to the device path as well as to the local
        ' one.
        Dim invalidPathChars As Char() = System.IO.Path.GetInvalidPathChars

        ' The directory part and the file name are tested against separate sets; for a bare name
        ' such as report.txt the directory part is empty, the intersection has no items and the
        ' check passes.
        If System.Linq.Enumerable.Intersect(Of Char)(invalidPathChars, System.IO.Path.GetDirectoryName(localPath)).Count > 0 Then
            Throw New ArgumentException
        End If

        If System.Linq.Enumerable.Intersect(Of Char)(invalidPathChars, System.IO.Path.GetDirectoryName(remotePath)).Count > 0 Then
            Throw New ArgumentException
        End If

        Dim invalidFileNameChars As Char() = System.IO.Path.GetInvalidFileNameChars

        If System.Linq.Enumerable.Intersect(Of Char)(invalidFileNameChars, System.IO.Path.GetFileName(localPath)).Count > 0 Then
            Throw New ArgumentException
        End If

        If System.Linq.Enumerable.Intersect(Of Char)(invalidFileNameChars, System.IO.Path.GetFileName(remotePath)).Count > 0 Then
            Throw New ArgumentException
        End If

        Dim retryCount As Integer
        Dim response As WinCE.MSP.IResponse = Nothing

        ' With validation on, a missing device directory is created before the local file is
        ' checked, so a missing local file still leaves that directory on the device.
        If doRemoteValidation Then

            If Not Me.Directory.Exists(System.IO.Path.GetDirectoryName(remotePath)) Then
                Me.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(remotePath))
            End If

            ' The local directory check is skipped when the path has no directory part, that is,
            ' for a file relative to the current directory.
            If System.IO.Path.GetDirectoryName(localPath) <> String.Empty AndAlso Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(localPath)) Then
                Throw New System.IO.DirectoryNotFoundException
            End If

            If Not System.IO.File.Exists(localPath) Then
                Throw New System.IO.FileNotFoundException
            End If

        End If

        ' Attempt budget, spent only by bad-CRC failures.
        retryCount = 50

        Do

            Try
                ' A fresh command is built for each attempt.
                Dim command As New Ralrolor.WinCE.MSP.PutFileCommand(localPath, remotePath, overwrite)

                response = Me.Agent.SendData(command)

                ' A timeout response becomes a TimeoutException, which the catch below rethrows at
                ' once because its message does not match, so timeouts are never retried.
                If TypeOf response Is Ralrolor.WinCE.MSP.TimeoutResponse Then
                    Throw New TimeoutException
                End If

            Catch ex As Exception

                ' Retry is chosen by exact message text; any other exception ends the copy
                ' immediately.
                If ex.Message = "Bad CRC on response" Then
                    retryCount -= 1
                Else
                    Throw ex
                End If

                ' Continue Do jumps to the Loop Until test, so after 50 failed attempts the count
                ' reaches 0 and the loop stops.
                Continue Do

            End Try

            ' Reached only on success, which leaves retryCount above zero.
            Exit Do

        Loop Until retryCount <= 0

        ' Zero here means all 50 attempts hit the bad-CRC case; the last response is discarded.
        If retryCount <= 0 Then
            Throw New System.IO.IOException("Bad CRC on response")
        End If

    End Sub

    ''' <summary>
    ''' Public form: no overwrite and no device-side checks. Arguments are localPath then
    ''' remotePath.
    ''' </summary>
    Public Sub CopyFileFromDevice(ByVal localPath As String, ByVal remotePath As String)
        Me.CopyFileFromDevice(localPath, remotePath, False, False)
    End Sub

    ''' <summary>
    ''' Same validation and retry scheme as CopyFileToDevice, but it sends a FileReceiveCommand
    ''' instead of a PutFileCommand.
    ''' </summary>
    Friend Sub CopyFileFromDevice(ByVal localPath As String, ByVal remotePath As String, ByVal overwrite As Boolean, ByVal doRemoteValidation As Boolean)

        If localPath Is Nothing Then
            Throw New ArgumentNullException
        End If

        If remotePath Is Nothing Then
            Throw New ArgumentNullException
        End If

        localPath = localPath.Trim
        remotePath = remotePath.Trim

        If localPath = String.Empty Then
            Throw New ArgumentException
        End If

        If remotePath = String.Empty Then
            Throw New ArgumentException
        End If

        Dim invalidPathChars As Char() = System.IO.Path.GetInvalidPathChars

        If System.Linq.Enumerable.Intersect(Of Char)(invalidPathChars, System.IO.Path.GetDirectoryName(localPath)).Count > 0 Then
            Throw New ArgumentException
        End If

        If System.Linq.Enumerable.Intersect(Of Char)(invalidPathChars, System.IO.Path.GetDirectoryName(remotePath)).Count > 0 Then
            Throw New ArgumentException
        End If

        Dim invalidFileNameChars As Char() = System.IO.Path.GetInvalidFileNameChars

        If System.Linq.Enumerable.Intersect(Of Char)(invalidFileNameChars, System.IO.Path.GetFileName(localPath)).Count > 0 Then
            Throw New ArgumentException
        End If

        If System.Linq.Enumerable.Intersect(Of Char)(invalidFileNameChars, System.IO.Path.GetFileName(remotePath)).Count > 0 Then
            Throw New ArgumentException
        End If

        ' Unlike the upload path, nothing is created on the device: a missing device directory or
        ' file throws before any transfer command is sent, and the local side is not checked.
        If doRemoteValidation Then

            If Not Me.Directory.Exists(System.IO.Path.GetDirectoryName(remotePath)) Then
                Throw New System.IO.DirectoryNotFoundException
            End If

            If Not Me.File.Exists(remotePath) Then
                Throw New System.IO.FileNotFoundException
            End If

        End If

        Dim retryCount As Integer
        Dim response As WinCE.MSP.IResponse = Nothing

        retryCount = 50

        Do

            Try
                Dim command As New Ralrolor.WinCE.MSP.FileReceiveCommand(remotePath, localPath, overwrite)

                response = Me.Agent.SendData(command)

                If TypeOf response Is Ralrolor.WinCE.MSP.TimeoutResponse Then
                    Throw New TimeoutException
                End If

            Catch ex As Exception

                If ex.Message = "Bad CRC on response" Then
                    retryCount -= 1
                Else
                    Throw ex
                End If

                Continue Do

            End Try

            Exit Do

        Loop Until retryCount <= 0

        If retryCount <= 0 Then
            Throw New System.IO.IOException("Bad CRC on response")
        End If

    End Sub

    ''' <summary>
    ''' Each get and each set is a separate round trip to the device; nothing is cached.
    ''' </summary>
    Public Property SystemTime As Date
        Get
            Return Me.GetSystemTime
        End Get
        Set(ByVal value As Date)
            Me.SetSystemTime(value)
        End Set
    End Property

    Friend Function GetSystemTime() As Date
        Dim command As New Ralrolor.WinCE.MSP.GetSystemTimeCommand
        Dim response As Ralrolor.WinCE.MSP.IResponse = Me.Agent.SendData(command)
        If TypeOf response Is Ralrolor.WinCE.MSP.TimeoutResponse Then
            Throw New TimeoutException
        End If
        ' Only a timeout is turned into an exception here; the reply is then read as a
        ' GetSystemTimeResponse.
        Return TryCast(response, Ralrolor.WinCE.MSP.GetSystemTimeResponse).Time
    End Function

    Friend Sub SetSystemTime(ByVal time As DateTime)

        ' Years 1980 through 2030 inclusive are accepted: 2030-12-31 passes, while 2031-01-01
        ' throws before any command is sent.
        If time.Year < 1980 OrElse time.Year > 2030 Then
            Throw New ArgumentOutOfRangeException
        End If

        Dim command As New Ralrolor.WinCE.MSP.SetSystemTimeCommand(time)
        Dim response As Ralrolor.WinCE.MSP.IResponse = Me.Agent.SendData(command)
        If TypeOf response Is Ralrolor.WinCE.MSP.TimeoutResponse Then
            Throw New TimeoutException
        End If
    End Sub

#End Region

#Region " Interface - CModule "

    Friend Overrides Sub LoadLFEFile(ByVal Filename As String)
        Throw New NotImplementedException
    End Sub
    Friend Overrides Sub LoadLFEString(ByVal LFEInfoString As String)
        MyBase.LoadLFEString(LFEInfoString)
    End Sub
    Public Overrides Sub DumpLFEFile(ByVal Filename As String)
        Throw New NotImplementedException
    End Sub
    Public Overrides Function DumpLFEString() As String
        Throw New NotImplementedException
    End Function

#End Region

#Region " Interface - CDevice "

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Overrides Sub FindModules()
        ' stubbed
    End Sub
    Public Overrides Function iopGetModules() As Ralrolor.CModule()
        Return Nothing
    End Function

#End Region

#Region " Overrides - CDevice "

    ''' <summary>
    ''' The agent's reply is not inspected, so a timeout here raises nothing.
    ''' </summary>
    Public Overrides Sub Reset()
        Dim command As New Ralrolor.WinCE.MSP.ResetDeviceCommand
        Me.Agent.SendData(command)
    End Sub

    Public Overrides Function SelectModules(ByVal SearchString As String) As Ralrolor.CModule()
        Return Nothing
    End Function

    Public Overrides Function SelectModules(ByVal ModuleClass As CModule.EModuleClass, Optional ByVal ModuleType As CModule.EModuleType = CModule.EModuleType.UNKNOWN) As CModule()
        Return Nothing
    End Function

    Public Overrides Function SModule(ByVal Name As String) As CModule
        Return Nothing
    End Function

#End Region

#Region " Overrides - CCommandSet "

    Public Overloads Overrides ReadOnly Property ComBridgeModule() As CModule
        Get
            Return Nothing
        End Get
    End Property
    Public Overrides ReadOnly Property FirmwareSuiteRev() As String
        Get
            Return ""
        End Get
    End Property
    Public Overloads Overrides ReadOnly Property Modules As Ralrolor.CModule()
        Get
            Return Nothing
        End Get
    End Property
    Public Overrides Property Name As String
        Get
            ' The nickname is read from this path under the LocalMachine hive; an absent value
            ' yields an empty string, and any other value is turned into text with ToString.
            Dim nameValue As Object = Me.Registry.LocalMachine.GetValue("Ralrolor\FC5100App\DeviceNickname")

            If nameValue Is Nothing Then
                Return String.Empty
            End If

            Return nameValue.ToString
        End Get
        Set(value As String)
            ' Writes back to the same path that the getter reads.
            Me.Registry.LocalMachine.SetValue("Ralrolor\FC5100App\DeviceNickname", value)
        End Set
    End Property
    Friend Overrides ReadOnly Property ProductID As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String
        Get
            Return ""
        End Get
    End Property
    Public Overloads Overrides ReadOnly Property ProductName As String
        Get
            ' The product name is taken from the part-number value, with the same empty-string
            ' fallback.
            Dim partNumberValue As Object = Me.Registry.LocalMachine.GetValue("Ralrolor\FC5100\PartNumber")

            If partNumberValue Is Nothing Then
                Return String.Empty
            End If

            Return partNumberValue.ToString
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property StackSN() As String
        Get
            ' The stack serial number comes from a sibling value under the same key as the part
            ' number.
            Dim serialNumber As Object = Me.Registry.LocalMachine.GetValue("Ralrolor\FC5100\SerialNumber")

            If serialNumber Is Nothing Then
                Return String.Empty
            End If

            Return serialNumber.ToString
        End Get
    End Property

#End Region

End Class
