Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Starts the MDT500 stand-in (stubs/MDT500/start.sh) on its own serial cable, opens the port with
''' a Communicator and finds the device once; stops all of it at the end. The test process has
''' stubs/serial/libptyshim.so preloaded (the README's test command sets LD_PRELOAD).
''' </summary>
Public Class MDT500Fixture
    Implements IDisposable

    Public ReadOnly Port As String
    Public ReadOnly Comm As Communicator
    Private ReadOnly _work As String
    Private ReadOnly _control As String
    Private ReadOnly _standIn As Process

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "stubs", "MDT500", "start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        _work = Path.Combine(Path.GetTempPath(), "mdt500-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(_work)
        _control = Path.Combine(_work, "control")

        Dim start As New ProcessStartInfo("bash", """" & Path.Combine(root, "stubs", "MDT500", "start.sh") & """ /dev/ttyUSB-MDT500-" & Path.GetFileName(_work))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.EnvironmentVariables("MDT500_CONTROL") = _control
        _standIn = Process.Start(start)
        Port = _standIn.StandardOutput.ReadLine()

        Comm = New Communicator
        Comm.PortOpen(Port, 115200)
        Comm.FindDevices()
    End Sub

    ''' <summary>The device the last FindDevices found.</summary>
    Public ReadOnly Property Device As CDevice
        Get
            Return Comm.Devices(0)
        End Get
    End Property

    ''' <summary>Makes the stand-in spoil its next reply: "bad-crc" or "wrong-source".</summary>
    Public Sub SpoilNextReply(ByVal fault As String)
        Using fifo As New FileStream(_control, FileMode.Open, FileAccess.Write)
            Dim line As Byte() = Text.Encoding.ASCII.GetBytes(fault & vbLf)
            fifo.Write(line, 0, line.Length)
        End Using
        System.Threading.Thread.Sleep(200)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Comm.PortClose()
        Finally
            Process.Start("kill", "-TERM " & _standIn.Id).WaitForExit()
            _standIn.WaitForExit(10000)
            Directory.Delete(_work, True)
        End Try
    End Sub

End Class

<CollectionDefinition("MDT500")>
Public Class MDT500Collection
    Implements ICollectionFixture(Of MDT500Fixture)
End Class
