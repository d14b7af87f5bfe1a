Imports Ralrolor.WinCE.MSP

Namespace WinCE
	''' <summary>
	''' Folder operations on the device. Path checks use a cached character list that extends the
	''' platform's invalid path characters by one.
	''' </summary>
	Public NotInheritable Class Directory

#Region "Private Fields"

		Private m_parent As WinCEDevice
		''' <summary>
		''' Built on first use by GetInvalidPathChars and reused for the life of this instance.
		''' </summary>
		Private m_invalidPathChars() As Char

#End Region

#Region "Internal Constructor"

		Friend Sub New(ByVal owner As WinCEDevice)
			m_parent = owner
		End Sub

#End Region

#Region "Private Methods"

		''' <summary>
		''' The array is built once, and every later call returns the same instance, so callers must
		''' not modify it.
		''' </summary>
		Private Function GetInvalidPathChars() As Char()
			If m_invalidPathChars Is Nothing Then
				Dim invalidCharList As New System.Collections.Generic.List(Of Char)
				invalidCharList.AddRange(System.IO.Path.GetInvalidPathChars)
				' This character is rejected in the path argument only. Search patterns are never
				' checked against this list.
				invalidCharList.Add(Chr(42))
				m_invalidPathChars = invalidCharList.ToArray
			End If
			Return m_invalidPathChars
		End Function

		Private Sub DeleteRecursive(ByVal path As String)
			DeleteRecursive(path, False)
		End Sub
		''' <summary>
		''' Removes children before the folder itself: subfolders depth-first, then files, then the
		''' folder. The final Delete(path) sends a non-recursive DeleteDirectoryCommand, so the
		''' folder has to be emptied first. Remote validation is passed down to every subfolder and
		''' file.
		''' </summary>
		Private Sub DeleteRecursive(ByVal path As String, ByVal doRemoteValidation As Boolean)
			'Check if directory exists
			If doRemoteValidation Then
				If Exists(path) = False Then
					Throw New IO.DirectoryNotFoundException
				End If
			End If

			'Try deleting all sub directories
			For Each sourceSubDir As String In GetDirectories(path)
				DeleteRecursive(sourceSubDir, doRemoteValidation)
			Next
			'Try deleting all files
			For Each sourceFileName As String In GetFiles(path)
				m_parent.File.Delete(sourceFileName, doRemoteValidation)
			Next

			'Try deleting current directory
			Delete(path)
		End Sub

		''' <summary>
		''' Pairs a source folder with its target path while Copy and Move walk the tree. Both
		''' values are set once, in the constructor.
		''' </summary>
		Private Class Folders
			Private m_Source As String
			Private m_Target As String
			Public Property Source As String
				Get
					Return m_Source
				End Get
				Private Set(ByVal value As String)
					m_Source = value
				End Set
			End Property
			Public Property Target As String
				Get
					Return m_Target
				End Get
				Private Set(ByVal value As String)
					m_Target = value
				End Set
			End Property
			Public Sub New(ByVal source__1 As String, ByVal target__2 As String)
				Source = source__1
				Target = target__2
			End Sub
		End Class

#End Region

#Region "Public Methods"

#Region "Exists(path)"

		Public Function Exists(ByVal path As String) As Boolean

			'Check for empty path
			If path Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Trim the path
			path = path.Trim

			'Check for empty path
			If path = String.Empty Then
				Throw New ArgumentException
			End If

			'Validate the path
			Dim invalidPathChars() As Char = GetInvalidPathChars()
			If invalidPathChars.Intersect(path).Count > 0 Then
				Throw New ArgumentException
			End If

			'Remove Trailing Chars
			path = path.TrimEnd

			'Create MSP Command
			Dim mspCmd As New DirectoryExistsCommand(path)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			' A timeout raises, while a Nothing response is read as the folder not existing.
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			ElseIf mspResponse Is Nothing Then
				Return False
			Else
				Return TryCast(mspResponse, ItemExistsResponse).Exists
			End If

		End Function

#End Region

#Region "GetFiles(path,searchPattern,searchOption)"

		Public Function GetFiles(ByVal path As String) As String()
			Return GetFiles(path, "*")
		End Function
		Public Function GetFiles(ByVal path As String, ByVal searchPattern As String) As String()
			Return GetFiles(path, searchPattern, IO.SearchOption.TopDirectoryOnly, False)
		End Function
		Public Function GetFiles(ByVal path As String, ByVal searchPattern As String, ByVal searchOption As IO.SearchOption) As String()
			Return GetFiles(path, searchPattern, searchOption, False)
		End Function
		Friend Function GetFiles(ByVal path As String, ByVal searchPattern As String, ByVal searchOption As IO.SearchOption, ByVal doRemoteValidation As Boolean) As String()

			'Locally Validate the folder paths and find if it exists
			Dim filesList As New List(Of String)
			If path Is Nothing Then
				Throw New ArgumentNullException
			End If
			path = path.Trim
			If searchPattern Is Nothing Then
				Throw New ArgumentNullException
			End If

			'Check for empty path
			If path = String.Empty Then
				Throw New ArgumentException
			End If
			'Check for empty search pattern
			If searchPattern = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = GetInvalidPathChars()
			If invalidPathChars.Intersect(path).Count > 0 Then
				Throw New ArgumentException
			End If

			If doRemoteValidation Then
				'Check if directory exists on device
				If Exists(DevicePath.GetDirectoryName(path)) = False Then
					Throw New IO.DirectoryNotFoundException
				End If
			End If

			'Create MSP Command
			Dim mspCmd As New GetFileListCommand(path, searchPattern)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If
			Dim resp As ItemListResponse = TryCast(mspResponse, ItemListResponse)

			' If the response is not an ItemListResponse, the result is Nothing, not an empty
			' array.
			If resp Is Nothing Then
				Return Nothing
			End If
			' Names come back relative and are joined to path: "\Temp" and "a.txt" give
			' "\Temp\a.txt".
			filesList = resp.Items.Select(Function(item) DevicePath.Combine(path, item)).ToList

			' Subfolders are listed with "*" whatever searchPattern is. Matching files are
			' therefore collected from every subfolder, not only from subfolders that match the
			' pattern.
			If searchOption = IO.SearchOption.AllDirectories Then
				' This listing never uses remote validation, but the nested GetFiles calls pass
				' doRemoteValidation on.
				Dim subDirList() As String = GetDirectories(path, "*", IO.SearchOption.TopDirectoryOnly, False)
				If subDirList.Length > 0 Then
					For Each item As String In subDirList
						filesList.AddRange(GetFiles(item, searchPattern, searchOption, doRemoteValidation))
					Next
				End If
			End If

			Return filesList.ToArray
		End Function

#End Region

#Region "GetDirectories(path,searchPattern,searchOption)"

		Public Function GetDirectories(ByVal path As String) As String()
			Return GetDirectories(path, "*")
		End Function
		Public Function GetDirectories(ByVal path As String, ByVal searchPattern As String) As String()
			Return GetDirectories(path, searchPattern, IO.SearchOption.TopDirectoryOnly, False)
		End Function
		Public Function GetDirectories(ByVal path As String, ByVal searchPattern As String, ByVal searchOption As IO.SearchOption) As String()
			Return GetDirectories(path, searchPattern, searchOption, False)
		End Function
		Friend Function GetDirectories(ByVal path As String, ByVal searchPattern As String, ByVal searchOption As IO.SearchOption, ByVal doRemoteValidation As Boolean) As String()

			'Locally Validate the folder paths and find if it exists
			Dim folderList As New List(Of String)
			If path Is Nothing Then
				Throw New ArgumentNullException
			End If
			If searchPattern Is Nothing Then
				Throw New ArgumentNullException
			End If

			'Check for empty path
			If path = String.Empty Then
				Throw New ArgumentException
			End If
			'Check for empty search pattern
			If searchPattern = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = GetInvalidPathChars()
			If invalidPathChars.Intersect(path).Count > 0 Then
				Throw New ArgumentException
			End If

			If doRemoteValidation Then
				'Check if directory exists on device
				If Exists(DevicePath.GetDirectoryName(path)) = False Then
					Throw New IO.DirectoryNotFoundException
				End If
			End If

			'Create MSP Command
			Dim mspCmd As New GetDirectoryListCommand(path, searchPattern)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If
			Dim resp As ItemListResponse = TryCast(mspResponse, ItemListResponse)

			If resp Is Nothing Then
				Return Nothing
			End If
			folderList = resp.Items.Select(Function(item) DevicePath.Combine(path, item)).ToList

			' Unlike GetFiles, recursion here uses searchPattern. Only folders matching it are
			' descended into, and their matching children are appended after all top-level
			' entries.
			If searchOption = IO.SearchOption.AllDirectories Then
				If folderList.Count > 0 Then
					' The list is copied before looping because AddRange grows folderList.
					' Iterating the list itself would throw InvalidOperationException on the first
					' append.
					Dim itemArr() As String = folderList.ToArray
					For Each item As String In itemArr
						folderList.AddRange(GetDirectories(item, searchPattern, searchOption, doRemoteValidation))
					Next
				End If
			End If

			Return folderList.ToArray
		End Function

#End Region

#Region "CreateDirectory (path)"

		Public Sub CreateDirectory(ByVal path As String)

			'Check for empty path
			If path Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Trim the path
			path = path.Trim

			'Check for empty path
			If path = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = GetInvalidPathChars()
			If invalidPathChars.Intersect(path).Count > 0 Then
				Throw New ArgumentException
			End If

			'Create MSP Command
			Dim mspCmd As New CreateDirectoryCommand(path)


			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			' Only a timeout raises. Any other outcome on the device is not checked.
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If

		End Sub

#End Region

#Region "Delete (path)/ Delete (path, recursive)"

		Public Sub Delete(ByVal path As String, ByVal recursive As Boolean)
			'Check for empty path
			If path Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Trim the path
			path = path.Trim

			'Check for empty path
			If path = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = IO.Path.GetInvalidPathChars()
			If invalidPathChars.Intersect(path).Count > 0 Then
				Throw New ArgumentException
			End If

			' A recursive delete is one DeleteDirectoryCommand carrying the flag, so the tree is
			' removed in a single round trip. The path is checked again inside DeleteInternal.
			If recursive Then
				DeleteInternal(path, recursive, False)
			Else
				Delete(path)
			End If

		End Sub
		Public Sub Delete(ByVal path As String)
			DeleteInternal(path, False, False)
		End Sub
		Friend Sub DeleteInternal(ByVal path As String, ByVal recursive As Boolean, ByVal doRemoteValidation As Boolean)

			'Check for empty path
			If path Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Trim the path
			path = path.Trim

			'Check for empty path
			If path = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = GetInvalidPathChars()
			If invalidPathChars.Intersect(path).Count > 0 Then
				Throw New ArgumentException
			End If

			' With remote validation, a missing folder raises DirectoryNotFoundException before
			' the delete command is sent.
			If doRemoteValidation Then
				'Check if directory exists on device
				If Exists(path) = False Then
					Throw New IO.DirectoryNotFoundException
				End If
			End If

			'Create MSP Command
			Dim mspCmd As New DeleteDirectoryCommand(path, recursive)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If
		End Sub

#End Region

#Region "Copy (source, destination)"
		Public Sub Copy(ByVal source As String, ByVal target As String)
			Copy(source, target, False)
		End Sub
		Public Sub Copy(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean)
			Copy(source, target, overwrite, False)
		End Sub

		''' <summary>
		''' Walks the tree with an explicit stack: each folder's files are copied, then its
		''' subfolders are queued. Depth therefore uses no call-stack frames. Each subfolder's
		''' target is its parent's target joined with the subfolder's own name, so "\A\B" under
		''' source "\A" copied to "\X" becomes "\X\B".
		''' </summary>
		Friend Sub Copy(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean, ByVal doRemoteValidation As Boolean)

			'Check if the source directory name is nothing
			If source Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Check if the target directory name is nothing
			If target Is Nothing Then
				Throw New ArgumentNullException
			End If

			'Trim the source directory name
			source = source.Trim
			'Trim the target directory name
			target = target.Trim

			'Check if the source directory name is empty
			If source = String.Empty Then
				Throw New ArgumentException
			End If
			'Check if the target directory name is empty
			If target = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = GetInvalidPathChars()
			If invalidPathChars.Intersect(source).Count > 0 Then
				Throw New ArgumentException
			End If
			'Check intersection of general invalid path chars
			If invalidPathChars.Intersect(target).Count > 0 Then
				Throw New ArgumentException
			End If

			If doRemoteValidation Then
				'Source Directory must exist on device
				If Exists(source) = False Then
					Throw New IO.DirectoryNotFoundException
				End If

			End If

			'Initialize a stack of target copy folders
			Dim foldStack As New Stack(Of Folders)
			foldStack.Push(New Folders(source, target))

			While foldStack.Count > 0

				Dim FoldersItem As Folders = foldStack.Pop

				'Target already exists: IO.Exception
				If overwrite = False Then
					If Exists(FoldersItem.Target) Then
						Throw New IO.IOException
					End If
				End If

				'Create target folder
				CreateDirectory(FoldersItem.Target)

				For Each sourceFileName As String In GetFiles(FoldersItem.Source)
					If doRemoteValidation Then
						If Exists(FoldersItem.Source) = False Then
							Throw New IO.DirectoryNotFoundException
						End If
					End If

					Dim targetFileName As String = DevicePath.Combine(FoldersItem.Target, DevicePath.GetFileName(sourceFileName))
					'The File.Copy() Will take care of Source File Not Found
					m_parent.File.Copy(sourceFileName, targetFileName, overwrite)
				Next
				For Each sourceDirName As String In GetDirectories(FoldersItem.Source)
					foldStack.Push(New Folders(sourceDirName, DevicePath.Combine(FoldersItem.Target, DevicePath.GetFileName(sourceDirName))))
				Next

			End While

		End Sub

#End Region

#Region "Move (source, destination)"
		Public Sub Move(ByVal source As String, ByVal target As String)
			Move(source, target, False)
		End Sub
		Public Sub Move(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean)
			Move(source, target, overwrite, False)
		End Sub
		''' <summary>
		''' Moves each file into a newly created target tree, walked the same way as Copy, then
		''' deletes the emptied source tree. If a step throws, files already moved stay at the
		''' target and the source tree is kept. Unlike Copy, source and target are not trimmed here.
		''' </summary>
		Friend Sub Move(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean, ByVal doRemoteValidation As Boolean)

			'Check if the source directory name is nothing
			If source Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Check if the target directory name is nothing
			If target Is Nothing Then
				Throw New ArgumentNullException
			End If

			'Check if the source directory name is empty
			If source = String.Empty Then
				Throw New ArgumentException
			End If
			'Check if the target directory name is empty
			If target = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = GetInvalidPathChars()
			If invalidPathChars.Intersect(source).Count > 0 Then
				Throw New ArgumentException
			End If
			'Check intersection of general invalid path chars
			If invalidPathChars.Intersect(target).Count > 0 Then
				Throw New ArgumentException
			End If

			If doRemoteValidation Then
				'Source Directory must exist on device
				If Exists(source) = False Then
					Throw New IO.DirectoryNotFoundException
				End If
			End If

			'Initialize a stack of target move folders
			Dim foldStack As New Stack(Of Folders)
			foldStack.Push(New Folders(source, target))

			While foldStack.Count > 0

				Dim FoldersItem As Folders = foldStack.Pop

				'If target already exists: IO.Exception
				If overwrite = False Then
					If Exists(FoldersItem.Target) Then
						Throw New IO.IOException
					End If
				End If

				'Create Target Folder
				CreateDirectory(FoldersItem.Target)

				For Each sourceFileName As String In GetFiles(FoldersItem.Source)
					Dim targetFileName As String = DevicePath.Combine(FoldersItem.Target, DevicePath.GetFileName(sourceFileName))
					m_parent.File.Move(sourceFileName, targetFileName, overwrite, doRemoteValidation)
				Next
				For Each sourceDirName As String In GetDirectories(FoldersItem.Source)
					foldStack.Push(New Folders(sourceDirName, DevicePath.Combine(FoldersItem.Target, DevicePath.GetFileName(sourceDirName))))
				Next

			End While

			' Runs only after the whole tree has been walked. Subfolders are removed depth-first,
			' then source itself.
			DeleteRecursive(source, doRemoteValidation)

		End Sub
#End Region

#End Region


	End Class
End Namespace
