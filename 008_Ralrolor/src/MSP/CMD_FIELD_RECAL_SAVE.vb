' Builds and decodes a field-recalibration save request for one sensor channel, and exposes it to
' COM through ICMD_FIELD_RECAL_SAVE. The request carries the recal number, operation, point
' counters and a stimulus value. The Cmd_ properties feed Pack, which fills the inherited Command
' message with an eight-byte payload. Parse then reads the inherited Response into the read-only
' Rsp_ properties, using the same 22-byte reply layout as the start and next commands. Init runs
' from the default constructor, so every field starts at a known default, and the operation values
' come from CMD_FIELD_RECAL_START.
Imports System.Runtime.InteropServices
Imports Ralrolor.MSP.CUtility

Namespace MSP
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_FIELD_RECAL_SAVE
    Inherits CCMD
    Implements ICMD_FIELD_RECAL_SAVE

    Public Const ClassId As String = "855C2189-4ACA-40d3-BABE-C208F44C798B"
    Public Const InterfaceId As String = "933C6745-3DAA-49e1-8AFF-58B9F266FE7A"
    Public Const EventsId As String = "2BC79FCA-F894-41f6-8CFC-49D010253040"

#Region "Parameters"
    'Members
    Private _Cmd_DestAddress As CAddress
    ''' <summary>
    ''' Pack ORs one of four high bits for this channel into Command2; an unlisted value adds none.
    ''' </summary>
    Private _Cmd_Channel As CSensor.ECMSChannel
    ''' <summary>
    ''' This field and the next three fill payload bytes 0 to 3 in declared order.
    ''' </summary>
    Private _Cmd_RecalNumber As Byte
    Private _Cmd_RecalOperation As CMD_FIELD_RECAL_START.ERecalOperation
    Private _Cmd_CurrentPoint As Byte
    Private _Cmd_NumberOfPoints As Byte
    ''' <summary>
    ''' The stimulus fills payload bytes 4 to 7 as a four-byte Single.
    ''' </summary>
    Private _Cmd_Stimulus As Single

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
    ''' The stimulus and its three limit values are decoded from reply offsets 6, 10, 14 and 18.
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
    Public Sub New(ByVal CopyFrom As CMD_FIELD_RECAL_SAVE)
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
    ''' Only Init calls this, so Cmd_ values persist across repeated Pack calls on the same object.
    ''' </summary>
    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1
        _Cmd_RecalNumber = 0
        _Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.VIEW
        _Cmd_CurrentPoint = 0
        _Cmd_NumberOfPoints = 0
        _Cmd_Stimulus = 0.0!
    End Sub

    ''' <summary>
    ''' This is also the first step of Parse, so a reply never inherits values from an earlier one.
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
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_SAVE.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property

    Public Property Cmd_Channel() As CSensor.ECMSChannel Implements ICMD_FIELD_RECAL_SAVE.Cmd_Channel
        Get
            Return _Cmd_Channel
        End Get
        Set(ByVal Value As CSensor.ECMSChannel)
            _Cmd_Channel = Value
        End Set
    End Property

    Public Property Cmd_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_SAVE.Cmd_RecalNumber
        Get
            Return _Cmd_RecalNumber
        End Get
        Set(ByVal Value As Byte)
            _Cmd_RecalNumber = Value
        End Set
    End Property

    Public Property Cmd_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_SAVE.Cmd_RecalOperation
        Get
            Return _Cmd_RecalOperation
        End Get
        Set(ByVal Value As CMD_FIELD_RECAL_START.ERecalOperation)
            _Cmd_RecalOperation = Value
        End Set
    End Property

    Public Property Cmd_CurrentPoint() As Byte Implements ICMD_FIELD_RECAL_SAVE.Cmd_CurrentPoint
        Get
            Return _Cmd_CurrentPoint
        End Get
        Set(ByVal Value As Byte)
            _Cmd_CurrentPoint = Value
        End Set
    End Property

    Public Property Cmd_NumberOfPoints() As Byte Implements ICMD_FIELD_RECAL_SAVE.Cmd_NumberOfPoints
        Get
            Return _Cmd_NumberOfPoints
        End Get
        Set(ByVal Value As Byte)
            _Cmd_NumberOfPoints = Value
        End Set
    End Property

    ''' <summary>
    ''' Any Single is accepted, including NaN or infinities; Pack copies its four bytes unchanged.
    ''' </summary>
    Public Property Cmd_Stimulus() As Single Implements ICMD_FIELD_RECAL_SAVE.Cmd_Stimulus
        Get
            Return _Cmd_Stimulus
        End Get
        Set(ByVal Value As Single)
            _Cmd_Stimulus = Value
        End Set
    End Property

    'Read only
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_FIELD_RECAL_SAVE.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_FIELD_RECAL_SAVE.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_SAVE.Rsp_RecalNumber
        Get
            Return _Rsp_RecalNumber
        End Get
    End Property
    Public ReadOnly Property Rsp_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_SAVE.Rsp_RecalOperation
        Get
            Return _Rsp_RecalOperation
        End Get
    End Property
    Public ReadOnly Property Rsp_CurrentPoint() As Byte Implements ICMD_FIELD_RECAL_SAVE.Rsp_CurrentPoint
        Get
            Return _Rsp_CurrentPoint
        End Get
    End Property
    Public ReadOnly Property Rsp_NumberOfPoints() As Byte Implements ICMD_FIELD_RECAL_SAVE.Rsp_NumberOfPoints
        Get
            Return _Rsp_NumberOfPoints
        End Get
    End Property
    Public ReadOnly Property Rsp_Stimulus() As Single Implements ICMD_FIELD_RECAL_SAVE.Rsp_Stimulus
        Get
            Return _Rsp_Stimulus
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMinLimit() As Single Implements ICMD_FIELD_RECAL_SAVE.Rsp_StimulusMinLimit
        Get
            Return _Rsp_StimulusMinLimit
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMaxLimit() As Single Implements ICMD_FIELD_RECAL_SAVE.Rsp_StimulusMaxLimit
        Get
            Return _Rsp_StimulusMaxLimit
        End Get
    End Property
    Public ReadOnly Property Rsp_StimulusMaxError() As Single Implements ICMD_FIELD_RECAL_SAVE.Rsp_StimulusMaxError
        Get
            Return _Rsp_StimulusMaxError
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' The header matches the other recal commands; Command2 starts at 4 and gains one channel bit.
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
        Command.Command2 = 4
        Command.Command3 = 0
        ' Example: CHANNEL_3 gives 4 Or &H40 = &H44; a channel outside the four leaves Command2 at
        ' 4.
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
        Dim ArrayBytes() As Byte
        Dim Index As Integer
        ' Eight bytes: indexes 0 to 3 hold the byte fields and 4 to 7 hold the stimulus.
        Command.Data = New Byte(7) {0, 0, 0, 0, 0, 0, 0, 0}
        Command.Data(0) = _Cmd_RecalNumber
        Command.Data(1) = CByte(_Cmd_RecalOperation)
        Command.Data(2) = _Cmd_CurrentPoint
        Command.Data(3) = _Cmd_NumberOfPoints

        'Cmd_Stimulus
        ReDim ArrayBytes(4)
        ' GetBytes of a Single returns exactly four bytes, so the loop below over indexes 0 to 3
        ' stays in range.
        ArrayBytes = System.BitConverter.GetBytes(_Cmd_Stimulus)
        'With VB, the instruction above gives Little Endian Format of the float param.
        For Index = 0 To 3
            ' Example: a stimulus of 1.0 yields bytes 00 00 80 3F, which land in Data(4) to
            ' Data(7).
            Command.Data(4 + Index) = ArrayBytes(Index)
        Next Index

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
        ' Each float takes four bytes, so offset 18 plus 4 ends exactly at the 22-byte payload
        ' size; BitConverter uses the machine byte order.
        _Rsp_Stimulus = System.BitConverter.ToSingle(MyBase.Response.Data, 6)
        _Rsp_StimulusMinLimit = System.BitConverter.ToSingle(MyBase.Response.Data, 10)
        _Rsp_StimulusMaxLimit = System.BitConverter.ToSingle(MyBase.Response.Data, 14)
        _Rsp_StimulusMaxError = System.BitConverter.ToSingle(MyBase.Response.Data, 18)

        Exit Sub
    End Sub
#End Region

End Class
End Namespace
