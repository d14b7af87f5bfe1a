' Builds a metadata snapshot of one device file. It first checks the name locally, then sends one
' attributes command through the owner's agent, then copies the reply into the inherited fields. A
' timeout throws. When the reply is missing, reports -1 or carries the Directory bit, the object
' stays at its defaults with Exists False.
Imports Ralrolor.WinCE.MSP

Namespace WinCE
	Public NotInheritable Class FileInfo
		Inherits FileSystemInfo

#Region "Private Fields"
		Private _device As WinCEDevice

#End Region

#Region "Internal Fields"
		''' <summary>
		''' Byte count from the attributes reply; it stays 0 unless the constructor reaches the
		''' populate step.
		''' </summary>
		Friend _size As Long = 0

#End Region

#Region "Constructor"

		Public Sub New(ByVal owner As WinCEDevice, ByVal fileName As String)


			'Building the File Information Class

			Dim validate As Boolean = False

			'Check for empty path
			If fileName Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Trim the search path
			fileName = fileName.Trim

			'Check for empty search path
			If fileName = String.Empty Then
				Throw New ArgumentException
			End If

			Dim invalidPathChars() As Char = IO.Path.GetInvalidPathChars
			' The directory part and the file-name part are tested against different sets, because
			' the file-name set also rejects separators that a directory part legitimately
			' contains.
			If invalidPathChars.Intersect(System.IO.Path.GetDirectoryName(fileName)).Count > 0 Then
				Throw New ArgumentException
			End If
			'Check intersection of file name invalid path chars
			invalidPathChars = System.IO.Path.GetInvalidFileNameChars
			If invalidPathChars.Intersect(System.IO.Path.GetFileName(fileName)).Count > 0 Then
				Throw New ArgumentException
			End If

			If validate = True Then
				If owner.Directory.Exists(System.IO.Path.GetDirectoryName(fileName)) = False Then
					Throw New ArgumentException("Directory does not exist")
				End If
			End If

			Dim mspCmd As New FileAttributesCommand(fileName)
			Dim mspResponse As IResponse = owner.Agent.SendData(mspCmd)
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If
			Dim resp As ItemAttributesResponse = TryCast(mspResponse, ItemAttributesResponse)
			If resp IsNot Nothing Then
				' A value of -1 means the item has no file attributes; returning here leaves every
				' field at its default.
				If resp.Attributes = -1 Then
					'This is not a File
					Exit Sub
				End If
				Dim fa As IO.FileAttributes = CType(resp.Attributes, IO.FileAttributes)
				' A folder path is likewise left unpopulated, so callers see Exists False rather
				' than a directory entry.
				If (fa And IO.FileAttributes.Directory) = IO.FileAttributes.Directory Then
					'Directory
					Exit Sub
				End If

				'Populate File/Directory Info

				_attributes = fa
				_creationTime = resp.CreationTime
				_exists = True
				_extension = System.IO.Path.GetExtension(fileName)
				_fullName = fileName
				_lastAccessTime = resp.LastAccessTime
				_lastWriteTime = resp.LastWriteTime
				_name = DevicePath.GetFileName(fileName)
				_size = resp.Size

				' The owning device is kept only for files that were found.
				_device = owner

			End If

		End Sub

#End Region

#Region "Public Properties"

		Public ReadOnly Property Length As Long
			Get
				Return _size
			End Get
		End Property


#End Region

	End Class

End Namespace
