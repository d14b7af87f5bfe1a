' Asks the device to delete one file at an absolute path, using the same CommandType as
' DeleteDirectoryCommand but with FSCommandType.File, and maps device error 3 to
' DirectoryNotFoundException.
Imports System.ComponentModel
Imports System.IO

Namespace WinCE.MSP

    Friend NotInheritable Class DeleteFileCommand
        Inherits FileSystemCommand

        Public Sub New(ByVal path As String)
            MyBase.New(FileSystemCommand.FSCommandType.File, path, Nothing)
        End Sub

        Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)

            ' Only code 3 is mapped here; every other code goes on to the base and ends as a
            ' Win32Exception.
            Select Case errorCode

                Case &H3 '3 Invalid file path
                    Throw New DirectoryNotFoundException

            End Select
            MyBase.OnResponseError(errorCode)
        End Sub

        ''' <summary>
        ''' Needs a non-null, non-empty path that starts with a backslash.
        ''' </summary>
        Protected Overrides Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
            If parameter1 Is Nothing Then Throw New ArgumentNullException
            If parameter1 = String.Empty Then Throw New ArgumentException("Invalid path")
            If parameter1(0) <> "\"c Then Throw New ArgumentException("Path must be absolute")
        End Sub

        Public Overrides ReadOnly Property CommandType As RemoteDeviceCommandType
            Get
                Return RemoteDeviceCommandType.FileSystemItemDelete
            End Get
        End Property
    End Class
End Namespace
