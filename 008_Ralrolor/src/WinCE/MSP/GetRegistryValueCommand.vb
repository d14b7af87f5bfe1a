' Reads one registry value from the device and returns it as a GetRegistryValueResponse. The
' payload holds the hive abbreviation, a key framed by backslashes and the value name. In the
' reply, byte 15 holds the registry type code, and the data from offset 16 is decoded into a .NET
' value and a RegistryValueKind. The response records the hive, key and name that were actually
' sent, after any path in the value name has been moved into the key.
Imports Microsoft.Win32
Imports System.IO
Namespace WinCE.MSP

''' <summary>
''' Holds the result of one registry read. Hive, Key and Name are fixed by the constructor, and
''' GetRegistryValueCommand fills in Kind and Value.
''' </summary>
Friend Class GetRegistryValueResponse
    Implements IResponse

    Private m_descriptions As New List(Of RegistryValueDescription)

    Private m_Hive As RegistryHive
    Private m_Key As String
    Private m_Name As String
    Private m_Kind As RegistryValueKind
    Private m_Value As Object

    Public Property Hive() As RegistryHive
        Get
            Return m_Hive
        End Get
        Private Set(ByVal value As RegistryHive)
            m_Hive = value
        End Set
    End Property

    Public Property Key() As String
        Get
            Return m_Key
        End Get
        Private Set(ByVal value As String)
            m_Key = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Private Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Kind() As RegistryValueKind
        Get
            Return m_Kind
        End Get
        Friend Set(ByVal value As RegistryValueKind)
            m_Kind = value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return m_Value
        End Get
        Friend Set(ByVal value As Object)
            m_Value = value
        End Set
    End Property

    Friend Sub New(ByVal hive__1 As RegistryHive, ByVal key__2 As String, ByVal valueName As String)
        Me.Hive = hive__1
        Me.Key = key__2
        Me.Name = valueName
    End Sub
End Class

Friend Class GetRegistryValueCommand
    Inherits Command

    Private m_hive As RegistryHive
    Private m_key, m_valueName As String

    Public Sub New(ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String)
        Dim vn As String = DevicePath.GetFileName(valueName)
        ' When the value name contains a directory part, that part, as returned by
        ' DevicePath.GetDirectoryName, is combined onto the key. Only the GetFileName part is kept
        ' as the value name.
        If valueName <> vn Then
            ' A Nothing key becomes empty only so DevicePath.Combine can join the parts.
            If key Is Nothing Then key = String.Empty
            key = DevicePath.Combine(key, DevicePath.GetDirectoryName(valueName))
            valueName = vn
        End If

        Me.m_hive = hive
        Me.m_key = key
        Me.m_valueName = valueName

        Dim myPayload As New List(Of Byte)

        ' Only these three hives are accepted. Any other RegistryHive throws NotSupportedException
        ' before the key is checked.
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
        ' The key is checked after the split. A null key with a plain value name throws here, but
        ' a null key with a path-bearing name has already become a combined key.
        If key Is Nothing Then
            Throw New ArgumentNullException
        ElseIf key = String.Empty Then
            Throw New ArgumentException("Invalid key")
        ElseIf Not key(0) = "\"c Then
            myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes("\" + Me.m_key + "\"))
        Else
            myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes(Me.m_key + "\"))
        End If
        ' A null value name leaves the payload ending at the trailing backslash, followed by the
        ' zero byte.
        If Not Me.m_valueName Is Nothing Then myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes(Me.m_valueName))
        myPayload.Add(0)
        Me.Payload = myPayload.ToArray()
    End Sub

    Public Overrides ReadOnly Property CommandType() As RemoteDeviceCommandType
        Get
            Return RemoteDeviceCommandType.GetSetRegistryValue
        End Get
    End Property

    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case 2      ' ERROR_FILE_NOT_FOUND = 2
                ' Device error 2 means the key or value was not found, and it is reported as an
                ' ArgumentException rather than a file exception.
                Throw New ArgumentException("Invalid Key or Value name")
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

    Public Overrides Function OnResponseReceived(ByVal responseData() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
        ' The response is created on the first message only. A type code in byte 15 that is not
        ' handled below leaves Value and Kind unset.
        If Response Is Nothing Then
            Response = New GetRegistryValueResponse(Me.m_hive, Me.m_key, Me.m_valueName)
        End If

        Dim pos, checkedLenght As Integer

        pos = 16
        ' The data runs from offset 16 up to six bytes before the end of the message. For example,
        ' length 30 gives 8 data bytes.
        checkedLenght = length - pos - 6
        With CType(Response, GetRegistryValueResponse)
            Select Case responseData(15)
                Case 3
                    ' REG_BINARY = 3, //    No defined data type; application defined format
                    Dim buf(checkedLenght - 1) As Byte
                    ' Binary data is copied unchanged into a new array of exactly the data length.
                    Buffer.BlockCopy(responseData, pos, buf, 0, checkedLenght)
                    .Value = buf
                    .Kind = RegistryValueKind.Binary
                Case 7
                    ' REG_MULTI_SZ = 7 Unicode nul terminated array of strings
                    Dim lst As New List(Of String)
                    ' Walks the UTF-16 data two bytes at a time. Each zero character ends a
                    ' string, which is decoded from pos up to that character, and pos then moves
                    ' past the terminator.
                    Dim tmp As Integer = pos
                    Dim dataEnd As Integer = pos + checkedLenght
                    Do While True
                        tmp += 2
                        ' For example, the 10 data bytes of "A", 0, "B", 0, 0 yield "A" and "B".
                        ' The loop stops when fewer than two bytes remain, so the final terminator
                        ' never becomes a string.
                        If tmp + 1 >= dataEnd Then Exit Do
                        If BitConverter.ToChar(responseData, tmp) = ChrW(0) Then
                            Dim myitem As String = System.Text.Encoding.Unicode.GetString(responseData, pos, tmp - pos)
                            lst.Add(myitem)
                            tmp += 2
                            pos = tmp
                            If pos >= dataEnd Then Exit Do
                        End If
                    Loop
                    .Value = lst.ToArray()
                    .Kind = RegistryValueKind.MultiString
                Case 1
                    ' REG_SZ = 1 Null terminated string
                    .Value = System.Text.Encoding.Unicode.GetString(responseData, pos, checkedLenght).TrimEnd(New Char() {Chr(0)})
                    .Kind = RegistryValueKind.String
                Case 4
                    ' REG_DWORD = 4, // 32-bit number
                    .Value = BitConverter.ToUInt32(responseData, pos)
                    .Kind = RegistryValueKind.DWord
                Case 11
                    ' REG_QWORD = 11, // 64-bit number
                    .Value = BitConverter.ToUInt64(responseData, pos)
                    .Kind = RegistryValueKind.QWord
            End Select
        End With

        Return True
    End Function

End Class
End Namespace
