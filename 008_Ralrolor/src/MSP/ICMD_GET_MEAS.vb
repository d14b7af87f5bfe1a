' Public command contract that selects a destination and operation and returns four per-channel
' measurement objects, each enabled through its own member, plus one general status.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_GET_MEAS

  Property Cmd_Operation() As CMD_GET_MEAS.EGetMeasOperation

  Property Cmd_DestAddress() As String

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Channel1() As CMD_GET_MEAS_CHAN

  ReadOnly Property Channel2() As CMD_GET_MEAS_CHAN

  ReadOnly Property Channel3() As CMD_GET_MEAS_CHAN

  ReadOnly Property Channel4() As CMD_GET_MEAS_CHAN

End Interface
End Namespace
