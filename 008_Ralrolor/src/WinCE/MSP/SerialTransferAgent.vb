Imports System.Threading

Imports Ralrolor.WinCE.MSP 
Namespace WinCE.MSP 
''' <summary>
''' Sends one command at a time over the Communicator and reassembles each reply from its header
''' length.
''' </summary>
Friend Class SerialTransferAgent
    Implements ITransferAgent
    Implements IDisposable

#Region "Fields"
    Private m_commu As Communicator

    Public Event CommunicationError As EventHandler
    Public Event DataReceived As EventHandler
    Public m_PortConnected As Boolean

    Dim m_portName As String
    Dim m_baudRate As Integer
    Dim m_timeout As Integer


    'These constants are used to specify the
    'location of data fields within the MSP
    'datapack.  These values are vital to the
    'successful parsing of incoming data packets
    'from the remote device.
    Private Const DATAPACK_START_OFFSET As Integer = 12

    ''' <summary>
    ''' These are the same bytes that commands read directly, e.g. responseData(14) and
    ''' responseData(15).
    ''' </summary>
    Private Const DATAPACK_INDIV_STATUS_OFFSET As Integer = 12
    Private Const DATAPACK_FRAGMENT_OFFSET As Integer = 13
    Private Const DATAPACK_LENGTH_OFFSET As Integer = 14
    Private Const DATAPACK_TYPE_OFFSET As Integer = 15

    ''' <summary>
    ''' Held for a whole exchange, so writes and reads from different threads never interleave on
    ''' the port.
    ''' </summary>
    Private m_syncRoot As New Object()
    Private Property PortConnected() As Boolean
        Get
            Return m_PortConnected
        End Get
        Set(ByVal value As Boolean)
            m_PortConnected = value
        End Set
    End Property

#End Region

#Region "Constructors"
    Friend Sub New(ByVal commu As Communicator)
        m_commu = commu
    End Sub

#End Region

#Region "ITransferAgent Members"
    Public Sub Dispose() Implements System.IDisposable.Dispose
        m_commu = Nothing
    End Sub

    Public Function SendData(ByVal command As Command) As IResponse Implements ITransferAgent.SendData
        Dim resp As IResponse = SendDataInternal(command)

        ' An error reply is replaced by the reply to a GetLastError request. The command hears the
        ' code only if that reply is also an ErrorResponse. Otherwise Nothing is returned.
        If TypeOf resp Is ErrorResponse Then
            'Note that if the error occured, we have to clean it
            Dim reqle As New GetLastErrorCommand()

            ' SendDataInternal is called directly, so a failure here does not trigger another
            ' GetLastError request.
            Dim le As ErrorResponse = TryCast(SendDataInternal(reqle), ErrorResponse)

            If Not le Is Nothing Then command.OnResponseError(le.ErrorCode)

            Return le
        End If

        ' A bad CRC surfaces as an exception, while a read timeout still comes back as a
        ' TimeoutResponse.
        If TypeOf resp Is BadCRCResponse Then
            Throw New Exception("Bad CRC on response")
        End If

        Return resp
    End Function

    Private Function SendDataInternal(ByVal currentCommand As Command) As IResponse
        SyncLock m_syncRoot
            'Get the Serial data from our command object
            Dim nextMessage As Byte() = currentCommand.GetNextMessage()

            'Allocate a buffer for the response message of
            'the maximum permitted length
            Dim responseBuffer As Byte() = New Byte(274 - 1) {}

            'Indicates the number of bytes obtained by
            'the last read from the serial port
            Dim lasterror As Integer = 0
            'Indicates the number of bytes read from the 
            'serial port
            Dim bytesRead_ As Integer = 0

            'This variable indicates the number of bytes
            'we expect to total reading from the serial 
            'port, based upon the message length field
            'in the current response message.
            'Initially this number is set to a large
            'value so that we don't stop reading before
            'we know the full length of the expected response
            'message
            Dim bytesToRead_ As Integer = 512

            'try to purge the port input buffer one more time, just in case a
            'response to a previous command was lingering around.
            'This might happen in particular at the end of a message block transfer
            'when firmware upgrades are sent
            m_commu.PortFlush()

            ' The loop ends when GetNextMessage returns Nothing. A composite command supplies
            ' several messages, each answered before the next is written.
            Do While Not nextMessage Is Nothing
                'Write the message to the serial port
                m_commu.PortWrite(nextMessage, nextMessage.Length, 5000)
                'Now, loop and read from the serial port until
                'we have the entire response message.
                'Initially we read only the message header, such
                'that we can determine the full length of the 
                'expected message
                bytesRead_ = 0
                ' Three bytes are read first because byte 2 holds the length that fixes the full
                ' packet size.
                bytesToRead_ = 3
                Do
                    Try
                        'Read some bytes into our response buffer
                        Dim tempResponseBuffer As Byte() = New Byte(274 - 1) {}
                        ' Only the missing bytes are requested. For example, after 3 bytes with a
                        ' length byte of 20, the total is 38 and 35 more are read.
                        Dim currentBytesRead As Integer = bytesToRead_ - bytesRead_
                        m_commu.PortRead(tempResponseBuffer, currentBytesRead, 5000)

                        ' The full requested count is taken as read, so PortRead must deliver it
                        ' or throw.
                        lasterror = currentBytesRead
                        Buffer.BlockCopy(tempResponseBuffer, 0, responseBuffer, bytesRead_, currentBytesRead)
                    Catch exc As TimeoutException
                        'Translate this exception
                        RaiseEvent CommunicationError(Me, EventArgs.Empty)
                        ' SyncLock releases the lock on this early return.
                        Return New TimeoutResponse()
                    End Try

                    RaiseEvent DataReceived(Me, EventArgs.Empty)

                    ' The total is 12 + length + 6. The largest length byte, 255, gives 273 bytes,
                    ' which fits the 274-byte buffer.
                    bytesRead_ += lasterror

                    'See whether we've read the header
                    ' Note that the header is always at least 3 bytes
                    'in length, and contains length information so
                    'that we can read the strings of Extended Data
                    If bytesRead_ >= 3 Then
                        'Calculate the total length of the Datapack
                        bytesToRead_ = DATAPACK_START_OFFSET + responseBuffer(2) + 6
                    End If
                Loop While bytesRead_ < bytesToRead_

                'Upon getting the full length of the response message,
                'now verify that the message has the correct
                'CRC
                If Not Command.CheckCRC(responseBuffer, bytesRead_) Then
                    'Flush the serial port again, then
                    'return an error about a bad CRC
                    m_commu.PortFlush()

                    ' The command is told of the failure before the BadCRCResponse is returned
                    ' after a 100 ms pause.
                    currentCommand.OnCommandFailure()

                    Thread.Sleep(100)

                    Return New BadCRCResponse()
                End If

                'If this is the last message, and it is not going
                'to be followed by an ACK of some kind, then
                'stop sending
                If Not currentCommand.IsCompositeCommand AndAlso (responseBuffer(2) >= 4) Then
                    ' A non-composite command stops at the first reply whose length byte is 4 or
                    ' more. A composite command continues until it has no more messages.
                    Exit Do
                End If

                nextMessage = currentCommand.GetNextMessage()
            Loop

            'First thing we should do is check whether or not the datapack itself contains
            'a general status indicator signifying failure.
            If Not Command.CheckStatus(responseBuffer) Then
                ' The status check covers only the last packet left in the buffer.
                m_commu.PortFlush()
                currentCommand.OnCommandFailure()
                Throw New Exception("Bad general status: " & responseBuffer(8))
            End If

            ' bytesToRead_ is the size of the last packet read. Extra fragments are requested only
            ' if the command accepted it.
            If currentCommand.OnResponseReceived(responseBuffer, 0, bytesToRead_) Then
                Dim _fragment As Byte = responseBuffer(DATAPACK_FRAGMENT_OFFSET)
                Dim moreDatamessage As Byte() = New SendNext(currentCommand.CommandType).GetNextMessage()
                If currentCommand.IsDatapackCommand Then
                    ' SendNext is sent while the fragment byte is neither 0 nor 2 and the length
                    ' is nonzero. Each reply overwrites the buffer. A timeout here propagates as
                    ' TimeoutException instead of a TimeoutResponse.
                    While _fragment <> 0 AndAlso _fragment <> 2 AndAlso Not responseBuffer(2) = 0
                        m_commu.PortWrite(moreDatamessage, moreDatamessage.Length, 5000)
                        bytesRead_ = 0
                        bytesToRead_ = 3
                        Do
                            Dim tempResponseBuffer As Byte() = New Byte(274 - 1) {}
                            Dim currentBytesRead As Integer = bytesToRead_ - bytesRead_
                            m_commu.PortRead(tempResponseBuffer, currentBytesRead, 5000)

                            lasterror = currentBytesRead
                            Buffer.BlockCopy(tempResponseBuffer, 0, responseBuffer, bytesRead_, currentBytesRead)
                            bytesRead_ += lasterror

                            'See whether we've read the header
                            ' Note that the header is always at least 3 bytes
                            'in length, and contains length information so
                            'that we can read the strings of Extended Data
                            If bytesRead_ >= 3 Then
                                'Calculate the total length of the Datapack
                                bytesToRead_ = DATAPACK_START_OFFSET + responseBuffer(2) + 6
                            End If
                        Loop While bytesRead_ < bytesToRead_

                        _fragment = responseBuffer(DATAPACK_FRAGMENT_OFFSET)
                        currentCommand.OnResponseReceived(responseBuffer, 0, bytesToRead_)
                    End While
                End If
            End If

            ' Returns whatever Response the command built. This is Nothing if it built none.
            Return currentCommand.Response
        End SyncLock
    End Function

#End Region

End Class
End Namespace
