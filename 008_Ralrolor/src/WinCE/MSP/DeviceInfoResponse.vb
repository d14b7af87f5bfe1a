' Holds the information text read by DeviceInfoCommand; it is set once by the Friend constructor
' and is read-only to other code.
Namespace WinCE.MSP
    Friend NotInheritable Class DeviceInfoResponse
        Implements IResponse

        Private m_Info As String

        Public Property Info As String
            Get
                Return m_Info
            End Get
            Private Set(ByVal value As String)
                m_Info = value
            End Set
        End Property

        Friend Sub New(ByVal info__1 As String)
            Me.Info = info__1
        End Sub

    End Class
End Namespace
