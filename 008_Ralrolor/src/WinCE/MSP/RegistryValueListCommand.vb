' Requests the values stored under one registry key and collects their names and kinds into a
' RegistryValueListResponse. The constructor builds the whole request payload at once.
' OnResponseReceived may be called once per reply fragment, and each call adds at most one value
' description.
Imports System.Collections.Generic
Imports System.Text
Imports Ralrolor.WinCE.MSP 
Imports Microsoft.Win32

Namespace WinCE.MSP 
Friend NotInheritable Class RegistryValueListCommand
    Inherits Command

#Region "Fields"
    Dim m_hive As RegistryHive
    Dim m_key As String
#End Region

#Region "Constructors"
    Public Sub New(ByVal hive As RegistryHive, ByVal key As String)
        'Copy the parameters
        m_hive = hive
        m_key = key

        'Build up the payload, starting with the target
        'hive
        Dim list As New List(Of Byte)
        list.Add(&H56)
        list.Add(&H9)

        ' The hive is checked before the key, so an unsupported hive throws NotSupportedException
        ' even when key is Nothing.
        Select Case hive
            Case RegistryHive.ClassesRoot
                list.AddRange(Encoding.ASCII.GetBytes("HKCR"))
            Case RegistryHive.CurrentUser
                list.AddRange(Encoding.ASCII.GetBytes("HKCU"))
            Case RegistryHive.LocalMachine
                list.AddRange(Encoding.ASCII.GetBytes("HKLM"))
            Case Else
                Throw New NotSupportedException("Unsupported target hive")
        End Select

        If key Is Nothing Then
            Throw New ArgumentNullException()
        ElseIf key = String.Empty Then
            Throw New ArgumentException("Invalid key")
        Else
            ' The key is framed with a leading and a trailing backslash, e.g. HKLM and
            ' "Software\App" give "HKLM\Software\App\" followed by a zero byte.
            If key(0) <> "\"c Then
                list.AddRange(Encoding.ASCII.GetBytes("\" + m_key + "\"))
            Else
                list.AddRange(Encoding.ASCII.GetBytes(m_key + "\"))
            End If
        End If

        list.Add(0)

        Payload = list.ToArray()
    End Sub

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetRegistryItemList
        End Get

    End Property

#End Region

#Region "Methods"
    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        ' The response is created only on the first call, so descriptions from later fragments
        ' accumulate in the same object; a zero at byte 14 returns it without adding a
        ' description.
        If Response Is Nothing Then Response = New RegistryValueListResponse(m_hive, m_key)

        Dim _ptr As Integer = 16
        Dim result As Byte = responseData(14)

        If result = 0 Then Return True 'No values

        Dim end_ As Integer
        end_ = 0

        ' The UTF-16 name starts at byte 16; the scan tests only every second byte from there and
        ' takes the first zero as the end of the name.
        For i As Integer = _ptr To length - 1 Step 2
            If responseData(i) = 0 Then
                end_ = i
                Exit For
            End If
        Next

        'First, the name.
        Dim name As String = Encoding.Unicode.GetString(responseData, _ptr, end_ - _ptr)

        Dim kind As RegistryValueKind = RegistryValueKind.Unknown
        ' Byte 15 holds the value kind, e.g. 4 maps to DWord and 11 to QWord; any other code stays
        ' Unknown.
        Select Case responseData(15)
            Case 3
                kind = RegistryValueKind.Binary
            Case 7
                kind = RegistryValueKind.MultiString
            Case 1
                kind = RegistryValueKind.String
            Case 4
                kind = RegistryValueKind.DWord
            Case 11
                kind = RegistryValueKind.QWord
        End Select

        Dim d_k As New RegistryValueDescription() With _
        {.Name = name, _
         .Kind = kind}

        TryCast(Response, RegistryValueListResponse).AddValueDescription(d_k)

        Return True
    End Function

#End Region

End Class 'RegistryValueListCommand
End Namespace
