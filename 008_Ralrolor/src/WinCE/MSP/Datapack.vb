' Parses one reply datapack laid out as individual status, fragment position, payload length, type
' byte and payload. Instances come only from Deserialize, and every property has a private setter,
' so a parsed datapack cannot be changed afterwards. Command.DeserializeResponse calls it at the
' byte after each reply header.
Namespace WinCE.MSP

    Friend NotInheritable Class Datapack

        ''' <summary>
        ''' Also used as the low two bits of CMD2 when commands are built: a single message is
        ''' NotFragmented, while a longer transfer goes First, then Mid as needed, then Last.
        ''' </summary>
        Friend Enum FragmentPosition As Integer
            NotFragmented = &H0
            First = &H1
            Last = &H2
            Mid = &H3
        End Enum

        ''' <summary>
        ''' These offsets count from the datapack start; the four header bytes match
        ''' ResponseDatapackHeaderLength.
        ''' </summary>
        Friend Const IND_STATUS_OFFSET As Integer = 0
        Friend Const FRAG_OFFSET As Integer = 1
        Friend Const LEN_OFFSET As Integer = 2
        Friend Const TYPE_OFFSET As Integer = 3
        Friend Const PAYLOAD_OFFSET As Integer = 4

        Friend Const FILE_DATA As Byte = &H40
        Friend Const SET_DATA As Byte = &H80

        Public Property IndividualStatus As Byte
            Get
                Return m_IndividualStatus
            End Get
            Private Set(ByVal value As Byte)
                m_IndividualStatus = value
            End Set
        End Property
        Private m_IndividualStatus As Byte

        Public Property Payload As Byte()
            Get
                Return m_Payload
            End Get
            Private Set(ByVal value As Byte())
                m_Payload = value
            End Set
        End Property
        Private m_Payload As Byte()

        Public Property Position As FragmentPosition
            Get
                Return m_Position
            End Get
            Private Set(ByVal value As FragmentPosition)
                m_Position = value
            End Set
        End Property
        Private m_Position As FragmentPosition

        Public Property PayloadType As Byte
            Get
                Return m_PayloadType
            End Get
            Private Set(ByVal value As Byte)
                m_PayloadType = value
            End Set
        End Property
        Private m_PayloadType As Byte

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The length byte limits the payload to 255 bytes, and 0 gives an empty array.
        ''' IndividualStatus is read from the status byte of source.
        ''' </summary>
        Private Sub New(ByVal source As Byte(), ByVal offset As Integer)
            Dim pl As Byte = source(offset + LEN_OFFSET)

            IndividualStatus = source(offset + IND_STATUS_OFFSET)

            ' The cast does not check the value, so a byte above 3 is kept as an unnamed
            ' FragmentPosition.
            Position = CType(source(offset + FRAG_OFFSET), FragmentPosition)
            PayloadType = CType(source(offset + TYPE_OFFSET), Byte)
            ReDim Payload(0 To pl - 1)
            ' BlockCopy throws if source ends before offset plus 4 plus the length byte.
            Buffer.BlockCopy(source, offset + PAYLOAD_OFFSET, Payload, 0, pl)
        End Sub

        Public Shared Function Deserialize(ByVal source As Byte(), ByVal offset As Integer) As Datapack
            Return New Datapack(source, offset)
        End Function

    End Class
End Namespace
