' Collects names added one at a time. Items returns a fresh array each call, so callers cannot
' change the stored list.
Namespace WinCE.MSP

Friend NotInheritable Class ItemListResponse
    Implements IResponse

    Private m_items As New List(Of String)

    Friend Sub New()
    End Sub

    Friend Sub AddItem(ByVal item As String)
        m_items.Add(item)
    End Sub

    Public ReadOnly Property Items() As String()
        Get
            Return m_items.ToArray()
        End Get
    End Property

End Class
End Namespace
