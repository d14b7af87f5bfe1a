' Friend command contract for RAM access, shaped like the flash one: operation, destination, byte
' length, address and data are settable, and address, data, length and two statuses come back.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_RAM

  Property Cmd_Operation() As CMD_GET_SET_RAM.EGetSetRamOperation

  Property Cmd_DestAddress() As String

  Property Cmd_DataLength() As Byte

  Property Cmd_RAMAddress() As Integer

  Property Cmd_RAMData() As Byte()

  ReadOnly Property Rsp_RAMAddress() As Integer

  ReadOnly Property Rsp_RAMData() As Byte()

  ReadOnly Property Rsp_DataLength() As Byte

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

End Interface
End Namespace
