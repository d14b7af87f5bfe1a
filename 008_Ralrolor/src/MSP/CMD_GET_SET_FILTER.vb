' Builds and decodes a request that reads or sets the filter configuration of up to four channels
' on a networked device. Each channel's command and response values live in a
' CMD_GET_SET_FILTER_CHAN owned by the command object. Pack marks each enabled channel in the high
' nibble of Command2 and writes six bytes per enabled channel, in channel order, into the
' inherited Command message. Parse uses the same bits in the reply's Command2 to learn which
' channels came back and checks for eight bytes per channel. It then hands each block to
' ParseChan, which writes straight into the channel's Friend response fields.
Imports System
Imports System.Runtime.InteropServices
Imports Ralrolor.MSP.CMessage

Namespace MSP

<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_GET_SET_FILTER
    Inherits CCMD
    Implements ICMD_GET_SET_FILTER

    Public Const ClassId As String = "C8BB26E0-DBC3-4582-9807-32D07FE51502"
    Public Const InterfaceId As String = "4A26B2A3-8003-40a9-AA36-1827E1C44C2B"
    Public Const EventsId As String = "04BA9274-FC02-4c0c-9977-0284794494DD"

    ''''''''variables'''''''
    '''''''''''''''''''''''''
    'command
    Private _Cmd_Operation As EGetSetFilterOperation
    Private _Cmd_DestAddress As CAddress
    ''' <summary>
    ''' The four channel objects must stay non-Nothing, because ClearCmd, ClearRsp, Pack and Parse
    ''' dereference all four. The Channel setters accept any object, including Nothing.
    ''' </summary>
    Private _Channel1 As CMD_GET_SET_FILTER_CHAN
    Private _Channel2 As CMD_GET_SET_FILTER_CHAN
    Private _Channel3 As CMD_GET_SET_FILTER_CHAN
    Private _Channel4 As CMD_GET_SET_FILTER_CHAN
    'response
    Private _Rsp_StatusGeneral As EStatusGeneral


    ''''''''methods'''''''
    '''''''''''''''''''''''

    'default constructor
    Public Sub New()

        'initialize variables
        Init()

    End Sub
    'copy constructor
    Public Sub New(ByVal CopyFrom As CMD_GET_SET_FILTER)

        ' Every call throws, so instances come only from the default constructor.
        Throw New Exception("Copy construction not fully implemented.")

    End Sub
    'initialization code
    Private Sub Init()

        ' The channel objects must exist before ClearCmd and ClearRsp run, since both clear each
        ' one.
        _Cmd_DestAddress = New CAddress
        _Channel1 = New CMD_GET_SET_FILTER_CHAN
        _Channel2 = New CMD_GET_SET_FILTER_CHAN
        _Channel3 = New CMD_GET_SET_FILTER_CHAN
        _Channel4 = New CMD_GET_SET_FILTER_CHAN

        'initialize variables
        _TimeoutOverride = 0

        'internal status variables
        Command.Init()
        Response.Init()

        'command variables
        ClearCmd()

        'response variables
        ClearRsp()

    End Sub
    'clear command variables
    Private Sub ClearCmd()

        _Cmd_Operation = EGetSetFilterOperation.GET_CURRENT_FILTER
        _Cmd_DestAddress.Init()
        _Channel1.ClearCmd()
        _Channel2.ClearCmd()
        _Channel3.ClearCmd()
        _Channel4.ClearCmd()

    End Sub
    'clear response variables
    Private Sub ClearRsp()

        _Rsp_StatusGeneral = EStatusGeneral.GOOD
        _Channel1.ClearRsp()
        _Channel2.ClearRsp()
        _Channel3.ClearRsp()
        _Channel4.ClearRsp()

    End Sub

    Public Property Cmd_Operation() As EGetSetFilterOperation Implements ICMD_GET_SET_FILTER.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal value As EGetSetFilterOperation)
            _Cmd_Operation = value
        End Set
    End Property
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_FILTER.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live object rather than a copy. Setting its Cmd_ properties changes what the
    ''' next Pack sends, and its Rsp_ properties show the last parsed reply.
    ''' </summary>
    Public Property Channel1() As CMD_GET_SET_FILTER_CHAN Implements ICMD_GET_SET_FILTER.Channel1
        Get
            Return _Channel1
        End Get
        Set(ByVal value As CMD_GET_SET_FILTER_CHAN)
            _Channel1 = value
        End Set
    End Property
    Public Property Channel2() As CMD_GET_SET_FILTER_CHAN Implements ICMD_GET_SET_FILTER.Channel2
        Get
            Return _Channel2
        End Get
        Set(ByVal value As CMD_GET_SET_FILTER_CHAN)
            _Channel2 = value
        End Set
    End Property
    Public Property Channel3() As CMD_GET_SET_FILTER_CHAN Implements ICMD_GET_SET_FILTER.Channel3
        Get
            Return _Channel3
        End Get
        Set(ByVal value As CMD_GET_SET_FILTER_CHAN)
            _Channel3 = value
        End Set
    End Property
    Public Property Channel4() As CMD_GET_SET_FILTER_CHAN Implements ICMD_GET_SET_FILTER.Channel4
        Get
            Return _Channel4
        End Get
        Set(ByVal value As CMD_GET_SET_FILTER_CHAN)
            _Channel4 = value
        End Set
    End Property

    Public ReadOnly Property Rsp_StatusGeneral() As EStatusGeneral Implements ICMD_GET_SET_FILTER.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

    ''' <summary>
    ''' The operation fills bit 0 of Command2, and Pack adds the channel-enable bits
    ''' &amp;H10–&amp;H80 above it.
    ''' </summary>
    Public Enum EGetSetFilterOperation
        GET_CURRENT_FILTER = 0
        SET_SPECIFIED_FILTER = 1
    End Enum

    'packs command variables into the command message
    Friend Overrides Sub Pack()

        Dim chans As Integer = 0

        'clear the command message
        Command.Init()

        'set response overridable items
        Command.Preamble1 = EPreamble1.COMMAND
        Command.Preamble2 = EPreamble2.EXTENDED_ADDRESSING
        Command.Length = 0

        'set constant addressing values
        Command.SrceAddress = &HF0S

        'DestAddress must be built from _Cmd variables
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress

        'set CMD_GET_SET_FILTER unique values
        Command._Command1 = 8
        ' Example: SET_SPECIFIED_FILTER with channels 1 and 3 enabled gives 1 Or &H10 Or &H40 =
        ' &H51.
        Command.Command2 = _Cmd_Operation
        If _Channel1._Cmd_EnableChannel Then Command.Command2 = (Command.Command2 Or &H10S)
        If _Channel2._Cmd_EnableChannel Then Command.Command2 = (Command.Command2 Or &H20S)
        If _Channel3._Cmd_EnableChannel Then Command.Command2 = (Command.Command2 Or &H40S)
        If _Channel4._Cmd_EnableChannel Then Command.Command2 = (Command.Command2 Or &H80S)
        Command.Command3 = 0

        Command.SuppressResponse = ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0

        '''
        'Skip any necessary padding (holds 0 for absolute index addressing)
        '''

        'find the number of chs that are enabled
        If _Channel1._Cmd_EnableChannel Then chans += 1
        If _Channel2._Cmd_EnableChannel Then chans += 1
        If _Channel3._Cmd_EnableChannel Then chans += 1
        If _Channel4._Cmd_EnableChannel Then chans += 1

        'setup the data field
        Dim data((chans * 6) - 1) As Byte
        ' The data field holds six bytes per enabled channel. With channels 1 and 3 enabled it is
        ' 12 bytes, and channel 3's block starts at ptr 6; with no channel enabled it is an empty
        ' array.
        Dim timeLength() As Byte = New Byte(3) {}
        Dim ptr As Integer = 0
        If _Channel1._Cmd_EnableChannel Then
            ' Only bit 0 of the state is sent. Byte 1 holds the filter type, and bytes 2–5 hold
            ' the Single time length in BitConverter's machine byte order.
            data(ptr + 0) = (_Channel1.Cmd_State And &H1S)
            data(ptr + 1) = _Channel1.Cmd_Type
            timeLength = BitConverter.GetBytes(_Channel1._Cmd_TimeLength)
            data(ptr + 2) = timeLength(0)
            data(ptr + 3) = timeLength(1)
            data(ptr + 4) = timeLength(2)
            data(ptr + 5) = timeLength(3)
            ' ptr moves only for enabled channels, so the blocks follow one another without gaps
            ' in channel order 1 to 4.
            ptr += 6
        End If
        If _Channel2._Cmd_EnableChannel Then
            data(ptr + 0) = (_Channel2.Cmd_State And &H1S)
            data(ptr + 1) = _Channel2.Cmd_Type
            timeLength = BitConverter.GetBytes(_Channel2._Cmd_TimeLength)
            data(ptr + 2) = timeLength(0)
            data(ptr + 3) = timeLength(1)
            data(ptr + 4) = timeLength(2)
            data(ptr + 5) = timeLength(3)
            ptr += 6
        End If
        If _Channel3._Cmd_EnableChannel Then
            data(ptr + 0) = (_Channel3.Cmd_State And &H1S)
            data(ptr + 1) = _Channel3.Cmd_Type
            timeLength = BitConverter.GetBytes(_Channel3._Cmd_TimeLength)
            data(ptr + 2) = timeLength(0)
            data(ptr + 3) = timeLength(1)
            data(ptr + 4) = timeLength(2)
            data(ptr + 5) = timeLength(3)
            ptr += 6
        End If
        If _Channel4._Cmd_EnableChannel Then
            data(ptr + 0) = (_Channel4.Cmd_State And &H1S)
            data(ptr + 1) = _Channel4.Cmd_Type
            timeLength = BitConverter.GetBytes(_Channel4._Cmd_TimeLength)
            data(ptr + 2) = timeLength(0)
            data(ptr + 3) = timeLength(1)
            data(ptr + 4) = timeLength(2)
            data(ptr + 5) = timeLength(3)
            ptr += 6
        End If

        'copy the data to the command data field
        Command.Data = data

        'set extended source address
        Command.ExtendedSrce = New Byte() {&HF0S, &HF0S, &HF0S}

        'set extended destination
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)

    End Sub
    'parse response variables from the response message
    Friend Overrides Sub Parse()

        Dim chans As Short = 0
        Dim len As Short
        Dim size As Short
        Dim offset As Short = 0

        'init response variables
        ClearRsp()

        'get general status
        _Rsp_StatusGeneral = Response.Status

        'parse response data
        If Response.Length <> 0 Then
            'find number of chans reported
            If (Response.Command2 And &H10S) <> 0 Then chans += 1
            If (Response.Command2 And &H20S) <> 0 Then chans += 1
            If (Response.Command2 And &H40S) <> 0 Then chans += 1
            If (Response.Command2 And &H80S) <> 0 Then chans += 1
            ' Each reported channel takes eight bytes in the reply, against six in the command.
            ' Example: Command2 with bits &H10 and &H80 set means two channels and a required
            ' Length of 16.
            size = 8
            len = CShort(chans * size)
            If len <> Response.Length Then
                Throw New Exception("Unexpected length of data payload, aborting")
            End If
            ' offset is passed ByRef and ParseChan adds 8 each time, so channels are read in bit
            ' order, each from the next block. Channels whose bit is clear keep the defaults
            ' ClearRsp gave them.
            If (Response.Command2 And &H10S) <> 0 Then ParseChan(_Channel1, offset)
            If (Response.Command2 And &H20S) <> 0 Then ParseChan(_Channel2, offset)
            If (Response.Command2 And &H40S) <> 0 Then ParseChan(_Channel3, offset)
            If (Response.Command2 And &H80S) <> 0 Then ParseChan(_Channel4, offset)
        End If

    End Sub
    ''' <summary>
    ''' Reads one eight-byte block starting at offset. Byte 0 is the individual status, byte 2 the
    ''' state (bit 0 only), byte 3 the filter type, and bytes 4–7 the time length as a Single in
    ''' machine byte order; byte 1 is not read. Values go directly into the channel's Friend fields,
    ''' and offset then moves to the next block.
    ''' </summary>
    Private Sub ParseChan(ByRef oChan As CMD_GET_SET_FILTER_CHAN, ByRef offset As Short)
        oChan._Rsp_StatusIndividual = CType(Response.Data(offset + 0), EStatusIndividual)
        oChan._Rsp_State = CType((Response.Data(offset + 2) And &H1S), CSensor.EFilterState)
        oChan._Rsp_Type = CType(Response.Data(offset + 3), CSensor.EFilterType)
        oChan._Rsp_TimeLength = BitConverter.ToSingle(Response.Data, offset + 4)
        offset += 8
    End Sub
End Class

''' <summary>
''' Holds one channel's filter settings to send and the values parsed back for it.
''' CMD_GET_SET_FILTER reads the Friend _Cmd_ fields in Pack and sets the _Rsp_ fields in ParseChan,
''' bypassing the public properties. Channel objects can also be created on their own and handed to
''' the Channel setters.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_GET_SET_FILTER_CHAN
    Implements ICMD_GET_SET_FILTER_CHAN


    Public Const ClassId As String = "47F2FACE-B936-4af6-BB10-3168ADEE6AA9"
    Public Const InterfaceId As String = "26E8D979-3F9F-4ec9-B4AC-58B9558EC604"
    Public Const EventsId As String = "7B89B2DE-5A9C-48a4-A25F-FF6FFE3B6325"

    'command variables
    Friend _Cmd_EnableChannel As Boolean
    ''' <summary>
    ''' Pack decides both the channel's Command2 bit and whether it gets a data block from
    ''' _Cmd_EnableChannel above; this state contributes only its bit 0.
    ''' </summary>
    Friend _Cmd_State As CSensor.EFilterState
    Friend _Cmd_Type As CSensor.EFilterType
    ''' <summary>
    ''' Sent as the four bytes of this Single. The reply's value comes back separately into
    ''' _Rsp_TimeLength.
    ''' </summary>
    Friend _Cmd_TimeLength As Single
    'response variables
    Friend _Rsp_StatusIndividual As EStatusIndividual
    ''' <summary>
    ''' Set only by CMD_GET_SET_FILTER.ParseChan; callers see them through read-only properties.
    ''' </summary>
    Friend _Rsp_State As CSensor.EFilterState
    Friend _Rsp_Type As CSensor.EFilterType
    Friend _Rsp_TimeLength As Single

    'default constructor
    Public Sub New()

        'initialize variables
        Init()

    End Sub
    'copy constructor
    Public Sub New(ByVal CopyFrom As CMD_GET_SET_FILTER_CHAN)

        ' Every call throws, so channel objects come only from the default constructor.
        Throw New Exception("Copy construction not fully implemented.")

    End Sub
    'initialization code
    Friend Sub Init()

        'init variables
        ClearCmd()
        ClearRsp()

    End Sub

    ''' <summary>
    ''' Resets the channel to disabled. After a clear, Pack neither flags the channel in Command2
    ''' nor gives it a data block.
    ''' </summary>
    Friend Sub ClearCmd()

        _Cmd_EnableChannel = False
        _Cmd_State = CSensor.EFilterState.FILTER_OFF
        _Cmd_Type = CSensor.EFilterType.EXPONENTIAL_DAMPENING
        _Cmd_TimeLength = 0.0

    End Sub
    ''' <summary>
    ''' Called for every channel at the start of each parse. A channel missing from the reply
    ''' therefore shows these defaults rather than values from an earlier reply.
    ''' </summary>
    Friend Sub ClearRsp()

        _Rsp_StatusIndividual = EStatusIndividual.GOOD
        _Rsp_State = CSensor.EFilterState.FILTER_OFF
        _Rsp_Type = CSensor.EFilterType.EXPONENTIAL_DAMPENING
        _Rsp_TimeLength = 0.0

    End Sub

    Public Property Cmd_EnableChannel() As Boolean Implements ICMD_GET_SET_FILTER_CHAN.Cmd_EnableChannel
        Get
            Return _Cmd_EnableChannel
        End Get
        Set(ByVal value As Boolean)
            _Cmd_EnableChannel = value
        End Set
    End Property
    ''' <summary>
    ''' Pack reads this through the property and masks it to bit 0.
    ''' </summary>
    Public Property Cmd_State() As CSensor.EFilterState Implements ICMD_GET_SET_FILTER_CHAN.Cmd_State
        Get
            Return _Cmd_State
        End Get
        Set(ByVal value As CSensor.EFilterState)
            _Cmd_State = value
        End Set
    End Property
    Public Property Cmd_Type() As CSensor.EFilterType Implements ICMD_GET_SET_FILTER_CHAN.Cmd_Type
        Get
            Return _Cmd_Type
        End Get
        Set(ByVal value As CSensor.EFilterType)
            _Cmd_Type = value
        End Set
    End Property
    Public Property Cmd_TimeLength() As Single Implements ICMD_GET_SET_FILTER_CHAN.Cmd_TimeLength
        Get
            Return _Cmd_TimeLength
        End Get
        Set(ByVal value As Single)
            _Cmd_TimeLength = value
        End Set
    End Property

    Public ReadOnly Property Rsp_StatusIndividual() As EStatusIndividual Implements ICMD_GET_SET_FILTER_CHAN.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_State() As CSensor.EFilterState Implements ICMD_GET_SET_FILTER_CHAN.Rsp_State
        Get
            Return _Rsp_State
        End Get
    End Property
    Public ReadOnly Property Rsp_Type() As CSensor.EFilterType Implements ICMD_GET_SET_FILTER_CHAN.Rsp_Type
        Get
            Return _Rsp_Type
        End Get
    End Property
    Public ReadOnly Property Rsp_TimeLength() As Single Implements ICMD_GET_SET_FILTER_CHAN.Rsp_TimeLength
        Get
            Return _Rsp_TimeLength
        End Get
    End Property

End Class

End Namespace
