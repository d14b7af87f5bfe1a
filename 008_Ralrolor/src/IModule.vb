''' <summary>
''' Dual COM interface; keep the member order stable for early-bound clients.
''' </summary>
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface IModule

  ''' <summary>
  ''' The address of the module. Used to distinguish it from its neighbors in 
  ''' the system.
  ''' </summary>
  ReadOnly Property Address() As String

  ''' <summary>
  ''' The name assigned to the module. If not previously assigned, then the 
  ''' calling application should assign it upon instantitation. How the naming 
  ''' convention is assigned is up to the originating client.
  ''' </summary>
  Property Name() As String

  ReadOnly Property RunningCode() As CModule.ERunningCode

  ''' <summary>
  ''' The factory-set serial number of the module.
  ''' </summary>
  ReadOnly Property ModuleSN() As String

  ReadOnly Property ModuleClass() As CModule.EModuleClass

  ReadOnly Property ModuleType() As CModule.EModuleType

  ReadOnly Property HardwareRev() As Byte

  ReadOnly Property MemMapRev() As Byte

  ReadOnly Property FirmwareRev() As String

  ReadOnly Property AuthorizedMode() As Byte

  ReadOnly Property BSLRevision() As Integer

  Property Description() As String

  Property TagName() As String

  Property AssetNumber() As String

  ReadOnly Property Mode() As CModule.EMeasSimMode

  ''' <summary>
  ''' The SimValue Property is only valid for the Sim Modes. 
  ''' </summary>
  ReadOnly Property SimValue() As Single

  ''' <summary>
  ''' Full form of SetMode. According to the SimValue summary, SimValue only means something in the
  ''' Sim modes.
  ''' </summary>
  Sub SetMode(ByVal Mode As CModule.EMeasSimMode, ByVal Units As CSensor.EUnits, _
  ByVal SimValue As Single)

  ''' <summary>
  ''' Mode-only form, used when no units or simulation value are supplied.
  ''' </summary>
  Sub SetMode(ByVal Mode As CModule.EMeasSimMode)

  'Clock
  ''' <summary>
  ''' Name of the month stored on the Clock
  ''' </summary>
  ''' <value>
  ''' Any value from among the enumerated list EClockMonth
  ''' </value>
  Property ClockMonth() As CModule.EClockMonth

  ''' <summary>
  ''' Numeric day of the month stored on the Clock
  ''' </summary>
  Property ClockDay() As System.Byte

  ''' <summary>
  ''' Numerical year stored on the Clock
  ''' </summary>
  Property ClockYear() As Integer


  ''' <summary>
  ''' Hour property stored on the Clock
  ''' </summary>
  ''' <value>
  ''' 0 to 23 as per a 24 hour clock
  ''' </value>
  Property ClockHour() As System.Byte


  ''' <summary>
  ''' ClockMinute and ClockSecond are Bytes, like ClockHour (0 to 23). Only ClockYear is an Integer,
  ''' because a year does not fit in a Byte.
  ''' </summary>
  Property ClockMinute() As System.Byte


  Property ClockSecond() As System.Byte

  ''' <summary>
  ''' Read-only; the clock can only be set through the separate Clock properties.
  ''' </summary>
  ReadOnly Property ClockDateTime() As Date

  ''' <summary>
  ''' Baudrate for this module.
  ''' </summary>
  ''' <value>
  ''' Holds the baudrate value that the module is set to so it can 
  ''' communicate in the network.
  ''' </value>
  Property Baudrate() As CModule.EBaudrate

  ''' <summary>
  ''' Network address for this module.
  ''' </summary>
  ''' <value>
  ''' Network address is used to find the modules on the network.
  ''' </value>
  Property NetworkAddr() As Byte

  ''' <summary>
  ''' Module address for this module.
  ''' </summary>
  ''' <value>
  ''' Module address aids in finding module specific information after 
  ''' the network address has been found.
  ''' </value>
  Property ModuleAddr() As Byte

  'Offline
  ''' <summary>
  ''' If the module is currently in offline mode or not
  ''' </summary>
  ReadOnly Property IsOffline() As Boolean

  ''' <summary>
  ''' Time is a Byte, so this method can request at most 255, even though Cmd_OfflineTime on the
  ''' comm command is an Integer. Time is 0 when omitted.
  ''' </summary>
  Sub GoOffline(Optional ByVal Time As Byte = 0)

  Sub GoOnline()

  Sub USBIsolation(ByVal Enable As Boolean)

  ' Sensor List: from 0 to X
  ReadOnly Property Sensors() As CSensor()
  Function iopGetSensors() As CSensor()

  ''' <summary>
  ''' Performs a fast software reset.
  ''' </summary>
  Sub Reset()

  ''' <summary>
  ''' Returns every match, whereas SSensor returns a single sensor.
  ''' </summary>
  Function SelectSensors(ByVal SearchString As String) As CSensor()

  ''' <summary>
  ''' Selects a specific sensor by its name from the Collection of Sensors.
  ''' </summary>
  Function SSensor(ByVal Name As String) As CSensor

  ''' <summary>
  ''' Selects by channel; the string overload selects by name.
  ''' </summary>
  Function SSensor(ByVal Channel As CSensor.ECMSChannel) As CSensor

  Sub FindSensors()

End Interface
