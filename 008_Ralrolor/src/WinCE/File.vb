Imports Ralrolor.WinCE.MSP

Namespace WinCE
	''' <summary>
	''' Created only by the owning WinCEDevice through the Friend constructor. Each operation checks
	''' its paths locally, then sends one MSP command through the owner's agent.
	''' </summary>
	Public NotInheritable Class File

#Region "Private Fields"
		Private m_parent As WinCEDevice
#End Region

#Region "Internal Constructor"
		Friend Sub New(ByVal owner As WinCEDevice)
			m_parent = owner
		End Sub
#End Region

#Region "Exists(path)"
		Public Function Exists(ByVal path As String) As Boolean
			Return Exists(path, False)
		End Function
		''' <summary>
		''' When doRemoteValidation is set, a missing parent folder returns False without sending
		''' FileExistsCommand. When the parent exists, this costs one extra round trip.
		''' </summary>
		Friend Function Exists(ByVal path As String, ByVal doRemoteValidation As Boolean) As Boolean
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

			'Locally Validate the file path
			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = IO.Path.GetInvalidPathChars
			If invalidPathChars.Intersect(System.IO.Path.GetDirectoryName(path)).Count > 0 Then
				Throw New ArgumentException
			End If
			'Check intersection of file name invalid path chars
			invalidPathChars = System.IO.Path.GetInvalidFileNameChars
			If invalidPathChars.Intersect(System.IO.Path.GetFileName(path)).Count > 0 Then
				Throw New ArgumentException
			End If

			If doRemoteValidation Then
				'Check if parent folder exists on device
				If m_parent.Directory.Exists(System.IO.Path.GetDirectoryName(path)) = False Then
					Return False
				End If
			End If

			'Create MSP Command
			Dim mspCmd As New FileExistsCommand(path)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			' A timeout raises TimeoutException. Any other response is read as an
			' ItemExistsResponse.
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			Else
				Return TryCast(mspResponse, ItemExistsResponse).Exists
			End If

		End Function
#End Region

#Region "Delete(path)"
		Public Sub Delete(ByVal path As String)
			Delete(path, False)
		End Sub
		''' <summary>
		''' Remote validation tells a missing parent folder (DirectoryNotFoundException) apart from
		''' a missing file (FileNotFoundException) before the delete is sent.
		''' </summary>
		Friend Sub Delete(ByVal path As String, ByVal doRemoteValidation As Boolean)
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

			'Locally Validate the file path
			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = IO.Path.GetInvalidPathChars
			If invalidPathChars.Intersect(System.IO.Path.GetDirectoryName(path)).Count > 0 Then
				Throw New ArgumentException
			End If
			'Check intersection of file name invalid path chars
			invalidPathChars = System.IO.Path.GetInvalidFileNameChars
			If invalidPathChars.Intersect(System.IO.Path.GetFileName(path)).Count > 0 Then
				Throw New ArgumentException
			End If

			If doRemoteValidation Then
				'Check if parent folder exists on device
				If m_parent.Directory.Exists(System.IO.Path.GetDirectoryName(path)) = False Then
					Throw New IO.DirectoryNotFoundException
				End If
				'Check if file exists on device
				If Exists(path) = False Then
					Throw New IO.FileNotFoundException
				End If
			End If

			'Create MSP Command
			Dim mspCmd As New DeleteFileCommand(path)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			' Only a timeout raises here. The device's result is not otherwise checked.
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If

		End Sub
#End Region

#Region "Copy(source, destination)"
		Public Sub Copy(ByVal sourceFileName As String, ByVal destFileName As String)
			Copy(sourceFileName, destFileName, False)
		End Sub
		Public Sub Copy(ByVal sourceFileName As String, ByVal destFileName As String, ByVal overwrite As Boolean)
			Copy(sourceFileName, destFileName, overwrite, False)
		End Sub

		''' <summary>
		''' Both names are checked for Nothing, empty and invalid characters before any device call.
		''' A bad destination therefore fails before anything is sent.
		''' </summary>
		Friend Sub Copy(ByVal sourceFileName As String, ByVal destFileName As String,
							ByVal overwrite As Boolean, ByVal doRemoteValidation As Boolean)

			'Check if the source file name is nothing
			If sourceFileName Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Check if the destination file name is nothing
			If destFileName Is Nothing Then
				Throw New ArgumentNullException
			End If

			'Trim the source file name
			sourceFileName = sourceFileName.Trim
			'Trim the destination file name
			destFileName = destFileName.Trim

			'Check if the source file name is empty
			If sourceFileName = String.Empty Then
				Throw New ArgumentException
			End If
			'Check if the destination file name is empty
			If destFileName = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = IO.Path.GetInvalidPathChars
			If invalidPathChars.Intersect(System.IO.Path.GetDirectoryName(sourceFileName)).Count > 0 Then
				Throw New ArgumentException
			End If
			If invalidPathChars.Intersect(System.IO.Path.GetDirectoryName(destFileName)).Count > 0 Then
				Throw New ArgumentException
			End If
			'Check intersection of file name invalid path chars
			invalidPathChars = System.IO.Path.GetInvalidFileNameChars
			If invalidPathChars.Intersect(System.IO.Path.GetFileName(sourceFileName)).Count > 0 Then
				Throw New ArgumentException
			End If
			If invalidPathChars.Intersect(System.IO.Path.GetFileName(destFileName)).Count > 0 Then
				Throw New ArgumentException
			End If


			' With remote validation, a missing source raises, but a missing destination parent is
			' created rather than reported. Honouring overwrite is left to the device through the
			' command.
			If doRemoteValidation Then
				'Check if source parent folder exists on device
				If m_parent.Directory.Exists(System.IO.Path.GetDirectoryName(sourceFileName)) = False Then
					Throw New IO.DirectoryNotFoundException
				End If
				'Check if source file exists on device
				If Exists(sourceFileName) = False Then
					Throw New IO.FileNotFoundException
				End If
				'Check if destination parent folder exists on device
				If m_parent.Directory.Exists(System.IO.Path.GetDirectoryName(destFileName)) = False Then
					m_parent.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(destFileName))
				End If
			End If

			'Create MSP Command
			Dim mspCmd As New CopyFileCommand(sourceFileName, destFileName, overwrite)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If

		End Sub
#End Region

#Region "Move (source, destination)"
		Public Sub Move(ByVal sourceFileName As String, ByVal destFileName As String)
			Move(sourceFileName, destFileName, False)
		End Sub
		Public Sub Move(ByVal sourceFileName As String, ByVal destFileName As String, ByVal overwrite As Boolean)
			Move(sourceFileName, destFileName, overwrite, False)
		End Sub
		''' <summary>
		''' Unlike Copy, remote validation here checks only the destination parent, which is created
		''' if missing. A missing source is not checked before the command is sent.
		''' </summary>
		Friend Sub Move(ByVal sourceFileName As String, ByVal destFileName As String,
							ByVal overwrite As Boolean, ByVal doRemoteValidation As Boolean)

			'Check if the source file name is nothing
			If sourceFileName Is Nothing Then
				Throw New ArgumentNullException
			End If
			'Check if the destination file name is nothing
			If destFileName Is Nothing Then
				Throw New ArgumentNullException
			End If

			'Trim the source file name
			sourceFileName = sourceFileName.Trim
			'Trim the destination file name
			destFileName = destFileName.Trim

			'Check if the source file name is empty
			If sourceFileName = String.Empty Then
				Throw New ArgumentException
			End If
			'Check if the destination file name is empty
			If destFileName = String.Empty Then
				Throw New ArgumentException
			End If

			'Check intersection of general invalid path chars
			Dim invalidPathChars() As Char = IO.Path.GetInvalidPathChars
			If invalidPathChars.Intersect(System.IO.Path.GetDirectoryName(sourceFileName)).Count > 0 Then
				Throw New ArgumentException
			End If
			If invalidPathChars.Intersect(System.IO.Path.GetDirectoryName(destFileName)).Count > 0 Then
				Throw New ArgumentException
			End If
			'Check intersection of file name invalid path chars
			invalidPathChars = System.IO.Path.GetInvalidFileNameChars
			If invalidPathChars.Intersect(System.IO.Path.GetFileName(sourceFileName)).Count > 0 Then
				Throw New ArgumentException
			End If
			If invalidPathChars.Intersect(System.IO.Path.GetFileName(destFileName)).Count > 0 Then
				Throw New ArgumentException
			End If

			If doRemoteValidation Then
				'Check if destination parent folder exists on device
				If m_parent.Directory.Exists(System.IO.Path.GetDirectoryName(destFileName)) = False Then
					m_parent.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(destFileName))
				End If
			End If

			'Create MSP Command
			Dim mspCmd As New MoveFileCommand(sourceFileName, destFileName, overwrite)

			'Send MSP Command through
			Dim mspResponse As IResponse = m_parent.Agent.SendData(mspCmd)
			' As with Copy, only a timeout raises. Any other outcome of the move is not checked.
			If TypeOf mspResponse Is TimeoutResponse Then
				Throw New TimeoutException
			End If

		End Sub
#End Region

	End Class
End Namespace
