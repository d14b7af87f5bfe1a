' Asks the device for the subkeys of a registry key and gathers them into a
' RegistryKeyListResponse. The payload is 'K', a tab, the hive abbreviation and the key framed by
' backslashes, ending with a zero byte. Each reply message carries one subkey name in UTF-16.
Imports Microsoft.Win32

Namespace WinCE.MSP

Friend NotInheritable Class KeyListCommand
    Inherits Command

    Private m_hive As RegistryHive
    Private m_key As String

    Public Sub New(ByVal hive As RegistryHive, ByVal key As String)
        Me.m_hive = hive
        Me.m_key = key

        Dim myPayload As New List(Of Byte)

        myPayload.Add(CType(AscW("K"), Byte))
        myPayload.Add(CType(9, Byte))
        Select Case hive
            Case RegistryHive.ClassesRoot
                myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes("HKCR"))
            Case RegistryHive.CurrentUser
                myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes("HKCU"))
            Case RegistryHive.LocalMachine
                myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes("HKLM"))
            Case Else
                Throw New NotSupportedException("Unsupported target hive")
        End Select

        ' A null or empty key throws here. Both "Software" and "\Software" become "\Software\",
        ' giving for example 'K', tab, "HKCU\Software\", 0.
        If key Is Nothing Then
            Throw New ArgumentNullException
        ElseIf key = String.Empty Then
            Throw New ArgumentException("Invalid key")
        ElseIf Not key(0) = "\"c Then
            myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes("\" + Me.m_key + "\"))
        Else
            myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes(Me.m_key + "\"))
        End If
        myPayload.Add(CType(0, Byte))
        Me.Payload = myPayload.ToArray

    End Sub

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetRegistryItemList
        End Get
    End Property

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        If Response Is Nothing Then
            Response = New RegistryKeyListResponse(Me.m_hive, Me.m_key)
        End If

        Dim pos As Integer
        Dim checkedLenght As Byte

        pos = 16
        ' The data length comes from the single byte at offset 14 rather than from the message
        ' length, so one message carries at most 255 bytes of name. Trailing zero characters are
        ' trimmed, and empty names are skipped.
        checkedLenght = responseData(14)
        Dim toAdd As String = System.Text.Encoding.Unicode.GetString(responseData, pos, checkedLenght).TrimEnd(New Char() {Chr(0)})
        If Not String.IsNullOrEmpty(toAdd) Then TryCast(Response, RegistryKeyListResponse).AddSubKey(toAdd)

        Return True
    End Function

End Class
End Namespace
