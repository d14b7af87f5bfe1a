' Friend command contract with settable destination, operation, main/sim and internal/external
' selectors, two replaceable channel objects, and a read-only general status.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Friend Interface ICMD_GET_SET_DAC

  Property Cmd_DestAddress() As String

  Property Cmd_Operation() As CMD_GET_SET_DAC.EGetSetDACOperation

  Property Cmd_MainSim() As CMD_GET_SET_DAC.EMainSim

  Property Cmd_IntExt() As CMD_GET_SET_DAC.EIntExt

  Property Channel1() As CMD_GET_SET_DAC_CHAN

  Property Channel2() As CMD_GET_SET_DAC_CHAN

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

End Interface
End Namespace
