Namespace MSP
    ''' <summary>
    ''' Holds one device address as three bytes: network, bridge and module. The setters validate
    ''' each byte. Init writes the fields directly, so the &amp;HF0 defaults never pass through the
    ''' setters.
    ''' </summary>
    <Runtime.InteropServices.ClassInterfaceAttribute(Runtime.InteropServices.ClassInterfaceType.None)> _
    <Runtime.InteropServices.ComVisible(True)> _
    Friend Class CAddress
        Implements IAddress

#Region "Class constants"
        ''' <summary>
        ''' These are the COM identities for this class. Clients registered against them stop
        ''' binding if any value changes.
        ''' </summary>
        Public Const ClassId As String = "FAB54064-BE31-4594-8AA7-56F262F3DC8A"
        Public Const InterfaceId As String = "4737FECF-DFCC-45c7-9049-DE2BC4D6B5DD"
        Public Const EventsId As String = "C1774B1E-9D30-491c-B78F-8BE2F187377D"
#End Region

#Region "Public interface"
        '/// <summary>
        '/// Creates a new address object, and sets addresses to broadcast types (all net, all bridge, all modules).
        '/// </summary>
        Public Sub New()
            Init()
        End Sub

        '/// <summary>
        '/// Copy Constructor Class
        '/// </summary>
        '/// <param name="CopyFrom">An existing CAddress object to copy</param>
        Public Sub New(ByVal CopyFrom As CAddress)
            Throw New Exception("Copy construction not fully implemented")
        End Sub

        Public Sub Init()
            '/// <summary>
            '/// Resets address fields to broadcast all types (net, all bridge, all modules).
            '/// </summary>

            _NetworkAddress = &HF0
            _BridgeAddress = &HF0
            _ModuleAddress = &HF0
        End Sub

        Public Property NetworkAddress() As Byte Implements IAddress.NetworkAddress
            '/// <summary>
            '/// Network address byte (all bits included).. a value of 1-240.
            '/// </summary>
            '/// <remarks>
            '/// Throws ArgumentException if value is set outside valid range, does not change value.
            '/// Default value is &HF0 (240) for broadcast.
            '/// </remarks>
            Get
                Return _NetworkAddress
            End Get
            Set(ByVal value As Byte)
                ' The range is 1 to 240 inclusive, so zero is rejected here even though the module
                ' setter accepts it as a broadcast value.
                If (value >= &H1 And value <= &HF0) Then
                    '--- valid address; allow setting
                    _NetworkAddress = value

                Else
                    '--- invalid address; do not allow setting, throw an exception
                    Throw New ArgumentException("NetworkAddress value out of range")

                End If
            End Set
        End Property

        Public Property BridgeAddress() As Byte Implements IAddress.BridgeAddress
            '/// <summary>
            '/// bridge address byte.. a value of &H10 (16) to &H70 (112), inclusive.
            '/// </summary>
            '/// <remarks>
            '/// Throws ArgumentException if value is set outside valid range, does not change value.
            '/// Default value is &HF0 (240) for broadcast to all.
            '/// </remarks>
            Get
                Return _BridgeAddress
            End Get
            Set(ByVal value As Byte)
                Dim temphb As Byte() = New Byte() {value, &H0}

                ' Widening the byte through a zero high byte keeps its value, e.g. &H25 gives 37,
                ' so the range test compares plain numbers.
                Dim Address16 As UInt16 = BitConverter.ToUInt16(temphb, 0)

                ' Accepted values are &H10 to &H70 inclusive, plus &HF0 and &H80. Anything else,
                ' including 0 and &H71 to &H7F, throws and keeps the old value.
                If Address16 >= &H10 And Address16 <= &H70 Then
                    '--- valid address; allow setting
                    _BridgeAddress = value

                ElseIf value = &HF0 Or value = &H80 Then
                    '--- broadcast address; low byte only
                    _BridgeAddress = value

                Else
                    '--- invalid address; do not allow setting, throw an exception
                    Throw New ArgumentException("BridgeAddress value out of range")

                End If
            End Set
        End Property

        Public Property ModuleAddress() As Byte Implements IAddress.ModuleAddress
            '/// <summary>
            '/// module address byte.. a value of &H10 (16) to &H70 (112), inclusive.
            '/// Also allows legacy values 128 (&H80) and 0 (&H00) for broadcast addresses.
            '/// </summary>
            '/// <remarks>
            '/// Throws ArgumentException if value is set outside valid range, does not change value.
            '/// Default value is &HF0 (240) for broadcast to all.
            '/// </remarks>

            Get
                Return _ModuleAddress
            End Get
            Set(ByVal value As Byte)
                Dim temphb As Byte() = New Byte() {value, &H0}

                Dim Address16 As UInt16 = BitConverter.ToUInt16(temphb, 0)

                ' The module byte takes the bridge's range plus 0. For example, &H80 and 0 pass,
                ' while &H0F and &H71 throw.
                If Address16 >= &H10 And Address16 <= &H70 Then
                    '--- valid address; allow setting
                    _ModuleAddress = value

                ElseIf value = &HF0 Or value = &H80 Or value = &H0 Then
                    '--- broadcast addresses; low byte only
                    _ModuleAddress = value

                Else
                    '--- invalid address; do not allow setting, throw an exception
                    Throw New ArgumentException("ModuleAddress value out of range")

                End If
            End Set
        End Property

        Public Property FullAddress() As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements IAddress.FullAddress
            '/// <summary>
            '/// Gets or sets all three address bytes in a string format: "N.B.M" where N is network, B is bridge, M is module, and numbers are decimal, e.g. "1.2.3".
            '/// Throws ArgumentException when attempting to set an invalid address string.
            '/// </summary>

            Get
                ' Each byte prints as a decimal from 0 to 255, so the defaults read "240.240.240".
                Dim Nbytes(1) As Byte, Bbytes(1) As Byte, Mbytes(1) As Byte

                Nbytes(0) = _NetworkAddress : Nbytes(1) = &H0
                Bbytes(0) = _BridgeAddress : Bbytes(1) = &H0
                Mbytes(0) = _ModuleAddress : Mbytes(1) = &H0

                Return CStr(BitConverter.ToUInt16(Nbytes, 0)) _
                    & "." & CStr(BitConverter.ToUInt16(Bbytes, 0)) _
                    & "." & CStr(BitConverter.ToUInt16(Mbytes, 0))

            End Get
            Set(ByVal value As String)
                Dim InvalidFormat As Boolean = False

                ' These checks reject, in order: empty text, no dot or a leading dot, exactly one
                ' dot, and a trailing dot. In Visual Basic, Nothing compares equal to "", so a
                ' null string lands here as a format error.
                If CStr(value) = "" Then
                    InvalidFormat = True

                ElseIf value.IndexOf(".") <= 0 Then
                    InvalidFormat = True

                ElseIf value.LastIndexOf(".") = value.IndexOf(".") Then
                    InvalidFormat = True

                ElseIf value.LastIndexOf(".") = value.Length - 1 Then
                    InvalidFormat = True

                Else

                    ' An empty interior part such as "1..2" gets past the checks above. It splits
                    ' into three parts and then fails TryParse on the empty one.
                    Dim parts As String() = value.Split(New Char() {"."c})
                    If UBound(parts) = 2 Then

                        '--- have three address parts, try to parse each one
                        Dim AddressToBridge As UInt16
                        Dim AddressToModule As UInt16
                        Dim AddressToNetwork As UInt16

                        ' TryParse fails on non-numeric text and on numbers above 65535, which
                        ' gives the format error. Values from 256 to 65535 parse and reach the
                        ' field-specific range errors instead.
                        If Not UInt16.TryParse(parts(0), AddressToNetwork) Then
                            InvalidFormat = True
                        ElseIf Not UInt16.TryParse(parts(1), AddressToBridge) Then
                            InvalidFormat = True
                        ElseIf Not UInt16.TryParse(parts(2), AddressToModule) Then
                            InvalidFormat = True
                        Else
                            '--- all three address parts parse properly, check against valid range

                            If AddressToNetwork > 255 Then
                                Throw New ArgumentException("NetworkAddress value out of range")
                            ElseIf AddressToBridge > 255 Then
                                Throw New ArgumentException("BridgeAddress value out of range")
                            ElseIf AddressToModule > 255 Then
                                Throw New ArgumentException("ModuleAddress value out of range")
                            End If

                            '--- address parts will pass the low-byte-only getter/setters
                            Dim OldNetwork As Byte = _NetworkAddress
                            Dim OldBridge As Byte = _BridgeAddress
                            Try
                                NetworkAddress = BitConverter.GetBytes(AddressToNetwork)(0)
                                ' The parts go through the validating setters one at a time. If the
                                ' bridge or module setter throws, the bytes already assigned get
                                ' their old values back. On little-endian hosts GetBytes(...)(0) is the low
                                ' byte, which equals the parsed number once the >255 checks pass.
                                BridgeAddress = BitConverter.GetBytes(AddressToBridge)(0)
                                ModuleAddress = BitConverter.GetBytes(AddressToModule)(0)
                            Catch
                                _NetworkAddress = OldNetwork
                                _BridgeAddress = OldBridge
                                Throw
                            End Try

                        End If

                    Else
                        '--- did not have three parts, invalid format
                        InvalidFormat = True
                    End If
                End If

                ' All format failures share this one message. Range failures have already thrown
                ' with a message naming the field.
                If InvalidFormat Then Throw New ArgumentException("Invalid FullAddress format or unable to parse")

            End Set
        End Property
#End Region

#Region "Private data and methods"

        ''' <summary>
        ''' Each field holds either a value its setter accepted or the &amp;HF0 default from Init.
        ''' </summary>
        Private _NetworkAddress As Byte
        Private _BridgeAddress As Byte
        Private _ModuleAddress As Byte

#End Region

    End Class
End Namespace
