''' <summary>
''' Dual interface, so COM clients can bind late through IDispatch or early through the vtable.
''' Early-bound clients depend on member order, so add new members at the end rather than inserting
''' or reordering them.
''' </summary>
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ICommunicator

  ''' <summary>
  ''' Defines the communication media (telephone number, IP address, USB serial
  ''' number, etc.) through which the module can be reached.
  ''' </summary>
  Property Address() As String

  ''' <summary>
  ''' Used to retrieve a list of physical devices to which the host operating 
  ''' system can communicate with.
  ''' </summary>
  ''' <returns>
  ''' Returns a string array containing physical addresses available to 
  ''' establish communication to the MSP module on.
  ''' </returns>
  Function GetPorts() As String()

  ''' <overloads>
  ''' Initializes a new communicator object and opens the selected port.
  ''' </overloads>
  ''' <summary>
  ''' Initializes a new communicator object and opens the selected port.
  ''' </summary>
  ''' <param name="nComPort">
  ''' Corresponds to the number of serial port with which to attempt
  ''' communication.
  ''' </param>
  ''' <param name="dwBaudRate">
  ''' Represents the baudrate used to communicate. Supply this parameter to 
  ''' match the baudrate passed to: 
  ''' <see cref="MSP.ICMD_GET_SET_COMM.Cmd_Baudrate">Cmd_Baudrate</see>.
  ''' </param>
  ''' <seealso cref="FindDevices">FindDevices Method</seealso>
  Sub PortOpen(ByVal nComPort As Short, ByVal dwBaudRate As Integer)

  ''' <summary>
  ''' Initializes a new communicator object and opens the selected port.
  ''' </summary>
  ''' <param name="sComPort">
  ''' Corresponds to the name of serial port with which to attempt
  ''' communication.
  ''' </param>
  ''' <param name="dwBaudRate">
  ''' Represents the baudrate used to communicate. Supply this parameter to 
  ''' match the baudrate passed to: 
  ''' <see cref="MSP.ICMD_GET_SET_COMM.Cmd_Baudrate">Cmd_Baudrate</see>.
  ''' </param>
  ''' <seealso cref="FindDevices">FindDevices Method</seealso>
  Sub PortOpen(ByVal sComPort As String, ByVal dwBaudRate As Integer)

  ''' <overloads>
  ''' Closes any open serial connections.
  ''' </overloads>
  ''' <summary>
  ''' Closes any open serial connections.
  ''' </summary>
  Sub PortClose()

  ''' <summary>
  ''' oCMD is ByRef, so the implementation may hand back a different command object. Read results
  ''' from the caller's variable after the call. NumRetries is 1 when omitted.
  ''' </summary>
  Sub Transact(ByRef oCMD As MSP.CCMD, Optional ByVal NumRetries As Integer = 1)

  ''' <summary>
  ''' Each decoder takes one status enumeration and returns text. The general and individual codes
  ''' use separate enumerations, so pass each value to its matching decoder.
  ''' </summary>
  Function iopDecodeStatusGeneral(ByVal stat As MSP.CMessage.EStatusGeneral) As String

  Function iopDecodeStatusIndividual(ByVal stat As MSP.CMessage.EStatusIndividual) As String

  ''' <summary>
  ''' Takes the worker-thread enumeration, the same type that WorkerThreadStatus reports.
  ''' </summary>
  Function iopDecodeWorkerThreadStatus(ByVal stat As Communicator.EWorkerThreadStatus) As String

  ReadOnly Property WorkerThreadLastMessage() As String

  ReadOnly Property WorkerThreadStatus() As Communicator.EWorkerThreadStatus

  ''' <summary>
  ''' The only writable worker-thread member; WorkerThreadStatus and WorkerThreadLastMessage are
  ''' read-only.
  ''' </summary>
  Property WorkerThreadAbortFlag() As Boolean

  ''' <summary>
  ''' Read-only; according to its summary, FindDevices fills it. FindDevices searches addresses 1 to
  ''' 239 by default, and its minimum address must be 1 or greater.
  ''' </summary>
  ReadOnly Property Devices() As CDevice()

  ''' <summary>
  ''' Method form that returns the same CDevice() type as Devices.
  ''' </summary>
  Function iopGetDevices() As CDevice()

  ''' <summary>
  ''' Populates the <c>Devices</c> array with the device found. A device is a 
  ''' collection of modules.
  ''' </summary>
  ''' <param name="RunInSeparateThread">
  ''' If True, then the method will run in the context of another thread. 
  ''' If False, then the method will run in the context of the calling thread.
  ''' </param>
  ''' <param name="FindAllModules">
  ''' If True, then upon discovering a device, 
  ''' the method scans the device further to locate its modules.
  ''' </param>
  ''' <param name="QuickScan">
  ''' If True, then the method will issue a minimal number of 
  ''' requests to speed the search.
  ''' </param>
  ''' <param name="StopAtFirstDevice">
  ''' If True, then the method will return as soon as possible after 
  ''' finding the device. If False, then the method will find as many devices
  ''' as possible.
  ''' </param>
  ''' <param name="MinNetworkAddress">
  ''' Sets the minimum network address that the method
  ''' will hunt over. Must be <b>1</b> or greater.
  ''' </param>
  ''' <param name="MaxNetworkAddress">
  ''' Sets the maximum network address that the method
  ''' will hunt over.
  ''' </param>
  Sub FindDevices(Optional ByVal RunInSeparateThread As Boolean = False, _
                  Optional ByVal FindAllModules As Boolean = True, _
                  Optional ByVal QuickScan As Boolean = False, _
                  Optional ByVal StopAtFirstDevice As Boolean = False, _
                  Optional ByVal MinNetworkAddress As Integer = 1, _
                  Optional ByVal MaxNetworkAddress As Integer = 239)

  ''' <summary>
  ''' Finds all Devices of the passed name.
  ''' </summary>
  Function SelectDevices(ByVal SearchString As String) As CDevice()

  ''' <summary>
  ''' Selects a specific Device by its Name from the Collection of Devices.
  ''' </summary>
  Function SDevice(ByVal Name As String) As CDevice

End Interface
