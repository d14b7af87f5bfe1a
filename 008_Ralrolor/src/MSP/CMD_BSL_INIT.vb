Namespace MSP
    '/// <summary>
    '/// Class definition for Bootcode Loader Initialization, MSP Themis specification section 5.6.1
    '/// </summary>
    <Runtime.InteropServices.ClassInterfaceAttribute(Runtime.InteropServices.ClassInterfaceType.None)> _
    <Runtime.InteropServices.ComVisible(True)> _
    Friend Class CMD_BSL_INIT : Inherits CCMD
        Implements ICMD_BSL_INIT

#Region "Class constants"

        Public Const ClassId As String = "5DDE9506-7051-473e-97BC-68760BD40B04"
        Public Const InterfaceId As String = "86BC50DA-5035-446d-B7A4-EFFAEFE738A8"
        Public Const EventsId As String = "CC6AC0BF-7149-4e6a-9DB2-9B6CBA13DE0F"

#End Region

#Region "Public interface"

        '/// <summary>
        '/// Default Constructor Class
        '/// </summary>
        Public Sub New()
            Init()
        End Sub

        '/// <summary>
        '/// Copy Constructor Class
        '/// </summary>
        '/// <param name="CopyFrom">An existing CMD_... object to copy</param>
        Public Sub New(ByVal CopyFrom As CMD_BSL_INIT)
            Throw New Exception("Copy construction not fully implemented")
        End Sub

        ''' <summary>
        ''' _Cmd_DestAddress must be created before ClearCmd, which calls its Init.
        ''' </summary>
        Private Sub Init()
            _Cmd_DestAddress = New CAddress

            _TimeoutOverride = 0

            Command.Init()
            Response.Init()
            ClearCmd()
            ClearRsp()
        End Sub

        ''' <summary>
        ''' Resets the command to the broadcast-type address, non-broadcast mode, and a response
        ''' that is not suppressed.
        ''' </summary>
        Private Sub ClearCmd()
            _Cmd_DestAddress.Init()
            _Cmd_BroadcastMode = False
            _Cmd_SuppressResponseType = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
        End Sub

        Private Sub ClearRsp()
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        End Sub

        Public Property Cmd_DestAddress() As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements ICMD_BSL_INIT.Cmd_DestAddress
            Get
                Return _Cmd_DestAddress.FullAddress
            End Get
            Set(ByVal value As String)
                ' An invalid string throws ArgumentException from CAddress, and some address bytes
                ' may already have changed by then.
                _Cmd_DestAddress.FullAddress = value
            End Set
        End Property

        Public Property Cmd_BroadcastMode() As Boolean Implements ICMD_BSL_INIT.Cmd_BroadcastMode
            '/// <summary>
            '/// <para>When set to False (default), this initializes the bootcode loader with a specific HAN address.</para>
            '/// <para>If set to True, this initializes the bootcode loader with a HAN address of FF FF FF in broadcast mode.</para>
            '/// </summary>
            Get
                Return _Cmd_BroadcastMode
            End Get
            Set(ByVal value As Boolean)
                _Cmd_BroadcastMode = value
            End Set
        End Property

        ''' <summary>
        ''' This is Friend only, so COM clients cannot set it. Broadcast mode in Pack replaces
        ''' whatever it holds.
        ''' </summary>
        Friend Property Cmd_SuppressResponseType() As CMessage.ESuppressResponse
            '/// <summary>
            '/// Sets the desired response suppression to be included in the message.  When not set, the commands default of DO_NOT_SUPPRESS_RESPONSE is used.
            '/// Enumerated to ESuppressResponse.
            '/// </summary>
            Get
                Return _Cmd_SuppressResponseType
            End Get
            Set(ByVal value As CMessage.ESuppressResponse)
                _Cmd_SuppressResponseType = value
            End Set
        End Property

        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_BSL_INIT.Rsp_StatusIndividual
            Get
                Return _Rsp_StatusIndividual
            End Get
        End Property

        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_BSL_INIT.Rsp_StatusGeneral
            Get
                Return _Rsp_StatusGeneral
            End Get
        End Property

#End Region

#Region "Private data and methods"

        '/// <summary>
        '/// Field containing the desired address of the bootload device.
        '/// </summary>
        Private _Cmd_DestAddress As CAddress

        '/// <summary>
        '/// Field for Response Status, MSP Themis specification section 5.6.1
        '/// </summary>
        Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
        Private _Rsp_StatusIndividual As CMessage.EStatusIndividual

        Private _Cmd_BroadcastMode As Boolean
        Private _Cmd_SuppressResponseType As CMessage.ESuppressResponse

        Friend Overrides Sub Pack()
            Const DATA_LENGTH As UInt16 = 0 'bytes

            ' Init comes first so that no field from an earlier Pack remains in the message.
            Command.Init()

            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = DATA_LENGTH
            ' The source is &HF0 in both the short field and the three extended bytes, the same
            ' value CAddress uses as its default.
            Command.SrceAddress = &HF0
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress
            Command._Command1 = &H20
            Command.Command2 = 0
            Command.Command3 = 0
            Command.SuppressResponse = _Cmd_SuppressResponseType
            Command.Counter = 0
            Command.Data = New Byte() {}

            Command.ExtendedSrce = New Byte() {&HF0, &HF0, &HF0}
            ' The extended destination comes from the full N.B.M string, while the short
            ' DestAddress above carries only the network byte.
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)

            '--- if broadcast mode override the Module address according to the spec
            If _Cmd_BroadcastMode Then
                ' This runs after SetExtendedDestFull so that it replaces the module byte taken
                ' from the address. Broadcast mode also forces SUPPRESS_IMMEDIATE_RESPONSE,
                ' whatever Cmd_SuppressResponseType holds.
                Command.DestModule = &H0
                Command.SuppressResponse = CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_RESPONSE
            End If

        End Sub

        Friend Overrides Sub Parse()
            Const DATA_LENGTH As UInt16 = 1 'bytes

            ' Cleared first so that a zero-length response reports GOOD individual status rather
            ' than a value left from an earlier Parse.
            ClearRsp()

            '/// <summary>
            '/// Since the response does not have a General Status nor a RESPONSE_TYPE
            '/// field, the original value returned from the serial driver must be examined.
            '/// This value is pulled by the Response.Status property in order to determine
            '/// the properties completion status.
            '/// </summary>
            _Rsp_StatusGeneral = Response.Status

            '/// <summary>
            '/// If the response message length is not zero, see if it matches our expected
            '/// length.  If it matches the expected value populate the _Rsp_StatusIndividual field.
            '/// If the response length is zero, then this property is not populated.
            '/// </summary>

            If (Response.Length <> 0) Then

                ' Any non-zero length other than one byte throws. The general status has already
                ' been stored by this point.
                If (DATA_LENGTH <> Response.Length) Then Throw New Exception("Unexpected length of data payload, aborting")

                _Rsp_StatusIndividual = CType(Response.Data(0), CMessage.EStatusIndividual)

            End If

        End Sub

#End Region

    End Class

End Namespace
