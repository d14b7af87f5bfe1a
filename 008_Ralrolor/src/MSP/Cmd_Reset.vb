Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.IPAddress

Namespace MSP

    ''' <summary>
    ''' Class implements the MSP COMMAND/RESPONSE 0x00, reset command.
    ''' This command tells either a module or submodule to reset. In other words, re-initialize the 
    ''' module/submodule.  When the operation is complete, the module or submodule will respond to
    ''' the hosts request with a response message.  The module or submodule will
    ''' also pass back acknowledgement via a response only when this command is received by the module or submodule.
    ''' <seealso cref="ICMD_RESET"></seealso>
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
    Public Class CMD_RESET : Inherits CCMD : Implements ICMD_RESET

        ''' <summary>
        ''' Identifiers for this class, its COM interface and its events. COM clients bind to these
        ''' strings, so they must not change.
        ''' </summary>
        Public Const ClassId As String = "7AA5F111-1430-4e0a-96DD-E701E20F4850"
        Public Const InterfaceId As String = "C5A5BD1F-E616-4668-A3E6-26D990CEC617"
        Public Const EventsId As String = "496048FB-6CF4-4cca-BEA5-80663F11B8D8"

#Region " Command data "
        Private _Cmd_DestAddress As CAddress
        Private _Cmd_Operation As EResetOperation
        Private _Cmd_BroadcastMode As Boolean
        Private _Cmd_SuppressResponseType As CMessage.ESuppressResponse
#End Region

#Region " Response data "
        Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
        Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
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
        Public Sub New(ByVal CopyFrom As CMD_RESET)
            ' Always throws. Construct with New() and set the properties instead.
            Throw New Exception("Copy construction not fully implemented.")
        End Sub

        ''' <summary>
        ''' Initializes all class variables to default values
        ''' </summary>
        Private Sub Init()
            ' The address object must exist before ClearCmd calls Init on it.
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
        ''' called when instantiated and every time Pack() is called
        ''' </summary>
        Private Sub ClearCmd()
            ' This resets the destination address too. Set Cmd_DestAddress after construction.
            _Cmd_DestAddress.Init()
            _Cmd_Operation = EResetOperation.RESET_SOFT
            _Cmd_BroadcastMode = False
            ' The response is requested by default. Only callers inside this assembly can change
            ' it, through the Friend property.
            _Cmd_SuppressResponseType = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        End Sub

        ''' <summary>
        ''' Initializes the Response data members to reasonable
        ''' values; Should be called when instantiated and at the
        ''' beginning of Parse()
        ''' </summary>
        Private Sub ClearRsp()
            ' These start at GOOD, not zero, so a response without data reports both statuses as
            ' GOOD.
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        End Sub

#Region " Interface Methods "
        ''' <inheritdoc cref="CMD_RESET.Cmd_DestAddress"/>
        Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_RESET.Cmd_DestAddress
            Get
                Return _Cmd_DestAddress.FullAddress
            End Get
            Set(ByVal Value As String)
                _Cmd_DestAddress.FullAddress = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMD_RESET.EResetOperation"/>
        Public Property Cmd_Operation() As EResetOperation Implements ICMD_RESET.Cmd_Operation
            Get
                Return _Cmd_Operation
            End Get
            Set(ByVal Value As EResetOperation)
                _Cmd_Operation = Value
            End Set
        End Property

        ''' <summary>
        ''' This will generate a broadcast message to two destination modules.
        ''' </summary>
        Public Property Cmd_BroadcastMode() As Boolean Implements ICMD_RESET.Cmd_BroadcastMode
            Get
                Return _Cmd_BroadcastMode
            End Get
            Set(ByVal Value As Boolean)
                _Cmd_BroadcastMode = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMessage.ESuppressResponse"/>
        Friend Property Cmd_SuppressResponseType() As CMessage.ESuppressResponse
            Get
                Return _Cmd_SuppressResponseType
            End Get
            Set(ByVal Value As CMessage.ESuppressResponse)
                _Cmd_SuppressResponseType = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMessage.EStatusIndividual"/>
        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_RESET.Rsp_StatusIndividual
            Get
                Return _Rsp_StatusIndividual
            End Get
        End Property

        ''' <inheritdoc cref="CMessage.EStatusGeneral"/>
        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_RESET.Rsp_StatusGeneral
            Get
                Return _Rsp_StatusGeneral
            End Get
        End Property

#End Region

        ''' <inheritdoc cref="CCMD.Pack()"/>
        Friend Overrides Sub Pack()
            Dim s As Short = 0

            ' Initialize the Command
            Command.Init()

            ' Pack header into Command object
            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = 0
            Command.SrceAddress = 240
            ' DestAddress can always be set as it's primary purpose
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress
            ' Command byte 0x00. The reset operation goes in Command2, and no data bytes are sent.
            Command._Command1 = &H0s
            Command.Command2 = _Cmd_Operation
            Command.Command3 = 0
            ' Broadcast mode overrides this value further down.
            Command.SuppressResponse = _Cmd_SuppressResponseType
            Command.Counter = 0

            ' Do not pack Data

            Command.Data = New Byte(-1) {}

            ' Always pack the extended address into the Command object
            Command.ExtendedSrce = New Byte() {240, 240, 240}
            ' The extended destination comes from the same string as DestAddress. In broadcast
            ' mode its module part is replaced below.
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)

            ' Check to see if broadcast option is needed. If yes, then set it up.

            If _Cmd_BroadcastMode = True Then
                ' Broadcast option is invoked.
                Command.DestModule = 0  ' Broadcast mode
                ' Broadcast forces immediate-response suppression whatever
                ' Cmd_SuppressResponseType holds. It runs after the extended destination is set,
                ' so module 0 is the last value written.
                Command.SuppressResponse = CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_RESPONSE
            End If

        End Sub

        ''' <inheritdoc cref="CCmd.Parse()"/>
        Friend Overrides Sub Parse()

            ' Resets both statuses to GOOD before reading, so values from an earlier Parse do not
            ' carry over.
            ClearRsp()
            ' Retrieve the overall Response status from the Response object
            _Rsp_StatusGeneral = Response.Status

            ' Get the rest of the Response data only if the Response carries data
            If Response.Length = 0 Then
                ' With no data, the individual status stays at GOOD from ClearRsp.
                Exit Sub
            End If

            ' First byte of data is always the Response-individual status
            _Rsp_StatusIndividual = Response.Data(0)
        End Sub

        ' Define the reset operation commands
        Public Enum EResetOperation
            ''' <summary>
            ''' Soft reset is the only operation, and it is also the default.
            ''' </summary>
            RESET_SOFT = &H00
        End Enum
    End Class

End Namespace
