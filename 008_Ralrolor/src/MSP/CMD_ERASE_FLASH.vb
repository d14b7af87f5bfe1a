Namespace MSP
    '/// <summary>
    '/// Class definition for Erase flash, MSP Themis specification section 5.6.2
    '/// </summary>
    <Runtime.InteropServices.ComVisible(True)> _
    <Runtime.InteropServices.ClassInterfaceAttribute(Runtime.InteropServices.ClassInterfaceType.None)> _
    Friend Class CMD_ERASE_FLASH : Inherits CCMD
        Implements ICMD_ERASE_FLASH

#Region "Class constants"
        Public Const ClassId As String = "B3A8B468-F669-4916-BDFD-930709B07D8C"
        Public Const InterfaceId As String = "796B9660-684E-4dd9-8ED0-305ED7799AF9"
        Public Const EventsId As String = "A81C65F1-7068-431c-A321-A76E99733034"
#End Region

#Region "Public interface"

        Public Sub New()
            Init()
        End Sub

        Public Sub New(ByVal CopyFrom As CMD_ERASE_FLASH)
            Throw New Exception("Copy construction not fully implemented.")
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

        Private Sub ClearCmd()
            _Cmd_DestAddress.Init()
        End Sub

        Private Sub ClearRsp()
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        End Sub

        Public Property Cmd_DestAddress() As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements ICMD_ERASE_FLASH.Cmd_DestAddress
            Get
                Return _Cmd_DestAddress.FullAddress
            End Get
            Set(ByVal value As String)
                _Cmd_DestAddress.FullAddress = value
            End Set
        End Property

        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_ERASE_FLASH.Rsp_StatusIndividual
            Get
                Return _Rsp_StatusIndividual
            End Get
        End Property

        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_ERASE_FLASH.Rsp_StatusGeneral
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

        Friend Overrides Sub Pack()
            Const DATA_LENGTH As UInt16 = 0 'bytes

            ' Init comes first so that no field from an earlier Pack remains in the message.
            Command.Init()
            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = DATA_LENGTH
            Command.SrceAddress = &HF0
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress
            ' Erase flash is command &H25 with an empty payload. Unlike bootloader init it has no
            ' broadcast mode, and it always asks for a response.
            Command._Command1 = &H25
            Command.Command2 = 0
            Command.Command3 = 0
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0
            Command.Data = New Byte() {}

            Command.ExtendedSrce = New Byte() {&HF0, &HF0, &HF0}
            ' The extended destination comes from the full N.B.M string, while the short
            ' DestAddress carries only the network byte.
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
        End Sub

        Friend Overrides Sub Parse()
            Const DATA_LENGTH As UInt16 = 1 'bytes

            ' Cleared first so that a zero-length response leaves the individual status at GOOD.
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
