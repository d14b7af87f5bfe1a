Namespace MSP

    ''' <summary>
    ''' One MSP frame: a 12-byte header PRE1 PRE2 LEN SADD DADD CMD1 CMD2 CMD3 STAT CNTR CRCL CRCH,
    ''' then LEN data bytes, then 6 extended-address bytes (source N,B,M, destination N,B,M) when
    ''' Preamble2 is EXTENDED_ADDRESSING. The CRC (see CRC) covers bytes 0 to 9, the data and the
    ''' extended bytes; its low byte goes first. The STAT byte carries SuppressResponse in a command
    ''' and the general status in a response.
    ''' </summary>
    Public Class CMessage

#Region "Constants and enums"

        Public Const BIT0 As Byte = &H1
        Public Const BIT1 As Byte = &H2
        Public Const BIT2 As Byte = &H4
        Public Const BIT3 As Byte = &H8
        Public Const BIT4 As Byte = &H10
        Public Const BIT5 As Byte = &H20
        Public Const BIT6 As Byte = &H40
        Public Const BIT7 As Byte = &H80

        Public Const HeaderLength As Integer = 12
        Public Const ExtendedAddressLength As Integer = 6

        Public Enum EPreamble1 As Byte
            COMMAND = &H80
            RESPONSE = &H40
        End Enum

        Public Enum EPreamble2 As Byte
            NORMAL_ADDRESSING = &H0
            EXTENDED_ADDRESSING = &H1
        End Enum

        ''' <summary>Command1 byte of each command, as the CMD_ classes' Pack write it.</summary>
        Public Enum ECommand1 As Byte
            CMD_RESET = &H0
            CMD_GET_SET_INFO = &H2
            CMD_GET_SET_UNITS = &H3
            CMD_GET_MEAS = &H4
            CMD_MEAS_SIM_MODE = &H5
            CMD_FIELD_RECAL = &H6
            CMD_GET_SET_RTCLOCK = &H7
            CMD_GET_SET_FILTER = &H8
            CMD_GET_SET_COMM = &H9
            CMD_BSL_INIT = &H20
            CMD_GET_SET_ADDRESS = &H21
            CMD_GET_SET_RAM = &H22
            CMD_JUMP_TO_MEM = &H23
            CMD_UPDATE_FLASH = &H24
            CMD_ERASE_FLASH = &H25
            CMD_GET_SET_FLASH = &H26
            CMD_MODULE_SETUP = &H40
            CMD_GET_SET_FILE_INFO = &H51
            CMD_GET_SET_FILE = &H52
            CMD_GET_SET_IO = &H60
            CMD_GET_SET_EE = &H62
            CMD_GET_ADC = &H63
            CMD_GET_SET_DAC = &H64
        End Enum

        ''' <summary>STAT byte of a command: bit 0 suppresses the immediate response, bit 1 the forwarded one.</summary>
        Public Enum ESuppressResponse As Byte
            DO_NOT_SUPPRESS_RESPONSE = &H0
            SUPPRESS_IMMEDIATE_RESPONSE = &H1
            SUPPRESS_ON_FORWARD = &H2
            SUPPRESS_IMMEDIATE_AND_ON_FORWARD = &H3
        End Enum

        ''' <summary>STAT byte of a response.</summary>
        Public Enum EStatusGeneral As Byte
            GOOD = &H0
            CMD1_UNSUP_OR_INVLD = &H1
            CMD2_UNSUP_OR_INVLD = &H2
            CMD3_UNSUP_OR_INVLD = &H3
        End Enum

        ''' <summary>First data byte of most responses.</summary>
        Public Enum EStatusIndividual As Byte
            GOOD = &H0
            SENSOR_NOT_ACTIVE = &H1
            MEM_DATA_LOC_INVLD = &H2
        End Enum

#End Region

#Region "Fields"

        Private _Preamble1 As EPreamble1
        Private _Preamble2 As EPreamble2
        Private _Length As Byte
        Private _SrceAddress As Byte
        Private _DestAddress As Byte
        ''' <summary>Written directly by the CMD_ classes' Pack.</summary>
        Friend _Command1 As Byte
        Private _Command2 As Byte
        Private _Command3 As Byte
        Private _Status As Byte
        Private _Counter As Byte
        Private _CRC As UInt16
        Private _Data As Byte()
        Private _Extended As Byte()

#End Region

        Public Sub New()
            Init()
        End Sub

        ''' <summary>Zeroes every field; Data becomes empty.</summary>
        Public Sub Init()
            _Preamble1 = 0 : _Preamble2 = 0 : _Length = 0
            _SrceAddress = 0 : _DestAddress = 0
            _Command1 = 0 : _Command2 = 0 : _Command3 = 0
            _Status = 0 : _Counter = 0 : _CRC = 0
            _Data = New Byte() {}
            _Extended = New Byte(ExtendedAddressLength - 1) {}
        End Sub

#Region "Header fields"

        Public Property Preamble1() As EPreamble1
            Get
                Return _Preamble1
            End Get
            Set(ByVal value As EPreamble1)
                _Preamble1 = value
            End Set
        End Property

        Public Property Preamble2() As EPreamble2
            Get
                Return _Preamble2
            End Get
            Set(ByVal value As EPreamble2)
                _Preamble2 = value
            End Set
        End Property

        ''' <summary>Number of data bytes; setting Data sets it too.</summary>
        Public Property Length() As Byte
            Get
                Return _Length
            End Get
            Set(ByVal value As Byte)
                _Length = value
            End Set
        End Property

        Public Property SrceAddress() As Byte
            Get
                Return _SrceAddress
            End Get
            Set(ByVal value As Byte)
                _SrceAddress = value
            End Set
        End Property

        Public Property DestAddress() As Byte
            Get
                Return _DestAddress
            End Get
            Set(ByVal value As Byte)
                _DestAddress = value
            End Set
        End Property

        Public ReadOnly Property Command1() As Byte
            Get
                Return _Command1
            End Get
        End Property

        Public Property Command2() As Byte
            Get
                Return _Command2
            End Get
            Set(ByVal value As Byte)
                _Command2 = value
            End Set
        End Property

        Public Property Command3() As Byte
            Get
                Return _Command3
            End Get
            Set(ByVal value As Byte)
                _Command3 = value
            End Set
        End Property

        ''' <summary>STAT byte read as a response's general status.</summary>
        Public Property Status() As EStatusGeneral
            Get
                Return CType(_Status, EStatusGeneral)
            End Get
            Set(ByVal value As EStatusGeneral)
                _Status = value
            End Set
        End Property

        ''' <summary>STAT byte read as a command's response suppression.</summary>
        Public Property SuppressResponse() As ESuppressResponse
            Get
                Return CType(_Status, ESuppressResponse)
            End Get
            Set(ByVal value As ESuppressResponse)
                _Status = value
            End Set
        End Property

        Public Property Counter() As Byte
            Get
                Return _Counter
            End Get
            Set(ByVal value As Byte)
                _Counter = value
            End Set
        End Property

        ''' <summary>The data bytes (the array itself, not a copy); Nothing stands for none.</summary>
        Public Property Data() As Byte()
            Get
                Return _Data
            End Get
            Set(ByVal value As Byte())
                If value Is Nothing Then value = New Byte() {}
                _Length = CByte(value.Length)
                _Data = value
            End Set
        End Property

        ''' <summary>The 12 header bytes, CRC included.</summary>
        Public Property Header() As Byte()
            Get
                Return New Byte() {_Preamble1, _Preamble2, _Length, _SrceAddress, _DestAddress, _Command1, _Command2, _Command3, _Status, _Counter, CByte(_CRC And &HFF), CByte(_CRC >> 8)}
            End Get
            Set(ByVal value As Byte())
                _Preamble1 = value(0) : _Preamble2 = value(1) : _Length = value(2)
                _SrceAddress = value(3) : _DestAddress = value(4)
                _Command1 = value(5) : _Command2 = value(6) : _Command3 = value(7)
                _Status = value(8) : _Counter = value(9)
                _CRC = CUShort(value(10) Or (CInt(value(11)) << 8))
            End Set
        End Property

#End Region

#Region "Extended address"

        ''' <summary>The 6 extended-address bytes: source N,B,M then destination N,B,M.</summary>
        Public Property ExtendedAddress() As Byte()
            Get
                Return CType(_Extended.Clone, Byte())
            End Get
            Set(ByVal value As Byte())
                Buffer.BlockCopy(value, 0, _Extended, 0, ExtendedAddressLength)
            End Set
        End Property

        Public Property ExtendedSrce() As Byte()
            Get
                Return New Byte() {_Extended(0), _Extended(1), _Extended(2)}
            End Get
            Set(ByVal value As Byte())
                Buffer.BlockCopy(value, 0, _Extended, 0, 3)
            End Set
        End Property

        Public Property ExtendedDest() As Byte()
            Get
                Return New Byte() {_Extended(3), _Extended(4), _Extended(5)}
            End Get
            Set(ByVal value As Byte())
                Buffer.BlockCopy(value, 0, _Extended, 3, 3)
            End Set
        End Property

        Public Property SrceNetwork() As Byte
            Get
                Return _Extended(0)
            End Get
            Set(ByVal value As Byte)
                _Extended(0) = value
            End Set
        End Property

        Public Property SrceBridge() As Byte
            Get
                Return _Extended(1)
            End Get
            Set(ByVal value As Byte)
                _Extended(1) = value
            End Set
        End Property

        Public Property SrceModule() As Byte
            Get
                Return _Extended(2)
            End Get
            Set(ByVal value As Byte)
                _Extended(2) = value
            End Set
        End Property

        Public Property DestNetwork() As Byte
            Get
                Return _Extended(3)
            End Get
            Set(ByVal value As Byte)
                _Extended(3) = value
            End Set
        End Property

        Public Property DestBridge() As Byte
            Get
                Return _Extended(4)
            End Get
            Set(ByVal value As Byte)
                _Extended(4) = value
            End Set
        End Property

        Public Property DestModule() As Byte
            Get
                Return _Extended(5)
            End Get
            Set(ByVal value As Byte)
                _Extended(5) = value
            End Set
        End Property

        ''' <summary>Sets the extended source from an "N.B.M" address (see CAddress.FullAddress).</summary>
        Public Sub SetExtendedSrceFull(ByVal FullAddress As String)
            Dim a As New CAddress
            a.FullAddress = FullAddress
            ExtendedSrce = New Byte() {a.NetworkAddress, a.BridgeAddress, a.ModuleAddress}
        End Sub

        ''' <summary>Sets the extended destination from an "N.B.M" address (see CAddress.FullAddress).</summary>
        Public Sub SetExtendedDestFull(ByVal FullAddress As String)
            Dim a As New CAddress
            a.FullAddress = FullAddress
            ExtendedDest = New Byte() {a.NetworkAddress, a.BridgeAddress, a.ModuleAddress}
        End Sub

#End Region

#Region "CRC and raw frame"

        Private Function ComputeCRC() As UInt16
            Dim value As UInt16 = CRC.Calculate(0, Header, 0, 10)
            value = CRC.Calculate(value, _Data, 0, _Data.Length)
            If _Preamble2 = EPreamble2.EXTENDED_ADDRESSING Then value = CRC.Calculate(value, _Extended, 0, ExtendedAddressLength)
            Return value
        End Function

        ''' <summary>Stores the CRC of the frame as it now stands; call it after the last field changes.</summary>
        Public Sub SetCRC()
            _CRC = ComputeCRC()
        End Sub

        ''' <summary>True when the stored CRC (from Header or SetCRC) matches the frame.</summary>
        Public Function CheckCRC() As Boolean
            Return _CRC = ComputeCRC()
        End Function

        ''' <summary>The frame as sent: header, data, and the extended bytes when extended.</summary>
        Public Function GetRaw() As Byte()
            Dim ext As Integer = If(_Preamble2 = EPreamble2.EXTENDED_ADDRESSING, ExtendedAddressLength, 0)
            Dim raw(HeaderLength + _Data.Length + ext - 1) As Byte
            Buffer.BlockCopy(Header, 0, raw, 0, HeaderLength)
            Buffer.BlockCopy(_Data, 0, raw, HeaderLength, _Data.Length)
            If ext > 0 Then Buffer.BlockCopy(_Extended, 0, raw, HeaderLength + _Data.Length, ext)
            Return raw
        End Function

#End Region

    End Class

End Namespace
