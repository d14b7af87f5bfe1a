' Holds the decoded reply to a module summary query and exposes it to COM clients through
' read-only properties. Construction runs Init, which calls ClearCmd and then ClearRsp, so every
' response field starts from a known default. Pack returns an empty byte array because the query
' carries no parameters. Unpack copies a fixed-layout reply payload into the Friend fields: text
' through Communicator.ToAnsiStr at fixed offsets and lengths, limits through
' BitConverter.ToSingle, and status and units straight from single bytes. Until Unpack has run,
' every property returns the ClearRsp default.
Imports System.Runtime.InteropServices


Namespace MSP
<ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_INFO_MODULE_BASIC_SUMMARY
    Implements ICMD_INFO_MODULE_BASIC_SUMMARY

#Region " Constants "
    ''' <summary>
    ''' GUID-format identifier strings for the class, its interface and its events; they are public
    ''' constants and nothing in this class reads them.
    ''' </summary>
    Public Const ClassId As String = "E8B46BAD-950C-4e96-8574-199921273910"
    Public Const InterfaceId As String = "EB22433A-1B51-416c-BA96-9A64448A59F4"
    Public Const EventsId As String = "70627C04-3248-4b34-9056-5169956FCA50"
#End Region

    '*********************************************************************************
    'CREATION INFORMATION:
    '
    'Message Name:  CMD_INFO_MODULE_BASIC_SUMMARY
    'Version:       1.2.3.38
    'Purpose:       This command instructs the module to return a "Summary" of module 
    '               and sensor basic information. It has signifigantly fewer settings 
    '               compared to CMD_INFO_MODULE. The command is also tolorant of 
    '               invalid module and sensor settings allowing a user to return the 
    '               settings without regard to configuration errors. This command 
    '               should be used to get module info only. 
    '
    'GROUP:         5 = INFORMATION QUERY
    'INDEX:         1 (1 = Query)
    'APPLICABLE TO:                 APPLICATION
    'ATTRIBUTES FOR EACH COMMAND
    '               *****************3  =  ERASABLE, 
    'ATTRIBUTES FOR EACH RESPONSE
    '               P          ******1  =  POLLABLE, 
    '               A               *2  =  ASSEMBLE, 
    '*********************************************************************************



#Region " Class Variables "
    'Command Elements:

    'Response Elements:
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual
    ''' <summary>
    ''' Response fields are Friend so other code in the assembly can reach them directly, while COM
    ''' clients see them only through the matching read-only properties.
    ''' </summary>
    Friend _Rsp_StackSN As String
    Friend _Rsp_ModuleSN As String
    Friend _Rsp_FirmwareSuiteRev As String
    Friend _Rsp_ProductName As String
    ''' <summary>
    ''' The _1 and _2 groups hold the same five items for two sensors, and the second block starts
    ''' 28 bytes after the first in the payload: serial at 68 and 96, lower limit at 80 and 108,
    ''' upper limit at 84 and 112, short text at 88 and 116, units at 95 and 123.
    ''' </summary>
    Friend _Rsp_SensorSN_1 As String
    Friend _Rsp_LSL_1 As Single
    Friend _Rsp_USL_1 As Single
    Friend _Rsp_ShortText_1 As String
    Friend _Rsp_Units_1 As CSensor.EUnits
    Friend _Rsp_SensorSN_2 As String
    Friend _Rsp_LSL_2 As Single
    Friend _Rsp_USL_2 As Single
    Friend _Rsp_ShortText_2 As String
    Friend _Rsp_Units_2 As CSensor.EUnits

#End Region
    ''********************************************************************************
    'Cmd_XXXXX Properties:

    '********************************************************************************
    'Rsp_XXXXX Properties 

#Region " Contructors "
    ''' <summary>
    ''' Leaves the object with every response field at its ClearRsp default, ready for Unpack.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_INFO_MODULE_BASIC_SUMMARY)
        'Copy constructor lowers efficiency.  May be allowed during debug.
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub
    ''' <summary>
    ''' Clears command state before response state, in the same sequence as the other message
    ''' classes here, even though ClearCmd has nothing to reset for this query.
    ''' </summary>
    Friend Sub Init()
        ClearCmd()
        ClearRsp()
    End Sub

    ''' <summary>
    ''' Empty because this query has no command parameters.
    ''' </summary>
    Friend Sub ClearCmd()
    End Sub

    ''' <summary>
    ''' The defaults are GOOD status, empty strings, zero limits and PSI units, so these values
    ''' alone cannot tell a caller whether a reply has been unpacked or whether the module really
    ''' reported them.
    ''' </summary>
    Friend Sub ClearRsp()
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_StackSN = ""
        _Rsp_ModuleSN = ""
        _Rsp_FirmwareSuiteRev = ""
        _Rsp_ProductName = ""
        _Rsp_SensorSN_1 = ""
        _Rsp_LSL_1 = 0
        _Rsp_USL_1 = 0
        _Rsp_ShortText_1 = ""
        _Rsp_Units_1 = CSensor.EUnits.PRESSURE_PSI
        _Rsp_SensorSN_2 = ""
        _Rsp_LSL_2 = 0
        _Rsp_USL_2 = 0
        _Rsp_ShortText_2 = ""
        _Rsp_Units_2 = CSensor.EUnits.PRESSURE_PSI
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Each Rsp_ property returns its field unchanged, with no conversion or validation, so callers
    ''' see exactly what Unpack or ClearRsp left.
    ''' </summary>
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    ''' <summary>
    ''' AnsiBStr marshalling makes COM clients receive the text as an ANSI BSTR rather than a
    ''' Unicode one, and every string property in this class uses it.
    ''' </summary>
    Public ReadOnly Property Rsp_StackSN() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_StackSN
        Get
            Return _Rsp_StackSN
        End Get
    End Property
    Public ReadOnly Property Rsp_ModuleSN() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_ModuleSN
        Get
            Return _Rsp_ModuleSN
        End Get
    End Property
    Public ReadOnly Property Rsp_FirmwareSuiteRev() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_FirmwareSuiteRev
        Get
            Return _Rsp_FirmwareSuiteRev
        End Get
    End Property
    Public ReadOnly Property Rsp_ProductName() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_ProductName
        Get
            Return _Rsp_ProductName
        End Get
    End Property
    Public ReadOnly Property Rsp_SensorSN_1() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_SensorSN_1
        Get
            Return _Rsp_SensorSN_1
        End Get
    End Property
    Public ReadOnly Property Rsp_LSL_1() As Single Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_LSL_1
        Get
            Return _Rsp_LSL_1
        End Get
    End Property
    Public ReadOnly Property Rsp_USL_1() As Single Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_USL_1
        Get
            Return _Rsp_USL_1
        End Get
    End Property
    Public ReadOnly Property Rsp_ShortText_1() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_ShortText_1
        Get
            Return _Rsp_ShortText_1
        End Get
    End Property
    Public ReadOnly Property Rsp_Units_1() As CSensor.EUnits Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_Units_1
        Get
            Return _Rsp_Units_1
        End Get
    End Property
    Public ReadOnly Property Rsp_SensorSN_2() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_SensorSN_2
        Get
            Return _Rsp_SensorSN_2
        End Get
    End Property
    Public ReadOnly Property Rsp_LSL_2() As Single Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_LSL_2
        Get
            Return _Rsp_LSL_2
        End Get
    End Property
    Public ReadOnly Property Rsp_USL_2() As Single Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_USL_2
        Get
            Return _Rsp_USL_2
        End Get
    End Property
    Public ReadOnly Property Rsp_ShortText_2() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_ShortText_2
        Get
            Return _Rsp_ShortText_2
        End Get
    End Property
    Public ReadOnly Property Rsp_Units_2() As CSensor.EUnits Implements ICMD_INFO_MODULE_BASIC_SUMMARY.Rsp_Units_2
        Get
            Return _Rsp_Units_2
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Hidden from COM. Declaring the array with upper bound -1 yields a zero-length array rather
    ''' than Nothing, so callers get a valid empty payload.
    ''' </summary>
    <ComVisible(False)> _
    Friend Function Pack() As Byte()
        'This Command has no command paramters
        'We still need these lines becuase we base cmd responses for all commands
        Dim CmdBytes(-1) As Byte
        Return CmdBytes
    End Function

    ''' <summary>
    ''' Reading payload(123) requires at least 124 bytes, and byte 1 is never read directly. Fields
    ''' are assigned in payload order, so a shorter array throws part-way and leaves the earlier
    ''' fields replaced and the later ones as they were. Status and units bytes go into enum fields
    ''' with no check that the value names a member.
    ''' </summary>
    Friend Sub Unpack(ByVal payload As Byte())
        Dim CnvtBytes(1) As Byte
        'Query       Command Parameter                      Type       Units  Bytes  Payload Index        [  ]
        '
        '            Byte                                   Byte              1      0                    [0]
        '            ByteString                             String            12     2                    [1:12]
        '            ByteString                             String            12     14                   [13:18]
        '            ByteString                             String            8      28                   [25:32]
        '            ByteString                             String            32     36                   [33:64]
        '            ByteString                             String            12     68                   [65:76]
        '            Single                                 Single            4      80                   [81:84]
        '            Single                                 Single            4      84                   [85:88]
        '            ByteString                             String            7      88                   [89:95]
        '            Byte                                   Byte              1      95                   [96]
        '            ByteString                             String            12     96                   [97:108]
        '            Single                                 Single            4      108                  [109:112]
        '            Single                                 Single            4      112                  [113:116]
        '            ByteString                             String            7      116                  [117:123]
        '            Byte                                   Byte              1      123                  [124]

        _Rsp_StatusIndividual = payload(0)                                                  'Byte
        ' The stack serial is taken from offset 2 with length 12, matching the layout table. The
        ' module serial then follows at offset 14, also 12 long.
        _Rsp_StackSN = Communicator.ToAnsiStr(payload, 2, 12)                               'ByteString
        _Rsp_ModuleSN = Communicator.ToAnsiStr(payload, 14, 12)                             'ByteString
        ' The firmware revision starts at offset 28 with length 8, two bytes past the end of the
        ' module serial at 25. The product name then starts at 36 with length 32.
        _Rsp_FirmwareSuiteRev = Communicator.ToAnsiStr(payload, 28, 8)                      'ByteString
        _Rsp_ProductName = Communicator.ToAnsiStr(payload, 36, 32)                          'ByteString
        _Rsp_SensorSN_1 = Communicator.ToAnsiStr(payload, 68, 12)                           'ByteString
        ' BitConverter reads bytes 80 to 83 in the host's byte order without swapping, so the
        ' limit is correct only if the module sends the float in that order. The upper limit
        ' follows at 84 to 87.
        _Rsp_LSL_1 = BitConverter.ToSingle(payload, 80)                                     'Single
        _Rsp_USL_1 = BitConverter.ToSingle(payload, 84)                                     'Single
        _Rsp_ShortText_1 = Communicator.ToAnsiStr(payload, 88, 7)                           'ByteString
        ' The units byte at 95 closes the first sensor block, right after the seven-byte short
        ' text that starts at 88.
        _Rsp_Units_1 = payload(95)                                                          'Byte
        _Rsp_SensorSN_2 = Communicator.ToAnsiStr(payload, 96, 12)                           'ByteString
        _Rsp_LSL_2 = BitConverter.ToSingle(payload, 108)                                    'Single
        _Rsp_USL_2 = BitConverter.ToSingle(payload, 112)                                    'Single
        _Rsp_ShortText_2 = Communicator.ToAnsiStr(payload, 116, 7)                          'ByteString
        _Rsp_Units_2 = payload(123)                                                         'Byte
    End Sub

#End Region

End Class
End Namespace
