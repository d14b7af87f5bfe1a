' Builds the payload for deleting one registry value: a leading byte 0x56, the hive abbreviation,
' the key path with a backslash ensured on both ends, the value name and NUL. For CurrentUser, key
' Software\App and value Color, the payload is 0x56, HKCU\Software\App\Color, 0.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Imports Microsoft.Win32

Namespace WinCE.MSP

    Friend NotInheritable Class DeleteRegistryValueCommand
        Inherits Command

        Private m_hive As RegistryHive
        Private m_key As String
        Private m_valueName As String

        Public Sub New(ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String)
            m_hive = hive
            m_key = key
            m_valueName = valueName

            Dim i As New List(Of Byte)

            ' This leading byte differs from the 75 that DeleteRegistryKeyCommand sends under the
            ' same command type.
            i.Add(&H56)

            Select Case hive
                Case RegistryHive.ClassesRoot
                    i.AddRange(Encoding.ASCII.GetBytes("HKCR"))
                Case RegistryHive.CurrentUser
                    i.AddRange(Encoding.ASCII.GetBytes("HKCU"))
                Case RegistryHive.LocalMachine
                    i.AddRange(Encoding.ASCII.GetBytes("HKLM"))
                Case Else
                    Throw New NotSupportedException("Unsupported target hive")
            End Select

            If key Is Nothing Then Throw New ArgumentNullException
            If key = String.Empty Then Throw New ArgumentException("Invalid key")

            ' The trailing backslash joins key and value name; an empty value name leaves the
            ' payload ending in a backslash before NUL.
            If key(0) <> "\"c Then
                i.AddRange(Encoding.ASCII.GetBytes("\" & m_key & "\"))
            Else
                i.AddRange(Encoding.ASCII.GetBytes(m_key & "\"))
            End If

            i.AddRange(Encoding.ASCII.GetBytes(m_valueName))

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
