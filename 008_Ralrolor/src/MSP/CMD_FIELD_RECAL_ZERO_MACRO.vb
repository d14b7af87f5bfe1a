' Sends the device at one address a request to run its field recalibration zero macro, then
' decodes the reply into six separate status values. The only caller input is the destination
' address; every other request byte is fixed. Pack fills the inherited Command message and Parse
' reads the inherited Response. Both are Friend Overrides, so they are called from inside the
' assembly rather than by COM clients. The Rsp_ properties reflect a reply only after Parse has
' run; until then they hold the GOOD defaults set by ClearRsp.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Namespace MSP
  ''' <summary>
  ''' ClassInterfaceType.None exposes only ICMD_FIELD_RECAL_ZERO_MACRO to COM clients, so a new
  ''' public member is reachable from COM only if it is also added to that interface.
  ''' </summary>
  <ComVisible(True), _
   ClassInterface(ClassInterfaceType.None)> _
  Public Class CMD_FIELD_RECAL_ZERO_MACRO
    Inherits CCMD
    Implements ICMD_FIELD_RECAL_ZERO_MACRO

#Region "Type GUIDs"
    Public Const ClassId As String = "C817AB9D-8AF9-43a6-94AB-D5D6A236CDE2"

    Public Const InterfaceId As String = "402BD8BC-3FCF-4503-B240-47EA6D4D6E41"

    Public Const EventsId As String = "A67C8E5B-A0D4-4dba-81DB-3C48F8831056"
#End Region

#Region "Cmd Variables"
    'Destination Address
    Private _Cmd_DestAddress As CAddress
#End Region

#Region "Rsp Variables"
    'General Status
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

    'Individual Status
    Private _Rsp_StatusIndividual_EVI_VOLT_MEAS As CMessage.EStatusIndividual
    ''' <summary>
    ''' Together with the field above, these six fields hold reply bytes Data(0) to Data(5) in
    ''' declaration order.
    ''' </summary>
    Private _Rsp_StatusIndividual_EVI_CURRENT_MEAS As CMessage.EStatusIndividual
    Private _Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS As CMessage.EStatusIndividual
    Private _Rsp_StatusIndividual_EVI_VOLT_SOURCE As CMessage.EStatusIndividual
    Private _Rsp_StatusIndividual_EVI_CURRENT_SOURCE As CMessage.EStatusIndividual
    Private _Rsp_StatusIndividual_EVI_CURRENT_SINK As CMessage.EStatusIndividual
#End Region

    ''' <summary>
    ''' Builds the address object and resets both messages, so the Rsp_ properties read GOOD before
    ''' any exchange.
    ''' </summary>
    Public Sub New()
      Init()
    End Sub

    Public Sub New(ByVal CopyFrom As CMD_FIELD_RECAL_ZERO_MACRO)
      '' Copy Construction
      Throw New Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' The CAddress must exist before ClearCmd runs, because ClearCmd calls its Init.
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
    ''' The destination address is the only command input that gets cleared; Pack supplies every
    ''' other request byte itself.
    ''' </summary>
    Private Sub ClearCmd()
      _Cmd_DestAddress.Init()
    End Sub

    ''' <summary>
    ''' Resets every status to GOOD, so a reply with no payload, or one rejected for its length,
    ''' keeps no values from an earlier exchange.
    ''' </summary>
    Private Sub ClearRsp()
      _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
      _Rsp_StatusIndividual_EVI_VOLT_MEAS = CMessage.EStatusIndividual.GOOD
      _Rsp_StatusIndividual_EVI_CURRENT_MEAS = CMessage.EStatusIndividual.GOOD
      _Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS = CMessage.EStatusIndividual.GOOD
      _Rsp_StatusIndividual_EVI_VOLT_SOURCE = CMessage.EStatusIndividual.GOOD
      _Rsp_StatusIndividual_EVI_CURRENT_SOURCE = CMessage.EStatusIndividual.GOOD
      _Rsp_StatusIndividual_EVI_CURRENT_SINK = CMessage.EStatusIndividual.GOOD
    End Sub

#Region "Cmd Properties"
    ''' <summary>
    ''' Marshalled to COM as an ANSI BSTR. Pack derives both the one-byte DestAddress and the
    ''' extended destination from this same CAddress.
    ''' </summary>
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_ZERO_MACRO.Cmd_DestAddress
      Get
        Return _Cmd_DestAddress.FullAddress
      End Get
      Set(ByVal value As String)
        _Cmd_DestAddress.FullAddress = value
      End Set
    End Property
#End Region

#Region "Rsp Properties"
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements _
        ICMD_FIELD_RECAL_ZERO_MACRO.Rsp_StatusGeneral
      Get
        Return _Rsp_StatusGeneral
      End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual_EVI_VOLT_MEAS() As CMessage.EStatusIndividual Implements _
            ICMD_FIELD_RECAL_ZERO_MACRO.Rsp_StatusIndividual_EVI_VOLT_MEAS
      Get
        Return _Rsp_StatusIndividual_EVI_VOLT_MEAS
      End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_MEAS() As CMessage.EStatusIndividual Implements _
            ICMD_FIELD_RECAL_ZERO_MACRO.Rsp_StatusIndividual_EVI_CURRENT_MEAS
      Get
        Return _Rsp_StatusIndividual_EVI_CURRENT_MEAS
      End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS() As CMessage.EStatusIndividual Implements _
            ICMD_FIELD_RECAL_ZERO_MACRO.Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS
      Get
        Return _Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS
      End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual_EVI_VOLT_SOURCE() As CMessage.EStatusIndividual Implements _
            ICMD_FIELD_RECAL_ZERO_MACRO.Rsp_StatusIndividual_EVI_VOLT_SOURCE
      Get
        Return _Rsp_StatusIndividual_EVI_VOLT_SOURCE
      End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_SOURCE() As CMessage.EStatusIndividual Implements _
            ICMD_FIELD_RECAL_ZERO_MACRO.Rsp_StatusIndividual_EVI_CURRENT_SOURCE
      Get
        Return _Rsp_StatusIndividual_EVI_CURRENT_SOURCE
      End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual_EVI_CURRENT_SINK() As CMessage.EStatusIndividual Implements _
        ICMD_FIELD_RECAL_ZERO_MACRO.Rsp_StatusIndividual_EVI_CURRENT_SINK
      Get
        Return _Rsp_StatusIndividual_EVI_CURRENT_SINK
      End Get
    End Property
#End Region

#Region "Pack"
    ''' <summary>
    ''' Command.Init runs first so no field from an earlier use of Command carries into this
    ''' request.
    ''' </summary>
    Friend Overrides Sub Pack()
      'Message Init
      Command.Init()

      'Preamble Bytes
      'Set Preamble Bytes
      Command.Preamble1 = CMessage.EPreamble1.COMMAND
      ' With extended addressing, Length stays 0. The device is then named by the extended
      ' destination set at the end of Pack.
      Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING

      'Set Length
      Command.Length = 0 'Extended Addressing

      'Set Src and Dest Address
      Command.SrceAddress = &HF0
      ' NetworkAddress and FullAddress come from the same CAddress, so the short and extended
      ' destinations cannot disagree.
      Command.DestAddress = _Cmd_DestAddress.NetworkAddress

      'Set Command Bytes
      Command._Command1 = &H6
      ' Command2 stays 0 because no channel bits are ORed in here. Command3 is a fixed constant,
      ' and the data payload is empty.
      Command.Command2 = &H0
      Command.Command3 = &H60

      'Set Suppress Response Bit
      Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE

      'Set Counter
      Command.Counter = 0 'Unused by System

      'Set Data
      Command.Data = New Byte() {}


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
    ''' ClearRsp runs before anything is read. Response.Status is copied even when there is no
    ''' payload. Any length other than 0 or 6 throws, but only after the general status has been
    ''' stored.
    ''' </summary>
    Friend Overrides Sub Parse()
      'Init Response
      ClearRsp()

      'Set General Status
      _Rsp_StatusGeneral = Response.Status

      'Check Length
      If (Response.Length <= 0) Then
        'Return on no data payload
      ElseIf (Response.Length <> 6) Then
        'Abort if an invalid length is provided
        Throw New Exception("Unexpected length of data payload, aborting")
      Else
        'Set Individual Status
        _Rsp_StatusIndividual_EVI_VOLT_MEAS = CType(Response.Data(0), CMessage.EStatusIndividual)
        ' Each byte position maps to exactly one status field. For example, a nonzero Data(1)
        ' changes only the current measurement status; the other five take their own bytes.
        _Rsp_StatusIndividual_EVI_CURRENT_MEAS = CType(Response.Data(1), CMessage.EStatusIndividual)
        _Rsp_StatusIndividual_EVI_CURRENT_SIM_MEAS = CType(Response.Data(2), CMessage.EStatusIndividual)
        _Rsp_StatusIndividual_EVI_VOLT_SOURCE = CType(Response.Data(3), CMessage.EStatusIndividual)
        _Rsp_StatusIndividual_EVI_CURRENT_SOURCE = CType(Response.Data(4), CMessage.EStatusIndividual)
        _Rsp_StatusIndividual_EVI_CURRENT_SINK = CType(Response.Data(5), CMessage.EStatusIndividual)
      End If
    End Sub
#End Region

  End Class
End Namespace
