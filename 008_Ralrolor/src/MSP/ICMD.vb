' Common command contract for COM clients, holding a settable timeout override value.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD

  Property TimeoutOverride() As Integer

End Interface
End Namespace
