' Exposes an address both as one full string and as separate network, bridge and module bytes.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface IAddress

  Property FullAddress() As String

  Property NetworkAddress() As Byte

  Property BridgeAddress() As Byte

  Property ModuleAddress() As Byte

End Interface
End Namespace
