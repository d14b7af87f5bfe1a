Namespace MSP
    ''' <summary>
    ''' Sizes shared by the CMD_ classes. A Module, so its members are in scope throughout MSP.
    ''' </summary>
    Friend Module CUtility
        ''' <summary>Bytes of a REAL32 (single-precision float) on the wire.</summary>
        Public Const REAL32Size As Integer = 4
    End Module
End Namespace
