' An empty IResponse marker whose type alone carries the meaning.
Namespace WinCE.MSP

Friend NotInheritable Class TimeoutResponse
    Implements IResponse

End Class

End Namespace
