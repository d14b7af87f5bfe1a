' Friend get/set address command contract: the caller sets operation, destination, new address and
' broadcast mode, and the reply holds a temp flag, the address and both statuses.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_ADDRESS

  Property Cmd_Operation() As CMD_GET_SET_ADDRESS.EGetSetAddressOperation

  Property Cmd_DestAddress() As String

  Property Cmd_NewAddress() As String

  Property Cmd_BroadcastMode() As Boolean

  ReadOnly Property Rsp_TempFlag() As Byte

  ReadOnly Property Rsp_Address() As String

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

End Interface
End Namespace
