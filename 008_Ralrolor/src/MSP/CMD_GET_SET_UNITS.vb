' Builds and decodes a units get/set request for up to four channels of a destination module.
' CMD_GET_SET_UNITS holds the address, the operation and four CMD_GET_SET_UNITS_CHAN objects that
' callers configure through Channel1 to Channel4. Pack folds each channel's enable flag into the
' high nibble of Command2 next to the operation, and writes one units byte per enabled channel, in
' channel order. Parse reads the response's Command2 to learn which channels came back and checks
' that the payload is 18 bytes per channel. It then fills each channel's Rsp fields through
' ParseChan, which moves a shared offset forward. ClearRsp runs first, so values from an earlier
' exchange never survive a new parse.
Imports System.Runtime.InteropServices


Namespace MSP
<ClassInterface(ClassInterfaceType.None)> <ComVisible(True)> Public Class CMD_GET_SET_UNITS
    Inherits CCMD
    Implements ICMD_GET_SET_UNITS
    Public Const ClassId As String = "106E6859-04FA-4927-833A-DB8BD99623FD"
    Public Const InterfaceId As String = "C01BD677-1744-491a-BBEA-D4124D3A16CF"
    Public Const EventsId As String = "8D7380B3-028F-4f60-AB9E-426BEA762BB8"

#Region "Fields"
    ''' <remarks>First byte is a bitfield for which channels to set or read.</remarks>
    Private _Cmd_Operation As EGetSetUnitsOperation
    Private _Cmd_DestAddress As CAddress
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    'Sub classes for storing Channel Unit information
    Private _Channel1 As CMD_GET_SET_UNITS_CHAN
    Private _Channel2 As CMD_GET_SET_UNITS_CHAN
    Private _Channel3 As CMD_GET_SET_UNITS_CHAN
    Private _Channel4 As CMD_GET_SET_UNITS_CHAN
#End Region

#Region "Construction / Initialization"
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_GET_SET_UNITS)
        Throw New Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' The order matters here: the CAddress and the four channel objects must exist before ClearCmd
    ''' and ClearRsp call into them.
    ''' </summary>
    Private Sub Init()
        _Cmd_DestAddress = New CAddress
        _Channel1 = New CMD_GET_SET_UNITS_CHAN
        _Channel2 = New CMD_GET_SET_UNITS_CHAN
        _Channel3 = New CMD_GET_SET_UNITS_CHAN
        _Channel4 = New CMD_GET_SET_UNITS_CHAN
        _TimeoutOverride = 0
        Command.Init()
        Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub
    ''' <summary>
    ''' After this runs, every channel is disabled. Pack would then set no channel bits and send an
    ''' empty data array until a caller enables a channel.
    ''' </summary>
    Private Sub ClearCmd()
        _Channel1.ClearCmd()
        _Channel2.ClearCmd()
        _Channel3.ClearCmd()
        _Channel4.ClearCmd()
        _Cmd_Operation = EGetSetUnitsOperation.GET_CURRENT_UNITS
        _Channel1._Cmd_Units = CSensor.EUnits.PRESSURE_PSI
        _Channel2._Cmd_Units = CSensor.EUnits.PRESSURE_PSI
        _Channel3._Cmd_Units = CSensor.EUnits.PRESSURE_PSI
        _Channel4._Cmd_Units = CSensor.EUnits.PRESSURE_PSI
        _Cmd_DestAddress.Init()
    End Sub
    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Channel1.ClearRsp()
        _Channel2.ClearRsp()
        _Channel3.ClearRsp()
        _Channel4.ClearRsp()
    End Sub
#End Region

#Region "Properties"
    Property Cmd_Operation() As EGetSetUnitsOperation Implements ICMD_GET_SET_UNITS.Cmd_Operation
        Get
            Return (_Cmd_Operation)
        End Get
        Set(ByVal Value As EGetSetUnitsOperation)
            _Cmd_Operation = Value
        End Set
    End Property

    ''' <summary>The General Address of the destination module to query.</summary>
    ''' <remarks>See class CAddress for address format information.</remarks>
    Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_UNITS.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            ' Setting the string updates the CAddress that Pack later reads for both the short
            ' network address and the extended destination.
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property

    ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_UNITS.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

    ReadOnly Property Channel1() As CMD_GET_SET_UNITS_CHAN Implements ICMD_GET_SET_UNITS.Channel1
        Get
            Return _Channel1
        End Get
    End Property
    ReadOnly Property Channel2() As CMD_GET_SET_UNITS_CHAN Implements ICMD_GET_SET_UNITS.Channel2
        Get
            Return _Channel2
        End Get
    End Property
    ReadOnly Property Channel3() As CMD_GET_SET_UNITS_CHAN Implements ICMD_GET_SET_UNITS.Channel3
        Get
            Return _Channel3
        End Get
    End Property
    ReadOnly Property Channel4() As CMD_GET_SET_UNITS_CHAN Implements ICMD_GET_SET_UNITS.Channel4
        Get
            Return _Channel4
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' These values sit in the low bits of Command2, and Pack ORs the channel enable bits &amp;H10
    ''' to &amp;H80 above them. They have to stay below &amp;H10 to avoid colliding with those bits.
    ''' </summary>
    Enum EGetSetUnitsOperation
        GET_CURRENT_UNITS = 0
        SET_SPECIFIED_UNITS = 1
        READ_SPECIFIED_UNITS = 2
    End Enum
    ''' <summary>Converts Cmd data from low-level friendly format to the network payload.</summary>
    ''' <remarks>Packs Command.Data</remarks>
    Friend Overrides Sub Pack()
        Command.Init()
        Command.Preamble1 = CMessage.EPreamble1.COMMAND
        Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
        Command.Length = 0
        Command.SrceAddress = 240
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress
        Command._Command1 = 3
        ' Example: SET_SPECIFIED_UNITS (1) with channels 1 and 3 enabled gives 1 Or &H10 Or &H40 =
        ' &H51.
        Command.Command2 = _Cmd_Operation
        If _Channel1._Cmd_EnableChannel = True Then
            Command.Command2 = Command.Command2 Or &H10
        End If
        If _Channel2._Cmd_EnableChannel = True Then
            Command.Command2 = Command.Command2 Or &H20
        End If
        If _Channel3._Cmd_EnableChannel = True Then
            Command.Command2 = Command.Command2 Or &H40
        End If
        If _Channel4._Cmd_EnableChannel = True Then
            Command.Command2 = Command.Command2 Or &H80
        End If
        Command.Command3 = 0
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0
        '
        'Determine the number of Channels
        Dim NumOfChans As Integer
        ' This count sizes the data array. With no channel enabled it stays 0, and ChanArray(-1)
        ' below yields an empty array.
        NumOfChans = 0
        If _Channel1._Cmd_EnableChannel = True Then
            NumOfChans = NumOfChans + 1
        End If
        If _Channel2._Cmd_EnableChannel = True Then
            NumOfChans = NumOfChans + 1
        End If
        If _Channel3._Cmd_EnableChannel = True Then
            NumOfChans = NumOfChans + 1
        End If
        If _Channel4._Cmd_EnableChannel = True Then
            NumOfChans = NumOfChans + 1
        End If

        Dim SettingsArray As Integer
        ' VB array bounds are inclusive, so an upper bound of NumOfChans - 1 gives exactly
        ' NumOfChans bytes.
        Dim ChanArray(NumOfChans - 1) As Byte
        SettingsArray = 0
        ' Units bytes are packed densely in channel order, whatever the operation. With channels 2
        ' and 4 enabled, ChanArray(0) holds channel 2's units and ChanArray(1) holds channel 4's.
        If _Channel1._Cmd_EnableChannel = True Then
            ChanArray(SettingsArray) = _Channel1._Cmd_Units
            SettingsArray = SettingsArray + 1
        End If
        If _Channel2._Cmd_EnableChannel = True Then
            ChanArray(SettingsArray) = _Channel2._Cmd_Units
            SettingsArray = SettingsArray + 1
        End If
        If _Channel3._Cmd_EnableChannel = True Then
            ChanArray(SettingsArray) = _Channel3._Cmd_Units
            SettingsArray = SettingsArray + 1
        End If
        If _Channel4._Cmd_EnableChannel = True Then
            ChanArray(SettingsArray) = _Channel4._Cmd_Units
            SettingsArray = SettingsArray + 1
        End If
        Command.Data = ChanArray
        ' The source is the fixed value 240, both as the short address and in each of the three
        ' extended bytes.
        Command.ExtendedSrce = New Byte() {240, 240, 240}
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)  'Easy, leave it up to the Initialize method of the CAddress class.
    End Sub

    Friend Overrides Sub Parse()
        'Optional for sub-classing:  Simplify variable usage and network parameter validation.  See overview documentation.
        ClearRsp()

        ' The general status is recorded even when the payload is empty. In that case every
        ' channel keeps the defaults set by ClearRsp.
        _Rsp_StatusGeneral = Response.Status
        If Response.Length <> 0 Then
            'Assumes that if multiple channels are read, that the data is returned in channel-order
            'Determine how many channels are present
            Dim NumOfChanPresent As Int16
            NumOfChanPresent = 0
            ' The test relies on VB treating any nonzero And result as True. Each set bit from
            ' &H10 to &H80 counts one returned channel.
            If (Response.Command2 And &H10) Then
                NumOfChanPresent = NumOfChanPresent + 1
            End If
            If (Response.Command2 And &H20) Then
                NumOfChanPresent = NumOfChanPresent + 1
            End If
            If (Response.Command2 And &H40) Then
                NumOfChanPresent = NumOfChanPresent + 1
            End If
            If (Response.Command2 And &H80) Then
                NumOfChanPresent = NumOfChanPresent + 1
            End If
            Dim SingleChanDataBlockLength As Int16
            SingleChanDataBlockLength = 18
            ' Example: with bits &H10 and &H80 set, two channels are present, so the payload must
            ' be 36 bytes. Any mismatch throws before any channel is filled, leaving only the
            ' general status set.
            If (NumOfChanPresent * SingleChanDataBlockLength) <> Response.Length Then
                Throw New Exception("Unexpected length of data payload, aborting")
            End If


            'Extract data for each present channel
            Dim Offset As Int16
            ' The offset is passed ByRef, so each ParseChan call moves it 18 bytes. A channel
            ' whose bit is clear consumes no block and keeps its cleared defaults.
            Offset = 0
            If (Response.Command2 And &H10) <> 0 Then
                ParseChan(_Channel1, Offset)
            End If
            If (Response.Command2 And &H20) <> 0 Then
                ParseChan(_Channel2, Offset)
            End If
            If (Response.Command2 And &H40) <> 0 Then
                ParseChan(_Channel3, Offset)
            End If
            If (Response.Command2 And &H80) <> 0 Then
                ParseChan(_Channel4, Offset)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Decodes one 18-byte block. Byte 0 is the individual status and byte 1 the units, bytes 2 to
    ''' 4 are signed maxima, bytes 6 to 12 the unit text and bytes 14 to 17 a Single coefficient.
    ''' Bytes 5 and 13 are not read.
    ''' </summary>
    Private Sub ParseChan(ByRef oChan As CMD_GET_SET_UNITS_CHAN, ByRef offset As Int16)
        oChan._Rsp_StatusIndividual = Response.Data(offset + 0)
        oChan._Rsp_Units = Response.Data(offset + 1)
        ' Each maximum value is one signed byte, so bytes above 127 are read as negative values.
        oChan._Rsp_MaxLOD = CShort((CInt(Response.Data(offset + 2)) Xor 128) - 128)
        ' Worked example of the conversion: a byte of 200 gives 200 Xor 128 = 72, then 72 - 128 =
        ' -56. A byte of 5 gives 133 - 128 = 5.
        oChan._Rsp_MaxAROD = CShort((CInt(Response.Data(offset + 3)) Xor 128) - 128)
        oChan._Rsp_MaxRROD = CShort((CInt(Response.Data(offset + 4)) Xor 128) - 128)
        ' Seven bytes starting at offset 6 are turned into the unit text.
        oChan._Rsp_UnitText = Communicator.ToAnsiStr(Response.Data, offset + 6, 7)
        ' BitConverter reads the four bytes in the machine's byte order.
        oChan._Rsp_ConversionCoef = BitConverter.ToSingle(Response.Data, offset + 14)
        ' This step has to equal SingleChanDataBlockLength in Parse; otherwise the length check
        ' and the per-channel reads would disagree.
        offset = offset + 18
    End Sub

#End Region
End Class

''' <summary>
''' Holds one channel's request and reply. The fields are Friend, so CMD_GET_SET_UNITS reads the Cmd
''' values and writes the Rsp values directly. Outside callers can only change the Cmd side through
''' the properties; the Rsp side is read-only to them.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> <ComVisible(True)> Public Class CMD_GET_SET_UNITS_CHAN
    Implements ICMD_GET_SET_UNITS_CHAN
    Public Const ClassId As String = "A7FEA9DD-AECE-4ffd-B253-FCEAA3738E87"
    Public Const InterfaceId As String = "63D390B5-8530-40e0-A000-7DFDFDC08AF1"
    Public Const EventsId As String = "C5B08EC9-B207-4d39-92D2-43C1B0A69DE7"

#Region "Fields"
    Friend _Cmd_EnableChannel As Boolean
    Friend _Cmd_Units As CSensor.EUnits
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Friend _Rsp_Units As CSensor.EUnits
    Friend _Rsp_MaxLOD As Int16
    Friend _Rsp_MaxAROD As Int16
    Friend _Rsp_MaxRROD As Int16
    Friend _Rsp_UnitText As String
    Friend _Rsp_ConversionCoef As Single
#End Region

#Region "Construction / Initialization"
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_GET_SET_UNITS_CHAN)
        'Me at this point is uninitialized, allocate resources as necessary (This is the primary purpose of the copy constructor.
        Throw New Exception("Copy construction not fully implemented.")
    End Sub
    ''' <summary>
    ''' ClearCmd and ClearRsp are Friend, so the owning command can reset a channel without
    ''' replacing the object callers already hold.
    ''' </summary>
    Friend Sub Init()
        ClearCmd()
        ClearRsp()
    End Sub
    Friend Sub ClearCmd()
        ' Off by default, so a fresh command includes a channel only once a caller sets
        ' Cmd_EnableChannel.
        _Cmd_EnableChannel = False
        _Cmd_Units = CSensor.EUnits.PRESSURE_PSI
    End Sub
    Friend Sub ClearRsp()
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_Units = CSensor.EUnits.PRESSURE_PSI
        _Rsp_MaxLOD = 0
        _Rsp_MaxAROD = 0
        _Rsp_MaxRROD = 0
        _Rsp_UnitText = ""
        _Rsp_ConversionCoef = 0
    End Sub
#End Region

#Region "Properties"

    Property Cmd_EnableChannel() As Boolean Implements ICMD_GET_SET_UNITS_CHAN.Cmd_EnableChannel
        Get
            Return (_Cmd_EnableChannel)
        End Get
        Set(ByVal Value As Boolean)
            _Cmd_EnableChannel = Value
        End Set
    End Property
    Property Cmd_Units() As CSensor.EUnits Implements ICMD_GET_SET_UNITS_CHAN.Cmd_Units
        Get
            Return (_Cmd_Units)
        End Get
        Set(ByVal Value As CSensor.EUnits)
            _Cmd_Units = Value
        End Set

    End Property
    ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_SET_UNITS_CHAN.Rsp_StatusIndividual
        Get
            Return (_Rsp_StatusIndividual)
        End Get
    End Property
    ReadOnly Property Rsp_Units() As CSensor.EUnits Implements ICMD_GET_SET_UNITS_CHAN.Rsp_Units
        Get
            Return (_Rsp_Units)
        End Get
    End Property
    ReadOnly Property Rsp_MaxLOD() As Int16 Implements ICMD_GET_SET_UNITS_CHAN.Rsp_MaxLOD
        Get
            Return (_Rsp_MaxLOD)
        End Get
    End Property
    ReadOnly Property Rsp_MaxAROD() As Int16 Implements ICMD_GET_SET_UNITS_CHAN.Rsp_MaxAROD
        Get
            Return (_Rsp_MaxAROD)
        End Get
    End Property
    ReadOnly Property Rsp_MaxRROD() As Int16 Implements ICMD_GET_SET_UNITS_CHAN.Rsp_MaxRROD
        Get
            Return (_Rsp_MaxRROD)
        End Get
    End Property
    ReadOnly Property Rsp_UnitText() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_UNITS_CHAN.Rsp_UnitText
        Get
            Return (_Rsp_UnitText)
        End Get
    End Property

    ReadOnly Property Rsp_ConversionCoef() As Single Implements ICMD_GET_SET_UNITS_CHAN.Rsp_ConversionCoef
        Get
            Return (_Rsp_ConversionCoef)
        End Get
    End Property
#End Region

End Class

End Namespace
