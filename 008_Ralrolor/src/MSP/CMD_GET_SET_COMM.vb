' Builds and decodes the get/set communication-settings command (command byte 9). It reads or
' writes a module's network address, module address, baud rate or offline mode. Callers fill the
' Cmd_ properties, Pack turns them into Me.Command, and Parse decodes Me.Response into the
' read-only Rsp_ properties. Command fields and response fields are kept apart and reset
' separately by ClearCmd and ClearRsp. The Friend broadcast and suppression flags only change how
' Pack sets response suppression.
Option Explicit On
Option Strict Off
Imports Ralrolor.MSP

Namespace MSP
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class CMD_GET_SET_COMM
    Inherits CCMD
    Implements ICMD_GET_SET_COMM

	Public Const ClassId As String = "B4E30149-F447-4a82-B94E-111CDD61FB21"
	Public Const InterfaceId As String = "AAC399E1-E36E-48c0-B90E-8FAF85EB0D50"
	Public Const EventsId As String = "719CEFD5-6651-4c75-A112-06FBADE86B3C"

	''' <summary>
	''' These values go straight into Command2 and are matched against Response.Command2 in Parse.
	''' Each SET code is its GET code with bit &amp;H80 added, e.g. GET_BAUDRATE 2 and SET_BAUDRATE
	''' &amp;H82 = 130.
	''' </summary>
	Public Enum EGetSetCommOperation
        GET_NETWORK_ADDR = &H0
        GET_MODULE_ADDR = &H1
		GET_BAUDRATE = &H2
        GET_OFFLINE_MODE = &HF
		SET_NETWORK_ADDR = &H80
		SET_MODULE_ADDR = &H81
		SET_BAUDRATE = &H82
        SET_OFFLINE_MODE = &H8F
	End Enum

	'Command Data Members
    Private _Cmd_DestAddress As CAddress

	Private _Cmd_Operation As EGetSetCommOperation
	Private _Cmd_Baudrate As CModule.EBaudrate
    Private _Cmd_OfflineMode As CModule.EOfflineMode
    Private _Cmd_OfflineTime As Integer
	Private _Cmd_NetworkAddr As Integer
	Private _Cmd_ModuleAddr As Integer
	Private _Cmd_BroadcastMode As Boolean
	''' <summary>
	''' When True, Pack asks for no reply whether or not broadcast mode is on.
	''' </summary>
	Friend _Cmd_SuppressResponseToAvoidCrashingControlModule As Boolean

	'Response Data Members
	Private _Rsp_StatusGeneral As CMessage.EStatusGeneral
	Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
	Private _Rsp_BaudRate As CModule.EBaudrate
	''' <summary>
	''' Holds the raw mode byte from the reply (0, &amp;HFF, or 1 for a fixed time); Rsp_OfflineMode
	''' maps it to the enum.
	''' </summary>
	Private _Rsp_OfflineMode As Byte
    Private _Rsp_OfflineTime As Integer
    Private _Rsp_NetworkAddr As Integer
    Private _Rsp_ModuleAddr As Integer

    Sub New()
        MyBase.New()
        Me.Init()
    End Sub

    ''' <summary>
    ''' Always throws, and nothing from CopyFrom is read, so only the parameterless constructor
    ''' gives a usable instance.
    ''' </summary>
    Sub New(ByVal CopyFrom As CMD_GET_SET_COMM)
        MyBase.New()
        Throw New Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' The destination address must exist before ClearCmd, which calls its Init; Command and
    ''' Response are reset before the fields get their defaults.
    ''' </summary>
    Private Sub Init()
        _Cmd_DestAddress = New CAddress
        _TimeoutOverride = 0
        Me.Command.Init()
        Me.Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub

    Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        ' Defaults describe a read of the baud rate. The addresses are set to 40 directly,
        ' bypassing the range checks in the setters.
        _Cmd_Operation = EGetSetCommOperation.GET_BAUDRATE
        _Cmd_Baudrate = CModule.EBaudrate.baud115200
        _Cmd_OfflineMode = CModule.EOfflineMode.ONLINE
        _Cmd_OfflineTime = 0
        _Cmd_NetworkAddr = 40
        _Cmd_ModuleAddr = 40
        _Cmd_BroadcastMode = False
        _Cmd_SuppressResponseToAvoidCrashingControlModule = False
    End Sub

    Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
        _Rsp_BaudRate = CModule.EBaudrate.baudDefault
        _Rsp_OfflineMode = 0
        _Rsp_OfflineTime = 0
        _Rsp_NetworkAddr = 0
        _Rsp_ModuleAddr = 0
    End Sub

    '#####################################################
    '## Public Properties Accessible by .NET and COM Apps
    '#####################################################
    Public Property Cmd_DestAddress() As <System.Runtime.InteropServices.MarshalAs _
    (System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String _
    Implements ICMD_GET_SET_COMM.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_DestAddress.FullAddress = Value
        End Set
    End Property

    Public Property Cmd_Operation() As EGetSetCommOperation Implements ICMD_GET_SET_COMM.Cmd_Operation
		Get
			Return Me._Cmd_Operation
		End Get
		Set(ByVal Value As EGetSetCommOperation)
			Me._Cmd_Operation = Value
		End Set
	End Property

	Public Property Cmd_Baudrate() As CModule.EBaudrate Implements ICMD_GET_SET_COMM.Cmd_Baudrate
		Get
			Return Me._Cmd_Baudrate
		End Get
		Set(ByVal Value As CModule.EBaudrate)
			Me._Cmd_Baudrate = Value
		End Set
	End Property

    Public Property Cmd_OfflineMode() As CModule.EOfflineMode Implements ICMD_GET_SET_COMM.Cmd_OfflineMode
        Get
            Return Me._Cmd_OfflineMode
        End Get
        Set(ByVal Value As CModule.EOfflineMode)
            Me._Cmd_OfflineMode = Value
        End Set
    End Property

    Public Property Cmd_OfflineTime() As Integer Implements ICMD_GET_SET_COMM.Cmd_OfflineTime
        Get
            Return Me._Cmd_OfflineTime
        End Get
        Set(ByVal Value As Integer)
            ' Clamps instead of throwing: 0 becomes 1 and 300 becomes 240, so the value always
            ' fits the single data byte Pack sends for a fixed-time offline mode.
            Me._Cmd_OfflineTime = Value
            If Me._Cmd_OfflineTime < 1 Then
                Me._Cmd_OfflineTime = 1
            End If
            If Me._Cmd_OfflineTime > 240 Then
                Me._Cmd_OfflineTime = 240
            End If
        End Set
    End Property

    Public Property Cmd_NetworkAddr() As Integer Implements ICMD_GET_SET_COMM.Cmd_NetworkAddr
        Get
            Return Me._Cmd_NetworkAddr
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range values throw and keep the old value, so the stored address always stays
            ' below 240, the value Pack uses as source address.
            If (Value < 1) Or (Value > 239) Then
                Throw New ArgumentException("Network Address value out of range, must be between 1 and 239")
            Else
                Me._Cmd_NetworkAddr = Value
            End If
        End Set
    End Property

    Public Property Cmd_ModuleAddr() As Integer Implements ICMD_GET_SET_COMM.Cmd_ModuleAddr
        Get
            Return Me._Cmd_ModuleAddr
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range values throw and leave the previous value in place.
            If (Value < 20) Or (Value > 112) Then
                Throw New ArgumentException("Module Address value out of range, must be between 20 and 112")
            Else
                Me._Cmd_ModuleAddr = Value
            End If
        End Set
    End Property

	''' <summary>
	''' Friend only, so it is not part of the COM interface; Pack reads it to switch on broadcast
	''' suppression.
	''' </summary>
	Friend Property Cmd_BroadcastMode() As Boolean
		Get
			Return Me._Cmd_BroadcastMode
		End Get
		Set(ByVal Value As Boolean)
			Me._Cmd_BroadcastMode = Value
		End Set
	End Property

	Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_COMM.Rsp_StatusGeneral
		Get
			Return Me._Rsp_StatusGeneral
		End Get
	End Property

	Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_SET_COMM.Rsp_StatusIndividual
		Get
			Return Me._Rsp_StatusIndividual
		End Get
	End Property

	Public ReadOnly Property Rsp_Baudrate() As CModule.EBaudrate Implements ICMD_GET_SET_COMM.Rsp_Baudrate
		Get
			Return Me._Rsp_BaudRate
		End Get
	End Property

    Public ReadOnly Property Rsp_OfflineMode() As CModule.EOfflineMode Implements ICMD_GET_SET_COMM.Rsp_OfflineMode
        Get
            ' The reply byte decides the mode: 0 is online and &HFF is offline until reset or
            ' power cycle. Any other value, including the 1 that Parse stores, is offline for a
            ' fixed time.
            Select Case Me._Rsp_OfflineMode
                Case 0 : Return CModule.EOfflineMode.ONLINE
                Case &HFF : Return CModule.EOfflineMode.OFFLINE_RESET_OR_PWRCYCLE
                Case Else : Return CModule.EOfflineMode.OFFLINE_FIXED_TIME
            End Select
        End Get
    End Property

    Public ReadOnly Property Rsp_OfflineTime() As Integer Implements ICMD_GET_SET_COMM.Rsp_OfflineTime
    Get
        Return Me._Rsp_OfflineTime
    End Get
    End Property

    Public ReadOnly Property Rsp_NetworkAddr() As Integer Implements ICMD_GET_SET_COMM.Rsp_NetworkAddr
        Get
            Return Me._Rsp_NetworkAddr
        End Get
    End Property

    Public ReadOnly Property Rsp_ModuleAddr() As Integer Implements ICMD_GET_SET_COMM.Rsp_ModuleAddr
        Get
            Return Me._Rsp_ModuleAddr
        End Get
    End Property

	'#########################################################
	'## Command Implementations Specific to this Command
	'#########################################################
	Friend Overrides Sub Pack()
		Me.Command.Init()
		Me.Command.Preamble1 = CMessage.EPreamble1.COMMAND
		Me.Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
		Me.Command.Length = 0
		Me.Command.SrceAddress = &HF0			'240 decimal
		' Only the network part of the destination goes in the base header; the full address goes
		' into the extended destination further down.
		Me.Command.DestAddress = _Cmd_DestAddress.NetworkAddress
		Me.Command._Command1 = &H9				  '9			Hex 09
		' The operation code itself is the sub-command, e.g. SET_NETWORK_ADDR sends &H80.
		Me.Command.Command2 = _Cmd_Operation
		Me.Command.Command3 = 0
		Me.Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
		Me.Command.Counter = 0
		Select Case _Cmd_Operation
            ' Reads carry no payload; every other operation is a set and carries exactly one byte.
            Case EGetSetCommOperation.GET_BAUDRATE, EGetSetCommOperation.GET_NETWORK_ADDR, EGetSetCommOperation.GET_MODULE_ADDR, EGetSetCommOperation.GET_OFFLINE_MODE
                Me.Command.Data = New Byte() {}
            Case Else
                Me.Command.Data = New Byte() {0}
                Select Case _Cmd_Operation
                    ' With Option Strict Off these Integer and enum values are narrowed to Byte at
                    ' run time, and a value above 255 raises an OverflowException. The setter
                    ' ranges keep the two addresses and the offline time inside 0 to 255.
                    Case EGetSetCommOperation.SET_NETWORK_ADDR : Me.Command.Data(0) = _Cmd_NetworkAddr
                    Case EGetSetCommOperation.SET_MODULE_ADDR : Me.Command.Data(0) = _Cmd_ModuleAddr
                    Case EGetSetCommOperation.SET_BAUDRATE : Me.Command.Data(0) = _Cmd_Baudrate
                    Case EGetSetCommOperation.SET_OFFLINE_MODE
                        Select Case _Cmd_OfflineMode
                            ' For these two modes the enum's own value is the wire byte. For a
                            ' fixed time the clamped offline time (1 to 240) is sent instead, and
                            ' any other mode leaves the byte at 0.
                            Case CModule.EOfflineMode.OFFLINE_RESET_OR_PWRCYCLE, CModule.EOfflineMode.ONLINE : Me.Command.Data(0) = _Cmd_OfflineMode
                            Case CModule.EOfflineMode.OFFLINE_FIXED_TIME : Me.Command.Data(0) = _Cmd_OfflineTime
                        End Select
                End Select
        End Select
        ' The source is &HF0 both in the base header and in all three extended source bytes.
        Me.Command.ExtendedSrce = New Byte() {&HF0, &HF0, &HF0}
		Me.Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
		' Order matters: DestModule is set after SetExtendedDestFull, so that call cannot
		' overwrite the 0 written here.
		If _Cmd_BroadcastMode = True Then
			Me.Command.SuppressResponse = CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_AND_ON_FORWARD
			Me.Command.DestModule = 0			'required!
		End If
		' Checked last, so it suppresses the reply even when broadcast is off.
		If _Cmd_SuppressResponseToAvoidCrashingControlModule = True Then
			Me.Command.SuppressResponse = CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_AND_ON_FORWARD		  'keeps the control module from trying to send a response to a *demo* address
		End If
	End Sub

	Friend Overrides Sub Parse()
		' Clearing first stops values from an earlier reply from surviving into this one when the
		' payload is empty.
		Call ClearRsp()
		_Rsp_StatusGeneral = Me.Response.Status
		' An empty payload sets only the general status. Any payload must be exactly 3 bytes: byte
		' 0 is the individual status and byte 2 the value, and byte 1 is not read.
		If Me.Response.Length <> 0 Then						 'if there is a payload
			If Me.Response.Length <> 3 Then
				Throw New Exception("Unexpected length of data payload, aborting")
			End If
			_Rsp_StatusIndividual = Me.Response.Data(0)
			' The reply's own Command2 picks the field, so a GET and its matching SET decode the
			' same way.
			Select Case Me.Response.Command2
                Case EGetSetCommOperation.GET_BAUDRATE, EGetSetCommOperation.SET_BAUDRATE		 '2 and 130
                    Me._Rsp_BaudRate = Me.Response.Data(2)
                Case EGetSetCommOperation.GET_OFFLINE_MODE, EGetSetCommOperation.SET_OFFLINE_MODE	  '15 and 143
                    Select Case Me.Response.Data(2)
                        Case 0, &HFF
                            Me._Rsp_OfflineMode = Me.Response.Data(2)
                            '0 = Online mode
                            '255 (0xFF) = Offline reset
                        Case Else
                            ' Any other byte is a fixed time. For example, Data(2) = 30 stores
                            ' mode 1 and time 30, and Rsp_OfflineMode then reports
                            ' OFFLINE_FIXED_TIME.
                            Me._Rsp_OfflineMode = 1
                            Me._Rsp_OfflineTime = Me.Response.Data(2)
                            ' 1-240 = Offline fixed time
                    End Select
                Case EGetSetCommOperation.GET_NETWORK_ADDR, EGetSetCommOperation.SET_NETWORK_ADDR	  '0 and 128
                    Me._Rsp_NetworkAddr = Me.Response.Data(2)
                Case EGetSetCommOperation.GET_MODULE_ADDR, EGetSetCommOperation.SET_MODULE_ADDR		 '1 and 129
                    Me._Rsp_ModuleAddr = Me.Response.Data(2)
            End Select
        End If
    End Sub

End Class
End Namespace
