' Builds and decodes a request that gets or sets information about a file on a networked device,
' or applies an action to it, with the file chosen either by index or by name. Pack folds
' operation, handle type and action into one Command2 byte, then writes the index or the name into
' a 17-byte data field of the inherited Command message. Parse reads the reply's status, index and
' name from the inherited Response message. For one reply code it also reads trailing file data.
' Init creates the address object and clears both sides once, and Parse clears the response fields
' before each decode.
Imports System
Imports System.Runtime.InteropServices
Imports Ralrolor.MSP.CSensor
Imports Ralrolor.MSP.Communicator
Imports Ralrolor.MSP.CMessage

Namespace MSP

<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Friend Class CMD_GET_SET_FILE_INFO
    Inherits CCMD
    Implements ICMD_GET_SET_FILE_INFO

    Public Const ClassId As String = "0D09885D-A616-46f0-8C63-C5763E7B2D99"
    Public Const InterfaceId As String = "A9B3E56F-13C2-4be1-A699-24F8075411E5"
    Public Const EventsId As String = "2A4B20EE-0D59-465f-9380-00E07BFE2243"

    ''''''''variables'''''''
    '''''''''''''''''''''''''
    'command
    Private _Cmd_DestAddress As CAddress
    Private _Cmd_FileIndex As Byte
    ''' <summary>
    ''' Sent only when Cmd_HandleType is NAME. Pack takes one byte per character, so at most 15
    ''' characters fit.
    ''' </summary>
    Private _Cmd_FileName As String
    Private _Cmd_Action As EGetSetFileInfoAction
    ''' <summary>
    ''' ClearCmd leaves this field and _Cmd_HandleType alone, so a new object starts with their zero
    ''' values, GET_FILE_INFO and NAME.
    ''' </summary>
    Private _Cmd_Operation As EGetSetFileInfoOperation
    Private _Cmd_HandleType As EHandleType
    'response
    Private _Rsp_FileIndex As Byte
    Private _Rsp_FileName As String
    ''' <summary>
    ''' Filled only when the reply's Command2 is &amp;H41; otherwise it stays an empty array.
    ''' </summary>
    Private _Rsp_FileData() As Byte
    Private _Rsp_StatusIndividual As EStatusIndividual
    Private _Rsp_StatusGeneral As EStatusGeneral

    ''''''''methods'''''''
    '''''''''''''''''''''''

    'default constructor
    Public Sub New()

        'initialize variables
        Init()

    End Sub
    'copy constructor
    Public Sub New(ByVal CopyFrom As CMD_GET_SET_FILE_INFO)

        ' Every call throws, so instances come only from the default constructor.
        Throw New Exception("Copy construction not fully implemented.")

    End Sub
    'initialization code
    Private Sub Init()

        ' Created before ClearCmd, which calls Init on it.
        _Cmd_DestAddress = New CAddress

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

        _Cmd_DestAddress.Init()
        _Cmd_FileIndex = 0
        _Cmd_FileName = ""
        _Cmd_Action = EGetSetFileInfoAction.GSFILEI_GET_INFO

    End Sub
    'clear response variables
    Private Sub ClearRsp()

        _Rsp_StatusGeneral = EStatusGeneral.GOOD
        _Rsp_StatusIndividual = EStatusIndividual.GOOD
        _Rsp_FileIndex = 0
        _Rsp_FileName = ""
        ReDim _Rsp_FileData(-1)

    End Sub

    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_FILE_INFO.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property
    Public Property Cmd_FileIndex() As Byte Implements ICMD_GET_SET_FILE_INFO.Cmd_FileIndex
        Get
            Return _Cmd_FileIndex
        End Get
        Set(ByVal value As Byte)
            _Cmd_FileIndex = value
        End Set
    End Property
    Public Property Cmd_FileName() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_FILE_INFO.Cmd_FileName
        Get
            Return _Cmd_FileName
        End Get
        Set(ByVal value As String)
            _Cmd_FileName = value
        End Set
    End Property
    Public Property Cmd_Action() As EGetSetFileInfoAction Implements ICMD_GET_SET_FILE_INFO.Cmd_Action
        Get
            Return _Cmd_Action
        End Get
        Set(ByVal value As EGetSetFileInfoAction)
            _Cmd_Action = value
        End Set
    End Property
    Public Property Cmd_Operation() As EGetSetFileInfoOperation Implements ICMD_GET_SET_FILE_INFO.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal value As EGetSetFileInfoOperation)
            _Cmd_Operation = value
        End Set
    End Property
    Public Property Cmd_HandleType() As EHandleType Implements ICMD_GET_SET_FILE_INFO.Cmd_HandleType
        Get
            Return _Cmd_HandleType
        End Get
        Set(ByVal value As EHandleType)
            _Cmd_HandleType = value
        End Set
    End Property

    Public ReadOnly Property Rsp_FileIndex() As Byte Implements ICMD_GET_SET_FILE_INFO.Rsp_FileIndex
        Get
            Return _Rsp_FileIndex
        End Get
    End Property
    Public ReadOnly Property Rsp_FileName() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_FILE_INFO.Rsp_FileName
        Get
            Return _Rsp_FileName
        End Get
    End Property
    Public ReadOnly Property Rsp_FileData() As Byte() Implements ICMD_GET_SET_FILE_INFO.Rsp_FileData
        Get
            Return _Rsp_FileData
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusIndividual() As EStatusIndividual Implements ICMD_GET_SET_FILE_INFO.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusGeneral() As EStatusGeneral Implements ICMD_GET_SET_FILE_INFO.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

    ''' <summary>
    ''' The three enums use separate bits of Command2: the operation bit 7, the handle type bit 6
    ''' and the action the low three bits (values 0–6). Pack can therefore combine them with Or and
    ''' lose nothing.
    ''' </summary>
    Public Enum EGetSetFileInfoOperation
        SET_FILE_INFO = &H80S
        GET_FILE_INFO = 0
    End Enum
    Public Enum EHandleType
        INDEX = &H40S
        NAME = 0
    End Enum
    Public Enum EGetSetFileInfoAction
        GSFILEI_GET_INFO = 0
        GSFILEI_GET_1ST_BLOCK = 1
        GSFILEI_OPEN = 2
        GSFILEI_OPEN_APPEND = 3
        GSFILEI_CLOSE = 4
        GSFILEI_ERASE = 5
        GSFILEI_RENAME = 6
    End Enum

    'packs command variables into the command message
    Friend Overrides Sub Pack()

        Dim i As Integer
        Dim len As Short = 0

        i = 0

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

        'set CMD_GET_SET_FILE_INFO unique values
        Command._Command1 = &H51S
        ' Example: SET_FILE_INFO (&H80) Or INDEX (&H40) Or GSFILEI_RENAME (6) gives &HC6, while
        ' GET_FILE_INFO, NAME and GSFILEI_GET_INFO together give 0.
        Command.Command2 = (_Cmd_Operation Or _Cmd_HandleType Or _Cmd_Action)
        Command.Command3 = 0

        Command.SuppressResponse = ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0

        '''
        'Skip any necessary padding (holds 0 for absolute index addressing)
        '''

        '''''
        'setup the data field
        '''''
        Dim data(&H10S) As Byte
        ' The data array has upper bound &H10, so it holds 17 bytes (0–16). The loop zeroes 0–15,
        ' and byte 16 keeps its default of 0.
        For i = 0 To &HFS
            data(i) = 0
        Next

        'add the file name or index
        If _Cmd_HandleType = EHandleType.INDEX Then
            ' Index mode puts the index in byte 0 and leaves the name area zero.
            data(0) = _Cmd_FileIndex
        Else
            i = 0
            ' Characters go to bytes 2 onward. A name longer than 15 characters runs past index 16
            ' and raises IndexOutOfRangeException.
            While (i < _Cmd_FileName.Length)
                ' GetBytes on a Char yields its two UTF-16 bytes in machine order, and element 0
                ' is the low byte on little-endian hosts. So 'A' is sent as &H41, and the high
                ' byte of any character is dropped.
                data(i + 2) = BitConverter.GetBytes(_Cmd_FileName(i))(0)
                i += 1
            End While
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

        Dim i As Integer
        Dim data() As Byte

        'init response variables
        ClearRsp()

        'get general status
        _Rsp_StatusGeneral = Response.Status

        ' A reply with Length 0 leaves every response field except the general status at its
        ' cleared value; the individual status then stays GOOD.
        If Response.Length <> 0 Then

            'parse response data
            _Rsp_StatusIndividual = CType(Response.Data(0), EStatusIndividual)
            _Rsp_FileIndex = Response.Data(2)
            ' The name is taken starting at byte 4, and file data begins at byte 18, right after
            ' the 14 bytes given here.
            _Rsp_FileName = Communicator.ToAnsiStr(Response.Data, 4, 14)
            ' &H41 equals GET_FILE_INFO Or INDEX Or GSFILEI_GET_1ST_BLOCK in this file's enums.
            ' Only that reply code is copied as file data after the 18-byte header.
            If Response.Command2 = &H41S Then
                i = 0
                ' Holds the Length-18 data bytes.
                ' Length 50 gives 32 bytes of data.
                ReDim data(Response.Length - 18 - 1)
                ' Length 18 gives an empty array and no copying.
                While i < Response.Length - 18
                    data(i) = Response.Data(i + 18)
                    i += 1
                End While
                _Rsp_FileData = data
            End If
        End If

    End Sub

End Class
End Namespace
