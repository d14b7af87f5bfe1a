' Builds the payload for deleting a registry key: a leading byte 75, the ASCII hive abbreviation,
' the key path with a leading backslash ensured, then NUL. It uses RegistryItemDelete like
' DeleteRegistryValueCommand, whose payload starts with 0x56 instead.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Imports Microsoft.Win32

Namespace WinCE.MSP

    Friend NotInheritable Class DeleteRegistryKeyCommand
        Inherits Command

        Private m_hive As RegistryHive
        Private m_key As String

        Public Sub New(ByVal hive As RegistryHive, ByVal key As String)
            m_hive = hive
            m_key = key

            Dim i As New List(Of Byte)

            ' Unlike CreateRegistryKeyCommand, a byte precedes the hive name.
            i.Add(75)

            Select Case hive
                Case RegistryHive.ClassesRoot
                    i.AddRange(Encoding.ASCII.GetBytes("HKCR"))
                Case RegistryHive.CurrentUser
                    i.AddRange(Encoding.ASCII.GetBytes("HKCU"))
                Case RegistryHive.LocalMachine
                    i.AddRange(Encoding.ASCII.GetBytes("HKLM"))
                Case Else
                    ' The hive is checked before the key, so an unsupported hive wins over a null
                    ' key.
                    Throw New NotSupportedException("Unsupported target hive")
            End Select

            If key Is Nothing Then Throw New ArgumentNullException
            If key = String.Empty Then Throw New ArgumentException("Invalid key")

            ' For CurrentUser and Software\Old the payload is 75, HKCU\Software\Old, 0.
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
                Return RemoteDeviceCommandType.RegistryItemDelete
            End Get
        End Property

    End Class
End Namespace
