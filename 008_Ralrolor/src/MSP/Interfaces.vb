' Declares the COM-visible dual interfaces for two namespaces: MSP command objects and the VFI
' flow calculator. Each MSP command interface splits its members into read/write Cmd_ properties,
' which callers can set, and read-only Rsp_ properties, which callers can only read back. IMessage
' adds a shared Init entry point. The INFO interfaces have no Cmd_DestAddress or
' Rsp_StatusGeneral, while every CONTROL and DIAGNOSTICS interface has both. Because the
' interfaces are dual, COM clients reach members either by name through IDispatch or by vtable
' slot, so member names, order and types form a binary contract. Option Strict On also forbids
' implicit narrowing conversions and late binding in this code.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices


Namespace MSP

#Region "Commands"


#Region "Command INFO"

    ' IF_INFO_MAIN_SUMMARY
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_INFO_MAIN_SUMMARY

        ''' <summary>
        ''' There are no Cmd_ members, so this interface is entirely read-only and takes no caller
        ''' input. Rsp_HardwareRev, Rsp_MemMapRev and the three address fields are Bytes, so each
        ''' holds 0 to 255, while Rsp_FirmwareRev is a String and Rsp_BSLRevision is an Integer.
        ''' </summary>
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_RunningCode() As CModule.ERunningCode
        ReadOnly Property Rsp_StackSN() As String
        ReadOnly Property Rsp_ModuleSN() As String
        ReadOnly Property Rsp_ModuleClass() As CModule.EModuleClass
        ReadOnly Property Rsp_ModuleType() As CModule.EModuleType
        ReadOnly Property Rsp_HardwareRev() As Byte
        ReadOnly Property Rsp_MemMapRev() As Byte
        ReadOnly Property Rsp_FirmwareRev() As String
        ReadOnly Property Rsp_NetworkAddr() As Byte
        ReadOnly Property Rsp_BridgeAddr() As Byte
        ReadOnly Property Rsp_ModuleAddr() As Byte
        ReadOnly Property Rsp_AuthorizedMode() As Byte
        ReadOnly Property Rsp_BSLRevision() As Integer

    End Interface

    ' CMD_INFO_MODULE_BASIC_SUMMARY
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_INFO_MODULE_BASIC_SUMMARY

        ''' <summary>
        ''' Also read-only throughout. Two groups, suffixed _1 and _2, report the same five fields
        ''' side by side, so a third group would need new members rather than an index.
        ''' </summary>
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_StackSN() As String
        ReadOnly Property Rsp_ModuleSN() As String
        ReadOnly Property Rsp_FirmwareSuiteRev() As String
        ReadOnly Property Rsp_ProductName() As String
        ReadOnly Property Rsp_SensorSN_1() As String
        ReadOnly Property Rsp_LSL_1() As Single
        ReadOnly Property Rsp_USL_1() As Single
        ReadOnly Property Rsp_ShortText_1() As String
        ReadOnly Property Rsp_Units_1() As CSensor.EUnits
        ReadOnly Property Rsp_SensorSN_2() As String
        ReadOnly Property Rsp_LSL_2() As Single
        ReadOnly Property Rsp_USL_2() As Single
        ReadOnly Property Rsp_ShortText_2() As String
        ReadOnly Property Rsp_Units_2() As CSensor.EUnits

    End Interface

    ' CMD_INFO_SENSOR_SUMMARY
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_INFO_SENSOR_SUMMARY

        ''' <summary>
        ''' The only writable members choose the channel and the mode. Rsp_CMSChan and Rsp_Mode are
        ''' separate read-only properties of the same types, so the reply can be compared with the
        ''' request.
        ''' </summary>
        Property Cmd_CMSChan() As CSensor.ECMSChannel
        Property Cmd_Mode() As CModule.EMeasSimMode
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_CMSChan() As CSensor.ECMSChannel
        ReadOnly Property Rsp_Mode() As CModule.EMeasSimMode
        ReadOnly Property Rsp_SensorSN() As String
        ReadOnly Property Rsp_NativeUnits() As CSensor.EUnits
        ReadOnly Property Rsp_SplashUnits() As CSensor.EUnits
        ReadOnly Property Rsp_LSL() As Single
        ReadOnly Property Rsp_USL() As Single
        ''' <summary>
        ''' Short is a signed 16-bit value, so these limits range from -32768 to 32767.
        ''' </summary>
        ReadOnly Property Rsp_MaxLoD() As Short
        ReadOnly Property Rsp_MaxARoD() As Short
        ReadOnly Property Rsp_MaxRRoD() As Short
        ReadOnly Property Rsp_ShortText() As String
        ReadOnly Property Rsp_Conversion() As Single

    End Interface

    ' CMD_INFO_USER_PRODUCT_DESCRIPTION
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_INFO_USER_PRODUCT_DESCRIPTION
        ''' <summary>
        ''' Same shape as the tag-name interface below: each writable Cmd_ string has a read-only
        ''' Rsp_ counterpart of the same name.
        ''' </summary>
        Property Cmd_Description() As String
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_Description() As String
    End Interface

    ' CMD_INFO_USER_PRODUCT_TAG_NAME
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_INFO_USER_PRODUCT_TAG_NAME
        Property Cmd_TagName() As String
        Property Cmd_AssetNumber() As String
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_TagName() As String
        ReadOnly Property Rsp_AssetNumber() As String
    End Interface

#End Region

#Region "Command CONTROL"

    ' CMD_GET_SET_RTCLOCK
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_GET_SET_RTCLOCK
        ''' <summary>
        ''' Cmd_DestAddress is typed String, unlike the Byte address fields in
        ''' ICMD_INFO_MAIN_SUMMARY.
        ''' </summary>
        Property Cmd_DestAddress() As String
        Property Cmd_Operation() As CMD_GET_SET_RTCLOCK.EGetSetRTClockOperation
        Property Cmd_Month() As CModule.EClockMonth
        Property Cmd_Day() As Byte
        ''' <summary>
        ''' Year is an Integer because a four-digit year exceeds the 0 to 255 range of the Byte used
        ''' for day, hour, minute and second.
        ''' </summary>
        Property Cmd_Year() As Integer
        Property Cmd_Hour() As Byte
        Property Cmd_Minute() As Byte
        Property Cmd_Second() As Byte
        ''' <summary>
        ''' The time can be given both as one DateTime and as separate Month-to-Second fields, and
        ''' the reply mirrors both forms. How the two forms are reconciled is decided by the
        ''' implementing class.
        ''' </summary>
        Property Cmd_DateTime() As DateTime
        ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_DateTime() As DateTime
        ReadOnly Property Rsp_Month() As CModule.EClockMonth
        ReadOnly Property Rsp_Day() As Byte
        ReadOnly Property Rsp_Year() As Integer
        ReadOnly Property Rsp_Hour() As Byte
        ReadOnly Property Rsp_Minute() As Byte
        ReadOnly Property Rsp_Second() As Byte
    End Interface

    '===========================================
    ' CMD_RESET
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_RESET
        ''' <summary>
        ''' Only the destination, the reset operation and a broadcast flag are settable. The reply
        ''' is just the two status values.
        ''' </summary>
        Property Cmd_DestAddress() As String
        Property Cmd_Operation() As CMD_RESET.EResetOperation
        Property Cmd_BroadcastMode() As Boolean
        ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
    End Interface

    ' CMD_JUMP_TO_MEM
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Friend Interface ICMD_JUMP_TO_MEM
        ''' <summary>
        ''' This interface is Friend, so unlike the Public interfaces it is not visible outside this
        ''' assembly or to COM clients. The same holds for ICMD_MODULE_SETUP and ICMD_UPDATE_FLASH.
        ''' </summary>
        Property Cmd_DestAddress() As String
        ''' <summary>
        ''' Cmd_MemAddress is a signed 32-bit Integer, so it covers -2147483648 to 2147483647.
        ''' </summary>
        Property Cmd_MemAddress() As Integer
        Property Cmd_Operation() As CMD_JUMP_TO_MEM.EJumpOperation
        Property Cmd_Reference() As CMD_JUMP_TO_MEM.EJumpReference
        ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
    End Interface

    ' CMD_GET_SET_UNITS
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_GET_SET_UNITS
        Property Cmd_Operation() As CMD_GET_SET_UNITS.EGetSetUnitsOperation
        Property Cmd_DestAddress() As String
        ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral
        ''' <summary>
        ''' Per-channel data sits in four separate CMD_GET_SET_UNITS_CHAN objects. These properties
        ''' are read-only, so a caller works through each returned object instead of replacing it.
        ''' The only status at this level is the general one.
        ''' </summary>
        ReadOnly Property Channel1() As CMD_GET_SET_UNITS_CHAN
        ReadOnly Property Channel2() As CMD_GET_SET_UNITS_CHAN
        ReadOnly Property Channel3() As CMD_GET_SET_UNITS_CHAN
        ReadOnly Property Channel4() As CMD_GET_SET_UNITS_CHAN
    End Interface

    ' CMD_GET_SET_UNITS_CHAN
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_GET_SET_UNITS_CHAN
        ''' <summary>
        ''' Each channel carries its own Rsp_StatusIndividual, which the parent ICMD_GET_SET_UNITS
        ''' lacks.
        ''' </summary>
        Property Cmd_EnableChannel() As Boolean
        Property Cmd_Units() As CSensor.EUnits
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_Units() As CSensor.EUnits
        ''' <summary>
        ''' These limit names differ from those in ICMD_INFO_SENSOR_SUMMARY only by letter case. As
        ''' separate interfaces they do not clash, and VB name lookup ignores case anyway.
        ''' </summary>
        ReadOnly Property Rsp_MaxLOD() As Short
        ReadOnly Property Rsp_MaxAROD() As Short
        ReadOnly Property Rsp_MaxRROD() As Short
        ReadOnly Property Rsp_UnitText() As String
        ReadOnly Property Rsp_ConversionCoef() As Single
    End Interface

    '===========================================
    ' CMD_MODULE_SETUP
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Friend Interface ICMD_MODULE_SETUP
        ''' <summary>
        ''' Class, type and action are each echoed by a read-only Rsp_ property of the same enum
        ''' type.
        ''' </summary>
        Property Cmd_Operation() As CMD_MODULE_SETUP.EModuleSetupOperation
        Property Cmd_DestAddress() As String
        Property Cmd_ModuleClass() As CModule.EModuleClass
        Property Cmd_ModuleType() As CModule.EModuleType
        Property Cmd_Action() As CMD_MODULE_SETUP.EModuleSetupAction
        ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_ModuleClass() As CModule.EModuleClass
        ReadOnly Property Rsp_ModuleType() As CModule.EModuleType
        ReadOnly Property Rsp_Action() As CMD_MODULE_SETUP.EModuleSetupAction
    End Interface

    ' CMD_UPDATE_FLASH
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Friend Interface ICMD_UPDATE_FLASH
        ''' <summary>
        ''' This is the smallest control interface: one operation, one destination and the two
        ''' status values.
        ''' </summary>
        Property Cmd_Operation() As CMD_UPDATE_FLASH.EFlashOperation
        Property Cmd_DestAddress() As String
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual
        ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral
    End Interface

#End Region

#Region "Command DIAGNOSTICS"

    '=============================================
    ' CMD_MEAS_SIM_MODE
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ICMD_MEAS_SIM_MODE

        Property Cmd_DestAddress() As String
        Property Cmd_Operation() As CMD_MEAS_SIM_MODE.EMeasSimModeOperation
        Property Cmd_EngUnit() As CSensor.EUnits
        Property Cmd_Mode() As CModule.EMeasSimMode
        ''' <summary>
        ''' Cmd_SimValue and Rsp_SimValue are Singles whose units are carried separately by
        ''' Cmd_EngUnit and Rsp_EngUnit.
        ''' </summary>
        Property Cmd_SimValue() As Single

        ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral
        ReadOnly Property Rsp_Mode() As CModule.EMeasSimMode
        ReadOnly Property Rsp_EngUnit() As CSensor.EUnits
        ReadOnly Property Rsp_SimValue() As Single
        ''' <summary>
        ''' Each of the remaining replies uses its own enum from CMD_MEAS_SIM_MODE, one per
        ''' high-voltage or low-voltage condition, rather than a shared flag type.
        ''' </summary>
        ReadOnly Property Rsp_HighVoltageOnOff() As CMD_MEAS_SIM_MODE.EMeasSimHighVoltageOnOff
        ReadOnly Property Rsp_HighVoltageOverCurrent() As CMD_MEAS_SIM_MODE.EMeasSimHighVoltageOverCurrent
        ReadOnly Property Rsp_HighVoltageOffReason() As CMD_MEAS_SIM_MODE.EMeasSimHighVoltageOffReason
        ReadOnly Property Rsp_LowVoltageToSource() As CMD_MEAS_SIM_MODE.EMeasSimLowVoltageToSource
        ReadOnly Property Rsp_LowVoltageToMeasure() As CMD_MEAS_SIM_MODE.EMeasSimLowVoltageToMeasure
        ReadOnly Property Rsp_LowVoltageInternalPower() As CMD_MEAS_SIM_MODE.EMeasSimLowVoltageInternalPower
        ''' <summary>
        ''' Late-bound COM clients look members up by their exact name, so this spelling is the one
        ''' they must use.
        ''' </summary>
        ReadOnly Property Rsp_LowVoltageExternallPower() As CMD_MEAS_SIM_MODE.EMeasSimLowVoltageExternalPower
        ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual

    End Interface

#End Region

#End Region

#Region "Helper Messages"

    ''' <summary>
    ''' This interface has a single member, so any object that implements it can be reinitialized
    ''' through Init without the caller knowing its concrete command type.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IMessage
        Sub Init()
    End Interface

#End Region

End Namespace

#Region "Ralrolor VFI Objects"

Namespace VFI

    ''' <summary>
    ''' Writable properties hold inputs, coefficients and settings, while the five results are
    ''' read-only, so COM clients can only obtain them from the implementing object.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IFlowCalculator

        ' Methods
        Sub Calculate()
        ''' <summary>
        ''' Equation sits among the methods but is a read/write property typed
        ''' FlowCalculator.EEquation.
        ''' </summary>
        Property Equation() As FlowCalculator.EEquation
        ''' <summary>
        ''' ReadMDT takes no argument, unlike the two file loaders and the saver, which each take a
        ''' Filename string.
        ''' </summary>
        Sub ReadMDT()
        Sub LoadLFEFile(ByVal Filename As String)
        Sub LoadConfigFile(ByVal Filename As String)
        Sub SaveConfigFile(ByVal Filename As String)

        ' Inputs
        Property PressureAbs() As Single
        ''' <summary>
        ''' Each pressure and the temperature has its own units property further down; RelHumidity
        ''' has none.
        ''' </summary>
        Property PressureDif() As Single
        Property Temperature() As Single
        Property RelHumidity() As Single

        ' Outputs
        ReadOnly Property FlowVolume() As Single
        ''' <summary>
        ''' Density and Viscosity have no units properties, unlike the three flow outputs.
        ''' </summary>
        ReadOnly Property FlowVolumeStd() As Single
        ReadOnly Property FlowMass() As Single
        ReadOnly Property Density() As Single
        ReadOnly Property Viscosity() As Single

        ' Coefficients
        Property ClsCoefficient1() As Single
        ''' <summary>
        ''' These are two banks of five Singles, Cls and Unv, each reached through a numbered
        ''' property rather than an index, so a sixth coefficient would need a new member.
        ''' </summary>
        Property ClsCoefficient2() As Single
        Property ClsCoefficient3() As Single
        Property ClsCoefficient4() As Single
        Property ClsCoefficient5() As Single
        Property UnvCoefficient1() As Single
        Property UnvCoefficient2() As Single
        Property UnvCoefficient3() As Single
        Property UnvCoefficient4() As Single
        Property UnvCoefficient5() As Single

        ' Standard Condition
        Property CustStdCondEnable() As Boolean
        ''' <summary>
        ''' CustStdCondTemp and CustStdCondPress sit beside an enable flag and have no units
        ''' properties of their own.
        ''' </summary>
        Property CustStdCondTemp() As Single
        Property CustStdCondPress() As Single

        ' Units
        Property FlowVolume_VolumeUnits() As FlowCalculator.EVolumeUnits
        ''' <summary>
        ''' Flow units are split into a quantity unit and a time unit. For example, FlowVolume pairs
        ''' FlowVolume_VolumeUnits with FlowVolume_TimeUnits, and FlowMass pairs FlowMass_MassUnits
        ''' with FlowMass_TimeUnits.
        ''' </summary>
        Property FlowVolume_TimeUnits() As FlowCalculator.ETimeUnits
        Property FlowVolumeStd_VolumeUnits() As FlowCalculator.EVolumeUnits
        Property FlowVolumeStd_TimeUnits() As FlowCalculator.ETimeUnits
        Property FlowMass_MassUnits() As FlowCalculator.EMassUnits
        Property FlowMass_TimeUnits() As FlowCalculator.ETimeUnits
        Property PressureAbs_Units() As FlowCalculator.EPressureUnits
        Property PressureDif_Units() As FlowCalculator.EPressureUnits
        ''' <summary>
        ''' Temperature_Units uses ETemperatureUnits. Both pressures share the EPressureUnits enum
        ''' but can be set to different members of it.
        ''' </summary>
        Property Temperature_Units() As FlowCalculator.ETemperatureUnits
    End Interface

End Namespace

#End Region
