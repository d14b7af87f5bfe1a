' Public comm-settings command contract: the caller sets destination, operation, baud rate,
' offline mode and time, network and module address, and each setting comes back read-only beside
' both statuses.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_GET_SET_COMM

  Property Cmd_DestAddress() As String

  Property Cmd_Operation() As CMD_GET_SET_COMM.EGetSetCommOperation

  ''' <summary>
  ''' ICommunicator.PortOpen's baud rate parameter is documented to match the value passed here.
  ''' </summary>
  Property Cmd_Baudrate() As CModule.EBaudrate

  Property Cmd_OfflineMode() As CModule.EOfflineMode

  Property Cmd_OfflineTime() As Integer

  Property Cmd_NetworkAddr() As Integer

  Property Cmd_ModuleAddr() As Integer

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_Baudrate() As CModule.EBaudrate

  ReadOnly Property Rsp_OfflineMode() As CModule.EOfflineMode

  ReadOnly Property Rsp_OfflineTime() As Integer

  ReadOnly Property Rsp_NetworkAddr() As Integer

  ReadOnly Property Rsp_ModuleAddr() As Integer

End Interface
End Namespace
