''' <summary>
''' Dual COM interface; keep the member order stable for early-bound clients.
''' </summary>
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface IDevice

  ''' <summary>
  ''' The name assigned to the device. If not previously assigned, then the 
  ''' calling application should assign it upon instantitation.
  ''' </summary>
  Property Name() As String

  ''' <summary>
  ''' Serial number of the Device
  ''' </summary>
  ReadOnly Property StackSN() As String

  ReadOnly Property FirmwareSuiteRev() As String

  ReadOnly Property ProductName() As String

  ' Module List: from 0 to X
  ReadOnly Property ComBridgeModule() As CModule

  ''' <summary>
  ''' Contained modules that are part of this device.
  ''' </summary>
  ReadOnly Property Modules() As CModule()
  ''' <summary>
  ''' Method counterpart to Modules, returning the same CModule() type.
  ''' </summary>
  Function iopGetModules() As CModule()

  ''' <summary>
  ''' Performs a fast software reset.
  ''' </summary>
  Sub Reset()

  ''' <summary>
  ''' Finds all Modules of the passed base type. See also 
  ''' <see cref="CModule.EModuleType">Module Type</see>
  ''' </summary>
  Function SelectModules(ByVal ModuleClass As CModule.EModuleClass, _
                         Optional ByVal ModuleType As CModule.EModuleType = CModule.EModuleType.UNKNOWN) _
                         As CModule()

  ''' <summary>
  ''' Finds all Modules of the passed name.
  ''' </summary>
  Function SelectModules(ByVal SearchString As String) As CModule()

  ''' <summary>
  ''' Selects a specific Module by its Name from the Collection of Modules.
  ''' </summary>
  Function SModule(ByVal Name As String) As CModule

  ''' <summary>
  ''' Takes no arguments and returns nothing, so any modules it finds can only be read back through
  ''' the other members.
  ''' </summary>
  Sub FindModules()

  ''' <summary>
  ''' DumpLFEString returns text, while DumpLFEFile takes a file name and returns nothing.
  ''' </summary>
  Function DumpLFEString() As String

  Sub DumpLFEFile(ByVal Filename As String)

End Interface
