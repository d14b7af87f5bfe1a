Namespace MSP

    '/// <summary>
    '/// <para>Class definition for Field-Mode Recalibration (User), MSP Themis specification section 5.2.22.</para>
    '/// </summary>
    <Runtime.InteropServices.ClassInterfaceAttribute(Runtime.InteropServices.ClassInterfaceType.None)> _
    <Runtime.InteropServices.ComVisible(True)> _
    Public Class CMD_FIELD_RECAL_FINISH : Inherits CCMD
        Implements ICMD_FIELD_RECAL_FINISH


#Region "Public interface"

        '/// <summary>
        '/// Class constants.
        '/// </summary>
        Public Const ClassId As String = "24E19FB6-1C93-432f-BDE5-C84F9D15DF53"
        Public Const InterfaceId As String = "B2490BD7-1F46-4dd9-AB51-71F6FD6485AE"
        Public Const EventsId As String = "679C9636-A8EE-4fe7-A8DF-BEAAF1493D7B"

        Public Sub New()
            Init()
        End Sub

        '/// <summary>
        '/// Initializes this codec object.
        '/// </summary>
        Private Sub Init()
            ' _Cmd_DestAddress must be created before ClearCmd, which calls its Init.
            _Cmd_DestAddress = New CAddress

            _TimeoutOverride = 0

            Command.Init()
            Response.Init()
            ClearCmd()
            ClearRsp()
        End Sub

        '/// <summary>
        '/// Clears all "command" fields in this codec object.
        '/// </summary>
        Private Sub ClearCmd()
            _Cmd_DestAddress.Init()

            _Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1
            _Cmd_RecalNumber = 0
            _Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.VIEW
            ' ABORT is the default, so a Pack that never sets Cmd_FinishOperation sends an abort.
            ' The recal operation defaults to VIEW and is sent exactly as set.
            _Cmd_FinishOperation = EFieldRecalFinishOperation.ABORT
            _Cmd_RecalState = CMD_FIELD_RECAL_STATE.ERecalState.DISABLED

        End Sub

        '/// <summary>
        '/// Clears all "response" fields in this codec object.
        '/// </summary>
        Private Sub ClearRsp()
            ' The Rsp_ defaults match the Cmd_ defaults. After a zero-length response they read as
            ' GOOD, 0, VIEW, ABORT and DISABLED.
            _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
            _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD

            _Rsp_RecalNumber = 0
            _Rsp_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.VIEW
            _Rsp_FinishOperation = EFieldRecalFinishOperation.ABORT
            _Rsp_RecalState = CMD_FIELD_RECAL_STATE.ERecalState.DISABLED

        End Sub

        Public Property Cmd_DestAddress() As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_FINISH.Cmd_DestAddress
            Get
                Return _Cmd_DestAddress.FullAddress
            End Get
            Set(ByVal value As String)
                _Cmd_DestAddress.FullAddress = value
            End Set
        End Property

        ''' <summary>
        ''' Only CHANNEL_1 to CHANNEL_4 set a channel bit in Command2. Any other value sends
        ''' &amp;H06 with no channel bit.
        ''' </summary>
        Public Property Cmd_Channel() As CSensor.ECMSChannel Implements ICMD_FIELD_RECAL_FINISH.Cmd_Channel
            Get
                Return _Cmd_Channel
            End Get
            Set(ByVal value As CSensor.ECMSChannel)
                _Cmd_Channel = value
            End Set
        End Property

        ''' <summary>
        ''' Sent unchanged as data byte 0, and any value from 0 to 255 passes through.
        ''' </summary>
        Public Property Cmd_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_FINISH.Cmd_RecalNumber
            Get
                Return _Cmd_RecalNumber
            End Get
            Set(ByVal value As Byte)
                _Cmd_RecalNumber = value
            End Set
        End Property

        Public Property Cmd_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_FINISH.Cmd_RecalOperation
            '/// <summary>
            '/// See documentation of .Rsp_RecalOperation
            '/// </summary>
            Get
                Return _Cmd_RecalOperation
            End Get
            Set(ByVal value As CMD_FIELD_RECAL_START.ERecalOperation)
                _Cmd_RecalOperation = value
            End Set
        End Property

        Public Property Cmd_FinishOperation() As EFieldRecalFinishOperation Implements ICMD_FIELD_RECAL_FINISH.Cmd_FinishOperation
            '/// <summary>
            '/// See documentation of .Rsp_FinishOperation
            '/// </summary>
            Get
                Return _Cmd_FinishOperation
            End Get
            Set(ByVal value As EFieldRecalFinishOperation)
                _Cmd_FinishOperation = value
            End Set
        End Property

        Public Property Cmd_RecalState() As CMD_FIELD_RECAL_STATE.ERecalState Implements ICMD_FIELD_RECAL_FINISH.Cmd_RecalState
            '/// <summary>
            '/// See documentation of .Rsp_RecalState
            '/// </summary>
            Get
                Return _Cmd_RecalState
            End Get
            Set(ByVal value As CMD_FIELD_RECAL_STATE.ERecalState)
                _Cmd_RecalState = value
            End Set
        End Property

        Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_FIELD_RECAL_FINISH.Rsp_StatusGeneral
            Get
                Return _Rsp_StatusGeneral
            End Get
        End Property

        Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_FIELD_RECAL_FINISH.Rsp_StatusIndividual
            Get
                Return _Rsp_StatusIndividual
            End Get
        End Property

        Public ReadOnly Property Rsp_RecalNumber() As Byte Implements ICMD_FIELD_RECAL_FINISH.Rsp_RecalNumber
            '/// <summary>
            '/// This value is available upon reception of a Success or Completion MESSAGE_TYPE.
            '/// <para>The return value is a number (0-255) containing the recal number whose state was impacted by the Field Recal Finish command.</para>
            '/// </summary>
            Get
                Return _Rsp_RecalNumber
            End Get
        End Property

        Public ReadOnly Property Rsp_RecalOperation() As CMD_FIELD_RECAL_START.ERecalOperation Implements ICMD_FIELD_RECAL_FINISH.Rsp_RecalOperation
            '/// <summary>
            '/// This value is available upon reception of a Success or Completion MESSAGE_TYPE.
            '/// <para>The return value is a ERecalOperation enumeration indicating the type of operation to be performed on the recalibration number.
            '/// For this command the operation is always Finish Recalibration (FINISH_RECAL)</para>
            '/// </summary>
            Get
                Return _Rsp_RecalOperation
            End Get
        End Property

        Public ReadOnly Property Rsp_FinishOperation() As EFieldRecalFinishOperation Implements ICMD_FIELD_RECAL_FINISH.Rsp_FinishOperation
            '/// <summary>
            '/// This value is available upon reception of a Success or Completion MESSAGE_TYPE.
            '/// <para>The return value is a EFieldRecalFinishOperation enumeration. When enumerated as ABORT (default) the MSP will abort this recalibration.
            '/// When enumerated as SAVE the MSP will keep the results of this recalibration.</para>
            '/// </summary>
            Get
                Return _Rsp_FinishOperation
            End Get
        End Property

        Public ReadOnly Property Rsp_RecalState() As CMD_FIELD_RECAL_STATE.ERecalState Implements ICMD_FIELD_RECAL_FINISH.Rsp_RecalState
            '/// <summary>
            '/// This value is available upon reception of a Success or Completion MESSAGE_TYPE.
            '/// <para>The return value is a ERecalState enumeration indicating the current state of the recalibration.</para>
            '/// </summary>
            Get
                Return _Rsp_RecalState
            End Get
        End Property

        ''' <summary>
        ''' Byte-backed because Pack copies the value straight into data byte 2.
        ''' </summary>
        Public Enum EFieldRecalFinishOperation As Byte
            ABORT = 0
            SAVE = 1
        End Enum

#End Region

#Region "Private data and methods"

        '/// <summary>
        '/// Field containing the desired address of the device.
        '/// </summary>
        Private _Cmd_DestAddress As CAddress
        Private _Cmd_Channel As CSensor.ECMSChannel
        Private _Cmd_RecalNumber As Byte
        Private _Cmd_RecalOperation As CMD_FIELD_RECAL_START.ERecalOperation
        Private _Cmd_FinishOperation As EFieldRecalFinishOperation
        Private _Cmd_RecalState As CMD_FIELD_RECAL_STATE.ERecalState

        '/// <summary>
        '/// Holds the enumerated status value returned from the MSP when using the response parser
        '/// </summary>
        Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
        Private _Rsp_StatusIndividual As CMessage.EStatusIndividual

        Private _Rsp_RecalNumber As Byte
        Private _Rsp_RecalOperation As CMD_FIELD_RECAL_START.ERecalOperation
        Private _Rsp_FinishOperation As EFieldRecalFinishOperation
        Private _Rsp_RecalState As CMD_FIELD_RECAL_STATE.ERecalState

        '/// <summary>
        '/// Populates the "Command" message object from the "command" parameters.
        '/// </summary>
        Friend Overrides Sub Pack()
            Command.Init()
            Command.Preamble1 = CMessage.EPreamble1.COMMAND
            Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
            Command.Length = 0

            Command.SrceAddress = &HF0
            Command.DestAddress = _Cmd_DestAddress.NetworkAddress

            Command._Command1 = &H6
            ' The low nibble &H6 is fixed. The Select below ORs one channel bit into the high
            ' nibble; for example, CHANNEL_1 gives &H16 and CHANNEL_4 gives &H86.
            Command.Command2 = &H6
            Command.Command3 = &H0

            Select Case _Cmd_Channel
                Case CSensor.ECMSChannel.CHANNEL_1
                    Command.Command2 = Command.Command2 Or &H10
                Case CSensor.ECMSChannel.CHANNEL_2
                    Command.Command2 = Command.Command2 Or &H20
                Case CSensor.ECMSChannel.CHANNEL_3
                    Command.Command2 = Command.Command2 Or &H40
                Case CSensor.ECMSChannel.CHANNEL_4
                    Command.Command2 = Command.Command2 Or &H80
            End Select
            Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
            Command.Counter = 0
            ' The data layout is recal number, recal operation, finish operation, recal state. The
            ' response echoes these four at bytes 2 to 5.
            Command.Data = New Byte() {&H0, &H0, &H0, &H0}

            Command.Data(&H0) = _Cmd_RecalNumber
            Command.Data(&H1) = _Cmd_RecalOperation
            Command.Data(&H2) = _Cmd_FinishOperation
            Command.Data(&H3) = _Cmd_RecalState

            Command.ExtendedSrce = New Byte() {&HF0, &HF0, &HF0}
            ' The extended destination comes from the full N.B.M string, while the short
            ' DestAddress carries only the network byte.
            Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)

        End Sub

        Friend Overrides Sub Parse()
            ' The response is six bytes: individual status at 0, then the four echoed fields at 2
            ' to 5. Byte 1 is not read.
            Const DATA_LENGTH As UInt16 = &H6

            ' Cleared first so that a zero-length response leaves every Rsp_ field at its default
            ' rather than a value from an earlier Parse.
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
            '/// length.  If it matches the expected value populate the _Rsp_... fields.
            '/// If the response length is zero, then these properties are not populated.
            '/// </summary>
            If Response.Length <> 0 Then
                ' Any non-zero length other than six bytes throws, after the general status has
                ' been stored and before any Rsp_ field changes.
                If DATA_LENGTH <> Response.Length Then Throw New Exception("Unexpected length of data payload, aborting")

                ' Each byte converts directly to its enum. A code with no named member is kept as
                ' its number.
                _Rsp_StatusIndividual = Response.Data(&H0)
                _Rsp_RecalNumber = Response.Data(&H2)
                _Rsp_RecalOperation = Response.Data(&H3)
                _Rsp_FinishOperation = Response.Data(&H4)
                _Rsp_RecalState = Response.Data(&H5)
            End If

        End Sub

#End Region
    End Class
End Namespace
