Option Strict On
Imports System.Runtime.InteropServices

Namespace MSP
''' <summary>
''' Decodes a module's main summary reply. The request carries no data, so Pack returns an empty
''' array and ClearCmd has nothing to reset.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> Public Class CMD_INFO_MAIN_SUMMARY
    Implements ICMD_INFO_MAIN_SUMMARY
    Public Const ClassId As String = "7C615019-D8F1-4e5e-8B2D-C0F739A5F3FE"
    Public Const InterfaceId As String = "071B375F-EC30-4a30-8DEC-145D601A67AF"
    Public Const EventsId As String = "A2BE3A22-4963-4842-B1B5-147E6203E8E4"

    ''' <summary>
    ''' Every _Rsp_ field is set in two places only: ClearRsp resets it and Unpack overwrites it
    ''' from a reply payload. Both are Friend, so other code in the assembly can also write these
    ''' fields directly.
    ''' </summary>
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Friend _Rsp_RunningCode As CModule.ERunningCode
    Friend _Rsp_StackSN As String
    Friend _Rsp_StackSN_CA(11) As Char  'Used to parse and assign value to _Rsp_StackSN()
    Friend _Rsp_ModuleSN As String
    Friend _Rsp_ModuleClass As CModule.EModuleClass
    Friend _Rsp_ModuleType As CModule.EModuleType
    Friend _Rsp_HardwareRev As Byte
    Friend _Rsp_MemMapRev As Byte
    Friend _Rsp_FirmwareRev As String
    Friend _Rsp_NetworkAddr As Byte
    Friend _Rsp_BridgeAddr As Byte
    Friend _Rsp_ModuleAddr As Byte
    Friend _Rsp_AuthorizedMode As Byte
    ''' <summary>
    ''' Held as UInt16 but exposed through Rsp_BSLRevision as Integer, which holds the full 0 to
    ''' 65535 range without changing any value.
    ''' </summary>
    Friend _Rsp_BSLRevision As UInt16

    ''' <summary>
    ''' Runs Init so that a new object reads as cleared defaults until the first Unpack.
    ''' </summary>
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_INFO_MAIN_SUMMARY)
        Throw New Exception("Copy construction not fully implemented.")
    End Sub
    ''' <summary>
    ''' Clears the command side first and the response side second; this works because ClearCmd has
    ''' nothing to reset.
    ''' </summary>
    Friend Sub Init()
        ClearCmd()
        ClearRsp()
    End Sub
    Friend Sub ClearCmd()
        'None 
    End Sub
    ''' <summary>
    ''' Defaults include a status of GOOD. Status alone therefore cannot tell a cleared object from
    ''' one that decoded a good reply. The strings start empty rather than Nothing.
    ''' </summary>
    Friend Sub ClearRsp()
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_RunningCode = CModule.ERunningCode.BOOTLOADER
        _Rsp_StackSN = ""
        _Rsp_ModuleSN = ""
        _Rsp_ModuleClass = CModule.EModuleClass.UNKNOWN
        _Rsp_ModuleType = CModule.EModuleType.UNKNOWN
        _Rsp_HardwareRev = 0
        _Rsp_MemMapRev = 0
        _Rsp_FirmwareRev = ""
        _Rsp_NetworkAddr = 0
        _Rsp_BridgeAddr = 0
        _Rsp_ModuleAddr = 0
        _Rsp_AuthorizedMode = 0
        _Rsp_BSLRevision = 0
    End Sub

    ''' <summary>
    ''' The Rsp_ properties are read-only views over the fields, so COM clients can only read what
    ''' Unpack or ClearRsp last stored.
    ''' </summary>
    ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_INFO_MAIN_SUMMARY.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    ReadOnly Property Rsp_RunningCode() As CModule.ERunningCode Implements ICMD_INFO_MAIN_SUMMARY.Rsp_RunningCode
        Get
            Return _Rsp_RunningCode
        End Get
    End Property
    ''' <summary>
    ''' The AnsiBStr return attribute sends this string to COM callers as an ANSI BSTR rather than
    ''' the default Unicode BSTR; Rsp_ModuleSN and Rsp_FirmwareRev do the same.
    ''' </summary>
    ReadOnly Property Rsp_StackSN() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MAIN_SUMMARY.Rsp_StackSN
        Get
            Return _Rsp_StackSN
        End Get
    End Property
    ReadOnly Property Rsp_ModuleSN() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MAIN_SUMMARY.Rsp_ModuleSN
        Get
            Return _Rsp_ModuleSN
        End Get
    End Property
    ReadOnly Property Rsp_ModuleClass() As CModule.EModuleClass Implements ICMD_INFO_MAIN_SUMMARY.Rsp_ModuleClass
        Get
            Return _Rsp_ModuleClass
        End Get
    End Property
    ReadOnly Property Rsp_ModuleType() As CModule.EModuleType Implements ICMD_INFO_MAIN_SUMMARY.Rsp_ModuleType
        Get
            Return _Rsp_ModuleType
        End Get
    End Property
    ReadOnly Property Rsp_HardwareRev() As Byte Implements ICMD_INFO_MAIN_SUMMARY.Rsp_HardwareRev
        Get
            Return _Rsp_HardwareRev
        End Get
    End Property
    ReadOnly Property Rsp_MemMapRev() As Byte Implements ICMD_INFO_MAIN_SUMMARY.Rsp_MemMapRev
        Get
            Return _Rsp_MemMapRev
        End Get
    End Property
    ReadOnly Property Rsp_FirmwareRev() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_MAIN_SUMMARY.Rsp_FirmwareRev
        Get
            Return _Rsp_FirmwareRev
        End Get
    End Property
    ReadOnly Property Rsp_NetworkAddr() As Byte Implements ICMD_INFO_MAIN_SUMMARY.Rsp_NetworkAddr
        Get
            Return _Rsp_NetworkAddr
        End Get
    End Property
    ReadOnly Property Rsp_BridgeAddr() As Byte Implements ICMD_INFO_MAIN_SUMMARY.Rsp_BridgeAddr
        Get
            Return _Rsp_BridgeAddr
        End Get
    End Property
    ReadOnly Property Rsp_ModuleAddr() As Byte Implements ICMD_INFO_MAIN_SUMMARY.Rsp_ModuleAddr
        Get
            Return _Rsp_ModuleAddr
        End Get
    End Property
    ReadOnly Property Rsp_AuthorizedMode() As Byte Implements ICMD_INFO_MAIN_SUMMARY.Rsp_AuthorizedMode
        Get
            Return _Rsp_AuthorizedMode
        End Get
    End Property
    ''' <summary>
    ''' Widening keeps unsigned values as they are: a stored 65535 returns 65535, not -1.
    ''' </summary>
    ReadOnly Property Rsp_BSLRevision() As Integer Implements ICMD_INFO_MAIN_SUMMARY.Rsp_BSLRevision
        Get
            Return _Rsp_BSLRevision
        End Get
    End Property

    ''' <summary>
    ''' Hidden from COM; with no request data, callers get a zero-length array rather than Nothing.
    ''' </summary>
    <ComVisible(False)> Friend Function Pack() As Byte()
        'None
        Return New Byte() {}
    End Function

    ''' <summary>
    ''' Fixed layout: 0 individual status, 1 running code, 2 to 13 stack serial, 14 to 25 module
    ''' serial, 26 class, 27 type, 28 and 29 revisions, 30 to 37 firmware text, 38 to 40 network,
    ''' bridge and module address, 41 authorized mode, 42 and 43 BSLRevision. A payload shorter than
    ''' 44 bytes throws. Every field ClearRsp resets is overwritten here.
    ''' </summary>
    Friend Sub Unpack(ByVal payload() As Byte)
        Dim x(1) As Byte 'Intermediate container for multi-byte number interpretation (vs endian-order)
        ' CType does not check that the byte matches a defined member, so unknown values are kept
        ' as plain numbers.
        _Rsp_StatusIndividual = CType(payload(0), CMessage.EStatusIndividual)
        _Rsp_RunningCode = CType(payload(1), CModule.ERunningCode)
        ' The start and length match the layout above: the stack serial takes bytes 2 to 13, so 2
        ' + 12 = 14, which is where the module serial begins on the next line.
        _Rsp_StackSN = Communicator.ToAnsiStr(payload, 2, 12)
        _Rsp_ModuleSN = Communicator.ToAnsiStr(payload, 14, 12)
        ' Class and type follow straight after the module serial, since 14 + 12 = 26.
        _Rsp_ModuleClass = CType(payload(26), CModule.EModuleClass)
        _Rsp_ModuleType = CType(payload(27), CModule.EModuleType)
        _Rsp_HardwareRev = payload(28)
        _Rsp_MemMapRev = payload(29)
        ' Eight bytes from offset 30 end at 37, leaving 38 for the first of the three address
        ' bytes.
        _Rsp_FirmwareRev = Communicator.ToAnsiStr(payload, 30, 8)
        _Rsp_NetworkAddr = payload(38)
        _Rsp_BridgeAddr = payload(39)
        _Rsp_ModuleAddr = payload(40)
        ' This is the last single-byte field. The two bytes after it, 42 and 43, form BSLRevision,
        ' and they set the 44-byte minimum. On a little-endian host, 0x02 followed by 0x01 gives
        ' 0x0102 = 258.
        _Rsp_AuthorizedMode = payload(41)
        ' Read in host byte order; Rsp_BSLRevision widens it to Integer.
        _Rsp_BSLRevision = BitConverter.ToUInt16(payload, 42)

    End Sub

End Class
End Namespace
