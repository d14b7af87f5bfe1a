Imports System.Runtime.InteropServices

''' <summary>
''' A COM-visible serial communicator. One instance owns one SerialPort, the list of devices found
''' on it, and at most one background job at a time. ClassInterfaceType.None means COM clients get
''' no generated class interface and reach the class through ICommunicator. Every member that
''' touches the port or the shared fields takes commuLock, and members call each other while holding
''' it (PortOpen(Short) calls PortOpen(String), which calls PortFlush). The lock must therefore
''' allow re-entry from the thread that holds it.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class Communicator
    Implements ICommunicator

#Region "COM Interface Members"

    Public Const ClassId As String = "75C6D0D1-772F-42D9-8EEB-004E42F21E89"
    Public Const InterfaceId As String = "6A68ACBC-F065-48E7-85E4-7537052950C8"
    Public Const EventsId As String = "D2AB73F1-4CD0-48AE-ABEB-6263FAA8816A"


#End Region

#Region "Private Member Vars"

    Private oSerial As System.IO.Ports.SerialPort
    ''' <summary>
    ''' Measures the time since the last transaction ended. It is stopped and reset while a
    ''' transaction is in progress.
    ''' </summary>
    Private oModuleStopwatch As System.Diagnostics.Stopwatch
    ''' <summary>
    ''' The minimum gap in ms between the end of one transaction and the next write, enforced in
    ''' TransactIteration with oModuleStopwatch.
    ''' </summary>
    Private _moduleMessageDelay As Integer
    Private _lastModuleAddress As Integer
    ''' <summary>
    ''' Caps every PortRead and PortWrite byte count and sets the driver buffer sizes in PortOpen.
    ''' </summary>
    Private PortMaxBufferLen As Integer = 2048
    ''' <summary>
    ''' The com's own address. TransactIteration stamps its network number and full address on every
    ''' outgoing command as the source, and replies must be addressed back to it.
    ''' </summary>
    Private _Address As Ralrolor.MSP.CAddress

#End Region

#Region "Thread locking members"

    'thread locking vars
    Friend commuLock As Ralrolor.Threading.[SyncLock]

#End Region

#Region "Thread object members"

    'thread instantiations
    Private workerThreadTask As System.Threading.ThreadStart
    Private workerThread As System.Threading.Thread

    'communication with thread
    Private _WorkerThreadLastMessage As String
    ''' <summary>
    ''' Shared between the worker and its launcher, and written only while commuLock is held.
    ''' </summary>
    Private _WorkerThreadStatus As EWorkerThreadStatus
    ''' <summary>
    ''' Kept only while a job is WORKING. Workers clear it as they finish, so a stale request
    ''' doesn't abort the next job.
    ''' </summary>
    Private _WorkerThreadAbortFlag As Boolean

    ''' <summary>
    ''' A job moves from NO_WORKER_THREAD_EXISTS to WAITING_TO_ACQUIRE_LOCKED_RESOURCES (set by the
    ''' launcher), then to WORKING (set by the worker), then to COMPLETED_SUCCESSFULLY or
    ''' COMPLETED_WITH_ERROR. A new job may start from NO_WORKER_THREAD_EXISTS or from either
    ''' COMPLETED_ state. COM clients see these numbers through WorkerThreadStatus.
    ''' </summary>
    Public Enum EWorkerThreadStatus
        NO_WORKER_THREAD_EXISTS = 0
        WAITING_TO_ACQUIRE_LOCKED_RESOURCES = 10
        WORKING = 20
        COMPLETED_SUCCESSFULLY = 100
        COMPLETED_WITH_ERROR = 101
    End Enum

#End Region

#Region "Port members"

    ''' <summary>
    ''' The name passed to the last successful PortOpen, or "none" before the first. Used only to
    ''' decide whether Devices survives a reopen.
    ''' </summary>
    Private _LastPortOpened As String

#End Region

#Region "FindDevices param passing"

    ''' <summary>
    ''' Parameters for FindDevicesThread. ThreadStart takes no arguments, so the launcher stores
    ''' them here under the lock and the worker copies them out when it starts. They are valid only
    ''' for the job in progress.
    ''' </summary>
    Private fdRunInSeparateThread As Boolean
    Private fdFindAllModules As Boolean
    Private fdQuickScan As Boolean
    Private fdStopAtFirstDevice As Boolean
    Private fdMinNetworkAddress As Integer
    Private fdMaxNetworkAddress As Integer

#End Region

#Region "LoadMemory param passing"

    ''' <summary>
    ''' The same hand-off for the load and dump jobs. These fields, together with ldmOverwrite and
    ''' ldmComment, are shared by all of those jobs and reset by ClearLdmVars at every launch.
    ''' </summary>
    Private ldmDestAddress As String
    Private ldmMemoryType As CModule.EMemoryType
    Private ldmMemoryLocationInteger As Integer
    Private ldmMemoryLocationString As String
    Private ldmMemoryLength As Integer
    Private ldmDataString As String
    Private ldmDataBytes() As Byte
    Private ldmDataMask() As Boolean
    Private ldmPreEraseStart As Integer
    Private ldmPreEraseLength As Integer

#End Region

#Region "DumpMemory param passing"

    Private ldmOverwrite As Boolean
    Private ldmComment As String

#End Region

#Region "Constructor and Destructor"

    Public Sub New()
        Call Init()
    End Sub

    Public Sub New(ByVal CopyFrom As Communicator)
        Throw New Exception("Copy construction not allowed.  Use a reference to the original Communicator instance instead.")
    End Sub

#End Region

#Region "Initialization and Public Properties"

    ''' <summary>
    ''' Defaults: a 50 ms inter-message gap and an own address of network 128, bridge 240, module
    ''' 128. The port object is created but not opened; PortOpen configures it.
    ''' </summary>
    Private Sub Init()
        oSerial = New System.IO.Ports.SerialPort
        oModuleStopwatch = New System.Diagnostics.Stopwatch
        _moduleMessageDelay = 50
        _lastModuleAddress = 240
        _Address = New Ralrolor.MSP.CAddress
        _Address.NetworkAddress = 128
        _Address.BridgeAddress = 240
        _Address.ModuleAddress = 128

        'thread locking vars
        commuLock = New Ralrolor.Threading.[SyncLock]("Thread lock for all Communicator resources.", 30000)

        'thread communication vars
        workerThreadTask = Nothing
        workerThread = Nothing
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
            _WorkerThreadLastMessage = ""
        End Using

        _LastPortOpened = "none"
        _Devices = Nothing

    End Sub

    ''' <summary>
    ''' The communicator's own address, which is the source of every later command. Set it in the
    ''' dotted network.bridge.module form used throughout this class.
    ''' </summary>
    Public Property Address() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICommunicator.Address
        Get
            Return _Address.FullAddress
        End Get
        Set(ByVal value As String)
            _Address.FullAddress = value
        End Set
    End Property

#End Region

#Region "Equals and ToString"

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        'always return false (an object can't be equal to a com reference)
        Return False
    End Function

    Public Overrides Function ToString() As String
        Return Address
    End Function

#End Region

#Region "Public Worker Thread Communication Functions"

    Public ReadOnly Property WorkerThreadLastMessage() As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICommunicator.WorkerThreadLastMessage
        Get
            Return _WorkerThreadLastMessage
        End Get
    End Property

    Public ReadOnly Property WorkerThreadStatus() As EWorkerThreadStatus Implements ICommunicator.WorkerThreadStatus
        Get
            Return _WorkerThreadStatus
        End Get
    End Property

    ''' <summary>
    ''' A value set while no job is WORKING, including the WAITING stage before the worker starts,
    ''' just clears the flag. Workers poll it only between steps.
    ''' </summary>
    Public Property WorkerThreadAbortFlag() As Boolean Implements ICommunicator.WorkerThreadAbortFlag
        Get
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                Return _WorkerThreadAbortFlag
            End Using
        End Get
        Set(ByVal value As Boolean)
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                'clear the flag if we're not working
                If _WorkerThreadStatus <> EWorkerThreadStatus.WORKING Then
                    _WorkerThreadAbortFlag = False
                    Exit Property
                End If

                'handle the flag requested only if we're working
                _WorkerThreadAbortFlag = value
            End Using
        End Set
    End Property

#End Region

#Region "Public Port Functions"

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function GetPorts() As String() Implements ICommunicator.GetPorts
        Return System.IO.Ports.SerialPort.GetPortNames()
    End Function

    ''' <summary>
    ''' True while a port opened by PortOpen is open.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return oSerial.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Accepts 1 to 255 and builds the name from the number, so 3 becomes "COM3". The lock is held
    ''' while delegating, so both steps run as one operation.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub PortOpen(ByVal nComPort As Short, ByVal dwBaudRate As Integer) Implements ICommunicator.PortOpen
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim portName As String

            'check port
            portName = ""
            If nComPort > 0 And nComPort < 256 Then
                portName = "COM" & nComPort
            Else
                Throw New Exception("Invalid port number")
            End If

            'pass it off to the other port function
            Call PortOpen(portName, dwBaudRate)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the port as 8 data bits, no parity, one stop bit, no handshaking, with DTR and RTS not
    ''' asserted and 2048-byte driver buffers. Throws if a port is already open, so call PortClose
    ''' first. Opening a port with a different name clears Devices; reopening the same name keeps
    ''' the last search result.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub PortOpen(ByVal sPortName As String, ByVal dwBaudRate As Integer) Implements ICommunicator.PortOpen
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            'check baud rate
            If dwBaudRate < 0 Then
                Throw New Exception("Baud rate cannot be less than 1")
            End If

            'check to see if there's already an open port
            If oSerial.IsOpen Then
                Throw New Exception("Port is already open")
            End If

            'configure the port
            Try
                ' Only reached with the port closed, which matters because SerialPort refuses a
                ' new PortName while it is open.
                With oSerial
                    .PortName = sPortName
                    .BaudRate = dwBaudRate
                    .DataBits = 8
                    ' DiscardNull stays at its default, False: Mono's SerialPort throws on any set of it.
                    .DtrEnable = False
                    ' The encoding only affects SerialPort's text methods; all traffic in this
                    ' class goes through the byte-array Read and Write.
                    .Encoding = System.Text.Encoding.UTF8
                    .Handshake = System.IO.Ports.Handshake.None
                    .Parity = System.IO.Ports.Parity.None
                    .ReadBufferSize = PortMaxBufferLen
                    .RtsEnable = False
                    .StopBits = System.IO.Ports.StopBits.One
                    .WriteBufferSize = PortMaxBufferLen
                End With
            Catch ex As Exception
                Throw New Exception("Error configuring port", ex)
            End Try

            'open the port
            Try
                ' If opening fails, Devices and _LastPortOpened are left as they were.
                oSerial.Open()
            Catch ex As Exception
                Throw New Exception("Error opening port", ex)
            End Try

            'reset the devices var if necessary
            If _LastPortOpened <> sPortName Then
                _Devices = Nothing
            End If
            _LastPortOpened = sPortName

            'clear the buffers
            Call PortFlush()
        End Using
    End Sub

    ''' <summary>
    ''' Before closing, sends each known device a broadcast soft reset to net.240.240 with every
    ''' response suppressed, so no reply is awaited. Send errors are ignored so the port still gets
    ''' closed. Calling this with no open port does nothing, and Devices is kept for a later reopen
    ''' of the same port.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub PortClose() Implements ICommunicator.PortClose
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim i As Integer

            'check to see that we even have an open port
            If oSerial.IsOpen = False Then
                Exit Sub
            End If

            'if we know about any devices, tell them to go online
            If _Devices IsNot Nothing Then
                Dim tempDevice As CDevice
                For Each tempDevice In _Devices
                    Dim cmd As New Ralrolor.MSP.CMD_RESET
                    cmd.Cmd_Operation = Ralrolor.MSP.CMD_RESET.EResetOperation.RESET_SOFT
                    cmd.Cmd_DestAddress = tempDevice._NetworkAddress & ".240.240"
                    cmd.Cmd_BroadcastMode = True
                    cmd.Cmd_SuppressResponseType = MSP.CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_AND_ON_FORWARD
                    ' Runs once; the bound sets how many times each reset is sent.
                    For i = 0 To 0
                        Try
                            Transact(cmd)
                        Catch ex As Exception
                            'eat it
                        End Try
                    Next i
                    cmd = Nothing
                Next
            End If

            'close the port
            Try
                oSerial.Close()
            Catch ex As Exception
                Throw New Exception("Error closing port", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' TransactIteration calls this before writing, so a closed port fails there with nothing sent.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub PortFlush()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            'check to see that we even have an open port
            If oSerial.IsOpen = False Then
                Throw New Exception("Port not open")
            End If

            'flush the read buffer
            Try
                oSerial.DiscardInBuffer()
            Catch ex As Exception
                Throw New Exception("Error flushing read buffer", ex)
            End Try

            'flush the write buffer
            Try
                oSerial.DiscardOutBuffer()
            Catch ex As Exception
                Throw New Exception("Error flushing write buffer", ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' pNumBytes carries the number of bytes wanted on the way in and the number actually read on
    ''' the way out. A value of 0 means read until a byte-to-byte gap of dwTimeout ms or until the
    ''' buffer is full. The wanted count must be from 0 to PortMaxBufferLen and no more than
    ''' pRxBuffer.Length, and dwTimeout must be at least 1 ms. Every validation failure sets
    ''' pNumBytes to 0 before throwing.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub PortRead(ByRef pRxBuffer() As Byte, _
                         ByRef pNumBytes As Integer, _
                         ByVal dwTimeout As Integer)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim totalBytesRead As Integer = 0
            Dim singleByteRead As Integer = 0
            Dim blockRead As Boolean
            Dim loopAbort As Boolean

            'check buffer
            If pRxBuffer Is Nothing Then
                pNumBytes = 0
                Throw New Exception("Paramater pRxBuffer cannot be null")
            End If

            'check number of bytes
            If pNumBytes < 0 Then
                pNumBytes = 0
                Throw New Exception("Number of bytes cannot be less than 0")
            End If
            If pNumBytes > PortMaxBufferLen Then
                pNumBytes = 0
                Throw New Exception("Number of bytes cannot exceed buffer length (" & PortMaxBufferLen & ")")
            End If
            If pNumBytes > pRxBuffer.Length Then
                pNumBytes = 0
                Throw New Exception("Number of bytes cannot exceed buffer length (" & pRxBuffer.Length & ")")
            End If

            'check timeout
            If dwTimeout < 1 Then
                pNumBytes = 0
                Throw New Exception("Timeout cannot be less than 1")
            End If

            'check to see that we even have an open port
            If oSerial.IsOpen = False Then
                pNumBytes = 0
                Throw New Exception("Port not open")
            End If

            'put the timeout in the port
            oSerial.ReadTimeout = dwTimeout

            'wait until the first byte is available or timeout occurs
            Dim hackerStopwatch As New Stopwatch
            ' Waits for the first byte by polling BytesToRead instead of making a blocking Read,
            ' so "nothing arrived at all" can be reported on its own as a TimeoutException. The
            ' thread spins without sleeping for up to dwTimeout ms.
            hackerStopwatch.Start()

            'wait for message with a timeout
            Dim delayCurrent As Long = 0
            ' The inner loop spins until the millisecond count moves on, so BytesToRead is polled
            ' about once per millisecond.
            Do While hackerStopwatch.ElapsedMilliseconds < dwTimeout And oSerial.BytesToRead = 0
                'check the port no more than once a millisecond
                Do While hackerStopwatch.ElapsedMilliseconds - delayCurrent < 1
                    Try
                    Catch ex As Exception
                    End Try
                Loop
                delayCurrent = hackerStopwatch.ElapsedMilliseconds
            Loop
            hackerStopwatch.Stop()

            'throw an exception if we timed out
            If hackerStopwatch.ElapsedMilliseconds >= dwTimeout Then
                pNumBytes = 0
                ' Thrown as a plain TimeoutException, not wrapped. TransactIteration doesn't catch
                ' it, and Transact rethrows the same exception object after its last attempt, so
                ' callers of Transact can catch this exact type. FindModules relies on that: a
                ' timeout during its address sweep means there are no more modules, not a failure.
                ' Only this path ends a read with a TimeoutException. A timeout during the
                ' byte-by-byte mop-up below just ends the read with whatever had arrived.
                Throw New System.TimeoutException("Timed out waiting for data to arrive")
            End If

            'get rid of the hacker stopwatch
            hackerStopwatch = Nothing

            'only attempt a block read if there's a size specified
            If pNumBytes > 0 Then
                ' SerialPort.Read returns as soon as some bytes are available and may return fewer
                ' than asked for, so the block read is only a first helping and the loop below
                ' collects the rest.
                Try
                    totalBytesRead = oSerial.Read(pRxBuffer, 0, pNumBytes)
                Catch ex As Exception
                    pNumBytes = totalBytesRead
                    Throw New Exception("Error on port read", ex)
                End Try
            End If

            'mop up any data we didn't get in the block call
            If pNumBytes = 0 Or totalBytesRead < pNumBytes Then
                ' The byte-by-byte mop-up: each Read waits up to ReadTimeout (= dwTimeout) for one
                ' byte. A timeout here is the normal end of a count-0 read and is swallowed, so a
                ' count-0 read always costs one full dwTimeout after the last byte. A requested
                ' count that isn't reached comes back smaller instead of throwing, so callers
                ' compare pNumBytes with what they asked for. The loop also stops once the buffer
                ' is full or the requested count has been reached.
                blockRead = True
                loopAbort = False

                Do While blockRead And Not loopAbort
                    singleByteRead = 0
                    Try
                        singleByteRead = oSerial.Read(pRxBuffer, totalBytesRead, 1)
                    Catch exTimeout As System.TimeoutException
                        ' singleByteRead is still 0 after a timeout, so this addition and the one
                        ' after the Try add nothing.
                        totalBytesRead += singleByteRead
                        blockRead = False
                    Catch ex As Exception
                        totalBytesRead += singleByteRead
                        pNumBytes = totalBytesRead
                        Throw New Exception("Error on port read", ex)
                    End Try

                    'increment and check counter
                    totalBytesRead += singleByteRead
                    If totalBytesRead >= pRxBuffer.Length Then loopAbort = True
                    If pNumBytes > 0 AndAlso totalBytesRead >= pNumBytes Then loopAbort = True
                Loop
            End If

            'return value
            pNumBytes = totalBytesRead
        End Using
    End Sub

    ''' <summary>
    ''' Writes exactly dwNumBytes, from 1 to PortMaxBufferLen, from the start of pTxBuffer, and
    ''' returns only after the driver's output buffer is empty. pTxBuffer is ByRef but is not
    ''' changed.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub PortWrite(ByRef pTxBuffer() As Byte, _
                          ByVal dwNumBytes As Integer, _
                          ByVal dwTimeout As Integer)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'check buffer
            If pTxBuffer Is Nothing Then
                Throw New Exception("Paramater pTxBuffer cannot be null")
            End If

            'check number of bytes
            If dwNumBytes < 1 Then
                Throw New Exception("Number of bytes cannot be less than 1")
            End If
            If dwNumBytes > PortMaxBufferLen Then
                Throw New Exception("Number of bytes cannot exceed buffer length (" & PortMaxBufferLen & ")")
            End If

            'check timeout
            If dwTimeout < 1 Then
                Throw New Exception("Timeout cannot be less than 1")
            End If

            'check to see that we even have an open port
            If oSerial.IsOpen = False Then
                Throw New Exception("Port not open")
            End If

            'always write the full buffer
            Try
                ' WriteTimeout applies to the Write call only; the drain loop below spins until
                ' BytesToWrite reaches 0 with no time limit of its own. Discarding first drops
                ' anything left over from an earlier write, so only this frame goes out.
                oSerial.WriteTimeout = dwTimeout
                'flush the output buffer
                oSerial.DiscardOutBuffer()
                'write the data
                oSerial.Write(pTxBuffer, 0, dwNumBytes)
            Catch ex As Exception
                Throw New Exception("Error on port write", ex)
            End Try

            'wait for physical port to catch up
            Do While oSerial.BytesToWrite > 0
                Try
                Catch ex As Exception
                End Try
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' NumRetries is the total number of attempts, not extra ones: the default of 1 sends once and
    ''' 5 sends up to five times. Values below 1 are raised to 1. Only the exception from the last
    ''' attempt reaches the caller; earlier ones are dropped. The lock is held across all attempts,
    ''' so no other thread's command can slip in between retries.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Transact(ByRef oCMD As Ralrolor.MSP.CCMD, _
                        Optional ByVal NumRetries As Integer = 1) Implements ICommunicator.Transact
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim iRetry As Integer
            Dim success As Boolean

            'make sure that at least one send will be attempted
            If NumRetries < 1 Then NumRetries = 1

            'attempt the command, retrying if necessary
            iRetry = 1
            success = False
            Do While iRetry <= NumRetries And Not success
                'attempt a transaction iteration, handling errors
                Try
                    TransactIteration(oCMD)
                    success = True
                Catch ex As Exception
                    success = False
                    If iRetry = NumRetries Then
                        'blast the last error
                        Throw ex
                    End If
                End Try

                'increment counter
                iRetry = iRetry + 1
            Loop

        End Using
    End Sub

    ''' <summary>
    ''' Makes one attempt at sending oCMD and reading its reply, and throws on any failure; Transact
    ''' decides whether to retry. On success oCMD.Response is filled and parsed into oCMD.
    ''' </summary>
    Private Sub TransactIteration(ByRef oCMD As Ralrolor.MSP.CCMD)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim extAddress As Boolean

            'assemble the packet
            Try
                ' The order here matters. Pack() comes first, then the com's source address and
                ' any forced destination, then SetCRC(), and GetRaw last. The CRC has to be
                ' computed after the last header field changes, and the raw bytes taken after the
                ' CRC. Moving the address stamping below SetCRC would send a frame whose CRC
                ' doesn't cover its own header.
                oCMD.Pack()
            Catch ex As Exception
                Throw New Exception("Error assembling command, nothing transmitted.", ex)
            End Try

            'add the com's address to the command
            oCMD.Command.SrceAddress = _Address.NetworkAddress
            oCMD.Command.SetExtendedSrceFull(_Address.FullAddress)

            'check to see if the command calls for going straight to the net address
            If oCMD._ForceToComModuleAtSpecifiedNetAddress Then
                ' For a forced command the destination byte becomes the destination's network
                ' number and addressing becomes normal, so the frame goes straight to the com
                ' module at that network address. The per-address scan in FindDevicesThread relies
                ' on this.
                oCMD.Command.DestAddress = oCMD.Command.DestNetwork
                oCMD.Command.Preamble2 = MSP.CMessage.EPreamble2.NORMAL_ADDRESSING
            End If

            'set the crc on the command
            oCMD.Command.SetCRC()

            'cache off the raw data
            Dim rawData() As Byte = oCMD.Command.GetRaw

            'cache off if the command uses extended addressing
            If oCMD.Command.Preamble2 = Ralrolor.MSP.CMessage.EPreamble2.EXTENDED_ADDRESSING Then
                extAddress = True
            Else
                extAddress = False
            End If

            'clear the line
            PortFlush()

            'respect module insertion delay if we need to
            If Not oModuleStopwatch.IsRunning Then oModuleStopwatch.Start()
            ' PortFlush above has discarded any late bytes from an earlier reply, so the header
            ' read that follows starts with this command's reply. This busy-wait holds the write
            ' back until _moduleMessageDelay ms (50 by default) have passed since the previous
            ' transaction ended. The later Start() calls restart the stopwatch when a reply has
            ' been read, skipped or rejected, so the gap is measured from the last reply, not the
            ' last write. On the very first call the stopwatch has never run: it is started here
            ' and the full delay is spent. An exception that leaves between the Reset below and a
            ' Start(), such as one thrown out of PortWrite or PortRead itself, leaves the
            ' stopwatch stopped at zero. The next call then waits the full delay again.
            Do While oModuleStopwatch.ElapsedMilliseconds < _moduleMessageDelay
                'hopefully this injects that little extra bit of needed delay if the timer
                'hasn't had a chance to tick to the next integer yet
                Try
                Catch ex As Exception
                End Try
            Loop
            oModuleStopwatch.Stop()
            ' Reset here so the time spent writing and waiting for the reply doesn't count toward
            ' the next gap.
            oModuleStopwatch.Reset()
            _lastModuleAddress = oCMD.Command.DestModule

            'write the data to the port
            PortWrite(rawData, rawData.Length, 500)

            'make sure response is initialized
            oCMD.Response.Init()

            'is a response expected?
            If oCMD.Command.SuppressResponse <> Ralrolor.MSP.CMessage.ESuppressResponse.DO_NOT_SUPPRESS_RESPONSE And oCMD.Command.SuppressResponse <> Ralrolor.MSP.CMessage.ESuppressResponse.SUPPRESS_ON_FORWARD Then
                'no response, start the timer again and get outta here
                Try
                    ' A reply is read only for DO_NOT_SUPPRESS_RESPONSE and SUPPRESS_ON_FORWARD;
                    ' every other suppress type returns right after the write. Parse() still runs
                    ' on the freshly initialised Response to clear the Rsp_ fields.
                    oCMD.Parse()
                Catch ex As Exception
                    ' Restarted on both outcomes, so the gap before the next command counts from
                    ' here.
                    oModuleStopwatch.Start()
                    Throw New Exception("Command sent with response suppressed, but an error occurred clearing response paramaters before returning", ex)
                End Try
                oModuleStopwatch.Start()
                Exit Sub

            Else
                'respond is expected, fall through
            End If

            'calculate the total timeout
            Dim commandOverheadArrayLength As Integer = 2
            Dim commandHeaderLength As Integer = 156
            Dim responseTimeoutOverhead As Integer = 0
            Dim responseTimeoutCommand As Integer
            Dim responseTimeoutResponse As Integer
            Dim responseTimeoutHeader As Integer
            Dim responseTimeoutData As Integer
            ' The header-read allowance comes from the port speed at 10 bits per byte: 8 data bits
            ' plus one start bit and one stop bit, as PortOpen configures the line. Worked numbers
            ' at 9600 baud with Response.Length at 20: the command term is ceil(38 * 10 / 9600 *
            ' 1000) = 40 ms and the response term is 40 + ceil(2 * 3.8) = 48. The header term is
            ' ceil(1560 / 9600 * 1000) = 163 and the data term is 163 + ceil(2 * 15.6) = 195. The
            ' overhead is 48 + 195 + 163 = 406, so with no override the header read waits up to
            ' 2000 + 406 = 2406 ms. A lower baud rate raises the overhead. It only ever adds to
            ' responseTimeout and is never subtracted.
            responseTimeoutCommand = Math.Ceiling(((oCMD.Response.Length + 18) * 10) / oSerial.BaudRate * 1000)
            responseTimeoutResponse = responseTimeoutCommand + Math.Ceiling(commandOverheadArrayLength * (((oCMD.Response.Length + 18) / 10)))
            responseTimeoutHeader = Math.Ceiling((commandHeaderLength * 10) / oSerial.BaudRate * 1000)
            responseTimeoutData = responseTimeoutHeader + Math.Ceiling(commandOverheadArrayLength * (commandHeaderLength / 10))
            responseTimeoutOverhead = responseTimeoutResponse + responseTimeoutData + responseTimeoutHeader

            'use the timeout override from the command if there is one
            Dim responseTimeout As Integer = 2000
            ' A positive _TimeoutOverride replaces the 2000 ms base, and the baud-derived overhead
            ' is still added for the header read. FindDevicesThread uses 1150 for its broadcast
            ' and 50 for each scanned address.
            If oCMD._TimeoutOverride > 0 Then
                responseTimeout = oCMD._TimeoutOverride
            End If

            'build the response using the header data
            Dim theBytes() As Byte
            Dim i As Integer
            ' The header is a fixed 12 bytes. Response.Length, read once the header is stored,
            ' gives the size of the data block that follows.
            Const numHeaderBytes As Integer = 12
            Dim numBytes As Integer = numHeaderBytes
            ReDim theBytes(numBytes - 1)
            Dim OneByte(0) As Byte
            Dim numOneByte As Integer

            'read the header, discounting zeroes
            numOneByte = 0
            ' Only this first read gets the overhead on top of responseTimeout; the zero-skipping
            ' bytes and the data block wait responseTimeout alone. Fewer than 12 bytes fails the
            ' iteration, and Transact may retry it.
            PortRead(theBytes, numBytes, responseTimeout + responseTimeoutOverhead)
            If numBytes <> numHeaderBytes Then
                'take down our extended timeout
                oModuleStopwatch.Start()

                'error out
                Throw New Exception("Unable to read full header")
            End If

            'strip off initial zeroes if necessary
            Dim cleanBytes() As Byte
            ' Leading zero bytes in front of the header are dropped. When the checked position
            ' holds a zero, the 12 bytes shift left by one and one more byte is read into the last
            ' slot, so there are at most 11 extra one-byte reads. A non-zero byte at the checked
            ' position sets i to numHeaderBytes - 1, and Next then ends the loop. The last header
            ' byte, index 11, is never tested for zero.
            For i = 0 To numHeaderBytes - 2
                If theBytes(0) = 0 Then
                    'there's a zero, so read another byte
                    ReDim cleanBytes(UBound(theBytes))
                    Dim x As Integer
                    For x = 1 To UBound(theBytes)
                        cleanBytes(x - 1) = theBytes(x)
                    Next
                    numOneByte = 1
                    ' Waits responseTimeout alone, with no header overhead added.
                    PortRead(OneByte, numOneByte, responseTimeout)
                    If numOneByte <> 1 Then
                        'take down our extended timeout
                        oModuleStopwatch.Start()

                        'error out
                        Throw New Exception("Unable to read extra byte")
                    End If
                    cleanBytes(numHeaderBytes - 1) = OneByte(0)

                    'transfer data
                    theBytes = cleanBytes
                Else
                    'there's no zero, no need to read another byte
                    i = numHeaderBytes - 1
                End If
            Next

            'set primary command with the header
            oCMD.Response.Header = theBytes

            'read the data, discounting zeroes
            numBytes = oCMD.Response.Length

            ' With extended addressing the data read is 6 bytes longer. Those last 6 bytes are the
            ' extended address and are split off below.
            If oCMD.Response.Preamble2 = Ralrolor.MSP.CMessage.EPreamble2.EXTENDED_ADDRESSING Then
                extAddress = True
                numBytes = numBytes + 6     'add six bytes for the extended address
            Else
                extAddress = False
            End If

            'the whole extended address thing is handled in the header read, 
            'don't add in the 6 bytes when reading the data
            numBytes = numBytes

            'cache off length in case it gets modified so we know if it timed out
            Dim savedLength As Integer

            'read the response block
            If numBytes > 0 Then
                ' numBytes is ByRef into PortRead and comes back as the count actually read, so
                ' the requested size is kept here to detect a short read. A zero-length data block
                ' skips the read, and Response.Data is not assigned here.
                savedLength = numBytes
                ReDim theBytes(numBytes - 1)
                PortRead(theBytes, numBytes, responseTimeout)

                'did we get enough stuff?
                If numBytes <> savedLength Then
                    'take down our extended timeout
                    oModuleStopwatch.Start()

                    'raise an error
                    Throw New Exception("Unable to read full data segment")
                End If

                'set primary command with the data block
                If extAddress Then
                    'split off the extended address from the data portion
                    Dim eData(), xAddress() As Byte
                    ' Worked split for Response.Length = 10: 16 bytes are read. eData gets indices
                    ' 0..9 (ReDim eData(9)) and xAddress gets indices 10..15. Data and extended
                    ' address are stored separately in Response.
                    ReDim eData(numBytes - 7)
                    ReDim xAddress(5)
                    System.Buffer.BlockCopy(theBytes, 0, eData, 0, numBytes - 6)
                    System.Buffer.BlockCopy(theBytes, numBytes - 6, xAddress, 0, 6)

                    'save data to response
                    oCMD.Response.Data = eData
                    oCMD.Response.ExtendedAddress = xAddress
                Else
                    'set only the data, there are no more segments
                    oCMD.Response.Data = theBytes
                End If
            End If

            'done reading the response, get the timeouts back
            oModuleStopwatch.Start()

            'if we get here, we should have received a complete response, check CRC
            If Not (oCMD.Response.CheckCRC = True) Then
                ' Checked only after the header, data and extended address have all been stored in
                ' Response. A bad CRC throws, and Transact retries if attempts remain.
                Throw New Exception("Bad CRC encountered on read operation")
            End If

            'command has a proper CRC, make sure the message is a response
            If oCMD.Response.Preamble1 <> Ralrolor.MSP.CMessage.EPreamble1.RESPONSE Then
                Throw New Exception("Message received is not a response")
            End If

            'attempt to populate the control block
            Try
                oCMD.Parse()
            Catch ex As Exception
                Throw New Exception("Error populating CMD_ with response, unable to parse.", ex)
            End Try

            'check the origination address against the target address only if the cmd was not a broadcast, reset or set/get address
            If oCMD.Command.DestAddress <> 0 Then
                ' Skipped when the command's DestAddress is 0. Replies to CMD_GET_SET_ADDRESS and
                ' CMD_GET_SET_COMM are exempt from the sender match, but every reply must still be
                ' addressed to this communicator's network number stamped on above.
                If oCMD.Command.DestAddress <> oCMD.Response.SrceAddress And oCMD.Command.Command1 <> Ralrolor.MSP.CMessage.ECommand1.CMD_GET_SET_ADDRESS And oCMD.Command.Command1 <> Ralrolor.MSP.CMessage.ECommand1.CMD_GET_SET_COMM Then
                    Throw New Exception("Header address mismatch.  Response received was not from the address the command was sent to.")
                End If
                If oCMD.Command.SrceAddress <> oCMD.Response.DestAddress Then
                    Throw New Exception("Header address mismatch.  Response received was not addressed to this communicator instance.")
                End If
            End If
            ' For an extended-addressing command, each part of the reply's extended destination
            ' must match the com's own source part, unless the reply leaves that part 0, which
            ' acts as a wildcard.
            If oCMD.Command.Preamble2 = Ralrolor.MSP.CMessage.EPreamble2.EXTENDED_ADDRESSING Then
                'check the extended address the response was sent to
                If (oCMD.Command.SrceNetwork <> oCMD.Response.DestNetwork And oCMD.Response.DestNetwork <> 0) Or (oCMD.Command.SrceBridge <> oCMD.Response.DestBridge And oCMD.Response.DestBridge <> 0) Or (oCMD.Command.SrceModule <> oCMD.Response.DestModule And oCMD.Response.DestModule <> 0) Then
                    Throw New Exception("Extended address mismatch.  Response received was not addressed to this communicator instance.")
                End If
            End If

            'check the command byte
            If (oCMD.Command.Command1 <> Ralrolor.MSP.CMessage.ECommand1.CMD_RESET And oCMD.Command.Command1 <> oCMD.Response.Command1) Or (oCMD.Command.Command2 <> 0 And oCMD.Command.Command2 <> oCMD.Response.Command2) Then
                ' A CMD_RESET reply need not echo Command1, and Command2 is compared only when the
                ' command set it to a non-zero value.
                Throw New Exception("Command byte mismatch.  Response received was not in reply to the command sent.")
            End If

        End Using

    End Sub

#End Region

#Region "Decode Functions"

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function iopDecodeStatusGeneral(ByVal stat As Ralrolor.MSP.CMessage.EStatusGeneral) As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICommunicator.iopDecodeStatusGeneral
        Return stat.ToString
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function iopDecodeStatusIndividual(ByVal stat As Ralrolor.MSP.CMessage.EStatusIndividual) As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICommunicator.iopDecodeStatusIndividual
        Return stat.ToString
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function iopDecodeWorkerThreadStatus(ByVal stat As EWorkerThreadStatus) As <MarshalAs(UnmanagedType.AnsiBStr)> String Implements ICommunicator.iopDecodeWorkerThreadStatus
        Return stat.ToString
    End Function

    ''' <summary>
    ''' Worked example: data {&amp;H41, &amp;H42, 0, &amp;H43} with start 0 and length 4 gives "AB".
    ''' Both 0 and 255 end the string, because setting ptr to ptrEnd makes the next loop test fail.
    ''' Reading also stops at the end of data even if dataLength runs past it. An empty array, or a
    ''' dataLength of 0 or less, gives "".
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Shared Function ToAnsiStr(ByRef data() As Byte, _
                                     ByVal dataStart As Integer, _
                                     ByVal dataLength As Integer) As String
        'collects the data and returns a string.  The string is terminated when
        'dataLength is reached, the next 0x00, 0xFF, or the end of the data block
        'is reached.

        Dim outStr As String = ""
        Dim ptr As Integer = dataStart
        Dim ptrEnd As Integer = dataStart + dataLength - 1

        If data.Length = 0 Then Return ""

        Do While ptr <= ptrEnd And ptr <= UBound(data)
            If data(ptr) = 0 Or data(ptr) = 255 Then
                ptr = ptrEnd
            Else
                outStr = outStr & Chr(data(ptr))
            End If
            ptr = ptr + 1
        Loop

        Return outStr
    End Function

    ''' <summary>
    ''' The returned array has returnArrayLength + 1 elements, because Dim x(n) declares n as the
    ''' last index. At most returnArrayLength characters are copied, and every element after them,
    ''' including the last, is zero. Examples: ("ABC", 2) gives {65, 66, 0} and ("A", 3) gives {65,
    ''' 0, 0, 0}.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Shared Function ToAnsiBytes(ByVal data As String, _
                                       ByVal returnArrayLength As Integer) As Byte()
        'collects the data and returns an array of bytes padded with zeros to the
        'specified length.  Characters beyond the specified length are dropped.

        Dim returnBytes(returnArrayLength) As Byte
        Dim ptr As Integer = 0
        Dim ptrEnd As Integer = returnArrayLength - 1

        Do While ptr < data.Length And ptr <= ptrEnd
            returnBytes(ptr) = Asc(data.Chars(ptr))
            ptr += 1
        Loop

        Do While ptr <= ptrEnd
            returnBytes(ptr) = 0
            ptr += 1
        Loop

        Return returnBytes
    End Function

#End Region

#Region "Sleep Function"

    ''' <summary>
    ''' Loops for a specified time without putting the thread to sleep
    ''' </summary>
    ''' <param name="milliseconds">Number of milliseconds to loop</param>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Function Wait(ByVal milliseconds As Long) As Integer
        'do a non-blocking wait for a specified amount of time
        Dim sw As New Stopwatch
        ' Spins without yielding for the given number of milliseconds, so the calling thread, and
        ' any commuLock it holds as FindModules does, stays occupied the whole time. Always
        ' returns 0.
        sw.Start()
        Do While sw.ElapsedMilliseconds < milliseconds
            Try
            Catch ex As Exception

            End Try
        Loop
        sw.Stop()
        sw = Nothing
        Return 0
    End Function

#End Region

#Region "Find Devices and Modules"

#Region "Vars, properties and cleanup"

    ''' <summary>
    ''' Nothing before any search, after opening a different port, and after a search that ended
    ''' before the address scan without keeping a device. It is an empty array after a scan that
    ''' found nothing.
    ''' </summary>
    Private _Devices() As CDevice
    Public ReadOnly Property Devices() As <MarshalAs(UnmanagedType.LPArray)> CDevice() Implements ICommunicator.Devices
        Get
            'returns the devices this communicator instance knows about
            'call FindDevices to populate
            Return _Devices
        End Get
    End Property

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function iopGetDevices() As CDevice() Implements ICommunicator.iopGetDevices
        Return Devices
    End Function

    ''' <summary>
    ''' These defaults match FindDevices's optional parameters, and the caller's values overwrite
    ''' them right after.
    ''' </summary>
    Private Sub ClearFdVars()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            fdRunInSeparateThread = False
            fdFindAllModules = True
            fdQuickScan = False
            fdStopAtFirstDevice = False
            fdMinNetworkAddress = 1
            fdMaxNetworkAddress = 239

        End Using
    End Sub

#End Region

#Region "Find Devices Routines"

    ''' <summary>
    ''' Allows one background job per communicator (device search, memory load or memory dump). A
    ''' new one is accepted only when the status is NO_WORKER_THREAD_EXISTS or one of the COMPLETED_
    ''' states. With RunInSeparateThread the call returns at once, and the caller polls
    ''' WorkerThreadStatus and WorkerThreadLastMessage. Otherwise the job runs on this thread;
    ''' COMPLETED_WITH_ERROR becomes an exception carrying the last message, and the status goes
    ''' back to NO_WORKER_THREAD_EXISTS either way.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub FindDevices(Optional ByVal RunInSeparateThread As Boolean = False, Optional ByVal FindAllModules As Boolean = True, Optional ByVal QuickScan As Boolean = False, Optional ByVal StopAtFirstDevice As Boolean = False, Optional ByVal MinNetworkAddress As Integer = 1, Optional ByVal MaxNetworkAddress As Integer = 239) Implements ICommunicator.FindDevices

        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearFdVars()
                ' Set under the lock before the thread starts, so a second caller sees the slot as
                ' taken even before the worker runs.
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the optional paramaters
                fdRunInSeparateThread = RunInSeparateThread
                fdFindAllModules = FindAllModules
                fdQuickScan = QuickScan
                fdStopAtFirstDevice = StopAtFirstDevice
                fdMinNetworkAddress = MinNetworkAddress
                fdMaxNetworkAddress = MaxNetworkAddress

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        ' The thread is a foreground thread (IsBackground is left False), so a
                        ' running job keeps the host process alive. Its first step takes
                        ' commuLock, which this call still holds, so WORKING appears only after
                        ' this method returns.
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf FindDevicesThread)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        ' The status is left at COMPLETED_WITH_ERROR, which still lets the next
                        ' launch through.
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call FindDevicesThread()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        ' Reset so the next call is accepted. The exception carries only the
                        ' message text, not the original exception.
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Searches in two phases. Phase 1 broadcasts a MAIN_SUMMARY request, sent at most twice. If a
    ''' suitable, in-range device answers, it becomes the only entry in Devices and the job ends.
    ''' Otherwise, unless QuickScan is set, phase 2 asks each network address from MinNetworkAddress
    ''' to MaxNetworkAddress in turn. Outcomes are reported through _WorkerThreadStatus and
    ''' _WorkerThreadLastMessage, never returned.
    ''' </summary>
    Private Sub FindDevicesThread()
        Dim countOuter As Integer = 0               'keeps track of the number of devices found
        Dim findAllModules As Boolean
        Dim comAddr As Integer = 0
        Dim net As Integer = 0
        Dim ucAddressed As Boolean = False          'have we observed an Unconfigured Com?
        Dim firstSeen As Boolean = False            'have we seen the first such device?
        Dim cmd As MSP.CMD_GET_SET_INFO = New MSP.CMD_GET_SET_INFO
        Dim attempt As Integer = 0
        Dim i As Integer = 0
        Dim maxNetworkAddress As Integer
        Dim minNetworkAddress As Integer
        Dim brdCst As Boolean                       'did the transaction succeed
        Dim quickScan As Boolean
        Dim runInSeparateThread As Boolean
        Dim stopAtFirstDevice As Boolean

        'set the worker thread status
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Initializing"
        End Using

        'get the aborting and search params
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            runInSeparateThread = fdRunInSeparateThread
            findAllModules = fdFindAllModules
            quickScan = fdQuickScan
            stopAtFirstDevice = fdStopAtFirstDevice
            minNetworkAddress = fdMinNetworkAddress
            maxNetworkAddress = fdMaxNetworkAddress

            'check range
            If minNetworkAddress < 1 Or maxNetworkAddress > 239 Then
                ' Checked here rather than in FindDevices, so a bad range is reported as a job
                ' error. A MinNetworkAddress above MaxNetworkAddress passes this test; the scan
                ' then covers no addresses.
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Network Address out of range, must be between 1 and 239 (0x01 and 0xEF)"
                Exit Sub
            End If

            'check to see if there's an open port
            If oSerial.IsOpen = False Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "A port must be open in order to run FindDevices()"
                Exit Sub
            End If

            'if there's an open port, kill the device object so it can be 
            'done again
            _Devices = Nothing

            'we should be fully initialized
            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            ' Devices was cleared just above, so from here a failed search leaves no device list,
            ' even if an earlier search had filled one.
            _WorkerThreadLastMessage = "Looking for first device"
        End Using

        'check for the first device
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            'exit if we're supposed to
            If _WorkerThreadAbortFlag = True Then
                ' Abort is checked only between steps, so a transaction already in flight always
                ' finishes first.
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Thread aborted"
                Exit Sub
            End If
        End Using

        ' Phase 1 holds commuLock from start to end, so an abort requested through
        ' WorkerThreadAbortFlag can only be set after it.
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO
            cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.MAIN_SUMMARY
            cmd._Cmd_BroadcastNetwork = True
            ' Broadcast to every network with an 1150 ms reply window. A timeout or a bad reply
            ' only sets brdCst to False; it doesn't end the search.
            cmd._TimeoutOverride = 1150

            attempt = 0
            ' Runs two passes. The second pass transacts only if the first got no GOOD reply, so
            ' at most two broadcasts go out.
            Do
                'attempt to get the com object
                If countOuter = 0 Then
                    Try
                        Transact(cmd)
                        brdCst = True
                    Catch ex As Exception
                        brdCst = False
                    End Try
                    If brdCst = True AndAlso (cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD And cmd.Info_MainSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD) Then
                        countOuter = 1
                        net = cmd.Info_MainSummary.Rsp_NetworkAddr
                        comAddr = cmd.Info_MainSummary.Rsp_ModuleAddr
                        If stopAtFirstDevice = False Then
                            ' A MEAS_EVI responder is accepted as it is. A MEAS_EPI responder is
                            ' accepted only if the one byte read from EE00_MAIN at 2058 (0x80A),
                            ' with five attempts, equals 2. Any other type, or a failed read,
                            ' leaves firstSeen False and forces the address scan. With
                            ' StopAtFirstDevice these checks are skipped.
                            If cmd.Info_MainSummary.Rsp_ModuleType = CModule.EModuleType.MEAS_EVI Then
                                'assume this is a good device
                                firstSeen = True

                            ElseIf cmd.Info_MainSummary.Rsp_ModuleType = CModule.EModuleType.MEAS_EPI Then

                                'read memory location 0x80A
                                Dim cmdee As New MSP.CMD_GET_SET_EE
                                Dim success As Boolean
                                cmdee.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE00_MAIN
                                cmdee.Cmd_EEAddress = 2058
                                cmdee.Cmd_DataLength = 1
                                ' Addressed by the responder's network and module numbers, with
                                ' bridge 240.
                                cmdee.Cmd_DestAddress = cmd.Info_MainSummary.Rsp_NetworkAddr & ".240." & cmd.Info_MainSummary.Rsp_ModuleAddr
                                Try
                                    Transact(cmdee, 5)
                                    success = True
                                Catch ex As Exception
                                    success = False
                                End Try

                                If success = True AndAlso (cmdee.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD And cmdee.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD) Then
                                    'it's full block crap
                                    If cmdee.Rsp_EEData(0) = 2 Then
                                        firstSeen = True
                                    End If
                                End If

                                'cleanup
                                cmdee = Nothing

                            End If
                        End If
                    End If

                    'if its a valid response, look for unconfigured coms
                    If cmd.Response.Preamble1 = MSP.CMessage.EPreamble1.RESPONSE And cmd.Response.Preamble2 = MSP.CMessage.EPreamble2.EXTENDED_ADDRESSING Then
                        ' Any reply that used extended addressing sets ucAddressed, even one with
                        ' a bad status, and that alone forces the scan later.
                        ucAddressed = True
                    End If
                End If

                'increment loop counter
                attempt = attempt + 1
            Loop Until attempt > 1

            'ignore the device if its address is outside the specified range
            If countOuter > 0 Then
                ' An out-of-range responder is discarded as if nothing had answered.
                If net < minNetworkAddress Or net > maxNetworkAddress Then
                    'the address is out of the specified range, kill/ignore it and restart the search
                    net = 0
                    comAddr = 0
                    countOuter = 0
                End If
            End If

            ' A WinCE handheld answers as a user-interface module: it is the whole device.
            If countOuter > 0 AndAlso cmd.Info_MainSummary.Rsp_ModuleClass = CModule.EModuleClass.CONTROL_USER_INTERFACE Then
                Dim handheld As New WinCEDevice(Me)
                ' Filled as RefreshCachedData fills a CDevice, so SelectDevices can match them.
                handheld._StackSN = cmd.Info_MainSummary.Rsp_StackSN
                handheld._ProductName = handheld.ProductName
                handheld._Name = handheld.Name
                _Devices = New CDevice() {handheld}
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
                _WorkerThreadLastMessage = "Complete"
                Exit Sub
            End If

            'save off the first device we've seen if the one we found is in the specified address range
            If countOuter > 0 And (firstSeen Or stopAtFirstDevice) Then
                'convert it to a com device and move it over to the devices array
                Dim tempDevice As New CDevice(Me)
                ' Reached only with an in-range responder that passed the type test, or with any
                ' in-range responder when StopAtFirstDevice is set. Its com bridge module address
                ' is net.240.module taken from the reply.
                tempDevice._NetworkAddress = net
                tempDevice._ComBridgeModule = New CModule(tempDevice)
                tempDevice._ComBridgeModule._Address.FullAddress = net & ".240." & comAddr

                'pull the detailed device info
                Try
                    ' A refresh failure here or just below ends the job with an error instead of
                    ' falling back to the scan.
                    tempDevice.RefreshCachedData()
                Catch ex As Exception
                    _WorkerThreadAbortFlag = False
                    _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                    _WorkerThreadLastMessage = "Unable to identify device: " & ex.Message
                    Exit Sub
                End Try

                'identify the com bridge
                Try
                    tempDevice._ComBridgeModule.RefreshCachedData()
                Catch ex As Exception
                    _WorkerThreadAbortFlag = False
                    _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                    _WorkerThreadLastMessage = "Unable to identify device: " & ex.Message
                    Exit Sub
                End Try

                'set the object into the array of found devices
                _Devices = New CDevice() {tempDevice}

                'identify the rest of the modules if we're supposed to
                If findAllModules Then
                    ' A FindModules error is reported, but the single device stays in Devices.
                    Try
                        FindModules(tempDevice)
                        _WorkerThreadAbortFlag = False
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
                        _WorkerThreadLastMessage = "Complete"
                    Catch ex As Exception
                        _WorkerThreadAbortFlag = False
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error finding modules: " & ex.Message
                    End Try
                Else
                    _WorkerThreadAbortFlag = False
                    _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
                    _WorkerThreadLastMessage = "Complete"
                End If

                'go ahead and kill temp device
                tempDevice = Nothing

                'we're done!
                Exit Sub

            ElseIf quickScan Then
                'quick scan was set, so skip the full scan

                _WorkerThreadAbortFlag = False
                ' Reached when phase 1 accepted nothing and QuickScan is set. The job reports
                ' success without scanning, and Devices stays Nothing.
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
                _WorkerThreadLastMessage = "Complete"
                Exit Sub

            End If
        End Using

        'do the scan if we've seen an unconfigured com or ignored a good station
        If ucAddressed Or firstSeen = False Then

            'reset the command
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                ' The scan runs when phase 1 saw an extended-addressing reply or accepted no
                ' suitable device. When phase 1's device was a suitable type but out of range, and
                ' no extended reply was seen, the scan is skipped and the job ends with "No
                ' devices were found".
                cmd = Nothing
                cmd = New MSP.CMD_GET_SET_INFO
                cmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO
                cmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.MAIN_SUMMARY
                cmd._Cmd_BroadcastNetwork = False
                ' A directed request with forcing set: TransactIteration rewrites the destination
                ' to the scanned network number, so only the com module at that address answers.
                cmd._ForceToComModuleAtSpecifiedNetAddress = True

                'clear the old list if it exists
                ReDim _Devices(-1)
                ' An empty array rather than Nothing, so UBound is -1 and the first append lands
                ' at index 0.
                countOuter = 0
            End Using

            ' Each address is handled in three separate lock blocks, so other threads can set
            ' WorkerThreadAbortFlag or take the lock between addresses.
            For i = minNetworkAddress To maxNetworkAddress
                Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

                    'exit if we're supposed to
                    If _WorkerThreadAbortFlag = True Then
                        _WorkerThreadAbortFlag = False
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Thread aborted"
                        Exit Sub
                    End If

                End Using

                Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

                    'update the status
                    _WorkerThreadStatus = EWorkerThreadStatus.WORKING
                    _WorkerThreadLastMessage = "Scanning network address " & i

                End Using

                Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

                    'set the destination address to the next network address that we're looking for
                    cmd.Cmd_DestAddress = i & ".240.240"
                    ' 50 ms per address with two attempts. The header read also adds
                    ' TransactIteration's baud-derived overhead and each attempt waits out the
                    ' inter-message gap, so an empty address costs more than 100 ms.
                    cmd._TimeoutOverride = 50

                    'attempt to get the com object
                    Try
                        Transact(cmd, 2)
                        brdCst = True
                    Catch ex As Exception
                        brdCst = False
                    End Try
                    ' Unlike phase 1, every GOOD responder here is accepted without a type check.
                    If brdCst = True AndAlso (cmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD And cmd.Info_MainSummary.Rsp_StatusIndividual = MSP.CMessage.EStatusIndividual.GOOD) Then

                        'convert it to a com device and move it over to the devices array
                        Dim tempDevice As New CDevice(Me)
                        tempDevice._NetworkAddress = cmd.Info_MainSummary.Rsp_NetworkAddr
                        tempDevice._ComBridgeModule = New CModule(tempDevice)
                        tempDevice._ComBridgeModule._Address.FullAddress = cmd.Info_MainSummary.Rsp_NetworkAddr & ".240." & cmd.Info_MainSummary.Rsp_ModuleAddr

                        'pull the detailed device info
                        Try
                            tempDevice.RefreshCachedData()
                        Catch ex As Exception
                            _WorkerThreadAbortFlag = False
                            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                            _WorkerThreadLastMessage = "Unable to identify device: " & ex.Message
                            Exit Sub
                        End Try

                        'identify the com bridge
                        Try
                            tempDevice._ComBridgeModule.RefreshCachedData()
                        Catch ex As Exception
                            _WorkerThreadAbortFlag = False
                            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                            _WorkerThreadLastMessage = "Unable to identify device: " & ex.Message
                            Exit Sub
                        End Try

                        'set the object into the array of found devices
                        ReDim Preserve _Devices(UBound(_Devices) + 1)
                        ' Appended at the end and sorted once the scan completes. A refresh or
                        ' FindModules failure aborts the whole job, and devices appended before it
                        ' stay in Devices.
                        _Devices(UBound(_Devices)) = tempDevice

                        'identify the rest of the modules if we're supposed to
                        If findAllModules Then
                            Try
                                FindModules(tempDevice)
                            Catch ex As Exception
                                _WorkerThreadAbortFlag = False
                                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                                _WorkerThreadLastMessage = "Unable to identify modules: " & ex.Message
                                Exit Sub
                            End Try
                        End If

                        'go ahead and kill temp device
                        tempDevice = Nothing

                        'increment the counter
                        countOuter = countOuter + 1
                    End If

                    'exit if we only want to find the first device
                    If countOuter > 0 And stopAtFirstDevice Then
                        ' StopAtFirstDevice ends the scan at the first found device, before the
                        ' remaining addresses are tried.
                        _WorkerThreadAbortFlag = False
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
                        _WorkerThreadLastMessage = "Complete"
                        Exit Sub
                    End If

                End Using
            Next
        End If

        'at this point, either we know there's no unconfigured com on the chain
        'or there was, but we didn't get a clear response from the optimal address search
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            ' A scan that finds nothing reports an error and leaves Devices as an empty array.
            If countOuter = 0 Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "No devices were found"
                Exit Sub

            ElseIf countOuter > 1 Then
                'otherwise, sort the array
                System.Array.Sort(_Devices)
            End If

            'we're done!
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
            _WorkerThreadLastMessage = "Complete"

        End Using

    End Sub

    ''' <summary>
    ''' Enumerates the modules behind theDevice's com and resolves shared fixed addresses. The
    ''' sequence is: broadcast the offline-mode setting; broadcast BSL_INIT; broadcast
    ''' GET_USE_FIXED; sweep SET_USE_TEMP over slots 16 to 112 to record one module per answering
    ''' slot; move each module whose fixed address is shared to a free one; switch every module back
    ''' to its fixed address; add the com bridge; reset the device; then refresh every module and
    ''' find its sensors. Failures from BSL_INIT onward try the undo routines before throwing, and
    ''' their own errors are swallowed. theDevice._Modules is rebuilt from empty. commuLock is held
    ''' for the whole run, including at least 1.7 s of busy waits: 5 x 30 + 5 x 100 + 900 + 5 x 30
    ''' ms, plus 30 ms per module.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Friend Sub FindModules(ByRef theDevice As CDevice)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            'this function is separated out so that it can be run by a public
            'device object independently as well as it being called on its own
            'by FindDevicesThread()

            Dim binaryAddress As Boolean = True                    'use 8 bit addressing by default
            ' binaryAddress and useFixed are set here and never changed, so the duplicate
            ' resolution and the final switch back to fixed addresses always run.
            Dim useFixed As Boolean = False
            Dim tempAddress As Ralrolor.MSP.CAddress
            Dim cmdErr As Exception

            'misc vars
            Dim cmdok As Boolean
            Dim ok As Boolean
            Dim cmddcmd As MSP.CMD_BSL_INIT
            Dim tcmd As MSP.CMD_GET_SET_ADDRESS
            Dim i As Integer
            Dim j As Integer
            Dim retryCount As Integer
            Dim tcmdcom As MSP.CMD_GET_SET_COMM
            Dim modonce As CModule
            Dim modeu As CModule

            'here are the extra vars needed for the correct method of finding modules
            Dim cmdSA As MSP.CMD_GET_SET_ADDRESS

            'used to keep track of addresses found during the search
            Dim currentAddress As Byte
            Dim keepIndex As Integer
            Dim tVar As Integer
            Dim conflictAddress As Byte
            Dim resolved As Boolean
            Dim exhausted As Boolean

            'get all possible binary bytes in one array temporarily
            'if this array doesn't align with the total number of bytes, some 
            'modules must have the same address and need to get fixed later
            Dim allFoundAddresses() As Byte     'all addresses found on the comm
            Dim freeAddresses() As Byte         'all available addresses on the comm
            Dim foundModuleCount As Integer     'count the total modules found @ an addr

            'prep the config command
            tcmdcom = New MSP.CMD_GET_SET_COMM

            'check to see that we even have an open port
            If oSerial.IsOpen = False Then
                Throw New Exception("A port must be open in order to run FindModules()")
            End If

            'check to see if theDevice is a meaningful object
            If theDevice Is Nothing Then
                Throw New Exception("A device object must be present in order to run FindModules()")
            End If
            ' The accepted range, 1 to 239, matches the range FindDevicesThread scans.
            If theDevice._NetworkAddress < 1 Or theDevice._NetworkAddress > 239 Then
                Throw New Exception("The device must have a known network address in order to run FindModules()")
            End If

            'initializing the device object, clear out the modules array
            ReDim theDevice._Modules(-1)

            'reset the devices com port in case it's not already done
            tcmdcom = New MSP.CMD_GET_SET_COMM
            tcmdcom.Cmd_DestAddress = theDevice._NetworkAddress & ".240.240"
            tcmdcom.Cmd_BroadcastMode = True
            tcmdcom.Cmd_Operation = MSP.CMD_GET_SET_COMM.EGetSetCommOperation.SET_OFFLINE_MODE
            ' Five single attempts, 30 ms apart. A failure here throws without calling either undo
            ' routine.
            tcmdcom.Cmd_OfflineMode = CModule.EOfflineMode.OFFLINE_RESET_OR_PWRCYCLE

            'send the command several times in case it doesn't get received
            For i = 0 To 4
                Try
                    Call Transact(tcmdcom, 1)
                Catch exTimeCom As Exception
                    Throw New Exception("Aborting on internal com suppression, transaction failed", exTimeCom)
                End Try
                Call Wait(30)
            Next i
            tcmdcom = Nothing

            'kill any strays tending to the bootloader that might already be present
            cmddcmd = New MSP.CMD_BSL_INIT
            cmddcmd.Cmd_DestAddress = theDevice._NetworkAddress & ".240.240"
            cmddcmd.Cmd_BroadcastMode = True
            ' Only the immediate response is suppressed. A failed send runs the bootloader undo
            ' before throwing.
            cmddcmd.Cmd_SuppressResponseType = MSP.CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_RESPONSE

            'send the command several times in case it doesn't get received
            For i = 0 To 4
                Try
                    'set it up into the bootloader
                    Call Transact(cmddcmd, 1)
                Catch exBSLInit As Exception
                    'exit on failure
                    Try
                        Call FMUndoBootloader(theDevice)
                    Catch
                    End Try
                    Throw New Exception("Aborting on BSL Init, transaction failed", exBSLInit)
                End Try
                Call Wait(100)
            Next i
            cmddcmd = Nothing
            ' The total pause after BSL_INIT is 5 x 100 + 900 = 1400 ms, all spent spinning with
            ' commuLock held.
            Call Wait(900)

            'get all current used bits on all modules
            tcmd = New MSP.CMD_GET_SET_ADDRESS
            tcmd.Cmd_DestAddress = theDevice._NetworkAddress & ".240.240"
            tcmd.Cmd_BroadcastMode = True
            ' Puts every module on its fixed address before the temporary-address sweep. Each of
            ' the five sends is a single attempt, and a failure runs only the bootloader undo.
            tcmd.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.GET_USE_FIXED

            'send the command several times in case it doesn't get received
            For i = 0 To 4
                Try
                    Call Transact(tcmd, 1)
                Catch exInitSetAddr As Exception
                    'exit on failure
                    Try
                        Call FMUndoBootloader(theDevice)
                    Catch
                    End Try
                    Throw New Exception("Aborting on initial Use Fixed, transaction failed", exInitSetAddr)
                End Try
                Call Wait(30)
            Next i
            retryCount = 0
            cmdErr = Nothing

            'select all possible addresses on this comm temporarily
            tcmd = New MSP.CMD_GET_SET_ADDRESS
            ' Sweep setup: a broadcast with response suppression disabled, so each slot expects a
            ' reply within 200 ms plus the header overhead TransactIteration adds.
            tcmd.Cmd_DestAddress = theDevice._NetworkAddress & ".240.240"
            tcmd.Cmd_BroadcastMode = True
            tcmd.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.SET_USE_TEMP
            tcmd._Cmd_DisableSuppressResponse = True
            tcmd.TimeoutOverride = 200

            'attempt to set everything on the com to every possible address
            For i = 16 To 112
                ' ok records that the latest attempt timed out. cmdok records a transaction that
                ' returned GOOD for both statuses.
                ok = False
                tcmd.Cmd_NewAddress = theDevice._NetworkAddress & ".240." & i
                Try
                    Call Me.Transact(tcmd)
                    cmdok = True
                Catch timeout As TimeoutException
                    cmdok = False
                    ok = True
                Catch ex As Exception
                    cmdok = False
                    cmdErr = ex
                End Try
                If tcmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Or tcmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                    cmdok = False
                End If
                If Not (cmdok) Then
                    'retry this address up to two more times
                    If retryCount < 2 Then
                        ' A failed slot is tried twice more by stepping i back, and retryCount is
                        ' reset only by a success. Once the extra tries are used up there are two
                        ' outcomes. A timeout ends the sweep, because setting i to 113 lets Next
                        ' finish the loop. Any other failure undoes the changes and throws.
                        ' Example: replies at 16, 17 and 18, then three timeouts at 19, records
                        ' three modules and stops.
                        retryCount = retryCount + 1
                        i = i - 1

                    ElseIf ok Then

                        'if a timeout occurred, there are no more devices
                        'set the counter to make the loop exit and keep going
                        i = 113

                    Else
                        Try
                            'undo any addressing changes (incase comm instantiation is still in scope
                            Call FMUndoTempAddress(theDevice)

                            'undo any bootloader stuff
                            Call FMUndoBootloader(theDevice)
                        Catch

                        End Try

                        If cmdErr Is Nothing Then
                            ' cmdErr is Nothing here only when no attempt in the sweep has thrown
                            ' anything other than a timeout, so the failure was a status other
                            ' than GOOD. The message carries both status values.
                            Throw New Exception("Aborting on Set Temp " & i & ", transaction failed: G=" & tcmd.Rsp_StatusGeneral.ToString & " I=" & tcmd.Rsp_StatusIndividual & " ")
                        Else
                            Throw New Exception("Aborting on Set Temp " & i & ", transaction failed", cmdErr)
                        End If
                    End If
                Else
                    'save the address/have a response
                    Dim tempModule As CModule
                    ' Each reply becomes one module. Its temp address is net.240.i, the slot it
                    ' answered on. Its fixed address is built from the reply's source network and
                    ' module numbers, with bridge 240.
                    tempModule = New CModule(theDevice)

                    'off the shelf set up address object
                    Dim tempAddrObj As New Ralrolor.MSP.CAddress
                    tempAddrObj.ModuleAddress = i
                    tempAddrObj.NetworkAddress = theDevice._NetworkAddress

                    'set the temp address and the primary device's address
                    tempModule._TempAddress = New Ralrolor.MSP.CAddress
                    tempModule._TempAddress.FullAddress = tempAddrObj.FullAddress
                    ' The fixed address comes from the reply, so two modules reporting the same
                    ' fixed address appear here as two modules with equal _Address. From here on
                    ' they are told apart by _TempAddress.
                    tempModule._Address.FullAddress = tcmd.Response.SrceNetwork & ".240." & tcmd.Response.SrceModule

                    'resize and save the module
                    ReDim Preserve theDevice._Modules(UBound(theDevice._Modules) + 1)
                    theDevice._Modules(UBound(theDevice._Modules)) = tempModule
                    tempModule = Nothing
                    tempAddrObj = Nothing

                    'reset the retry counter
                    retryCount = 0
                End If
            Next i

            'at this point, all modules should be set to every possible temporary address
            'next, build the device to module arrangement, making any necessary "fixes"
            'if there are multiple modules at a useful address

            'is binary addressing only enabled?
            If binaryAddress Then

                'create the array that will hold all of the addresses found
                ReDim allFoundAddresses(theDevice._Modules.Length)
                ' allFoundAddresses has one slot more than _Modules, because the ReDim bound is
                ' the last index. Slot 0 holds the com bridge's module address and slots 1 onward
                ' hold the modules' fixed addresses in sweep order. A module that shares an
                ' address with the bridge therefore counts as a duplicate too.
                tempAddress = New Ralrolor.MSP.CAddress
                tempAddress.FullAddress = theDevice.ComBridgeModule.Address
                allFoundAddresses(0) = tempAddress.ModuleAddress
                tempAddress = Nothing

                'array preloaded with return addresses, fill it with the module addresses
                i = 1
                For Each tempModule As CModule In theDevice._Modules
                    tempAddress = New Ralrolor.MSP.CAddress
                    tempAddress.FullAddress = tempModule.Address
                    allFoundAddresses(i) = tempAddress.ModuleAddress
                    tempAddress = Nothing
                    i = i + 1
                Next tempModule

                'make a sorted copy of the array
                Dim allFoundAddressesSorted() As Byte
                ReDim allFoundAddressesSorted(UBound(allFoundAddresses))
                Array.Copy(allFoundAddresses, allFoundAddressesSorted, allFoundAddresses.Length)
                Array.Sort(allFoundAddressesSorted)

                'for each entry, add up all the available spots
                currentAddress = 0
                ' freeAddresses starts with room for all 97 addresses from 16 to 112 and is
                ' trimmed afterwards to the j addresses that neither a module nor the bridge uses.
                ' Example: with {20, 16, 16} found, the free list is 17, 18, 19 and 21..112, which
                ' is 95 entries. If every address is taken, j is 0 and ReDim Preserve(-1) leaves
                ' an empty array, so every duplicate search then runs a full lap and gives up.
                freeAddresses = New Byte(96) {}
                i = 0
                j = 0
                tVar = -1
                For currentAddress = 16 To 112
                    ' The sorted list is searched from i, the position of the last hit, because
                    ' both the list and currentAddress run upward. currentAddress is a Byte, the
                    ' same type as the array elements; keep it that way so IndexOf compares like
                    ' with like.
                    tVar = Array.IndexOf(allFoundAddressesSorted, currentAddress, i)
                    If tVar = -1 Then
                        freeAddresses(j) = currentAddress
                        j = j + 1
                    Else
                        i = tVar
                    End If
                Next currentAddress

                'if the array isn't completely filled, trash the unused bytes
                ReDim Preserve freeAddresses(j - 1)

                '*****************************************************************
                '*******  assign best possible addresses to all modules **********
                '*****************************************************************

                'walk through the array of found modules and make corrections
                '*****************************************************************

                'loop control vars
                foundModuleCount = 0
                keepIndex = 0
                conflictAddress = 0
                resolved = False
                exhausted = False

                'setaddress command structure
                tVar = -1
                cmdSA = New Ralrolor.MSP.CMD_GET_SET_ADDRESS
                cmdSA.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.SET_FIXED

                'for each module found
                For Each modonce In theDevice._Modules

                    'extract address info
                    'note: module likely has an address of 0 at this point, it merely has a temp address
                    tempAddress = New Ralrolor.MSP.CAddress
                    tempAddress.FullAddress = modonce.Address

                    'get the preferred fixed address
                    foundModuleCount = 0
                    ' Counts how many entries share this module's fixed address, including the
                    ' bridge in slot 0. keepIndex is the first matching slot, which can be the
                    ' bridge's slot 0.
                    For i = 0 To allFoundAddresses.Length - 1
                        If allFoundAddresses(i) = tempAddress.ModuleAddress Then
                            'increment module counter
                            foundModuleCount = foundModuleCount + 1

                            'remember the first entry found at this address
                            If foundModuleCount = 1 Then keepIndex = i
                        End If

                    Next i

                    '*****************************************************************
                    '**** we have now established which modules are duplicates  ******
                    '*****************************************************************

                    'get the next best address for this module, if there is one
                    If foundModuleCount > 1 Then

                        'if we've made it this far, there must be multiple modules with the same address
                        conflictAddress = tempAddress.ModuleAddress
                        ' Duplicates are resolved one module at a time, in sweep order. A module
                        ' that still shares its address moves to the next free address above it,
                        ' wrapping from 112 back to 16. The last holder keeps the address, because
                        ' by the time it is checked its count has dropped to 1. A module that
                        ' shares with the com bridge is always the one that moves, since the
                        ' bridge never passes through this loop. Worked example: with the bridge
                        ' at 20 and modules A and B both at 16, allFoundAddresses is {20, 16, 16}.
                        ' A counts 2, moves to 17, and slot 1 becomes 17. B then counts 1 and
                        ' keeps 16.
                        resolved = False
                        exhausted = False

                        ' exhausted stops the search after one full lap back to the starting
                        ' address, which happens when no free address is left. The module then
                        ' stays on its shared address and no command is sent to it.
                        Do While (Not (resolved) And Not (exhausted))
                            'increment the address by 1
                            conflictAddress = conflictAddress + 1

                            'make it roll if we're out of range
                            If conflictAddress > 112 Then conflictAddress = 16

                            'exit if we end up back at the original value
                            If conflictAddress = tempAddress.ModuleAddress Then
                                exhausted = True
                            End If

                            'check to see if the new address has anything left in it
                            tVar = Array.IndexOf(freeAddresses, conflictAddress)
                            If tVar > -1 Then
                                'it's available, break out of the loop
                                resolved = True
                            End If
                        Loop

                        ' The command goes to the module's temp address, because at this stage
                        ' modules are still addressed by their temp slots. After a successful
                        ' move, three things are updated. The slot at keepIndex takes the new
                        ' address, so later modules at the old address count one fewer. The used
                        ' entry of freeAddresses is set to 0, which lies outside 16..112 and so
                        ' can never match again. The module's _Address records where it now lives.
                        If exhausted = False Then
                            'send the fixed address command to the module
                            cmdSA.Cmd_DestAddress = modonce._TempAddress.FullAddress
                            cmdSA.Cmd_NewAddress = tempAddress.NetworkAddress & "." & tempAddress.BridgeAddress & "." & conflictAddress

                            Try
                                ' Five attempts. A transaction failure, or any status other than
                                ' GOOD, runs both undo routines before throwing.
                                Call Transact(cmdSA, 5)
                            Catch exSetFixed As Exception
                                'exit on failure
                                Try
                                    Call FMUndoTempAddress(theDevice)
                                    Call FMUndoBootloader(theDevice)
                                Catch
                                End Try
                                Throw New Exception("Aborting on Set Fixed, transaction failed", exSetFixed)
                            End Try
                            If cmdSA.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                                'exit on failure
                                Try
                                    Call FMUndoTempAddress(theDevice)
                                    Call FMUndoBootloader(theDevice)
                                Catch
                                End Try
                                Throw New Exception("Aborting on Set Fixed, bad StatusGeneral: " & cmdSA.Rsp_StatusGeneral.ToString)
                            End If
                            If cmdSA.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                                'exit on failure
                                Try
                                    Call FMUndoTempAddress(theDevice)
                                    Call FMUndoBootloader(theDevice)
                                Catch
                                End Try
                                Throw New Exception("Aborting on Set Fixed, bad StatusIndividual: " & cmdSA.Rsp_StatusIndividual.ToString)
                            End If

                            'record the newly fixed address in the list of found addresses
                            allFoundAddresses(keepIndex) = conflictAddress

                            'remove the newly assigned address from the list of addresses
                            'to be assigned to a module
                            freeAddresses(tVar) = 0

                            'update the module (so it records what address it is addressed at)
                            modonce._Address.FullAddress = tempAddress.NetworkAddress & "." & tempAddress.BridgeAddress & "." & conflictAddress
                        End If
                    End If

                    tempAddress = Nothing
                Next modonce
            End If

            'now commit all of the temp addresses to fixed addresses.  this should
            'bring back any modules that were left uncommitted to the fixed array
            If Not useFixed Then
                ' Each module is switched back with a directed GET_USE_FIXED sent to its temp
                ' address, not a broadcast. It gets five attempts, with 30 ms between modules.
                ' After this loop modules are addressed by _Address.
                For Each modeu In theDevice._Modules

                    'switch the module back to its fixed address
                    tcmd = New MSP.CMD_GET_SET_ADDRESS
                    tcmd.Cmd_DestAddress = modeu._TempAddress.FullAddress
                    tcmd.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.GET_USE_FIXED

                    Try
                        Call Transact(tcmd, 5)
                    Catch exFinalFix As Exception
                        'exit on failure
                        Try
                            Call FMUndoTempAddress(theDevice)
                            Call FMUndoBootloader(theDevice)
                        Catch
                        End Try
                        Throw New Exception("Aborting on final Use Fixed, transaction failed", exFinalFix)
                    End Try
                    If tcmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                        'exit on failure
                        Try
                            Call FMUndoTempAddress(theDevice)
                            Call FMUndoBootloader(theDevice)
                        Catch
                        End Try
                        Throw New Exception("Aborting on final Use Fixed, bad StatusGeneral: " & tcmd.Rsp_StatusGeneral.ToString)
                    End If
                    If tcmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                        'exit on failure
                        Try
                            Call FMUndoTempAddress(theDevice)
                            Call FMUndoBootloader(theDevice)
                        Catch
                        End Try
                        Throw New Exception("Aborting on final Use Fixed, bad StatusIndividual: " & tcmd.Rsp_StatusIndividual.ToString)
                    End If
                    tcmd = Nothing

                    'delay
                    Call Wait(30)
                Next modeu

                'now add the com bridge to the modules and reset the device
                ReDim Preserve theDevice._Modules(UBound(theDevice._Modules) + 1)
                ' The com bridge module is appended only now, so it never received the per-module
                ' address commands above. It is still refreshed and searched for sensors along
                ' with the rest.
                theDevice._Modules(UBound(theDevice._Modules)) = theDevice._ComBridgeModule
                Try
                    ' A Reset() failure runs only the bootloader undo, since the loop above has
                    ' already sent every module its switch back to fixed addressing.
                    theDevice.Reset()
                Catch ex As Exception
                    'exit on failure
                    Try
                        Call FMUndoBootloader(theDevice)
                    Catch
                    End Try
                    Throw New Exception("Aborting on Reset", ex)
                End Try

                'refresh the data and find the sensors on every module
                For Each modeu In theDevice._Modules
                    Try
                        ' From here on a failure throws without any undo step.
                        modeu.RefreshCachedData()
                    Catch ex As Exception
                        Throw New Exception("Unable to identify module.", ex)
                    End Try

                    Try
                        FindSensors(modeu)
                    Catch ex As Exception
                        Throw New Exception("Unable to identify sensors.", ex)
                    End Try
                Next modeu

            End If

            'sort the module array
            If theDevice._Modules.Length > 1 Then
                ' Ordered by CModule's own comparison; the position of the com bridge in the list
                ' depends on it.
                System.Array.Sort(theDevice._Modules)
            End If

            'cleanups
            tcmd = Nothing
            cmddcmd = Nothing
        End Using

    End Sub

    Private Sub FMUndoTempAddress(ByRef theDevice As CDevice)
        'this routine attempts to put all modules on the device back onto their
        'fixed addresses.  errors are ignored, since it is only called while
        'another error is already being handled

        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim undoAddress As MSP.CMD_GET_SET_ADDRESS
            Dim j As Integer
            Dim cmderror As Exception
            Try
                undoAddress = New MSP.CMD_GET_SET_ADDRESS
                undoAddress.Cmd_DestAddress = theDevice._NetworkAddress & ".240.240"
                undoAddress.Cmd_BroadcastMode = True
                undoAddress.Cmd_Operation = MSP.CMD_GET_SET_ADDRESS.EGetSetAddressOperation.GET_USE_FIXED

                'send the command several times in case it doesn't get received
                For j = 0 To 4
                    Try
                        Call Transact(undoAddress, 1)
                    Catch cmderror
                    End Try
                    Call Wait(30)
                Next j
                undoAddress = Nothing

            Catch cmderror
            End Try
        End Using
    End Sub

    Private Sub FMUndoBootloader(ByRef theDevice As CDevice)
        'attempt to set all boards on the active address back online
        'by reseting them.  this command doesn't verify the existance of
        'active modules in the bootloader, and errors are ignored

        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim undoReset As MSP.CMD_RESET
            Dim j As Integer
            Dim cmderror As Exception
            Try
                undoReset = New MSP.CMD_RESET
                undoReset.Cmd_Operation = MSP.CMD_RESET.EResetOperation.RESET_SOFT
                undoReset.Cmd_DestAddress = theDevice._NetworkAddress & ".240.240"
                undoReset.Cmd_BroadcastMode = True
                undoReset.Cmd_SuppressResponseType = MSP.CMessage.ESuppressResponse.SUPPRESS_IMMEDIATE_RESPONSE

                'send the command several times in case it doesn't get received
                For j = 0 To 4
                    Try
                        Call Transact(undoReset, 1)
                    Catch cmderror
                    End Try
                    Call Wait(100)
                Next j
                undoReset = Nothing

            Catch cmderror
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds theModule._Sensors. Channels 1 to 3 are probed with SENSOR_SUMMARY in EVI_VOLT_MEAS
    ''' mode, five attempts each, and kept when the reply is GOOD with an individual status of GOOD
    ''' or SENSOR_NOT_ACTIVE. A probe that fails just leaves that channel out. CHANNEL_4 is always
    ''' added without a probe. A refresh failure on any added sensor throws, and the list is sorted
    ''' at the end.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Friend Sub FindSensors(ByRef theModule As CModule)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            'this function is separated out so that it can be run by a public
            'module object independently as well as it being called on its own
            'by FindModules()

            'misc vars
            Dim tcmd As MSP.CMD_GET_SET_INFO
            Dim ok As Boolean
            Dim sensorIndex As Integer

            'check to see that we even have an open port
            If oSerial.IsOpen = False Then
                Throw New Exception("A port must be open in order to run FindSensors()")
            End If

            'check to see if theDevice is a meaningful object
            If theModule Is Nothing Then
                Throw New Exception("A module object must be present in order to run FindSensors()")
            End If

            'initializing the module object, clear out the sensors array
            ReDim theModule._Sensors(-1)

            'attempt to identify all possible sensors on the module
            For sensorIndex = 1 To 3

                'clear out the sensor summary section of the cmd
                tcmd = New MSP.CMD_GET_SET_INFO

                'specify each sensor individually in case timeouts occur
                tcmd.Cmd_DestAddress = theModule.Address
                tcmd.Cmd_InfoType = MSP.CMD_GET_SET_INFO.EInfoType.SENSOR_SUMMARY
                tcmd.Cmd_Operation = MSP.CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO  'GetInfo
                tcmd.Info_SensorSummary.Cmd_CMSChan = sensorIndex
                tcmd.Info_SensorSummary.Cmd_Mode = CModule.EMeasSimMode.EVI_VOLT_MEAS

                'transact that command
                Try
                    ' Sent through the module's own parent communicator, not necessarily Me.
                    theModule._ParentCommunicator.Transact(tcmd, 5)
                    ok = True
                Catch ex As Exception
                    ok = False
                End Try

                'if it got a proper response or a proper response indicating that there
                'were no sensors, there's some sensors here
                If ok = True AndAlso tcmd.Rsp_StatusGeneral = MSP.CMessage.EStatusGeneral.GOOD AndAlso (tcmd.Info_SensorSummary.Rsp_StatusIndividual = Ralrolor.MSP.CMessage.EStatusIndividual.GOOD Or tcmd.Info_SensorSummary.Rsp_StatusIndividual = Ralrolor.MSP.CMessage.EStatusIndividual.SENSOR_NOT_ACTIVE) Then

                    'increment by one, copy the old array into itself but with one 
                    'more slot
                    ReDim Preserve theModule._Sensors(UBound(theModule._Sensors) + 1)

                    'add in the new slot
                    theModule._Sensors(UBound(theModule._Sensors)) = New CSensor(theModule, sensorIndex)

                    'get detailed info about the sensor
                    Try
                        theModule._Sensors(UBound(theModule._Sensors)).RefreshCachedData()
                    Catch ex As Exception
                        Throw New Exception("Unable to identify sensors.", ex)
                    End Try

                End If
            Next sensorIndex

            'now verify that the mcu sensor is present
            ReDim Preserve theModule._Sensors(UBound(theModule._Sensors) + 1)
            ' Added unconditionally; a refresh failure on it aborts the whole sensor search.
            theModule._Sensors(UBound(theModule._Sensors)) = New CSensor(theModule, CSensor.ECMSChannel.CHANNEL_4)
            Try
                theModule._Sensors(UBound(theModule._Sensors)).RefreshCachedData()
            Catch ex As Exception
                Throw New Exception("Unable to identify sensors.", ex)
            End Try

            'sort the array
            System.Array.Sort(theModule._Sensors)
        End Using
    End Sub
#End Region

#Region "Device Access Routines"

    ''' <summary>
    ''' Each device is added at most once, because isfound skips the remaining field tests after the
    ''' first hit. Matching uses String.Contains, so it is case-sensitive and an empty SearchString
    ''' matches every device. The com bridge fields are tested only when the device has a
    ''' ComBridgeModule. The result is sorted by CDevice's own comparison, and no match gives an
    ''' empty array rather than Nothing.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function SelectDevices(ByVal SearchString As String) As CDevice() Implements ICommunicator.SelectDevices
        'returns the devices this communicator instance knows about
        Dim tempDevice As CDevice
        Dim isfound As Boolean
        Dim out2() As CDevice
        Dim out As New System.Collections.ArrayList

        'check to see if there are any devices
        If _Devices Is Nothing Then
            Throw New Exception("No devices available, run FindDevices() and try again.")
        End If

        'check the searchable fields of each device
        For Each tempDevice In _Devices
            isfound = False

            If isfound = False And tempDevice._StackSN.Contains(SearchString) Then
                out.Add(tempDevice)
                isfound = True
            End If

            If isfound = False And tempDevice._Name.Contains(SearchString) Then
                out.Add(tempDevice)
                isfound = True
            End If

            If Not tempDevice.ComBridgeModule Is Nothing Then
                If isfound = False And tempDevice.ComBridgeModule._Description.Contains(SearchString) Then
                    out.Add(tempDevice)
                    isfound = True
                End If

                If isfound = False And tempDevice.ComBridgeModule._TagName.Contains(SearchString) Then
                    out.Add(tempDevice)
                    isfound = True
                End If

                If isfound = False And tempDevice.ComBridgeModule._AssetNumber.Contains(SearchString) Then
                    out.Add(tempDevice)
                    isfound = True
                End If
            End If

            If isfound = False And tempDevice._ProductName.Contains(SearchString) Then
                out.Add(tempDevice)
                isfound = True
            End If

            If isfound = False And tempDevice._ProductID.Contains(SearchString) Then
                out.Add(tempDevice)
                isfound = True
            End If
        Next

        'sort and cut it back down to a string of devices
        out2 = out.ToArray(GetType(CDevice))
        Array.Sort(out2)

        Return out2
    End Function

    ''' <summary>
    ''' The devices that SelectDevices(SearchString) finds and that are of type T, such as WinCEDevice.
    ''' </summary>
    Public Function SelectDevices(Of T As CDevice)(ByVal SearchString As String) As T()
        Return SelectDevices(SearchString).OfType(Of T)().ToArray()
    End Function

    ''' <summary>
    ''' Requires a completed search, because it walks _Devices directly and a For Each over Nothing
    ''' throws. Returns the first device whose Name equals the argument, or Nothing.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function SDevice(ByVal Name As String) As CDevice Implements ICommunicator.SDevice
        'returns a device based on its name
        For Each tempDevice As CDevice In _Devices
            If (tempDevice._Name = Name) Then Return tempDevice
        Next tempDevice
        Return Nothing
    End Function

#End Region

#End Region

#Region "Load and Dump Memory Utility Routines"

#Region "Vars, properties and cleanup"

    ''' <summary>
    ''' Assigning Nothing sets the Integer and Boolean fields to 0 and False. ldmMemoryType is not
    ''' reset here, because every launcher sets it right after.
    ''' </summary>
    Private Sub ClearLdmVars()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            ldmDestAddress = Nothing
            ldmMemoryLocationInteger = Nothing
            ldmMemoryLocationString = Nothing
            ldmMemoryLength = Nothing
            ldmDataString = Nothing
            ldmDataBytes = Nothing
            ldmDataMask = Nothing
            ldmPreEraseStart = Nothing
            ldmPreEraseLength = Nothing
            ldmOverwrite = Nothing
            ldmComment = Nothing

        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Returns the usable size of an EE memory as 16384, 32768, 65536, 131072 or 262144 bytes, or 0
    ''' when the read-back matches none of the expected patterns. It writes one byte each at 0x3FFF,
    ''' 0x7FFF, 0xFFFF, 0x1FFFF and 0x3FFFF, reads them back, and then restores the values read at
    ''' the start. Every step goes through the synchronous DumpMemory and LoadMemory, so no
    ''' background job may be in progress when this is called.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Function GetEESize(ByVal DestAddress As String, _
                              ByVal MemoryType As CModule.EMemoryType) As Integer
        'this doesn't wear out the ee, it does a persistent set set of all the different ee
        'locations to verify the size and locations of the memory beyond datasheet values

        Dim EEData() As Byte                                'transfer buffer for each single byte read or write
        Dim i As Integer                                    'iterator
        Dim TestPatternsUpperByteMasks(4) As Byte           'holds the initial EE data to keep from trashing it
        Dim TestPatterns() As Byte = New Byte() {10, 11, 12, 13, 14}
        Dim ReadData(4) As Byte                             'holds the test patterns read back from the ee
        Dim TestLocations() As Integer = New Integer() {16383, 32767, 65535, 131071, 262143}
        Dim TestLocationsLowerByteMasks() As Integer = New Integer() {16384, 32768, 65536, 131072, 262144}

        'start with a blank array to prepare for an error state
        ReDim EEData(-1)

        'make sure that the memory type is legitimate for this command
        If MemoryType <> CModule.EMemoryType.EE00_MAIN And MemoryType <> CModule.EMemoryType.EE01_SENSOR1 And MemoryType <> CModule.EMemoryType.EE02_SENSOR2 And MemoryType <> CModule.EMemoryType.EE03_ANALOG And MemoryType <> CModule.EMemoryType.EE04 And MemoryType <> CModule.EMemoryType.EE05 And MemoryType <> CModule.EMemoryType.EE06 And MemoryType <> CModule.EMemoryType.EE07 Then
            Throw New Exception("MemoryType must be an EE type")
        End If

        'persistent read of all test locations to save old values
        For i = 0 To 4
            ' This first pass isn't wrapped, because a failure here throws before anything has
            ' been written.
            Call DumpMemory(False, DestAddress, MemoryType, TestLocations(i), 1, EEData)
            TestPatternsUpperByteMasks(i) = EEData(0)
        Next i

        'persistent write of all test locations writing the test patterns into it
        For i = 4 To 0 Step -1
            ' Written from the highest location down. The result table below expects that on a
            ' smaller part the higher locations read back the pattern of the largest location that
            ' fits, which is the last one written to that cell.
            ReDim EEData(0)
            EEData(0) = TestPatterns(i)

            Try
                Call LoadMemory(False, DestAddress, MemoryType, TestLocations(i), 1, EEData)
            Catch exw As Exception
                Throw New Exception("Fatal error! Possible data corruption at address 0x3FFF, 0x7FFF, 0xFFFF, 0x1FFFF, and/or 0x3FFFF", exw)
            End Try
        Next i

        'persistent read of all test locations verifying that the test pattern was written correctly
        For i = 0 To 4
            Try
                Call DumpMemory(False, DestAddress, MemoryType, TestLocations(i), 1, EEData)
            Catch ex As Exception
                Throw New Exception("Fatal error! Possible data corruption at address 0x3FFF, 0x7FFF, 0xFFFF, 0x1FFFF, and/or 0x3FFFF", ex)
            End Try

            ReadData(i) = EEData(0)
        Next i

        'persistent write of all test locations restoring the old values
        For i = 0 To 4
            ' Restores the bytes saved in the first pass. A failure here means test patterns may
            ' still be in place at the tested locations.
            ReDim EEData(0)
            EEData(0) = TestPatternsUpperByteMasks(i)

            Try
                Call LoadMemory(False, DestAddress, MemoryType, TestLocations(i), 1, EEData)
            Catch ex As Exception
                Throw New Exception("Fatal error! Possible data corruption at address 0x3FFF, 0x7FFF, 0xFFFF, 0x1FFFF, and/or 0x3FFFF", ex)
            End Try
        Next i

        'check all of the test patterns
        If ReadData(0) = TestPatterns(0) And ReadData(1) = TestPatterns(1) And ReadData(2) = TestPatterns(2) And ReadData(3) = TestPatterns(3) And ReadData(4) = TestPatterns(4) Then
            ' Worked read-backs: {10, 11, 12, 13, 14} returns 262144, {10, 11, 12, 13, 13} returns
            ' 131072, {10, 11, 12, 12, 12} returns 65536 and {10, 10, 10, 10, 10} returns 16384.
            ' Any other combination returns 0.
            Return TestLocationsLowerByteMasks(4)
        ElseIf ReadData(0) = TestPatterns(0) And ReadData(1) = TestPatterns(1) And ReadData(2) = TestPatterns(2) And ReadData(3) = TestPatterns(3) And ReadData(4) = TestPatterns(3) Then
            Return TestLocationsLowerByteMasks(3)
        ElseIf ReadData(0) = TestPatterns(0) And ReadData(1) = TestPatterns(1) And ReadData(2) = TestPatterns(2) And ReadData(3) = TestPatterns(2) And ReadData(4) = TestPatterns(2) Then
            Return TestLocationsLowerByteMasks(2)
        ElseIf ReadData(0) = TestPatterns(0) And ReadData(1) = TestPatterns(1) And ReadData(2) = TestPatterns(1) And ReadData(3) = TestPatterns(1) And ReadData(4) = TestPatterns(1) Then
            Return TestLocationsLowerByteMasks(1)
        ElseIf ReadData(0) = TestPatterns(0) And ReadData(1) = TestPatterns(0) And ReadData(2) = TestPatterns(0) And ReadData(3) = TestPatterns(0) And ReadData(4) = TestPatterns(0) Then
            Return TestLocationsLowerByteMasks(0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the smallest power of two, at least 1024, that is greater than maxAddress. Examples:
    ''' 0 gives 1024, 1023 gives 1024, 1024 gives 2048 and 131071 gives 131072. Doubling stops at
    ''' 2^30 (1073741824) whatever maxAddress is, so the result never overflows an Integer.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Private Function CalcMemSpace(ByVal maxAddress As Integer) As Integer
        'take in an address starting from zero of a range that must be spanned
        'return the size of the next power of 2 that will accommodate that max address
        Dim pwr As Integer = 1024
        Do While pwr <= maxAddress And pwr - 1 < 1073741823
            pwr = pwr * 2
        Loop
        Return pwr
    End Function

    ''' <summary>
    ''' Passes Nothing, so no mask is built or returned.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Function LoadSxx(ByVal FileName As String) As Byte()
        Dim DataMask() As Boolean = Nothing
        Return LoadSxx(FileName, DataMask)
    End Function

    ''' <summary>
    ''' Reads an S-record file into a byte image indexed by address. Bytes that no record covers
    ''' stay 0xFF. The file is read twice. The first pass validates every line up to the first S7,
    ''' S8 or S9 and finds the highest address. The second pass fills the image. S0 lines are
    ''' ignored, S1, S2 and S3 may not be mixed, and each terminator must match the data type seen
    ''' before it. Spaces, tabs, CR and LF are removed and letters upper-cased before parsing, and
    ''' empty lines are skipped. For DataMask, pass Nothing to get no mask. Pass any array to
    ''' receive one the size of the image with True wherever a record wrote a byte; the passed
    ''' array's contents are ignored. The image length is CalcMemSpace of the highest address, a
    ''' power of two from 1024 up to 2^30.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Function LoadSxx(ByVal FileName As String, ByRef DataMask() As Boolean) As Byte()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Dim LineNum As Integer
            Dim numHexBytes As Integer
            Dim memSize As Integer
            Dim addressHex As String
            Dim AddressAndData() As Byte
            Dim MaxAddress As UInt32
            Dim DataFinal() As Byte
            Dim DataMaskFinal() As Boolean
            Dim ptr As Integer
            Dim bytesCount As Integer
            Dim linehex As String
            Dim EOFEncountered As Boolean
            Dim tPtr As Integer
            Dim recordType As String
            Dim bytesAddress As UInt32
            Dim byteBlock() As Byte
            Dim byteSum As Byte
            Dim hadS1 As Boolean
            Dim hadS2 As Boolean
            Dim hadS3 As Boolean

            Dim SXX As System.IO.StreamReader = New System.IO.StreamReader(FileName)

            'line numbers are 1 based
            LineNum = 1

            'initialize the address getting
            MaxAddress = 0
            hadS1 = False
            hadS2 = False
            hadS3 = False

            'error out if there is no EOF
            EOFEncountered = False

            bytesCount = 0
            addressHex = ""

            'first pass: check the records and get the address space of the S file
            Do Until SXX.EndOfStream Or EOFEncountered = True

                'read the next line
                Try
                    linehex = SXX.ReadLine
                Catch ex As Exception
                    'abort on error
                    Try
                        SXX.Close()
                    Catch

                    End Try
                    Throw New Exception("Unable to read line " & LineNum & ": " & ex.Message)
                End Try

                'zap crappy formatting stuff
                linehex = Replace(linehex, " ", "")
                ' Tabs, CR and LF are removed along with spaces, so indented lines and either line
                ' ending parse the same way.
                linehex = Replace(linehex, Chr(&H9), "")
                linehex = Replace(linehex, Chr(&HD), "")
                linehex = Replace(linehex, Chr(&HA), "")

                'is the line empty?
                If linehex & "" <> "" Then

                    'go to all caps
                    linehex = linehex.ToUpper

                    'first check for bad character format
                    If linehex.Length < 2 Then
                        'abort on error
                        Try
                            SXX.Close()
                        Catch

                        End Try
                        Throw New Exception("Unable to parse S record at line " & LineNum & ": line contains less then two characters")
                    End If
                    If linehex.Substring(0, 1) <> "S" Then
                        'abort on error
                        Try
                            SXX.Close()
                        Catch

                        End Try
                        Throw New Exception("Unable to parse S record at line " & LineNum & ": line does not begin with an S")
                    End If

                    'try to get the record type
                    recordType = linehex.Substring(1, 1)
                    ' S4, S5 and S6 lines are rejected as invalid record types.
                    If InStr("x0123789", recordType, CompareMethod.Binary) <= 0 Then
                        'abort on error
                        Try
                            SXX.Close()
                        Catch

                        End Try
                        Throw New Exception("Unable to parse S record at line " & LineNum & ": record type S" & recordType & " invalid")
                    End If

                    'parse the record
                    Select Case recordType
                        Case "0"

                            '-----------------------------------------------------------------------------------
                            ' nothing is done here because header information is present in an extended line
                            '-----------------------------------------------------------------------------------

                        Case "1", "2", "3"
                            'record types with an address of a chosen length

                            Select Case recordType

                                ' The data format is fixed by the first data record. A later
                                ' record of another type is an error whichever type came first.
                                Case "1"
                                    'we have a S19 format sxx file
                                    'an S1 record cannot appear in an S2 or S3 file
                                    If hadS2 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S19 record encountered in an S28 file")
                                    End If
                                    If hadS3 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S19 record encountered in an S37 file")
                                    End If
                                    hadS1 = True

                                Case "2"
                                    'we have an S28 format sxx file
                                    'an S2 record cannot appear in an S1 or S3 file
                                    If hadS1 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S28 record encountered in an S19 file")
                                    End If
                                    If hadS3 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S28 record encountered in an S37 file")
                                    End If
                                    hadS2 = True

                                Case "3"
                                    'we have an S37 format sxx file
                                    'an S3 record cannot appear in an S1 or S2 file
                                    If hadS1 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S37 record encountered in an S19 file")
                                    End If
                                    If hadS2 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S37 record encountered in an S28 file")
                                    End If
                                    hadS3 = True
                            End Select

                            'parse the data block that calls for data retrieval
                            If linehex.Length < 4 Then
                                'abort on error
                                Try
                                    SXX.Close()
                                Catch

                                End Try
                                Throw New Exception("Unable to parse S record at line " & LineNum & ": line contains less then four characters")
                            End If

                            'get the number of bytes and check the length
                            Try
                                ' The count byte covers the address, data and checksum bytes but
                                ' not itself, so a well-formed line is 4 + 2 x count characters.
                                ' Example: "S1040010AA41" has count 04 and 12 characters, made up
                                ' of address 0010, data AA and checksum 41.
                                numHexBytes = Integer.Parse(linehex.Substring(2, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
                            Catch ex As Exception
                                'abort on error
                                Try
                                    SXX.Close()
                                Catch

                                End Try
                                Throw New Exception("Unable to parse S record at line " & LineNum & ": unable to parse " & linehex.Substring(2, 2) & " as hex")
                            End Try
                            If linehex.Length <> numHexBytes * 2 + 4 Then
                                'abort on error
                                Try
                                    SXX.Close()
                                Catch

                                End Try
                                Throw New Exception("Unable to parse S record at line " & LineNum & ": record does not match specified byte count")
                            End If

                            'get the address
                            Select Case recordType
                                Case "1"
                                    bytesCount = 2
                                    addressHex = "0000"
                                Case "2"
                                    bytesCount = 3
                                    addressHex = "00"
                                Case "3"
                                    bytesCount = 4
                                    addressHex = ""
                            End Select

                            Try
                                ' Address fields are 2, 3 or 4 bytes for S1, S2 and S3. The "0000"
                                ' or "00" prefix pads them to 8 hex digits for the UInt32 parse.
                                ' The highest address a record reaches is its address plus its
                                ' data length minus 1, where data length is count - address bytes
                                ' - 1. Example: an S1 line with count 0x13 at address 0x0100
                                ' carries 16 data bytes ending at 0x010F.
                                bytesAddress = UInt32.Parse(addressHex & linehex.Substring(4, bytesCount * 2), System.Globalization.NumberStyles.AllowHexSpecifier)
                            Catch ex As Exception
                                'abort on error
                                Try
                                    SXX.Close()
                                Catch

                                End Try
                                Throw New Exception("Unable to parse S record at line " & LineNum & ": unable to parse " & linehex.Substring(4, bytesCount * 2) & " as hex")
                            End Try

                            'save the larger address encountered
                            If CLng(bytesAddress) + (numHexBytes - 1 - bytesCount - 1) > MaxAddress Then
                                'the -1-bytecount-1 is to account for the address bytes and the checksum
                                MaxAddress = CUInt(CLng(bytesAddress) + (numHexBytes - 1 - bytesCount - 1))   'length is +1 index is o-base
                            End If

                            'make an array of the appropriate length
                            ReDim AddressAndData(numHexBytes)
                            ' AddressAndData holds the count byte at index 0, followed by the
                            ' count bytes of address, data and checksum. These are exactly the
                            ' bytes the checksum test adds up.
                            AddressAndData(0) = numHexBytes

                            'stuff the data into the array
                            For tPtr = 4 To numHexBytes * 2 + 3 Step 2
                                Try
                                    ' tPtr - 4 is always even, so the division gives an exact
                                    ' index even though / yields a Double.
                                    AddressAndData((tPtr - 4) / 2 + 1) = Byte.Parse(linehex.Substring(tPtr, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
                                Catch
                                    'abort on error
                                    Try
                                        SXX.Close()
                                    Catch

                                    End Try
                                    Throw New Exception("Unable to parse S record at line " & LineNum & ": unable to parse " & linehex.Substring(tPtr, 2) & " as hex")
                                End Try
                            Next tPtr

                            'check the checksum
                            byteSum = 0
                            ' The checksum byte is the ones' complement of the low byte of count +
                            ' address + data, so adding it to that sum must give 0xFF. For
                            ' "S1040010AA41": 04 + 00 + 10 + AA = BE, and BE + 41 = FF. The &HFF
                            ' mask keeps the running sum within a Byte.
                            For tPtr = 0 To UBound(AddressAndData)
                                'sum the count byte, address bytes, and data bytes
                                byteSum = System.Convert.ToByte(&HFF And (CInt(byteSum) + AddressAndData(tPtr)))
                            Next tPtr
                            If byteSum = &HFF Then
                                'the checksum is good
                            Else
                                'abort on error
                                Try
                                    SXX.Close()
                                Catch

                                End Try
                                Throw New Exception("Unable to parse S record at line " & LineNum & ": checksum failed")
                            End If


                        ' S9 must follow S1 data, S8 must follow S2 data and S7 must follow S3
                        ' data. A terminator with no matching data before it is an error.
                        Case "7", "8", "9"

                            '========================================================================
                            ' throws out extra records at the end of the file
                            ' when all data records have been found
                            '========================================================================

                            Select Case recordType

                                Case "7"
                                    'we have an S37 format sxx file
                                    If Not hadS3 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S7 EOF encountered before an S3 data record was found")
                                    End If
                                    ' Reading stops at the first terminator. Lines after it, valid
                                    ' or not, are never read in either pass.
                                    EOFEncountered = True

                                Case "8"
                                    'we have an S28 format sxx file
                                    If Not hadS2 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S8 EOF encountered before an S2 data record was found")
                                    End If
                                    EOFEncountered = True

                                Case "9"
                                    'we have an S19 format sxx file

                                    If Not hadS1 Then
                                        'abort on error
                                        Try
                                            SXX.Close()
                                        Catch

                                        End Try
                                        Throw New Exception("Error reading S record at line " & LineNum & ": S9 EOF encountered before an S1 data record was found")
                                    End If
                                    EOFEncountered = True
                            End Select

                    End Select
                End If

                'increment the line number
                LineNum = LineNum + 1
            Loop

            'first iteration read all and save the size of the file to conserve memory
            If MaxAddress > 1073741823 Then
                'abort on error
                Try
                    SXX.Close()
                Catch

                End Try
                Throw New Exception("Address space in this file exceeds the 1GB (2^30) restriction imposed by this DLL")
            End If

            'cache off the maximum total size based on the address space specified in the file
            memSize = CalcMemSpace(MaxAddress)
            ' MaxAddress was capped at 2^30 - 1 just above, so memSize is at most 2^30. Example:
            ' records reaching 0x04FF give memSize 2048, with bytes 0x0500..0x07FF left at 0xFF.
            ReDim DataFinal(memSize - 1)
            DataMaskFinal = Nothing
            For ptr = 0 To memSize - 1
                DataFinal(ptr) = &HFF
            Next ptr

            'initialize the memory mask
            If Not DataMask Is Nothing Then
                ' Built only when the caller passed an array; every element starts False.
                ReDim DataMaskFinal(memSize - 1)
                For ptr = 0 To memSize - 1
                    DataMaskFinal(ptr) = False
                Next ptr
            End If

            'reset the text get
            SXX.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            ' Rewinding the base stream alone isn't enough. StreamReader keeps its own buffer of
            ' text it has already read, and without discarding it the second pass would continue
            ' from where the first pass's buffer ended.
            SXX.DiscardBufferedData()
            LineNum = 1
            EOFEncountered = False

            'capture all sxx data into the DataFinal array size
            Do Until SXX.EndOfStream Or EOFEncountered = True

                'read the next line
                Try
                    linehex = SXX.ReadLine
                Catch ex As Exception
                    'abort on error
                    Try
                        SXX.Close()
                    Catch

                    End Try
                    Throw New Exception("Unable to read line " & LineNum & ": " & ex.Message)
                End Try

                'zap crappy formatting stuff
                linehex = Replace(linehex, " ", "")
                linehex = Replace(linehex, Chr(&H9), "")
                linehex = Replace(linehex, Chr(&HD), "")
                linehex = Replace(linehex, Chr(&HA), "")

                'is the line empty?
                If linehex & "" <> "" Then
                    'go to all caps
                    linehex = linehex.ToUpper

                    'try to get the record type
                    recordType = linehex.Substring(1, 1)

                    'parse the record
                    Select Case recordType
                        ' No validation in this pass. The first pass has already checked every
                        ' line up to the same terminator this pass stops at.
                        Case "0"

                            '-----------------------------------------------------------------------------------
                            ' nothing is done here because header information is present in an extended line
                            '-----------------------------------------------------------------------------------
                        Case "1", "2", "3"
                            'record types with an address of a chosen length

                            'get the number of bytes
                            numHexBytes = Integer.Parse(linehex.Substring(2, 2), System.Globalization.NumberStyles.AllowHexSpecifier)

                            'get the address
                            Select Case recordType
                                Case "1"
                                    bytesCount = 2
                                    addressHex = "0000"
                                Case "2"
                                    bytesCount = 3
                                    addressHex = "00"
                                Case "3"
                                    bytesCount = 4
                                    addressHex = ""
                            End Select

                            bytesAddress = UInt32.Parse(addressHex & linehex.Substring(4, bytesCount * 2), System.Globalization.NumberStyles.AllowHexSpecifier)

                            'make an array of the appropriate length
                            'note that the actual amount of data is the byte count
                            'minus 1 for the checksum byte minus the number of bytes
                            'used for the address, minus one more for the 0-based index
                            ReDim byteBlock(numHexBytes - bytesCount - 2)

                            'stuff the data into the array
                            For tPtr = 4 + bytesCount * 2 To numHexBytes * 2 + 1 Step 2
                                ' The data hex starts after the 4 characters for "S", the type and
                                ' the count, plus 2 x bytesCount address characters. It ends just
                                ' before the 2 checksum characters at position 2 x count + 2. A
                                ' record with no data bytes gives an empty byteBlock and copies
                                ' nothing.
                                byteBlock((tPtr - 4 - bytesCount * 2) / 2) = Byte.Parse(linehex.Substring(tPtr, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
                            Next tPtr

                            'copy the block into the DataFinal array
                            'DataFinal starts at ZERO in the array, so the record address
                            'is used directly as the index
                            Try
                                ' The record address is used directly as the index into DataFinal.
                                ' The first pass sized the array so the last byte of every record
                                ' fits.
                                System.Buffer.BlockCopy(byteBlock, 0, DataFinal, bytesAddress, UBound(byteBlock) + 1)

                                'copy stuff over to the data mask
                                If Not DataMask Is Nothing Then
                                    ' ptr is an Integer stepped from the UInt32 address; addresses
                                    ' are below 2^30 here, so the conversion holds.
                                    For ptr = bytesAddress To bytesAddress + UBound(byteBlock)
                                        DataMaskFinal(ptr) = True
                                    Next ptr
                                End If

                            Catch ex As Exception
                                'abort on error
                                Try
                                    SXX.Close()
                                Catch

                                End Try
                                Throw New Exception("Error copying data from line " & LineNum & " into buffer: " & ex.Message)
                            End Try

                        Case "7", "8", "9"

                            '========================================================================
                            ' throws out extra records at the end of the file
                            ' when all data records have been found
                            '========================================================================

                            Select Case recordType
                                Case "7"
                                    'we have an S37 format sxx file
                                    EOFEncountered = True
                                Case "8"
                                    'we have an S28 format sxx file
                                    EOFEncountered = True
                                Case "9"
                                    'we have an S19 format sxx file
                                    EOFEncountered = True
                            End Select
                    End Select
                End If

                'increment the line number
                LineNum = LineNum + 1
            Loop

            'cleanup
            SXX.Close()

            'set the mask
            If Not DataMask Is Nothing Then
                ' DataMask is ByRef, so the caller's array is replaced by the new mask.
                DataMask = DataMaskFinal
            End If

            Return DataFinal
        End Using
    End Function

    ''' <summary>
    ''' Writes Data as an S-record file with 16 data bytes per record, using StartAddress as the
    ''' address of Data(0). A Length of 0 means all of Data. The file gets S2 records and an S8
    ''' terminator when StartAddress + Length is at most 0xFFFFFF, and S3 records with an S7
    ''' terminator otherwise. An existing file is replaced only when Overwrite is True. Returns
    ''' True; every failure throws.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Function DumpSxx(ByVal FileName As String, _
                            ByRef Data() As Byte, _
                            Optional ByVal StartAddress As Integer = 0, _
                            Optional ByVal Length As Integer = 0, _
                            Optional ByVal Overwrite As Boolean = False, _
                            Optional ByVal Comment As String = "") As Boolean
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            Dim AddressIndex As Integer
            Dim ByteIndex As Integer
            Dim FinalRecord As String
            Dim LineText As String
            Dim FormatSpecifier As String
            Dim MaxAddressIndex As Integer
            Dim AddressSize As Integer
            Dim theSum As Byte
            Dim SXX As System.IO.StreamWriter

            '---------------------------------------------------
            'error conditions section
            '---------------------------------------------------

            'ensure that the file can be replaced
            If System.IO.File.Exists(FileName) And Overwrite = False Then
                Throw New Exception("FileName already exists and Overwite has not been enabled, aborting")
            End If

            'ensure that the start address is greater than or equal to zero
            If StartAddress < 0 Then
                Throw New Exception("StartAddress must be >= 0")
            End If

            'ensure that the length parameter is greater than or equal to zero
            If Length < 0 Then
                Throw New Exception("Length must be >= 0")
            End If

            'ensure that the start address and length don't exceed the address space allotted
            If StartAddress + Length >= 1073741823 Then
                ' Checked before a Length of 0 is replaced by Data.Length, so with Length 0 this
                ' tests only StartAddress.
                Throw New Exception("StartAddress and Length exceed the maximum supported address space, 1GB")
            End If

            'ensure that the length doesn't exceed the size of the data array
            If Length > Data.Length Then
                Throw New Exception("Length cannot exceed the length of the Data array")
            End If

            'if the length is zero, it becomes the length of the data array
            If Length = 0 Then
                Length = Data.Length
            End If

            '---------------------------------------------------
            'prepare to write
            '---------------------------------------------------

            'open the file for writing or overwriting
            SXX = New System.IO.StreamWriter(FileName)

            '---------------------------------------------------
            'write header data
            '---------------------------------------------------

            'now write out the title
            If (Comment & "" <> "") Then
                ' The header is written as plain text lines with no count or checksum. LoadSxx in
                ' this class skips S0 lines without parsing them, so its own dumps read back. CR
                ' and LF are stripped from Comment so it stays on one line.
                SXX.WriteLine("S0  ----------------------------------------")
                SXX.WriteLine("S0  " & Replace(Replace(Comment, Chr(&HD), ""), Chr(&HA), ""))
                SXX.WriteLine("S0  ----------------------------------------")
            End If

            '---------------------------------------------------
            'determine the file address size
            '---------------------------------------------------

            'at over 1<<24, this switches to 32 bit addressing instead of 24 bit
            If StartAddress + Length <= &HFFFFFF Then
                FormatSpecifier = "S2"
                ' Both terminators carry address 0, and their checksums are 0xFF - count: 0xFF -
                ' 0x04 = 0xFB for S8 and 0xFF - 0x05 = 0xFA for S7.
                FinalRecord = "S804000000FB"
                AddressSize = 3
            Else
                FormatSpecifier = "S3"
                FinalRecord = "S70500000000FA"
                AddressSize = 4
            End If

            '---------------------------------------------------
            'reformat the data into S-records
            '---------------------------------------------------

            'initialize loop vars
            AddressIndex = StartAddress
            MaxAddressIndex = StartAddress + Length - 1

            'this will loop for every 16 bytes of data
            While AddressIndex <= MaxAddressIndex

                'initialization
                LineText = FormatSpecifier
                theSum = 0

                'does this reach the end of the block?
                If AddressIndex + 15 <= MaxAddressIndex Then
                    'this isn't the last block, add MSG count to checksum and LineText
                    LineText = LineText & (17 + AddressSize).ToString("X").PadLeft(2, "0"c)
                    ' A full record's count is 16 data bytes + address bytes + 1 checksum byte:
                    ' 0x14 for S2 and 0x15 for S3. The last, shorter record counts only the bytes
                    ' it actually carries.
                    theSum = System.Convert.ToByte(&HFF And (theSum + (17 + AddressSize)))
                Else
                    'this is the last block, add MSG count to checksum and LineText
                    LineText = LineText & (MaxAddressIndex + 1 - AddressIndex + AddressSize + 1).ToString("X").PadLeft(2, "0"c)
                    theSum = System.Convert.ToByte(&HFF And (theSum + (MaxAddressIndex + 1 - AddressIndex + AddressSize + 1)))
                End If

                'add address to checksum and lineText
                LineText = LineText & AddressIndex.ToString("X").PadLeft(AddressSize * 2, "0"c)

                'add the bytes of the address to the checksum
                ByteIndex = 0
                ' The address bytes are added by parsing them back out of LineText, starting at
                ' character 4 (after the type and the 2 count characters), 2 characters per byte.
                While ByteIndex < (AddressSize * 2)
                    theSum = System.Convert.ToByte(&HFF And (CInt(theSum) + Byte.Parse(LineText.Substring(ByteIndex + 4, 2), System.Globalization.NumberStyles.AllowHexSpecifier)))
                    ByteIndex = ByteIndex + 2
                End While

                'add in the data bytes to the line
                ByteIndex = 0
                ' When the loop ends, ByteIndex is the number of bytes placed on this line, and
                ' AddressIndex advances by that amount below.
                While ByteIndex <= 15 And AddressIndex + ByteIndex <= MaxAddressIndex
                    ' Data is indexed relative to StartAddress: record address AddressIndex maps
                    ' to Data(AddressIndex - StartAddress).
                    LineText = LineText & Data(AddressIndex - StartAddress + ByteIndex).ToString("X").PadLeft(2, "0"c)
                    theSum = System.Convert.ToByte(&HFF And (CInt(theSum) + Data(AddressIndex - StartAddress + ByteIndex)))
                    ByteIndex = ByteIndex + 1
                End While

                'compute checksum and write the line
                theSum = 255 Xor theSum
                ' Worked last record: 2 bytes {01, 02} at 0x000020 in S2 give count 2 + 3 + 1 =
                ' 06. The sum is 06 + 00 + 00 + 20 + 01 + 02 = 0x29, the checksum is 0xFF Xor 0x29
                ' = 0xD6, and the line is "S2060000200102D6".
                LineText = LineText & theSum.ToString("X").PadLeft(2, "0"c)
                SXX.WriteLine(LineText)

                'increment AddressIndex by the number of bytes that were added to the string
                AddressIndex = AddressIndex + ByteIndex

            End While

            'write out the termination record
            SXX.WriteLine(FinalRecord)

            'close the handle to the files
            SXX.Close()

            'return a successful result
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Writes an S-record file to device memory at the file's own addresses;
    ''' ldmMemoryLocationInteger stays 0 for this overload because ClearLdmVars resets it. When
    ''' PreEraseStart is given, the range PreEraseStart..PreEraseStart + PreEraseLength - 1 is also
    ''' written. Bytes in that range that the file covers keep the file's values, and the rest are
    ''' written as 0xFF. A pre-erase is allowed only for the EE memory types. Runs as a background
    ''' job under the same rules as FindDevices.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub LoadMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal LoadFrom As String, _
                          Optional ByVal PreEraseStart As Integer = -1, _
                          Optional ByVal PreEraseLength As Integer = -1)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                ' Runs before the new parameters are stored, so fields this overload doesn't set
                ' (location, length, mask) are reset to 0 or Nothing instead of carrying over from
                ' an earlier job.
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmDataString = LoadFrom
                ldmPreEraseStart = PreEraseStart
                ldmPreEraseLength = PreEraseLength

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf LoadMemoryThreadOverload1)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call LoadMemoryThreadOverload1()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub LoadMemoryThreadOverload1()
        Dim i As Integer
        Dim eraseEnd As Integer
        Dim newLength As Integer
        Dim oldLength As Integer

        'set the worker thread status
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Initializing"
        End Using

        'check the params
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            If ldmMemoryType = CModule.EMemoryType.SD Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "SD memory not supported by this overload"
                Exit Sub
            End If

            ' A PreEraseStart of -1, the default, means no erase range. Any value of 0 or more
            ' requires a PreEraseLength of at least 1.
            If ldmPreEraseStart > -1 Then
                If ldmPreEraseLength < 1 Then
                    _WorkerThreadAbortFlag = False
                    _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                    _WorkerThreadLastMessage = "Invalid PreEraseLength, must be present and >= 1"
                    Exit Sub
                End If
                If ldmMemoryType = CModule.EMemoryType.FLASH Or ldmMemoryType = CModule.EMemoryType.RAM Or ldmMemoryType = CModule.EMemoryType.SD Then
                    _WorkerThreadAbortFlag = False
                    _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                    _WorkerThreadLastMessage = "PreErase not supported by this memory type"
                    Exit Sub
                End If
            End If

            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Reading S-Record"
        End Using

        'exit if we're supposed to
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            If _WorkerThreadAbortFlag = True Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Aborted, no data written"
                Exit Sub
            End If
        End Using

        'read the file
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Try
                ' The one-element array is passed only to make LoadSxx build a mask, and LoadSxx
                ' replaces it. With the mask set, LoadMemoryCore writes only the bytes the file or
                ' the erase range covers.
                Me.ldmDataMask = New Boolean() {False}
                ldmDataBytes = LoadSxx(ldmDataString, ldmDataMask)
            Catch ex As Exception
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Unable to read file: " & ex.Message
                Exit Sub
            End Try

            'add the pre-erase range to the data
            If ldmPreEraseStart > -1 Then
                ' Worked growth: with a 1024-byte image, PreEraseStart 0x380 and PreEraseLength
                ' 0x100, eraseEnd is 0x47F (1151), which is above 1023. Both arrays grow to
                ' CalcMemSpace(1151) = 2048. Bytes 1024..2047 become 0xFF with their mask entries
                ' starting False, and then 0x380..0x47F are marked True.
                eraseEnd = ldmPreEraseStart + ldmPreEraseLength - 1

                'grow the arrays if the erase range goes past the data
                If eraseEnd > UBound(ldmDataMask) Then
                    oldLength = UBound(ldmDataMask) + 1
                    newLength = CalcMemSpace(eraseEnd)
                    ReDim Preserve ldmDataMask(newLength - 1)
                    ReDim Preserve ldmDataBytes(newLength - 1)
                    For i = oldLength To newLength - 1
                        ldmDataBytes(i) = &HFF
                    Next i
                End If

                'mark the erase range to be written
                For i = ldmPreEraseStart To ldmPreEraseStart + ldmPreEraseLength - 1
                    ldmDataMask(i) = True
                Next i
            End If

            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Writing data to memory"
        End Using

        'exit if we're supposed to
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            ' This is the last abort check. LoadMemoryCore itself never reads the flag, so once
            ' writing starts it runs to the end or to an error.
            If _WorkerThreadAbortFlag = True Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Aborted, no data written"
                Exit Sub
            End If
        End Using

        'write the data
        Try
            ' LoadMemoryCore throws on failure; its message becomes the job's last message and the
            ' exception itself is dropped.
            LoadMemoryCore()
        Catch ex As Exception
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = ex.Message
            End Using
            Exit Sub
        End Try

        'we're done!
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
            _WorkerThreadLastMessage = "Complete"
        End Using
    End Sub

    ''' <summary>
    ''' Writes the first MemoryLength bytes of LoadFrom from MemoryLocation onward, every byte, with
    ''' no mask. MemoryLength must be from 1 to LoadFrom.Length.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub LoadMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal MemoryLocation As Integer, _
                          ByVal MemoryLength As Integer, _
                          ByRef LoadFrom() As Byte)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmMemoryLocationInteger = MemoryLocation
                ldmMemoryLength = MemoryLength
                ' ldmDataBytes refers to the caller's array. When Overload2 trims it, ReDim
                ' Preserve allocates a new array, so LoadFrom itself is never shortened.
                ldmDataBytes = LoadFrom

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf LoadMemoryThreadOverload2)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call LoadMemoryThreadOverload2()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub LoadMemoryThreadOverload2()
        'set the worker thread status
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Initializing"
        End Using

        'check the params
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            If ldmMemoryType = CModule.EMemoryType.SD Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "SD memory not supported by this overload"
                Exit Sub
            End If

            If ldmMemoryLength > UBound(ldmDataBytes) + 1 Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Write length is greater than the length of the data array"
                Exit Sub
            End If

            If ldmMemoryLength < 1 Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Write length must be >= 1"
                Exit Sub
            End If

            'cut the data down to the write length
            If ldmMemoryLength < UBound(ldmDataBytes) + 1 Then
                ' After this, ldmDataBytes holds exactly MemoryLength bytes and LoadMemoryCore
                ' sends all of them.
                ReDim Preserve ldmDataBytes(ldmMemoryLength - 1)
            End If

            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Writing data to memory"
        End Using

        'exit if we're supposed to
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            If _WorkerThreadAbortFlag = True Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Aborted, no data written"
                Exit Sub
            End If
        End Using

        'write the data
        Try
            LoadMemoryCore()
        Catch ex As Exception
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = ex.Message
            End Using
            Exit Sub
        End Try

        'we're done!
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
            _WorkerThreadLastMessage = "Complete"
        End Using
    End Sub

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub LoadMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal MemoryLocation As String, _
                          ByVal LoadFrom As String)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmMemoryLocationString = MemoryLocation
                ldmDataString = LoadFrom

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf LoadMemoryThreadOverload3)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call LoadMemoryThreadOverload3()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub LoadMemoryThreadOverload3()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
            _WorkerThreadLastMessage = "This overload has not yet been implemented"
        End Using
    End Sub

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub LoadMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal MemoryLocation As Integer, _
                          ByVal LoadFrom As String)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmMemoryLocationInteger = MemoryLocation
                ldmDataString = LoadFrom

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf LoadMemoryThreadOverload4)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call LoadMemoryThreadOverload4()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub LoadMemoryThreadOverload4()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
            _WorkerThreadLastMessage = "This overload has not yet been implemented"
        End Using
    End Sub

    ''' <summary>
    ''' Sends ldmDataBytes to the device in blocks of up to 128 bytes, each at
    ''' ldmMemoryLocationInteger + array index. With ldmDataMask set, only marked runs are sent;
    ''' without it the whole array goes. FLASH is framed by UPDATE and an erase before the data and
    ''' RUN after it. Every command gets five attempts. A block write that comes back
    ''' MEM_DATA_LOC_INVLD still counts as done. commuLock is taken per byte, so other lock users
    ''' such as the abort-flag setter can get in between bytes. Throws on the first failure; blocks
    ''' already sent stay written.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Private Sub LoadMemoryCore()
        Dim blockLength As Integer
        Dim blockStart As Integer
        Dim eraseCmd As MSP.CMD_ERASE_FLASH
        Dim inBlock As Boolean
        Dim i As Integer
        Dim retries As Integer
        Dim cmd As MSP.CCMD
        Dim eeCmd As New MSP.CMD_GET_SET_EE
        Dim flashCmd As MSP.CMD_GET_SET_FLASH
        Dim ramCmd As New MSP.CMD_GET_SET_RAM
        Dim fileCmd As MSP.CMD_GET_SET_FILE
        Dim updateCmd As New MSP.CMD_UPDATE_FLASH
        eraseCmd = New MSP.CMD_ERASE_FLASH
        flashCmd = New MSP.CMD_GET_SET_FLASH
        fileCmd = New MSP.CMD_GET_SET_FILE
        blockStart = 0
        blockLength = 0
        inBlock = False
        Dim sendBlock As Boolean = False
        retries = 5

        'set up the write command for the memory type
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Select Case ldmMemoryType
                Case CModule.EMemoryType.EE00_MAIN, CModule.EMemoryType.EE01_SENSOR1, CModule.EMemoryType.EE02_SENSOR2, CModule.EMemoryType.EE03_ANALOG, _
                     CModule.EMemoryType.EE04, CModule.EMemoryType.EE05, CModule.EMemoryType.EE06, CModule.EMemoryType.EE07
                    eeCmd.Cmd_Operation = MSP.CMD_GET_SET_EE.EGetSetEEOperation.WRITE_EE
                    eeCmd.Cmd_DestAddress = ldmDestAddress
                    Select Case ldmMemoryType
                        Case CModule.EMemoryType.EE00_MAIN
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE00_MAIN
                        Case CModule.EMemoryType.EE01_SENSOR1
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE01_SENSOR1
                        Case CModule.EMemoryType.EE02_SENSOR2
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE02_SENSOR2
                        Case CModule.EMemoryType.EE03_ANALOG
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE03_ANALOG
                        Case CModule.EMemoryType.EE04
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE04_SPARE
                        Case CModule.EMemoryType.EE05
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE05_SPARE
                        Case CModule.EMemoryType.EE06
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE06_SPARE
                        Case CModule.EMemoryType.EE07
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE07_SPARE
                    End Select
                Case CModule.EMemoryType.FLASH
                    flashCmd.Cmd_Operation = MSP.CMD_GET_SET_FLASH.EGetSetFlashOperation.WRITE_FLASH
                    flashCmd.Cmd_DestAddress = ldmDestAddress
                Case CModule.EMemoryType.RAM
                    ramCmd.Cmd_Operation = MSP.CMD_GET_SET_RAM.EGetSetRamOperation.WRITE_SPECIFIED_ADDRESS
                    ramCmd.Cmd_DestAddress = ldmDestAddress
                Case Else
                    Throw New Exception("The Load Memory Core Routine has not yet implemented this memory type")
            End Select
        End Using

        'flash has to be prepared and erased first
        If ldmMemoryType = CModule.EMemoryType.FLASH Then
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                _WorkerThreadStatus = EWorkerThreadStatus.WORKING
                _WorkerThreadLastMessage = "Writing data to memory: Initializing Flash"
            End Using

            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                updateCmd.Cmd_DestAddress = ldmDestAddress
                ' The FLASH order is UPDATE, then erase, then the data blocks, then RUN.
                ' blockStart is still 0 during these setup steps, so their error messages report
                ' address 0.
                updateCmd.Cmd_Operation = MSP.CMD_UPDATE_FLASH.EFlashOperation.UPDATE
                Try
                    Transact(updateCmd, retries)
                Catch ex As Exception
                    Throw New Exception("Error writing to device at address " & blockStart & ", transaction failed", ex)
                End Try
                If updateCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                    Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusGeneral: " & updateCmd.Rsp_StatusGeneral.ToString)
                End If
                If updateCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                    Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusIndividual: " & updateCmd.Rsp_StatusIndividual.ToString)
                End If

                _WorkerThreadStatus = EWorkerThreadStatus.WORKING
                _WorkerThreadLastMessage = "Writing data to memory: Erasing Flash"
            End Using

            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                eraseCmd.Cmd_DestAddress = ldmDestAddress
                Try
                    Transact(eraseCmd, retries)
                Catch ex As Exception
                    Throw New Exception("Error writing to device at address " & blockStart & ", transaction failed", ex)
                End Try
                If eraseCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                    Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusGeneral: " & eraseCmd.Rsp_StatusGeneral.ToString)
                End If
                If eraseCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                    Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusIndividual: " & eraseCmd.Rsp_StatusIndividual.ToString)
                End If

                _WorkerThreadStatus = EWorkerThreadStatus.WORKING
                _WorkerThreadLastMessage = "Writing data to memory: Transferring Data"
            End Using
        End If

        'walk through the data, writing it in blocks of up to 128 bytes
        For i = 0 To UBound(ldmDataBytes)
            ' Taken once per array byte, not per block.
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                If ldmDataMask IsNot Nothing Then
                    'only write the bytes that the mask marks
                    inBlock = inBlock Or ldmDataMask(i)
                    If inBlock Then
                        blockLength = blockLength + 1
                        ' With a mask, a block opens at the first True byte. It closes at 128
                        ' bytes, at the end of the array, or at the first False byte, and that
                        ' closing False byte is not sent. Example: a run at 10..12
                        ' followed by False at 13 goes out as 3 bytes, from 10 to 12. A False byte
                        ' that doesn't follow a marked one never opens a block.
                        If blockLength = 128 Or i = UBound(ldmDataBytes) Or Not ldmDataMask(i) Then
                            sendBlock = True
                            blockStart = i + 1 - blockLength
                            If Not ldmDataMask(i) Then blockLength = blockLength - 1
                        End If
                    End If
                Else
                    blockLength = blockLength + 1
                    ' Without a mask the array is cut into consecutive blocks. Example: 300 bytes
                    ' go out as blocks at 0 (128 bytes), 128 (128) and 256 (44).
                    If blockLength = 128 Or i = UBound(ldmDataBytes) Then
                        sendBlock = True
                        blockStart = i + 1 - blockLength
                    End If
                End If

                If sendBlock Then
                    'fill the command with the block
                    Select Case ldmMemoryType
                        Case CModule.EMemoryType.EE00_MAIN, CModule.EMemoryType.EE01_SENSOR1, CModule.EMemoryType.EE02_SENSOR2, CModule.EMemoryType.EE03_ANALOG, _
                             CModule.EMemoryType.EE04, CModule.EMemoryType.EE05, CModule.EMemoryType.EE06, CModule.EMemoryType.EE07
                            ' The device address is the array index plus ldmMemoryLocationInteger.
                            ' For the S-record overload that offset is 0, so file addresses go
                            ' straight to the device.
                            eeCmd.Cmd_EEAddress = blockStart + ldmMemoryLocationInteger
                            eeCmd.Cmd_DataLength = blockLength
                            eeCmd.Cmd_EEData = New Byte(blockLength - 1) {}
                            System.Buffer.BlockCopy(ldmDataBytes, blockStart, eeCmd.Cmd_EEData, 0, blockLength)
                            cmd = eeCmd
                        Case CModule.EMemoryType.FLASH
                            flashCmd.Cmd_FlashAddress = blockStart + ldmMemoryLocationInteger
                            flashCmd.Cmd_DataLength = blockLength
                            flashCmd.Cmd_FlashData = New Byte(blockLength - 1) {}
                            System.Buffer.BlockCopy(ldmDataBytes, blockStart, flashCmd.Cmd_FlashData, 0, blockLength)
                            cmd = flashCmd
                        Case CModule.EMemoryType.RAM
                            ramCmd.Cmd_RAMAddress = blockStart + ldmMemoryLocationInteger
                            ramCmd.Cmd_DataLength = blockLength
                            ramCmd.Cmd_RAMData = New Byte(blockLength - 1) {}
                            System.Buffer.BlockCopy(ldmDataBytes, blockStart, ramCmd.Cmd_RAMData, 0, blockLength)
                            cmd = ramCmd
                        Case Else
                            Throw New Exception("The Load Memory Core Routine has not yet implemented this memory type")
                    End Select

                    'send the block
                    Try
                        Transact(cmd, retries)
                    Catch ex As Exception
                        Throw New Exception("Error writing to device at address " & blockStart & ", transaction failed", ex)
                    End Try

                    'check the response
                    Select Case ldmMemoryType
                        Case CModule.EMemoryType.EE00_MAIN, CModule.EMemoryType.EE01_SENSOR1, CModule.EMemoryType.EE02_SENSOR2, CModule.EMemoryType.EE03_ANALOG, _
                             CModule.EMemoryType.EE04, CModule.EMemoryType.EE05, CModule.EMemoryType.EE06, CModule.EMemoryType.EE07
                            eeCmd = CType(cmd, MSP.CMD_GET_SET_EE)
                            If eeCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                                Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusGeneral: " & eeCmd.Rsp_StatusGeneral.ToString)
                            End If
                            ' MEM_DATA_LOC_INVLD is accepted for writes here but not for reads in
                            ' DumpMemoryCore.
                            If eeCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD And eeCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.MEM_DATA_LOC_INVLD Then
                                Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusIndividual: " & eeCmd.Rsp_StatusIndividual.ToString)
                            End If
                        Case CModule.EMemoryType.FLASH
                            flashCmd = CType(cmd, MSP.CMD_GET_SET_FLASH)
                            If flashCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                                Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusGeneral: " & flashCmd.Rsp_StatusGeneral.ToString)
                            End If
                            If flashCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD And flashCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.MEM_DATA_LOC_INVLD Then
                                Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusIndividual: " & flashCmd.Rsp_StatusIndividual.ToString)
                            End If
                        Case CModule.EMemoryType.RAM
                            ramCmd = CType(cmd, MSP.CMD_GET_SET_RAM)
                            If ramCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                                Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusGeneral: " & ramCmd.Rsp_StatusGeneral.ToString)
                            End If
                            If ramCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD And ramCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.MEM_DATA_LOC_INVLD Then
                                Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusIndividual: " & ramCmd.Rsp_StatusIndividual.ToString)
                            End If
                        Case Else
                            Throw New Exception("The Load Memory Core Routine has not yet implemented this memory type")
                    End Select

                    'start the next block
                    blockLength = 0
                    inBlock = False
                    sendBlock = False

                    _WorkerThreadStatus = EWorkerThreadStatus.WORKING
                    _WorkerThreadLastMessage = "Writing data to memory: " & blockStart & "/" & (UBound(ldmDataBytes) + 1)
                End If
            End Using
        Next i

        'flash has to be told to run the new image
        If ldmMemoryType = CModule.EMemoryType.FLASH Then
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                _WorkerThreadStatus = EWorkerThreadStatus.WORKING
                _WorkerThreadLastMessage = "Writing data to memory: Finalizing Flash"
            End Using

            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                updateCmd.Cmd_DestAddress = ldmDestAddress
                updateCmd.Cmd_Operation = MSP.CMD_UPDATE_FLASH.EFlashOperation.RUN
                Try
                    Transact(updateCmd, retries)
                Catch ex As Exception
                    Throw New Exception("Error writing to device at address " & blockStart & ", transaction failed", ex)
                End Try
                If updateCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                    Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusGeneral: " & updateCmd.Rsp_StatusGeneral.ToString)
                End If
                If updateCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                    Throw New Exception("Error writing to device at address " & blockStart & ", bad StatusIndividual: " & updateCmd.Rsp_StatusIndividual.ToString)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Reads MemoryLength bytes from MemoryLocation and writes them to the file DumpTo as S-records
    ''' whose addresses start at MemoryLocation. A length of 0 produces a file holding only the
    ''' optional header and the terminator.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub DumpMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal MemoryLocation As Integer, _
                          ByVal MemoryLength As Integer, _
                          ByVal DumpTo As String, _
                          Optional ByVal Overwrite As Boolean = False, _
                          Optional ByVal Comment As String = "")
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmMemoryLocationInteger = MemoryLocation
                ldmMemoryLength = MemoryLength
                ldmDataString = DumpTo
                ldmOverwrite = Overwrite
                ldmComment = Comment
                ' Allocated here, under the lock, so the worker fills this same array in place.
                ReDim ldmDataBytes(ldmMemoryLength - 1)

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf DumpMemoryThreadOverload1)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call DumpMemoryThreadOverload1()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub DumpMemoryThreadOverload1()
        'set the worker thread status
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Initializing"
        End Using

        'check the params
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            If ldmMemoryType = CModule.EMemoryType.SD Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "SD memory not supported by this overload"
                Exit Sub
            End If

            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Reading data from memory"
        End Using

        'read the data
        Try
            DumpMemoryCore()
        Catch ex As Exception
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = ex.Message
            End Using
            Exit Sub
        End Try

        'exit if we're supposed to
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            ' Checked after the read. An abort that stopped DumpMemoryCore early lands here, so a
            ' partial read is reported as aborted and no file is written.
            If _WorkerThreadAbortFlag = True Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Thread aborted"
                Exit Sub
            End If
        End Using

        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Writing S-Record"
        End Using

        'write the file
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Try
                DumpSxx(ldmDataString, ldmDataBytes, ldmMemoryLocationInteger, 0, ldmOverwrite, ldmComment)
            Catch ex As Exception
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Error writing S-Record: " & ex.Message
                Exit Sub
            End Try

            'we're done!
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
            _WorkerThreadLastMessage = "Complete"
        End Using
    End Sub

    ''' <summary>
    ''' Reads into a new array of MemoryLength bytes and hands it back through DumpTo before the
    ''' read starts. With RunInSeparateThread the array fills in while the job runs, and its
    ''' contents are complete only once the status is COMPLETED_SUCCESSFULLY. After an abort or an
    ''' error the unread part stays 0.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub DumpMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal MemoryLocation As Integer, _
                          ByVal MemoryLength As Integer, _
                          ByRef DumpTo() As Byte)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmMemoryLocationInteger = MemoryLocation
                ldmMemoryLength = MemoryLength
                ReDim ldmDataBytes(ldmMemoryLength - 1)
                ' DumpTo and ldmDataBytes are the same array and DumpMemoryCore copies straight
                ' into it, so nothing has to be copied back.
                DumpTo = ldmDataBytes

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf DumpMemoryThreadOverload2)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call DumpMemoryThreadOverload2()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub DumpMemoryThreadOverload2()
        'set the worker thread status
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Initializing"
        End Using

        'check the params
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            If ldmMemoryType = CModule.EMemoryType.SD Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "SD memory not supported by this overload"
                Exit Sub
            End If

            _WorkerThreadStatus = EWorkerThreadStatus.WORKING
            _WorkerThreadLastMessage = "Reading data from memory"
        End Using

        'read the data
        Try
            DumpMemoryCore()
        Catch ex As Exception
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = ex.Message
            End Using
            Exit Sub
        End Try

        'exit if we're supposed to
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            ' An abort during the read leaves DumpTo partly filled and is reported as "Thread
            ' aborted".
            If _WorkerThreadAbortFlag = True Then
                _WorkerThreadAbortFlag = False
                _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                _WorkerThreadLastMessage = "Thread aborted"
                Exit Sub
            End If
        End Using

        'we're done!
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY
            _WorkerThreadLastMessage = "Complete"
        End Using
    End Sub

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub DumpMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal MemoryLocation As String, _
                          ByRef DumpTo As String, _
                          Optional ByVal Overwrite As Boolean = False)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmMemoryLocationString = MemoryLocation
                ldmDataString = DumpTo
                ldmOverwrite = Overwrite

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf DumpMemoryThreadOverload3)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call DumpMemoryThreadOverload3()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub DumpMemoryThreadOverload3()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
            _WorkerThreadLastMessage = "This overload has not yet been implemented"
        End Using
    End Sub

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Sub DumpMemory(ByVal RunInSeparateThread As Boolean, _
                          ByVal DestAddress As String, _
                          ByVal MemoryType As CModule.EMemoryType, _
                          ByVal MemoryLocation As Integer, _
                          ByRef DumpTo As String, _
                          Optional ByVal Overwrite As Boolean = False)
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock

            'make sure that no worker thread currently exists for this object
            If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Or _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS Then
                Call ClearLdmVars()
                _WorkerThreadStatus = EWorkerThreadStatus.WAITING_TO_ACQUIRE_LOCKED_RESOURCES
                _WorkerThreadLastMessage = "Launching worker thread"

                'save the paramaters
                ldmDestAddress = DestAddress
                ldmMemoryType = MemoryType
                ldmMemoryLocationInteger = MemoryLocation
                ldmDataString = DumpTo
                ldmOverwrite = Overwrite

                'either run in the current thread or in a separate one
                If RunInSeparateThread Then
                    'start a separate thread
                    Try
                        workerThreadTask = New System.Threading.ThreadStart(AddressOf DumpMemoryThreadOverload4)
                        workerThread = New System.Threading.Thread(workerThreadTask)
                        workerThread.Start()
                    Catch ex As Exception
                        _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
                        _WorkerThreadLastMessage = "Error launching worker thread: " & ex.Message
                        Throw New Exception("Error launching worker thread", ex)
                    End Try

                    'and we're outta here
                    Exit Sub

                Else
                    'run in this thread
                    Call DumpMemoryThreadOverload4()

                    'handle any errors in the thread
                    If _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR Then
                        'save the temp string
                        Dim tempErr As String
                        tempErr = _WorkerThreadLastMessage

                        'reset the thread status flag
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""

                        'throw the error
                        Throw New Exception(tempErr)
                    Else
                        'no errors occured, clear out the thread status
                        _WorkerThreadStatus = EWorkerThreadStatus.NO_WORKER_THREAD_EXISTS
                        _WorkerThreadLastMessage = ""
                    End If
                End If
            Else
                Throw New Exception("A worker thread is in progress.  Wait until that thread completes before launching a new procedure.")
            End If

        End Using
    End Sub

    Private Sub DumpMemoryThreadOverload4()
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            _WorkerThreadAbortFlag = False
            _WorkerThreadStatus = EWorkerThreadStatus.COMPLETED_WITH_ERROR
            _WorkerThreadLastMessage = "This overload has not yet been implemented"
        End Using
    End Sub

    ''' <summary>
    ''' Reads ldmMemoryLength bytes from device address ldmMemoryLocationInteger into ldmDataBytes
    ''' in blocks of up to 128 bytes, with five attempts per block. Example: location 0x100 with
    ''' length 300 reads at 0x100 (128), 0x180 (128) and 0x200 (44), stored at offsets 0, 128 and
    ''' 256. Any status other than GOOD throws.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Private Sub DumpMemoryCore()
        Dim endAddress As Integer
        Dim blockLength As Integer
        Dim address As Integer
        Dim dataOffset As Integer
        Dim cmd As MSP.CCMD
        Dim eeCmd As New MSP.CMD_GET_SET_EE
        Dim flashCmd As MSP.CMD_GET_SET_FLASH
        Dim ramCmd As New MSP.CMD_GET_SET_RAM
        flashCmd = New MSP.CMD_GET_SET_FLASH
        Dim fileCmd As New MSP.CMD_GET_SET_FILE
        dataOffset = 0
        address = 0
        blockLength = 0
        endAddress = 0
        Dim retries As Integer
        retries = 5

        'set up the read command for the memory type
        Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
            Select Case ldmMemoryType
                Case CModule.EMemoryType.EE00_MAIN, CModule.EMemoryType.EE01_SENSOR1, CModule.EMemoryType.EE02_SENSOR2, CModule.EMemoryType.EE03_ANALOG, _
                     CModule.EMemoryType.EE04, CModule.EMemoryType.EE05, CModule.EMemoryType.EE06, CModule.EMemoryType.EE07
                    eeCmd.Cmd_Operation = MSP.CMD_GET_SET_EE.EGetSetEEOperation.READ_EE
                    eeCmd.Cmd_DestAddress = ldmDestAddress
                    Select Case ldmMemoryType
                        Case CModule.EMemoryType.EE00_MAIN
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE00_MAIN
                        Case CModule.EMemoryType.EE01_SENSOR1
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE01_SENSOR1
                        Case CModule.EMemoryType.EE02_SENSOR2
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE02_SENSOR2
                        Case CModule.EMemoryType.EE03_ANALOG
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE03_ANALOG
                        Case CModule.EMemoryType.EE04
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE04_SPARE
                        Case CModule.EMemoryType.EE05
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE05_SPARE
                        Case CModule.EMemoryType.EE06
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE06_SPARE
                        Case CModule.EMemoryType.EE07
                            eeCmd.Cmd_EELoc = MSP.CMD_GET_SET_EE.ELocationEE.EE07_SPARE
                    End Select
                Case CModule.EMemoryType.FLASH
                    flashCmd.Cmd_Operation = MSP.CMD_GET_SET_FLASH.EGetSetFlashOperation.READ_FLASH
                    flashCmd.Cmd_DestAddress = ldmDestAddress
                Case CModule.EMemoryType.RAM
                    ramCmd.Cmd_Operation = MSP.CMD_GET_SET_RAM.EGetSetRamOperation.READ_SPECIFIED_ADDRESS
                    ramCmd.Cmd_DestAddress = ldmDestAddress
                Case Else
                    Throw New Exception("The Dump Memory Core Routine has not yet implemented this memory type")
            End Select
        End Using

        'read the memory in blocks of up to 128 bytes
        dataOffset = 0
        address = ldmMemoryLocationInteger
        endAddress = ldmMemoryLocationInteger + ldmMemoryLength - 1
        Do While address < endAddress + 1
            'stop if we're supposed to
            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                ' The abort flag is checked before every block. Aborting just leaves the loop and
                ' returns normally, with the rest of the array untouched; the caller checks the
                ' flag again to tell an aborted read from a complete one.
                If _WorkerThreadAbortFlag Then
                    Exit Do
                End If
            End Using

            Using tempLock As Ralrolor.Threading.LockToken = commuLock.Lock
                'size the block
                If endAddress + 1 - address > 128 Then
                    blockLength = 128
                Else
                    blockLength = endAddress + 1 - address
                End If

                'fill the command
                Select Case ldmMemoryType
                    Case CModule.EMemoryType.EE00_MAIN, CModule.EMemoryType.EE01_SENSOR1, CModule.EMemoryType.EE02_SENSOR2, CModule.EMemoryType.EE03_ANALOG, _
                         CModule.EMemoryType.EE04, CModule.EMemoryType.EE05, CModule.EMemoryType.EE06, CModule.EMemoryType.EE07
                        eeCmd.Cmd_EEAddress = address
                        eeCmd.Cmd_DataLength = blockLength
                        cmd = eeCmd
                    Case CModule.EMemoryType.FLASH
                        flashCmd.Cmd_FlashAddress = address
                        flashCmd.Cmd_DataLength = blockLength
                        cmd = flashCmd
                    Case CModule.EMemoryType.RAM
                        ramCmd.Cmd_RAMAddress = address
                        ramCmd.Cmd_DataLength = blockLength
                        cmd = ramCmd
                    Case Else
                        Throw New Exception("The Dump Memory Core Routine has not yet implemented this memory type")
                End Select

                'read the block
                Try
                    Transact(cmd, retries)
                Catch ex As Exception
                    Throw New Exception("Error reading from device at address " & address & ", transaction failed", ex)
                End Try

                'check the response and save the data
                Select Case ldmMemoryType
                    Case CModule.EMemoryType.EE00_MAIN, CModule.EMemoryType.EE01_SENSOR1, CModule.EMemoryType.EE02_SENSOR2, CModule.EMemoryType.EE03_ANALOG, _
                         CModule.EMemoryType.EE04, CModule.EMemoryType.EE05, CModule.EMemoryType.EE06, CModule.EMemoryType.EE07
                        eeCmd = CType(cmd, MSP.CMD_GET_SET_EE)
                        If eeCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                            Throw New Exception("Error reading from device at address " & address & ", bad StatusGeneral: " & eeCmd.Rsp_StatusGeneral.ToString)
                        End If
                        If eeCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                            Throw New Exception("Error reading from device at address " & address & ", bad StatusIndividual: " & eeCmd.Rsp_StatusIndividual.ToString)
                        End If
                        System.Buffer.BlockCopy(eeCmd.Rsp_EEData, 0, ldmDataBytes, dataOffset, blockLength)
                    Case CModule.EMemoryType.FLASH
                        flashCmd = CType(cmd, MSP.CMD_GET_SET_FLASH)
                        If flashCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                            Throw New Exception("Error reading from device at address " & address & ", bad StatusGeneral: " & flashCmd.Rsp_StatusGeneral.ToString)
                        End If
                        If flashCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                            Throw New Exception("Error reading from device at address " & address & ", bad StatusIndividual: " & flashCmd.Rsp_StatusIndividual.ToString)
                        End If
                        System.Buffer.BlockCopy(flashCmd.Rsp_FlashData, 0, ldmDataBytes, dataOffset, blockLength)
                    Case CModule.EMemoryType.RAM
                        ramCmd = CType(cmd, MSP.CMD_GET_SET_RAM)
                        If ramCmd.Rsp_StatusGeneral <> MSP.CMessage.EStatusGeneral.GOOD Then
                            Throw New Exception("Error reading from device at address " & address & ", bad StatusGeneral: " & ramCmd.Rsp_StatusGeneral.ToString)
                        End If
                        If ramCmd.Rsp_StatusIndividual <> MSP.CMessage.EStatusIndividual.GOOD Then
                            Throw New Exception("Error reading from device at address " & address & ", bad StatusIndividual: " & ramCmd.Rsp_StatusIndividual.ToString)
                        End If
                        System.Buffer.BlockCopy(ramCmd.Rsp_RAMData, 0, ldmDataBytes, dataOffset, blockLength)
                    Case Else
                        Throw New Exception("The Dump Memory Core Routine has not yet implemented this memory type")
                End Select

                'move on to the next block
                address = address + blockLength
                dataOffset = dataOffset + blockLength
                blockLength = 0

                _WorkerThreadStatus = EWorkerThreadStatus.WORKING
                ' Reports the next address to read against one past the last address.
                _WorkerThreadLastMessage = "Reading data from memory: " & address & "/" & (endAddress + 1)
            End Using
        Loop
    End Sub

#End Region

End Class
