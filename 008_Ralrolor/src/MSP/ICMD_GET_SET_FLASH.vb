' Friend command contract for flash access: settable operation, destination, byte length, address
' and data, with address, data, length and both statuses read back.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_FLASH

  Property Cmd_Operation() As CMD_GET_SET_FLASH.EGetSetFlashOperation

  Property Cmd_DestAddress() As String

  ''' <summary>
  ''' Byte-typed, so the length field cannot exceed 255.
  ''' </summary>
  Property Cmd_DataLength() As Byte

  Property Cmd_FlashAddress() As Integer

  Property Cmd_FlashData() As Byte()

  ReadOnly Property Rsp_FlashAddress() As Integer

  ReadOnly Property Rsp_FlashData() As Byte()

  ReadOnly Property Rsp_DataLength() As Byte

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

End Interface
End Namespace
