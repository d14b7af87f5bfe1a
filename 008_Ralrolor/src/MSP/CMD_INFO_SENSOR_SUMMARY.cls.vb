' Carries a sensor summary query for one channel and its decoded reply, exposed to COM through
' properties. Callers set Cmd_CMSChan and Cmd_Mode, Pack turns them into a two-byte payload, and
' Unpack later fills the Friend response fields from a fixed-layout reply of at least 44 bytes.
' Init calls ClearCmd then ClearRsp, so a new object queries channel 1 in EVI_VOLT_MEAS mode and
' reports default response values until Unpack runs. Text comes from Communicator.ToAnsiStr,
' limits and the conversion factor from BitConverter.ToSingle, and three signed one-byte values
' are rebuilt from raw bytes.
Imports System.Runtime.InteropServices

Namespace MSP
<ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_INFO_SENSOR_SUMMARY
    Implements ICMD_INFO_SENSOR_SUMMARY

#Region " Constants "
    ''' <summary>
    ''' GUID-format identifier strings for the class, its interface and its events; nothing in this
    ''' class reads them.
    ''' </summary>
    Public Const ClassId As String = "8AAC710C-3949-4c07-BAB1-4114423D90FE"
    Public Const InterfaceId As String = "998ED148-33EC-4c23-B52D-1DDC3FCC4B45"
    Public Const EventsId As String = "459D75F6-1013-4a8c-A8A8-3CC72BE73B89"
#End Region

    '*********************************************************************************
    'CREATION INFORMATION:
    '
    'Message Name:  CMD_INFO_SENSOR_SUMMARY
    'Version:       1.2.3.37
    'Purpose:       This command instructs the module to return a "Summary" of sensor 
    '               basic information for a sensor attached to a particular channel. 
    '               It has signifigantly fewer settings compared to CMD_INFO_SENSOR. 
    '               The command is also tolorant of invalid sensor settings allowing a 
    '               user to return the settings without regard to configuration errors. 
    '               This command should be used to get sensor info only. 
    '
    'GROUP:         5 = INFORMATION QUERY
    'INDEX:         7 (7 = Query)
    'APPLICABLE TO:                    PIC
    'ATTRIBUTES FOR EACH COMMAND
    '               *****************3  =  ERASABLE, 
    'ATTRIBUTES FOR EACH RESPONSE
    '               P          ******1  =  POLLABLE, 
    '               A               *2  =  ASSEMBLE, 
    '*********************************************************************************



#Region " Class Variables "
    'Command Elements:
    Friend _Cmd_CMSChan As CSensor.ECMSChannel
    ''' <summary>
    ''' Pack sends both command fields as single bytes, so their enum values must lie in 0 to 255.
    ''' </summary>
    Friend _Cmd_Mode As CModule.EMeasSimMode

    'Response Elements:
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Friend _Rsp_CMSChan As CSensor.ECMSChannel
    Friend _Rsp_Mode As CModule.EMeasSimMode
    Friend _Rsp_SensorSN As String
    Friend _Rsp_NativeUnits As CSensor.EUnits
    Friend _Rsp_SplashUnits As CSensor.EUnits
    Friend _Rsp_LSL As Single
    Friend _Rsp_USL As Single
    ''' <summary>
    ''' Stored as SByte after Unpack reinterprets the raw byte as signed. The properties widen these
    ''' values to Short without changing them.
    ''' </summary>
    Friend _Rsp_MaxLoD As SByte
    Friend _Rsp_MaxARoD As SByte
    Friend _Rsp_MaxRRoD As SByte
    Friend _Rsp_ShortText As String
    Friend _Rsp_Conversion As Single

#End Region
    ''********************************************************************************
    'Cmd_XXXXX Properties:
    Public Property Cmd_CMSChan() As CSensor.ECMSChannel Implements ICMD_INFO_SENSOR_SUMMARY.Cmd_CMSChan
        Get
            Return _Cmd_CMSChan
        End Get
        Set(ByVal Value As CSensor.ECMSChannel)
            ' Stores any enum value without a range check; an out-of-range value only fails later,
            ' when Pack narrows it to a byte.
            _Cmd_CMSChan = Value
        End Set
    End Property
    Public Property Cmd_Mode() As CModule.EMeasSimMode Implements ICMD_INFO_SENSOR_SUMMARY.Cmd_Mode
        Get
            Return _Cmd_Mode
        End Get
        Set(ByVal Value As CModule.EMeasSimMode)
            _Cmd_Mode = Value
        End Set
    End Property

    '********************************************************************************
    'Rsp_XXXXX Properties 

#Region " Contructors "
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_INFO_SENSOR_SUMMARY)
        'Copy constructor lowers efficiency.  May be allowed during debug.
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub
    Friend Sub Init()
        ClearCmd()
        ClearRsp()
    End Sub

    Friend Sub ClearCmd()
        ' These defaults mean an object sent without setting any property queries channel 1 in
        ' EVI_VOLT_MEAS mode.
        _Cmd_CMSChan = CSensor.ECMSChannel.CHANNEL_1
        _Cmd_Mode = CModule.EMeasSimMode.EVI_VOLT_MEAS
    End Sub

    ''' <summary>
    ''' Channel and mode defaults match the command defaults, with GOOD status, PSI units and zero
    ''' for the numbers. A default GOOD therefore looks the same as a reported one until Unpack
    ''' runs.
    ''' </summary>
    Friend Sub ClearRsp()
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_CMSChan = CSensor.ECMSChannel.CHANNEL_1
        _Rsp_Mode = CModule.EMeasSimMode.EVI_VOLT_MEAS
        _Rsp_SensorSN = ""
        _Rsp_NativeUnits = CSensor.EUnits.PRESSURE_PSI
        _Rsp_SplashUnits = CSensor.EUnits.PRESSURE_PSI
        _Rsp_LSL = 0
        _Rsp_USL = 0
        _Rsp_MaxLoD = 0
        _Rsp_MaxARoD = 0
        _Rsp_MaxRRoD = 0
        _Rsp_ShortText = ""
        _Rsp_Conversion = 0
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_CMSChan() As CSensor.ECMSChannel Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_CMSChan
        Get
            Return _Rsp_CMSChan
        End Get
    End Property
    Public ReadOnly Property Rsp_Mode() As CModule.EMeasSimMode Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_Mode
        Get
            Return _Rsp_Mode
        End Get
    End Property
    Public ReadOnly Property Rsp_SensorSN() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_SensorSN
        Get
            Return _Rsp_SensorSN
        End Get
    End Property
    Public ReadOnly Property Rsp_NativeUnits() As CSensor.EUnits Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_NativeUnits
        Get
            Return _Rsp_NativeUnits
        End Get
    End Property
    Public ReadOnly Property Rsp_SplashUnits() As CSensor.EUnits Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_SplashUnits
        Get
            Return _Rsp_SplashUnits
        End Get
    End Property
    Public ReadOnly Property Rsp_LSL() As Single Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_LSL
        Get
            Return _Rsp_LSL
        End Get
    End Property
    Public ReadOnly Property Rsp_USL() As Single Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_USL
        Get
            Return _Rsp_USL
        End Get
    End Property
    ''' <summary>
    ''' Returns Short rather than SByte, but the value still lies in -128 to 127.
    ''' </summary>
    Public ReadOnly Property Rsp_MaxLoD() As Short Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_MaxLoD
        Get
            Return _Rsp_MaxLoD
        End Get
    End Property
    Public ReadOnly Property Rsp_MaxARoD() As Short Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_MaxARoD
        Get
            Return _Rsp_MaxARoD
        End Get
    End Property
    Public ReadOnly Property Rsp_MaxRRoD() As Short Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_MaxRRoD
        Get
            Return _Rsp_MaxRRoD
        End Get
    End Property
    Public ReadOnly Property Rsp_ShortText() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_ShortText
        Get
            Return _Rsp_ShortText
        End Get
    End Property
    Public ReadOnly Property Rsp_Conversion() As Single Implements ICMD_INFO_SENSOR_SUMMARY.Rsp_Conversion
        Get
            Return _Rsp_Conversion
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Produces exactly two bytes: the channel at index 0 and the mode at index 1. Assigning an
    ''' enum to a Byte element is a checked narrowing conversion under VB's default overflow
    ''' checking, so a value outside 0 to 255 throws OverflowException instead of wrapping.
    ''' </summary>
    <ComVisible(False)> _
    Friend Function Pack() As Byte()
        Dim CnvtBytes(1) As Byte
        '
        '            'Command     Parameter                    Type           Units  Bytes  Payload Index        [  ]
        '            'Query       Command Parameter                      Type       Units  Bytes  Payload Index        [  ]
        '            Byte                                   Byte              1      0                    [0]
        '            Byte                                   Byte              1      1                    [1]

        CnvtBytes(0) = _Cmd_CMSChan                             'Byte
        CnvtBytes(1) = _Cmd_Mode                                'Byte
        Return CnvtBytes
    End Function

    ''' <summary>
    ''' Needs at least 44 bytes, because the conversion factor is read from bytes 40 to 43. Going by
    ''' the offsets and lengths passed, nothing is read at 1, 16, 19, 31 or 39. Fields are assigned
    ''' in payload order, so a short array throws part-way with the earlier fields already replaced.
    ''' </summary>
    Friend Sub Unpack(ByVal payload As Byte())
        Dim CnvtBytes(3) As Byte
        'Query       Command Parameter                      Type       Units  Bytes  Payload Index        [  ]
        '
        '            Byte                                   Byte              1      0                    [0]
        '            Byte                                   Byte              1      2                    [2]
        '            Byte                                   Byte              1      3                    [3]
        '            ByteString                             String            12     4                    [4:11]
        '            Byte                                   Byte              1      17                   [18]
        '            Byte                                   Byte              1      18                   [19]
        '            Single                                 Single            4      20                   [21:24]
        '            Single                                 Single            4      24                   [25:28]
        '            SByte                                  SByte            1      28                   [29]
        '            SByte                                  SByte            1      29                   [30]
        '            SByte                                  SByte            1      30                   [31]
        '            ByteString                             String            7      32                   [33:39]
        '            Single                                 Single            4      40                   [41:44]

        _Rsp_StatusIndividual = payload(0)                                                  'Byte
        ' Channel and mode come back at indexes 2 and 3 and are stored without any check that they
        ' match what Pack sent.
        _Rsp_CMSChan = payload(2)                                                           'Byte
        _Rsp_Mode = payload(3)                                                              'Byte
        ' The sensor serial is taken from offset 4 with length 12. The native units byte follows
        ' at 17 rather than 16.
        _Rsp_SensorSN = Communicator.ToAnsiStr(payload, 4, 12)                              'ByteString
        _Rsp_NativeUnits = payload(17)                                                      'Byte
        _Rsp_SplashUnits = payload(18)                                                      'Byte
        ' The lower and upper limits are four-byte floats at 20 to 23 and 24 to 27, read in host
        ' byte order.
        _Rsp_LSL = BitConverter.ToSingle(payload, 20)                                       'Single
        _Rsp_USL = BitConverter.ToSingle(payload, 24)                                       'Single
        ' Reinterprets the byte as two's-complement signed: flipping bit 7 and subtracting 128
        ' leaves 0 to 127 unchanged and maps 128 to 255 onto -128 to -1. For example, 200 Xor 128
        ' is 72, and 72 - 128 is -56, which equals 200 - 256; an input of 5 gives 133 - 128 = 5.
        ' The result always fits an SByte, so CSByte cannot overflow.
        _Rsp_MaxLoD = CSByte((CInt(payload(28)) Xor 128) - 128)                             'SByte
        _Rsp_MaxARoD = CSByte((CInt(payload(29)) Xor 128) - 128)                            'SByte
        _Rsp_MaxRRoD = CSByte((CInt(payload(30)) Xor 128) - 128)                            'SByte
        ' The short text is taken from offset 32 with length 7.
        _Rsp_ShortText = Communicator.ToAnsiStr(payload, 32, 7)                             'ByteString
        ' The conversion factor occupies bytes 40 to 43, the highest bytes this method reads.
        _Rsp_Conversion = BitConverter.ToSingle(payload, 40)                                'Single


    End Sub

#End Region

End Class
End Namespace
