Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.IPAddress

Namespace MSP

    ''' <summary>
    ''' Class implements the MSP COMMAND/RESPONSE 0x24, Update flash command.
    ''' This command tells the module to either update the flash with the new 
    ''' downloaded codes (submodules or host) form USB mass storage device or move to
    ''' bootloader ModSetupSw state.
    ''' When this command is issued modules either update the flash memory with the 
    ''' new codes or turn all LED status to RED.
    ''' <seealso cref="ICMD_UPDATE_FLASH"></seealso>
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
    Friend Class CMD_UPDATE_FLASH : Inherits CCMD : Implements ICMD_UPDATE_FLASH

        ''' <summary>
        ''' Identifiers for this class, its COM interface and its events. COM clients bind to these
        ''' strings, so they must not change.
        ''' </summary>
        Public Const ClassId As String = "9D3E7B37-1C78-458b-A26E-53C04C163E28"
        Public Const InterfaceId As String = "AE870D44-784A-4e3d-B299-3FD8434C1A36"
        Public Const EventsId As String = "D4453247-1F96-404e-9184-D3E719CF16A7"

#Region " Command data "
        Private _Cmd_DestAddress As CAddress
        Private _Cmd_Operation As EFlashOperation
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
        Public Sub New(ByVal CopyFrom As CMD_UPDATE_FLASH)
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
        ''' Initializes the Command data members to reasonable values. Does not
        ''' clear Cmd_destAddress.  Should be called when instantiated and every
        ''' time Pack() is called.
        ''' </summary>
        Private Sub ClearCmd()
            ' This resets the destination address too. Set Cmd_DestAddress after construction.
            _Cmd_DestAddress.Init()
            ' UPDATE is 0, so a new object asks for a flash update unless Cmd_Operation is set to
            ' RUN.
            _Cmd_Operation = EFlashOperation.UPDATE
        End Sub

        ''' <summary>
        ''' Initializes the Response data members to reasonable
        ''' values; Should be called when instantiated and at the
        ''' beginning of Parse()
        ''' </summary>
        Private Sub ClearRsp()
            ' These start at GOOD, so a response without data reports both statuses as GOOD.
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        End Sub

#Region " Interface Methods "
        ''' <inheritdoc cref="CMD_UPDATE_FLASH.Cmd_DestAddress"/>
        Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_UPDATE_FLASH.Cmd_DestAddress
            Get
                Return _Cmd_DestAddress.FullAddress
            End Get
            Set(ByVal Value As String)
                _Cmd_DestAddress.FullAddress = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMD_UPDATE_FLASH.EFlashOperation"/>
        Public Property Cmd_Operation() As EFlashOperation Implements ICMD_UPDATE_FLASH.Cmd_Operation
            Get
                Return _Cmd_Operation
            End Get
            Set(ByVal Value As EFlashOperation)
                _Cmd_Operation = Value
            End Set
        End Property

        ''' <inheritdoc cref="CMessage.EStatusIndividual"/>
        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_UPDATE_FLASH.Rsp_StatusIndividual
            Get
                Return _Rsp_StatusIndividual
            End Get
        End Property

        ''' <inheritdoc cref="CMessage.EStatusGeneral"/>
        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_UPDATE_FLASH.Rsp_StatusGeneral
            Get
                Return _Rsp_StatusGeneral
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
            ' Command byte 0x24. UPDATE (0) or RUN (1) goes in Command2, and no data bytes are
            ' sent.
            Command._Command1 = &H24s
            Command.Command2 = _Cmd_Operation
            Command.Command3 = 0
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0

            ' Do not pack Data

            Command.Data = New Byte(-1) {}

            ' Always pack the extended address into the Command object
            Command.ExtendedSrce = New Byte() {240, 240, 240}
            ' The extended destination uses the same string as DestAddress, so both address fields
            ' refer to one module.
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
        End Sub

        ''' <inheritdoc cref="CCmd.Parse()"/>
        Friend Overrides Sub Parse()
            Dim Offset As Int16 = 0
            Dim MaxElements As Short = 0

            ' Resets both statuses before reading, so values from an earlier Parse do not carry
            ' over.
            ClearRsp()
            ' Retrieve the overall Response status from the Response object
            _Rsp_StatusGeneral = Response.Status

            ' Get the rest of the Response data only if the Response carries data
            If Response.Length = 0 Then
                ' With no data, the individual status stays at GOOD.
                Exit Sub
            End If

            ' First byte of data is always the Response-individual status
            MaxElements = 1

            ' Now check the max elements
            If MaxElements <> Response.Length Then
                ' The payload must be exactly one byte, the status. Any other length throws, but
                ' the general status has already been stored.
                Throw New Exception("Unexpected length of data payload, aborting")
            End If

            _Rsp_StatusIndividual = Response.Data(0)

        End Sub

        ' Define the flash operation commands
        Public Enum EFlashOperation
            ''' <summary>
            ''' Sent as Command2: 0 writes the new code to flash, 1 is the RUN operation.
            ''' </summary>
            UPDATE = &H0
            RUN = &H1
        End Enum

    End Class

End Namespace
