' Friend command contract for EE access: operation, location, destination, address, byte length
' and data are settable, and the reply returns address, data, length and two statuses.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_EE

  Property Cmd_Operation() As CMD_GET_SET_EE.EGetSetEEOperation

  Property Cmd_EELoc() As CMD_GET_SET_EE.ELocationEE

  Property Cmd_DestAddress() As String

  ''' <summary>
  ''' Byte-typed, so the length field cannot exceed 255.
  ''' </summary>
  Property Cmd_DataLength() As Byte

  Property Cmd_EEAddress() As Integer

  Property Cmd_EEData() As Byte()

  ReadOnly Property Rsp_EEAddress() As Integer

  ReadOnly Property Rsp_EEData() As Byte()

  ReadOnly Property Rsp_DataLength() As Byte

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

End Interface
End Namespace
