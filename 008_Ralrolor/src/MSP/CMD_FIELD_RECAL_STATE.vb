Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Namespace MSP
  ''' <summary>
  ''' Gets or sets whether field recalibration is allowed on one sensor channel. With
  ''' ClassInterfaceType.None, COM clients reach it only through ICMD_FIELD_RECAL_STATE.
  ''' </summary>
  <ComVisible(True), _
   ClassInterface(ClassInterfaceType.None)> _
  Public Class CMD_FIELD_RECAL_STATE
    Inherits CCMD
    Implements ICMD_FIELD_RECAL_STATE


#Region "Type GUIDs"
    Public Const ClassId As String = "6B07A64D-5264-4e0f-A9F6-24DA30ABCD0F"

    Public Const InterfaceId As String = "1CFE9C7B-99F0-4753-9C8A-9A6A9874AF0C"

    Public Const EventsId As String = "0FCBBD29-CC63-440b-8E2A-78E0BDD65AFF"
#End Region

#Region "Cmd Variables"
    'Destination Address
    Private _Cmd_DestAddress As CAddress

    'Channel
    Private _Cmd_Channel As CSensor.ECMSChannel

    'Field Recal Zero Macro Allowed State Operation
    Private _Cmd_StateOperation As EFieldRecalStateOperation

    'Field Recal Zero Macro Allowed State
    Private _Cmd_RecalState As ERecalState
#End Region

#Region "Rsp Variables"
    'General Status
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

    'Individual Status
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual

    'Field Recal Zero Macro Allowed State Operation
    Private _Rsp_StateOperation As EFieldRecalStateOperation

    'Field Recal Zero Macro Allowed State
    Private _Rsp_RecalState As ERecalState
#End Region

    Public Sub New()
      Init()
    End Sub

    ''' <summary>
    ''' The CAddress must be created before ClearCmd, which calls Init on it.
    ''' </summary>
    Private Sub Init()
      'Destination Address
      _Cmd_DestAddress = New CAddress

      'Timeout
      _TimeoutOverride = 0

      'Message Objects Init
      Command.Init()
      Response.Init()

      'Member Variables Init
      ClearCmd()
      ClearRsp()
    End Sub

    ''' <summary>
    ''' ClearCmd runs only from Init, so channel, operation and state persist across repeated sends
    ''' of the same object. The defaults are a GET on channel 1.
    ''' </summary>
    Private Sub ClearCmd()
      _Cmd_DestAddress.Init()
      _Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1
      _Cmd_StateOperation = EFieldRecalStateOperation.GET_RECAL_STATE
      _Cmd_RecalState = ERecalState.DISABLED
    End Sub

    Private Sub ClearRsp()
      _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
      _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
      _Rsp_StateOperation = EFieldRecalStateOperation.GET_RECAL_STATE
      _Rsp_RecalState = ERecalState.DISABLED
    End Sub

#Region "Cmd Properties"
    ''' <summary>
    ''' Pack reads both NetworkAddress and FullAddress from the CAddress set here.
    ''' </summary>
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_STATE.Cmd_DestAddress
      Get
        Return _Cmd_DestAddress.FullAddress
      End Get
      Set(ByVal value As String)
        _Cmd_DestAddress.FullAddress = value
      End Set
    End Property

    Public Property Cmd_Channel() As CSensor.ECMSChannel Implements ICMD_FIELD_RECAL_STATE.Cmd_Channel
      Get
        Return _Cmd_Channel
      End Get
      Set(ByVal value As CSensor.ECMSChannel)
        _Cmd_Channel = value
      End Set
    End Property

    Public Property Cmd_StateOperation() As EFieldRecalStateOperation Implements _
      ICMD_FIELD_RECAL_STATE.Cmd_StateOperation
      Get
        Return _Cmd_StateOperation
      End Get
      Set(ByVal value As EFieldRecalStateOperation)
        _Cmd_StateOperation = value
      End Set
    End Property

    Public Property Cmd_RecalState() As ERecalState Implements ICMD_FIELD_RECAL_STATE.Cmd_RecalState
      Get
        Return _Cmd_RecalState
      End Get
      Set(ByVal value As ERecalState)
        _Cmd_RecalState = value
      End Set
    End Property
#End Region

#Region "Rsp Properties"
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements _
        ICMD_FIELD_RECAL_STATE.Rsp_StatusGeneral
      Get
        Return _Rsp_StatusGeneral
      End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements _
      ICMD_FIELD_RECAL_STATE.Rsp_StatusIndividual
      Get
        Return _Rsp_StatusIndividual
      End Get
    End Property

    Public ReadOnly Property Rsp_StateOperation() As EFieldRecalStateOperation Implements _
      ICMD_FIELD_RECAL_STATE.Rsp_StateOperation
      Get
        Return _Rsp_StateOperation
      End Get
    End Property

    Public ReadOnly Property Rsp_RecalState() As ERecalState Implements ICMD_FIELD_RECAL_STATE.Rsp_RecalState
      Get
        Return _Rsp_RecalState
      End Get
    End Property
#End Region

#Region "Pack"
    ''' <summary>
    ''' Builds a fixed four-byte payload. The sub command and sub channel bytes stay zero because
    ''' the channel travels in Command2 instead. Byte 2 carries the operation and byte 3 the state.
    ''' The state byte is sent even for GET_RECAL_STATE.
    ''' </summary>
    Friend Overrides Sub Pack()
      'Message Init
      Command.Init()

      'Preamble Bytes
      'Set Preamble Bytes
      Command.Preamble1 = CMessage.EPreamble1.COMMAND
      Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING

      'Set Length
      Command.Length = 0 'Extended Addressing

      'Set Src and Dest Address
      Command.SrceAddress = &HF0
      Command.DestAddress = _Cmd_DestAddress.NetworkAddress

      'Set Command Bytes
      Command._Command1 = &H6
      ' Command2 starts at &H7 and gets exactly one channel bit ORed in, since Cmd_Channel holds a
      ' single value. A channel outside CHANNEL_1 to CHANNEL_4 matches no Case and leaves Command2
      ' at &H7.
      Command.Command2 = &H7
      Command.Command3 = &H0

      'Set Channel 1 - 4
      '  Note: Channel flags can be combined, so 
      '  Addition is more appropriate than substitution
      Select Case _Cmd_Channel
        Case CSensor.ECMSChannel.CHANNEL_1
          Command.Command2 = Command.Command2 Or CMessage.BIT4
        Case CSensor.ECMSChannel.CHANNEL_2
          Command.Command2 = Command.Command2 Or CMessage.BIT5
        Case CSensor.ECMSChannel.CHANNEL_3
          Command.Command2 = Command.Command2 Or CMessage.BIT6
        Case CSensor.ECMSChannel.CHANNEL_4
          Command.Command2 = Command.Command2 Or CMessage.BIT7
      End Select

      'Set Suppress Response Bit
      Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE

      'Set Counter
      Command.Counter = 0 'Unused by System

      'Set Data
      Command.Data = New Byte() {&H0, &H0, &H0, &H0}
      'Set Sub Command Byte
      Command.Data(0) = &H0
      'Set Sub Command Channel
      Command.Data(1) = &H0
      'Set Sub command recal state Operation
      Command.Data(2) = CByte(_Cmd_StateOperation)
      'Set Sub Command recal state
      Command.Data(3) = CByte(_Cmd_RecalState)

      'Set Extended Src Address
      Command.ExtendedSrce = New Byte() {&HF0, _
                                         &HF0, _
                                         &HF0}

      'Set Extended Address of Destination Device
      Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
    End Sub

#End Region

#Region "Parse"
    ''' <summary>
    ''' Response fields are reset first so that nothing from a previous exchange remains. With no
    ''' payload, individual status stays GOOD, and operation and state stay GET_RECAL_STATE and
    ''' DISABLED, whatever was asked. A six-byte payload gives individual status in byte 0,
    ''' operation in byte 4 and state in byte 5; bytes 1 to 3 are not read. Any other length throws
    ''' after general status is already stored.
    ''' </summary>
    Friend Overrides Sub Parse()
      'Init Response
      ClearRsp()

      'Set General Status
      _Rsp_StatusGeneral = Response.Status

      'Check Length
      If (Response.Length = 0) Then
        'Return on no data payload
      ElseIf (Response.Length <> 6) Then
        'Abort if an invalid length is provided
        Throw New Exception("Unexpected length of data payload, aborting")
      Else
        'Set Individual Status
        _Rsp_StatusIndividual = CType(Response.Data(0), CMessage.EStatusIndividual)

        '  Field Recal Zero Macro State Operation
        _Rsp_StateOperation = CType(Response.Data(4), EFieldRecalStateOperation)
        '  Field Recal Zero Macro State
        _Rsp_RecalState = CType(Response.Data(5), ERecalState)
      End If
    End Sub
#End Region

    ''' <summary>
    ''' These byte values go straight into Data(2) on send and are read back from Data(4).
    ''' Renumbering them changes the bytes on the wire.
    ''' </summary>
    Public Enum EFieldRecalStateOperation As Byte
      GET_RECAL_STATE = &H0
      SET_RECAL_STATE = &H1
    End Enum

    ''' <summary>
    ''' These values go into Data(3) on send and are read back from Data(5).
    ''' </summary>
    Public Enum ERecalState As Byte
      DISABLED = &H0
      ENABLED = &H1
    End Enum

  End Class
End Namespace
