' Builds and decodes the MSP command 0x05 exchange that reads or sets the measure board's
' simulation mode. Callers set the Cmd_ properties, and Pack then fills the inherited Command
' message from them. Once a reply is in the inherited Response object, Parse unpacks it into the
' read-only Rsp_ properties. Cmd_Operation chooses between GET_MODE, which sends only the header,
' and SET_MODE, which adds an eight-byte payload holding the mode, a unit selector and the
' simulated value. Parse clears every response field first; when the reply carries data, it
' decodes the mode, the unit, the value and seven power and high-voltage flags packed into one
' status byte.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.IPAddress

Namespace MSP

''' <summary>
''' Class implements the MSP COMMAND/RESPONSE 0x05, Measurement Simulation Mode.
''' This class/command provides support for setting and retrieving the measure board 
''' simulation mode. The measure board has the ability to simulate all meas third module 
''' plane types in normal operation and can simulate any EVI or EAO configuration
''' when in manufacturing test mode.
''' <seealso cref="ICMD_MEAS_SIM_MODE"></seealso>
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Public Class CMD_MEAS_SIM_MODE : Inherits CCMD : Implements ICMD_MEAS_SIM_MODE

    Public Const ClassId As String = "22D11377-7219-48dd-B01E-54680830B18A"
    Public Const InterfaceId As String = "93A77725-15E6-41b1-89FD-A16365F3B1AC"
    Public Const EventsId As String = "BB2E4F4F-B1AB-4a59-8CE6-33C38C9126A1"

#Region " Command data "
    Private _Cmd_DestAddress As CAddress
    Private _Cmd_Operation As EMeasSimModeOperation
    ''' <summary>
    ''' Not copied into the packet. For SET_MODE, Pack replaces it with the unit selector derived
    ''' from the mode, so a value the caller sets does not survive Pack.
    ''' </summary>
    Private _Cmd_EngUnit As CSensor.EUnits
    Private _Cmd_Mode As CModule.EMeasSimMode
    Private _Cmd_SimValue As Single
#End Region

#Region " Response data "
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    Private _Rsp_Mode As CModule.EMeasSimMode
    Private _Rsp_EngUnit As CSensor.EUnits
    Private _Rsp_SimValue As Single
    ''' <summary>
    ''' Each of the seven flag fields from here down is decoded from one bit of response data byte
    ''' 8.
    ''' </summary>
    Private _Rsp_HighVoltageOnOff As EMeasSimHighVoltageOnOff
    Private _Rsp_HighVoltageOverCurrent As EMeasSimHighVoltageOverCurrent
    Private _Rsp_HighVoltageOffReason As EMeasSimHighVoltageOffReason
    Private _Rsp_LowVoltageToSource As EMeasSimLowVoltageToSource
    Private _Rsp_LowVoltageToMeasure As EMeasSimLowVoltageToMeasure
    Private _Rsp_LowVoltageInternalPower As EMeasSimLowVoltageInternalPower
    Private _Rsp_LowVoltageExternallPower As EMeasSimLowVoltageExternalPower
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
#End Region

    ''' <summary>
    ''' Class default constructor; Call this to instantiate the command class.
    ''' This is the only exposed constructor for this object; Any object that 
    ''' needs to instantiate a command class _must_ use this constructor.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Class copy constructor; Not supported at this time
    ''' </summary>
    Public Sub New(ByVal CopyFrom As CMD_MEAS_SIM_MODE)
        Throw New Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' Initializes all class variables to default values
    ''' </summary>
    Private Sub Init()
        ' Created here before ClearCmd runs, because ClearCmd calls Init on this object and would
        ' fail on Nothing.
        _Cmd_DestAddress = New CAddress

        _TimeoutOverride = 0

        Command.Init()
        Response.Init()

        ' Initialize the Command data members
        ClearCmd()
        ' Initialize the Response data members
        ClearRsp()
    End Sub

    ''' <summary>
    ''' Initializes the Command data members to reasonable
    ''' values; Does not clear Cmd_DestAddress; Should be
    ''' called when instatiated and every time Pack() is called
    ''' </summary>
    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()

        ' Zero is GET_MODE, so a new command reads the mode unless the caller switches it to
        ' SET_MODE.
        _Cmd_Operation = 0
        _Cmd_Mode = CModule.EMeasSimMode.EVI_VOLT_MEAS
        _Cmd_SimValue = 0
        _Cmd_EngUnit = CSensor.EUnits.PRESSURE_inW20C
    End Sub

    ''' <summary>
    ''' Initializes the Response data members to reasonable
    ''' values; Should be called when instantiated and at the
    ''' beginning of Parse()
    ''' </summary>
    Private Sub ClearRsp()
        _Rsp_StatusGeneral = 0
        ' When a reply has no data these defaults remain, so Rsp_Mode reports EVI_VOLT_MEAS even
        ' though the board sent no mode.
        _Rsp_Mode = CModule.EMeasSimMode.EVI_VOLT_MEAS
        _Rsp_EngUnit = 0
        _Rsp_SimValue = 0
        _Rsp_HighVoltageOnOff = 0
        _Rsp_HighVoltageOverCurrent = 0
        _Rsp_HighVoltageOffReason = 0
        _Rsp_LowVoltageToSource = 0
        _Rsp_LowVoltageToMeasure = 0
        _Rsp_LowVoltageInternalPower = 0
        _Rsp_LowVoltageExternallPower = 0
        _Rsp_StatusIndividual = 0
    End Sub

#Region " Interface Methods "
    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.Cmd_DestAddress"/>
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_MEAS_SIM_MODE.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property

    ''' <inheritdoc cref="EMeasSimModeOperation"/>
    Public Property Cmd_Operation() As EMeasSimModeOperation Implements ICMD_MEAS_SIM_MODE.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal value As EMeasSimModeOperation)
            _Cmd_Operation = value
        End Set
    End Property

    ''' <inheritdoc cref="CSensor.EUnits"/>
    Public Property Cmd_EngUnit() As CSensor.EUnits Implements ICMD_MEAS_SIM_MODE.Cmd_EngUnit
        Get
            Return _Cmd_EngUnit
        End Get
        Set(ByVal value As CSensor.EUnits)
            _Cmd_EngUnit = value
        End Set
    End Property

    ''' <inheritdoc cref="CModule.EMeasSimMode"/>
    Public Property Cmd_Mode() As CModule.EMeasSimMode Implements ICMD_MEAS_SIM_MODE.Cmd_Mode
        Get
            Return _Cmd_Mode
        End Get
        Set(ByVal value As CModule.EMeasSimMode)
            _Cmd_Mode = value
        End Set
    End Property

    ''' <summary>
    ''' Sent only for SET_MODE, as a four-byte Single in payload bytes 2 to 5; GET_MODE ignores it.
    ''' </summary>
    public Property Cmd_SimValue As Single Implements ICMD_MEAS_SIM_MODE.Cmd_SimValue
        Get
            Return _Cmd_SimValue
        End Get
        Set(value As Single)
            _Cmd_SimValue = value
        End Set
    End Property

    ''' <inheritdoc cref="CMessage.EStatusGeneral"/>
    public ReadOnly Property Rsp_StatusGeneral As CMessage.EStatusGeneral Implements ICMD_MEAS_SIM_MODE.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

    ''' <inheritdoc cref="CModule.EMeasSimMode"/>
    Public ReadOnly Property Rsp_Mode As CModule.EMeasSimMode Implements ICMD_MEAS_SIM_MODE.Rsp_Mode
        Get
            Return _Rsp_Mode
        End Get
    End Property

    ''' <inheritdoc cref="CSensor.EUnits"/>
    Public ReadOnly Property Rsp_EngUnit As CSensor.EUnits Implements ICMD_MEAS_SIM_MODE.Rsp_EngUnit
        Get
            Return _Rsp_EngUnit
        End Get
    End Property

    ''' <summary>
    ''' Decoded from response data bytes 4 to 7, and stays 0 when the reply has no data.
    ''' </summary>
    Public ReadOnly Property Rsp_SimValue As Single Implements ICMD_MEAS_SIM_MODE.Rsp_SimValue
        Get
            Return _Rsp_SimValue
        End Get
    End Property

    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.EMeasSimHighVoltageOnOff"/>
    public ReadOnly Property Rsp_HighVoltageOnOff As EMeasSimHighVoltageOnOff Implements ICMD_MEAS_SIM_MODE.Rsp_HighVoltageOnOff
        Get
            Return _Rsp_HighVoltageOnOff
        End Get
    End Property

    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.EMeasSimHighVoltageOverCurrent"/>
    public ReadOnly Property Rsp_HighVoltageOverCurrent As EMeasSimHighVoltageOverCurrent Implements ICMD_MEAS_SIM_MODE.Rsp_HighVoltageOverCurrent
        Get
            Return _Rsp_HighVoltageOverCurrent
        End Get
    End Property

    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.EMeasSimHighVoltageOffReason"/>
    public ReadOnly Property Rsp_HighVoltageOffReason As EMeasSimHighVoltageOffReason Implements ICMD_MEAS_SIM_MODE.Rsp_HighVoltageOffReason
        Get
            Return _Rsp_HighVoltageOffReason
        End Get
    End Property

    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.EMeasSimLowVoltageToSource"/>
    public ReadOnly Property Rsp_LowVoltageToSource As EMeasSimLowVoltageToSource Implements ICMD_MEAS_SIM_MODE.Rsp_LowVoltageToSource
        Get
            Return _Rsp_LowVoltageToSource
        End Get
    End Property

    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.EMeasSimLowVoltageToMeasure"/>
    public ReadOnly Property Rsp_LowVoltageToMeasure As EMeasSimLowVoltageToMeasure Implements ICMD_MEAS_SIM_MODE.Rsp_LowVoltageToMeasure
        Get
            Return _Rsp_LowVoltageToMeasure
        End Get
    End Property

    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.EMeasSimLowVoltageInternalPower"/>
    public ReadOnly Property Rsp_LowVoltageInternalPower As EMeasSimLowVoltageInternalPower Implements ICMD_MEAS_SIM_MODE.Rsp_LowVoltageInternalPower
        Get
            Return _Rsp_LowVoltageInternalPower
        End Get
    End Property

    ''' <inheritdoc cref="CMD_MEAS_SIM_MODE.EMeasSimLowVoltageExternalPower"/>
    public ReadOnly Property Rsp_LowVoltageExternallPower As EMeasSimLowVoltageExternalPower Implements ICMD_MEAS_SIM_MODE.Rsp_LowVoltageExternallPower
        Get
            Return _Rsp_LowVoltageExternallPower
        End Get
    End Property

    ''' <inheritdoc cref="CMessage.EStatusIndividual"/>
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_MEAS_SIM_MODE.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property

#End Region

    ''' <inheritdoc cref="CCMD.Pack()"/>
    Friend Overrides Sub Pack()

        ' Initialize the Command
        Command.Init()

        ' Pack header into Command object
        Command.Preamble1 = CMessage.EPreamble1.COMMAND
        ' Extended addressing here matches the extended source and destination bytes set at the
        ' end of Pack.
        Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
        Command.Length = 0
        Command.SrceAddress = 240
        ' DestAddress can always be set as it's primary purpose
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress
        ' 0x05 selects this command, and Command2 then tells the board whether to read or write.
        Command._Command1 = &H5s
        ' Carries GET_MODE (0x00) or SET_MODE (0x80) unchanged from the caller.
        Command.Command2 = _Cmd_Operation
        Command.Command3 = 0
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0

        ' GET_MODE assigns no payload here, so its request carries only the header fields set
        ' above on top of whatever Command.Init left.
        If _Cmd_Operation = EMeasSimModeOperation.SET_MODE Then
            ' Fixed eight-byte layout: byte 0 is the mode, byte 1 the unit selector, bytes 2 to 5
            ' the simulated value, and bytes 6 and 7 zero. The initializer zeroes every byte
            ' first.
            Command.Data = New Byte() {0, 0, 0, 0, 0, 0, 0, 0}
            Command.Data(0) = _Cmd_Mode

            ' Voltage modes put 1 in byte 1 and current modes put 0. Select Case runs only the
            ' first matching Case, and a mode listed in none of them keeps the 0 from the
            ' initializer. For example, EVI_24_VOLT_LOOP sends 1 and EVI_CURRENT_SINK sends 0.
            Select Case _Cmd_Mode
                Case CModule.EMeasSimMode.EVI_VOLT_MEAS, CModule.EMeasSimMode.EVI_24_VOLT_LOOP, CModule.EMeasSimMode.EVI_VOLT_SOURCE
                    Command.Data(1) = 1
                Case CModule.EMeasSimMode.EVI_VOLT_SOURCE
                    Command.Data(1) = 1
                Case CModule.EMeasSimMode.EVI_CURRENT_MEAS, CModule.EMeasSimMode.EAO_2_WIRE_CURRENT_SINK, CModule.EMeasSimMode.EVI_CURRENT_SOURCE
                    Command.Data(1) = 0
                Case CModule.EMeasSimMode.EAO_2_WIRE_CURRENT_SINK, CModule.EMeasSimMode.EVI_CURRENT_SINK
                    Command.Data(1) = 0
            End Select

            ' The selector byte is cast back into the units enum, so after Pack, Cmd_EngUnit holds
            ' the member whose value is 0 or 1, whatever the caller set.
            _Cmd_EngUnit = Command.Data(1)

            Dim destData(4) As Byte
            ' GetBytes returns a four-byte IEEE 754 array in the host's byte order; on a
            ' little-endian host, 1.0 becomes 00 00 80 3F.
            destData = BitConverter.GetBytes(_Cmd_SimValue)

            ' Copies the four value bytes into payload positions 2 to 5.
            For ii As Integer = 0 To 3
                Command.Data(2 + ii) = destData(ii)
            Next
            Command.Data(6) = 0
            Command.Data(7) = 0
        End If

        ' The source is 240 both in the short header address and in all three extended source
        ' bytes.
        Command.ExtendedSrce = New Byte() {240, 240, 240}
        ' The destination comes from the same CAddress twice: NetworkAddress for the short header
        ' field and FullAddress for the extended bytes, so setting Cmd_DestAddress drives both.
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
    End Sub

    ''' <inheritdoc cref="CCmd.Parse()"/>
    Friend Overrides Sub Parse()
        Dim temp As Byte = 0

        ' Clearing first stops values from an earlier reply from surviving into this one when the
        ' new reply is shorter or carries no data.
        ClearRsp()

        ' Retrieve the overall Response status from the Response object
        _Rsp_StatusGeneral = Response.Status

        ' Get the rest of the Response data only if the Response carries data
        If Response.Length = 0 Then
            ' With no data, only Rsp_StatusGeneral is set, and every other Rsp_ property keeps its
            ' ClearRsp default.
            Exit Sub
        End If

        ' First byte of data is always the Response-individual status
        _Rsp_StatusIndividual = Response.Data(0)
        ' Data byte 1 is not read. Any reply with data must hold at least nine bytes, indexes 0 to
        ' 8, or these reads throw.
        _Rsp_Mode = Response.Data(2)
        _Rsp_EngUnit = Response.Data(3)
        ' ToSingle reads bytes 4 to 7 in host byte order, the same order Pack uses for the value
        ' it sends.
        _Rsp_SimValue = BitConverter.ToSingle(Response.Data, 4)

        ' Byte 8 packs seven flags: 0x40 high voltage on, 0x20 overcurrent tripped, 0x10 off for
        ' lack of power, 0x08 and 0x04 enough low voltage to source and to measure, and 0x02 and
        ' 0x01 internal and external power available; 0x80 is ignored. For example, 0x4B gives
        ' HV_ON, NOT_TRIPPED, CONTROLLED_BY_COMMAND, source sufficient, measure insufficient and
        ' both power sources available.
        temp = (Response.Data(8) And &H40s)
        If temp = 0 Then
            _Rsp_HighVoltageOnOff = EMeasSimHighVoltageOnOff.HV_OFF
        Else
            _Rsp_HighVoltageOnOff = EMeasSimHighVoltageOnOff.HV_ON
        End If

        temp = (Response.Data(8) And &H20s)
        If temp = 0 Then
            _Rsp_HighVoltageOverCurrent = EMeasSimHighVoltageOverCurrent.NOT_TRIPPED
        Else
            _Rsp_HighVoltageOverCurrent = EMeasSimHighVoltageOverCurrent.TRIPPED
        End If

        temp = (Response.Data(8) And &H10s)
        If temp = 0 Then
            _Rsp_HighVoltageOffReason = EMeasSimHighVoltageOffReason.CONTROLLED_BY_COMMAND
        Else
            _Rsp_HighVoltageOffReason = EMeasSimHighVoltageOffReason.NO_POWER_AVAILABLE
        End If

        temp = (Response.Data(8) And &H8s)
        If temp = 0 Then
            _Rsp_LowVoltageToSource = EMeasSimLowVoltageToSource.INSUFFICIENT_POWER
        Else
            _Rsp_LowVoltageToSource = EMeasSimLowVoltageToSource.SUFFICIENT_POWER
        End If

        temp = (Response.Data(8) And &H4s)
        If temp = 0 Then
            _Rsp_LowVoltageToMeasure = EMeasSimLowVoltageToMeasure.INSUFFICIENT_POWER
        Else
            _Rsp_LowVoltageToMeasure = EMeasSimLowVoltageToMeasure.SUFFICIENT_POWER
        End If

        temp = (Response.Data(8) And &H2s)
        If temp = 0 Then
            _Rsp_LowVoltageInternalPower = EMeasSimLowVoltageInternalPower.NOT_AVAILABLE
        Else
            _Rsp_LowVoltageInternalPower = EMeasSimLowVoltageInternalPower.AVAILABLE
        End If

        temp = (Response.Data(8) And &H1s)
        If temp = 0 Then
            _Rsp_LowVoltageExternallPower = EMeasSimLowVoltageExternalPower.NOT_AVAILABLE
        Else
            _Rsp_LowVoltageExternallPower = EMeasSimLowVoltageExternalPower.AVAILABLE
        End If
    End Sub

    ''' <summary>
    ''' These enums hold 0 or 1 rather than the bit masks; Parse maps each masked bit of data byte 8
    ''' onto them.
    ''' </summary>
    Public Enum EMeasSimHighVoltageOffReason
        CONTROLLED_BY_COMMAND = &H0
        NO_POWER_AVAILABLE = 1
    End Enum

    Public Enum EMeasSimHighVoltageOnOff
        HV_OFF = &H0
        HV_ON = 1
    End Enum

    Public Enum EMeasSimHighVoltageOverCurrent
        NOT_TRIPPED = &H0
        TRIPPED = 1
    End Enum

    Public Enum EMeasSimLowVoltageExternalPower
        NOT_AVAILABLE = &H0
        AVAILABLE = 1
    End Enum

    Public Enum EMeasSimLowVoltageInternalPower
        NOT_AVAILABLE = &H0
        AVAILABLE = 1
    End Enum

    Public Enum EMeasSimLowVoltageToMeasure
        INSUFFICIENT_POWER = &H0
        SUFFICIENT_POWER = 1
    End Enum

    Public Enum EMeasSimLowVoltageToSource
        INSUFFICIENT_POWER = &H0
        SUFFICIENT_POWER = 1
    End Enum

    ''' <summary>
    ''' Specifies whether to request the current simulation mode or set the 
    ''' simulation mode. 
    ''' </summary>
    Public Enum EMeasSimModeOperation
        GET_MODE = &H0
        ''' <summary>
        ''' Pack compares Cmd_Operation with this value to decide whether to build the payload, and
        ''' sends the operation as Command2.
        ''' </summary>
        SET_MODE = &H80
    End Enum

End Class

End Namespace
