' Public command contract with a settable destination, restore-default operation and channel,
' returning general and individual status read-only.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_RESTORE_DEFAULT

  Property Cmd_DestAddress() As String

  Property Cmd_Operation() As CMD_FIELD_RECAL_RESTORE_DEFAULT.EFieldRecalRestoreDefaultOperation

  Property Cmd_Channel() As CSensor.ECMSChannel

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

End Interface
End Namespace
