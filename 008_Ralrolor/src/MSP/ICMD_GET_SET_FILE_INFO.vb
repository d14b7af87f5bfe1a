' Friend command contract for file information: the caller sets action, destination, file index,
' file name, operation and handle type, and reads both statuses, the file index and name, and
' returned file data.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_FILE_INFO

  Property Cmd_Action() As CMD_GET_SET_FILE_INFO.EGetSetFileInfoAction

  Property Cmd_DestAddress() As String

  Property Cmd_FileIndex() As Byte

  Property Cmd_FileName() As String

  Property Cmd_Operation() As CMD_GET_SET_FILE_INFO.EGetSetFileInfoOperation

  Property Cmd_HandleType() As CMD_GET_SET_FILE_INFO.EHandleType

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_FileIndex() As Byte

  ReadOnly Property Rsp_FileName() As String

  ReadOnly Property Rsp_FileData() As Byte()

End Interface
End Namespace
