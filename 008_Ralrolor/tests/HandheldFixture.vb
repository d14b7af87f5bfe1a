Imports System.IO

''' <summary>
''' Starts the handheld stand-in (stubs/Handheld/start.sh) on a temporary folder, finds the handheld
''' the way FMHCSyncTool does (the port named "Field Communicator" at 921600 baud, FindDevices,
''' SelectDevices(Of WinCEDevice)) and stops both afterwards. The test process needs
''' LD_PRELOAD=stubs/serial/libptyshim.so for SerialPort to open the pty.
''' </summary>
Public Class HandheldFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "handheld-" & Guid.NewGuid().ToString("N"))
    ''' <summary>Where tests keep the host's side of their copies.</summary>
    Public ReadOnly HostFolder As String = Folder & "-host"
    Public ReadOnly Comm As New Communicator
    Public ReadOnly Device As WinCEDevice
    Private ReadOnly standIn As Process
    Private ReadOnly standInLog As New Concurrent.BlockingCollection(Of String)

    Public Sub New()
        Dim repo As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until System.IO.File.Exists(Path.Combine(repo.FullName, "stubs", "Handheld", "start.sh"))
            repo = repo.Parent
        Loop
        Directory.CreateDirectory(Folder)
        Dim start As New ProcessStartInfo("bash", """" & Path.Combine(repo.FullName, "stubs", "Handheld", "start.sh") & """ """ & Folder & """")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        standIn = Process.Start(start)
        AddHandler standIn.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then standInLog.Add(e.Data)
        standIn.BeginErrorReadLine()
        Try
            Dim line As String = standIn.StandardOutput.ReadLine()
            If line Is Nothing OrElse Not line.StartsWith("ready") Then Throw New InvalidOperationException("Handheld stand-in did not start")

            Dim port As String = Comm.GetPorts().First(Function(p) p.Contains("Field Communicator"))
            Comm.PortOpen(port, 921600)
            Comm.FindDevices(False, True, False, False, 1, 239)
            Device = Comm.SelectDevices(Of WinCEDevice)("")(0)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>The served folder's path for a handheld path such as "\a\b.txt".</summary>
    Public Function Local(ByVal devicePath As String) As String
        Return Path.Combine(Folder, devicePath.TrimStart("\"c).Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    ''' <summary>Waits up to 5 s for the stand-in to write this line to its standard error.</summary>
    Public Function StandInLogged(ByVal line As String) As Boolean
        Dim logged As String = Nothing
        Do While standInLog.TryTake(logged, 5000)
            If logged = line Then Return True
        Loop
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Comm.PortClose()
        Process.Start("kill", "-TERM " & standIn.Id).WaitForExit()
        standIn.WaitForExit(10000)
        For Each f As String In {Folder, HostFolder}
            If Directory.Exists(f) Then Directory.Delete(f, True)
        Next
    End Sub

End Class
