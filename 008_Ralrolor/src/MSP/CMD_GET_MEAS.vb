' Builds a measurement request for up to four channels of an addressed device and decodes the
' reply into per-channel results. Pack puts the chosen operation in the low nibble of Command2 and
' one enable bit per channel in the high nibble. Parse reads those same bits back from the reply's
' Command2 to learn which channels follow and how many bytes each takes. It then checks the total
' against Response.Length and hands each enabled channel in turn to ParseChan, which advances a
' shared offset. The CMD_GET_MEAS_CHAN objects carry both the caller's enable flag and the decoded
' values, and are created once and handed out by reference.
Imports System.Runtime.InteropServices

Namespace MSP
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_GET_MEAS
    Inherits CCMD
    Implements ICMD_GET_MEAS


#Region " CLASS CONVENTIONS "

    Public Const ClassId As String = "1B0610EA-AA59-46a5-9F94-C45EB3A73840"
    Public Const InterfaceId As String = "D81722C3-0584-4c1e-B69D-92BA993C93A1"
    Public Const EventsId As String = "FA313FF6-9A19-46a1-AE9A-521C74A19A17"

#End Region

#Region " CLASS VARIABLE DECLARATIONS "
    Private _Cmd_Operation As EGetMeasOperation
    Private _Cmd_DestAddress As CAddress
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    ''' <summary>
    ''' Channel n maps to Command2 bit value 16, 32, 64 or 128 for n = 1 to 4, in both Pack and
    ''' Parse.
    ''' </summary>
    Private _Channel1 As CMD_GET_MEAS_CHAN
    Private _Channel2 As CMD_GET_MEAS_CHAN
    Private _Channel3 As CMD_GET_MEAS_CHAN
    Private _Channel4 As CMD_GET_MEAS_CHAN
#End Region

#Region " CLASS CONSTRUCTION / DESTRUCTION / RESET "

    Public Sub New()
        MyBase.New()
        Init()
    End Sub ' New

    Public Sub New(ByVal CopyFrom As CMD_GET_MEAS)
        MyBase.New()

        'USED TO CREATE A COPY OF AN EXISTING CLASS INSTANCE; I.E., CLONE A COPY, NOT JUST ANOTHER REFERENCE TO THE ORIGINAL OBJECT
        Throw New Exception("Copy construction not fully implemented.")
    End Sub ' New

    '------------------------------------------------------------
    'REPLACEMENT FOR Initialize EVENT
    '------------------------------------------------------------
    Private Sub Init()
        ' The address and channels must be allocated before ClearCmd and ClearRsp, which call into
        ' them.
        _Cmd_DestAddress = New CAddress
        _Channel1 = New CMD_GET_MEAS_CHAN
        _Channel2 = New CMD_GET_MEAS_CHAN
        _Channel3 = New CMD_GET_MEAS_CHAN
        _Channel4 = New CMD_GET_MEAS_CHAN

        _TimeoutOverride = 0

        Command.Init()
        Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub 'Init


    '------------------------------------------------------------
    'CLEAR COMMAND VARIABLES
    '------------------------------------------------------------
    Private Sub ClearCmd()
        _Channel1.ClearCmd()
        _Channel2.ClearCmd()
        _Channel3.ClearCmd()
        _Channel4.ClearCmd()
        ' MEASUREMENT is 0 and every enable flag is cleared, so a fresh command requests plain
        ' measurements on no channel until the caller enables some.
        _Cmd_Operation = EGetMeasOperation.MEASUREMENT
        _Cmd_DestAddress.Init()
    End Sub 'ClearCmd


    '------------------------------------------------------------
    'CLEAR RESPONSE VARIABLES
    '------------------------------------------------------------
    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Channel1.ClearRsp()
        _Channel2.ClearRsp()
        _Channel3.ClearRsp()
        _Channel4.ClearRsp()
    End Sub 'ClearRsp

#End Region

#Region " CLASS COMMAND PROPERTIES "

    Public Property Cmd_Operation() As EGetMeasOperation Implements ICMD_GET_MEAS.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal Value As EGetMeasOperation)
            _Cmd_Operation = Value
        End Set
    End Property

    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_MEAS.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_DestAddress.FullAddress = Value
        End Set
    End Property

#End Region

#Region " CLASS RESPONSE PROPERTIES "

    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_MEAS.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

    Public ReadOnly Property Channel1() As CMD_GET_MEAS_CHAN Implements ICMD_GET_MEAS.Channel1
        Get
            Return _Channel1
        End Get
    End Property

    Public ReadOnly Property Channel2() As CMD_GET_MEAS_CHAN Implements ICMD_GET_MEAS.Channel2
        Get
            Return _Channel2
        End Get
    End Property

    Public ReadOnly Property Channel3() As CMD_GET_MEAS_CHAN Implements ICMD_GET_MEAS.Channel3
        Get
            Return _Channel3
        End Get
    End Property

    Public ReadOnly Property Channel4() As CMD_GET_MEAS_CHAN Implements ICMD_GET_MEAS.Channel4
        Get
            Return _Channel4
        End Get
    End Property

#End Region

#Region " INTERNAL CLASS EVENTS "

    ''' <summary>
    ''' Every value is below 16, so it fits in the low nibble of Command2 without touching the
    ''' channel bits; Parse recovers it by masking with &amp;HF. The value 3 is not defined.
    ''' </summary>
    Public Enum EGetMeasOperation
        MEASUREMENT = 0
        MEASUREMENT_AND_RESET_MAXMIN = 1
        MEASUREMENT_AND_GET_MAXMIN = 2
        MEASUREMENT_PERCENTAGES = 4
    End Enum

    '------------------------------------------------------------
    'PACK A COMMAND
    '------------------------------------------------------------
    Friend Overrides Sub Pack()
        Command.Init()
        Command.Preamble1 = CMessage.EPreamble1.COMMAND
        Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
        Command.Length = 0
        Command.SrceAddress = 240
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress
        ' Command1 is fixed at 4 for this class.
        Command._Command1 = 4
        Command.Command2 = _Cmd_Operation
        ' Example: MEASUREMENT_AND_GET_MAXMIN (2) with channels 1 and 3 enabled gives 2 Or 16 Or
        ' 64 = 82.
        If _Channel1._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CByte(16)
        If _Channel2._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CByte(32)
        If _Channel3._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CByte(64)
        If _Channel4._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CByte(128)
        Command.Command3 = 0
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0
        ' There is no payload: the operation and channel selection both travel in Command2.
        Command.Data = New Byte(-1) {}

        Command.ExtendedSrce = New Byte(2) {240, 240, 240}

        ' Passes the FullAddress string through the property, the same address whose network byte
        ' went into DestAddress.
        Command.SetExtendedDestFull(Cmd_DestAddress)

    End Sub 'Pack

    ''' <summary>
    ''' Decoding follows the reply's Command2 rather than the settings used at Pack time, so the
    ''' channels filled are the ones the reply reports.
    ''' </summary>
    Friend Overrides Sub Parse()
        'PARSES THE RESPONSE DATA
        Dim NumChans As Int16 = 0
        ' BytesPerChan stays 0 when the low nibble matches no operation (for example 3). The check
        ' below then fails for any non-zero Length, and Parse throws.
        Dim BytesPerChan As Int16
        'CLEAR RESPONSE VARIABLES
        ClearRsp()

        'GET STATUSES
        _Rsp_StatusGeneral = Response.Status

        'PARSE COMMAND SPECIFIC DATA
        If Response.Length Then
            'NEED TO FIRST DETERMINE THE NUMBER OF CHANNELS
            If Response.Command2 And 16 Then NumChans += 1
            ' A non-zero And result converts to True, so each set channel bit adds one to the
            ' count.
            If Response.Command2 And 32 Then NumChans += 1
            If Response.Command2 And 64 Then NumChans += 1
            If Response.Command2 And 128 Then NumChans += 1

            'THEN THE NUMBER OF BYTES PER CHAN
            Select Case Response.Command2 And &HF
                ' Bytes per channel are 8 for either measurement mode, 16 with min/max and 10 for
                ' percentages. Example: Command2 82 has two channel bits and operation 2, so
                ' Length must be 2 * 16 = 32.
                Case EGetMeasOperation.MEASUREMENT
                    BytesPerChan = 8
                Case EGetMeasOperation.MEASUREMENT_AND_GET_MAXMIN
                    BytesPerChan = 16
                Case EGetMeasOperation.MEASUREMENT_AND_RESET_MAXMIN
                    BytesPerChan = 8
                Case EGetMeasOperation.MEASUREMENT_PERCENTAGES
                    BytesPerChan = 10
            End Select

            'CHECK CONSISTENCY
            If (NumChans * BytesPerChan) <> Response.Length Then
                ' The whole reply is rejected. Channels keep their cleared values, but the general
                ' status was already copied above.
                Throw New Exception("Unexpected length of data payload, aborting")
            End If

            'PARSE EACH CHANNEL IN THE REQUESTED ORDER
            NumChans = 0 'reuse this variable as the offset in the response data array
            ' Channels are packed back to back in ascending order, and a disabled channel leaves
            ' no gap. For example, with channels 2 and 4 in MEASUREMENT mode, channel 2 reads
            ' bytes 0..7 and channel 4 reads bytes 8..15. NumChans now holds the running offset,
            ' which ParseChan advances through its ByRef parameter.
            If Response.Command2 And 16 Then ParseChan(_Channel1, NumChans)
            If Response.Command2 And 32 Then ParseChan(_Channel2, NumChans)
            If Response.Command2 And 64 Then ParseChan(_Channel3, NumChans)
            If Response.Command2 And 128 Then ParseChan(_Channel4, NumChans)


        End If  'length

    End Sub 'Parse

    ''' <summary>
    ''' The ByRef offset is what lets consecutive calls find their slot; with ByVal every channel
    ''' would read from the same offset. The low nibble of Response.Command2 picks the layout, and
    ''' an unmatched value reads nothing and leaves offset unchanged.
    ''' </summary>
    Private Sub ParseChan(ByRef oChan As CMD_GET_MEAS_CHAN, ByRef offset As Int16)
        Select Case Response.Command2 And &HF
            Case EGetMeasOperation.MEASUREMENT, EGetMeasOperation.MEASUREMENT_AND_RESET_MAXMIN
                oChan._Rsp_StatusIndividual = Response.Data(offset + 0)
                ' AROD and RROD are signed bytes; values above 127 are sign-extended to -128 to -1.
                oChan._Rsp_AROD = CShort((CInt(Response.Data(offset + 1)) Xor 128) - 128)
                ' Example: a byte of 200 gives (200 Xor 128) - 128 = 72 - 128 = -56, while 5 gives
                ' 133 - 128 = 5.
                oChan._Rsp_RROD = CShort((CInt(Response.Data(offset + 2)) Xor 128) - 128)
                ' Byte 3 is skipped, and the measurement is a 4-byte Single at offset 4. Minimum
                ' and Maximum are not written in this case and stay at the 0 from ClearRsp.
                oChan._Rsp_Measurement = BitConverter.ToSingle(Response.Data, offset + 4)
                offset += 8

            Case EGetMeasOperation.MEASUREMENT_AND_GET_MAXMIN
                oChan._Rsp_StatusIndividual = Response.Data(offset + 0)
                oChan._Rsp_AROD = CShort((CInt(Response.Data(offset + 1)) Xor 128) - 128)
                oChan._Rsp_RROD = CShort((CInt(Response.Data(offset + 2)) Xor 128) - 128)
                oChan._Rsp_Measurement = BitConverter.ToSingle(Response.Data, offset + 4)
                ' Minimum and maximum follow the measurement at offsets 8 and 12, filling the
                ' 16-byte slot.
                oChan._Rsp_Minimum = BitConverter.ToSingle(Response.Data, offset + 8)
                oChan._Rsp_Maximum = BitConverter.ToSingle(Response.Data, offset + 12)
                offset += 16

            Case EGetMeasOperation.MEASUREMENT_PERCENTAGES
                oChan._Rsp_StatusIndividual = Response.Data(offset + 0)
                '!!Skip Location 1, Reserved
                oChan._Rsp_PercentLimits = BitConverter.ToSingle(Response.Data, offset + 2)
                ' The two percentage Singles start at offsets 2 and 6, since ToSingle accepts any
                ' start index. AROD, RROD and the measurement stay cleared in this mode.
                oChan._Rsp_PercentRange = BitConverter.ToSingle(Response.Data, offset + 6)
                offset += 10
        End Select
    End Sub

#End Region

End Class

''' <summary>
''' Per-channel holder used in both directions: the caller sets Cmd_EnableChannel before Pack, and
''' ParseChan writes the Friend response fields. Which response fields carry data depends on the
''' operation in the reply; the rest remain 0.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_GET_MEAS_CHAN
    Implements ICMD_GET_MEAS_CHAN


#Region " CLASS CONVENTIONS "

    Public Const ClassId As String = "7A334DC3-D9AD-40b3-8585-B6385EB83C60"
    Public Const InterfaceId As String = "18116460-9861-4d34-AF74-E8CED63FFB7B"
    Public Const EventsId As String = "4D7F17CC-AA5F-4bcd-A53C-100518C70B92"

#End Region

#Region " CLASS VARIABLE DECLARATIONS "
    ''' <summary>
    ''' Pack reads this to set the channel's bit in Command2. ClearCmd resets it to False, so
    ''' channels are off by default.
    ''' </summary>
    Friend _Cmd_EnableChannel As Boolean
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual
    ''' <summary>
    ''' AROD and RROD are filled from single signed bytes, so they hold -128 to 127 despite the Int16 type.
    ''' </summary>
    Friend _Rsp_AROD As Int16
    Friend _Rsp_RROD As Int16
    Friend _Rsp_Measurement As Single
    Friend _Rsp_Minimum As Single
    Friend _Rsp_Maximum As Single
    Friend _Rsp_PercentLimits As Single
    Friend _Rsp_PercentRange As Single
#End Region

#Region " CLASS CONSTRUCTION / DESTRUCTION / RESET "

    Public Sub New()
        MyBase.New()
        Init()
    End Sub ' New
    Public Sub New(ByVal CopyFrom As CMD_GET_MEAS_CHAN)
        MyBase.New()

        'USED TO CREATE A COPY OF AN EXISTING CLASS INSTANCE; I.E., CLONE A COPY, NOT JUST ANOTHER REFERENCE TO THE ORIGINAL OBJECT
        Throw New Exception("Copy construction not fully implemented.")
    End Sub ' New

    '------------------------------------------------------------
    'REPLACEMENT FOR Initialize EVENT
    '------------------------------------------------------------
    Friend Sub Init()
        'CALL CLEARING SUBROUTINES
        ClearCmd()
        ClearRsp()
    End Sub 'Init

    '------------------------------------------------------------
    'CLEAR COMMAND VARIABLES
    '------------------------------------------------------------
    Friend Sub ClearCmd()
        'CLEAR COMMAND VARIABLES
        _Cmd_EnableChannel = False
    End Sub 'ClearCmd


    '------------------------------------------------------------
    'CLEAR RESPONSE VARIABLES
    '------------------------------------------------------------
    Friend Sub ClearRsp()
        'CLEAR RESPONSE VARIABLES
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        ' Every field is reset, not only those the next operation fills, so values from one mode
        ' cannot leak into a reply of another.
        _Rsp_AROD = 0
        _Rsp_RROD = 0
        _Rsp_Measurement = 0
        _Rsp_Minimum = 0
        _Rsp_Maximum = 0
        _Rsp_PercentLimits = 0
        _Rsp_PercentRange = 0

    End Sub 'ClearRsp

#End Region

#Region " CLASS COMMAND PROPERTIES "

    Public Property Cmd_EnableChannel() As Boolean Implements ICMD_GET_MEAS_CHAN.Cmd_EnableChannel
        Get
            Return _Cmd_EnableChannel
        End Get
        Set(ByVal Value As Boolean)
            _Cmd_EnableChannel = Value
        End Set
    End Property

#End Region

#Region " CLASS RESPONSE PROPERTIES "

    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_MEAS_CHAN.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property

    Public ReadOnly Property Rsp_AROD() As Int16 Implements ICMD_GET_MEAS_CHAN.Rsp_AROD
        Get
            Return _Rsp_AROD
        End Get
    End Property

    Public ReadOnly Property Rsp_RROD() As Int16 Implements ICMD_GET_MEAS_CHAN.Rsp_RROD
        Get
            Return _Rsp_RROD
        End Get
    End Property

    Public ReadOnly Property Rsp_Measurement() As Single Implements ICMD_GET_MEAS_CHAN.Rsp_Measurement
        Get
            Return _Rsp_Measurement
        End Get
    End Property

    Public ReadOnly Property Rsp_Minimum() As Single Implements ICMD_GET_MEAS_CHAN.Rsp_Minimum
        Get
            Return _Rsp_Minimum
        End Get
    End Property

    Public ReadOnly Property Rsp_Maximum() As Single Implements ICMD_GET_MEAS_CHAN.Rsp_Maximum
        Get
            Return _Rsp_Maximum
        End Get
    End Property
    Public ReadOnly Property Rsp_PercentLimits() As Single Implements ICMD_GET_MEAS_CHAN.Rsp_PercentLimits
        Get
            Return _Rsp_PercentLimits
        End Get
    End Property
    Public ReadOnly Property Rsp_PercentRange() As Single Implements ICMD_GET_MEAS_CHAN.Rsp_PercentRange
        Get
            Return _Rsp_PercentRange
        End Get
    End Property

#End Region

End Class
End Namespace
