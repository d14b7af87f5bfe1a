' Per-channel measurement slot: the caller enables the channel, and the reply fills status, AROD
' and RROD values, the measured value, session extremes and two percent figures, one against
' limits and one against range.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_GET_MEAS_CHAN

  Property Cmd_EnableChannel() As Boolean

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_AROD() As Short

  ReadOnly Property Rsp_RROD() As Short

  ReadOnly Property Rsp_Measurement() As Single 'Meas(engineering Units)

  ReadOnly Property Rsp_Minimum() As Single 'SessionMinimum(min since last get req)

  ReadOnly Property Rsp_Maximum() As Single 'SessionMaximum(max since last get req)

  ReadOnly Property Rsp_PercentLimits() As Single

  ReadOnly Property Rsp_PercentRange() As Single

End Interface
End Namespace
