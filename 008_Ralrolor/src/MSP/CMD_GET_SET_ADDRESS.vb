' Reads or changes the address of a device. The caller picks one of six get/set operations, the
' destination, and for set operations a new address. Pack encodes these into the inherited Command
' message, with the new address as a 4-byte payload. In broadcast mode Pack also zeroes the
' destination module and, unless that is disabled, requests SUPPRESS_IMMEDIATE_RESPONSE. Parse
' requires a 6-byte reply and reads an individual status, a flag byte and a three-part address
' from it.
Imports System.Runtime.InteropServices

Namespace MSP
''' <summary>
''' With ClassInterfaceType.None, COM clients reach this object only through ICMD_GET_SET_ADDRESS.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Friend Class CMD_GET_SET_ADDRESS
    Inherits CCMD
    Implements ICMD_GET_SET_ADDRESS


#Region " CLASS CONVENTIONS "

    Public Const ClassId As String = "A62BA1CF-9E8F-4e2d-AA78-AC4F7F08930C"
    Public Const InterfaceId As String = "EAEB0092-0C11-4a7f-B502-7079064EFA38"
    Public Const EventsId As String = "6EA62991-4EC0-4479-9D51-F75568234F0F"

#End Region

#Region " CLASS VARIABLE DECLARATIONS "

    Private _Cmd_DestAddress As CAddress
    Private _Cmd_Operation As EGetSetAddressOperation
    Private _Cmd_NewAddress As CAddress
    Private _Cmd_BroadcastMode As Boolean
    ''' <summary>
    ''' This is Friend with no property, so only code in this assembly can set it; ClearCmd returns
    ''' it to False.
    ''' </summary>
    Friend _Cmd_DisableSuppressResponse As Boolean
    Private _Rsp_TempFlag As Byte
    Private _Rsp_Address As CAddress
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

#End Region

#Region " CLASS CONSTRUCTION / DESTRUCTION / RESET "

    Public Sub New()
        MyBase.New()
        Init()
    End Sub ' New

    Public Sub New(ByVal CopyFrom As CMD_GET_SET_ADDRESS)
        MyBase.New()

        'USED TO CREATE A COPY OF AN EXISTING CLASS INSTANCE; I.E., CLONE A COPY, NOT JUST ANOTHER REFERENCE TO THE ORIGINAL OBJECT
        Throw New Exception("Copy construction not fully implemented.")
    End Sub ' New


    '------------------------------------------------------------
    'REPLACEMENT FOR Initialize EVENT
    '------------------------------------------------------------
    Private Sub Init()
        ' All three CAddress objects must exist before ClearCmd and ClearRsp call Init on them.
        _Cmd_DestAddress = New CAddress
        _Cmd_NewAddress = New CAddress
        _Rsp_Address = New CAddress

        _TimeoutOverride = 0

        Command.Init()
        Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub 'Init


    '------------------------------------------------------------
    'CLEAR COMMAND VARIABLES
    '------------------------------------------------------------
    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_NewAddress.Init()
        _Cmd_BroadcastMode = False
        ' The default operation is GET_FIXED (0).
        _Cmd_Operation = EGetSetAddressOperation.GET_FIXED
        _Cmd_DisableSuppressResponse = False
    End Sub 'ClearCmd


    '------------------------------------------------------------
    'CLEAR RESPONSE VARIABLES
    '------------------------------------------------------------
    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_TempFlag = 0
        _Rsp_Address.Init()
    End Sub 'ClearRsp

#End Region

#Region " CLASS COMMAND PROPERTIES "

    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_ADDRESS.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_DestAddress.FullAddress = Value
        End Set
    End Property

    Public Property Cmd_Operation() As EGetSetAddressOperation Implements ICMD_GET_SET_ADDRESS.Cmd_Operation
        Get
            Return _Cmd_Operation
        End Get
        Set(ByVal Value As EGetSetAddressOperation)
            _Cmd_Operation = Value
        End Set
    End Property

    Public Property Cmd_NewAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_ADDRESS.Cmd_NewAddress
        Get
            Return _Cmd_NewAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_NewAddress.FullAddress = Value
        End Set
    End Property

    Public Property Cmd_BroadcastMode() As Boolean Implements ICMD_GET_SET_ADDRESS.Cmd_BroadcastMode
        Get
            Return _Cmd_BroadcastMode
        End Get
        Set(ByVal Value As Boolean)
            _Cmd_BroadcastMode = Value
        End Set
    End Property

#End Region

#Region " CLASS RESPONSE PROPERTIES "

    Public ReadOnly Property Rsp_TempFlag() As Byte Implements ICMD_GET_SET_ADDRESS.Rsp_TempFlag
        Get
            Return _Rsp_TempFlag
        End Get
    End Property

    Public ReadOnly Property Rsp_Address() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_ADDRESS.Rsp_Address
        Get
            Return _Rsp_Address.FullAddress
        End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_SET_ADDRESS.Rsp_StatusIndividual
        Get
            Return _Rsp_StatusIndividual
        End Get
    End Property

    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_ADDRESS.Rsp_StatusGeneral
        Get
            Return _Rsp_StatusGeneral
        End Get
    End Property

#End Region

#Region " INTERNAL CLASS EVENTS "

    ''' <summary>
    ''' The values are multiples of 32 and occupy bits 5 to 7 of Command2: 0, 32, 64, 128, 160 and
    ''' 192 in declaration order.
    ''' </summary>
    Public Enum EGetSetAddressOperation
        GET_FIXED = 0
        GET_USE_FIXED = 1 * 32
        GET_TEMP = 2 * 32
        SET_FIXED = 4 * 32
        SET_USE_FIXED = 5 * 32
        SET_USE_TEMP = 6 * 32

    End Enum

    '------------------------------------------------------------
    'PACK A COMMAND
    '------------------------------------------------------------
    Friend Overrides Sub Pack()
        Dim Loc As Short = 0

        Command.Init()
        Command.Preamble1 = CMessage.EPreamble1.COMMAND
        Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
        Command.Length = 0
        Command.SrceAddress = 240
        Command.DestAddress = _Cmd_DestAddress.NetworkAddress
        ' Command1 is fixed at 33 for this class.
        Command._Command1 = 33
        Command.Command2 = _Cmd_Operation
        Command.Command3 = 0
        Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        Command.Counter = 0
        ' The new address is sent in every Pack, even for get operations, as network, bridge and
        ' module bytes followed by 0.
        Command.Data = New Byte(3) {_Cmd_NewAddress.NetworkAddress, _
                                    _Cmd_NewAddress.BridgeAddress, _
                                    _Cmd_NewAddress.ModuleAddress, _
                                    0}

        Command.ExtendedSrce = New Byte(2) {240, 240, 240}
        Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)

        ' This runs after SetExtendedDestFull, so DestModule ends as 0 whatever that call set.
        If _Cmd_BroadcastMode Then
            If Not _Cmd_DisableSuppressResponse Then Command.SuppressResponse = CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_RESPONSE
            Command.DestModule = 0
        End If

    End Sub 'Pack

    ''' <summary>
    ''' An empty reply leaves every response field at its cleared value except the general status.
    ''' </summary>
    Friend Overrides Sub Parse()
        Dim ExpectedLength As Int16 = 0
        Dim Loc As Short

        'CLEAR RESPONSE VARIABLES
        ClearRsp()

        'GET STATUSES
        _Rsp_StatusGeneral = Response.Status

        'PARSE COMMAND SPECIFIC DATA
        If Response.Length Then
            'CHECK THAT THE DATA LENGTH IS CORRECT
            ExpectedLength = 6

            'CHECK LENGTH
            If ExpectedLength <> Response.Length Then
                ' Any length other than 6 is rejected; the general status has already been copied
                ' by then.
                Throw New Exception("Unexpected length of data payload, aborting")
            End If

            'PARSE DATA
            Loc = 0
            ' Byte 0 is the individual status and byte 1 the flag, and bytes 2 to 4 are the
            ' network, bridge and module of the reported address; byte 5 is not read.
            _Rsp_StatusIndividual = Response.Data(Loc)
            Loc += 1

            _Rsp_TempFlag = Response.Data(Loc)
            Loc += 1

            _Rsp_Address.NetworkAddress = Response.Data(Loc)
            Loc += 1

            _Rsp_Address.BridgeAddress = Response.Data(Loc)
            Loc += 1

            _Rsp_Address.ModuleAddress = Response.Data(Loc)
        End If  'length

    End Sub 'Parse

#End Region

End Class
End Namespace
