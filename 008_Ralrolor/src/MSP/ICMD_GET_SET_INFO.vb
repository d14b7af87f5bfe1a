' Public info command contract: operation and info type choose the request, five settable info
' holders (main, sensor and module-basic summaries, user description and tag name) carry the data,
' and one general status reports the result.
Imports System.Runtime.InteropServices
Namespace MSP
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICMD_GET_SET_INFO

  Property Cmd_DestAddress() As String

  Property Cmd_Operation() As CMD_GET_SET_INFO.EGetSetInfoOperation

  Property Cmd_InfoType() As CMD_GET_SET_INFO.EInfoType

  Property Info_MainSummary() As CMD_INFO_MAIN_SUMMARY

  Property Info_SensorSummary() As CMD_INFO_SENSOR_SUMMARY

  Property Info_ModuleBasicSummary() As CMD_INFO_MODULE_BASIC_SUMMARY

  Property Info_UserProductDescription() As CMD_INFO_USER_PRODUCT_DESCRIPTION

  Property Info_UserProductTagName() As CMD_INFO_USER_PRODUCT_TAG_NAME

  ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral

End Interface
End Namespace
