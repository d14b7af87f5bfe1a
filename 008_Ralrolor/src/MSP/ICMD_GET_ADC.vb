' Friend command contract with settable destination and operation that exposes eight read-only
' channel objects for ADC results and one general status.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_ADC

  Property Cmd_DestAddress() As String

  Property Cmd_Operation() As CMD_GET_ADC.EGetAdcOperation

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ''' <summary>
  ''' Channels carry no status of their own; the general status covers all eight.
  ''' </summary>
  ReadOnly Property Channel1() As CMD_GET_ADC_CHAN

  ReadOnly Property Channel2() As CMD_GET_ADC_CHAN

  ReadOnly Property Channel3() As CMD_GET_ADC_CHAN

  ReadOnly Property Channel4() As CMD_GET_ADC_CHAN

  ReadOnly Property Channel5() As CMD_GET_ADC_CHAN

  ReadOnly Property Channel6() As CMD_GET_ADC_CHAN

  ReadOnly Property Channel7() As CMD_GET_ADC_CHAN

  ReadOnly Property Channel8() As CMD_GET_ADC_CHAN

End Interface
End Namespace
