Imports System.Runtime.InteropServices
Imports System.Text

Namespace MSP
''' <summary>
''' Gets or sets a module's real-time clock. Pack builds the request from the Cmd fields and Parse
''' fills the Rsp fields from the reply. Only SET_RTCLOCK carries a data payload.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> <ComVisible(True)> Public Class CMD_GET_SET_RTCLOCK
    Inherits CCMD
    Implements ICMD_GET_SET_RTCLOCK
    Public Const ClassId As String = "7F846F29-98A5-4bd3-B449-F69AEDCBDB2F"
    Public Const InterfaceId As String = "C2AECB36-CC6F-4568-89E9-6A8BA05D5974"
    Public Const EventsId As String = "2F010D70-D9C3-4c3b-9A9F-EBF53F0AC891"

#Region "Fields"
    Private _Cmd_DestAddress As CAddress
    Private _Cmd_Operation As EGetSetRTClockOperation
    Private _Cmd_Month As CModule.EClockMonth
    Private _Cmd_Day As Byte
    Private _Cmd_Year As UInt16
    Private _Cmd_Hour As Byte
    Private _Cmd_Minute As Byte
    Private _Cmd_Second As Byte
    ''' <summary>Response to one or more commands.</summary>
    ''' <remarks>The primary responsibility of this status is to communicate communications status (if a requested command was received or not).</remarks>
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
    ''' <summary>Response to individual command failures</summary>
    ''' <remarks>The primary responsibility of this status is to communicate runtime success or errors without interfering with communications status. (If there is an error in the communications status then the runtime status may not be valid.)</remarks>
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Private _Rsp_DateTime As DateTime
    Private _Rsp_Month As CModule.EClockMonth
    Private _Rsp_Day As Byte
    Private _Rsp_Year As UInt16
    Private _Rsp_Hour As Byte
    Private _Rsp_Minute As Byte
    Private _Rsp_Second As Byte
#End Region

#Region "Construction / Initialization"
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_GET_SET_RTCLOCK)
        Throw New Exception("Copy construction not fully implemented.")
    End Sub

    Private Sub Init()
        _Cmd_DestAddress = New CAddress
        _TimeoutOverride = 0
        Command.Init()
        Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub
    ''' <summary>
    ''' Resets the request to a clock read. Day, month, year and time of day come from the local
    ''' clock. Reading Cmd_DateTime right after clearing therefore gives today's date and time.
    ''' </summary>
    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_Operation = EGetSetRTClockOperation.GET_RTCLOCK
        _Cmd_Month = Month(Now)
        _Cmd_Day = Day(Now)
        _Cmd_Year = Year(Now)
        _Cmd_Hour = Hour(Now)
        _Cmd_Minute = Minute(Now)
        _Cmd_Second = Second(Now)

    End Sub
    ''' <summary>
    ''' These defaults form 1 JAN 1990 00:00:00, so Rsp_DateTime can be built before any Parse or
    ''' after a reply with no data.
    ''' </summary>
    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_Month = CModule.EClockMonth.JAN
        _Rsp_Day = 1
        _Rsp_Year = 1990
        _Rsp_Hour = 0
        _Rsp_Minute = 0
        _Rsp_Second = 0
    End Sub
#End Region

#Region "Properties"
    ''' <summary>The General Address of the destination module to query.</summary>
    ''' <remarks>See class CAddress for address format information.</remarks>
    Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_RTCLOCK.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property

    Property Cmd_Operation() As EGetSetRTClockOperation Implements ICMD_GET_SET_RTCLOCK.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal value As EGetSetRTClockOperation)
            _Cmd_Operation = value
        End Set
    End Property

    'OBSOLETE
    'Note: This field can be derived from the Date and set with the CmdDate property
    Property Cmd_Month() As CModule.EClockMonth Implements ICMD_GET_SET_RTCLOCK.Cmd_Month
        Get
            Return _Cmd_Month
        End Get
        Set(ByVal value As CModule.EClockMonth)
            _Cmd_Month = value
        End Set
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the CmdDate property
    Property Cmd_Day() As Byte Implements ICMD_GET_SET_RTCLOCK.Cmd_Day
        Get
            Return _Cmd_Day
        End Get
        Set(ByVal value As Byte)
            ' Only 1 to 31 is checked, whatever the month. A day that does not exist in the stored
            ' month, such as 30 with February, is accepted here and makes Cmd_DateTime throw when
            ' read.
            If value <= 31 And value >= 1 Then
                _Cmd_Day = value
            Else
                Throw New ArgumentException("Day value out of range, must be between 1 and 31")
            End If
        End Set
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the CmdDate property
    Property Cmd_Year() As Integer Implements ICMD_GET_SET_RTCLOCK.Cmd_Year
        Get
            Return _Cmd_Year
        End Get
        Set(ByVal value As Integer)
            ' 0 to 65535 is what the UInt16 field holds. DateTime only accepts years 1 to 9999, so
            ' a value outside that range is stored and packed but makes Cmd_DateTime throw.
            If value < 0 Or value > 65535 Then
                Throw New ArgumentException("Year value out of range, must be an integer value between 0 and 65535")
            End If
            _Cmd_Year = value
        End Set
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the CmdDate property
    Property Cmd_Hour() As Byte Implements ICMD_GET_SET_RTCLOCK.Cmd_Hour
        Get
            Return _Cmd_Hour
        End Get
        Set(ByVal value As Byte)
            If value >= 0 And value < 24 Then
                _Cmd_Hour = value
            Else
                Throw New ArgumentException("Hour value out of range, must be between 0 and 23")
            End If
        End Set
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the CmdDate property
    Property Cmd_Minute() As Byte Implements ICMD_GET_SET_RTCLOCK.Cmd_Minute
        Get
            Return _Cmd_Minute
        End Get
        Set(ByVal value As Byte)
            If value >= 0 And value < 60 Then
                _Cmd_Minute = value
            Else
                Throw New ArgumentException("Minute value out of range, must be between 0 and 59")
            End If
        End Set
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the CmdDate property
    Property Cmd_Second() As Byte Implements ICMD_GET_SET_RTCLOCK.Cmd_Second
        Get
            Return _Cmd_Second
        End Get
        Set(ByVal value As Byte)
            If value >= 0 And value < 60 Then
                _Cmd_Second = value
            Else
                Throw New ArgumentException("Second value out of range, must be between 0 and 59")
            End If
        End Set
    End Property
    Public Property Cmd_DateTime() As DateTime Implements ICMD_GET_SET_RTCLOCK.Cmd_DateTime
        Get
            ' An hour of 24 or more becomes 0 on the same date, not midnight of the next day. The
            ' month enum is passed as the month number.
            If _Cmd_Hour >= 24 Then
                Dim MidnightBug As Integer
                MidnightBug = 0  'Solves midnight bug on 2 digit input 24
                Return (New DateTime(_Cmd_Year, _Cmd_Month, _Cmd_Day, MidnightBug, _Cmd_Minute, _Cmd_Second))
            Else
                Return (New DateTime(_Cmd_Year, _Cmd_Month, _Cmd_Day, _Cmd_Hour, _Cmd_Minute, _Cmd_Second))
            End If
        End Get
        Set(ByVal value As DateTime)
            ' Milliseconds and Kind are dropped. The year always fits the UInt16 field because
            ' DateTime years run from 1 to 9999.
            _Cmd_Year = Year(value)
            _Cmd_Month = Month(value)
            _Cmd_Day = Day(value)
            _Cmd_Hour = Hour(value)
            _Cmd_Minute = Minute(value)
            _Cmd_Second = Second(value)
        End Set
    End Property

    ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_RTCLOCK.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property
    ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_SET_RTCLOCK.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    ReadOnly Property Rsp_DateTime() As DateTime Implements ICMD_GET_SET_RTCLOCK.Rsp_DateTime
        Get
            ' These parts come straight from the module with no range checks. An hour of 24 or
            ' more reads as 0 on the same date; any other out-of-range part makes the DateTime
            ' constructor throw ArgumentOutOfRangeException.
            If _Rsp_Hour >= 24 Then
                Dim MidnightBug As Integer
                MidnightBug = 0
                Return (New DateTime(_Rsp_Year, _Rsp_Month, _Rsp_Day, MidnightBug, _Rsp_Minute, _Rsp_Second))
            Else
                Return (New DateTime(_Rsp_Year, _Rsp_Month, _Rsp_Day, _Rsp_Hour, _Rsp_Minute, _Rsp_Second))
            End If

        End Get
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the RspDate property
    ReadOnly Property Rsp_Month() As CModule.EClockMonth Implements ICMD_GET_SET_RTCLOCK.Rsp_Month
        Get
            Return _Rsp_Month
        End Get
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the RspDate property
    ReadOnly Property Rsp_Day() As Byte Implements ICMD_GET_SET_RTCLOCK.Rsp_Day
        Get
            Return _Rsp_Day
        End Get
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the RspDate property
    ReadOnly Property Rsp_Year() As Integer Implements ICMD_GET_SET_RTCLOCK.Rsp_Year
        Get
            Return _Rsp_Year
        End Get
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the RspDate property
    ReadOnly Property Rsp_Hour() As Byte Implements ICMD_GET_SET_RTCLOCK.Rsp_Hour
        Get
            Return _Rsp_Hour
        End Get
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the RspDate property
    ReadOnly Property Rsp_Minute() As Byte Implements ICMD_GET_SET_RTCLOCK.Rsp_Minute
        Get
            Return _Rsp_Minute
        End Get
    End Property
    'OBSOLETE
    'Note: This field can be derived from the Date and set with the RspDate property
    ReadOnly Property Rsp_Second() As Byte Implements ICMD_GET_SET_RTCLOCK.Rsp_Second
        Get
            Return _Rsp_Second
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Pack writes the operation as the message's Command2; SET_RTCLOCK also adds the date and time.
    ''' </summary>
    Enum EGetSetRTClockOperation
        GET_RTCLOCK = &H0
        SET_RTCLOCK = &H80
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
        Command._Command1 = 7
        Command.Command2 = _Cmd_Operation
        Command.Command3 = 0
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0
        'Command.ExtendedDest  = [filled in by Initalize call below]
        'Command.CheckSum      = [filled in later in final packing]
        If _Cmd_Operation = EGetSetRTClockOperation.SET_RTCLOCK Then
            ' Ten-byte payload. The Nothing entries are zero bytes, and bytes 7 to 9 go out as
            ' zero. GET_RTCLOCK leaves Data as Command.Init set it.
            Command.Data = New Byte() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
            ' BitConverter uses host byte order; on a little-endian host year 1990 (&H07C6) is
            ' sent as &HC6, &H07.
            Command.Data(0) = BitConverter.GetBytes(_Cmd_Year)(0)
            Command.Data(1) = BitConverter.GetBytes(_Cmd_Year)(1)
            Command.Data(2) = _Cmd_Month
            Command.Data(3) = _Cmd_Day
            Command.Data(4) = _Cmd_Hour
            Command.Data(5) = _Cmd_Minute
            Command.Data(6) = _Cmd_Second
            'Command.Data(7) = North American time zone settings (USB Only)
            'Command.Data(8) = [Time since last check adjustment]
            'Command.Data(9) = [Time settings]
        End If
        Command.ExtendedSrce = New Byte() {240, 240, 240}
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)  'Easy, leave it up to the Initialize method of the CAddress class.

    End Sub

    Friend Overrides Sub Parse()
        ' Clearing first means a reply with no data leaves the defaults rather than values from an
        ' earlier exchange. In that case the individual status stays GOOD.
        ClearRsp()
        _Rsp_StatusGeneral = Response.Status
        If Response.Length <> 0 Then
            _Rsp_StatusIndividual = Response.Data(0)
            ' The reply layout differs from the request. Byte 0 is the individual status and byte
            ' 1 is skipped. The year is at bytes 2 and 3, and month, day, hour, minute and second
            ' are at 4 to 8. Data shorter than 9 bytes throws.
            _Rsp_Year = BitConverter.ToUInt16(Response.Data, 2)
            _Rsp_Month = Response.Data(4)
            _Rsp_Day = Response.Data(5)
            _Rsp_Hour = Response.Data(6)
            _Rsp_Minute = Response.Data(7)
            _Rsp_Second = Response.Data(8)
        End If
    End Sub
#End Region
End Class


End Namespace
