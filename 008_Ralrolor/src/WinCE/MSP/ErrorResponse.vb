' Carries a device error code. The parameterless constructor, used by Command.CheckForError,
' leaves it at 0, and the public setter lets callers fill it in later.
Namespace WinCE.MSP
    Friend NotInheritable Class ErrorResponse
        Implements IResponse

        Private m_ErrorCode As Integer

        Friend Sub New(ByVal errorCode__1 As Integer)
            ErrorCode = errorCode__1
        End Sub

        Public Sub New()
            ErrorCode = 0
        End Sub

        Public Property ErrorCode As Integer
            Get
                Return m_ErrorCode
            End Get
            Set(ByVal value As Integer)
                m_ErrorCode = value
            End Set
        End Property

    End Class
End Namespace
