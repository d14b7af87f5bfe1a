' Asks the device to copy a file between two absolute paths, sending the overwrite choice as a
' trailing data byte through the FileSystemCommand base. Device error 0x50 becomes an IOException,
' and every other code goes to the base mapping.
Imports System.ComponentModel
Imports System.IO

Namespace WinCE.MSP
    Friend Class CopyFileCommand
        Inherits FileSystemCommand

        ''' <summary>The overwrite flag goes as the data byte, "1" or "0".</summary>
        Public Sub New(ByVal source As String, ByVal destination As String, ByVal overwrite As Boolean)
            MyBase.New(FSCommandType.File, source, destination, If(overwrite, "1"c, "0"c))
        End Sub

        ''' <summary>
        ''' Both paths must be non-null, non-empty and start with a backslash, so a relative path
        ''' such as Temp\a.txt is rejected with ArgumentException.
        ''' </summary>
        Protected Overrides Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
            If parameter1 Is Nothing Then Throw New ArgumentNullException
            If parameter1 = String.Empty Then Throw New ArgumentException("Invalid source")
            If parameter1(0) <> "\"c Then Throw New ArgumentException("Source path must be absolute")
            If parameter2 Is Nothing Then Throw New ArgumentNullException
            If parameter2 = String.Empty Then Throw New ArgumentException("Invalid destination")
            If parameter2(0) <> "\"c Then Throw New ArgumentException("Destination path must be absolute")
        End Sub


        Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
            Select Case errorCode

                Case &H50 '80 File exists
                    Throw New IOException("Destination file already exists")

            End Select

            ' Codes not matched above end as a Win32Exception from Command.
            MyBase.OnResponseError(errorCode)
        End Sub

        Public Overrides ReadOnly Property CommandType As RemoteDeviceCommandType
            Get
                Return RemoteDeviceCommandType.FileSystemItemCopy
            End Get
        End Property
    End Class
End Namespace
