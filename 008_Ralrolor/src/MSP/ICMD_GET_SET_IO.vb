' Friend command contract for a pin: settable destination, operation, port and pin number, pin
' operation and pin state, with the pin state and a general status read back.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_IO

  Property Cmd_DestAddress() As String

  Property Cmd_Operation() As CMD_GET_SET_IO.EGetSetIOOperation

  Property Cmd_Port() As Integer

  Property Cmd_PinNumber() As Integer

  Property Cmd_PinOperation() As CMD_GET_SET_IO.EPinOperation

  Property Cmd_PinState() As CMD_GET_SET_IO.EPinState

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_PinState() As CMD_GET_SET_IO.EPinState

End Interface
End Namespace
