' Friend command contract for file data: the caller sets operation, destination, byte length, file
' index, file address and data, and reads both statuses plus echoes of length, index, address and
' data.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_FILE

  Property Cmd_Operation() As CMD_GET_SET_FILE.EGetSetFileOperation

  Property Cmd_DestAddress() As String

  ''' <summary>
  ''' Byte-typed, so the length field cannot exceed 255.
  ''' </summary>
  Property Cmd_DataLength() As Byte

  Property Cmd_FileIndex() As Byte

  Property Cmd_FileAddress() As Integer

  Property Cmd_FileData() As Byte()

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_DataLength() As Byte

  ReadOnly Property Rsp_FileIndex() As Byte

  ReadOnly Property Rsp_FileAddress() As Integer

  ReadOnly Property Rsp_FileData() As Byte()

End Interface
End Namespace
