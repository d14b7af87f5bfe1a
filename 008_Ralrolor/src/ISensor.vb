''' <summary>
''' Dual COM interface; keep the member order stable for early-bound clients.
''' </summary>
<Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ISensor

  ''' <summary>
  ''' The name assigned to the sensor. If not previously assigned, then the 
  ''' calling application should assign it upon instantitation. How the naming 
  ''' convention is assigned is up to the orginal creator.
  ''' </summary>
  Property Name() As String

  ReadOnly Property SensorSN() As String

  ReadOnly Property CMSChannel() As CSensor.ECMSChannel

  ReadOnly Property NativeUnits() As CSensor.EUnits

  ReadOnly Property SplashUnits() As CSensor.EUnits

  ReadOnly Property LowerLimit() As Single

  ReadOnly Property UpperLimit() As Single

  ReadOnly Property SplashMaxLOD() As Short

  ReadOnly Property SplashMaxAROD() As Short

  ReadOnly Property SplashMaxRROD() As Short

  Property Units() As CSensor.EUnits

  ReadOnly Property MaxLOD() As Short

  ReadOnly Property MaxAROD() As Short

  ReadOnly Property MaxRROD() As Short

  ReadOnly Property UnitText() As String

  ReadOnly Property ConversionCoefficient() As Single

  'Measurement
  Function Measure() As Single

  ''' <summary>
  ''' Also fills AROD, RROD, SessionMaximum and SessionMinimum through its ByRef arguments. AROD and
  ''' RROD are Short.
  ''' </summary>
  Function Measure(ByRef AROD As Short, ByRef RROD As Short, _
                   ByRef SessionMaximum As Single, ByRef SessionMinimum As Single) _
                   As Single

  Function MeasurePercent() As Single

  ''' <summary>
  ''' Also fills PercentOfRange through its ByRef argument.
  ''' </summary>
  Function MeasurePercent(ByRef PercentOfRange As Single) As Single

  ReadOnly Property SessionMinimum() As Single

  ReadOnly Property SessionMaximum() As Single

  Sub ResetSessionMaxMin()

  ' Filtering
  Property FilterState() As CSensor.EFilterState

  Property FilterType() As CSensor.EFilterType

  ''' <summary>
  ''' A Single, whereas FilterState and FilterType are enumerations.
  ''' </summary>
  Property FilterTimeLength() As Single

  ' OffsetTare
  Sub Zero()

  Sub OffsetTo(ByVal Value As Single)

  Sub OffsetBy(ByVal Value As Single)

  Sub TareTo(ByVal Value As Single)

  Sub TareBy(ByVal Value As Single)

End Interface
