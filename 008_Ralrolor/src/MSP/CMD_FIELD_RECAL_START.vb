' Builds and decodes the request that begins a field recalibration on one sensor channel, and
' exposes it to COM through ICMD_FIELD_RECAL_START. It also defines ERecalOperation, which the
' next and save command classes use too. The Cmd_ properties feed Pack, which fills the inherited
' Command message with a two-byte payload. Parse reads the 22-byte inherited Response into the
' read-only Rsp_ properties, which include point counters and stimulus limits. Init runs from the
' default constructor, so every field starts at a known default.
Imports System.Runtime.InteropServices
Imports Ralrolor.MSP.CUtility

Namespace MSP
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_FIELD_RECAL_START
    Inherits CCMD
    Implements ICMD_FIELD_RECAL_START

    Public Const ClassId As String = "13AC6F2E-1024-4dda-B120-6EB38A418883"
    Public Const InterfaceId As String = "6F4E9D39-4CA5-4191-BB4B-5DCA84F67FBC"
    Public Const EventsId As String = "29E6E291-0B2F-4eec-BE4E-A1DB70B88BD}"

#Region "Parameters"
    'Members
    Private _Cmd_DestAddress As CAddress
    ''' <summary>
    ''' Pack ORs one of four high bits for this channel into Command2; an unlisted value adds none.
    ''' </summary>
    Private _Cmd_Channel As CSensor.ECMSChannel
    ''' <summary>
    ''' The recal number and the operation become payload bytes 0 and 1, in that order.
    ''' </summary>
    Private _Cmd_RecalNumber As Byte
    Private _Cmd_RecalOperation As CMD_FIELD_RECAL_START.ERecalOperation

    ''' <summary>
    ''' Reply fields are set only by Parse and reset by ClearRsp before each parse.
    ''' </summary>
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Private _Rsp_RecalNumber As Byte
    Private _Rsp_RecalOperation As CMD_FIELD_RECAL_START.ERecalOperation
    Private _Rsp_CurrentPoint As Byte
    Private _Rsp_NumberOfPoints As Byte
    ''' <summary>
    ''' The stimulus and its three limits are decoded from reply offsets 6, 10, 14 and 18.
    ''' </summary>
    Private _Rsp_Stimulus As Single
    Private _Rsp_StimulusMinLimit As Single
    Private _Rsp_StimulusMaxLimit As Single
    Private _Rsp_StimulusMaxError As Single
#End Region

#Region "Enumerations"
    'MUST be strongly typed as Byte
    'Recal operation
    Public Enum ERecalOperation As Byte
        ''' <summary>
        ''' VIEW is the default in ClearCmd and ClearRsp of the start, next and save classes; Pack
        ''' sends the numeric value, 0 or 1, as one byte.
        ''' </summary>
        VIEW = 0
        PERFORM = 1
    End Enum
#End Region

#Region "Construction / Destruction - Copy - Initilization"

    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_FIELD_RECAL_START)
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' The address object must be created before ClearCmd calls its Init, or that call hits a null
    ''' reference.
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
    ''' Only Init calls this, so Cmd_ values persist across repeated Pack calls.
    ''' </summary>
    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1
        _Cmd_RecalNumber = 0
        _Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.VIEW
    End Sub

    ''' <summary>
    ''' Parse also runs this first, so each reply starts from GOOD statuses and zeros.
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
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_START.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property

    Public Property Cmd_Channel() As CSensor.ECMSChannel Implements ICMD_FIELD_RECAL_START.Cmd_Channel
        Get
            Return _Cmd_Channel
        End Get
        Set(ByVal Value As CSensor.ECMSChannel)
            _Cmd_Channel = Value
        End Set
    End Property

    Public Property Cmd_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_START.Cmd_RecalNumber
        Get
            Return _Cmd_RecalNumber
        End Get
        Set(ByVal Value As Byte)
            _Cmd_RecalNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Parse casts reply byte 3 back to this type without checking it, so a value other than VIEW
    ''' or PERFORM comes through unchanged.
    ''' </summary>
    Public Property Cmd_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_START.Cmd_RecalOperation
        Get
            Return _Cmd_RecalOperation
        End Get
        Set(ByVal Value As CMD_FIELD_RECAL_START.ERecalOperation)
            _Cmd_RecalOperation = Value
        End Set
    End Property

    'Read only
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_FIELD_RECAL_START.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_FIELD_RECAL_START.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_START.Rsp_RecalNumber
        Get
            Return _Rsp_RecalNumber
        End Get
    End Property
    Public ReadOnly Property Rsp_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_START.Rsp_RecalOperation
        Get
            Return _Rsp_RecalOperation
        End Get
    End Property
    Public ReadOnly Property Rsp_CurrentPoint() As Byte Implements ICMD_FIELD_RECAL_START.Rsp_CurrentPoint
        Get
            Return _Rsp_CurrentPoint
        End Get
    End Property
    Public ReadOnly Property Rsp_NumberOfPoints() As Byte Implements ICMD_FIELD_RECAL_START.Rsp_NumberOfPoints
        Get
            Return _Rsp_NumberOfPoints
        End Get
    End Property
    Public ReadOnly Property Rsp_Stimulus() As Single Implements ICMD_FIELD_RECAL_START.Rsp_Stimulus
        Get
            Return _Rsp_Stimulus
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMinLimit() As Single Implements ICMD_FIELD_RECAL_START.Rsp_StimulusMinLimit
        Get
            Return _Rsp_StimulusMinLimit
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMaxLimit() As Single Implements ICMD_FIELD_RECAL_START.Rsp_StimulusMaxLimit
        Get
            Return _Rsp_StimulusMaxLimit
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMaxError() As Single Implements ICMD_FIELD_RECAL_START.Rsp_StimulusMaxError
        Get
            Return _Rsp_StimulusMaxError
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' The header matches the other recal commands; Command2 starts at 3 and gains one channel bit.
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
        Command.Command2 = 3
        Command.Command3 = 0
        ' Example: CHANNEL_4 gives 3 Or &H80 = &H83; a channel outside the four leaves Command2 at
        ' 3.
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
        Command.Data = New Byte(1) {0, 0}
        ' Two-byte payload of recal number then operation; unlike next and save, no point counters
        ' or stimulus are sent.
        Command.Data(0) = _Cmd_RecalNumber
        Command.Data(1) = CByte(_Cmd_RecalOperation)

        'Pack extended addresses
        Command.ExtendedSrce = New Byte(2) {&HF0, &HF0, &HF0}
        ' The extended source is three &HF0 bytes, matching SrceAddress; the extended destination
        ' comes from the same text address as DestAddress.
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

        ' Empty payload: only the general status changes; the other fields keep their cleared
        ' defaults.
        If (MyBase.Response.Length = 0) Then
            Exit Sub
        End If

        ' Any non-zero length other than 22 throws after clearing, so a caller that catches this
        ' sees defaults.
        If (MyBase.Response.Length <> 22) Then
            Throw New System.Exception("Unexpected length of data payload, aborting")
        End If

        ' Byte 1 is skipped; bytes 2 to 5 hold recal number, operation, current point and number
        ' of points.
        _Rsp_StatusIndividual = CType(MyBase.Response.Data(0), CMessage.EStatusIndividual)
        _Rsp_RecalNumber = MyBase.Response.Data(2)
        _Rsp_RecalOperation = CType(MyBase.Response.Data(3), CMD_FIELD_RECAL_START.ERecalOperation)
        _Rsp_CurrentPoint = MyBase.Response.Data(4)
        _Rsp_NumberOfPoints = MyBase.Response.Data(5)
        ' Each float takes four bytes, so the last one, read at offset 18, ends at index 21, the
        ' final payload byte; BitConverter uses the machine byte order.
        _Rsp_Stimulus = System.BitConverter.ToSingle(MyBase.Response.Data, 6)
        _Rsp_StimulusMinLimit = System.BitConverter.ToSingle(MyBase.Response.Data, 10)
        _Rsp_StimulusMaxLimit = System.BitConverter.ToSingle(MyBase.Response.Data, 14)
        _Rsp_StimulusMaxError = System.BitConverter.ToSingle(MyBase.Response.Data, 18)

        Exit Sub
    End Sub
#End Region

End Class
End Namespace
