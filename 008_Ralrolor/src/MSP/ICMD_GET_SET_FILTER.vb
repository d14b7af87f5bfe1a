' Public command contract with settable destination and operation and four settable per-channel
' filter objects; one general status covers the reply at this level.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_GET_SET_FILTER

  Property Cmd_Operation() As CMD_GET_SET_FILTER.EGetSetFilterOperation

  Property Cmd_DestAddress() As String

  Property Channel1() As CMD_GET_SET_FILTER_CHAN

  Property Channel2() As CMD_GET_SET_FILTER_CHAN

  Property Channel3() As CMD_GET_SET_FILTER_CHAN

  Property Channel4() As CMD_GET_SET_FILTER_CHAN

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

End Interface
End Namespace
