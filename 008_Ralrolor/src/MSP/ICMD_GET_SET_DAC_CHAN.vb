' Per-channel DAC part: settable integer output data, with the reply's tick stamp and DAC data
' read-only.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_DAC_CHAN

  Property Cmd_DacData() As Integer

  ReadOnly Property Rsp_TickStamp() As Integer

  ReadOnly Property Rsp_DacData() As Integer

End Interface
End Namespace
