' Builds and decodes the command (command byte &H64) that reads or writes a module's two DAC
' channels, with flags for simulation and for internal or external DAC. The caller sets the
' operation and flags and fills the two CMD_GET_SET_DAC_CHAN objects. Pack packs both channels'
' command values into one payload. Parse writes each channel's tick stamp and value back into
' those same channel objects, so the caller reads results through Channel1 and Channel2.
Option Explicit On
Option Strict Off

Namespace MSP
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
Friend Class CMD_GET_SET_DAC
    Inherits CCMD
    Implements Ralrolor.MSP.ICMD_GET_SET_DAC

	Public Const ClassId As String = "F2011ED2-C34D-47de-A97D-4A0529F74D6F"
	Public Const InterfaceId As String = "BC268C10-3882-458c-8F01-5714ABE65D36"
	Public Const EventsId As String = "300B18B2-3051-427c-8152-CF1A0A090373"

	Public Enum EGetSetDACOperation
		GET_DAC = &H0
		SET_DAC = &H80
	End Enum

	''' <summary>
	''' The three enums use separate bits (&amp;H80, &amp;H40, &amp;H01), so Pack can OR them into a
	''' single Command2 byte.
	''' </summary>
	Public Enum EMainSim
		SIM_ON = &H40
		SIM_OFF = &H0
	End Enum

	Public Enum EIntExt
		INTERNAL_DAC = &H0
		EXTERNAL_DAC = &H1
	End Enum

	'Command Data Members
    Private _Cmd_DestAddress As CAddress
    Private _Cmd_Operation As EGetSetDACOperation
	Private _Cmd_MainSim As EMainSim
	Private _Cmd_IntExt As EIntExt
    ''' <summary>
    ''' The channel objects are handed out through Channel1 and Channel2. Replacing one through its
    ''' setter makes Pack, Parse, ClearCmd and ClearRsp use the new object.
    ''' </summary>
    Private _Channel1 As CMD_GET_SET_DAC_CHAN
    Private _Channel2 As CMD_GET_SET_DAC_CHAN

    'Response Data Members
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

    Sub New()
        MyBase.New()
        Me.Init()
    End Sub

    ''' <summary>
    ''' Always throws and reads nothing from CopyFrom; only the parameterless constructor gives a
    ''' usable instance.
    ''' </summary>
    Sub New(ByVal CopyFrom As CMD_GET_SET_DAC)
        MyBase.New()
        Throw New Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' Both channels must exist before ClearCmd and ClearRsp, which call their Clear methods.
    ''' </summary>
    Private Sub Init()
        _Cmd_DestAddress = New CAddress
        _Channel1 = New CMD_GET_SET_DAC_CHAN
        _Channel2 = New CMD_GET_SET_DAC_CHAN
        _TimeoutOverride = 0
        Me.Command.Init()
        Me.Response.Init()
        ClearCmd()
        ClearRsp()
    End Sub

	Private Sub ClearCmd()
        _Cmd_DestAddress.Init()
        _Cmd_Operation = EGetSetDACOperation.GET_DAC
		_Cmd_MainSim = EMainSim.SIM_OFF
		_Cmd_IntExt = EIntExt.INTERNAL_DAC
        _Channel1.ClearCmd()
		_Channel2.ClearCmd()
    End Sub

	Private Sub ClearRsp()
		_Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
		_Channel1.ClearRsp()
		_Channel2.ClearRsp()
    End Sub

	'#####################################################
	'## Public Properties Accessible by .NET and COM Apps
	'#####################################################
    Public Property Cmd_DestAddress() As <System.Runtime.InteropServices.MarshalAs _
    (System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String _
    Implements ICMD_GET_SET_DAC.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_DestAddress.FullAddress = Value
        End Set
	End Property

	Public Property Cmd_Operation() As EGetSetDACOperation Implements ICMD_GET_SET_DAC.Cmd_Operation
		Get
			Return Me._Cmd_Operation
		End Get
		Set(ByVal Value As EGetSetDACOperation)
			Me._Cmd_Operation = Value
		End Set
	End Property

	Public Property Cmd_MainSim() As EMainSim Implements ICMD_GET_SET_DAC.Cmd_MainSim
		Get
			Return Me._Cmd_MainSim
		End Get
		Set(ByVal Value As EMainSim)
			Me._Cmd_MainSim = Value
		End Set
	End Property

	Public Property Cmd_IntExt() As EIntExt Implements ICMD_GET_SET_DAC.Cmd_IntExt
		Get
			Return Me._Cmd_IntExt
		End Get
		Set(ByVal Value As EIntExt)
			Me._Cmd_IntExt = Value
		End Set
	End Property

    Public Property Channel1() As CMD_GET_SET_DAC_CHAN Implements ICMD_GET_SET_DAC.Channel1
        Get
            Return Me._Channel1
        End Get
        Set(ByVal Value As CMD_GET_SET_DAC_CHAN)
            Me._Channel1 = Value
        End Set
    End Property

    Public Property Channel2() As CMD_GET_SET_DAC_CHAN Implements ICMD_GET_SET_DAC.Channel2
        Get
            Return Me._Channel2
        End Get
        Set(ByVal Value As CMD_GET_SET_DAC_CHAN)
            Me._Channel2 = Value
        End Set
	End Property

	Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_DAC.Rsp_StatusGeneral
		Get
			Return Me._Rsp_StatusGeneral
		End Get
	End Property

	'#########################################################
	'## Command Implementations Specific to this Command
	'#########################################################
	Friend Overrides Sub Pack()
		Dim ByteArray As Byte()

		Me.Command.Init()
		Me.Command.Preamble1 = CMessage.EPreamble1.COMMAND
		Me.Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
		Me.Command.Length = 0
        Me.Command.SrceAddress = &HF0			'240 decimal
		Me.Command.DestAddress = _Cmd_DestAddress.NetworkAddress
		Me.Command._Command1 = &H64			  '100 decimal
		' For example, SET_DAC, SIM_ON and EXTERNAL_DAC give &H80 Or &H40 Or &H01 = &HC1, while a
		' read with the default flags gives 0.
		Me.Command.Command2 = _Cmd_Operation Or _Cmd_MainSim Or _Cmd_IntExt
		Me.Command.Command3 = 0
		Me.Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
		Me.Command.Counter = 0
		' A set sends 8 bytes: four bytes of channel 1's value at offset 0, then four of channel
		' 2's at offset 4, in BitConverter's byte order. A get sends an empty payload.
		If _Cmd_Operation = EGetSetDACOperation.SET_DAC Then
			ReDim ByteArray(7)
			Buffer.BlockCopy(BitConverter.GetBytes(Me._Channel1.Cmd_DacData), 0, ByteArray, 0, 4)
			Buffer.BlockCopy(BitConverter.GetBytes(Me._Channel2.Cmd_DacData), 0, ByteArray, 4, 4)
			Me.Command.Data = ByteArray
		Else
			Me.Command.Data = New Byte() {}
		End If
		Me.Command.ExtendedSrce = New Byte() {&HF0, &HF0, &HF0}
		Me.Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
	End Sub

	Friend Overrides Sub Parse()
		Dim Channels As Integer

		' Clearing first resets both channels' response values, so a reply holding one channel
		' leaves the other at its cleared state.
		Call ClearRsp()
		_Rsp_StatusGeneral = Me.Response.Status
		If Me.Response.Length <> 0 Then						 'if there is a payload
			' Each channel takes 8 bytes, a UInt32 tick stamp followed by an Int32 value. Integer
			' division drops partial blocks: 12 bytes give one channel with the last 4 ignored,
			' and fewer than 8 update neither.
			Channels = Me.Response.Length \ 8
			If Channels >= 1 Then
				_Channel1._Rsp_TickStamp = BitConverter.ToUInt32(Me.Response.Data, 0)
				_Channel1._Rsp_DacData = BitConverter.ToInt32(Me.Response.Data, 4)
			End If
			If Channels >= 2 Then
				_Channel2._Rsp_TickStamp = BitConverter.ToUInt32(Me.Response.Data, 8)
				_Channel2._Rsp_DacData = BitConverter.ToInt32(Me.Response.Data, 12)
			End If
		End If
	End Sub

End Class
End Namespace
