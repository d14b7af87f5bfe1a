' Writes one registry value to the device as a composite command of two messages. The first
' message carries the full value path, and the second carries the encoded value bytes tagged with
' their registry kind. The transfer agent keeps calling GetNextMessage until it returns Nothing.
' Payload is overwritten before each BuildMessageBytes call, so each message carries only its own
' data.
Imports System.IO
Imports System.Collections.Generic
Imports System.Text
Imports Ralrolor.WinCE.MSP
Imports Microsoft.Win32

Namespace WinCE.MSP

Friend NotInheritable Class SetRegistryValueCommand
    Inherits SetCommand

#Region "Fields"
    Private m_hive As RegistryHive
    Private m_key As String
    Private m_valueName As String
    Private m_value As Byte()
    Private m_valueNameSent As Boolean
    Private m_valueKind As RdcsRegistryValueKind
    Private m_valueOffset As Integer = 0
#End Region

#Region "Constructors"
    Public Sub New(ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String, ByVal value As Object)
        m_hive = hive
        ' One leading backslash is removed so that DevicePath.Combine in GetValueNamePacket
        ' appends the key to the hive name instead of treating it as rooted.
        If key Is Nothing Then
            m_key = Nothing
        ElseIf key(0) = "\"c Then
            m_key = key.Substring(1)
        Else
            m_key = key
        End If
        m_valueName = valueName
        m_valueNameSent = False

        Dim valueType = value.[GetType]().Name


        ' The type is chosen by its runtime name; negative Int32 or Int64 values make
        ' Convert.ToUInt32 or Convert.ToUInt64 throw OverflowException.
        Select Case valueType
            Case "UInt32", "Int32"
                m_valueKind = RdcsRegistryValueKind.REG_DWORD
                m_value = BitConverter.GetBytes(Convert.ToUInt32(value))
            Case "Int64", "UInt64"
                m_valueKind = RdcsRegistryValueKind.REG_QWORD
                m_value = BitConverter.GetBytes(Convert.ToUInt64(value))
            Case "String"
                m_valueKind = RdcsRegistryValueKind.REG_SZ
                ' The string is ASCII-encoded with a trailing NUL; characters outside ASCII become
                ' "?".
                m_value = Encoding.ASCII.GetBytes(DirectCast(value, String) + vbNullChar)
            Case "Byte[]"
                m_valueKind = RdcsRegistryValueKind.REG_BINARY
                m_value = CType(value, Byte())
            Case "String[]"
                'The semantics for writing strings are really odd and hard
                'to see here.  It seems to be assumed that the string is
                'simply chopped up in packets of a maximum of 200 bytes of
                'payload, and no size is specified.  This is nonetheless what
                'we will do here (at least by passing an array of strings).
                Dim wk = New List(Of Byte)
                m_valueKind = RdcsRegistryValueKind.REG_MULTI_SZ
                Dim strings = CType(value, String())
                ' Each string is ended with a zero and one more zero closes the list, e.g. {"a",
                ' "bc"} gives 61 00 62 63 00 00.
                For Each s In strings
                    Dim chars = CType(s, Char())
                    wk.AddRange(Encoding.ASCII.GetBytes(chars))
                    wk.Add(0)
                Next
                wk.Add(0)
                m_value = wk.ToArray()

            Case Else
                Throw New NotSupportedException("Value must be one of: int, long, string, byte[] or string[]")
        End Select
    End Sub

#End Region

    Public Overrides Function GetNextMessage() As Byte()
        Dim data_message As Byte()
        If Not m_valueNameSent Then
            m_valueNameSent = True
            data_message = GetValueNamePacket()
        Else
            ' After the value has gone out once, the offset passes its end and the next call
            ' returns Nothing; an empty value array sends only the name packet.
            If m_valueOffset >= m_value.Length Then Return Nothing
            Payload = m_value
            m_valueOffset += m_value.Length

            Dim type_byte As Byte = CByte(128)
            data_message = BuildMessageBytes(Datapack.FragmentPosition.NotFragmented, type_byte, CByte(m_valueKind))
        End If

        Return data_message
    End Function


#Region "Properties"
    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetSetRegistryValue
        End Get

    End Property

    ''' <summary>
    ''' True makes the transfer agent ask for the next message after each reply, instead of stopping
    ''' once the reply's length byte is 4 or more.
    ''' </summary>
    Public Overrides ReadOnly Property IsCompositeCommand() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Private Methods"
    Private Function GetValueNamePacket() As Byte()
        Dim list As New List(Of Byte)

        Dim hive As String
        Select Case m_hive
            Case RegistryHive.ClassesRoot
                hive = "HKCR"
            Case RegistryHive.CurrentUser
                hive = "HKCU"
            Case RegistryHive.LocalMachine
                hive = "HKLM"
            Case Else
                Throw New NotSupportedException("Unsupported target hive")
        End Select

        ' E.g. HKLM, key "Software\App" and value "Count" give "HKLM\Software\App\Count", which is
        ' sent as ASCII with a NUL terminator and kind byte 0.
        hive = DevicePath.Combine(hive, m_key)
        hive = DevicePath.Combine(hive, m_valueName)

        Payload = Encoding.ASCII.GetBytes(hive + vbNullChar)

        Dim type_byte As Byte = CByte(128)
        Return BuildMessageBytes(Datapack.FragmentPosition.NotFragmented, type_byte, CByte(0))
    End Function

#End Region

End Class
End Namespace
