Imports System.IO
Imports Xunit

''' <summary>
''' The WinCE handheld jobs through a WinCEDevice that the Communicator found on the stand-in.
''' Each test works in its own folder of the handheld.
''' </summary>
Public Class HandheldTests
    Implements IClassFixture(Of HandheldFixture)

    ''' <summary>
    ''' One HandheldFixture serves the whole class, so every test shares the same device, port and
    ''' served folder. Tests use separate remote paths so they do not see each other's files.
    ''' </summary>
    Private ReadOnly hh As HandheldFixture
    Private ReadOnly dev As WinCEDevice

    Public Sub New(ByVal fixture As HandheldFixture)
        hh = fixture
        dev = fixture.Device
    End Sub

    ''' <summary>
    ''' Each call makes a fresh GUID subfolder under HostFolder, so sent and received copies never
    ''' collide across loop passes or tests, and the fixture's Dispose removes them all.
    ''' </summary>
    Private Function LocalTemp(ByVal name As String) As String
        Dim folder As String = Path.Combine(hh.HostFolder, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, name)
    End Function

    <Fact>
    Public Sub CommunicatorHandsOutTheHandheldOnItsPort()
        ' Exactly one device is found on the port, and it comes back as a WinCEDevice.
        Assert.IsType(Of WinCEDevice)(Assert.Single(hh.Comm.Devices))
        ' Two different filter strings both select it, and the result is the same instance the
        ' fixture holds, not a new one.
        Assert.Same(dev, Assert.Single(hh.Comm.SelectDevices(Of WinCEDevice)("HH5100000001")))
        Assert.Same(dev, Assert.Single(hh.Comm.SelectDevices(Of WinCEDevice)("FC5100")))
        ' A filter that matches nothing gives an empty list, not an exception, even for the base
        ' type CDevice.
        Assert.Empty(hh.Comm.SelectDevices(Of CDevice)("no such device"))
    End Sub

    <Fact>
    Public Sub FileCopiedToTheHandheldComesBackTheSame()
        ' 600 bytes go out in three fragments each way; 253 bytes, just over one message, go out
        ' as First and Last.
        dev.Directory.CreateDirectory("\copy")
        For Each size As Integer In {600, 253}
            Dim content(size - 1) As Byte
            ' Seeding Random with the size makes the bytes the same on every run, so a failure can
            ' be repeated.
            Call New Random(size).NextBytes(content)
            Dim sent As String = LocalTemp("sent.bin")
            Dim back As String = LocalTemp("back.bin")
            System.IO.File.WriteAllBytes(sent, content)

            ' Overwrite is True because the second pass writes over the 600-byte file from the
            ' first. Getting back exactly 253 bytes shows the old file was replaced, not written
            ' over in place.
            dev.CopyFileToDevice("\copy\data.bin", sent, True)
            dev.CopyFileFromDevice(back, "\copy\data.bin")

            ' The device's copy is checked directly in the served folder and then the copy brought
            ' back, so a fault in either direction can be told apart.
            Assert.Equal(content, System.IO.File.ReadAllBytes(hh.Local("\copy\data.bin")))
            Assert.Equal(content, System.IO.File.ReadAllBytes(back))
        Next
    End Sub

    <Fact>
    Public Sub CopyToAnExistingRemoteFileWithoutOverwriteIsRefused()
        Dim sent As String = LocalTemp("a.txt")
        System.IO.File.WriteAllText(sent, "new")
        Directory.CreateDirectory(hh.Local("\keep"))
        System.IO.File.WriteAllText(hh.Local("\keep\a.txt"), "old")

        ' With the overwrite argument left out, the copy is refused, and the remote file keeps its
        ' old text.
        Assert.Throws(Of IOException)(Sub() dev.CopyFileToDevice("\keep\a.txt", sent))
        Assert.Equal("old", System.IO.File.ReadAllText(hh.Local("\keep\a.txt")))

        dev.CopyFileToDevice("\keep\a.txt", sent, True)
        Assert.Equal("new", System.IO.File.ReadAllText(hh.Local("\keep\a.txt")))
        ' A copy sent as one message leaves the local file closed.
        Using New FileStream(sent, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub MissingRemoteFileIsReportedAsFileNotFound()
        Dim back As String = LocalTemp("missing.txt")

        ' The missing remote file raises FileNotFoundException, and no empty local file is left
        ' behind.
        Assert.Throws(Of FileNotFoundException)(Sub() dev.CopyFileFromDevice(back, "\missing.txt"))
        Assert.False(System.IO.File.Exists(back))
    End Sub

    <Fact>
    Public Sub FilesMatchingAWildcardAreListedFromEverySubfolder()
        ' These paths test the matching rules. c.DCF must match case-insensitively, d.dcf needs
        ' the recursive search two levels down, b.txt must not match, and other.dcf is a folder
        ' whose name fits the pattern but must not be listed as a file.
        For Each p As String In {"\lib\a.dcf", "\lib\b.txt", "\lib\sub\c.DCF", "\lib\sub\deeper\d.dcf", "\lib\other.dcf\e.txt"}
            Directory.CreateDirectory(Path.GetDirectoryName(hh.Local(p)))
            System.IO.File.WriteAllText(hh.Local(p), p)
        Next

        Dim found As String() = dev.Directory.GetFiles("\lib", "*.dcf", SearchOption.AllDirectories)

        ' The results are sorted with ordinal comparison because the listing order is not fixed.
        ' Paths come back in the device's backslash form with their stored case.
        Assert.Equal({"\lib\a.dcf", "\lib\sub\c.DCF", "\lib\sub\deeper\d.dcf"}, found.OrderBy(Function(p) p, StringComparer.Ordinal))
        ' GetDirectories without a search option lists only the direct subfolders, so deeper is
        ' not among them.
        Assert.Equal({"\lib\other.dcf", "\lib\sub"}, dev.Directory.GetDirectories("\lib").OrderBy(Function(p) p, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub FilesAndFoldersAreCreatedMovedAndDeleted()
        ' One call creates both \work and \work\src.
        dev.Directory.CreateDirectory("\work\src")
        System.IO.File.WriteAllText(hh.Local("\work\src\a.txt"), "a")

        dev.File.Move("\work\src\a.txt", "\work\src\b.txt")
        dev.File.Copy("\work\src\b.txt", "\work\src\c.txt")
        dev.Directory.Move("\work\src", "\work\dst")

        Assert.False(dev.Directory.Exists("\work\src"))
        Assert.Equal({"\work\dst\b.txt", "\work\dst\c.txt"}, dev.Directory.GetFiles("\work\dst").OrderBy(Function(p) p, StringComparer.Ordinal))
        ' Copying onto the existing c.txt without overwrite is refused with IOException.
        Assert.Throws(Of IOException)(Sub() dev.File.Copy("\work\dst\b.txt", "\work\dst\c.txt"))
        ' A non-empty folder is refused unless the recursive flag is given, as the deletion below
        ' does.
        Assert.Throws(Of IOException)(Sub() dev.Directory.Delete("\work\dst"))

        dev.File.Delete("\work\dst\b.txt")
        dev.Directory.Delete("\work", True)
        ' The check is made on the host side, so the removal is proven in the served folder
        ' itself.
        Assert.False(Directory.Exists(hh.Local("\work")))
    End Sub

    <Fact>
    Public Sub ExistsAndAttributesDescribeFilesAndFolders()
        Directory.CreateDirectory(hh.Local("\info\sub"))
        System.IO.File.WriteAllText(hh.Local("\info\f.txt"), "12345")

        Dim fi As New WinCE.FileInfo(dev, "\info\f.txt")
        Dim di As New WinCE.DirectoryInfo(dev, "\info\sub")

        Assert.True(dev.File.Exists("\info\f.txt"))
        ' File.Exists is false for a folder path, and Directory.Exists is false for a path that
        ' does not exist.
        Assert.False(dev.File.Exists("\info\sub"))
        Assert.True(dev.Directory.Exists("\info\sub"))
        Assert.False(dev.Directory.Exists("\info\none"))
        Assert.True(fi.Exists)
        Assert.Equal("f.txt", fi.Name)
        ' WriteAllText stores the five ASCII characters as 5 bytes, so Length is 5.
        Assert.Equal(5L, fi.Length)
        ' A plain file reports exactly Archive, and a folder reports exactly Directory, with no
        ' other flags.
        Assert.Equal(FileAttributes.Archive, fi.Attributes)
        Assert.True(di.Exists)
        Assert.Equal("sub", di.Name)
        Assert.Equal(FileAttributes.Directory, di.Attributes)
        ' The root "\" counts as an existing folder, and a FileInfo for a missing file constructs
        ' without error and reports Exists as False.
        Assert.True(New WinCE.DirectoryInfo(dev, "\").Exists)
        Assert.False(New WinCE.FileInfo(dev, "\info\none.txt").Exists)
    End Sub

    <Fact>
    Public Sub NameIsWrittenToAndReadFromTheRegistry()
        dev.Name = "Bench 7"

        Assert.Equal("Bench 7", dev.Name)
    End Sub

    <Fact>
    Public Sub SystemTimeIsSetAndReadBack()
        dev.SystemTime = New DateTime(2024, 5, 6, 7, 8, 9)

        Dim read As DateTime = dev.SystemTime

        ' The read may run up to 10 seconds ahead of the time set, allowing for the device clock
        ' to keep going between the two calls.
        Assert.InRange(read, New DateTime(2024, 5, 6, 7, 8, 9), New DateTime(2024, 5, 6, 7, 8, 19))
        ' A time too far ahead is refused with ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() dev.SystemTime = New DateTime(2031, 1, 1))
    End Sub

    <Fact>
    Public Sub ResetReachesTheHandheld()
        dev.Reset()

        ' StandInLogged consumes log lines as it reads them, skipping unrelated earlier ones, and
        ' gives up once 5 s pass without a new line.
        Assert.True(hh.StandInLogged("handheld: reset"))
        ' The device still answers after the reset, so later tests can go on using it.
        Assert.True(dev.Directory.Exists("\"))
    End Sub

End Class
