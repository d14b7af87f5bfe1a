' Carries a user product description to send and the description returned in the reply, both
' exposed to COM as ANSI strings. The Cmd_Description setter truncates to 128 characters, and Pack
' lays that text after two zero bytes in a 130-byte payload. Unpack accepts either a one-byte
' status-only reply or a full 130-byte reply. Init clears both sides to empty strings and GOOD
' status.
Imports System.Runtime.InteropServices

Namespace MSP
<ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> _
Public Class CMD_INFO_USER_PRODUCT_DESCRIPTION
    Implements ICMD_INFO_USER_PRODUCT_DESCRIPTION

#Region " Constants "
    Public Const ClassId As String = "E135B895-9111-46f7-84DC-F8D7D8E9DBD4"
    Public Const InterfaceId As String = "F63C1A2C-25C4-4e0f-99E2-726ECC4490FC"
    Public Const EventsId As String = "D4B2CDEF-312A-4fe0-B1F7-DE11DD4C4DBF"
#End Region

    '*********************************************************************************
    'CREATION INFORMATION:
    '
    'Message Name:  CMD_INFO_USER_PRODUCT_DESCRIPTION
    'Version:       1.2.3.38
    'Purpose:       Set or get the user product description stored in EEPROM
    '
    'GROUP:         5 = INFORMATION QUERY
    'INDEX:         16 (16 = Query)
    'APPLICABLE TO:                 APPLICATION
    'ATTRIBUTES FOR EACH COMMAND
    '               *****************3  =  ERASABLE, 
    'ATTRIBUTES FOR EACH RESPONSE
    '               P          ******1  =  POLLABLE, 
    '               A               *2  =  ASSEMBLE, 
    '*********************************************************************************



#Region " Class Variables "
    'Command Elements:
    Friend _Cmd_Description As String
    'Response Elements:
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Friend _Rsp_Description As String

#End Region
    ''********************************************************************************
    'Cmd_XXXXX Properties:
    Public Property Cmd_Description() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_USER_PRODUCT_DESCRIPTION.Cmd_Description
        Get
            Return _Cmd_Description
        End Get
        Set(ByVal Value As String)
            ' Left keeps at most 128 characters, the size of the text field Pack writes; a
            ' 150-character value, for example, is stored as its first 128.
            _Cmd_Description = Left(Value, 128)
        End Set
    End Property

    '********************************************************************************
    'Rsp_XXXXX Properties 

#Region " Contructors "
    Public Sub New()
        Init()
    End Sub
    Public Sub New(ByVal CopyFrom As CMD_INFO_USER_PRODUCT_DESCRIPTION)
        'Copy constructor lowers efficiency.  May be allowed during debug.
        Throw New System.Exception("Copy construction not fully implemented.")
    End Sub
    Friend Sub Init()
        ClearCmd()
        ClearRsp()
    End Sub

    Friend Sub ClearCmd()
        _Cmd_Description = ""
    End Sub

    Friend Sub ClearRsp()
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_Description = ""
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_INFO_USER_PRODUCT_DESCRIPTION.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_Description() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_INFO_USER_PRODUCT_DESCRIPTION.Rsp_Description
        Get
            Return _Rsp_Description
        End Get
    End Property
#End Region

#Region " Methods "
    <ComVisible(False)> _
    Friend Function Pack() As Byte()
        ' Upper bound 129 gives 130 bytes: two leading bytes, both written as zero, plus a
        ' 128-byte text field at 2 to 129.
        Dim CnvtBytes(129) As Byte
        CnvtBytes(0) = 0                                                                'Byte
        CnvtBytes(1) = 0                                                                'Byte
        Dim x As Integer

        ' When the field holds at most 128 characters, NUL padding brings it to exactly 128, so
        ' the loop fills indexes 2 through 129. The padded string is written back to the field, so
        ' after Pack runs Cmd_Description returns it with its trailing NULs.
        _Cmd_Description = _Cmd_Description.PadRight(128, ChrW(0))                      'ByteString
        For x = 0 To _Cmd_Description.Length - 1
            ' GetBytes on a Char yields its two UTF-16 bytes, and only element 0 is kept. On a
            ' little-endian host that is the low byte, so 'A' (U+0041) becomes 0x41 and any
            ' character above U+00FF loses its high byte.
            CnvtBytes(2 + x) = System.BitConverter.GetBytes(_Cmd_Description(x))(0)
        Next

        Return CnvtBytes
    End Function

    Friend Sub Unpack(ByVal payload As Byte())
        ' An empty payload is ignored and leaves the previous response values in place.
        If payload.Length = 0 Then Exit Sub
        ' Only two lengths pass this check: 1 for a status-only reply, and 130 for the status
        ' byte, one unread byte and 128 bytes of text.
        If (payload.Length <> 1) And (payload.Length <> 130) Then
            Throw New System.Exception("Unexpected length of data payload, aborting")
        End If

        'Query       Command Parameter                      Type       Units  Bytes  Payload Index        [  ]
        '
        '            Byte                                   Byte              1      0                    [0]
        '            ByteString                             String            128    2                    [3:130]

        _Rsp_StatusIndividual = payload(0)                                              'Byte

        ' A one-byte reply updates only the status and leaves the description as it was.
        If payload.Length > 1 Then
            _Rsp_Description = Communicator.ToAnsiStr(payload, 2, 128)                  'ByteString
        End If
    End Sub

#End Region

End Class
End Namespace
