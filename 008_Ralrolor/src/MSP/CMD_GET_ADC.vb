' Builds one request that reads up to eight timestamped ADC values from an addressed device, and
' decodes the reply. The caller sets the destination address and the internal or external
' operation. Pack, an override of the CCMD base, then fills the inherited Command message, and
' Parse reads the inherited Response message into eight CMD_GET_ADC_CHAN objects. Each channel
' object is created once in Init and handed out by reference from its Channel property, so a later
' Parse changes values a caller already holds. Parse clears every channel before decoding, so no
' value from an earlier reply survives.
Imports System.Runtime.InteropServices

Namespace MSP
''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach this object
''' only through ICMD_GET_ADC.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Friend Class CMD_GET_ADC
    Inherits CCMD
    Implements ICMD_GET_ADC

#Region " CLASS CONVENTIONS "

    Public Const ClassId As String = "31EC5BE2-537E-41d2-A428-C2F998FAB8DE"
    Public Const InterfaceId As String = "D81F045C-17AC-4b20-98F0-F43BA511027D"
    Public Const EventsId As String = "D5D67F4C-D48E-403e-AFD2-5240A42FF469"

#End Region

#Region " CLASS VARIABLE DECLARATIONS "

    ''' <summary>
    ''' Held as a CAddress so the string the caller supplies can also be read back as the
    ''' NetworkAddress byte used in Pack.
    ''' </summary>
    Private _Cmd_DestAddress As CAddress
    Private _Cmd_Operation As EGetAdcOperation
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    ''' <summary>
    ''' There is one channel holder per 8-byte slot of the reply data. They are allocated only in
    ''' Init and never replaced, so references handed out by Channel1 to Channel8 stay valid across
    ''' Parse calls.
    ''' </summary>
    Private _Channel1 As CMD_GET_ADC_CHAN
    Private _Channel2 As CMD_GET_ADC_CHAN
    Private _Channel3 As CMD_GET_ADC_CHAN
    Private _Channel4 As CMD_GET_ADC_CHAN
    Private _Channel5 As CMD_GET_ADC_CHAN
    Private _Channel6 As CMD_GET_ADC_CHAN
    Private _Channel7 As CMD_GET_ADC_CHAN
    Private _Channel8 As CMD_GET_ADC_CHAN

#End Region

#Region " CLASS CONSTRUCTION / DESTRUCTION / RESET "

    Public Sub New()
        MyBase.New()

        Init()
    End Sub ' New

    Public Sub New(ByVal CopyFrom As CMD_GET_ADC)
        MyBase.New()

        'USED TO CREATE A COPY OF AN EXISTING CLASS INSTANCE; I.E., CLONE A COPY, NOT JUST ANOTHER REFERENCE TO THE ORIGINAL OBJECT
        Throw New Exception("Copy construction not fully implemented.")
    End Sub ' New


    '------------------------------------------------------------
    'REPLACEMENT FOR Initialize EVENT
    '------------------------------------------------------------
    Private Sub Init()
        ' The address and channel objects must exist before ClearCmd and ClearRsp run, because
        ' both call methods on them; moving these allocations after the clear calls would raise a
        ' NullReferenceException.
        _Cmd_DestAddress = New CAddress
        _Channel1 = New CMD_GET_ADC_CHAN
        _Channel2 = New CMD_GET_ADC_CHAN
        _Channel3 = New CMD_GET_ADC_CHAN
        _Channel4 = New CMD_GET_ADC_CHAN
        _Channel5 = New CMD_GET_ADC_CHAN
        _Channel6 = New CMD_GET_ADC_CHAN
        _Channel7 = New CMD_GET_ADC_CHAN
        _Channel8 = New CMD_GET_ADC_CHAN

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
        _Cmd_DestAddress.Init()

        ' The default is INTERNAL_A2D (0), which Pack sends as Command2 unless the caller changes
        ' it.
        _Cmd_Operation = EGetAdcOperation.INTERNAL_A2D

        _Channel1.ClearCmd()
        _Channel2.ClearCmd()
        _Channel3.ClearCmd()
        _Channel4.ClearCmd()
        _Channel5.ClearCmd()
        _Channel6.ClearCmd()
        _Channel7.ClearCmd()
        _Channel8.ClearCmd()
    End Sub 'ClearCmd


    '------------------------------------------------------------
    'CLEAR RESPONSE VARIABLES
    '------------------------------------------------------------
    Private Sub ClearRsp()
        ' ClearRsp runs at the top of every Parse, so the status and channel values of an earlier
        ' reply never carry into the next one.
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD

        _Channel1.ClearRsp()
        _Channel2.ClearRsp()
        _Channel3.ClearRsp()
        _Channel4.ClearRsp()
        _Channel5.ClearRsp()
        _Channel6.ClearRsp()
        _Channel7.ClearRsp()
        _Channel8.ClearRsp()
    End Sub 'ClearRsp

#End Region

#Region " CLASS COMMAND PROPERTIES "

    ''' <summary>
    ''' Marshalled to COM as an ANSI BSTR. Pack uses both the NetworkAddress byte and the
    ''' FullAddress string of the stored CAddress.
    ''' </summary>
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_ADC.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_DestAddress.FullAddress = Value
        End Set
    End Property

    Public Property Cmd_Operation() As EGetAdcOperation Implements ICMD_GET_ADC.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal Value As EGetAdcOperation)
            _Cmd_Operation = Value
        End Set
    End Property

#End Region

#Region " CLASS RESPONSE PROPERTIES "

    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_ADC.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

    ''' <summary>
    ''' Returns the live channel object, not a copy, so its values change when Parse next runs.
    ''' </summary>
    Public ReadOnly Property Channel1() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel1
        Get
            Return _Channel1
        End Get
    End Property

    Public ReadOnly Property Channel2() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel2
        Get
            Return _Channel2
        End Get
    End Property

    Public ReadOnly Property Channel3() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel3
        Get
            Return _Channel3
        End Get
    End Property

    Public ReadOnly Property Channel4() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel4
        Get
            Return _Channel4
        End Get
    End Property

    Public ReadOnly Property Channel5() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel5
        Get
            Return _Channel5
        End Get
    End Property

    Public ReadOnly Property Channel6() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel6
        Get
            Return _Channel6
        End Get
    End Property

    Public ReadOnly Property Channel7() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel7
        Get
            Return _Channel7
        End Get
    End Property

    Public ReadOnly Property Channel8() As CMD_GET_ADC_CHAN Implements ICMD_GET_ADC.Channel8
        Get
            Return _Channel8
        End Get
    End Property


#End Region

#Region " INTERNAL CLASS EVENTS "

    ''' <summary>
    ''' The value is sent unchanged as Command2 in Pack.
    ''' </summary>
    Enum EGetAdcOperation
        INTERNAL_A2D = 0
        EXTERNAL_A2D = 1
    End Enum

    '------------------------------------------------------------
    'PACK A COMMAND
    '------------------------------------------------------------
    Friend Overrides Sub Pack()
        ' Command.Init runs first, so any field not assigned below starts from whatever Init sets
        ' rather than from a previous Pack.
        Command.Init()
        Command.Preamble1 = CMessage.EPreamble1.COMMAND
        Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
        ' The request has no payload, so Length is 0 and Data is an empty array; the operation
        ' travels in Command2.
        Command.Length = 0
        ' The source is the fixed value 240, also repeated in all three bytes of ExtendedSrce
        ' below.
        Command.SrceAddress = 240
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress
        ' Command1 is fixed at 99 for this class.
        Command._Command1 = 99
        Command.Command2 = _Cmd_Operation
        Command.Command3 = 0
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0
        Command.Data = New Byte(-1) {}

        Command.ExtendedSrce = New Byte(2) {240, 240, 240}

        ' The extended destination comes from the same full address whose network byte went into
        ' DestAddress above.
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)

    End Sub 'Pack

    ''' <summary>
    ''' Copies the general status, then decodes channels only when Response.Length is non-zero. If
    ''' the length is zero, every channel keeps 0 from ClearRsp rather than the -1 marker used
    ''' below.
    ''' </summary>
    Friend Overrides Sub Parse()
        Dim NumChans As Int32

        'CLEAR RESPONSE VARIABLES
        ClearRsp()

        'GET STATUSES
        _Rsp_StatusGeneral = Response.Status

        'PARSE COMMAND SPECIFIC DATA
        If Response.Length Then

            'DETERMINE THE NUMBER OF CHANNELS, AT 8 BYTES PER CHANNEL
            NumChans = (UBound(Response.Data) + 1) \ 8

            ' The slot count comes from the size of Response.Data, not from Response.Length, which
            ' only decides whether decoding happens. Slot n has an unsigned 32-bit tick at 8*(n-1)
            ' and a signed 32-bit reading 4 bytes later. Both are read by BitConverter in the host
            ' byte order. Example: 20 data bytes give UBound 19 and NumChans 2. Channels 1 and 2
            ' are full. For channel 3, UBound 19 falls in 19..22, so it gets the tick at offset 16
            ' and a reading of -1. Channels 4 to 8 get 0 and -1.
            If NumChans >= 1 Then
                _Channel1._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 0)
                _Channel1._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 4)
            ElseIf UBound(Response.Data) >= 3 And UBound(Response.Data) < 7 Then
                _Channel1._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 0)
                _Channel1._Rsp_AdcData = -1
            Else
                ' With fewer than 4 bytes neither value is present, so the tick is 0 and the
                ' reading is -1.
                _Channel1._Rsp_TickStamp = 0
                _Channel1._Rsp_AdcData = -1
            End If

            ' Channels 2 to 8 repeat the same three-way test, with offsets shifted by 8 per
            ' channel. For example, channel 2 reads bytes 8..15, and its partial case is UBound 11
            ' to 14.
            If NumChans >= 2 Then
                _Channel2._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 8)
                _Channel2._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 12)
            ElseIf UBound(Response.Data) >= 11 And UBound(Response.Data) < 15 Then
                _Channel2._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 8)
                _Channel2._Rsp_AdcData = -1
            Else
                _Channel2._Rsp_TickStamp = 0
                _Channel2._Rsp_AdcData = -1
            End If

            If NumChans >= 3 Then
                _Channel3._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 16)
                _Channel3._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 20)
            ElseIf UBound(Response.Data) >= 19 And UBound(Response.Data) < 23 Then
                _Channel3._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 16)
                _Channel3._Rsp_AdcData = -1
            Else
                _Channel3._Rsp_TickStamp = 0
                _Channel3._Rsp_AdcData = -1
            End If

            If NumChans >= 4 Then
                _Channel4._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 24)
                _Channel4._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 28)
            ElseIf UBound(Response.Data) >= 27 And UBound(Response.Data) < 31 Then
                _Channel4._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 24)
                _Channel4._Rsp_AdcData = -1
            Else
                _Channel4._Rsp_TickStamp = 0
                _Channel4._Rsp_AdcData = -1
            End If

            If NumChans >= 5 Then
                _Channel5._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 32)
                _Channel5._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 36)
            ElseIf UBound(Response.Data) >= 35 And UBound(Response.Data) < 39 Then
                _Channel5._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 32)
                _Channel5._Rsp_AdcData = -1
            Else
                _Channel5._Rsp_TickStamp = 0
                _Channel5._Rsp_AdcData = -1
            End If

            If NumChans >= 6 Then
                _Channel6._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 40)
                _Channel6._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 44)
            ElseIf UBound(Response.Data) >= 43 And UBound(Response.Data) < 47 Then
                _Channel6._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 40)
                _Channel6._Rsp_AdcData = -1
            Else
                _Channel6._Rsp_TickStamp = 0
                _Channel6._Rsp_AdcData = -1
            End If

            If NumChans >= 7 Then
                _Channel7._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 48)
                _Channel7._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 52)
            ElseIf UBound(Response.Data) >= 51 And UBound(Response.Data) < 55 Then
                _Channel7._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 48)
                _Channel7._Rsp_AdcData = -1
            Else
                _Channel7._Rsp_TickStamp = 0
                _Channel7._Rsp_AdcData = -1
            End If

            ' Channel 8 is the last slot, at bytes 56..63; any data beyond 64 bytes is not read.
            If NumChans >= 8 Then
                _Channel8._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 56)
                _Channel8._Rsp_AdcData = BitConverter.ToInt32(Response.Data, 60)
            ElseIf UBound(Response.Data) >= 59 And UBound(Response.Data) < 63 Then
                _Channel8._Rsp_TickStamp = BitConverter.ToUInt32(Response.Data, 56)
                _Channel8._Rsp_AdcData = -1
            Else
                _Channel8._Rsp_TickStamp = 0
                _Channel8._Rsp_AdcData = -1
            End If
        End If  'length

    End Sub 'Parse

#End Region


End Class

''' <summary>
''' Holds one channel's decoded reply. The parent's Parse writes the Friend fields directly, while
''' COM clients see only the two read-only properties.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Friend Class CMD_GET_ADC_CHAN
    Implements ICMD_GET_ADC_CHAN


#Region " CLASS CONVENTIONS "

    Public Const ClassId As String = "34880960-7905-44e7-92FA-1FD1B12513B5"
    Public Const InterfaceId As String = "030B9778-5134-4566-9859-03A8527CE040"
    Public Const EventsId As String = "D2BE0698-F3AA-439a-88B7-026C3B1BCA0B"

#End Region

#Region " CLASS VARIABLE DECLARATIONS "

    ''' <summary>
    ''' Kept unsigned because Parse fills it with ToUInt32; the public property reinterprets the
    ''' bits as Int32.
    ''' </summary>
    Friend _Rsp_TickStamp As UInt32
    ''' <summary>
    ''' Parse sets -1 for a slot whose reading is missing, while 0 is the value ClearRsp leaves.
    ''' </summary>
    Friend _Rsp_AdcData As Int32

#End Region

#Region " CLASS CONSTRUCTION / DESTRUCTION / RESET "

    Public Sub New()
        MyBase.New()
        Init()
    End Sub ' New

    Public Sub New(ByVal CopyFrom As CMD_GET_ADC_CHAN)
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
    End Sub 'ClearCmd


    '------------------------------------------------------------
    'CLEAR RESPONSE VARIABLES
    '------------------------------------------------------------
    Friend Sub ClearRsp()
        'CLEAR RESPONSE VARIABLES
        _Rsp_TickStamp = 0
        _Rsp_AdcData = 0
    End Sub 'ClearRsp

#End Region

#Region " CLASS RESPONSE PROPERTIES "

    Public ReadOnly Property Rsp_TickStamp() As Int32 Implements ICMD_GET_ADC_CHAN.Rsp_TickStamp
        Get
            ' Reinterprets the 32 bits instead of converting the value, so no overflow exception
            ' is raised. A stamp above Int32.MaxValue comes back negative: 3000000000 becomes
            ' -1294967296, and 4294967295 becomes -1.
            Return BitConverter.ToInt32(BitConverter.GetBytes(_Rsp_TickStamp), 0)
        End Get
    End Property

    Public ReadOnly Property Rsp_AdcData() As Int32 Implements ICMD_GET_ADC_CHAN.Rsp_AdcData
        Get
            Return _Rsp_AdcData
        End Get
    End Property

#End Region

End Class
End Namespace
