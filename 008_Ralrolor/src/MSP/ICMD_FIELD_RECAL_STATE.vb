' Public command contract for the field-recal state of a channel: the caller sets destination,
' channel, state operation and state, and reads both statuses plus echoes of the operation and
' state.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_STATE

  Property Cmd_DestAddress() As String

  Property Cmd_Channel() As CSensor.ECMSChannel

  Property Cmd_StateOperation() As CMD_FIELD_RECAL_STATE.EFieldRecalStateOperation

  Property Cmd_RecalState() As CMD_FIELD_RECAL_STATE.ERecalState

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_StateOperation() As CMD_FIELD_RECAL_STATE.EFieldRecalStateOperation

  ReadOnly Property Rsp_RecalState() As CMD_FIELD_RECAL_STATE.ERecalState

End Interface
End Namespace
