Imports System.Linq
Imports System.IO
Imports Ralrolor.WinCE.MSP
Imports System.Collections.Generic

Namespace WinCE
''' <summary>
''' Wraps a hive with root or <see cref="Registry" />.
''' </summary>
Friend NotInheritable Class RegistryKey
    Implements IDisposable

#Region "Fields"
    Private m_parent As WinCEDevice
    Private m_hive As Microsoft.Win32.RegistryHive
    Private m_subkey As String
    ''' <summary>
    ''' Built on first use by GetInvalidPathChars and reused for the life of this instance.
    ''' </summary>
    Private m_invalidPathChars() As Char
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes the key object.
    ''' </summary>
    ''' <param name="owner">The parent device.</param>
    ''' <param name="hive">The hive.</param>
    Friend Sub New(ByVal owner As WinCEDevice, ByVal hive As Microsoft.Win32.RegistryHive)
        Me.New(owner, hive, Nothing)
    End Sub

    ''' <summary>
    ''' Initializes the key object.
    ''' </summary>
    ''' <param name="owner">The parent device.</param>
    ''' <param name="hive">The hive.</param>
    ''' <param name="subkey">The subkey of the hive on which to operate.</param>
    Friend Sub New(ByVal owner As WinCEDevice, ByVal hive As Microsoft.Win32.RegistryHive, ByVal subkey As String)
        ' A Nothing subkey marks the hive root and skips the check. Here a subkey is checked but
        ' not trimmed.
        Dim invalidChars = GetInvalidPathChars()

        If Not subkey Is Nothing Then
            If subkey.Intersect(invalidChars).Count > 0 Then
                Throw New ArgumentException()
            End If
        End If

        m_parent = owner
        m_hive = hive
        m_subkey = subkey
    End Sub


#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the registry key's name.
    ''' </summary>
    Friend ReadOnly Property Name() As String
        Get
            ' Formatting the enum gives its name, e.g. "LocalMachine\Software\App". A root key
            ' gives "LocalMachine\" with a trailing backslash.
            Return String.Format("{0}\{1}", m_hive, m_subkey)
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Releases any resources used by the instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Creates a new subkey.
    ''' </summary>
    ''' <param name="subkey">The name of the subkey to create.</param>
    ''' <returns>A <see cref="RegistryKey" /> instance relative to
    ''' the new subkey.</returns>
    Friend Function CreateSubKey(ByVal subkey As String) As RegistryKey
        If subkey Is Nothing Then
            Throw New ArgumentNullException()
        End If

        ' Trimming comes before the empty check, so a name of only spaces is rejected too.
        subkey = subkey.Trim()

        If subkey = String.Empty Then
            Throw New ArgumentException()
        End If

        'Check for invalid path chars
        Dim invalidChars = GetInvalidPathChars()
        ' Backslash is not in the set, so nested paths such as "A\B" are accepted.
        If subkey.Intersect(invalidChars).Count > 0 Then
            Throw New ArgumentException()
        End If

        Dim fullPath As String

        If m_subkey Is Nothing Then
            fullPath = subkey
        Else
            ' DevicePath.Combine joins with a backslash, e.g. "Software" and "App" give "Software\App".
            ' A subkey starting with "\" is rooted, so DevicePath.Combine returns it alone instead of
            ' appending it.
            fullPath = DevicePath.Combine(m_subkey, subkey)
        End If

        Dim cmd As New CreateRegistryKeyCommand(m_hive, fullPath)
        Dim res = m_parent.Agent.SendData(cmd)

        ' Only a timeout raises here. Any other reply still lets a key object be returned.
        If TypeOf res Is TimeoutResponse Then Throw New TimeoutException()

        ' The new key carries the combined path, so calls on it are relative to that subkey.
        Return New RegistryKey(m_parent, m_hive, fullPath)
    End Function

    ''' <summary>
    ''' Opens a subkey for read access.
    ''' </summary>
    ''' <param name="name">The name or path of the subkey to create.  
    ''' If nested keys, use path resolution, e.g., Folder1\Folder2, 
    ''' not just Folder2.</param>
    ''' <returns>
    ''' A <see cref="RegistryKey" /> instance relative to
    ''' the new subkey.</returns>
    ''' <remarks>
    ''' This method depends on the written key path and does not
    ''' confirm the key's existence on the remote device.</remarks>
    Friend Function OpenSubKey(ByVal name As String) As RegistryKey
        If name Is Nothing Then
            Throw New ArgumentNullException()
        End If

        name = name.Trim()

        If name = String.Empty Then
            Throw New ArgumentException()
        End If

        Dim invalidChars = GetInvalidPathChars()
        If name.Intersect(invalidChars).Count > 0 Then
            Throw New ArgumentException()
        End If

        ' Opening only builds a path. Nothing is sent to the device until a value or list is
        ' requested.
        If m_subkey Is Nothing Then
            Return New RegistryKey(m_parent, m_hive, name)
        End If

        Return New RegistryKey(m_parent, m_hive, DevicePath.Combine(m_subkey, name))

    End Function

    ''' <summary>
    ''' Deletes a subkey.
    ''' </summary>
    ''' <param name="subkey">The name of the subkey to delete.  If
    ''' the path includes folders, then this must not include the
    ''' parent folder's name unless the new key is meant to be an
    ''' immediate child of the root folder.</param>
    Friend Sub DeleteSubKey(ByVal subkey As String)
        If subkey Is Nothing Then
            Throw New ArgumentNullException()
        End If

        subkey = subkey.Trim()

        If subkey = String.Empty Then
            Throw New ArgumentException()
        End If

        'Check for invalid path chars
        Dim invalidChars = GetInvalidPathChars()
        If subkey.Intersect(invalidChars).Count > 0 Then
            Throw New ArgumentException()
        End If

        Dim fullPath As String

        If m_subkey Is Nothing Then
            fullPath = subkey
        Else
            fullPath = DevicePath.Combine(m_subkey, subkey)
        End If

        Dim cmd As New DeleteRegistryKeyCommand(m_hive, fullPath)
        Dim res = m_parent.Agent.SendData(cmd)

        If TypeOf res Is TimeoutResponse Then Throw New TimeoutException()
    End Sub

    ''' <summary>
    ''' Deletes a value.
    ''' </summary>
    ''' <param name="name">The name of the value to delete.  If
    ''' the path includes folders, then this must not include the
    ''' parent folder's name unless the new key is meant to be an
    ''' immediate child of the root folder.</param>
    Friend Sub DeleteValue(ByVal name As String)
        If name Is Nothing Then
            Throw New ArgumentNullException()
        End If

        name = name.Trim()

        If name = String.Empty Then
            Throw New ArgumentException()
        End If

        Dim invalidChars = GetInvalidPathChars()
        If name.Intersect(invalidChars).Count() > 0 Then
            Throw New ArgumentException()
        End If

        ' The value name is not combined with the key path. On a root key m_subkey is passed as
        ' Nothing.
        Dim cmd As New DeleteRegistryValueCommand(m_hive, m_subkey, name)
        Dim res = m_parent.Agent.SendData(cmd)

        If TypeOf res Is TimeoutResponse Then Throw New TimeoutException()
    End Sub

    ''' <summary>
    ''' Retrieves a list of all subkeys in the current key.
    ''' </summary>
    ''' <returns>An array of strings.</returns>
    Friend Function GetSubKeyNames() As String()
        Dim cmd As New KeyListCommand(m_hive, m_subkey)
        Dim res = m_parent.Agent.SendData(cmd)

        If TypeOf res Is TimeoutResponse Then Throw New TimeoutException()
        ' When the agent gives no key list, the caller gets Nothing instead of an array.
        If Not TypeOf res Is RegistryKeyListResponse Then Return Nothing

        Return TryCast(res, RegistryKeyListResponse).SubKeys
    End Function


    ''' <summary>
    ''' Retrieves a specific registry value from the current key.
    ''' </summary>
    ''' <param name="name">The value within <see cref="Name" /> to query.</param>
    ''' <returns>The value stored under <paramref name="name" /> or
    ''' <b>Nothing</b> if no such value exists.</returns>
    Public Function GetValue(ByVal name As String) As Object
        If name Is Nothing Then
            Throw New ArgumentNullException()
        End If

        name = name.Trim()

        If name = String.Empty Then
            Throw New ArgumentException()
        End If

        Dim invalidChars = GetInvalidPathChars()
        If name.Intersect(invalidChars).Count() > 0 Then
            Throw New ArgumentException()
        End If

        Dim cmd As New GetRegistryValueCommand(m_hive, m_subkey, name)
        Dim res = m_parent.Agent.SendData(cmd)

        If TypeOf res Is TimeoutResponse Then Throw New TimeoutException()
        If Not TypeOf res Is GetRegistryValueResponse Then Return Nothing

        Return TryCast(res, GetRegistryValueResponse).Value
    End Function
    ''' <summary>
    ''' Retrieves a list of value for the current key.
    ''' </summary>
    ''' <returns>An array of strings.</returns>
    Friend Function GetValueNames() As String()
        Dim cmd As New RegistryValueListCommand(m_hive, m_subkey)
        Dim res = m_parent.Agent.SendData(cmd)

        If TypeOf res Is TimeoutResponse Then Throw New TimeoutException()
        If Not TypeOf res Is RegistryValueListResponse Then Return Nothing

        ' Only the names are returned. The kinds parsed into each description are dropped.
        Return (TryCast(res, RegistryValueListResponse).Descriptions).Select(Function(d) d.Name).ToArray()
    End Function
    ''' <summary>
    ''' Updates a value in the current key.  This assumes that
    ''' the key already exists.
    ''' </summary>
    ''' <param name="name">The name or path of a value within the current
    ''' key.</param>
    ''' <param name="value">The value to store.</param>
    ''' <remarks>This function only supports the following data types:
    ''' <see cref="Int32"/>,
    ''' <see cref="UInt32" />,
    ''' <see cref="Int64" />, 
    ''' <see cref="UInt64" />, 
    ''' <see cref="String" />, 
    ''' <see cref="Byte()" /> and 
    ''' <see cref="String()" /></remarks>
    Public Sub SetValue(ByVal name As String, ByVal value As Object)
        If name Is Nothing Then
            Throw New ArgumentNullException()
        End If

        name = name.Trim()

        If name = String.Empty Then
            Throw New ArgumentException()
        End If

        If value Is Nothing Then
            Throw New ArgumentNullException()
        End If

        'Check for invalid path chars
        Dim invalidChars = GetInvalidPathChars()
        If name.Intersect(invalidChars).Count > 0 Then
            Throw New ArgumentException()
        End If

        Dim valueType = value.GetType()
        ' The scalar types are matched by type code. Arrays report TypeCode.Object, so they are
        ' matched by exact type below. Any other type, such as Int16 or Boolean, throws.
        Select Case Type.GetTypeCode(valueType)
            Case TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.String
            Case Else
                If valueType Is GetType(Byte()) Then
                ElseIf valueType Is GetType(String()) Then
                Else
                    Throw New ArgumentException()
                End If

        End Select

        ' For "Sub\Val", GetFileName gives "Val" and GetDirectoryName gives "Sub". A name without
        ' a backslash is left unchanged, so the plain branch below is taken.
        Dim fName = DevicePath.GetFileName(name)
        Dim wkSub As String = If(m_subkey Is Nothing, String.Empty, m_subkey)
        'Deal with the case in which name is a subfolder
        If name <> fName Then
            ' With no subkey, wkSub starts empty and DevicePath.Combine("", "Sub") gives "Sub".
            wkSub = DevicePath.Combine(wkSub, DevicePath.GetDirectoryName(name))
            'create the path if it does not exist
            CreateSubKey(DevicePath.GetDirectoryName(name))

            ' The folder is created before the value is written, so the set command has an
            ' existing key to target.
            Dim fscmd As New SetRegistryValueCommand(m_hive, wkSub, fName, value)
            Dim fsres = m_parent.Agent.SendData(fscmd)

            If TypeOf fsres Is TimeoutResponse Then Throw New TimeoutException()
        Else

            Dim lscmd As New SetRegistryValueCommand(m_hive, m_subkey, name, value)
            Dim lsres = m_parent.Agent.SendData(lscmd)

            If TypeOf lsres Is TimeoutResponse Then Throw New TimeoutException()
        End If
    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' The framework's invalid path characters plus '*'. They are built once and cached in
    ''' m_invalidPathChars.
    ''' </summary>
    Private Function GetInvalidPathChars() As Char()
        If m_invalidPathChars Is Nothing Then
            Dim chars = New List(Of Char)
            chars.AddRange(Path.GetInvalidPathChars())
            chars.Add("*"c)

            m_invalidPathChars = chars.ToArray()
        End If

        Return m_invalidPathChars
    End Function

#End Region

End Class
End Namespace
