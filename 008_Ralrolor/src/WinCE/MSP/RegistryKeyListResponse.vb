' Holds the subkey names returned for one registry key, together with the hive and key they were
' requested for. AddSubKey appends names in arrival order. SubKeys returns a new array copy each
' time, and Hive and Key cannot be set from outside after construction.
Imports Microsoft.Win32
Namespace WinCE.MSP

Friend NotInheritable Class RegistryKeyListResponse
    Implements IResponse

    Private m_subkeys As New List(Of String)

    Private m_Hive As RegistryHive
    Private m_Key As String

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

    Friend Sub New(ByVal hive__1 As RegistryHive, ByVal key__2 As String)
        Me.Hive = hive__1
        Me.Key = key__2
    End Sub

    Friend Sub AddSubKey(ByVal subkey As String)
        m_subkeys.Add(subkey)
    End Sub

    Public ReadOnly Property SubKeys() As String()
        Get
            Return m_subkeys.ToArray()
        End Get
    End Property

End Class
End Namespace
