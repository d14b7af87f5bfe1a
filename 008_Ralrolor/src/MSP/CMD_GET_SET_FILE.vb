' Builds and decodes a request that reads or writes a block of up to 128 bytes at a given address
' within an indexed file on a networked device. Callers set the Cmd_ properties, and Pack turns
' them into the inherited Command message. When a reply arrives in the inherited Response message,
' Parse fills the Rsp_ fields, which the read-only properties expose. ClearCmd and ClearRsp hold
' the defaults that Init applies once at construction. Parse calls ClearRsp first, so values from
' an earlier reply never survive into a new one.
Imports System
Imports System.Runtime.InteropServices
Imports Ralrolor.MSP.CSensor
Imports Ralrolor.MSP.Communicator
Imports Ralrolor.MSP.CMessage

Namespace MSP

<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Friend Class CMD_GET_SET_FILE
    Inherits CCMD
    Implements ICMD_GET_SET_FILE

    ''' <summary>
    ''' COM identifiers for the class, its interface and its events; registered COM clients find the
    ''' class by these values.
    ''' </summary>
    Public Const ClassId As String = "2A9560FC-721B-4176-9FF8-DF0FA911CE5C"
    Public Const InterfaceId As String = "2DC4B17E-D121-4b1e-A9C9-51D1E073D1BF"
    Public Const EventsId As String = "D9E1852A-8266-4731-8BAD-EC37C4781036"

    ''''''''variables'''''''
    '''''''''''''''''''''''''
    'command
    Private _Cmd_DestAddress As CAddress
    ''' <summary>
    ''' Number of data bytes to send. Pack rejects values above 128 and copies exactly this many
    ''' bytes from _Cmd_FileData, whatever that array's own length.
    ''' </summary>
    Private _Cmd_DataLength As Byte
    Private _Cmd_FileIndex As Byte
    ''' <summary>
    ''' Stored unsigned but exposed as Integer; the setter refuses negative values, so the stored
    ''' value stays between 0 and 2147483647.
    ''' </summary>
    Private _Cmd_FileAddress As UInt32
    Private _Cmd_FileData() As Byte
    ''' <summary>
    ''' Its numeric value, &amp;H40 for read or &amp;H80 for write, goes unchanged into Command2.
    ''' </summary>
    Private _Cmd_Operation As EGetSetFileOperation
    'response
    Private _Rsp_FileData() As Byte
    ''' <summary>
    ''' Taken from reply byte 2; Parse requires the reply length to be exactly 8 plus this count.
    ''' </summary>
    Private _Rsp_DataLength As Byte
    Private _Rsp_FileIndex As Byte
    Private _Rsp_FileAddress As UInt32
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
    Public Sub New(ByVal CopyFrom As CMD_GET_SET_FILE)

        ' Every use of this constructor throws, so working instances come only from the default
        ' constructor.
        Throw New Exception("Copy construction not fully implemented.")

    End Sub
    'initialization code
    Private Sub Init()

        ' Must exist before ClearCmd runs, because ClearCmd calls Init on it.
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
        _Cmd_DataLength = 0
        _Cmd_FileIndex = 0
        _Cmd_FileAddress = 0
        ' ReDim to -1 leaves an empty array rather than Nothing, so a fresh or cleared command has
        ' FileData.Length 0.
        ReDim _Cmd_FileData(-1)
        _Cmd_Operation = EGetSetFileOperation.READ_REPOSITORY_FILE

    End Sub
    'clear response variables
    Private Sub ClearRsp()

        ' Until a reply is parsed, the response side reads as GOOD with no data.
        _Rsp_StatusGeneral = EStatusGeneral.GOOD
        _Rsp_StatusIndividual = EStatusIndividual.GOOD
        _Rsp_DataLength = 0
        _Rsp_FileIndex = 0
        _Rsp_FileAddress = 0
        ReDim _Rsp_FileData(-1)

    End Sub

    ''' <summary>
    ''' The address is kept as a CAddress. The string form goes in and out through FullAddress, and
    ''' Pack also reads its NetworkAddress.
    ''' </summary>
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_FILE.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal value As String)
            _Cmd_DestAddress.FullAddress = value
        End Set
    End Property
    Public Property Cmd_DataLength() As Byte Implements ICMD_GET_SET_FILE.Cmd_DataLength
        Get
            Return _Cmd_DataLength
        End Get
        Set(ByVal value As Byte)
            _Cmd_DataLength = value
        End Set
    End Property
    Public Property Cmd_FileIndex() As Byte Implements ICMD_GET_SET_FILE.Cmd_FileIndex
        Get
            Return _Cmd_FileIndex
        End Get
        Set(ByVal value As Byte)
            _Cmd_FileIndex = value
        End Set
    End Property
    Public Property Cmd_FileAddress() As Integer Implements ICMD_GET_SET_FILE.Cmd_FileAddress
        Get
            Return _Cmd_FileAddress
        End Get
        Set(ByVal value As Integer)
            If value < 0 Or value > Integer.MaxValue Then
                Throw New ArgumentException("Must be an integer value between 0 and 2147483647")
            Else
                ' A non-negative Integer widens to UInt32 without loss.
                _Cmd_FileAddress = value
            End If
        End Set
    End Property
    Public Property Cmd_FileData() As Byte() Implements ICMD_GET_SET_FILE.Cmd_FileData
        Get
            Return _Cmd_FileData
        End Get
        Set(ByVal value As Byte())
            ' Only the array size is checked here; a Nothing array raises NullReferenceException
            ' at .Length. The number of bytes actually sent is set by Cmd_DataLength, not by this
            ' array's length.
            If (value.Length) > 128 Then
                Throw New ArgumentException("Data length cannot exceed 128 bytes")
            Else
                _Cmd_FileData = value
            End If
        End Set
    End Property
    Public Property Cmd_Operation() As EGetSetFileOperation Implements ICMD_GET_SET_FILE.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal value As EGetSetFileOperation)
            _Cmd_Operation = value
        End Set
    End Property

    Public ReadOnly Property Rsp_FileData() As Byte() Implements ICMD_GET_SET_FILE.Rsp_FileData
        Get
            Return _Rsp_FileData
        End Get
    End Property
    Public ReadOnly Property Rsp_DataLength() As Byte Implements ICMD_GET_SET_FILE.Rsp_DataLength
        Get
            Return _Rsp_DataLength
        End Get
    End Property
    Public ReadOnly Property Rsp_FileIndex() As Byte Implements ICMD_GET_SET_FILE.Rsp_FileIndex
        Get
            Return _Rsp_FileIndex
        End Get
    End Property
    Public ReadOnly Property Rsp_FileAddress() As Integer Implements ICMD_GET_SET_FILE.Rsp_FileAddress
        Get
            ' The stored value is a UInt32 from the reply, and anything above 2147483647 cannot be
            ' returned as Integer, so the getter throws ArgumentException for such values.
            If _Rsp_FileAddress > Integer.MaxValue Then
                Throw New ArgumentException("FileAddress out of range")
            Else
                Return _Rsp_FileAddress
            End If
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusIndividual() As EStatusIndividual Implements ICMD_GET_SET_FILE.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property
    Public ReadOnly Property Rsp_StatusGeneral() As EStatusGeneral Implements ICMD_GET_SET_FILE.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

    ''' <summary>
    ''' The values are the raw Command2 codes that Pack sends.
    ''' </summary>
    Public Enum EGetSetFileOperation
        READ_REPOSITORY_FILE = &H40S
        WRITE_REPOSITORY_FILE = &H80S
    End Enum

    'packs command variables into the command message
    Friend Overrides Sub Pack()

        Dim FA() As Byte
        Dim FDo As Integer
        Dim FDi As Integer
        Dim len As Short = 0

        'check the data length
        If _Cmd_DataLength > 128 Then
            ' Checked before Command.Init, so a rejected call leaves the previous command message
            ' untouched.
            Throw New Exception("DataLength cannot exceed 128 bytes")
        End If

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

        'set CMD_GET_SET_FILE unique values
        Command._Command1 = &H52S
        Command.Command2 = _Cmd_Operation
        Command.Command3 = 0

        Command.SuppressResponse = ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0

        '''
        'Skip any necessary padding (holds 0 for absolute index addressing)
        '''

        'setup the data field
        Dim data(_Cmd_DataLength + 6) As Byte
        ' Layout: byte 0 is the data length, byte 1 the file index, bytes 2–5 the file address,
        ' and the data starts at byte 6. The array's upper bound is DataLength + 6, so with
        ' DataLength 4 it has 11 bytes and the data fills bytes 6–9.
        data(0) = _Cmd_DataLength
        data(1) = _Cmd_FileIndex

        'add the File Address
        FA = BitConverter.GetBytes(CUInt(_Cmd_FileAddress))
        ' BitConverter returns bytes in machine order, least significant first on little-endian
        ' hosts. Reading FA from index 3 down to 0 puts the most significant byte at data(2).
        ' Example: address &H1234 gives FA = 34 12 00 00 and data(2..5) = 00 00 12 34.
        FDo = 0
        FDi = &H3S
        While FDo < 4
            data(FDo + 2) = FA(FDi)
            FDo += 1
            FDi -= 1
        End While

        'add the FileData
        ReDim Preserve _Cmd_FileData(_Cmd_DataLength)
        ' The preceding ReDim Preserve resizes the caller's _Cmd_FileData in place to DataLength +
        ' 1 elements, padding with zeros or dropping extra bytes. Because of that, the copy loop
        ' never indexes past its end even when fewer bytes were supplied.
        FDo = 0
        If _Cmd_DataLength > 0 Then
            While FDo < _Cmd_DataLength
                data(FDo + 6) = _Cmd_FileData(FDo)
                FDo += 1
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
        Dim len As Short = 0
        Dim data() As Byte

        'init response variables
        ClearRsp()

        'get general status
        _Rsp_StatusGeneral = Response.Status

        'parse response data
        _Rsp_StatusIndividual = Response.Data(0)
        ' Reply layout: byte 0 is the individual status, byte 2 the data length, byte 3 the file
        ' index and bytes 4–7 the file address; byte 1 is not read.
        _Rsp_DataLength = Response.Data(2)
        _Rsp_FileIndex = Response.Data(3)
        ' The address is read in machine byte order, least significant first on little-endian
        ' hosts.
        _Rsp_FileAddress = BitConverter.ToUInt32(Response.Data, 4)
        ' The header fields above are read even when Length is 0. Only the data copy depends on a
        ' non-empty reply; without one, Rsp_FileData stays the empty array from ClearRsp.
        If Response.Length <> 0 Then
            'parse response data field from message to class data field
            len = CShort(CInt(8 + _Rsp_DataLength))
            ' Example: DataLength 16 requires Length 24, and the copy then takes bytes 8–23. Any
            ' mismatch throws before Rsp_FileData is replaced.
            If len <> Response.Length Then
                Throw New Exception("Unexpected length of data payload, aborting")
            End If
            i = 0
            ' Holds the DataLength data bytes.
            ReDim data(_Rsp_DataLength - 1)
            ' With DataLength 0 the array is empty and the loop does not run.
            While i < _Rsp_DataLength
                data(i) = Response.Data(i + 8)
                i += 1
            End While
            _Rsp_FileData = data
        End If

    End Sub

End Class


End Namespace
