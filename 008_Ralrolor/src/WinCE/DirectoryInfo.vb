' Builds a snapshot of one directory on a WinCE device. The constructor checks the path locally,
' confirms the parent folder exists on the device, sends a file attributes query through the
' device agent and fills the inherited fields only if the reply marks the item as a directory;
' otherwise they stay unset. GetFileSystemInfos and SubNodes list the subfolders first and then
' the files, building a fresh DirectoryInfo or FileInfo for each entry, so every entry costs its
' own device round trips.
Namespace WinCE
    Public NotInheritable Class DirectoryInfo
        Inherits FileSystemInfo

        Public Sub New(ByVal owner As WinCEDevice, ByVal path As String)
            If path Is Nothing Then Throw New ArgumentNullException
            path = path.Trim
            ' Trimming runs before the emptiness test, so a path of only spaces is rejected as
            ' well.
            If path = String.Empty Then Throw New ArgumentException

            Dim invalids As Char()
            Dim c As Integer

            If True Then
                invalids = System.IO.Path.GetInvalidPathChars
                ' The parent part is checked against invalid path characters. The last segment is
                ' checked against the stricter invalid file name characters. The root has no parent
                ' part.
                c = Enumerable.Intersect(invalids, If(System.IO.Path.GetDirectoryName(path), String.Empty)).Count
                If c > 0 Then Throw New ArgumentException
            End If

            If True Then
                invalids = System.IO.Path.GetInvalidFileNameChars
                c = Enumerable.Intersect(invalids, System.IO.Path.GetFileName(path)).Count
                If c > 0 Then Throw New ArgumentException
            End If

            ' The parent folder must exist on the device before the attributes query is sent. The
            ' root has no parent folder.
            Dim parent As String = DevicePath.GetDirectoryName(path)
            If parent IsNot Nothing AndAlso owner.Directory.Exists(parent) = False Then Throw New ArgumentException("Directory does not exist")

            Dim params As New MSP.FileAttributesCommand(path)
            Dim response = owner.Agent.SendData(params)

            ' A timeout reply becomes TimeoutException; any other reply that is not an attributes
            ' response falls through and leaves the object unfilled.
            If TypeOf response Is MSP.TimeoutResponse Then Throw New TimeoutException

            Dim t As MSP.ItemAttributesResponse = TryCast(response, MSP.ItemAttributesResponse)

            If t IsNot Nothing Then
                ' An attributes value of -1 returns at once, leaving every field, including the
                ' device reference, unset.
                If t.Attributes = -1 Then Return

                Dim v As System.IO.FileAttributes = CType(t.Attributes, System.IO.FileAttributes)

                ' For example a file reported with only Archive (0x20) lacks the Directory bit
                ' (0x10), so the object stays unfilled instead of describing a file.
                If (v And System.IO.FileAttributes.Directory) <> System.IO.FileAttributes.Directory Then Return

                _attributes = v
                _creationTime = t.CreationTime
                _exists = True
                _extension = System.IO.Path.GetExtension(path)
                _fullName = path
                _lastAccessTime = t.LastAccessTime
                _lastWriteTime = t.LastWriteTime
                _name = DevicePath.GetFileName(path)
                _device = owner
            End If
        End Sub

        Private _device As WinCEDevice

        Public Function GetFileSystemInfos() As FileSystemInfo()
            Dim dirs As String() = _device.Directory.GetDirectories(_fullName)
            Dim files As String() = _device.Directory.GetFiles(_fullName)
            Dim c As Integer
            Dim curItem As FileSystemInfo
            ' Sized for both lists, with subfolders first; when both are empty the upper bound is
            ' -1 and the array is empty.
            Dim items(0 To dirs.Length + files.Length - 1) As FileSystemInfo
            c = 0

            For Each sn In dirs
                curItem = New DirectoryInfo(_device, sn)
                items(c) = curItem
                c += 1
            Next sn

            For Each sn In files
                curItem = New FileInfo(_device, sn)
                items(c) = curItem
                c += 1
            Next sn

            Return items
        End Function

        Public ReadOnly Property SubNodes As FileSystemInfo()
            Get
                ' Nothing is cached: each read queries the device anew.
                Return GetFileSystemInfos()
            End Get
        End Property

    End Class
End Namespace
