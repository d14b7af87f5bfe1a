' Public command contract that starts a field recalibration: the caller sets destination, channel,
' recal number and operation, and the reply returns status, echoes, point position and count, and
' stimulus figures.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_FIELD_RECAL_START

  Property Cmd_DestAddress() As String

  Property Cmd_Channel() As CSensor.ECMSChannel

  Property Cmd_RecalNumber() As Byte

  Property Cmd_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_RecalNumber() As Byte

  ReadOnly Property Rsp_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation

  ''' <summary>
  ''' Point and stimulus values arrive with the start reply even though the caller cannot set them
  ''' here.
  ''' </summary>
  ReadOnly Property Rsp_CurrentPoint() As Byte

  ReadOnly Property Rsp_NumberOfPoints() As Byte

  ReadOnly Property Rsp_Stimulus() As Single

  ReadOnly Property Rsp_StimulusMinLimit() As Single

  ReadOnly Property Rsp_StimulusMaxLimit() As Single

  ReadOnly Property Rsp_StimulusMaxError() As Single

End Interface
End Namespace
