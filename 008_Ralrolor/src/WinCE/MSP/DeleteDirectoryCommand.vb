' Asks the device to delete a directory, sending the recursive choice as a trailing data byte. It
' shares CommandType with DeleteFileCommand and differs by passing FSCommandType.Directory to the
' base. Several Windows error codes become .NET exceptions before the base fallback.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

Namespace WinCE.MSP

    Friend Class DeleteDirectoryCommand
        Inherits FileSystemCommand

        ''' <summary>The recursive flag goes as the data byte, "1" or "0".</summary>
        Public Sub New(ByVal path As String, ByVal recursive As Boolean)
            MyBase.New(FSCommandType.Directory, path, Nothing, If(recursive, "1"c, "0"c))
        End Sub

        ''' <summary>
        ''' The path must be non-null, non-empty and begin with a backslash.
        ''' </summary>
        Protected Overrides Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
            If parameter1 Is Nothing Then Throw New ArgumentNullException
            If parameter1 = String.Empty Then Throw New ArgumentException("Invalid path")
            If parameter1(0) <> "\"c Then Throw New ArgumentException("Path must be absolute")
        End Sub

        Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
            ' Each matched case throws, so the base call is reached only for unlisted codes; for
            ' example 2 ends as a Win32Exception.
            Select Case errorCode

                Case &H7B '123 Invalid name under the specified directory
                    Throw New ArgumentException

                Case &H20, &H91, &H5 '32 File is in use, 145 Directory is not empty, 5 Access denied
                    Throw New IOException

                Case &H3 '3 Invalid directory path
                    Throw New DirectoryNotFoundException

            End Select
            MyBase.OnResponseError(errorCode)
        End Sub

        Public Overrides ReadOnly Property CommandType As RemoteDeviceCommandType
            Get
                Return RemoteDeviceCommandType.FileSystemItemDelete
            End Get
        End Property

    End Class
End Namespace
