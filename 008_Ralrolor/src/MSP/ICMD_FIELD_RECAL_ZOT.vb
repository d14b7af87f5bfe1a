' Public command contract with a settable destination and operation; the four channel references
' are read-only, so callers configure each channel through its own settable members, and one
' general status covers the reply.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_ZOT

  Property Cmd_DestAddress() As String

  Property Cmd_Operation() As CMD_FIELD_RECAL_ZOT.EFieldRecalZOTOperation

  ReadOnly Property Channel1() As CMD_FIELD_RECAL_ZOT_CHAN

  ReadOnly Property Channel2() As CMD_FIELD_RECAL_ZOT_CHAN

  ReadOnly Property Channel3() As CMD_FIELD_RECAL_ZOT_CHAN

  ReadOnly Property Channel4() As CMD_FIELD_RECAL_ZOT_CHAN

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

End Interface
End Namespace
