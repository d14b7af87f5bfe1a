' Builds a field recalibration zero, offset or tare request for up to four sensor channels, then
' reads back one status per channel. CMD_FIELD_RECAL_ZOT holds the operation and the address. It
' also owns four CMD_FIELD_RECAL_ZOT_CHAN objects, each with an enable flag, a Single value and a
' reply status. Callers configure each channel through the Channel1 to Channel4 properties before
' Pack runs. Pack turns the enabled channels into Command2 bits and a run of packed Single values,
' always in channel order. Parse uses the reply's own Command2 bits to decide which channels
' receive the one status byte each.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Namespace MSP
  ''' <summary>
  ''' Only ICMD_FIELD_RECAL_ZOT is exposed to COM clients; public members outside that interface
  ''' stay hidden from COM.
  ''' </summary>
  <ComVisible(True), _
   ClassInterface(ClassInterfaceType.None)> _
  Public Class CMD_FIELD_RECAL_ZOT
    Inherits CCMD
    Implements ICMD_FIELD_RECAL_ZOT

    Public Const ClassId As String = "A13A995E-7D06-4de5-81E5-D0FB279ECC3B"
    Public Const InterfaceId As String = "B77DDF8E-89CD-456a-BEF3-9CE420986513"

    Public Const EventsId As String = "CEF299BD-59E9-45dd-BC3F-3C1C38E60920"

#Region "Cmd Variables"
    'Destination Address
    Private _Cmd_DestAddress As CAddress

    'Operation
    Private _Cmd_Operation As EFieldRecalZOTOperation
#End Region

#Region "Rsp Variables"
    'General Status
    Private _Rsp_StatusGeneral As CMessage.EStatusGeneral

    'Channel 1
    Private _Channel1 As CMD_FIELD_RECAL_ZOT_CHAN
    'Channel 2
    Private _Channel2 As CMD_FIELD_RECAL_ZOT_CHAN
    'Channel 3
    Private _Channel3 As CMD_FIELD_RECAL_ZOT_CHAN
    'Channel 4
    Private _Channel4 As CMD_FIELD_RECAL_ZOT_CHAN

#End Region

    ''' <summary>
    ''' Creates the address and the four channel objects, then resets the command and reply state.
    ''' </summary>
    Public Sub New()
      Init()
    End Sub

    Public Sub New(ByVal CopyFrom As CMD_FIELD_RECAL_ZOT)
      Throw New Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' The four channel objects are created once here. ClearCmd and ClearRsp reset them in place,
    ''' so references already returned by Channel1 to Channel4 stay valid. They and the CAddress
    ''' must exist before ClearCmd and ClearRsp call into them.
    ''' </summary>
    Private Sub Init()
      'Destination Address
      _Cmd_DestAddress = New CAddress

      'Channels
      _Channel1 = New CMD_FIELD_RECAL_ZOT_CHAN
      _Channel2 = New CMD_FIELD_RECAL_ZOT_CHAN
      _Channel3 = New CMD_FIELD_RECAL_ZOT_CHAN
      _Channel4 = New CMD_FIELD_RECAL_ZOT_CHAN

      'Timeout
      _TimeoutOverride = 0

      'Message Objects Init
      Command.Init()
      Response.Init()

      'Member Variables Init
      ClearCmd()
      ClearRsp()
    End Sub


    ''' <summary>
    ''' The defaults are the ZERO operation with every channel disabled and value 0. Pack on that
    ''' state sets no channel bits and sends an empty payload.
    ''' </summary>
    Private Sub ClearCmd()
      _Cmd_DestAddress.Init()
      _Cmd_Operation = EFieldRecalZOTOperation.ZERO

      _Channel1.ClearCmd()
      _Channel2.ClearCmd()
      _Channel3.ClearCmd()
      _Channel4.ClearCmd()
    End Sub

    ''' <summary>
    ''' Sets every channel status back to GOOD, so channels missing from a reply do not keep stale
    ''' results.
    ''' </summary>
    Private Sub ClearRsp()
      _Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD
      _Channel1.ClearRsp()
      _Channel2.ClearRsp()
      _Channel3.ClearRsp()
      _Channel4.ClearRsp()
    End Sub

#Region "Cmd Properties"
    Public Property Cmd_DestAddress() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICMD_FIELD_RECAL_ZOT.Cmd_DestAddress
      Get
        Return _Cmd_DestAddress.FullAddress
      End Get
      Set(ByVal value As String)
        _Cmd_DestAddress.FullAddress = value
      End Set
    End Property

    ''' <summary>
    ''' Pack sends this value unchanged as the Command3 byte.
    ''' </summary>
    Public Property Cmd_Operation() As CMD_FIELD_RECAL_ZOT.EFieldRecalZOTOperation Implements ICMD_FIELD_RECAL_ZOT.Cmd_Operation
      Get
        Return _Cmd_Operation
      End Get
      Set(ByVal value As EFieldRecalZOTOperation)
        _Cmd_Operation = value
      End Set
    End Property
#End Region

#Region "Rsp Properties"
    Public ReadOnly Property Rsp_StatusGeneral() As CMessage.EStatusGeneral Implements _
      ICMD_FIELD_RECAL_ZOT.Rsp_StatusGeneral
      Get
        Return _Rsp_StatusGeneral
      End Get
    End Property
#End Region

    ''' <summary>
    ''' These are read-only, so callers set up a channel by writing the Cmd_ properties of the
    ''' returned object.
    ''' </summary>
    Public ReadOnly Property Channel1() As CMD_FIELD_RECAL_ZOT_CHAN Implements ICMD_FIELD_RECAL_ZOT.Channel1
      Get
        Return _Channel1
      End Get
    End Property
    Public ReadOnly Property Channel2() As CMD_FIELD_RECAL_ZOT_CHAN Implements ICMD_FIELD_RECAL_ZOT.Channel2
      Get
        Return _Channel2
      End Get
    End Property
    Public ReadOnly Property Channel3() As CMD_FIELD_RECAL_ZOT_CHAN Implements ICMD_FIELD_RECAL_ZOT.Channel3
      Get
        Return _Channel3
      End Get
    End Property
    Public ReadOnly Property Channel4() As CMD_FIELD_RECAL_ZOT_CHAN Implements ICMD_FIELD_RECAL_ZOT.Channel4
      Get
        Return _Channel4
      End Get
    End Property

    ''' <summary>
    ''' The members take the default values 0 to 4, which Pack casts straight into Command3. For
    ''' example, TARE_TO_VALUE is sent as 3. A value cast into this enum from outside 0 to 255 would
    ''' make CByte throw OverflowException.
    ''' </summary>
    Public Enum EFieldRecalZOTOperation
      ZERO
      OFFSET_TO_VALUE
      OFFSET_BY_VALUE
      TARE_TO_VALUE
      TARE_BY_VALUE
    End Enum

#Region "Pack"
    Friend Overrides Sub Pack()
      'Message Init
      Command.Init()

      'Preamble Bytes
      'Set Preamble Bytes
      Command.Preamble1 = CMessage.EPreamble1.COMMAND
      Command.Preamble2 = CMessage.EPreamble2.EXTENDED_ADDRESSING

      'Set Length
      Command.Length = 0 'Extended Addressing

      'Set Src and Dest Address
      Command.SrceAddress = &HF0
      Command.DestAddress = _Cmd_DestAddress.NetworkAddress

      'Set Command Bytes
      Command._Command1 = &H6
      Command.Command2 = &H0
      ' Command2 starts at 0 so that only the bits ORed in below, one per enabled channel, are
      ' set.
      Command.Command3 = CByte(_Cmd_Operation)

      'Set Channel 1 - 4
      '  Note: Channel flags can be combined, so 
      '  Addition is more appropriate than substitution
      If _Channel1._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CMessage.BIT4
      ' For example, enabling channels 1 and 3 gives Command2 = BIT4 Or BIT6.
      If _Channel2._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CMessage.BIT5
      If _Channel3._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CMessage.BIT6
      If _Channel4._Cmd_EnableChannel Then Command.Command2 = Command.Command2 Or CMessage.BIT7

      'Set Suppress Response Bit
      Command.SuppressResponse = CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE

      'Set Counter
      Command.Counter = 0 'Unused by System

      'Set Data
      Dim DataLength As Int32 = 0
      ' Counts the enabled channels; each one contributes one Single to the payload.
      If (_Channel1._Cmd_EnableChannel) Then DataLength += 1
      If (_Channel2._Cmd_EnableChannel) Then DataLength += 1
      If (_Channel3._Cmd_EnableChannel) Then DataLength += 1
      If (_Channel4._Cmd_EnableChannel) Then DataLength += 1


      ' The payload is sized for exactly the enabled channels. With channels 1 and 3 enabled, it
      ' is 2 * REAL32Size bytes: channel 1 at offset 0 and channel 3 at offset REAL32Size. With
      ' none enabled, it is an empty array.
      Dim Data As Byte() = New Byte(DataLength * REAL32Size - 1) {}
      Dim ByteArray() As Byte = New Byte(REAL32Size - 1) {}

      Dim DataPosition As Integer = 0
      If (_Channel1._Cmd_EnableChannel) Then
        ' BitConverter.GetBytes gives the Single's four bytes in the machine's byte order, and
        ' they are copied unchanged.
        ByteArray = BitConverter.GetBytes(_Channel1._Cmd_Value)
        Data(DataPosition + 0) = ByteArray(0)
        Data(DataPosition + 1) = ByteArray(1)
        Data(DataPosition + 2) = ByteArray(2)
        Data(DataPosition + 3) = ByteArray(3)
        ' Advancing only for enabled channels packs the values without gaps, in channel order 1 to
        ' 4.
        DataPosition += REAL32Size
      End If

      If (_Channel2._Cmd_EnableChannel) Then
        ByteArray = BitConverter.GetBytes(_Channel2._Cmd_Value)
        Data(DataPosition + 0) = ByteArray(0)
        Data(DataPosition + 1) = ByteArray(1)
        Data(DataPosition + 2) = ByteArray(2)
        Data(DataPosition + 3) = ByteArray(3)
        DataPosition += REAL32Size
      End If

      If (_Channel3._Cmd_EnableChannel) Then
        ByteArray = BitConverter.GetBytes(_Channel3._Cmd_Value)
        Data(DataPosition + 0) = ByteArray(0)
        Data(DataPosition + 1) = ByteArray(1)
        Data(DataPosition + 2) = ByteArray(2)
        Data(DataPosition + 3) = ByteArray(3)
        DataPosition += REAL32Size
      End If

      If (_Channel4._Cmd_EnableChannel) Then
        ByteArray = BitConverter.GetBytes(_Channel4._Cmd_Value)
        Data(DataPosition + 0) = ByteArray(0)
        Data(DataPosition + 1) = ByteArray(1)
        Data(DataPosition + 2) = ByteArray(2)
        Data(DataPosition + 3) = ByteArray(3)
        DataPosition += REAL32Size
      End If

      'Set Data Bytes
      Command.Data = Data


      'Set Extended Src Address
      Command.ExtendedSrce = New Byte() {&HF0, _
                                         &HF0, _
                                         &HF0}

      'Set Extended Address of Destination Device
      Command.SetExtendedDestFull(_Cmd_DestAddress.FullAddress)
    End Sub

#End Region

#Region "Parse"
    ''' <summary>
    ''' ClearRsp runs first, and the general status is stored whether or not a payload follows. A
    ''' zero-length reply leaves every channel status at GOOD.
    ''' </summary>
    Friend Overrides Sub Parse()
      'Init Response
      ClearRsp()

      'Set General Status
      _Rsp_StatusGeneral = Response.Status

      'Check Length
      If (Response.Length = 0) Then
        'Return on no data payload
      Else

        'Determine Size of Data
        Dim NumChansEnabled As Int16 = 0
        ' Counts the bits in the reply's Command2, not the request settings, so the device's own
        ' channel list decides the expected size.
        If (Response.Command2 And CMessage.BIT4) <> 0 Then NumChansEnabled += CType(1, Int16)
        If (Response.Command2 And CMessage.BIT5) <> 0 Then NumChansEnabled += CType(1, Int16)
        If (Response.Command2 And CMessage.BIT6) <> 0 Then NumChansEnabled += CType(1, Int16)
        If (Response.Command2 And CMessage.BIT7) <> 0 Then NumChansEnabled += CType(1, Int16)

        ' Each channel status takes one byte. With BIT4 and BIT6 set, the length must be 2.
        Dim ExpectedSize As Int16 = 1

        ' A nonzero payload with no channel bits set gives 0 against that length, so it throws as
        ' well.
        If (NumChansEnabled * ExpectedSize <> Response.Length) Then
          Throw New Exception("Unexpected length of data payload, aborting")
        End If


        ' ParseChan receives this ByRef and advances it, so channels found later read the next
        ' byte. With BIT4 and BIT6, channel 1 gets Data(0) and channel 3 gets Data(1).
        Dim DataPosition As Int16 = 0

        'Channel 1
        If (Response.Command2 And CMessage.BIT4) <> 0 Then
          ParseChan(_Channel1, DataPosition)
        End If
        'Channel 2
        If (Response.Command2 And CMessage.BIT5) <> 0 Then
          ParseChan(_Channel2, DataPosition)
        End If
        'Channel 3
        If (Response.Command2 And CMessage.BIT6) <> 0 Then
          ParseChan(_Channel3, DataPosition)
        End If
        'Channel 4
        If (Response.Command2 And CMessage.BIT7) <> 0 Then
          ParseChan(_Channel4, DataPosition)
        End If

      End If
    End Sub

    ''' <summary>
    ''' Stores the byte at offset as the channel's status, then moves the caller's offset past it.
    ''' </summary>
    Private Sub ParseChan(ByRef oChan As CMD_FIELD_RECAL_ZOT_CHAN, ByRef offset As Int16)
      oChan._Rsp_StatusIndividual = CType(Response.Data(offset + 0), CMessage.EStatusIndividual)
      offset += CType(1, Int16)
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Holds one channel's request inputs and its reply status. Its Friend fields let Pack and Parse
  ''' read and write them directly, while COM clients use the properties.
  ''' </summary>
  <ComVisible(True), _
  ClassInterface(ClassInterfaceType.None)> _
  Public Class CMD_FIELD_RECAL_ZOT_CHAN
    Implements ICMD_FIELD_RECAL_ZOT_CHAN

    Public Const ClassId As String = "FAE8E8CA-5875-4145-9A23-BC26CFEBC252"

    Public Const InterfaceId As String = "A2CCFBCC-237B-428e-944E-58A0CA358CAF"

    Public Const EventsId As String = "23C42293-D9E1-4941-A114-D01596C84105"

#Region "Cmd Variables"
    ''' <summary>
    ''' Pack both sets a Command2 bit and reserves REAL32Size payload bytes when this flag is True.
    ''' </summary>
    Friend _Cmd_EnableChannel As Boolean
    Friend _Cmd_Value As Single
#End Region

#Region "Rsp Variables"
    'Individual Status
    Friend _Rsp_StatusIndividual As CMessage.EStatusIndividual

#End Region

    ''' <summary>
    ''' Starts disabled, with value 0 and status GOOD.
    ''' </summary>
    Public Sub New()
      Init()
    End Sub

    Public Sub New(ByVal CopyFrom As CMD_FIELD_RECAL_ZOT_CHAN)
      Throw New Exception("Copy construction not fully implemented.")
    End Sub

    ''' <summary>
    ''' Resets both the command side and the reply side of the channel in place.
    ''' </summary>
    Friend Sub Init()
      ClearCmd()
      ClearRsp()
    End Sub

    Friend Sub ClearCmd()
      _Cmd_EnableChannel = False
      _Cmd_Value = 0
    End Sub

    Friend Sub ClearRsp()
      _Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD
    End Sub


#Region "Cmd Properties"
    Public Property Cmd_EnableChannel() As Boolean Implements ICMD_FIELD_RECAL_ZOT_CHAN.Cmd_EnableChannel
      Get
        Return _Cmd_EnableChannel
      End Get
      Set(ByVal value As Boolean)
        _Cmd_EnableChannel = value
      End Set
    End Property

    Public Property Cmd_Value() As Single Implements ICMD_FIELD_RECAL_ZOT_CHAN.Cmd_Value
      Get
        Return _Cmd_Value
      End Get
      Set(ByVal value As Single)
        _Cmd_Value = value
      End Set
    End Property
#End Region

#Region "Rsp Properties"

    Public ReadOnly Property Rsp_StatusIndividual() As CMessage.EStatusIndividual Implements _
      ICMD_FIELD_RECAL_ZOT_CHAN.Rsp_StatusIndividual
      Get
        Return _Rsp_StatusIndividual
      End Get
    End Property
#End Region

  End Class
End Namespace
