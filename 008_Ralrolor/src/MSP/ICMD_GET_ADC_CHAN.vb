' Read-only per-channel ADC result: a tick stamp plus the integer ADC data.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_ADC_CHAN

  ReadOnly Property Rsp_TickStamp() As Integer

  ReadOnly Property Rsp_AdcData() As Integer

End Interface
End Namespace
