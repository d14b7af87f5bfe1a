' Defines four command classes that share one cycle: a caller sets the Cmd_* properties, Pack
' rebuilds the inherited Command message from them, and Parse decodes the inherited Response into
' read-only Rsp_* properties. The classes cover pin I/O, info structures, flash memory and RAM.
' Every Pack starts with Command.Init and fills the same fixed header: command preamble, extended
' addressing, source address 240, a three-byte extended source of 240s, and a destination taken
' from the CAddress field. Every Parse starts with ClearRsp, so values from an earlier reply never
' survive into a new one. Parse copies Response.Status first and decodes the rest only from what
' Response holds when it is called.
Imports System
Imports System.Runtime.InteropServices

Namespace MSP

#Region "Base Class CMD_GET_SET_IO"

    ''' <summary>
    ''' Builds a command that reads or changes one I/O pin. Port, pin number, pin operation and pin
    ''' state are packed into the Command2 and Command3 bytes, and the pin level is read back from
    ''' bit 3 of the reply's Command3.
    ''' </summary>
    <ComVisible(True), _
    ClassInterface(ClassInterfaceType.None)> _
    Friend Class CMD_GET_SET_IO
        Inherits CCMD
        Implements ICMD_GET_SET_IO

#Region "COM Registration"

        ''' <summary>
        ''' Fixed COM identifiers for this class, its interface and its events. Registered clients
        ''' depend on these values staying unchanged.
        ''' </summary>
        Public Const ClassId As String = "37A1251A-49E5-4b97-852C-04103EC1C4C0"
        Public Const InterfaceId As String = "58BE1534-2F94-4a42-B5F6-68184559D185"
        Public Const EventsId As String = "BFC33385-0997-45c6-B2DB-78B5F0DFD8AC"

#End Region

#Region "CMD_GET_SET_IO Specific Enumerations"

        ''' <summary>
        ''' Pack ORs this value into Command2 together with EPinOperation. SET_IO is the top bit
        ''' (128) and the pin operations use bit 0, so they never overlap; for example, SET_IO with
        ''' TOGGLE gives 128 Or 1 = 129.
        ''' </summary>
        Public Enum EGetSetIOOperation
            GET_IO = 0
            SET_IO = 128
        End Enum

        Public Enum EPinOperation
            SET_LOW_OR_HIGH = 0
            TOGGLE = 1
        End Enum

        ''' <summary>
        ''' PIN_HIGH is bit 3 (value 8). Pack ORs it into Command3 and Parse tests the same bit, so
        ''' both sides must keep using 8.
        ''' </summary>
        Public Enum EPinState
            PIN_LOW = 0
            PIN_HIGH = 8
        End Enum

#End Region

#Region "Command Variables"

        ''' <summary>
        ''' Command fields hold the request only until Pack copies them into Command. Changing them
        ''' after Pack has no effect on the message already built.
        ''' </summary>
        Private _Cmd_DestAddress As CAddress
        Private _Cmd_Operation As CMD_GET_SET_IO.EGetSetIOOperation
        Private _Cmd_Port As Integer
        Private _Cmd_PinNumber As Integer
        Private _Cmd_PinOperation As CMD_GET_SET_IO.EPinOperation
        Private _Cmd_PinState As CMD_GET_SET_IO.EPinState

#End Region

#Region "Response Variables"

        Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
        Private _Rsp_PinState As CMD_GET_SET_IO.EPinState

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Init must run here because the CAddress field is created there, and every
        ''' Cmd_DestAddress access and every ClearCmd call dereferences it.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Init()
        End Sub

        Public Sub New(ByVal CopyFrom As CMD_GET_SET_IO)
            Throw New Exception("Copy construction not fully implemented.")
        End Sub

#End Region

#Region "Init and Clear of Command and Response Buffers"

        ''' <summary>
        ''' The address object is created before ClearCmd runs, because ClearCmd calls
        ''' _Cmd_DestAddress.Init and would fail on Nothing.
        ''' </summary>
        Private Sub Init()
            _Cmd_DestAddress = New CAddress()
            _TimeoutOverride = 0
            Command.Init()
            Response.Init()
            ClearCmd()
            ClearRsp()
        End Sub

        Private Sub ClearCmd()
            _Cmd_DestAddress.Init()
            _Cmd_Operation = EGetSetIOOperation.GET_IO
            _Cmd_Port = 0
            _Cmd_PinNumber = 0
            _Cmd_PinOperation = CMD_GET_SET_IO.EPinOperation.SET_LOW_OR_HIGH
            _Cmd_PinState = EPinState.PIN_LOW
        End Sub

        ''' <summary>
        ''' Restores GOOD status and PIN_LOW. Parse calls this first, so a reply that does not set a
        ''' value leaves the default rather than the previous reply's value.
        ''' </summary>
        Private Sub ClearRsp()
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_PinState = EPinState.PIN_LOW
        End Sub

#End Region

#Region "CMD_GET_SET_IO Command Properties"

        Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_IO.Cmd_DestAddress
            Get
                Return (_Cmd_DestAddress.FullAddress)
            End Get
            Set(ByVal Value As String)
                _Cmd_DestAddress.FullAddress = Value
            End Set
        End Property

        Public Property Cmd_Operation() As CMD_GET_SET_IO.EGetSetIOOperation Implements ICMD_GET_SET_IO.Cmd_Operation
            Get
                Return (_Cmd_Operation)
            End Get
            Set(ByVal Value As CMD_GET_SET_IO.EGetSetIOOperation)
                _Cmd_Operation = Value
            End Set
        End Property

        ''' <summary>
        ''' Only negative ports are rejected; there is no upper bound here. Pack multiplies the port
        ''' by 16, so it lands in the high nibble of Command3.
        ''' </summary>
        Public Property Cmd_Port() As Integer Implements ICMD_GET_SET_IO.Cmd_Port
            Get
                Return (_Cmd_Port)
            End Get
            Set(ByVal Value As Integer)
                If Value < 0 Then
                    Throw New ArgumentException("Port number cannot be negative")
                Else
                    _Cmd_Port = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Accepted without validation. Pack adds it to Port*16, so it occupies the low nibble of
        ''' Command3.
        ''' </summary>
        Public Property Cmd_PinNumber() As Integer Implements ICMD_GET_SET_IO.Cmd_PinNumber
            Get
                Return (_Cmd_PinNumber)
            End Get
            Set(ByVal Value As Integer)
                _Cmd_PinNumber = Value
            End Set
        End Property

        Public Property Cmd_PinOperation() As CMD_GET_SET_IO.EPinOperation Implements ICMD_GET_SET_IO.Cmd_PinOperation
            Get
                Return (_Cmd_PinOperation)
            End Get
            Set(ByVal Value As CMD_GET_SET_IO.EPinOperation)
                _Cmd_PinOperation = Value
            End Set
        End Property

        Public Property Cmd_PinState() As CMD_GET_SET_IO.EPinState Implements ICMD_GET_SET_IO.Cmd_PinState
            Get
                Return (_Cmd_PinState)
            End Get
            Set(ByVal Value As CMD_GET_SET_IO.EPinState)
                _Cmd_PinState = Value
            End Set
        End Property

#End Region

#Region "CMD_GET_SET_IO Response Properties"

        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_IO.Rsp_StatusGeneral
            Get
                Return _Rsp_StatusGeneral
            End Get
        End Property

        Public ReadOnly Property Rsp_PinState() As CMD_GET_SET_IO.EPinState Implements ICMD_GET_SET_IO.Rsp_PinState
            Get
                Return _Rsp_PinState
            End Get
        End Property

#End Region

#Region "Pack and Parse"

        ''' <summary>
        ''' Each call rebuilds the whole message from the current Cmd_* fields. Calling it twice
        ''' with the same fields produces the same Command, and Length stays 0 because no data bytes
        ''' are sent.
        ''' </summary>
        Friend Overrides Sub Pack()

            Command.Init()
            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = 0
            Command.SrceAddress = 240
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress()
            Command._Command1 = 96
            ' Combines the pin operation (bit 0) with the get/set flag (bit 7). GET_IO with
            ' SET_LOW_OR_HIGH yields 0, and SET_IO with SET_LOW_OR_HIGH yields 128.
            Command.Command2 = CType(_Cmd_PinOperation, Byte) Or CType(_Cmd_Operation, Byte)
            ' In VB, arithmetic binds tighter than And, so this evaluates as ((Port*16)+Pin) And
            ' 255. The mask keeps the sum within a Byte so CType cannot overflow. Example: port 2,
            ' pin 5 gives 32+5 = 37.
            Command.Command3 = CType((_Cmd_Port * 16) + _Cmd_PinNumber And 255, Byte)
            ' Adds the state bit to the port/pin byte. Continuing the example, PIN_HIGH gives 37
            ' Or 8 = 45; PIN_LOW leaves 37.
            Command.Command3 = Command.Command3 Or CType(_Cmd_PinState, Byte)
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0
            Command.Data = New Byte() {}
            ' The source side is fixed at 240 in all three extended bytes. The destination side is
            ' filled from the full address string set through Cmd_DestAddress.
            Command.ExtendedSrce = New Byte() {240, 240, 240}
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress())

        End Sub

        ''' <summary>
        ''' Takes the general status straight from Response. It then decodes only bit 3 of
        ''' Response.Command3 as the pin level, ignoring the other bits.
        ''' </summary>
        Friend Overrides Sub Parse()

            ClearRsp()
            _Rsp_StatusGeneral = Response.Status

            ' Example: a Command3 of 45 gives 45 And 8 = 8, so the pin is reported HIGH; a
            ' Command3 of 37 gives 0, so it is reported LOW.
            If (Response.Command3 And 8) <> 0 Then
                _Rsp_PinState = EPinState.PIN_HIGH
            Else
                _Rsp_PinState = EPinState.PIN_LOW
            End If

        End Sub

#End Region

    End Class

#End Region

#Region "Base Class CMD_GET_SET_INFO"

    ''' <summary>
    ''' Command Class to read and write the various structures in non-pageable EEPROM based on type request.
    ''' </summary>
    <ComVisible(True), _
    ClassInterface(ClassInterfaceType.None)> _
    Public Class CMD_GET_SET_INFO
        Inherits CCMD
        Implements ICMD_GET_SET_INFO

#Region "COM Registration"

        ''' <summary>
        ''' Fixed COM identifiers for this class, its interface and its events. Registered clients
        ''' depend on these values staying unchanged.
        ''' </summary>
        Public Const ClassId As String = "54EE63BB-46F5-4a1e-BDB6-5454AD7572CA"
        Public Const InterfaceId As String = "BFBE9B17-5367-47f5-B761-808670F46E48"
        Public Const EventsId As String = "0B97627C-0C80-46eb-BED7-E0788CB74C23"

#End Region

#Region "CMD_GET_SET_INFO Specific Enumerations"

        ''' <summary>
        ''' Sent unchanged as Command2. Pack also uses it to decide which info object, if any,
        ''' supplies the outgoing payload.
        ''' </summary>
        Public Enum EGetSetInfoOperation
            GET_INFO = 0
            SET_INFO = 128
        End Enum

        ''' <summary>
        ''' Sent as Command3 and used to select one of the five info objects in both Pack and Parse.
        ''' All values fit in a Byte, the largest being 193.
        ''' </summary>
        Public Enum EInfoType
            MAIN_SUMMARY = 0
            SENSOR_SUMMARY = 64
            MODULE_BASIC_SUMMARY = 128
            USER_PRODUCT_DESCRIPTION = 192
            USER_PRODUCT_TAG_NAME = 193
        End Enum

#End Region

#Region "Command Variables"

        Private _Cmd_DestAddress As CAddress
        Private _Cmd_Operation As CMD_GET_SET_INFO.EGetSetInfoOperation
        Private _Cmd_InfoType As CMD_GET_SET_INFO.EInfoType
        ''' <summary>
        ''' Friend, so it is not reachable through the COM interface, and ClearCmd resets it to
        ''' False. When True, Pack zeroes the destination network, module and address after
        ''' everything else is set.
        ''' </summary>
        Friend _Cmd_BroadcastNetwork As Boolean
        ''' <summary>
        ''' Each info object owns the payload layout for one EInfoType. This class only routes
        ''' Command.Data and Response.Data to the object that matches _Cmd_InfoType.
        ''' </summary>
        Private _Info_MainSummary As CMD_INFO_MAIN_SUMMARY
        Private _Info_SensorSummary As CMD_INFO_SENSOR_SUMMARY
        Private _Info_ModuleBasicSummary As CMD_INFO_MODULE_BASIC_SUMMARY
        Private _Info_UserProductDescription As CMD_INFO_USER_PRODUCT_DESCRIPTION
        Private _Info_UserProductTagName As CMD_INFO_USER_PRODUCT_TAG_NAME

#End Region

#Region "Response Variables"

        Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()
            Init()
        End Sub

        Public Sub New(ByVal CopyFrom As CMD_GET_SET_INFO)
            Throw New Exception("Copy construction not fully implemented.")
        End Sub

#End Region

#Region "Init and Clear of Command and Response Buffers"

        ''' <summary>
        ''' All five info objects are created before ClearCmd and ClearRsp run, because both call
        ''' into every one of them.
        ''' </summary>
        Private Sub Init()
            _TimeoutOverride = 0
            _Cmd_DestAddress = New CAddress()
            _Info_MainSummary = New CMD_INFO_MAIN_SUMMARY()
            _Info_SensorSummary = New CMD_INFO_SENSOR_SUMMARY()
            _Info_ModuleBasicSummary = New CMD_INFO_MODULE_BASIC_SUMMARY()
            _Info_UserProductDescription = New CMD_INFO_USER_PRODUCT_DESCRIPTION()
            _Info_UserProductTagName = New CMD_INFO_USER_PRODUCT_TAG_NAME()
            Command.Init()
            Response.Init()
            ClearCmd()
            ClearRsp()
        End Sub

        Private Sub ClearCmd()
            _Cmd_DestAddress.Init()
            _Cmd_Operation = EGetSetInfoOperation.GET_INFO
            _Cmd_InfoType = EInfoType.MAIN_SUMMARY
            _Cmd_BroadcastNetwork = False
            _Info_MainSummary.ClearCmd()
            _Info_SensorSummary.ClearCmd()
            _Info_ModuleBasicSummary.ClearCmd()
            _Info_UserProductDescription.ClearCmd()
            _Info_UserProductTagName.ClearCmd()
        End Sub

        ''' <summary>
        ''' Clears every info object, not just the selected one. After Parse, only the object
        ''' matching _Cmd_InfoType can hold reply data; the other four stay cleared.
        ''' </summary>
        Private Sub ClearRsp()
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Info_MainSummary.ClearRsp()
            _Info_SensorSummary.ClearRsp()
            _Info_ModuleBasicSummary.ClearRsp()
            _Info_UserProductDescription.ClearRsp()
            _Info_UserProductTagName.ClearRsp()
        End Sub

#End Region

#Region "CMD_GET_SET_INFO Command Properties"

        ''' <summary>
        ''' Dotted decimal network destination
        ''' </summary>
        Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_INFO.Cmd_DestAddress
            Get
                Return (_Cmd_DestAddress.FullAddress)
            End Get
            Set(ByVal Value As String)
                _Cmd_DestAddress.FullAddress = Value
            End Set
        End Property

        Public Property Cmd_Operation() As CMD_GET_SET_INFO.EGetSetInfoOperation Implements ICMD_GET_SET_INFO.Cmd_Operation
            Get
                Return (_Cmd_Operation)
            End Get
            Set(ByVal Value As CMD_GET_SET_INFO.EGetSetInfoOperation)
                _Cmd_Operation = Value
            End Set
        End Property

        Public Property Cmd_InfoType() As CMD_GET_SET_INFO.EInfoType Implements ICMD_GET_SET_INFO.Cmd_InfoType
            Get
                Return (_Cmd_InfoType)
            End Get
            Set(ByVal Value As CMD_GET_SET_INFO.EInfoType)
                _Cmd_InfoType = Value
            End Set
        End Property

        ''' <summary>
        ''' These setters replace the object without a check. Assigning Nothing makes the next
        ''' ClearCmd, ClearRsp, or the Pack or Parse that uses that object throw
        ''' NullReferenceException.
        ''' </summary>
        Public Property Info_MainSummary() As CMD_INFO_MAIN_SUMMARY Implements ICMD_GET_SET_INFO.Info_MainSummary
            Get
                Return (_Info_MainSummary)
            End Get
            Set(ByVal value As CMD_INFO_MAIN_SUMMARY)
                _Info_MainSummary = value
            End Set
        End Property

        Public Property Info_SensorSummary() As CMD_INFO_SENSOR_SUMMARY Implements ICMD_GET_SET_INFO.Info_SensorSummary
            Get
                Return (_Info_SensorSummary)
            End Get
            Set(ByVal value As CMD_INFO_SENSOR_SUMMARY)
                _Info_SensorSummary = value
            End Set
        End Property

        Public Property Info_ModuleBasicSummary() As CMD_INFO_MODULE_BASIC_SUMMARY Implements ICMD_GET_SET_INFO.Info_ModuleBasicSummary
            Get
                Return (_Info_ModuleBasicSummary)
            End Get
            Set(ByVal value As CMD_INFO_MODULE_BASIC_SUMMARY)
                _Info_ModuleBasicSummary = value
            End Set
        End Property

        Public Property Info_UserProductDescription() As CMD_INFO_USER_PRODUCT_DESCRIPTION Implements ICMD_GET_SET_INFO.Info_UserProductDescription
            Get
                Return (_Info_UserProductDescription)
            End Get
            Set(ByVal value As CMD_INFO_USER_PRODUCT_DESCRIPTION)
                _Info_UserProductDescription = value
            End Set
        End Property

        Public Property Info_UserProductTagName() As CMD_INFO_USER_PRODUCT_TAG_NAME Implements ICMD_GET_SET_INFO.Info_UserProductTagName
            Get
                Return (_Info_UserProductTagName)
            End Get
            Set(ByVal value As CMD_INFO_USER_PRODUCT_TAG_NAME)
                _Info_UserProductTagName = value
            End Set
        End Property

#End Region

#Region "CMD_GET_SET_INFO Response Properties"

        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_INFO.Rsp_StatusGeneral
            Get
                Return (_Rsp_StatusGeneral)
            End Get
        End Property

#End Region

#Region "Pack and Parse"

        ''' <summary>
        ''' Command1 is 2 for this class. Command2 carries the operation and Command3 the info type,
        ''' each as a whole byte.
        ''' </summary>
        Friend Overrides Sub Pack()

            Command.Init()
            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = 0
            Command.SrceAddress = 240
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress()
            Command._Command1 = 2
            Command.Command2 = CType(_Cmd_Operation, Byte)
            Command.Command3 = CType(_Cmd_InfoType, Byte)
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0

            ' For a read, only SENSOR_SUMMARY sends a payload, built by its own Pack; the other
            ' read types send an empty array. For a write, only the user product description and
            ' tag name send a payload; the three summary types send nothing.
            If _Cmd_Operation = EGetSetInfoOperation.GET_INFO Then

                Select Case _Cmd_InfoType

                    Case EInfoType.MAIN_SUMMARY
                        Command.Data = New Byte() {}

                    Case EInfoType.SENSOR_SUMMARY
                        Command.Data = _Info_SensorSummary.Pack()

                    Case EInfoType.MODULE_BASIC_SUMMARY
                        Command.Data = New Byte() {}

                    Case EInfoType.USER_PRODUCT_DESCRIPTION
                        Command.Data = New Byte() {}

                    Case EInfoType.USER_PRODUCT_TAG_NAME
                        Command.Data = New Byte() {}
                End Select

            Else   ' Set Info

                Select Case _Cmd_InfoType

                    Case EInfoType.MAIN_SUMMARY
                        Command.Data = New Byte() {}

                    Case EInfoType.SENSOR_SUMMARY
                        Command.Data = New Byte() {}

                    Case EInfoType.MODULE_BASIC_SUMMARY
                        Command.Data = New Byte() {}

                    Case EInfoType.USER_PRODUCT_DESCRIPTION
                        Command.Data = _Info_UserProductDescription.Pack()

                    Case EInfoType.USER_PRODUCT_TAG_NAME
                        Command.Data = _Info_UserProductTagName.Pack()
                End Select

            End If

            ' The source side is fixed at 240 in all three extended bytes. The destination side is
            ' filled from the full address string.
            Command.ExtendedSrce = New Byte() _
                                {240, _
                                240, _
                                240}
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress())
            ' This runs last, so the zeros replace the DestAddress assigned earlier in this
            ' method. The extended destination bytes are left as SetExtendedDestFull wrote them.
            If _Cmd_BroadcastNetwork Then
                Command.DestNetwork = 0
                Command.DestModule = 0
                Command.DestAddress = 0
            End If
        End Sub

        ''' <summary>
        ''' Copies the general status, then unpacks Response.Data only when the reply has a nonzero
        ''' length and bit 3 of Response.Command2 is clear. The target object is chosen by the
        ''' request's _Cmd_InfoType, not by anything in the reply.
        ''' </summary>
        Friend Overrides Sub Parse()

            ClearRsp()
            _Rsp_StatusGeneral = Response.Status

            If Response.Length() <> 0 Then

                ' Example: a Command2 of 128 gives 128 And 8 = 0, so the data is unpacked; a
                ' Command2 of 136 gives 8, which matches no Case, and every info object is left
                ' cleared.
                Dim Temp As Byte = CType(Response.Command2 And 8, Byte)

                Select Case Temp
                    Case 0
                        Select Case _Cmd_InfoType
                            Case EInfoType.MAIN_SUMMARY
                                _Info_MainSummary.Unpack(Response.Data)

                            Case EInfoType.SENSOR_SUMMARY
                                _Info_SensorSummary.Unpack(Response.Data)

                            Case EInfoType.MODULE_BASIC_SUMMARY
                                _Info_ModuleBasicSummary.Unpack(Response.Data)

                            Case EInfoType.USER_PRODUCT_DESCRIPTION
                                _Info_UserProductDescription.Unpack(Response.Data)

                            Case EInfoType.USER_PRODUCT_TAG_NAME
                                _Info_UserProductTagName.Unpack(Response.Data)

                        End Select

                End Select

            End If

        End Sub

#End Region

    End Class

#End Region

#Region "Base Class CMD_GET_SET_FLASH"

    ''' <summary>
    ''' Builds a command that reads or writes a block of up to 128 bytes at a 32-bit flash address.
    ''' It checks that the reply's length matches the length the reply itself declares.
    ''' </summary>
    <ComVisible(True), _
    ClassInterface(ClassInterfaceType.None)> _
    Friend Class CMD_GET_SET_FLASH
        Inherits CCMD
        Implements ICMD_GET_SET_FLASH

#Region "COM Registration"

        ''' <summary>
        ''' Fixed COM identifiers for this class, its interface and its events. Registered clients
        ''' depend on these values staying unchanged.
        ''' </summary>
        Public Const ClassId As String = "EE60244F-FFD3-413a-A819-5E0D3EC86652"
        Public Const InterfaceId As String = "7C5EEAF4-A3C1-4bc1-938B-2818BC51B737"
        Public Const EventsId As String = "2529E8A8-84E3-405c-BDAB-CA407BE553E3"

#End Region

#Region "CMD_GET_SET_FLASH Specific Enumerations"

        ''' <summary>
        ''' WRITE_FLASH sets the top bit of Command2. Parse relies on this: a reply whose Command2
        ''' is below 128 is treated as a read that carries data bytes.
        ''' </summary>
        Public Enum EGetSetFlashOperation
            READ_FLASH = 0
            WRITE_FLASH = 128
        End Enum

#End Region

#Region "Command Variables"

        Private _Cmd_DestAddress As CAddress
        ''' <summary>
        ''' Sent in byte 0 of the payload for both reads and writes. For writes it also sets how
        ''' many bytes of _Cmd_FlashData are copied, so it must not exceed that array's length.
        ''' </summary>
        Private _Cmd_DataLength As Byte
        Private _Cmd_FlashAddress As UInteger
        Private _Cmd_FlashData() As Byte
        Private _Cmd_Operation As CMD_GET_SET_FLASH.EGetSetFlashOperation

#End Region

#Region "Response Variables"

        Private _Rsp_FlashData() As Byte
        Private _Rsp_FlashAddress As UInteger
        Private _Rsp_DataLength As Byte
        Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
        Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()
            Init()
        End Sub

        Public Sub New(ByVal CopyFrom As CMD_GET_SET_FLASH)
            Throw New Exception("Copy construction not fully implemented.")
        End Sub

#End Region

#Region "Init and Clear of Command and Response Buffers"

        Private Sub Init()
            _Cmd_DestAddress = New CAddress()
            _TimeoutOverride = 0
            Command.Init()
            Response.Init()
            ClearCmd()
            ClearRsp()
        End Sub

        Private Sub ClearCmd()
            _Cmd_DestAddress.Init()
            _Cmd_DataLength = 0
            _Cmd_FlashAddress = 0
            _Cmd_FlashData = New Byte() {}
            _Cmd_Operation = EGetSetFlashOperation.READ_FLASH
        End Sub

        Private Sub ClearRsp()
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
            _Rsp_DataLength = 0
            _Rsp_FlashData = New Byte() {}
            _Rsp_FlashAddress = 0
        End Sub

#End Region

#Region "CMD_GET_SET_FLASH Command Properties"

        Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_FLASH.Cmd_DestAddress
            Get
                Return (_Cmd_DestAddress.FullAddress)
            End Get
            Set(ByVal Value As String)
                _Cmd_DestAddress.FullAddress = Value
            End Set
        End Property

        Public Property Cmd_DataLength() As Byte Implements ICMD_GET_SET_FLASH.Cmd_DataLength
            Get
                Return (_Cmd_DataLength)
            End Get
            Set(ByVal Value As Byte)
                _Cmd_DataLength = Value
            End Set
        End Property


        ''' <summary>
        ''' The address is stored as UInteger but exposed as Integer. Negative values are rejected,
        ''' so the UInteger conversion cannot overflow.
        ''' </summary>
        Public Property Cmd_FlashAddress() As Integer Implements ICMD_GET_SET_FLASH.Cmd_FlashAddress

            Get
                Return (CType(_Cmd_FlashAddress, Integer))
            End Get
            Set(ByVal Value As Integer)
                If Value < 0 Or Value > Integer.MaxValue Then
                    Throw New ArgumentException("Must be an integer value between 0 and 2147483647")
                Else
                    _Cmd_FlashAddress = CType(Value, UInteger)
                End If
            End Set
        End Property


        ''' <summary>
        ''' The 128-byte limit matches the DataLength check in Pack. A Nothing value throws
        ''' NullReferenceException when .Length is read.
        ''' </summary>
        Public Property Cmd_FlashData() As Byte() Implements ICMD_GET_SET_FLASH.Cmd_FlashData
            Get
                Return (_Cmd_FlashData)
            End Get
            Set(ByVal Value As Byte())
                If Value.Length > 128 Then
                    Throw New ArgumentException("Data length cannot exceed 128 bytes")
                Else
                    _Cmd_FlashData = Value
                End If
            End Set
        End Property

        Public Property Cmd_Operation() As CMD_GET_SET_FLASH.EGetSetFlashOperation Implements ICMD_GET_SET_FLASH.Cmd_Operation
            Get
                Return (_Cmd_Operation)
            End Get
            Set(ByVal Value As CMD_GET_SET_FLASH.EGetSetFlashOperation)
                _Cmd_Operation = Value
            End Set
        End Property

#End Region

#Region "CMD_GET_SET_FLASH Response Properties"

        Public ReadOnly Property Rsp_FlashData() As Byte() Implements ICMD_GET_SET_FLASH.Rsp_FlashData
            Get
                Return (_Rsp_FlashData)
            End Get
        End Property


        ''' <summary>
        ''' The reply address is unsigned. Values above Integer.MaxValue throw instead of wrapping,
        ''' and widening to Long keeps the comparison itself from overflowing. Example: 2147483648
        ''' throws; 2147483647 is returned as is.
        ''' </summary>
        Public ReadOnly Property Rsp_FlashAddress() As Integer Implements ICMD_GET_SET_FLASH.Rsp_FlashAddress
            Get
                If CType(_Rsp_FlashAddress, Long) > Integer.MaxValue Then
                    Throw New ArgumentException("FlashAddress out of range")
                Else
                    Return (CType(_Rsp_FlashAddress, Integer))
                End If
            End Get
        End Property

        Public ReadOnly Property Rsp_DataLength() As Byte Implements ICMD_GET_SET_FLASH.Rsp_DataLength
            Get
                Return _Rsp_DataLength
            End Get
        End Property

        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_SET_FLASH.Rsp_StatusIndividual
            Get
                Return (_Rsp_StatusIndividual)
            End Get
        End Property

        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_FLASH.Rsp_StatusGeneral
            Get
                Return (_Rsp_StatusGeneral)
            End Get
        End Property

#End Region

#Region "Pack and Parse"

        ''' <summary>
        ''' Payload layout: byte 0 holds the length and byte 1 stays zero. Bytes 2 to 5 hold the
        ''' address, and for writes the data starts at byte 6.
        ''' </summary>
        Friend Overrides Sub Pack()
            Dim ValueBytes() As Byte
            Dim Count As Integer
            Dim DataLength As Integer
            Dim Offset As Short = 0
            ' _Cmd_DataLength is a Byte and can reach 255, so lengths from 129 to 255 are stopped
            ' here before any of Command is touched.
            If _Cmd_DataLength > 128 Then
                Throw New Exception("DataLength cannot exceed 128 bytes")
            End If

            Command.Init()
            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = 0
            Command.SrceAddress = 240
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress()
            Command._Command1 = 38
            Command.Command2 = CType(_Cmd_Operation, Byte)
            Command.Command3 = 0
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0
            DataLength = 0
            ' Only writes carry data bytes. A read still sends its requested length in byte 0 but
            ' no data.
            If (_Cmd_Operation = EGetSetFlashOperation.WRITE_FLASH) Then
                DataLength = _Cmd_DataLength
            End If


            ' A VB array bound is the upper index, so this allocates 6+DataLength bytes. Example:
            ' a read gives 6 bytes; a 16-byte write gives 22 bytes.
            Dim TempData(5 + DataLength) As Byte

            TempData(0) = _Cmd_DataLength

            ' BitConverter produces the four address bytes in the machine's byte order, and
            ' BlockCopy places them at offsets 2 to 5.
            ValueBytes = System.BitConverter.GetBytes(_Cmd_FlashAddress)
            System.Buffer.BlockCopy(ValueBytes, 0, TempData, 2, 4)

            Count = 0
            ' Copies data into offset 6 onward. If _Cmd_FlashData is shorter than _Cmd_DataLength,
            ' indexing it throws IndexOutOfRangeException.
            If DataLength > 0 Then
                While Count < DataLength
                    TempData(Count + 6) = _Cmd_FlashData(Count)
                    Count = Count + 1
                End While
            End If


            Command.Data = TempData
            Command.ExtendedSrce = New Byte() _
                                    {240, _
                                     240, _
                                     240}
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress())
        End Sub

        ''' <summary>
        ''' Reply layout: byte 0 is the individual status, byte 2 is the data length, bytes 4 to 7
        ''' are the address, and data starts at byte 8. The expected total is 8, plus the data
        ''' length only for a GOOD read; any other length throws.
        ''' </summary>
        Friend Overrides Sub Parse()
            Dim Count As Integer
            Dim DataLength As Short
            ClearRsp()
            _Rsp_StatusGeneral = Response.Status

            ' An empty reply leaves every response field at its cleared value except the general
            ' status.
            If Response.Length <> 0 Then
                _Rsp_StatusIndividual = CType(Response.Data(0), CMessage.EStatusIndividual)
                _Rsp_DataLength = Response.Data(2)

                DataLength = 8  ' Start with fixed portion of Data
                ' Example: a GOOD read of 16 bytes expects Response.Length 24, while a write reply
                ' or a failed read must be exactly 8.
                If _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD And Response.Command2 < 128 Then  ' add Data portion of Data
                    DataLength = CType(DataLength + _Rsp_DataLength, Short)
                End If
                If DataLength <> Response.Length Then
                    Throw New Exception("Unexpected length of data payload, aborting")
                End If


                ' Reads the address from offsets 4 to 7 in the machine's byte order, mirroring the
                ' layout Pack uses for the request.
                _Rsp_FlashAddress = System.BitConverter.ToUInt32(Response.Data, 4)

                Count = 0
                ' Example: with 16 data bytes, indices 8 to 23 go to 0 to 15 of the new array.
                ' When DataLength stayed 8, the loop copies nothing and the array is all zeros.
                If _Rsp_DataLength > 0 Then
                    Dim TempData(_Rsp_DataLength - 1) As Byte
                    Count = 8
                    While Count < DataLength
                        TempData(Count - 8) = Response.Data(Count)
                        Count = Count + 1
                    End While
                    _Rsp_FlashData = TempData
                Else
                    _Rsp_FlashData = New Byte() {}
                End If
            End If
        End Sub

#End Region

    End Class

#End Region

#Region "Base Class CMD_GET_SET_RAM"

    ''' <summary>
    ''' Command Class to read and write RAM
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None), _
    ComVisible(True)> _
    Friend Class CMD_GET_SET_RAM
        Inherits CCMD
        Implements ICMD_GET_SET_RAM

#Region "COM Registration"

        ''' <summary>
        ''' Fixed COM identifiers for this class, its interface and its events. Registered clients
        ''' depend on these values staying unchanged.
        ''' </summary>
        Public Const ClassId As String = "4055A232-5AC3-4e9d-BC5C-BFA84A52EF6B"
        Public Const InterfaceId As String = "7128ECAF-0879-4755-A2B6-366B778AFBE7"
        Public Const EventsId As String = "161B81C6-02AA-448a-8330-0F4267197AEA"

#End Region

#Region "CMD_GET_SET_RAM Specific Enumerations"

        ''' <summary>
        ''' In these values, bit 7 marks a write, bit 6 selects a specified address, and bit 0
        ''' selects the repository list over the graphics list. For example, WRITE_SPECIFIED_ADDRESS
        ''' is 128 + 64 = 192.
        ''' </summary>
        Public Enum EGetSetRamOperation
            READ_CONTROL_GRAPHICS_LIST = 0
            READ_CONTROL_REPOSITORY_LIST = 1
            READ_SPECIFIED_ADDRESS = 64
            WRITE_CONTROL_GRAPHICS_LIST = 128
            WRITE_CONTROL_REPOSITORY_LIST = 129
            WRITE_SPECIFIED_ADDRESS = 192
        End Enum


#End Region

#Region "Command Variables"

        Private _Cmd_DestAddress As CAddress
        ''' <summary>
        ''' Sent in byte 0 of the payload for every operation. For the three write operations it
        ''' also sets how many bytes of _Cmd_RAMData are copied.
        ''' </summary>
        Private _Cmd_DataLength As Byte
        Private _Cmd_RAMAddress As UInteger
        Private _Cmd_RAMData() As Byte
        Private _Cmd_Operation As CMD_GET_SET_RAM.EGetSetRamOperation

#End Region

#Region "Response Variables"

        Private _Rsp_RAMData() As Byte
        Private _Rsp_RAMAddress As UInteger
        Private _Rsp_DataLength As Byte
        Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
        Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()
            Init()
        End Sub

        Public Sub New(ByVal CopyFrom As CMD_GET_SET_RAM)
            Throw New Exception("Copy construction not fully implemented.")
        End Sub

#End Region

#Region "Init and Clear of Command and Response Buffers"

        Private Sub Init()
            _Cmd_DestAddress = New CAddress()
            _TimeoutOverride = 0
            Command.Init()
            Response.Init()
            ClearCmd()
            ClearRsp()
        End Sub

        Private Sub ClearCmd()
            _Cmd_DestAddress.Init()
            _Cmd_DataLength = 0
            _Cmd_RAMAddress = 0
            _Cmd_RAMData = New Byte() {}
            _Cmd_Operation = EGetSetRamOperation.READ_CONTROL_GRAPHICS_LIST
        End Sub

        Private Sub ClearRsp()
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
            _Rsp_DataLength = 0
            _Rsp_RAMData = New Byte() {}
            _Rsp_RAMAddress = 0
        End Sub

#End Region

#Region "CMD_GET_SET_RAM Command Properties"

        Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_GET_SET_RAM.Cmd_DestAddress
            Get
                Return (_Cmd_DestAddress.FullAddress)
            End Get
            Set(ByVal Value As String)
                _Cmd_DestAddress.FullAddress = Value
            End Set
        End Property

        Public Property Cmd_DataLength() As Byte Implements ICMD_GET_SET_RAM.Cmd_DataLength
            Get
                Return (_Cmd_DataLength)
            End Get
            Set(ByVal Value As Byte)
                _Cmd_DataLength = Value
            End Set
        End Property


        ''' <summary>
        ''' The address is stored as UInteger but exposed as Integer. Negative values are rejected,
        ''' so the conversion to UInteger cannot overflow.
        ''' </summary>
        Public Property Cmd_RAMAddress() As Integer Implements ICMD_GET_SET_RAM.Cmd_RAMAddress

            Get
                Return (CType(_Cmd_RAMAddress, Integer))
            End Get
            Set(ByVal Value As Integer)
                If Value < 0 Or Value > Integer.MaxValue Then
                    Throw New ArgumentException("Must be an integer value between 0 and 2147483647")
                Else
                    _Cmd_RAMAddress = CType(Value, UInteger)
                End If
            End Set
        End Property


        ''' <summary>
        ''' The 128-byte limit matches the DataLength check in Pack. A Nothing value throws
        ''' NullReferenceException when .Length is read.
        ''' </summary>
        Public Property Cmd_RAMData() As Byte() Implements ICMD_GET_SET_RAM.Cmd_RAMData
            Get
                Return (_Cmd_RAMData)
            End Get
            Set(ByVal Value As Byte())
                If Value.Length > 128 Then
                    Throw New ArgumentException("Data length cannot exceed 128 bytes")
                Else
                    _Cmd_RAMData = Value
                End If
            End Set
        End Property

        Public Property Cmd_Operation() As CMD_GET_SET_RAM.EGetSetRamOperation Implements ICMD_GET_SET_RAM.Cmd_Operation
            Get
                Return (_Cmd_Operation)
            End Get
            Set(ByVal Value As CMD_GET_SET_RAM.EGetSetRamOperation)
                _Cmd_Operation = Value
            End Set
        End Property

#End Region

#Region "CMD_GET_SET_RAM Response Properties"

        Public ReadOnly Property Rsp_RAMData() As Byte() Implements ICMD_GET_SET_RAM.Rsp_RAMData
            Get
                Return (_Rsp_RAMData)
            End Get
        End Property


        ''' <summary>
        ''' The reply address is unsigned. Values above Integer.MaxValue throw instead of wrapping,
        ''' and widening to Long keeps the comparison itself from overflowing.
        ''' </summary>
        Public ReadOnly Property Rsp_RAMAddress() As Integer Implements ICMD_GET_SET_RAM.Rsp_RAMAddress
            Get
                If CType(_Rsp_RAMAddress, Long) > Integer.MaxValue Then
                    Throw New ArgumentException("RAMAddress out of range")
                Else
                    Return (CType(_Rsp_RAMAddress, Integer))
                End If
            End Get
        End Property

        Public ReadOnly Property Rsp_DataLength() As Byte Implements ICMD_GET_SET_RAM.Rsp_DataLength
            Get
                Return _Rsp_DataLength
            End Get
        End Property

        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_SET_RAM.Rsp_StatusIndividual
            Get
                Return (_Rsp_StatusIndividual)
            End Get
        End Property

        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_RAM.Rsp_StatusGeneral
            Get
                Return (_Rsp_StatusGeneral)
            End Get
        End Property

#End Region

#Region "Pack and Parse"

        ''' <summary>
        ''' Same payload layout as the flash Pack: the length in byte 0, the address in bytes 2 to
        ''' 5, and write data from byte 6. Command1 here is 34.
        ''' </summary>
        Friend Overrides Sub Pack()
            Dim ValueBytes() As Byte
            Dim Count As Integer
            Dim DataLength As Integer
            Dim Offset As Short = 0
            If _Cmd_DataLength > 128 Then
                Throw New Exception("DataLength cannot exceed 128 bytes")
            End If

            Command.Init()
            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = 0
            Command.SrceAddress = 240
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress()
            Command._Command1 = 34
            Command.Command2 = CType(_Cmd_Operation, Byte)
            Command.Command3 = 0
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0
            DataLength = 0
            ' For the defined operations, this picks exactly those with bit 7 set (128, 129 and
            ' 192). Reads at 0, 1 and 64 send no data bytes.
            If (_Cmd_Operation = EGetSetRamOperation.WRITE_SPECIFIED_ADDRESS Or _
                _Cmd_Operation = EGetSetRamOperation.WRITE_CONTROL_REPOSITORY_LIST Or _
                _Cmd_Operation = EGetSetRamOperation.WRITE_CONTROL_GRAPHICS_LIST) Then
                DataLength = _Cmd_DataLength
            End If


            ' Allocates 6+DataLength bytes, since the VB bound is the upper index. A read
            ' therefore always sends exactly 6 bytes.
            Dim TempData(5 + DataLength) As Byte

            TempData(0) = _Cmd_DataLength

            ValueBytes = System.BitConverter.GetBytes(_Cmd_RAMAddress)
            System.Buffer.BlockCopy(ValueBytes, 0, TempData, 2, 4)

            Count = 0
            If DataLength > 0 Then
                While Count < DataLength
                    ' Throws IndexOutOfRangeException if _Cmd_RAMData holds fewer bytes than
                    ' _Cmd_DataLength.
                    TempData(Count + 6) = _Cmd_RAMData(Count)
                    Count = Count + 1
                End While
            End If


            Command.Data = TempData
            Command.ExtendedSrce = New Byte() _
                                    {240, _
                                     240, _
                                     240}
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress())
        End Sub

        ''' <summary>
        ''' Decodes the same reply layout as the flash Parse. The Command2 &lt; 128 test matches the
        ''' three read operations, so only a GOOD read may carry data beyond the first 8 bytes.
        ''' </summary>
        Friend Overrides Sub Parse()
            Dim Count As Integer
            Dim DataLength As Short
            ClearRsp()
            _Rsp_StatusGeneral = Response.Status

            If Response.Length <> 0 Then
                _Rsp_StatusIndividual = CType(Response.Data(0), CMessage.EStatusIndividual)
                _Rsp_DataLength = Response.Data(2)

                DataLength = 8  ' Start with fixed portion of Data
                If _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD And Response.Command2 < 128 Then  ' add Data portion of Data
                    DataLength = CType(DataLength + _Rsp_DataLength, Short)
                End If
                ' Example: a GOOD read of 4 bytes requires Response.Length 12. Any mismatch stops
                ' parsing before the address or data fields are set.
                If DataLength <> Response.Length Then
                    Throw New Exception("Unexpected length of data payload, aborting")
                End If


                _Rsp_RAMAddress = System.BitConverter.ToUInt32(Response.Data, 4)

                Count = 0
                ' Copies Response.Data from offset 8 into an array of _Rsp_DataLength bytes. When
                ' the reply is not a GOOD read, the copy loop does not run and the array stays
                ' zero-filled.
                If _Rsp_DataLength > 0 Then
                    Dim TempData(_Rsp_DataLength - 1) As Byte
                    Count = 8
                    While Count < DataLength
                        TempData(Count - 8) = Response.Data(Count)
                        Count = Count + 1
                    End While
                    _Rsp_RAMData = TempData
                Else
                    _Rsp_RAMData = New Byte() {}
                End If
            End If
        End Sub

#End Region

    End Class
#End Region

End Namespace
