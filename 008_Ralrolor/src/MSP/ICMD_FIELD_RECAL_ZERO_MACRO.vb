' Public command contract that takes just a destination address and returns a general status plus
' six separate individual statuses, one per named voltage or current measure, source or sink path,
' instead of per-channel objects.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_ZERO_MACRO

  Property Cmd_DestAddress() As String

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual_EVI_VOLT_MEAS() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_MEAS() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_StatusIndividual_EVI_VOLT_SOURCE() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_SOURCE() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_SINK() As CMessage.EStatusIndividual

End Interface
End Namespace
