' Frames commands for the device and reads its replies. Every message is a 12-byte header
' (preamble, length, source and destination, three command bytes, status, counter, CRC), an
' optional datapack and a fixed 6-byte trailer, with a 16-bit CRC over every byte except the CRC
' pair. Subclasses supply CommandType and Payload, and the sender calls GetNextMessage repeatedly,
' each call emitting the next fragment of up to 253 payload bytes, until it returns Nothing.
' Replies pass through OnResponseReceived, DeserializeResponse splits concatenated replies into
' datapacks, and OnResponseError turns device error codes into exceptions that subclasses can
' refine.
Imports System.ComponentModel
Imports System.Text

Imports Ralrolor.MSP

Namespace WinCE.MSP

    Friend MustInherit Class Command

#Region "Constants"

        'Message offsets
        Protected Const PRE1 As Integer = 0
        Protected Const PRE2 As Integer = 1
        Protected Const LEN As Integer = 2
        Protected Const SADD As Integer = 3
        Protected Const DADD As Integer = 4
        Protected Const CMD1 As Integer = 5
        Protected Const CMD2 As Integer = 6
        Protected Const CMD3 As Integer = 7
        Protected Friend Const STAT As Integer = 8
        Protected Const CNTR As Integer = 9
        Protected Const CRCL As Integer = 10
        Protected Const CRCH As Integer = 11

        Protected Const DATA As Integer = 12

        'Datapack offsets
        Protected Const DATAPACK_START As Integer = 12

        'Lengths
        Public Const HeaderLength As Integer = 12
        Public Const ExtendedAddressingLength As Integer = 3 * 2
        ''' <summary>
        ''' 12 header bytes, up to 255 bytes counted by the LEN byte, and the 6 trailer bytes: 273
        ''' in all.
        ''' </summary>
        Public Const MaxMessageLength As Integer = 12 + 255 + 6
        ''' <summary>
        ''' A reply datapack starts with status, fragment position, length and type bytes; a command
        ''' datapack starts only with length and type.
        ''' </summary>
        Public Const ResponseDatapackHeaderLength As Integer = 4
        Public Const CommandDatapackHeaderLength As Integer = 2

#End Region

        Private m_Payload As Byte()
        Private m_Response As IResponse

        ''' <summary>
        ''' m_done, m_firstMessage and m_readPosition carry the fragmentation state between
        ''' GetNextMessage calls; BuildMessageBytes reads m_readPosition but never moves it.
        ''' </summary>
        Private m_done As Boolean = False
        Private m_firstMessage As Boolean = True
        Private m_readPosition As Integer = 0

        Public MustOverride ReadOnly Property CommandType As RemoteDeviceCommandType

        Public Sub New()
        End Sub

        Public Property Payload As Byte()
            Get
                Return m_Payload
            End Get
            Set(ByVal value As Byte())
                m_Payload = value
            End Set
        End Property

        Public Property Response As IResponse
            Get
                Return m_Response
            End Get
            Protected Set(ByVal value As IResponse)
                m_Response = value
            End Set
        End Property

        Public Overridable Sub OnCommandFailure()
        End Sub

        Protected Overridable ReadOnly Property IsSetCommand As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property IsDatapackCommand As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns False when CheckForError found the 0x9F marker and put an ErrorResponse in
        ''' Response.
        ''' </summary>
        Public Overridable Function OnResponseReceived(ByVal responseData As Byte(), ByVal offset As Integer, ByVal length As Integer) As Boolean
            CheckForError(responseData)
            Return Not (TypeOf Response Is ErrorResponse)
        End Function

        Public Overridable ReadOnly Property Status As Byte
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Reads the status byte at offset 8; zero means success and any other value fails.
        ''' </summary>
        Public Shared Function CheckStatus(ByVal data() As Byte) As Boolean
            If CInt(data(STAT)) = 0 Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Splits the message into header, the bytes between header and trailer, and the 6-byte
        ''' trailer, and lets CMessage check the CRC. For a 26-byte message the header is bytes 0 to
        ''' 11, the data bytes 12 to 19 and the trailer bytes 20 to 25. The length must be at least
        ''' 18.
        ''' </summary>
        Public Shared Function CheckCRC(ByVal data() As Byte, ByVal length As Integer) As Boolean
            Dim msg As New Ralrolor.MSP.CMessage
            Dim h(0 To HeaderLength - 1) As Byte
            Dim dp As Byte()
            Dim e(0 To 5) As Byte

            ReDim dp(0 To (length - HeaderLength - ExtendedAddressingLength - 1))

            Buffer.BlockCopy(data, 0, h, 0, HeaderLength)

            Buffer.BlockCopy(data, HeaderLength, dp, 0, length - (HeaderLength + ExtendedAddressingLength))

            Buffer.BlockCopy(data, length - 6, e, 0, ExtendedAddressingLength)

            msg.Header = h
            msg.Data = dp
            msg.ExtendedAddress = e

            Return msg.CheckCRC
        End Function

        ''' <summary>
        ''' Returns the next fragment on each call and Nothing once all are sent. A 600-byte payload
        ''' gives 253 bytes marked First, 253 marked Mid, then 94 marked Last; 200 bytes give one
        ''' NotFragmented message. With no payload one 18-byte message with LEN 0 is built; an empty
        ''' payload yields one 20-byte message holding just the 2-byte datapack header.
        ''' </summary>
        Public Overridable Function GetNextMessage() As Byte()
            If m_done Then Return Nothing

            Dim msg As Byte()
            Dim msgLength As Integer
            Dim computed As UInt16
            Dim r As Byte()
            Dim p As Integer

            'Determine length of datapack
            Dim dataLength As Integer = 0
            If Payload Is Nothing Then dataLength = 0 Else dataLength = Payload.Length - m_readPosition
            Dim isLast As Boolean = True
            ' 253 data bytes plus the 2-byte datapack header make 255, the largest value the LEN
            ' byte can hold.
            If dataLength > 253 Then
                dataLength = 253
                isLast = False
            End If

            'Determine length of message
            If Payload Is Nothing Then msgLength = HeaderLength + ExtendedAddressingLength Else msgLength = HeaderLength + CommandDatapackHeaderLength + dataLength + ExtendedAddressingLength

            'Allocate message array and fill static data
            ReDim msg(0 To msgLength - 1)
            msg(PRE1) = &H80
            msg(PRE2) = &H01
            msg(LEN) = CType(msgLength - HeaderLength - ExtendedAddressingLength, Byte)
            msg(SADD) = &H80
            msg(DADD) = CType(&H28, Byte)
            msg(CMD1) = CType(Me.CommandType, Byte)
            msg(CMD2) = &H00
            msg(CMD3) = &H00
            msg(STAT) = Me.Status
            msg(CNTR) = &H00

            'Set datapack position
            Dim pos As Datapack.FragmentPosition
            ' Only the first call can be NotFragmented or First; later calls are Mid until the
            ' remaining data fits, then Last.
            If m_firstMessage Then
                If isLast Then pos = Datapack.FragmentPosition.NotFragmented Else pos = Datapack.FragmentPosition.First
            Else
                If isLast Then pos = Datapack.FragmentPosition.Last Else pos = Datapack.FragmentPosition.Mid
            End If

            p = 0
            If Payload IsNot Nothing Then
                Dim cmd As Byte = CType(pos, Byte)

                If Me.IsSetCommand Then
                    ' Set commands add the high bit 0x80 to CMD2 on top of the fragment position
                    ' in the low bits, and this happens only when there is a payload.
                    cmd = cmd Or &H80
                End If

                msg(CMD2) = cmd
                msg(DATA) = CType(dataLength, Byte)
                msg(DATA + 1) = &H00
                Buffer.BlockCopy(Payload, m_readPosition, msg, DATA + 2, dataLength)
                p = dataLength + 2
            End If

            ' Six fixed trailer bytes follow the datapack, or follow the header directly when
            ' there is no payload.
            msg(DATA + p + 0) = &H80
            msg(DATA + p + 1) = &HF0
            msg(DATA + p + 2) = &H80
            msg(DATA + p + 3) = &H28
            msg(DATA + p + 4) = &HF0
            msg(DATA + p + 5) = &H28

            ' The CRC covers bytes 0 to 9, skips the CRC pair at 10 and 11, and continues from
            ' offset 12 to the end, so it must be computed after every other byte is in place.
            computed = CRC.Calculate(0, msg, 0, CRCL)
            computed = CRC.Calculate(computed, msg, DATA, msg.Length - DATA)

            ' BitConverter follows host byte order; on a little-endian host the low byte goes to
            ' CRCL.
            r = BitConverter.GetBytes(computed)
            msg(CRCL) = r(0)
            msg(CRCH) = r(1)

            m_readPosition += dataLength

            ' With no payload one message finishes the command; otherwise it ends once the read
            ' position reaches the payload length.
            If Payload Is Nothing Then m_done = True Else m_done = m_readPosition >= Payload.Length
            m_firstMessage = False

            Return msg
        End Function

        ''' <summary>
        ''' Uses zero for both the extra CMD2 bits and the datapack type byte.
        ''' </summary>
        Protected Function BuildMessageBytes(ByVal fragmentPosition As Datapack.FragmentPosition) As Byte()
            Return BuildMessageBytes(fragmentPosition, CType(&H0, Byte), CType(0, Byte))
        End Function

        ''' <summary>
        ''' Places the payload straight after the header with no datapack header, always from its
        ''' start and capped at 255 bytes, so LEN equals the data length; the fragment state fields
        ''' are neither read nor changed.
        ''' </summary>
        Protected Function BuildNonDatapackMessageBytes(ByVal cmd2__1 As Byte, ByVal typeByte As Byte) As Byte()
            Dim msg As Byte()
            Dim msgLength As Integer
            Dim computed As UInt16
            Dim r As Byte()

            'Determine length of datapack
            Dim dataLength As Integer = 0
            If Payload Is Nothing Then dataLength = 0 Else dataLength = Payload.Length
            If dataLength > 255 Then dataLength = 255

            'Determine length of message
            msgLength = DATA + dataLength + ExtendedAddressingLength

            'Allocate message array and fill static data
            ReDim msg(0 To msgLength - 1)
            msg(PRE1) = &H80
            msg(PRE2) = &H01
            msg(LEN) = CType(dataLength, Byte)
            msg(SADD) = &H80
            msg(DADD) = CType(&H28, Byte)
            msg(CMD1) = CType(Me.CommandType, Byte)
            msg(CMD2) = cmd2__1
            msg(CMD3) = &H00
            msg(STAT) = Me.Status
            msg(CNTR) = &H00

            If Payload IsNot Nothing Then
                If Me.IsSetCommand Then
                    ' The 0x80 set flag is added only when a payload exists; with none, CMD2 stays
                    ' as passed in.
                    cmd2__1 = cmd2__1 Or &H80
                End If
                msg(CMD2) = cmd2__1
                Buffer.BlockCopy(Payload, 0, msg, DATA, dataLength)
            End If

            msg(DATA + dataLength + 0) = &H80
            msg(DATA + dataLength + 1) = &HF0
            msg(DATA + dataLength + 2) = &H80
            msg(DATA + dataLength + 3) = &H28
            msg(DATA + dataLength + 4) = &HF0
            msg(DATA + dataLength + 5) = &H28

            computed = CRC.Calculate(0, msg, 0, CRCL)
            computed = CRC.Calculate(computed, msg, 12, msg.Length - 12)

            r = BitConverter.GetBytes(computed)
            msg(CRCL) = r(0)
            msg(CRCH) = r(1)

            Return msg
        End Function

        ''' <summary>
        ''' Builds one fragment from the current read position, using a fragment position chosen by
        ''' the caller; unlike GetNextMessage it does not advance m_readPosition or set m_done.
        ''' </summary>
        Protected Function BuildMessageBytes(ByVal fragmentPosition As Datapack.FragmentPosition, ByVal cmd2__1 As Byte, ByVal typeByte As Byte) As Byte()
            Dim msg As Byte()
            Dim msgLength As Integer
            Dim computed As UInt16
            Dim r As Byte()

            'Determine length of datapack
            Dim dataLength As Integer = 0
            If Payload Is Nothing Then dataLength = 0 Else dataLength = Payload.Length - m_readPosition
            If dataLength > 253 Then dataLength = 253

            'Determine length of message
            If Payload Is Nothing Then msgLength = HeaderLength + ExtendedAddressingLength Else msgLength = HeaderLength + CommandDatapackHeaderLength + dataLength + ExtendedAddressingLength

            'Allocate message array and fill static data
            ReDim msg(0 To msgLength - 1)
            msg(PRE1) = &H80
            msg(PRE2) = &H01
            msg(LEN) = CType(msgLength - HeaderLength - ExtendedAddressingLength, Byte)
            msg(SADD) = &H80
            msg(DADD) = CType(&H28, Byte)
            msg(CMD1) = CType(Me.CommandType, Byte)
            ' The fragment position fills the low two bits: 0x40 with First gives 0x41, and a set
            ' command with a payload raises it to 0xC1.
            msg(CMD2) = cmd2__1 Or CType(fragmentPosition, Byte)
            msg(CMD3) = &H00
            msg(STAT) = Me.Status
            msg(CNTR) = &H00

            Dim p As Integer = 0
            If Payload IsNot Nothing Then
                Dim cmd As Byte = cmd2__1 Or CType(fragmentPosition, Byte)
                If Me.IsSetCommand Then
                    cmd = cmd Or &H80
                End If

                msg(CMD2) = cmd
                msg(DATA) = CType(dataLength, Byte)
                msg(DATA + 1) = typeByte
                Buffer.BlockCopy(Payload, m_readPosition, msg, DATA + 2, dataLength)
                p = dataLength + 2
            End If

            msg(DATA + p + 0) = &H80
            msg(DATA + p + 1) = &HF0
            msg(DATA + p + 2) = &H80
            msg(DATA + p + 3) = &H28
            msg(DATA + p + 4) = &HF0
            msg(DATA + p + 5) = &H28

            computed = CRC.Calculate(0, msg, 0, CRCL)
            computed = CRC.Calculate(computed, msg, 12, msg.Length - 12)

            r = BitConverter.GetBytes(computed)
            msg(CRCL) = r(0)
            msg(CRCH) = r(1)

            Return msg
        End Function

        ''' <summary>
        ''' Walks replies laid end to end in buffer, taking one datapack from each. The next reply
        ''' starts after the header, LEN bytes and trailer, so from offset 0 a reply with LEN 10
        ''' puts the next one at 28. The body runs at least once, even for a length of zero.
        ''' </summary>
        Protected Function DeserializeResponse(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer) As Datapack()
            Dim data As New List(Of Datapack)
            Dim dataEnd As Integer = offset + length

            Do
                'Message length
                Dim hl As Byte = buffer(LEN + offset)

                Dim r As UInt16 = BitConverter.ToUInt16(buffer, offset + CRCL)

                Dim c As Byte = buffer(CMD1 + offset)

                Dim i As Byte = buffer(STAT + offset)
                Dim dp As Datapack = Datapack.Deserialize(buffer, DATAPACK_START + offset)

                'Individual Status is not checked for set commands because  the WinCE device does not appear to send correct status

                data.Add(dp)

                offset += DATAPACK_START + hl + ExtendedAddressingLength

            Loop While offset < dataEnd

            Return data.ToArray
        End Function

        Public Overridable ReadOnly Property IsCompositeCommand As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Always throws: the base turns any code into a Win32Exception, and subclasses catch
        ''' specific codes first and fall back here.
        ''' </summary>
        Protected Friend Overridable Sub OnResponseError(ByVal errorCode As Integer)
            Dim r As Integer = errorCode
            Throw New Win32Exception(errorCode)
        End Sub

        Protected Sub CheckForError(ByVal responseData As Byte())
            ' Byte 12 is the first byte after the header; 0x9F there marks an error reply,
            ' recorded as an ErrorResponse with code 0.
            Dim errorCheck As Byte = responseData(12)
            If CInt(errorCheck) = &H9F Then
                Response = New ErrorResponse
            End If
        End Sub


    End Class
End Namespace
