' Gathers RegistryValueDescription entries for one registry key, with the hive and key fixed at
' construction. AddValueDescription appends entries in arrival order. Reading Descriptions copies
' the list into a new array each time, so changing that array leaves the stored entries as they
' are.
Imports Microsoft.Win32
Namespace WinCE.MSP

Friend NotInheritable Class RegistryValueListResponse
    Implements IResponse

    Private m_descriptions As New List(Of RegistryValueDescription)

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

    Friend Sub AddValueDescription(ByVal description As RegistryValueDescription)
        m_descriptions.Add(description)
    End Sub

    Public ReadOnly Property Descriptions() As RegistryValueDescription()
        Get
            Return m_descriptions.ToArray()
        End Get
    End Property
End Class
End Namespace
