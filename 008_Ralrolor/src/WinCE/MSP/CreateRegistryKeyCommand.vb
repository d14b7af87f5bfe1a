' Builds the payload for creating a registry key on the device: the ASCII hive abbreviation, the
' key path with a leading backslash ensured, then a NUL byte. For LocalMachine and Software\Demo
' the payload is HKLM\Software\Demo followed by 0.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Imports Microsoft.Win32

Namespace WinCE.MSP

    Friend NotInheritable Class CreateRegistryKeyCommand
        Inherits Command

        Private m_hive As RegistryHive
        Private m_key As String

        Public Sub New(ByVal hive As RegistryHive, ByVal key As String)
            m_hive = hive
            m_key = key

            Dim i As New List(Of Byte)

            Select Case hive
                Case RegistryHive.ClassesRoot
                    i.AddRange(Encoding.ASCII.GetBytes("HKCR"))
                Case RegistryHive.CurrentUser
                    i.AddRange(Encoding.ASCII.GetBytes("HKCU"))
                Case RegistryHive.LocalMachine
                    i.AddRange(Encoding.ASCII.GetBytes("HKLM"))
                Case Else
                    ' The hive is checked before the key, so an unsupported hive throws
                    ' NotSupportedException even when the key is null.
                    Throw New NotSupportedException("Unsupported target hive")
            End Select

            If key Is Nothing Then Throw New ArgumentNullException
            If key = String.Empty Then Throw New ArgumentException("Invalid key")

            ' A backslash is prefixed only when it is missing, so \Software\Demo and Software\Demo
            ' give the same payload.
            If key(0) <> "\"c Then
                i.AddRange(Encoding.ASCII.GetBytes("\" & m_key))
            Else
                i.AddRange(Encoding.ASCII.GetBytes(m_key))
            End If

            i.Add(0)

            Me.Payload = i.ToArray
        End Sub

        Public Overrides ReadOnly Property CommandType As RemoteDeviceCommandType
            Get
                Return RemoteDeviceCommandType.RegistryItemCreate
            End Get
        End Property

    End Class
End Namespace
