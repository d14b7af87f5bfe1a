' Carries the yes/no answer of an existence query. The constructor sets the flag, and it cannot be
' set from outside afterwards.
Namespace WinCE.MSP

Friend NotInheritable Class ItemExistsResponse
    Implements IResponse

    Private m_Exists As Boolean

    Friend Sub New(ByVal exists__1 As Boolean)
        Me.Exists = exists__1
    End Sub

    Public Property Exists() As Boolean
        Get
            Return m_Exists
        End Get
        Private Set(ByVal value As Boolean)
            m_Exists = value
        End Set
    End Property

End Class

End Namespace
