' Builds and decodes a request that restores default field-recalibration state on one sensor
' channel, and exposes it to COM through ICMD_FIELD_RECAL_RESTORE_DEFAULT. Callers set the
' destination, operation and channel. Pack writes them into the inherited Command message, and
' Parse reads back only the two status values from the inherited Response. Unlike the other recal
' commands, the operation travels in Command3 and Pack assigns no Data bytes.
Imports System.Runtime.InteropServices
Imports Ralrolor.MSP.CUtility

Namespace MSP
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_FIELD_RECAL_RESTORE_DEFAULT
    Inherits CCMD
    Implements ICMD_FIELD_RECAL_RESTORE_DEFAULT

    Public Const ClassId As String = "E86E4CB8-DA02-4291-B431-952295578957"
    Public Const InterfaceId As String = "2692545D-377F-4aff-9802-15F021436606"
    Public Const EventsId As String = "5E7A1DD9-FF7D-492f-A971-E3121034BC3A"

#Region "Parameters"
    'Members
    Private _Cmd_DestAddress As CAddress
    Private _Cmd_Operation As CMD_FIELD_RECAL_RESTORE_DEFAULT.EFieldRecalRestoreDefaultOperation
    Private _Cmd_Channel As CSensor.ECMSChannel

    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Only one operation exists, value 0. Because the enum is backed by Integer, CByte in Pack
    ''' raises an overflow for any stored value above 255.
    ''' </summary>
    Public Enum EFieldRecalRestoreDefaultOperation As Integer
        RESTORE_ALL_POINTS_AND_FIELD_RECAL = &H0
    End Enum
#End Region

#Region "Construction / Destruction - Copy - Initilization"

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_FIELD_RECAL_RESTORE_DEFAULT)
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' The address object must exist before ClearCmd calls its Init.
    ''' </summary>
    Private Sub Init()
        _Cmd_DestAddress = New CAddress
        _TimeoutOverride = 0 'use default timeout of CSensor
        Command.Init()
        Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub

    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_Operation = CMD_FIELD_RECAL_RESTORE_DEFAULT.EFieldRecalRestoreDefaultOperation.RESTORE_ALL_POINTS_AND_FIELD_RECAL
        _Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1
    End Sub

    ''' <summary>
    ''' Parse also runs this first, so statuses from an earlier reply never remain.
    ''' </summary>
    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
    End Sub
#End Region

#Region "Properties"
    'Destination Address in text form ("AA.BB.CC.DD") built from Network (byte) address
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_RESTORE_DEFAULT.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property

    Public Property Cmd_Operation() As CMD_FIELD_RECAL_RESTORE_DEFAULT.EFieldRecalRestoreDefaultOperation Implements ICMD_FIELD_RECAL_RESTORE_DEFAULT.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal Value As CMD_FIELD_RECAL_RESTORE_DEFAULT.EFieldRecalRestoreDefaultOperation)
            _Cmd_Operation = Value
        End Set
    End Property

    Public Property Cmd_Channel() As CSensor.ECMSChannel Implements ICMD_FIELD_RECAL_RESTORE_DEFAULT.Cmd_Channel
        Get
            Return _Cmd_Channel
        End Get
        Set(ByVal Value As CSensor.ECMSChannel)
            _Cmd_Channel = Value
        End Set
    End Property

    'Read only
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_FIELD_RECAL_RESTORE_DEFAULT.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_FIELD_RECAL_RESTORE_DEFAULT.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' The frame layout matches the other recal commands, but Command2 starts at 0 and so carries
    ''' only the channel bit; for example, CHANNEL_3 gives &amp;H40.
    ''' </summary>
    Friend Overrides Sub Pack()
        'Expect this to be called from CEnterprise.State_etc which already cleared the transmit buffer

        'Initialize entire message object
        Command.Init()

        'standard transmit
        Command.Preamble1 = CMessage.EPreamble1.COMMAND
        Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
        Command.Length = 0
        Command.SrceAddress = &HF0
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress
        Command._Command1 = 6

        'Command Block
        Command.Command2 = &H0
        ' The operation byte goes in Command3 rather than in a data payload.
        Command.Command3 = CByte(_Cmd_Operation)
        Select Case _Cmd_Channel
            Case CSensor.ECMSChannel.CHANNEL_1 : Command.Command2 = Command.Command2 Or &H10
            Case CSensor.ECMSChannel.CHANNEL_2 : Command.Command2 = Command.Command2 Or &H20
            Case CSensor.ECMSChannel.CHANNEL_3 : Command.Command2 = Command.Command2 Or &H40
            Case CSensor.ECMSChannel.CHANNEL_4 : Command.Command2 = Command.Command2 Or &H80
        End Select

        'Supress response settings
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0

        'Pack extended addresses
        Command.ExtendedSrce = New Byte(2) {&HF0, &HF0, &HF0}
        ' The header is followed only by the extended addresses; no payload is assigned here.
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
    End Sub

    ''' <summary>
    ''' The general status is read before the length checks, so it is reported even for an empty or
    ''' wrong-sized payload.
    ''' </summary>
    Friend Overrides Sub Parse()
        ClearRsp()

        'Major status
        _Rsp_StatusGeneral = MyBase.Response.Status

        ' Empty payload: only the general status is reported and the individual status stays GOOD.
        If (MyBase.Response.Length = 0) Then
            Exit Sub
        End If

        ' The expected reply is exactly one byte; any other non-zero length throws.
        Dim LenFromCommand As Short = &H0
        LenFromCommand = &H1

        If Not (LenFromCommand = MyBase.Response.Length) Then
            Throw New System.Exception("Unexpected length of data payload, aborting")
        End If

        ' That single byte is the individual status.
        _Rsp_StatusIndividual = CType(MyBase.Response.Data(0), CMessage.EStatusIndividual)
        Exit Sub
    End Sub
#End Region

End Class
End Namespace
