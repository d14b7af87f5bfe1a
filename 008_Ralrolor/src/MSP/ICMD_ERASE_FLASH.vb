' Friend command contract taking a destination address, with read-only general and individual
' status for the reply.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_ERASE_FLASH

  Property Cmd_DestAddress() As String

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

End Interface
End Namespace
