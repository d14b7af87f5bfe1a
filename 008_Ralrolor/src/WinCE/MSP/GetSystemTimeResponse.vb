' Carries the DateTime that GetSystemTimeCommand decodes from the device's clock reply; the
' constructor sets it and the property lets it be changed later.
Imports Ralrolor.WinCE.MSP
Namespace WinCE.MSP
Friend Class GetSystemTimeResponse
    Implements IResponse

#Region "Constructors"
    Friend Sub New(ByVal timeValue As DateTime)
        Time = timeValue
    End Sub

#End Region

#Region "Properties"
    Public Property Time() As DateTime
        Get
            Return m_Time
        End Get
        Set(ByVal value As DateTime)
            m_Time = value
        End Set
    End Property

    Private m_Time As DateTime
#End Region

End Class
End Namespace
