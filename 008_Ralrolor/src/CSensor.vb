Imports Ralrolor.MSP
''' <summary>Represents an individual channel within a Ralrolor Class CMS instrument, such as a pressure sensor or thermometer.  Instances of this class cannot be directly created because they must be attached to an existing CModule instance.</summary>
'''<param name="Owner" type="Ralrolor.CModule">The Ralrolor.CModule instance that owns this instance. It must already exist before being passed in.</param>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class CSensor
    Implements ISensor
    Implements IComparable

    'Public pseudo-constants 
    ''' <summary>GUID for this class</summary>
    Public Const ClassId As String = "B7C0AC20-0471-435c-ADE2-A2DAB08C20E3"
    ''' <summary>GUID for this class's interface</summary>
    Public Const InterfaceId As String = "DB1DB681-FED3-4f7c-907F-09186FE1F8BD"
    ''' <summary>GUID for this class's events</summary>
    Public Const EventsId As String = "3D903951-F4B9-4d49-8EE1-5A8DBBEE5355"
    ''' <summary>CMS Channel of a sensor</summary>
    Public Enum ECMSChannel
        ''' <summary>
        ''' Channels are numbered from 1, so the enum's default value 0 names no channel.
        ''' CompareTo sorts sensors by these numbers.
        ''' </summary>
        CHANNEL_1 = 1
        CHANNEL_2 = 2
        CHANNEL_3 = 3
        CHANNEL_4 = 4
    End Enum
    ''' <summary>Unit Types of a sensory reading.</summary>
    Public Enum EUnits
        PRESSURE_PSI = 0
        PRESSURE_inW20C = 1
        PRESSURE_inW4C = 2
        PRESSURE_inW60F = 3
        PRESSURE_ftW20C = 4
        PRESSURE_ftW4C = 5
        PRESSURE_ftW60F = 6
        PRESSURE_mmW20C = 7
        PRESSURE_mmW4C = 8
        PRESSURE_mmW60F = 9
        PRESSURE_cmW20C = 10
        PRESSURE_cmW4C = 11
        PRESSURE_cmW60F = 12
        PRESSURE_mW20C = 13
        PRESSURE_mW4C = 14
        PRESSURE_mW60F = 15
        PRESSURE_inHg0C = 16
        PRESSURE_mHg0C = 17
        PRESSURE_cmHg0C = 18
        PRESSURE_mmHg0C = 19
        PRESSURE_torr = 20
        PRESSURE_kg_per_cm2 = 21
        PRESSURE_kg_per_m2 = 22
        PRESSURE_Pa = 23
        PRESSURE_hPa = 24
        PRESSURE_kPa = 25
        PRESSURE_MPa = 26
        PRESSURE_Bar = 27
        PRESSURE_mBar = 28
        PRESSURE_ATM = 29
        PRESSURE_oz_per_in2 = 30
        PRESSURE_lb_per_ft2 = 31
        PRESSURE_User1 = 32
        PRESSURE_User2 = 33
        ''' <summary>
        ''' Codes restart at 0 for each unit family. PRESSURE_PSI, ELECTRIC_mA_DC,
        ''' TEMPERATURE_Farenheit and MISC_Percent are therefore all 0. A number read back from
        ''' the instrument does not tell the family by itself. ToString on such a value may
        ''' print any of the names that share it.
        ''' </summary>
        ELECTRIC_mA_DC = 0
        ELECTRIC_V_DC = 1
        TEMPERATURE_Farenheit = 0
        TEMPERATURE_Celsius = 1
        TEMPERATURE_Kelvin = 2
        TEMPERATURE_Rankine = 3
        TEMPERATURE_RTD_Ohms = 4
        MISC_Percent = 0
    End Enum
    ''' <summary>The type of filter applied in measurements.</summary>
    Public Enum EFilterState
        FILTER_OFF = 0
        FILTER_ON = 1
    End Enum
    ''' <summary>The filter type applied to the final measurement.</summary>
    Public Enum EFilterType
        EXPONENTIAL_DAMPENING = 0
        SMART_DAMPENING = 1
    End Enum
    'member variables, readonly
    Friend _ParentModule As CModule
    ''' <summary>
    ''' These references are taken from Owner in the constructor, and every instrument call goes
    ''' through them. All locking in this class uses the communicator's commuLock.
    ''' </summary>
    Friend _ParentDevice As CDevice
    Friend _ParentCommunicator As Communicator

    'Member variables, readwrite
    Friend _Name As String
    ''' <summary>
    ''' Written by Init and RefreshCachedData. The SensorSN property asks the instrument on each
    ''' read and does not return this field.
    ''' </summary>
    Friend _SensorSN As String
    ''' <summary>
    ''' Set in the constructor. It selects the instrument channel for every request and is the
    ''' only key CompareTo uses.
    ''' </summary>
    Friend _CMSChannel As ECMSChannel


    ''' <summary> A constructor not to be used. Use Sensors.New(Owner) instead, if you want to create a new CSensor for yourself</summary>
    '''<remarks>An exception is thrown if this is ever called in your code.</remarks>
    '''
    Public Sub New()
        ' COM activation goes through the public parameterless constructor. A COM client that
        ' creates this class directly gets this exception, so instances have to come from the
        ' owning module.
        Throw New System.Exception("Parameterless construction not allowed.  An Owner must be defined.  Use CSensor.New(Owner) instead.")
    End Sub

    ''' <summary> A copy constructor not to be used.  </summary>
    '''<param name="CopyFrom" type="String">The original CSensor instace. If you are copying a reference to this object over to a variable, then just pass the original reference instead.</param>
    '''<remarks>An exception is thrown if this is ever called in your code.</remarks>
    ''' 
    Public Sub New(ByVal CopyFrom As CSensor)
        ' Always throws, whatever CopyFrom holds, including Nothing.
        Throw New System.Exception("Copy construction not allowed.  Use a reference to the original CSensor instance instead.")
    End Sub

    ''' <summary>A constructor used internally to create a new instance of a CSensor.</summary>
    ''' <param name="Owner" type="Ralrolor.CModule">The direct parent Ralrolor.CModule of the new instance.</param>
    ''' <param name="Channel" type="Ralrolor.CSensor.ECMSChannel">The CMS channel number of the new instance.</param>
    ''' <remarks>Not to be called by client code; use CModule.Sensors.New() instead.</remarks>
    Public Sub New(ByVal Owner As CModule, ByVal Channel As ECMSChannel)
        ' Only Owner is checked. Owner._ParentDevice and that device's _ParentCommunicator
        ' must already be set, or the next two lines fail with a NullReferenceException.
        If Owner Is Nothing Then Throw New System.Exception("An existing, non-null Owner must be provided")
        _ParentModule = Owner
        _ParentDevice = _ParentModule._ParentDevice
        _ParentCommunicator = _ParentDevice._ParentCommunicator
        ' Stored as given. The enum type does not stop a number outside 1-4 from being passed
        ' in.
        _CMSChannel = Channel
        ' Runs last and only empties the cached strings. The real name and serial number are
        ' fetched later by the properties or RefreshCachedData.
        Me.Init()
    End Sub

    'Initialize values
    Private Sub Init()
        _Name = ""
        _SensorSN = ""
    End Sub

    ''' <summary>Overridden so that sensor objects never compare as equal through Equals.</summary>
    ''' <param name="obj">A reference to the object to compare</param>
    ''' <returns>Always false.</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        'Defeat the normal comparison methods
        Return False
    End Function

    ''' <summary>Compares two sensor objects for relative sorting purposes.</summary>
    ''' <param name="obj">An object reference of the same type for relative comparison.</param>
    ''' <returns>1 if Me is greater than obj, 0 if they are equal, -1 if Me is less than obj.</returns>
    ''' <remarks>Normal sort order is by CMS Channel number. Used mostly by the collection class to provide a sorted collection of sensors. Should not be used to deduce equality.</remarks>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        'Compare the two sensors for relative sorting purposes, when required by a collection class
        Dim ThatSensor As CSensor = CType(obj, CSensor)
        ' The CType above throws InvalidCastException for anything but a CSensor. A Nothing
        ' argument gets past it and fails on the next comparison with a
        ' NullReferenceException.
        Dim Result As Integer = 0  'Default result is that they are equal
        'Compare Channels
        If Result = 0 Then
            ' Enum CompareTo orders by the underlying number, so CHANNEL_1 sorts before
            ' CHANNEL_4. Two sensors on the same channel give 0 here, even though Equals
            ' returns False for them.
            Result = _CMSChannel.CompareTo(ThatSensor._CMSChannel)
        End If
        Return Result
    End Function
    ''' <summary>Overrides the default ToString function to display the channel in a CMS for identification purposes.</summary>
    ''' <returns>String - The CMS channel the sensor occupies as an Enumerated type</returns>
    Public Overrides Function ToString() As String 'This should really never get exposed to VB6, so we don't decorate with ComVisible stuff
        ' Goes through the CMSChannel property, so ToString waits on the communicator lock.
        ' The result is the enum name, for example "CHANNEL_2".
        Return CMSChannel.ToString
    End Function

    ''' <summary>The sensor's local alias.</summary>
    ''' <value>String - The new name of the sensor.</value>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.ArgumentException">Thrown by underlying modules if the new name violates the Modbus/TCP specification.</exception>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public Property Name() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements ISensor.Name
        Get
            ' The lock spans the operation-code lookup and the instrument round trip, so no
            ' other exchange guarded by commuLock can run in between.
            Using _ParentCommunicator.commuLock.Lock()
                Dim OperationCode As CModule.EXGetSetNameOp
                ' The four channels map one-to-one onto Sensor1 to Sensor4. There is no Case
                ' Else, so a channel outside 1-4 leaves OperationCode at its default value 0.
                Select Case _CMSChannel
                    Case ECMSChannel.CHANNEL_1
                        OperationCode = CModule.EXGetSetNameOp.Sensor1
                    Case ECMSChannel.CHANNEL_2
                        OperationCode = CModule.EXGetSetNameOp.Sensor2
                    Case ECMSChannel.CHANNEL_3
                        OperationCode = CModule.EXGetSetNameOp.Sensor3
                    Case ECMSChannel.CHANNEL_4
                        OperationCode = CModule.EXGetSetNameOp.Sensor4
                End Select
                ' Every read queries the instrument and overwrites _Name. The cache holds
                ' whatever was last read or written.
                _Name = _ParentModule.EXGetName(OperationCode)
                Return _Name
            End Using
        End Get
        Set(ByVal Value As String)
            Using _ParentCommunicator.commuLock.Lock()
                Dim OperationCode As CModule.EXGetSetNameOp
                ' Same channel-to-operation mapping as the getter. Keep both in step if
                ' channels are added.
                Select Case _CMSChannel
                    Case ECMSChannel.CHANNEL_1
                        OperationCode = CModule.EXGetSetNameOp.Sensor1
                    Case ECMSChannel.CHANNEL_2
                        OperationCode = CModule.EXGetSetNameOp.Sensor2
                    Case ECMSChannel.CHANNEL_3
                        OperationCode = CModule.EXGetSetNameOp.Sensor3
                    Case ECMSChannel.CHANNEL_4
                        OperationCode = CModule.EXGetSetNameOp.Sensor4
                End Select
                ' EXSetName runs before the cache update. If it throws, for example on a
                ' rejected name, _Name keeps its previous value.
                _ParentModule.EXSetName(OperationCode, Value)
                _Name = Value
            End Using
        End Set
    End Property

    ''' <summary>Serial number of a sensor.</summary>
    ''' <value>String - The sensor's serial number. This is read-only.</value>
    ''' <remarks>Only available for special, smart sensors, otherwise this field will be empty.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property SensorSN() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements ISensor.SensorSN
        Get
            Using _ParentCommunicator.commuLock.Lock()
                ' Always queried with EVI_VOLT_MEAS as the mode, whatever the module's current
                ' Mode is.
                Return _ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.SensorSN, _CMSChannel, CModule.EMeasSimMode.EVI_VOLT_MEAS)
            End Using
        End Get
    End Property

    ''' <summary>The CMS channel number occupied by this sensor.</summary>
    ''' <value>Ralrolor.CSensor.ECMSChannel</value>
    ''' <remarks>Read only, used to set up the initial sensor channel numbers.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    Public ReadOnly Property CMSChannel() As CSensor.ECMSChannel Implements ISensor.CMSChannel
        Get
            ' Although _CMSChannel only changes in the constructor here, this read still waits
            ' for any exchange in progress.
            Using _ParentCommunicator.commuLock.Lock()
                Return _CMSChannel
            End Using
        End Get
    End Property

    '' <summary>The units in which the sensor's internal meaurements are stored and understood.</summary>
    ''' <value>Ralrolor.CSensor.EUnits Enumerated Unit Value</value>
    ''' <remarks>Possible return values are PRESSURE_PSI, PRESSURE_kPa, PRESSURE_mBar, PRESSURE_cmW4C, PRESSURE_Atm, PRESSURE_kg_per_m2, PRESSURE_ftW4C, PRESSURE_inW4C, PRESSURE_cmW4C, PRESSURE_inHg0C, PRESSURE_torr, ELECTRIC_V_DC, ELECTRIC_mA_DC, TEMPERATURE_Farenheit, TEMPERATURE_Celsius, TEMPERATURE_Kelvin, TEMPERATURE_Rankine. This is a read-only value.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property NativeUnits() As CSensor.EUnits Implements ISensor.NativeUnits
        Get
            Dim tMode As CModule.EMeasSimMode
            Try
                ' Mode is read outside this class's lock. The lock is taken only afterwards,
                ' inside _NativeUnits, so the two are separate steps.
                tMode = _ParentModule.Mode
            Catch ex As Exception
                ' A failure whose message contains the CMD1_UNSUP_OR_INVLD status name falls
                ' back to EVI_VOLT_MEAS instead of failing. InStr is 1-based and returns 0
                ' when the text is absent, so any position above 0 counts as a match.
                If InStr(ex.Message, Ralrolor.MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD.ToString) > 0 Then
                    tMode = CModule.EMeasSimMode.EVI_VOLT_MEAS
                Else
                    ' Every other exception from reading Mode reaches the caller.
                    Throw ex
                End If
            End Try
            Return _NativeUnits(tMode)
        End Get
    End Property
    Private Function _NativeUnits(ByVal Mode As CModule.EMeasSimMode) As CSensor.EUnits
        Using _ParentCommunicator.commuLock.Lock()
            ' The raw value is converted to Integer and then to EUnits. Because unit codes
            ' overlap between families, the sensor's kind decides what the number means.
            Return CType(_ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.NativeUnits, _CMSChannel, Mode), Integer)
        End Using
    End Function

    ''' <summary>The units in which the sensor's internal maeasurements are displayed to non-programatic users via splash screens on the CMS.</summary>
    ''' <value>Ralrolor.CSensor.EUnits Enumerated Unit Value</value>
    ''' <remarks>Read Only Property.  See Ralrolor.CSensor.NativeUnits for list of possible return values.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property SplashUnits() As CSensor.EUnits Implements ISensor.SplashUnits
        Get
            Dim tMode As CModule.EMeasSimMode
            Try
                tMode = _ParentModule.Mode
            Catch ex As Exception
                ' Same Mode fallback as NativeUnits. Keep all seven copies of this test alike
                ' if the status check changes.
                If InStr(ex.Message, Ralrolor.MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD.ToString) > 0 Then
                    tMode = CModule.EMeasSimMode.EVI_VOLT_MEAS
                Else
                    Throw ex
                End If
            End Try
            Return _SplashUnits(tMode)
        End Get
    End Property
    Private Function _SplashUnits(ByVal Mode As CModule.EMeasSimMode) As CSensor.EUnits
        Using _ParentCommunicator.commuLock.Lock()
            ' Display units come from a different operation than the Units property, so the
            ' two can differ.
            Return CType(_ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.SplashUnits, _CMSChannel, Mode), Integer)
        End Using
    End Function

    ''' <summary>The lower bound limit of the sensor's measurement range as measured in native units.</summary>
    ''' <value>Single - Measurement limit of sensor.  Read only - set by manufacturing NVM calibration data.</value>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property LowerLimit() As Single Implements ISensor.LowerLimit
        Get
            Dim tMode As CModule.EMeasSimMode
            Try
                tMode = _ParentModule.Mode
            Catch ex As Exception
                ' Same Mode fallback as NativeUnits.
                If InStr(ex.Message, Ralrolor.MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD.ToString) > 0 Then
                    tMode = CModule.EMeasSimMode.EVI_VOLT_MEAS
                Else
                    Throw ex
                End If
            End Try
            Return _LowerLimit(tMode)
        End Get
    End Property
    Private Function _LowerLimit(ByVal Mode As CModule.EMeasSimMode) As Single
        Using _ParentCommunicator.commuLock.Lock()
            ' No ConversionCoefficient is applied here.
            Return _ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.LowerLimit, _CMSChannel, Mode)
        End Using
    End Function

    ''' <summary>The upper bound limit of the sensor's measurement range, as measured in native units.</summary>
    ''' <value>Single - Measurement limit of sensor.  Read only - set by manufacturing NVM calibration data.</value> 
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property UpperLimit() As Single Implements ISensor.UpperLimit
        Get
            Dim tMode As CModule.EMeasSimMode
            Try
                tMode = _ParentModule.Mode
            Catch ex As Exception
                ' Same Mode fallback as NativeUnits.
                If InStr(ex.Message, Ralrolor.MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD.ToString) > 0 Then
                    tMode = CModule.EMeasSimMode.EVI_VOLT_MEAS
                Else
                    Throw ex
                End If
            End Try
            Return _UpperLimit(tMode)
        End Get
    End Property
    Private Function _UpperLimit(ByVal Mode As CModule.EMeasSimMode) As Single
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.UpperLimit, _CMSChannel, Mode)
        End Using
    End Function

    ''' <summary>The maximum Low Order Digits returned during a measurement for this sensor.  This represents the effective resolution of the instrument.</summary>
    ''' <value>Short - Number of Low Order Digits of resolution (1 - 65535)</value>
    ''' <remarks>Read Only Property.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property SplashMaxLOD() As Short Implements ISensor.SplashMaxLOD
        Get
            Dim tMode As CModule.EMeasSimMode
            Try
                tMode = _ParentModule.Mode
            Catch ex As Exception
                ' Same Mode fallback as NativeUnits.
                If InStr(ex.Message, Ralrolor.MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD.ToString) > 0 Then
                    tMode = CModule.EMeasSimMode.EVI_VOLT_MEAS
                Else
                    Throw ex
                End If
            End Try
            Return _SplashMaxLOD(tMode)
        End Get
    End Property
    Private Function _SplashMaxLOD(ByVal Mode As CModule.EMeasSimMode) As Short
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.SplashMaxLOD, _CMSChannel, Mode)
        End Using
    End Function

    ''' <summary>Provides the comparison to the reference (null) point when computer measurements are off.</summary>
    ''' <value>Short - Max abs(AROD) displayed on computer screens.  Current implementation in firmware is 50% of full scale for PSI reads.</value>
    ''' <remarks>Read Only Property.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property SplashMaxAROD() As Short Implements ISensor.SplashMaxAROD
        Get
            Dim tMode As CModule.EMeasSimMode
            Try
                tMode = _ParentModule.Mode
            Catch ex As Exception
                ' Same Mode fallback as NativeUnits.
                If InStr(ex.Message, Ralrolor.MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD.ToString) > 0 Then
                    tMode = CModule.EMeasSimMode.EVI_VOLT_MEAS
                Else
                    Throw ex
                End If
            End Try
            Return _SplashMaxAROD(tMode)
        End Get
    End Property
    Private Function _SplashMaxAROD(ByVal Mode As CModule.EMeasSimMode) As Short
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.SplashMaxAROD, _CMSChannel, Mode)
        End Using
    End Function

    ''' <summary>Provides the difference between the two most recent measurements, used by frmMultiMeasure viewing on the screen.</summary>
    ''' <value>Short - Max RROD displayed on computer screens. Current implementation in firmware is 0.5% of full scale for PSI reads default</value>
    ''' <remarks>Read Only Property.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property SplashMaxRROD() As Short Implements ISensor.SplashMaxRROD
        Get
            Dim tMode As CModule.EMeasSimMode
            Try
                tMode = _ParentModule.Mode
            Catch ex As Exception
                ' Same Mode fallback as NativeUnits.
                If InStr(ex.Message, Ralrolor.MSP.CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD.ToString) > 0 Then
                    tMode = CModule.EMeasSimMode.EVI_VOLT_MEAS
                Else
                    Throw ex
                End If
            End Try
            Return _SplashMaxRROD(tMode)
        End Get
    End Property
    Private Function _SplashMaxRROD(ByVal Mode As CModule.EMeasSimMode) As Short
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetInfoSensor(CModule.EXGetInfoSensorOp.SplashMaxRROD, _CMSChannel, Mode)
        End Using
    End Function


    ''' <summary>Unit Type of a sensory reading.</summary>
    ''' <value>Ralrolor.CSensor.EUnits Enumerated Unit Value</value>
    ''' <remarks>Possible return values are available in Ralrolor.CSensor.EUnits.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public Property Units() As CSensor.EUnits Implements ISensor.Units
        Get
            Using _ParentCommunicator.commuLock.Lock()
                ' The result passes through Integer to EUnits. Codes shared between families
                ' come back under one enum value.
                Return CType(_ParentModule.EXGetUnit(CModule.EXGetSetUnitOp.Units, _CMSChannel, CSensor.EUnits.PRESSURE_PSI), Integer)
            End Using
        End Get
        Set(ByVal Value As CSensor.EUnits)
            Using _ParentCommunicator.commuLock.Lock()
                ' No check is made here that the code belongs to this sensor's unit family.
                _ParentModule.EXSetUnit(CModule.EXGetSetUnitOp.Units, _CMSChannel, Value)
            End Using
        End Set
    End Property

    ''' <summary>Maximum Low Order Digits to represent for a measurement.</summary>
    ''' <value>Short - Number of Low Order Digits of resolution (1 - 65535).  This Read-Only value varies with measurement unit selection.</value>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property MaxLOD() As Short Implements ISensor.MaxLOD
        Get
            ' Units is read first under its own lock, and _MaxLOD locks again afterwards.
            ' Another thread can change the units between the two steps.
            Return _MaxLOD(Units)
        End Get
    End Property
    Private Function _MaxLOD(ByVal Unit As CSensor.EUnits) As Short
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetUnit(CModule.EXGetSetUnitOp.MaxLOD, _CMSChannel, Unit)
        End Using
    End Function

    ''' <summary>Maximum Comparison Reference Offset.</summary>
    ''' <value>Short - Measurement limit of sensor.  Read only - set by manufacturing NVM calibration data and varies with measurement unit selection.</value> 
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property MaxAROD() As Short Implements ISensor.MaxAROD
        Get
            ' As in MaxLOD, the units and the limit come from two separate locked calls.
            Return _MaxAROD(Units)
        End Get
    End Property
    Private Function _MaxAROD(ByVal Unit As CSensor.EUnits) As Short
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetUnit(CModule.EXGetSetUnitOp.MaxAROD, _CMSChannel, Unit)
        End Using
    End Function

    ''' <summary>Maximum RROD (Relative Offset) allowed under Relative offset operation.</summary>
    ''' <value>Short - Measurement limit of sensor.  Read only - set by manufacturing NVM calibration data and varies with measurement unit selection.</value>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property MaxRROD() As Short Implements ISensor.MaxRROD
        Get
            ' As in MaxLOD, the units and the limit come from two separate locked calls.
            Return _MaxRROD(Units)
        End Get
    End Property
    Private Function _MaxRROD(ByVal Unit As CSensor.EUnits) As Short
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetUnit(CModule.EXGetSetUnitOp.MaxRROD, _CMSChannel, Unit)
        End Using
    End Function

    ''' <summary>Human-readable text for sensory reading.</summary>
    ''' <value>String - Actual Unit String of the Measurement using name of Units </value>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property UnitText() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> String Implements ISensor.UnitText
        Get
            ' The text is looked up for the units read a moment earlier, in a separate locked
            ' call.
            Return _UnitText(Units)
        End Get
    End Property
    Private Function _UnitText(ByVal Unit As CSensor.EUnits) As String
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetUnit(CModule.EXGetSetUnitOp.UnitText, _CMSChannel, Unit)
        End Using
    End Function


    ''' <summary>The co-efficient used in converting the sensor's internal native units to the currently selected unit.</summary>
    ''' <value>Single - The conversion co-efficient for the currently selected units.</value>
    ''' <remarks>Read Only.  Conversion from native units is calculated by multiplying the native measurement by this co-efficient.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property ConversionCoefficient() As Single Implements ISensor.ConversionCoefficient
        Get
            ' The coefficient multiplies a native reading. For example, a native 10.0 with a
            ' coefficient of 2.5 gives 25.0 in the selected unit.
            Return _ConversionCoefficient(Units)
        End Get
    End Property
    Private Function _ConversionCoefficient(ByVal Unit As CSensor.EUnits) As Single
        Using _ParentCommunicator.commuLock.Lock()
            Return _ParentModule.EXGetUnit(CModule.EXGetSetUnitOp.ConversionCoefficient, _CMSChannel, Unit)
        End Using
    End Function

    ''' <summary>Convenience function to measure this sensor's measurement in the currently selected units, ignoring the measurement status returned between communication channels and the instrument.</summary>
    ''' <returns>Single - The magnitude of the measurement requested, or Single.NaN if the instrument did not respond to the request for measurement.</returns>
    ''' <remarks>Most users will benefit from the convenience of ignoring the measurement status returned between communication channels and the instrument.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Measure() As Single Implements ISensor.Measure
        Using _ParentCommunicator.commuLock.Lock()
            ' Only Measurement is returned. The other six variables exist because EXGetMeas
            ' needs all its outputs, and their values are dropped.
            Dim AROD As Short, Measurement As Single, Percent As Single, PercentOfRange As Single
            Dim RROD As Short, SesMax As Single, SesMin As Single
            _ParentModule.EXGetMeas(CModule.EXGetMeasOp.Measure, _CMSChannel,
                Measurement, AROD, RROD, SesMax, SesMin, Percent, PercentOfRange)
            Return Measurement
        End Using
    End Function

    ''' <summary>Measures this sensor's measurement in the currently selected units, with optional measurement status returned between communication channels and the instrument.</summary>
    ''' <param name="AROD" type="Short">Measurement's Absolute Raw Offset Digit, Read-Only, returned value.</param>
    ''' <param name="RROD" type="Short">Measurement's Relative Raw Offset Digit, Read-Only, returned value.</param>
    ''' <param name="SessionMaximum" type="Single">Session Maximum (In units selected), Read-Only, returned value.</param>
    ''' <param name="SessionMinimum" type="Single">Session Minimum (In units selected), Read-Only, returned value.</param>
    ''' <returns>Single - The magnitude of the measurement requested, or Single.NaN if the instrument did not respond to the request for measurement.</returns>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Measure(ByRef AROD As Short, ByRef RROD As Short, ByRef SessionMaximum As Single, ByRef SessionMinimum As Single) As Single Implements ISensor.Measure
        Using _ParentCommunicator.commuLock.Lock()
            Dim Measurement As Single, Percent As Single, PercentOfRange As Single
            ' The caller's AROD, RROD, SessionMaximum and SessionMinimum are handed straight
            ' to EXGetMeas as outputs. Percent and PercentOfRange are dropped.
            _ParentModule.EXGetMeas(CModule.EXGetMeasOp.Measure, _CMSChannel,
                Measurement, AROD, RROD, SessionMaximum, SessionMinimum, Percent, PercentOfRange)
            Return Measurement
        End Using
    End Function

    ''' <summary>Convenience function to measure percent of measurement based on lower and upper limits of the calibration data. Provides immediate results, without measurement status returned between communication channels and the instrument.</summary>
    ''' <returns>Single - The magnitude of the measurement requested, or Single.NaN if the instrument did not respond to the request for measurement.</returns>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function MeasurePercent() As Single Implements ISensor.MeasurePercent
        Using _ParentCommunicator.commuLock.Lock()
            Dim AROD As Short, Measurement As Single, Percent As Single, PercentOfRange As Single
            Dim RROD As Short, SesMax As Single, SesMin As Single
            ' Uses the Percents operation, unlike Measure. Percent is returned and Measurement
            ' is dropped.
            _ParentModule.EXGetMeas(CModule.EXGetMeasOp.Percents, _CMSChannel,
                Measurement, AROD, RROD, SesMax, SesMin, Percent, PercentOfRange)
            Return Percent
        End Using
    End Function

    ''' <summary>Measure percent of measurement based on lower and upper limits of the calibration data, depends on the current selected units.</summary>
    ''' <param name="PercentOfRange" type="Single">Percent of Range to be computed using LowerLimit/UpperLimit.</param>
    ''' <returns>Single - The magnitude of the measurement requested, or Single.NaN if the instrument did not respond to the request for measurement.</returns>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function MeasurePercent(ByRef PercentOfRange As Single) As Single Implements ISensor.MeasurePercent
        Using _ParentCommunicator.commuLock.Lock()
            Dim Measurement As Single, Percent As Single, AROD As Short, RROD As Short, SesMax As Single, SesMin As Single
            ' Same Percents request. PercentOfRange goes back to the caller and Percent is the
            ' return value.
            _ParentModule.EXGetMeas(CModule.EXGetMeasOp.Percents, _CMSChannel,
                Measurement, AROD, RROD, SesMax, SesMin, Percent, PercentOfRange)
            Return Percent
        End Using
    End Function

    ''' <summary>The largest valued non-error measurement returned for this sensor since the Ralrolor.ICMS.ResetSessionMaxMin for this sensor or power-on default. </summary>
    ''' <value>Single - The largest valued measurement returned for this sensor since the last reset of the session min-max.</value>
    ''' <remarks>The sensor's session maximum and minimum values are stored by the instrument and returned anytime a measurement is requested. Non-error communication responses are all monitored to track largest and smallest measurement values returned.
    ''' This is a Read-Only Value, None of input arguments is required and waste to be allocated.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property SessionMaximum() As Single Implements ISensor.SessionMaximum
        Get
            Using _ParentCommunicator.commuLock.Lock()
                Dim AROD As Short, Measurement As Single, Percent As Single, PercentOfRange As Single
                Dim RROD As Short, SesMax As Single, SesMin As Single
                ' A full Measure request is made just to read SesMax. Reading SessionMaximum
                ' and then SessionMinimum makes two requests, so the values can come from
                ' different moments.
                _ParentModule.EXGetMeas(CModule.EXGetMeasOp.Measure, _CMSChannel,
                    Measurement, AROD, RROD, SesMax, SesMin, Percent, PercentOfRange)
                Return SesMax
            End Using
        End Get
    End Property

    ''' <summary>The smallest valued non-error measurement returned for this sensor since the Ralrolor.ICMS.ResetSessionMaxMin for this sensor or power-on default. </summary>
    ''' <value>Single - The smallest valued measurement returned for this sensor since the last reset of the session min-max.</value>
    ''' <remarks>The sensor's session maximum and minimum values are stored by the instrument and returned any time a measurement is requested. Non-error communication responses are all monitored to track largest and smallest measurement values returned. 
    ''' This is a Read-Only Value, None of input arguments is required and waste to be allocated.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public ReadOnly Property SessionMinimum() As Single Implements ISensor.SessionMinimum
        Get
            Using _ParentCommunicator.commuLock.Lock()
                Dim AROD As Short, Measurement As Single, Percent As Single, PercentOfRange As Single
                Dim RROD As Short, SesMax As Single, SesMin As Single
                ' This is its own request, separate from the one made by SessionMaximum.
                _ParentModule.EXGetMeas(CModule.EXGetMeasOp.Measure, _CMSChannel,
                    Measurement, AROD, RROD, SesMax, SesMin, Percent, PercentOfRange)
                Return SesMin
            End Using
        End Get
    End Property

    ''' <summary>This procedure resets the session max min of this sensor.</summary>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub ResetSessionMaxMin() Implements ISensor.ResetSessionMaxMin
        Using _ParentCommunicator.commuLock.Lock()
            ' The Reset operation shares EXGetMeas's signature, so seven variables of the
            ' matching types fill its output slots: Single, Short, Short, then four Singles.
            ' Their values are ignored.
            Dim tDummySingle As Single, tDummyShort As Short, tDummySingle3 As Single, tDummySingle4 As Single
            Dim tDummySingle5 As Single, tDummyShort5 As Short, tDummySingle6 As Single
            _ParentModule.EXGetMeas(CModule.EXGetMeasOp.Reset, _CMSChannel,
                tDummySingle, tDummyShort, tDummyShort5, tDummySingle5, tDummySingle6, tDummySingle3, tDummySingle4)
        End Using
    End Sub

    ''' <summary>Filter State of the measurement.</summary>
    ''' <value>Ralrolor.CSensor.EFilterState, as shown.</value>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public Property FilterState() As CSensor.EFilterState Implements ISensor.FilterState
        Get
            Using _ParentCommunicator.commuLock.Lock()
                ' The raw value passes through Integer to the enum. A code other than
                ' FILTER_OFF or FILTER_ON comes back as a plain number.
                Return CType(_ParentModule.EXGetFilter(CModule.EXGetSetFilterOp.State, _CMSChannel), Integer)
            End Using
        End Get
        Set(ByVal Value As CSensor.EFilterState)
            Using _ParentCommunicator.commuLock.Lock()
                _ParentModule.EXSetFilter(CModule.EXGetSetFilterOp.State, _CMSChannel, Value)
            End Using
        End Set
    End Property

    ''' <summary>Filter Type of the measurement.</summary>
    ''' <value>Ralrolor.CSensor.EFilterType enumeration, as shown.</value>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>    
    Public Property FilterType() As CSensor.EFilterType Implements ISensor.FilterType
        Get
            Using _ParentCommunicator.commuLock.Lock()
                ' Same conversion as FilterState. Codes outside the two named types come back
                ' as plain numbers.
                Return CType(_ParentModule.EXGetFilter(CModule.EXGetSetFilterOp.Type, _CMSChannel), Integer)
            End Using
        End Get
        Set(ByVal Value As CSensor.EFilterType)
            Using _ParentCommunicator.commuLock.Lock()
                _ParentModule.EXSetFilter(CModule.EXGetSetFilterOp.Type, _CMSChannel, Value)
            End Using
        End Set
    End Property

    ''' <summary>Filter Time Length of the measurement.</summary>
    ''' <value>Single - Filter Time Length of the measurement in seconds</value>
    ''' <remarks>VALID values are from 0.5 to 1000 seconds 4 digit samples.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.ArgumentException">Thrown by underlying modules if the new filter time causes an invalid filter sample rate or sample count.</exception>       
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    Public Property FilterTimeLength() As Single Implements ISensor.FilterTimeLength
        Get
            Using _ParentCommunicator.commuLock.Lock()
                Return _ParentModule.EXGetFilter(CModule.EXGetSetFilterOp.Length, _CMSChannel)
            End Using
        End Get
        Set(ByVal Value As Single)
            Using _ParentCommunicator.commuLock.Lock()
                ' No range check is made in this class. Values outside 0.5 to 1000 seconds are
                ' passed on as they are.
                _ParentModule.EXSetFilter(CModule.EXGetSetFilterOp.Length, _CMSChannel, Value)
            End Using
        End Set
    End Property

#If Not DotNetFramework = 1 Then
    ''' <summary> Provides an easy means to change the sensor's zero reference by any desired amount.</summary>
    ''' <param name="Value" type="Single">The value (positive or negative) that the sensor's reference zero is to be offset by.</param>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub OffsetBy(ByVal Value As Single) Implements ISensor.OffsetBy
        ' OffsetBy, OffsetTo, TareBy and TareTo are compiled only when DotNetFramework is not
        ' 1. Zero below is compiled in every build.
        Using _ParentCommunicator.commuLock.Lock()
            ' All five zero-reference operations share EXSetZot. Only the operation code and
            ' the value differ.
            _ParentModule.EXSetZot(CModule.EXGetSetZotOp.OffsetBy, _CMSChannel, Value)
        End Using
    End Sub

    ''' <summary> Provides an easy means to change the sensor's zero reference to a desired setting.</summary>
    ''' <param name="Value" type="Single">The value that the sensor's reference zero is to be set to.</param>
    ''' <remarks>Also called BiasTo.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub OffsetTo(ByVal Value As Single) Implements ISensor.OffsetTo
        Using _ParentCommunicator.commuLock.Lock()
            _ParentModule.EXSetZot(CModule.EXGetSetZotOp.OffsetTo, _CMSChannel, Value)
        End Using
    End Sub

    ''' <summary> Provides an easy means to change the sensor's zero reference by any desired amount.</summary>
    ''' <param name="Value" type="Single">The value (positive or negative) that the rsensor's reference zero is to be tared by.</param>
    ''' <remarks>Also called OffsetBy.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub TareBy(ByVal Value As Single) Implements ISensor.TareBy
        Using _ParentCommunicator.commuLock.Lock()
            _ParentModule.EXSetZot(CModule.EXGetSetZotOp.TareBy, _CMSChannel, Value)
        End Using
    End Sub

    ''' <summary> Provides an easy means to change the sensor's zero reference to a desired setting.</summary>
    ''' <param name="Value" type="Single">The value that the sensor's reference zero is to be tared to.</param>
    ''' <remarks>Also called OffsetTo.</remarks>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub TareTo(ByVal Value As Single) Implements ISensor.TareTo
        Using _ParentCommunicator.commuLock.Lock()
            _ParentModule.EXSetZot(CModule.EXGetSetZotOp.TareTo, _CMSChannel, Value)
        End Using
    End Sub
#End If
    ''' <summary> Provides an easy means to change the sensor's zero reference by the amount to bring the current reading to zero.</summary>
    ''' <permission cref="System.Security.Permissions.KeyContainerPermission">For general access</permission>
    ''' <exception cref="System.IO.IOException">Thrown if the communication channel is not valid or communication with the CMS has been lost.</exception>       
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Zero() Implements ISensor.Zero
        Using _ParentCommunicator.commuLock.Lock()
            ' Zero takes no argument. 0.0F only fills the value slot that EXSetZot takes for
            ' every operation.
            _ParentModule.EXSetZot(CModule.EXGetSetZotOp.Zero, _CMSChannel, 0.0F)
        End Using
    End Sub

    'This is called internally by the containing CModule to read the actual module and device info for this sensor in the case of validation (The CMS state may be well okay, but the end user has yanked their module/device out of the CMS and have now replaced it with something completely different, and we want to know if we're still dealing with the same instruments from a logic viiew)
    Friend Sub RefreshCachedData()
        ' The whole refresh runs under the lock, including the Name read at the end.
        Using _ParentCommunicator.commuLock.Lock()
            'First, the Sensor Serial Number:
            Dim msgSensorInfo As New CMD_GET_SET_INFO
            ' Channel 4 is never queried, so its _SensorSN keeps the value from Init or an
            ' earlier refresh.
            If _CMSChannel <> ECMSChannel.CHANNEL_4 Then 'Don't ask the CMS about a channel 4 sensor.. it just confuses it, for some reason.
                msgSensorInfo = New CMD_GET_SET_INFO
                msgSensorInfo.Cmd_DestAddress = _ParentModule.Address
                msgSensorInfo.Cmd_InfoType = CMD_GET_SET_INFO.EInfoType.SENSOR_SUMMARY
                msgSensorInfo.Cmd_Operation = CMD_GET_SET_INFO.EGetSetInfoOperation.GET_INFO
                msgSensorInfo.Info_SensorSummary.Cmd_CMSChan = _CMSChannel
                ' Transact fills the response fields of msgSensorInfo, and the status checks
                ' below read them.
                _ParentCommunicator.Transact(msgSensorInfo, 5)
                If msgSensorInfo.Rsp_StatusGeneral = CMessage.EStatusGeneral.GOOD Then
                    ' An inactive sensor still counts as a valid answer, so its serial number
                    ' is stored too.
                    If msgSensorInfo.Info_SensorSummary.Rsp_StatusIndividual = CMessage.EStatusIndividual.GOOD Or
                        msgSensorInfo.Info_SensorSummary.Rsp_StatusIndividual = CMessage.EStatusIndividual.SENSOR_NOT_ACTIVE Then
                        _SensorSN = msgSensorInfo.Info_SensorSummary.Rsp_SensorSN
                    Else
                        ' Any other individual status ends the refresh with an exception and
                        ' leaves _SensorSN and _Name unchanged.
                        Throw New System.Exception(String.Concat("MSP Error, bad StatusIndividual: ", msgSensorInfo.Info_SensorSummary.Rsp_StatusIndividual.ToString, ""))
                    End If
                ElseIf msgSensorInfo.Rsp_StatusGeneral = CMessage.EStatusGeneral.CMD1_UNSUP_OR_INVLD Or
                        msgSensorInfo.Rsp_StatusGeneral = CMessage.EStatusGeneral.CMD2_UNSUP_OR_INVLD Or
                        msgSensorInfo.Rsp_StatusGeneral = CMessage.EStatusGeneral.CMD3_UNSUP_OR_INVLD Then
                    'Any of the above errors likely mean an empty channel.  Recover from this silently
                Else
                    ' Every other general status is an error. The three unsupported-command
                    ' codes above are treated as an empty channel and leave _SensorSN as it
                    ' was.
                    Throw New System.Exception(String.Concat("MSP Error, bad StatusGeneral: ", msgSensorInfo.Rsp_StatusGeneral.ToString, ""))
                End If
            End If
            Try
                ' Reading Name refreshes _Name through the getter, whose Lock() call nests
                ' inside the lock already held here. Any failure is ignored, so a name read
                ' does not stop the refresh.
                Dim tStr As String = Name
            Catch ex As Exception
            End Try
        End Using
    End Sub

End Class
