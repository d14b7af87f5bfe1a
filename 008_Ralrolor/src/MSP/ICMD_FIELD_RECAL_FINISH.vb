' Public command contract for finishing a field recalibration on a channel; the caller sets
' destination, channel, recal number and operation, finish operation and state, and reads back
' status plus echoes of the number, operations and state.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_FINISH

  Property Cmd_DestAddress() As String

  Property Cmd_Channel() As CSensor.ECMSChannel

  Property Cmd_RecalNumber() As Byte

  Property Cmd_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation

  Property Cmd_FinishOperation() As CMD_FIELD_RECAL_FINISH.EFieldRecalFinishOperation

  ''' <summary>
  ''' Reuses the state enum owned by the field-recal state command type.
  ''' </summary>
  Property Cmd_RecalState() As CMD_FIELD_RECAL_STATE.ERecalState

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_RecalNumber() As Byte

  ReadOnly Property Rsp_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation

  ReadOnly Property Rsp_FinishOperation() As CMD_FIELD_RECAL_FINISH.EFieldRecalFinishOperation

  ReadOnly Property Rsp_RecalState() As CMD_FIELD_RECAL_STATE.ERecalState

End Interface
End Namespace
