' Builds and decodes the command (command byte &H62) that reads or writes a block of up to 128
' bytes in one of eight EE locations of a module. Pack lays out a 6-byte header holding the length
' and address, followed by the data for a write. Parse checks the reply's 8-byte header against
' the expected total length before copying out the returned bytes. Command and response state live
' in separate fields, reset by ClearCmd and ClearRsp, and Parse clears the response before
' decoding.
Option Explicit On
Option Strict Off

Imports Ralrolor.MSP

Namespace MSP
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Friend Class CMD_GET_SET_EE
	Inherits CCMD
	Implements Ralrolor.MSP.ICMD_GET_SET_EE

	Public Const ClassId As String = "10A62791-F324-4488-ACB4-6BE05EEBF88A"
	Public Const InterfaceId As String = "38BDD35D-03A5-417b-9C05-56022994B009"
	Public Const EventsId As String = "72113F81-478D-445f-8913-F63B8336FFB8"

	Public Enum EGetSetEEOperation
		READ_EE = &H0
		WRITE_EE = &H80
	End Enum

	''' <summary>
	''' Location codes sit in the low bits and combine with the operation's &amp;H80 in Command2,
	''' e.g. WRITE_EE with EE01_SENSOR1 gives &amp;H89.
	''' </summary>
	Public Enum ELocationEE
		EE00_MAIN = 8
		EE01_SENSOR1 = 9
		EE02_SENSOR2 = 10
		EE03_ANALOG = 11
		EE04_SPARE = 12
		EE05_SPARE = 13
		EE06_SPARE = 14
		EE07_SPARE = 15
	End Enum

	'Command Data Members
    Private _Cmd_DestAddress As CAddress
    ''' <summary>
    ''' Number of bytes to read or write, kept apart from the length of _Cmd_EEData; Pack rejects
    ''' values above 128.
    ''' </summary>
    Private _Cmd_DataLength As Byte
	Private _Cmd_EEAddress As UInt32
	Private _Cmd_EEData As Byte()
	Private _Cmd_Operation As EGetSetEEOperation
	Private _Cmd_EELoc As ELocationEE

	'Response Data Members
	Private _Rsp_EEAddress As UInt32
	Private _Rsp_EEData As Byte()
	Private _Rsp_DataLength As Byte
    Private _Rsp_StatusIndividual As CMessage.EStatusIndividual
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

    Sub New()
        MyBase.New()
        Me.Init()
    End Sub

    ''' <summary>
    ''' Always throws and reads nothing from CopyFrom; only the parameterless constructor gives a
    ''' usable instance.
    ''' </summary>
    Sub New(ByVal CopyFrom As CMD_GET_SET_EE)
        MyBase.New()
        Throw New Exception("Copy construction not fully implemented.")
    End Sub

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
        _Cmd_DataLength = 0
        _Cmd_EEAddress = 0
        _Cmd_EEData = New Byte() {}
        _Cmd_Operation = EGetSetEEOperation.READ_EE
        _Cmd_EELoc = ELocationEE.EE00_MAIN
    End Sub

	Private Sub ClearRsp()
        _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
        _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
		_Rsp_DataLength = 0
		_Rsp_EEData = New Byte() {}
        _Rsp_EEAddress = 0
    End Sub

	'#####################################################
	'## Public Properties Accessible by .NET and COM Apps
	'#####################################################
    Public Property Cmd_DestAddress() As <System.Runtime.InteropServices.MarshalAs _
    (System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String _
    Implements ICMD_GET_SET_EE.Cmd_DestAddress
        Get
            Return _Cmd_DestAddress.FullAddress
        End Get
        Set(ByVal Value As String)
            _Cmd_DestAddress.FullAddress = Value
        End Set
    End Property

    Public Property Cmd_DataLength() As Byte Implements ICMD_GET_SET_EE.Cmd_DataLength
        Get
            Return Me._Cmd_DataLength
        End Get
        Set(ByVal Value As Byte)
            Me._Cmd_DataLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as UInt32 and sent as four bytes; negative values are rejected with an
    ''' ArgumentException.
    ''' </summary>
    Public Property Cmd_EEAddress() As Integer Implements ICMD_GET_SET_EE.Cmd_EEAddress
    Get
        Return Me._Cmd_EEAddress
    End Get
    Set(ByVal Value As Integer)
        If Value < 0 Or Value > Int32.MaxValue Then
            Throw New ArgumentException("Must be an integer value between 0 and 2147483647")
        Else
            Me._Cmd_EEAddress = Value
        End If
    End Set

    End Property

    Public Property Cmd_EEData() As Byte() Implements ICMD_GET_SET_EE.Cmd_EEData
        Get
            Return Me._Cmd_EEData
        End Get
        Set(ByVal Value As Byte())
            ' Only caps the array at 128 bytes and does not change Cmd_DataLength, so callers set
            ' both. Passing Nothing fails on the Length check.
            If Value.Length > 128 Then
                Throw New ArgumentException("Data length cannot exceed 128 bytes")
            Else
                Me._Cmd_EEData = Value
            End If
        End Set
    End Property

    Public Property Cmd_Operation() As EGetSetEEOperation Implements ICMD_GET_SET_EE.Cmd_Operation
		Get
			Return Me._Cmd_Operation
		End Get
		Set(ByVal Value As EGetSetEEOperation)
			Me._Cmd_Operation = Value
		End Set
	End Property

	Public Property Cmd_EELoc() As ELocationEE Implements ICMD_GET_SET_EE.Cmd_EELoc
		Get
			Return Me._Cmd_EELoc
		End Get
		Set(ByVal Value As ELocationEE)
			Me._Cmd_EELoc = Value
		End Set
	End Property

    Public ReadOnly Property Rsp_EEAddress() As Integer Implements ICMD_GET_SET_EE.Rsp_EEAddress
    Get
        ' The stored value is unsigned but the property is Integer, so addresses above 2147483647
        ' throw instead of wrapping.
        If Me._Rsp_EEAddress > Int32.MaxValue Then
            Throw New ArgumentException("EEAddress out of range")
        Else
            Return Me._Rsp_EEAddress
        End If
    End Get
    End Property

    Public ReadOnly Property Rsp_EEData() As Byte() Implements ICMD_GET_SET_EE.Rsp_EEData
        Get
            Return Me._Rsp_EEData
        End Get

    End Property

    Public ReadOnly Property Rsp_DataLength() As Byte Implements ICMD_GET_SET_EE.Rsp_DataLength
        Get
            Return Me._Rsp_DataLength
        End Get
    End Property

    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements ICMD_GET_SET_EE.Rsp_StatusIndividual
        Get
            Return Me._Rsp_StatusIndividual
        End Get
    End Property

    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements ICMD_GET_SET_EE.Rsp_StatusGeneral
        Get
            Return Me._Rsp_StatusGeneral
        End Get
    End Property

	'#########################################################
	'## Command Implementations Specific to this Command
	'#########################################################
	Friend Overrides Sub Pack()
		Dim LocalCommandBuffer As Byte()
		Dim EEAddressP() As Byte
		Dim BytesToCopy As Integer
		Dim CopyIndex As Integer
		Dim preamble1length As Short = 0

		' Checked here because Cmd_DataLength is set apart from the data array, whose setter
		' enforces the same 128-byte limit.
		If Me._Cmd_DataLength > 128 Then				  'limit to 1024 bits = 128 bytes
			Throw New Exception("DataLength cannot exceed 128 bytes")
		Else		   'We are good to go
			Me.Command.Init()
			Me.Command.Preamble1 = CMessage.EPreamble1.COMMAND
			Me.Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING
			Me.Command.Length = 0
            Me.Command.SrceAddress = &HF0			'240 decimal
			Me.Command.DestAddress = _Cmd_DestAddress.NetworkAddress
			Me.Command._Command1 = &H62				  '98			Hex 62
			Me.Command.Command2 = Me._Cmd_Operation Or Me._Cmd_EELoc
			Me.Command.Command3 = 0
			Me.Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE
			Me.Command.Counter = 0

			BytesToCopy = 0
            ' Only writes carry data; a read sends just the header with the requested length.
            If _Cmd_Operation = EGetSetEEOperation.WRITE_EE Then BytesToCopy = _Cmd_DataLength
            ' ReDim takes the upper bound, so the buffer holds 6 + BytesToCopy bytes. Byte 0 is
            ' the length, byte 1 stays 0 and bytes 2 to 5 hold the address; writing 4 bytes gives
            ' a 10-byte payload.
            ReDim LocalCommandBuffer(5 + BytesToCopy)
            LocalCommandBuffer(0) = _Cmd_DataLength
            EEAddressP = BitConverter.GetBytes(_Cmd_EEAddress)
            Buffer.BlockCopy(EEAddressP, 0, LocalCommandBuffer, 2, 4)

            'Assign the EE Data bytes, if any, to the byte array
            CopyIndex = 0
            ' For a write, _Cmd_EEData must hold at least _Cmd_DataLength bytes or the index goes
            ' out of range; any extra bytes are not sent.
            If BytesToCopy > 0 Then
                Do While CopyIndex < BytesToCopy
                    LocalCommandBuffer(CopyIndex + 6) = _Cmd_EEData(CopyIndex)
                    CopyIndex += 1
                Loop
            End If
            Me.Command.Data = LocalCommandBuffer
			Me.Command.ExtendedSrce = New Byte() {&HF0, &HF0, &HF0}
			Me.Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
		End If
	End Sub

	Friend Overrides Sub Parse()
        Call ClearRsp()
        _Rsp_StatusGeneral = Response.Status
        If Me.Response.Length <> 0 Then						 'if there is a payload
            ' Reply header: byte 0 is the individual status, byte 2 the data length and bytes 4 to
            ' 7 the address, with data starting at byte 8.
            _Rsp_StatusIndividual = Me.Response.Data(0)
            _Rsp_DataLength = Me.Response.Data(2)
            Dim CopyIndex As Integer
            Dim ResponseLengthNoData As Short = 8
            ' Only a successful read (Command2 below &H80) carries data, so the expected size is 8
            ' plus the length, e.g. 8 + 16 = 24 for a 16-byte read. Writes and failed reads must
            ' be exactly 8 bytes.
            If (_Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD) And (Me.Response.Command2 < &H80) Then
                ResponseLengthNoData += _Rsp_DataLength
            End If
            If ResponseLengthNoData <> Me.Response.Length Then
                Throw New Exception("Unexpected length of data payload, aborting")
            End If
            ' The address is read only after the length check, which guarantees bytes 4 to 7
            ' exist.
            _Rsp_EEAddress = BitConverter.ToUInt32(Me.Response.Data, 4)

            'The EE data bytes follow the 8 byte header of the response
            CopyIndex = 0
            If _Rsp_DataLength > 0 Then
                Dim LocalData() As Byte
                ReDim LocalData(_Rsp_DataLength - 1)
                For CopyIndex = 8 To ResponseLengthNoData - 1
                    LocalData(CopyIndex - 8) = Me.Response.Data(CopyIndex)
                Next CopyIndex
                Me._Rsp_EEData = LocalData
            Else
                Me._Rsp_EEData = New Byte() {}
            End If
        End If
    End Sub
End Class
End Namespace
