' Per-channel filter settings: enable flag, state, type and time length are settable, and the
' reply echoes state, type and time length with an individual status.
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_GET_SET_FILTER_CHAN

  Property Cmd_EnableChannel() As Boolean

  Property Cmd_State() As CSensor.EFilterState

  Property Cmd_Type() As CSensor.EFilterType

  Property Cmd_TimeLength() As Single

  ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

  ReadOnly Property Rsp_State() As CSensor.EFilterState

  ReadOnly Property Rsp_Type() As CSensor.EFilterType

  ReadOnly Property Rsp_TimeLength() As Single

End Interface
End Namespace
