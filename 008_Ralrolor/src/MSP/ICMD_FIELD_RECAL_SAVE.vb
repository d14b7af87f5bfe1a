' Public command contract for saving a field-recal point: the caller sets destination, channel,
' recal number, operation, current point, point count and stimulus, and reads status, echoes,
' stimulus limits and error.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_SAVE

  Property Cmd_DestAddress() As String

  Property Cmd_Channel() As CSensor.ECMSChannel

  Property Cmd_RecalNumber() As Byte

  Property Cmd_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation

  Property Cmd_CurrentPoint() As Byte

  Property Cmd_NumberOfPoints() As Byte

  ''' <summary>
  ''' Unlike the start and next contracts, this one lets the caller set the stimulus.
  ''' </summary>
  Property Cmd_Stimulus() As Single

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_RecalNumber() As Byte

  ReadOnly Property Rsp_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation

  ReadOnly Property Rsp_CurrentPoint() As Byte

  ReadOnly Property Rsp_NumberOfPoints() As Byte

  ReadOnly Property Rsp_Stimulus() As Single

  ReadOnly Property Rsp_StimulusMinLimit() As Single

  ReadOnly Property Rsp_StimulusMaxLimit() As Single

  ReadOnly Property Rsp_StimulusMaxError() As Single

End Interface
End Namespace
