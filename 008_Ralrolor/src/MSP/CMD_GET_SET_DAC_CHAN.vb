Option Explicit On
Option Strict Off

Namespace MSP
''' <summary>
''' Exposed to COM with no generated class interface, so COM clients reach it only through
''' ICMD_GET_SET_DAC_CHAN.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Friend Class CMD_GET_SET_DAC_CHAN
	Implements Ralrolor.MSP.ICMD_GET_SET_DAC_CHAN

	Public Const ClassId As String = "CF9AD832-C6D0-49ae-A187-1BD9E9F91C57"
	Public Const InterfaceId As String = "2C379A0A-B08A-492b-A39A-E2574DBC1C3F"
	Public Const EventsId As String = "A23DB1C7-0798-44d7-8CEA-201FDFD4BB9B"

	'Data Members
	Friend _Cmd_DacData As Int32
	''' <summary>
	''' Kept unsigned here; Rsp_TickStamp hands COM the same 32 bits as a signed Integer.
	''' </summary>
	Friend _Rsp_TickStamp As UInt32
	Friend _Rsp_DacData As Integer

	Sub New()
		MyBase.New()
		' Init clears the command field and then the response fields, so a new instance starts
		' with all three at zero.
		Me.Init()
	End Sub

    Sub New(ByVal CopyFrom As CMD_GET_SET_DAC_CHAN)
        MyBase.New()
        Throw New Exception("Copy construction not fully implemented.")
    End Sub

    Friend Sub Init()
		Me.ClearCmd()
		Me.ClearRsp()
    End Sub

	Friend Sub ClearCmd()
		' Resets only the command value, so response fields survive a command reset.
		_Cmd_DacData = 0
    End Sub

	Friend Sub ClearRsp()
		' Resets both response fields but leaves the command value as set.
		_Rsp_TickStamp = 0
		_Rsp_DacData = 0
    End Sub

	'#####################################################
	'## Public Properties Accessible by .NET and COM Apps
	'#####################################################

	Public Property Cmd_DacData() As Integer Implements ICMD_GET_SET_DAC_CHAN.Cmd_DacData
		Get
			Return Me._Cmd_DacData
		End Get
		Set(ByVal value As Integer)
			' No range check: any Integer is stored unchanged.
			Me._Cmd_DacData = value
		End Set
	End Property

    Public ReadOnly Property Rsp_TickStamp() As Integer Implements ICMD_GET_SET_DAC_CHAN.Rsp_TickStamp
		Get
            ' Reinterprets the unsigned bits as a signed Integer for the COM interface instead of
            ' converting, which would overflow. &HFFFFFFFF comes back as -1.
            Return BitConverter.ToInt32(BitConverter.GetBytes(Me._Rsp_TickStamp), 0)
		End Get
	End Property

	Public ReadOnly Property Rsp_DacData() As Integer Implements ICMD_GET_SET_DAC_CHAN.Rsp_DacData
		Get
			' Already signed, so it is returned without the conversion Rsp_TickStamp needs.
			Return Me._Rsp_DacData
		End Get
	End Property

End Class
End Namespace
