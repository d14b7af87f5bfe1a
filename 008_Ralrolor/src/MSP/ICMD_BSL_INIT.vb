' Friend command contract with a settable destination and broadcast flag, and read-only general
' and individual status results.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_BSL_INIT

  Property Cmd_DestAddress() As String

  Property Cmd_BroadcastMode() As Boolean

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

End Interface
End Namespace
