' Carries a tag name and an asset number to send, plus the values returned in the reply, all
' exposed to COM as ANSI strings. Both setters truncate to 32 characters. Pack writes two zero
' bytes and then each string NUL-padded to 32 bytes, giving a 66-byte payload, and Unpack reads
' the reply with the same layout. A reply is either a single status byte or the full 66 bytes, and
' an empty reply changes nothing.
Imports System.Runtime.InteropServices

Namespace MSP
<ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_INFO_USER_PRODUCT_TAG_NAME
    Implements ICMD_INFO_USER_PRODUCT_TAG_NAME

#Region " Constants "
    ''' <summary>
    ''' GUID-format identifier strings for the class, its interface and its events; nothing in this
    ''' class reads them.
    ''' </summary>
    Public Const ClassId As String = "483D5807-746F-436a-BAE4-7E7757CFBF70"
    Public Const InterfaceId As String = "9CC03D59-1F08-44c4-BFE2-584463E53F04"
    Public Const EventsId As String = "C089F9B3-B9E5-4f28-A5B9-898D775DEA52"
#End Region

    '*********************************************************************************
    'CREATION INFORMATION:
    '
    'Message Name:  CMD_INFO_USER_PRODUCT_TAG_NAME
    'Version:       1.2.3.38
    'Purpose:       Set or get the user product tag name stored in EEPROM
    '
    'GROUP:         5 = INFORMATION QUERY
    'INDEX:         15 (15 = Query)
    'APPLICABLE TO:                 APPLICATION
    'ATTRIBUTES FOR EACH COMMAND
    '               *****************3  =  ERASABLE, 
    'ATTRIBUTES FOR EACH RESPONSE
    '               P          ******1  =  POLLABLE, 
    '               A               *2  =  ASSEMBLE, 
    '*********************************************************************************



#Region " Class Variables "
    'Command Elements:
    Friend _Cmd_TagName As String
    Friend _Cmd_AssetNumber As String
    'Response Elements:
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Friend _Rsp_TagName As String
    Friend _Rsp_AssetNumber As String

#End Region
    ''********************************************************************************
    'Cmd_XXXXX Properties:
    Public Property Cmd_TagName() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_USER_PRODUCT_TAG_NAME.Cmd_TagName
        Get
            Return _Cmd_TagName
        End Get
        Set(ByVal Value As String)
            ' Capped at 32 characters to fit the fixed tag field; the Cmd_AssetNumber setter below
            ' applies the same limit.
            _Cmd_TagName = Left(Value, 32)
        End Set
    End Property
    Public Property Cmd_AssetNumber() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_USER_PRODUCT_TAG_NAME.Cmd_AssetNumber
        Get
            Return _Cmd_AssetNumber
        End Get
        Set(ByVal Value As String)
            _Cmd_AssetNumber = Left(Value, 32)
        End Set
    End Property

    '********************************************************************************
    'Rsp_XXXXX Properties 

#Region " Contructors "
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_INFO_USER_PRODUCT_TAG_NAME)
        'Copy constructor lowers efficiency.  May be allowed during debug.
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub
    Friend Sub Init()
        ClearCmd()
        ClearRsp()
    End Sub

    Friend Sub ClearCmd()
        _Cmd_TagName = ""
        _Cmd_AssetNumber = ""
    End Sub

    Friend Sub ClearRsp()
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_TagName = ""
        _Rsp_AssetNumber = ""
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_INFO_USER_PRODUCT_TAG_NAME.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_TagName() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_USER_PRODUCT_TAG_NAME.Rsp_TagName
        Get
            Return _Rsp_TagName
        End Get
    End Property
    Public ReadOnly Property Rsp_AssetNumber() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_USER_PRODUCT_TAG_NAME.Rsp_AssetNumber
        Get
            Return _Rsp_AssetNumber
        End Get
    End Property
#End Region

#Region " Methods "
    <ComVisible(False)> _
    Friend Function Pack() As Byte()
        ' Upper bound 65 gives 66 bytes: 2 leading zero bytes, plus 32 for the tag at 2 to 33,
        ' plus 32 for the asset number at 34 to 65.
        Dim CnvtBytes(65) As Byte
        CnvtBytes(0) = 0                                                                'Byte
        CnvtBytes(1) = 0                                                                'Byte
        Dim x As Integer

        ' NUL padding brings a string of at most 32 characters to exactly 32, so its loop covers
        ' the whole field. The padded value is written back, so after Pack the Cmd_ properties
        ' return it with trailing NULs.
        _Cmd_TagName = _Cmd_TagName.PadRight(32, ChrW(0))                               'ByteString
        For x = 0 To _Cmd_TagName.Length - 1
            ' Keeps only element 0 of each character's UTF-16 bytes, the low byte on a
            ' little-endian host, so characters above U+00FF lose their high byte.
            CnvtBytes(2 + x) = System.BitConverter.GetBytes(_Cmd_TagName(x))(0)
        Next

        _Cmd_AssetNumber = _Cmd_AssetNumber.PadRight(32, ChrW(0))                       'ByteString
        For x = 0 To _Cmd_AssetNumber.Length - 1
            ' Offset 34 is 2 plus the 32-byte tag field, which places the asset number directly
            ' after the tag.
            CnvtBytes(34 + x) = System.BitConverter.GetBytes(_Cmd_AssetNumber(x))(0)
        Next

        Return CnvtBytes
    End Function

    Friend Sub Unpack(ByVal payload As Byte())
        ' An empty payload returns at once, leaving the previous response values in place.
        If payload.Length = 0 Then Exit Sub
        ' Accepts 1 byte (status only) or 66 bytes (status, one unread byte, then two 32-byte text
        ' fields). Any other length throws before any field changes.
        If (payload.Length <> 1) And (payload.Length <> 66) Then
            Throw New System.Exception("Unexpected length of data payload, aborting")
        End If

        'Query       Command Parameter                      Type       Units  Bytes  Payload Index        [  ]
        '
        '            Byte                                   Byte              1      0                    [0]
        '            ByteString                             String            32     2                    [3:34]
        '            ByteString                             String            32     34                   [35:66]

        _Rsp_StatusIndividual = payload(0)                                              'Byte

        ' With a one-byte reply only the status is updated, and the tag name and asset number keep
        ' their earlier values.
        If payload.Length > 1 Then
            _Rsp_TagName = Communicator.ToAnsiStr(payload, 2, 32)                       'ByteString
            _Rsp_AssetNumber = Communicator.ToAnsiStr(payload, 34, 32)                  'ByteString
        End If
    End Sub

#End Region

End Class
End Namespace
