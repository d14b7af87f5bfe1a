' Per-channel part of the ZOT command: the enable flag and value are settable, the individual
' status is read-only.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_ZOT_CHAN

  Property Cmd_EnableChannel() As Boolean

  Property Cmd_Value() As Single

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

End Interface
End Namespace
