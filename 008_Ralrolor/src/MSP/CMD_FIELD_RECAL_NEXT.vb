' Builds and decodes one field-recalibration step request for a single sensor channel, and exposes
' it to COM through ICMD_FIELD_RECAL_NEXT. A caller sets the Cmd_ properties. Pack then fills the
' inherited Command message from them, and after a reply arrives Parse reads the inherited
' Response into the read-only Rsp_ properties. Init runs from the default constructor, so every
' field starts at a known default and Rsp_ values read before any Parse are the cleared ones. The
' reply has the same 22-byte layout as the start and save commands, and the operation values come
' from CMD_FIELD_RECAL_START.
Imports System.Runtime.InteropServices
Imports Ralrolor.MSP.CUtility

Namespace MSP
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_FIELD_RECAL_NEXT
    Inherits CCMD
    Implements ICMD_FIELD_RECAL_NEXT

    Public Const ClassId As String = "DD14E9AF-222D-4e05-AA30-CA82C3444F4D"
    Public Const InterfaceId As String = "ED45D0DE-6B76-4a5a-B4F3-A44226C663F6"
    Public Const EventsId As String = "291A5DFD-D772-4139-9633-5BC4FA13D301"

#Region "Parameters"
    'Members
    Private _Cmd_DestAddress As CAddress
    ''' <summary>
    ''' Pack turns the channel into one of four high bits ORed into Command2; a value other than
    ''' CHANNEL_1 to CHANNEL_4 adds no bit at all.
    ''' </summary>
    Private _Cmd_Channel As CSensor.ECMSChannel
    ''' <summary>
    ''' These byte fields and the operation go into Command.Data indexes 0 to 3 in this declared
    ''' order.
    ''' </summary>
    Private _Cmd_RecalNumber As Byte
    Private _Cmd_RecalOperation As CMD_FIELD_RECAL_START.ERecalOperation
    Private _Cmd_CurrentPoint As Byte
    Private _Cmd_NumberOfPoints As Byte

    ''' <summary>
    ''' Reply fields are written only by Parse and reset by ClearRsp before each parse, so an empty
    ''' reply leaves them at their cleared defaults.
    ''' </summary>
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Private _Rsp_RecalNumber As Byte
    Private _Rsp_RecalOperation As CMD_FIELD_RECAL_START.ERecalOperation
    Private _Rsp_CurrentPoint As Byte
    Private _Rsp_NumberOfPoints As Byte
    ''' <summary>
    ''' The four Single values are decoded from consecutive 4-byte slots of the reply payload,
    ''' starting at index 6.
    ''' </summary>
    Private _Rsp_Stimulus As Single
    Private _Rsp_StimulusMinLimit As Single
    Private _Rsp_StimulusMaxLimit As Single
    Private _Rsp_StimulusMaxError As Single
#End Region

#Region "Construction / Destruction - Copy - Initilization"

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_FIELD_RECAL_NEXT)
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' The address object must be created before ClearCmd calls its Init; swapping these steps
    ''' would raise a null reference error.
    ''' </summary>
    Private Sub Init()
        _Cmd_DestAddress = New CAddress
        _TimeoutOverride = 0 'use default timeout of CSensor
        Command.Init()
        Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub

    ''' <summary>
    ''' Only Init calls this, so values set through the Cmd_ properties persist across repeated Pack
    ''' calls on the same object.
    ''' </summary>
    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1
        _Cmd_RecalNumber = 0
        _Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.VIEW
        _Cmd_CurrentPoint = 0
        _Cmd_NumberOfPoints = 0
    End Sub

    ''' <summary>
    ''' Parse also calls this first, so each parse starts from GOOD statuses and zeros instead of
    ''' keeping values from an earlier reply.
    ''' </summary>
    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_RecalNumber = 0
        _Rsp_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.VIEW
        _Rsp_CurrentPoint = 0
        _Rsp_NumberOfPoints = 0
        _Rsp_Stimulus = 0.0!
        _Rsp_StimulusMinLimit = 0.0!
        _Rsp_StimulusMaxLimit = 0.0!
        _Rsp_StimulusMaxError = 0.0!
    End Sub
#End Region

#Region "Properties"
    'Destination Address in text form ("AA.BB.CC.DD") built from Network (byte) address
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_NEXT.Cmd_DestAddress
        Get
            ' Pack reads both this text form and the byte NetworkAddress from the same CAddress
            ' object.
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            ' Any conversion of the text is done by CAddress; this setter adds no checks of its
            ' own.
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property

    Public Property Cmd_Channel() As CSensor.ECMSChannel Implements ICMD_FIELD_RECAL_NEXT.Cmd_Channel
        Get
            Return _Cmd_Channel
        End Get
        Set(ByVal Value As CSensor.ECMSChannel)
            _Cmd_Channel = Value
        End Set
    End Property

    Public Property Cmd_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_NEXT.Cmd_RecalNumber
        Get
            Return _Cmd_RecalNumber
        End Get
        Set(ByVal Value As Byte)
            _Cmd_RecalNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Pack sends this as a single byte through CByte, which fits because ERecalOperation is
    ''' declared As Byte.
    ''' </summary>
    Public Property Cmd_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_NEXT.Cmd_RecalOperation
        Get
            Return _Cmd_RecalOperation
        End Get
        Set(ByVal Value As CMD_FIELD_RECAL_START.ERecalOperation)
            _Cmd_RecalOperation = Value
        End Set
    End Property

    Public Property Cmd_CurrentPoint() As Byte Implements ICMD_FIELD_RECAL_NEXT.Cmd_CurrentPoint
        Get
            Return _Cmd_CurrentPoint
        End Get
        Set(ByVal Value As Byte)
            _Cmd_CurrentPoint = Value
        End Set
    End Property

    Public Property Cmd_NumberOfPoints() As Byte Implements ICMD_FIELD_RECAL_NEXT.Cmd_NumberOfPoints
        Get
            Return _Cmd_NumberOfPoints
        End Get
        Set(ByVal Value As Byte)
            _Cmd_NumberOfPoints = Value
        End Set
    End Property

    'Read only
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_FIELD_RECAL_NEXT.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_FIELD_RECAL_NEXT.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_NEXT.Rsp_RecalNumber
        Get
            Return _Rsp_RecalNumber
        End Get
    End Property
    Public ReadOnly Property Rsp_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_NEXT.Rsp_RecalOperation
        Get
            Return _Rsp_RecalOperation
        End Get
    End Property
    Public ReadOnly Property Rsp_CurrentPoint() As Byte Implements ICMD_FIELD_RECAL_NEXT.Rsp_CurrentPoint
        Get
            Return _Rsp_CurrentPoint
        End Get
    End Property
    Public ReadOnly Property Rsp_NumberOfPoints() As Byte Implements ICMD_FIELD_RECAL_NEXT.Rsp_NumberOfPoints
        Get
            Return _Rsp_NumberOfPoints
        End Get
    End Property
    Public ReadOnly Property Rsp_Stimulus() As Single Implements ICMD_FIELD_RECAL_NEXT.Rsp_Stimulus
        Get
            Return _Rsp_Stimulus
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMinLimit() As Single Implements ICMD_FIELD_RECAL_NEXT.Rsp_StimulusMinLimit
        Get
            Return _Rsp_StimulusMinLimit
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMaxLimit() As Single Implements ICMD_FIELD_RECAL_NEXT.Rsp_StimulusMaxLimit
        Get
            Return _Rsp_StimulusMaxLimit
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMaxError() As Single Implements ICMD_FIELD_RECAL_NEXT.Rsp_StimulusMaxError
        Get
            Return _Rsp_StimulusMaxError
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Command.Init runs first, so nothing from an earlier Pack on the same message survives into
    ''' this frame.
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
        ' Command1 is 6 in every recal command class shown; the low value of Command2 tells them
        ' apart: 3 start, 4 save, 5 next, 0 restore.
        Command._Command1 = 6

        'Command Block
        Command.Command2 = 5
        Command.Command3 = 0
        ' Example: CHANNEL_2 gives 5 Or &H20 = &H25; only one channel bit is ever set because the
        ' field holds a single channel.
        Select Case _Cmd_Channel
            Case CSensor.ECMSChannel.CHANNEL_1 : Command.Command2 = Command.Command2 Or &H10
            Case CSensor.ECMSChannel.CHANNEL_2 : Command.Command2 = Command.Command2 Or &H20
            Case CSensor.ECMSChannel.CHANNEL_3 : Command.Command2 = Command.Command2 Or &H40
            Case CSensor.ECMSChannel.CHANNEL_4 : Command.Command2 = Command.Command2 Or &H80
        End Select

        'Supress response settings
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0

        'Data
        Command.Data = New Byte(3) {0, 0, 0, 0}
        ' The four-byte payload carries recal number, operation, current point and number of
        ' points, in that order.
        Command.Data(0) = _Cmd_RecalNumber
        Command.Data(1) = CByte(_Cmd_RecalOperation)
        Command.Data(2) = _Cmd_CurrentPoint
        Command.Data(3) = _Cmd_NumberOfPoints

        'Pack extended addresses
        Command.ExtendedSrce = New Byte(2) {&HF0, &HF0, &HF0}
        ' The extended source is three &HF0 bytes, matching the short SrceAddress; the extended
        ' destination comes from the same text address as DestAddress.
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
    End Sub

    ''' <summary>
    ''' The general status is stored before any length check, so it survives an empty or rejected
    ''' payload.
    ''' </summary>
    Friend Overrides Sub Parse()
        ClearRsp()

        'Major status
        _Rsp_StatusGeneral = MyBase.Response.Status

        ' An empty payload is not an error: only Rsp_StatusGeneral changes and every other reply
        ' field keeps its cleared default.
        If (MyBase.Response.Length = 0) Then
            Exit Sub
        End If

        ' Any non-zero length other than 22 throws after the fields were already cleared, so a
        ' caller that catches this sees defaults.
        If (MyBase.Response.Length <> 22) Then
            Throw New System.Exception("Unexpected length of data payload, aborting")
        End If

        ' Byte 1 is skipped; bytes 2 to 5 hold the same four quantities the request sends, in the
        ' same order.
        _Rsp_StatusIndividual = CType(MyBase.Response.Data(0), CMessage.EStatusIndividual)
        _Rsp_RecalNumber = MyBase.Response.Data(2)
        _Rsp_RecalOperation = CType(MyBase.Response.Data(3), CMD_FIELD_RECAL_START.ERecalOperation)
        _Rsp_CurrentPoint = MyBase.Response.Data(4)
        _Rsp_NumberOfPoints = MyBase.Response.Data(5)
        ' Offsets 6, 10, 14 and 18 take four bytes each, so the last float ends at index 21, the
        ' final byte of the 22-byte payload; BitConverter uses the machine byte order.
        _Rsp_Stimulus = System.BitConverter.ToSingle(MyBase.Response.Data, 6)
        _Rsp_StimulusMinLimit = System.BitConverter.ToSingle(MyBase.Response.Data, 10)
        _Rsp_StimulusMaxLimit = System.BitConverter.ToSingle(MyBase.Response.Data, 14)
        _Rsp_StimulusMaxError = System.BitConverter.ToSingle(MyBase.Response.Data, 18)

        Exit Sub
    End Sub
#End Region

End Class
End Namespace
