Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.IPAddress

Namespace MSP

    ''' <summary>
    ''' Class implements the MSP COMMAND/RESPONSE 0x40, modules setup.
    ''' This command tells either a module or submodule to do a hardware setup in
    ''' the case of a module or a software setup in the case of a submodule.  In
    ''' either case they will have pre-programmed operations for this request.
    ''' When the operation is complete the module or submodule will respond to
    ''' the hosts request with a response message.  The modules or submodule will
    ''' also pass back acknowledgment via a response only when this command is
    ''' received by the slaves.
    ''' <seealso cref="ICMD_MODULE_SETUP"></seealso>
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
    Friend Class CMD_MODULE_SETUP : Inherits CCMD : Implements ICMD_MODULE_SETUP

        ''' <summary>
        ''' Identifiers for this class, its COM interface and its events. COM clients bind to these
        ''' strings, so they must not change.
        ''' </summary>
        Public Const ClassId As String = "7CECCC56-630E-4961-B52E-F0EE1CA81959"
        Public Const InterfaceId As String = "A82C970F-6ED5-4d01-8F65-C6616591E358"
        Public Const EventsId As String = "B680CB7F-5E77-458c-A02C-38E366526BF0"

#Region " Command data "
        Private _Cmd_DestAddress As CAddress
        Private _Cmd_ModuleClass As CModule.EModuleClass
        Private _Cmd_ModuleType As CModule.EModuleType
        Private _Cmd_Action As CMD_MODULE_SETUP.EModuleSetupAction
        Private _Cmd_Operation As EModuleSetupOperation
#End Region

#Region " Response data "
        Private _Rsp_ModuleClass As CModule.EModuleClass
        Private _Rsp_ModuleType As CModule.EModuleType
        Private _Rsp_Action As CMD_MODULE_SETUP.EModuleSetupAction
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
        Public Sub New(ByVal CopyFrom As CMD_MODULE_SETUP)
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
            ' This resets the destination address as well. Set Cmd_DestAddress after construction.
            _Cmd_DestAddress.Init()
            _Cmd_ModuleClass = CModule.EModuleClass.MEASUREMENT_SIMULATION
            _Cmd_ModuleType = CModule.EModuleType.MEAS_EPI
            ' RS232_DRIVER_OFF is byte 0, which is also RESET_USB_UART_BRIDGE, so the default
            ' action sends 0x00.
            _Cmd_Action = EModuleSetupAction.RS232_DRIVER_OFF
            _Cmd_Operation = EModuleSetupOperation.MODSETUP_HW_SETUP

        End Sub

        ''' <summary>
        ''' Initializes the Response data members to reasonable
        ''' values; Should be called when instantiated and at the
        ''' beginning of Parse()
        ''' </summary>
        Private Sub ClearRsp()
            ' A response without data leaves these defaults, since Parse stops after the general
            ' status.
            _Rsp_StatusGeneral = 0
            _Rsp_StatusIndividual = 0
            _Rsp_ModuleClass = CModule.EModuleClass.MEASUREMENT_SIMULATION
            _Rsp_ModuleType = CModule.EModuleType.MEAS_EPI
            _Rsp_Action = EModuleSetupAction.RS232_DRIVER_OFF
        End Sub

#Region " Interface Methods "
        ''' <inheritdoc cref="CMD_MODULE_SETUP.Cmd_DestAddress"/>
        Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_MODULE_SETUP.Cmd_DestAddress
            Get
                Return _Cmd_DestAddress.FullAddress
            End Get
            Set(ByVal Value As String)
                _Cmd_DestAddress.FullAddress = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMD_MODULE_SETUP.EModuleSetupAction"/>
        Public Property Cmd_Action() As EModuleSetupAction Implements ICMD_MODULE_SETUP.Cmd_Action
            Get
                Return _Cmd_Action
            End Get
            Set(ByVal Value As EModuleSetupAction)
                _Cmd_Action = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMD_MODULE_SETUP.EModuleSetupOperation"/>
        Public Property Cmd_Operation() As EModuleSetupOperation Implements ICMD_MODULE_SETUP.Cmd_Operation
            Get
                Return _Cmd_Operation
            End Get
            Set(ByVal Value As EModuleSetupOperation)
                _Cmd_Operation = Value
            End Set
        End Property

        ''' <inheritdoc cref="CModule.EModuleClass"/>
        Public Property Cmd_ModuleClass() As CModule.EModuleClass Implements ICMD_MODULE_SETUP.Cmd_ModuleClass
            Get
                Return _Cmd_ModuleClass
            End Get
            Set(ByVal Value As CModule.EModuleClass)
                _Cmd_ModuleClass = Value
            End Set
        End Property

        ''' <inheritdoc cref="CModule.EModuleType"/>
        Public Property Cmd_ModuleType() As CModule.EModuleType Implements ICMD_MODULE_SETUP.Cmd_ModuleType
            Get
                Return _Cmd_ModuleType
            End Get
            Set(ByVal Value As CModule.EModuleType)
                _Cmd_ModuleType = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMessage.EStatusIndividual"/>
        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_MODULE_SETUP.Rsp_StatusIndividual
            Get
                Return _Rsp_StatusIndividual
            End Get
        End Property

        ''' <inheritdoc cref="CMessage.EStatusGeneral"/>
        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_MODULE_SETUP.Rsp_StatusGeneral
            Get
                Return _Rsp_StatusGeneral
            End Get
        End Property

        ''' <inheritdoc cref="CModule.EModuleClass"/>
        Public Readonly Property Rsp_ModuleClass() As CModule.EModuleClass Implements ICMD_MODULE_SETUP.Rsp_ModuleClass
            Get
                Return _Rsp_ModuleClass
            End Get
        End Property

        ''' <inheritdoc cref="CModule.EModuleType"/>
        Public Readonly Property Rsp_ModuleType() As cModule.EModuleType Implements ICMD_MODULE_SETUP.Rsp_ModuleType
            Get
                Return _Rsp_ModuleType
            End Get
        End Property

        ''' <inheritdoc cref="CMD_MODULE_SETUP.EModuleSetupAction"/>
        Public Readonly Property Rsp_Action() As CMD_MODULE_SETUP.EModuleSetupAction Implements ICMD_MODULE_SETUP.Rsp_Action
            Get
                Return _Rsp_Action
            End Get
        End Property

#End Region

        ''' <inheritdoc cref="CCmd.Pack()"/>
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
            ' Command byte 0x40. The operation, hardware setup 0 or software setup 1, goes in
            ' Command2.
            Command._Command1 = &H40s
            Command.Command2 = _Cmd_Operation
            Command.Command3 = 0
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0

            ' Four data bytes: module class, module type, action and a trailing zero. Each value
            ' must fit in one byte.
            Command.Data = New Byte(3) {_Cmd_ModuleClass, _Cmd_ModuleType, _Cmd_Action, 0}

            Command.ExtendedSrce = New Byte() {240, 240, 240}
            ' The extended destination uses the same string as DestAddress, so both address fields
            ' refer to one module.
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)

        End Sub


        ''' <inheritdoc cref="CCmd.Parse()"/>
        Friend Overrides Sub Parse()

            ClearRsp()

            ' Retrieve the overall Response status from the Response object
            _Rsp_StatusGeneral = Response.Status

            ' Get the rest of the Response data only if the Response carries data
            If Response.Length = 0 Then
                Exit Sub
            End If

            ' First byte of data is always the Response-individual status
            _Rsp_StatusIndividual = Response.Data(0)
            ' Data(1) is not read. The response echoes class, type and action at bytes 2 to 4, so
            ' a payload shorter than 5 bytes throws.
            _Rsp_ModuleClass = Response.Data(2)
            _Rsp_ModuleType = Response.Data(3)
            ' The action byte maps to two enum names for values 0 to 4. Compare it numerically
            ' with Cmd_Action rather than by name.
            _Rsp_Action = Response.Data(4)

        End Sub


        ' Define the module set-up commands
        Public Enum EModuleSetupAction
            RS232_DRIVER_OFF = &H0
            RS232_DRIVER_ON = &H1
            RS485_DRIVER_OFF = &H2
            RS485_DRIVER_ON = &H3
            MUX_MCH = &H4
            MUX_RS232 = &H5
            MUX_RS485 = &H6
            MUX_TRISTATE = &H7
            ''' <summary>
            ''' Values 0x00 to 0x04 repeat the RS232/RS485 group. Equal numbers are the same byte on
            ''' the wire, and the enum name alone cannot tell them apart.
            ''' </summary>
            RESET_USB_UART_BRIDGE = &H0
            USB_POWER_OFF = &H1
            USB_POWER_ON = &H2
            USB_POWER_ISO_OFF = &H3
            USB_POWER_ISO_ON = &H4
        End Enum

        Public Enum EModuleSetupOperation
            ''' <summary>
            ''' This value is sent in Command2, not in the data bytes.
            ''' </summary>
            MODSETUP_HW_SETUP = &H00
            MODSETUP_SW_SETUP = &H01
        End Enum

    End Class

End Namespace
