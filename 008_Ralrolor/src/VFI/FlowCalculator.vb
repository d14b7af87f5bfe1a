' Wraps a flow calculation engine, held in _sofo, behind a COM-visible interface, and can be bound
' to a connected device whose pressure and temperature sensors feed the engine's inputs. The
' device constructor finds the modules and sensors, loads calibration coefficients from the device
' and copies the sensors' units into the engine. Without a device, the calculator works only from
' values set through its properties or loaded from files. Coefficients for the classic and
' universal tables are kept in private fields, and only the table chosen by Equation is copied
' into the engine's five coefficient slots. The XML loaders validate against embedded schemas and
' stage every value in locals before assigning through properties, while a set of Select Case
' functions translates unit enums between this class, the engine and the sensors.
Imports System.IO
Imports System.Xml

Namespace VFI

<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class FlowCalculator
   Implements IFlowCalculator

#Region "GUIDs"
   ''' <summary>
   ''' COM clients bind to the class through these identifiers, so changing any of them changes the
   ''' identity registered for COM.
   ''' </summary>
   Public Const ClassId As String = "dcD933e2-E3a1-4221-8D77-39f9c2Cf7E3E"
   Public Const InterfaceId As String = "37DAc43b-1481-4031-8fE5-bBd22fc2b9Ea"
   Public Const EventsId As String = "39cAf998-92F7-4573-98d5-7d7A10F3aBFf"
#End Region

#Region " Variables "
   ''' <summary>
   ''' The engine owns every input, unit setting and result, and nearly every public property reads
   ''' or writes it directly; it must exist before any property is touched, which Init guarantees.
   ''' </summary>
   Private _sofo As SoftFlow
   ''' <summary>
   ''' Stays Nothing unless the device constructor gets past its product check. ReadMDT and the unit
   ''' setters test it before touching any sensor, so a calculator built with New() never talks to
   ''' hardware.
   ''' </summary>
   Private _flowDevice As CDevice
   Private _modERI As CModule
   Private _modEPI As CModule
   ''' <summary>
   ''' The device constructor picks _sensAP by PSI units, _sensDP by inches of water at 20 °C, and
   ''' _sensT from the temperature module; ReadMDT reads _sensRH only when it holds a sensor.
   ''' </summary>
   Private _sensAP As CSensor
   Private _sensDP As CSensor
   Private _sensT As CSensor
   Private _sensRH As CSensor
   'storage variables to hold values that we do not want to pass
   'directly to the COM.  These values are either not defined
   'or set to match the currently selected mode.
   Private _ClsCoefficient1, _UnvCoefficient1, _Unv2Coefficient1 As Single
   ''' <summary>
   ''' The engine holds only one set of five coefficients, so both tables live in these fields and
   ''' the Equation setter decides which set is copied in.
   ''' </summary>
   Private _ClsCoefficient2, _UnvCoefficient2, _Unv2Coefficient2 As Single
   Private _ClsCoefficient3, _UnvCoefficient3, _Unv2Coefficient3 As Single
   Private _ClsCoefficient4, _UnvCoefficient4, _Unv2Coefficient4 As Single
   Private _ClsCoefficient5, _UnvCoefficient5, _Unv2Coefficient5 As Single
#End Region

#Region " Constructors "
   ''' <summary>
   ''' Offline construction: the engine starts with its defaults and no device is bound, so inputs
   ''' come from properties or loaded files.
   ''' </summary>
   Sub New()
      Init()
   End Sub
   ''' <summary>
   ''' Always throws, so the only way to share a calculator is to pass around the same reference.
   ''' </summary>
   Sub New(ByVal CopyFrom As FlowCalculator)
      Throw New Exception("Copy construction not allowed.  Use a reference to the original FlowCalculator instance instead.")
   End Sub
   ''' <summary>
   ''' Each stage is wrapped so the outer message names the stage that failed and the inner
   ''' exception carries the cause. The stages run in order because the units step at the end uses
   ''' the sensors found by the earlier ones.
   ''' </summary>
   Sub New(ByRef MDTDevice As CDevice)
      ' Init runs first so the engine exists before the units properties at the end write to it.
      Init()

      ' A null device throws before any stage runs.
      If MDTDevice Is Nothing Then Throw New Exception("null MDTDevice")

      'first try to identify a MDT device
      Try
         ' Substring(0, 3) throws if the product name is shorter than three characters. That
         ' exception and the prefix mismatch below are both caught by the same Catch and wrapped
         ' in one outer message.
         If MDTDevice.ProductName.Substring(0, 3) <> "MDT" Then
            'throw exception here to be able to distinguish an improper MDTDevice parameter
            Throw New Exception("MDTDevice not identified as a MDT series product")
         End If
      Catch ex As Exception
         Throw New Exception("An error occured while identifying MDT devices.", ex)
      End Try

      ' Stored only after the product check passes, so a rejected device is never kept.
      _flowDevice = MDTDevice

      'get modules
      Try
         ' Takes the first module of each kind; an empty selection makes the (0) index throw,
         ' which surfaces as the module-selection error.
         _modEPI = _
            _flowDevice.SelectModules( _
               CModule.EModuleClass.MEASUREMENT_SIMULATION, _
               CModule.EModuleType.MEAS_EPI)(0)
         _modERI = _
            _flowDevice.SelectModules( _
               CModule.EModuleClass.MEASUREMENT_SIMULATION, _
               CModule.EModuleType.MEAS_ERI)(0)
      Catch ex As Exception
         Throw New Exception("An error occured while selecting pressure and temperature modules.", ex)
      End Try

      'get pressure sensors
      Dim TestSensor As CSensor
      Try
         ' Channel 4 sensors are skipped. A sensor reporting PSI becomes the absolute sensor and
         ' one reporting inches of water at 20 °C becomes the differential sensor. If several
         ' match, the last one enumerated wins, and a sensor set to any other unit is never
         ' picked.
         For Each TestSensor In _modEPI.Sensors
            If TestSensor.CMSChannel <> CSensor.ECMSChannel.CHANNEL_4 Then
               If TestSensor.SplashUnits = CSensor.EUnits.PRESSURE_PSI Then _sensAP = TestSensor
               If TestSensor.SplashUnits = CSensor.EUnits.PRESSURE_inW20C Then _sensDP = TestSensor
            End If
         Next

         ' Both pressure sensors are required, so a device whose pressure sensors are set to other
         ' units fails here.
         If _sensAP Is Nothing Then Throw New Exception("Unable to identify the absolute pressure sensor")
         If _sensDP Is Nothing Then Throw New Exception("Unable to identify the differental pressure sensor")
      Catch ex As Exception
         Throw New Exception("An error occured while identifying pressure sensors.", ex)
      End Try

      'get temperature sensor
      Try
         ' Every non-channel-4 sensor of the temperature module overwrites _sensT, so the last one
         ' enumerated is used.
         For Each TestSensor In _modERI.Sensors
            If TestSensor.CMSChannel <> CSensor.ECMSChannel.CHANNEL_4 Then
               _sensT = TestSensor
            End If
         Next

         ' Without a temperature sensor the device path cannot supply a temperature, so
         ' construction stops.
         If _sensT Is Nothing Then Throw New Exception("Unable to identify the temperature sensor")
      Catch ex As Exception
         Throw New Exception("An error occured while identifying the temperature sensor.", ex)
      End Try

      'update calculation coefficients from device
      Dim LFEString As String
      ' Any failure here is swallowed and the coefficients keep the zeros set by Init, so a device
      ' without valid coefficient data still constructs.
      Try
         ' The device returns its coefficient data as an XML string, which LoadLFEString validates
         ' against the embedded schema before anything is assigned.
         LFEString = MDTDevice.DumpLFEString()
         LoadLFEString(LFEString)
      Catch ex As Exception
         'don't stop the show
      End Try


      'get units settings
      Try
         ' Because _flowDevice and the sensors are already assigned, each setter here updates the
         ' engine and then writes the same units back to its sensor. A sensor unit with no match
         ' in the conversion functions throws and aborts construction.
         PressureAbs_Units = ConvPressMCtoVFI(_sensAP.Units)
         PressureDif_Units = ConvPressMCtoVFI(_sensDP.Units)
         Temperature_Units = ConvTempMCtoVFI(_sensT.Units)
      Catch ex As Exception
         Throw New Exception("An error occured while reading the units configuration from the device.", ex)
      End Try

   End Sub

#End Region

   Private Sub Init()
      ' Every instance calculates for air, as the engine's fluid is fixed here.
      _sofo = New SoftFlow
      _sofo.Fluid = SoftFlow.EFluid.FLUID_AIR 'the only option at present

      ' Both constructors call Init, so every reference starts as Nothing and every coefficient at
      ' zero before anything else runs.
      _flowDevice = Nothing
      _modERI = Nothing
      _modEPI = Nothing
      _sensAP = Nothing
      _sensDP = Nothing
      _sensT = Nothing
      _sensRH = Nothing

      _ClsCoefficient1 = 0.0
      _ClsCoefficient2 = 0.0
      _ClsCoefficient3 = 0.0
      _ClsCoefficient4 = 0.0
      _ClsCoefficient5 = 0.0

      _UnvCoefficient1 = 0.0
      _UnvCoefficient2 = 0.0
      _UnvCoefficient3 = 0.0
      _UnvCoefficient4 = 0.0
      _UnvCoefficient5 = 0.0

      _Unv2Coefficient1 = 0.0
      _Unv2Coefficient2 = 0.0
      _Unv2Coefficient3 = 0.0
      _Unv2Coefficient4 = 0.0
      _Unv2Coefficient5 = 0.0
   End Sub

#Region "public methods"
   'IDispatch is not implemented on .Net interfaces
   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Sub Calculate() Implements IFlowCalculator.Calculate
      ' Runs the engine on its current inputs, units and selected coefficients, after which the
      ' result properties are read from it. An engine error is rewrapped, with the original kept
      ' as the inner exception.
      Try
         _sofo.Calculate("YOUR-SOFTFLOW-VALIDATION-TOKEN")
      Catch ex As Exception
         Throw New System.Exception("Error running calculation", ex)
      End Try
   End Sub

   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Sub ReadMDT() Implements IFlowCalculator.ReadMDT
      ' Errors are collected rather than thrown at once, so every sensor is tried and successful
      ' readings are stored even when another read fails. Example: if the differential read throws
      ' and the other three succeed, PressureAbs, Temperature and RelHumidity are updated and the
      ' single exception's message begins "Unable to read differential pressure:".
      Dim ErrorOccured As Boolean = False
      Dim ErrorSummary As String = ""

      'read a value from each sensor
      If _flowDevice IsNot Nothing And _sensDP IsNot Nothing Then
         Try
            ' Each measurement arrives in the sensor's units, which the units setters of this
            ' class keep aligned with the engine's units while a device is bound.
            PressureDif = _sensDP.Measure
         Catch ex As Exception
            ErrorOccured = True
            ErrorSummary &= "Unable to read differential pressure: " & ex.Message & "  "
         End Try
      End If
      If _flowDevice IsNot Nothing And _sensAP IsNot Nothing Then
         Try
            PressureAbs = _sensAP.Measure
         Catch ex As Exception
            ErrorOccured = True
            ErrorSummary &= "Unable to read absolute pressure: " & ex.Message & "  "
         End Try
      End If
      If _flowDevice IsNot Nothing And _sensT IsNot Nothing Then
         Try
            Temperature = _sensT.Measure
         Catch ex As Exception
            ErrorOccured = True
            ErrorSummary &= "Unable to read temperature: " & ex.Message & "  "
         End Try
      End If
      ' Relative humidity is read only when _sensRH holds a sensor.
      If _flowDevice IsNot Nothing And _sensRH IsNot Nothing Then
         Try
            RelHumidity = _sensRH.Measure
         Catch ex As Exception
            ErrorOccured = True
            ErrorSummary &= "Unable to read relative humidity: " & ex.Message & "  "
         End Try
      End If

      ' Messages are joined with two trailing spaces, so the summary lists each failure in sensor
      ' order.
      If ErrorOccured Then Throw New Exception(ErrorSummary)
   End Sub

   ''' <summary>
   ''' Parses coefficient XML given as a string, validates it and hands it to LoadLFEWorker. Any
   ''' failure is wrapped, and the coefficients keep their previous values because LoadLFEWorker
   ''' assigns only after reading all of them.
   ''' </summary>
   Friend Sub LoadLFEString(ByVal LFEInfoString As String)
      Try
         '2011-12-16: load resource stream into parser and validate
         Dim LFEXsdStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(My.Resources.LFEXsd))
         ' The schema is compiled from an embedded resource string, so validation needs no schema
         ' file on disk.
         Dim LFEXsdReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(LFEXsdStream)

         Dim oXmlDoc As New System.Xml.XmlDocument
         ' With no resolver, external DTDs and entities referenced by the input are not fetched.
         oXmlDoc.XmlResolver = Nothing
         oXmlDoc.LoadXml(LFEInfoString)
         ' Passing Nothing as the namespace makes the schema set use the target namespace declared
         ' inside the schema itself.
         oXmlDoc.Schemas.Add(Nothing, LFEXsdReader)
         ' With no event handler, Validate throws on the first schema error, which sends control
         ' to the Catch before LoadLFEWorker runs.
         oXmlDoc.Validate(Nothing)

         LoadLFEWorker(oXmlDoc)
      Catch ex As Exception
         Throw New Exception("An error occurred while parsing the LFE string, nothing loaded.", ex)
      End Try
   End Sub

   ''' <summary>
   ''' Same steps as LoadLFEString, but reads the XML from a file path; file I/O errors raised by
   ''' Load are wrapped the same way.
   ''' </summary>
   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Sub LoadLFEFile(ByVal Filename As String) Implements IFlowCalculator.LoadLFEFile
      Try
         '2011-12-16: load resource stream into parser and validate
         Dim LFEXsdStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(My.Resources.LFEXsd))
         Dim LFEXsdReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(LFEXsdStream)

         Dim oXmlDoc As New System.Xml.XmlDocument
         oXmlDoc.XmlResolver = Nothing
         oXmlDoc.Load(Filename)
         oXmlDoc.Schemas.Add(Nothing, LFEXsdReader)
         oXmlDoc.Validate(Nothing)

         LoadLFEWorker(oXmlDoc)
      Catch ex As Exception
         Throw New Exception("An error occurred while parsing the LFE file, nothing loaded.", ex)
      End Try
   End Sub

   ''' <summary>
   ''' Shared by both LFE loaders. It checks the namespace and both revisions, reads the coefficient
   ''' elements into locals, and only then assigns them through the public properties.
   ''' </summary>
   <System.Runtime.InteropServices.ComVisible(True)> _
   Private Sub LoadLFEWorker(ByRef cfg As System.Xml.XmlDocument)
      Try
         ' Appending an empty string turns a Nothing namespace into an empty string, so neither
         ' the comparison nor the message has to deal with Nothing.
         If cfg.DocumentElement.NamespaceURI & "" <> "http://www.ralrolor.com/schema/LFE.xsd" Then
            Throw New Exception("Invalid namespace " & cfg.DocumentElement.NamespaceURI)
         End If

         'read version
         Dim LFEHeaderRev As Integer = 0
         Dim CoeffTableRev As Integer = 0
         Dim ClsCoeff1, ClsCoeff2, ClsCoeff3, ClsCoeff4, ClsCoeff5 As Single
         Dim UnvCoeff1, UnvCoeff2, UnvCoeff3, UnvCoeff4, UnvCoeff5 As Single
         Dim Unv2Coeff1, Unv2Coeff2, Unv2Coeff3, Unv2Coeff4, Unv2Coeff5 As Single

         ' Element text is converted implicitly, so non-numeric text throws an invalid cast. Item
         ' returns Nothing for a missing element, so reading InnerText of an absent required
         ' element throws too.
         LFEHeaderRev = cfg.DocumentElement.Item("LFEHeaderRev").InnerText
         ' Only revision 1 of the header and of the coefficient table is accepted; anything else
         ' stops before any coefficient is read.
         If LFEHeaderRev <> 1 Then
            Throw New Exception("LFEHeaderRev " & LFEHeaderRev & " not supported")
         End If
         CoeffTableRev = cfg.DocumentElement.Item("CoefficientTableRev").InnerText
         If CoeffTableRev <> 1 Then
            Throw New Exception("CoefficientTableRev " & CoeffTableRev & " not supported")
         End If

         'read coefficient tables common to rev 1 and 2
         ClsCoeff1 = cfg.DocumentElement.Item("ClsCoefficient1").InnerText
         ClsCoeff2 = cfg.DocumentElement.Item("ClsCoefficient2").InnerText
         ClsCoeff3 = cfg.DocumentElement.Item("ClsCoefficient3").InnerText
         ClsCoeff4 = cfg.DocumentElement.Item("ClsCoefficient4").InnerText
         ClsCoeff5 = cfg.DocumentElement.Item("ClsCoefficient5").InnerText
         ' Values are parsed as Single, and any failure before the assignments below leaves all
         ' current coefficients untouched.
         UnvCoeff1 = cfg.DocumentElement.Item("UnvCoefficient1").InnerText
         UnvCoeff2 = cfg.DocumentElement.Item("UnvCoefficient2").InnerText
         UnvCoeff3 = cfg.DocumentElement.Item("UnvCoefficient3").InnerText
         UnvCoeff4 = cfg.DocumentElement.Item("UnvCoefficient4").InnerText
         UnvCoeff5 = cfg.DocumentElement.Item("UnvCoefficient5").InnerText

         'read any universal table 2 coefficients that exist
         Dim xnVFIConfigItem As XmlNode
         ' The second-table elements are optional; an absent one leaves its local at zero, the
         ' default for Single.
         xnVFIConfigItem = cfg.DocumentElement.Item("Unv2Coefficient1")
         If xnVFIConfigItem IsNot Nothing Then Unv2Coeff1 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = cfg.DocumentElement.Item("Unv2Coefficient2")
         If xnVFIConfigItem IsNot Nothing Then Unv2Coeff2 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = cfg.DocumentElement.Item("Unv2Coefficient3")
         If xnVFIConfigItem IsNot Nothing Then Unv2Coeff3 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = cfg.DocumentElement.Item("Unv2Coefficient4")
         If xnVFIConfigItem IsNot Nothing Then Unv2Coeff4 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = cfg.DocumentElement.Item("Unv2Coefficient5")
         If xnVFIConfigItem IsNot Nothing Then Unv2Coeff5 = xnVFIConfigItem.InnerText

         'only load when succesful
         ClsCoefficient1 = ClsCoeff1
         ' Each property setter stores its value and, if its table is the selected equation, also
         ' copies it into the engine. Every setter reads Equation, which throws if the engine
         ' reports a name other than the two recognised.
         ClsCoefficient2 = ClsCoeff2
         ClsCoefficient3 = ClsCoeff3
         ClsCoefficient4 = ClsCoeff4
         ClsCoefficient5 = ClsCoeff5

         UnvCoefficient1 = UnvCoeff1
         UnvCoefficient2 = UnvCoeff2
         UnvCoefficient3 = UnvCoeff3
         UnvCoefficient4 = UnvCoeff4
         UnvCoefficient5 = UnvCoeff5
      Catch ex As Exception
         ' Callers wrap this in their own "nothing loaded" message, so it is rethrown without
         ' adding context here.
         Throw ex
      End Try
   End Sub

   ''' <summary>
   ''' Loads a full saved configuration: equation, both coefficient tables, custom standard
   ''' conditions and every unit selection. It validates against the embedded schema, checks
   ''' namespace and revision, reads every element into locals, then assigns through the properties.
   ''' </summary>
   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Sub LoadConfigFile(ByVal Filename As String) Implements IFlowCalculator.LoadConfigFile
      Try
         '2011-12-16: load resource stream into parser and validate
         Dim VFIConfigXsdStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(My.Resources.VFIConfigXsd))
         Dim VFIConfigXsdReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(VFIConfigXsdStream)

         Dim oXmlDoc As New System.Xml.XmlDocument
         oXmlDoc.XmlResolver = Nothing
         oXmlDoc.Load(Filename)
         oXmlDoc.Schemas.Add(Nothing, VFIConfigXsdReader)
         oXmlDoc.Validate(Nothing)

         ' Appending an empty string lets a root with no namespace compare as empty rather than
         ' Nothing.
         If oXmlDoc.DocumentElement.NamespaceURI & "" <> "http://www.ralrolor.com/schema/VFIConfig.xsd" Then
            Throw New Exception("Invalid namespace " & oXmlDoc.DocumentElement.NamespaceURI)
         End If

         'read version
         Dim VFIConfigRev As Integer = 0
         ' The revision text must convert to 1; any other value stops loading before any setting
         ' is read.
         VFIConfigRev = oXmlDoc.DocumentElement.Item("VFIConfigRev").InnerText
         If VFIConfigRev <> 1 Then
            Throw New Exception("VFIConfigRev " & VFIConfigRev & " not supported")
         End If

         'read tags
         'we store everything here as a local variable until we've
         'read the entire file.
         Dim LclEquation As EEquation
         Dim LclClsCoeff1, LclClsCoeff2, LclClsCoeff3, LclClsCoeff4, LclClsCoeff5 As Single
         Dim LclUnvCoeff1, LclUnvCoeff2, LclUnvCoeff3, LclUnvCoeff4, LclUnvCoeff5 As Single
         Dim LclUnv2Coeff1, LclUnv2Coeff2, LclUnv2Coeff3, LclUnv2Coeff4, LclUnv2Coeff5 As Single
         Dim LclCustStdCondEn As Boolean
         Dim LclCustStdCondTemp As Single
         Dim LclCustStdCondPress As Single
         Dim LclFVolVolUnits As EVolumeUnits
         Dim LclFVolTimeUnits As ETimeUnits
         Dim LclFVolStdVolUnits As EVolumeUnits
         Dim LclFVolStdTimeUnits As ETimeUnits
         Dim LclFMassMassUnits As EMassUnits
         Dim LclFMassTimeUnits As ETimeUnits
         Dim LclPressAbsUnits As EPressureUnits
         Dim LclPressDifUnits As EPressureUnits
         Dim LclTemperatureUnits As ETemperatureUnits

         ' Enum locals take the element text by implicit conversion, so these elements must hold
         ' the numeric values SaveConfigFile writes, for example "1" for UNIVERSAL.
         LclEquation = oXmlDoc.DocumentElement.Item("Equation").InnerText
         LclClsCoeff1 = oXmlDoc.DocumentElement.Item("ClsCoefficient1").InnerText
         LclClsCoeff2 = oXmlDoc.DocumentElement.Item("ClsCoefficient2").InnerText
         LclClsCoeff3 = oXmlDoc.DocumentElement.Item("ClsCoefficient3").InnerText
         LclClsCoeff4 = oXmlDoc.DocumentElement.Item("ClsCoefficient4").InnerText
         LclClsCoeff5 = oXmlDoc.DocumentElement.Item("ClsCoefficient5").InnerText
         LclUnvCoeff1 = oXmlDoc.DocumentElement.Item("UnvCoefficient1").InnerText
         LclUnvCoeff2 = oXmlDoc.DocumentElement.Item("UnvCoefficient2").InnerText
         LclUnvCoeff3 = oXmlDoc.DocumentElement.Item("UnvCoefficient3").InnerText
         LclUnvCoeff4 = oXmlDoc.DocumentElement.Item("UnvCoefficient4").InnerText
         LclUnvCoeff5 = oXmlDoc.DocumentElement.Item("UnvCoefficient5").InnerText

         'read any universal table 2 coefficients that exist
         Dim xnVFIConfigItem As XmlNode
         ' The second universal table is optional in the file; each missing element leaves its
         ' local at zero.
         xnVFIConfigItem = oXmlDoc.DocumentElement.Item("Unv2Coefficient1")
         If xnVFIConfigItem IsNot Nothing Then LclUnv2Coeff1 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = oXmlDoc.DocumentElement.Item("Unv2Coefficient2")
         If xnVFIConfigItem IsNot Nothing Then LclUnv2Coeff2 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = oXmlDoc.DocumentElement.Item("Unv2Coefficient3")
         If xnVFIConfigItem IsNot Nothing Then LclUnv2Coeff3 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = oXmlDoc.DocumentElement.Item("Unv2Coefficient4")
         If xnVFIConfigItem IsNot Nothing Then LclUnv2Coeff4 = xnVFIConfigItem.InnerText
         xnVFIConfigItem = oXmlDoc.DocumentElement.Item("Unv2Coefficient5")
         If xnVFIConfigItem IsNot Nothing Then LclUnv2Coeff5 = xnVFIConfigItem.InnerText

         ' The text "true" or "false" converts to Boolean, and SaveConfigFile writes it in that
         ' lower-case form.
         LclCustStdCondEn = oXmlDoc.DocumentElement.Item("CustStdCondEnable").InnerText
         LclCustStdCondTemp = oXmlDoc.DocumentElement.Item("CustStdCondTemp").InnerText
         LclCustStdCondPress = oXmlDoc.DocumentElement.Item("CustStdCondPress").InnerText
         ' Unit elements hold integer enum values; for pressure these are this class's gapped
         ' EPressureUnits numbers, for example 28 for MILLIBAR, not the engine's own numbering.
         LclFVolVolUnits = oXmlDoc.DocumentElement.Item("FlowVolume_VolumeUnits").InnerText
         LclFVolTimeUnits = oXmlDoc.DocumentElement.Item("FlowVolume_TimeUnits").InnerText
         LclFVolStdVolUnits = oXmlDoc.DocumentElement.Item("FlowVolumeStd_VolumeUnits").InnerText
         LclFVolStdTimeUnits = oXmlDoc.DocumentElement.Item("FlowVolumeStd_TimeUnits").InnerText
         LclFMassMassUnits = oXmlDoc.DocumentElement.Item("FlowMass_MassUnits").InnerText
         LclFMassTimeUnits = oXmlDoc.DocumentElement.Item("FlowMass_TimeUnits").InnerText
         LclPressAbsUnits = oXmlDoc.DocumentElement.Item("PressureAbs_Units").InnerText
         LclPressDifUnits = oXmlDoc.DocumentElement.Item("PressureDif_Units").InnerText
         LclTemperatureUnits = oXmlDoc.DocumentElement.Item("Temperature_Units").InnerText

         'only load when succesful
         Equation = LclEquation
         ' Equation is set before the coefficients. Its setter first copies the old stored table
         ' into the engine, and the coefficient setters that follow overwrite those engine slots
         ' with the new values.
         ClsCoefficient1 = LclClsCoeff1
         ClsCoefficient2 = LclClsCoeff2
         ClsCoefficient3 = LclClsCoeff3
         ClsCoefficient4 = LclClsCoeff4
         ClsCoefficient5 = LclClsCoeff5
         UnvCoefficient1 = LclUnvCoeff1
         UnvCoefficient2 = LclUnvCoeff2
         UnvCoefficient3 = LclUnvCoeff3
         UnvCoefficient4 = LclUnvCoeff4
         UnvCoefficient5 = LclUnvCoeff5
         CustStdCondEnable = LclCustStdCondEn
         CustStdCondTemp = LclCustStdCondTemp
         CustStdCondPress = LclCustStdCondPress
         FlowVolume_VolumeUnits = LclFVolVolUnits
         FlowVolume_TimeUnits = LclFVolTimeUnits
         FlowVolumeStd_VolumeUnits = LclFVolStdVolUnits
         FlowVolumeStd_TimeUnits = LclFVolStdTimeUnits
         FlowMass_MassUnits = LclFMassMassUnits
         FlowMass_TimeUnits = LclFMassTimeUnits
         ' The unit setters also write to the bound device's sensors. If a sensor rejects a unit,
         ' the exception comes after the earlier assignments in this block have already been
         ' applied.
         PressureAbs_Units = LclPressAbsUnits
         PressureDif_Units = LclPressDifUnits
         Temperature_Units = LclTemperatureUnits

      Catch ex As Exception
         ' Every failure, from file access through schema, namespace, revision and conversion,
         ' surfaces under this one message with the cause as the inner exception.
         Throw New Exception("An error occurred while parsing the configuration file, nothing loaded.", ex)
      End Try
   End Sub

   ''' <summary>
   ''' Builds the configuration XML in memory from the current property values and validates it
   ''' against the same embedded schema that LoadConfigFile uses. The file is written only if
   ''' validation passes, so an invalid document is never saved.
   ''' </summary>
   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Sub SaveConfigFile(ByVal Filename As String) Implements IFlowCalculator.SaveConfigFile
      Try
         'create xmldoc version of file and save out
         Dim oXmlDoc As New System.Xml.XmlDocument
         ' Starts from a bare root element, and children are appended in the order the loader
         ' reads them, though the loader looks each one up by name.
         oXmlDoc.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><VFIConfig/>")

         'add required elements here
         Dim xnAttribute As XmlAttribute = oXmlDoc.CreateAttribute("xmlns")
         ' Puts the configuration namespace in the saved text, so when LoadConfigFile reads the
         ' file back, its root namespace check can match.
         xnAttribute.Value = "http://www.ralrolor.com/schema/VFIConfig.xsd"
         oXmlDoc.DocumentElement.SetAttributeNode(xnAttribute)
         ' The schemaLocation attribute is placed in the XML Schema instance namespace under the
         ' xsi prefix.
         xnAttribute = oXmlDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
         xnAttribute.Value = "http://www.ralrolor.com/schema/ VFIConfig.xsd"
         oXmlDoc.DocumentElement.SetAttributeNode(xnAttribute)
         Dim xnVFIConfigItem As XmlElement = oXmlDoc.CreateElement("VFIConfigRev")
         ' Revision 1 is the only value LoadConfigFile accepts.
         xnVFIConfigItem.InnerText = "1"
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'add xml elements here 

         'write Equation
         xnVFIConfigItem = oXmlDoc.CreateElement("Equation")
         ' Enums are written as integers to match the implicit conversions in LoadConfigFile.
         ' Reading Equation throws if the engine reports an unrecognised name, which aborts the
         ' save.
         xnVFIConfigItem.InnerText = CInt(Equation).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write classic coeffs
         xnVFIConfigItem = oXmlDoc.CreateElement("ClsCoefficient1")
         ' Only the classic and universal tables are written; no second-table elements are
         ' produced, and the loaders treat those as optional.
         xnVFIConfigItem.InnerText = ClsCoefficient1.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("ClsCoefficient2")
         xnVFIConfigItem.InnerText = ClsCoefficient2.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("ClsCoefficient3")
         xnVFIConfigItem.InnerText = ClsCoefficient3.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("ClsCoefficient4")
         xnVFIConfigItem.InnerText = ClsCoefficient4.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("ClsCoefficient5")
         xnVFIConfigItem.InnerText = ClsCoefficient5.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write universal table 1 coeffs
         xnVFIConfigItem = oXmlDoc.CreateElement("UnvCoefficient1")
         xnVFIConfigItem.InnerText = UnvCoefficient1.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("UnvCoefficient2")
         xnVFIConfigItem.InnerText = UnvCoefficient2.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("UnvCoefficient3")
         xnVFIConfigItem.InnerText = UnvCoefficient3.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("UnvCoefficient4")
         xnVFIConfigItem.InnerText = UnvCoefficient4.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("UnvCoefficient5")
         xnVFIConfigItem.InnerText = UnvCoefficient5.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write customer stdcond temp/pressure
         xnVFIConfigItem = oXmlDoc.CreateElement("CustStdCondEnable")
         ' Lower-cased so the text is "true" or "false", the form an XML Schema boolean accepts.
         xnVFIConfigItem.InnerText = CustStdCondEnable.ToString.ToLower
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("CustStdCondTemp")
         xnVFIConfigItem.InnerText = CustStdCondTemp.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)
         xnVFIConfigItem = oXmlDoc.CreateElement("CustStdCondPress")
         xnVFIConfigItem.InnerText = CustStdCondPress.ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write flowvolume_volumeunits
         xnVFIConfigItem = oXmlDoc.CreateElement("FlowVolume_VolumeUnits")
         xnVFIConfigItem.InnerText = CInt(FlowVolume_VolumeUnits).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write flowvolume_timeunits
         xnVFIConfigItem = oXmlDoc.CreateElement("FlowVolume_TimeUnits")
         xnVFIConfigItem.InnerText = CInt(FlowVolume_TimeUnits).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write flowvolumestd_volumeunits
         xnVFIConfigItem = oXmlDoc.CreateElement("FlowVolumeStd_VolumeUnits")
         xnVFIConfigItem.InnerText = CInt(FlowVolumeStd_VolumeUnits).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write flowvolumestd_timeunits
         xnVFIConfigItem = oXmlDoc.CreateElement("FlowVolumeStd_TimeUnits")
         xnVFIConfigItem.InnerText = CInt(FlowVolumeStd_TimeUnits).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write flowmass_massunits
         xnVFIConfigItem = oXmlDoc.CreateElement("FlowMass_MassUnits")
         xnVFIConfigItem.InnerText = CInt(FlowMass_MassUnits).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write flowmass_timeunits
         xnVFIConfigItem = oXmlDoc.CreateElement("FlowMass_TimeUnits")
         xnVFIConfigItem.InnerText = CInt(FlowMass_TimeUnits).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write pressureabs_units
         xnVFIConfigItem = oXmlDoc.CreateElement("PressureAbs_Units")
         ' Pressure units are saved in this class's numbering, so on load they pass through
         ' ConvPressVFIToSofo again before reaching the engine.
         xnVFIConfigItem.InnerText = CInt(PressureAbs_Units).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write pressuredif_units
         xnVFIConfigItem = oXmlDoc.CreateElement("PressureDif_Units")
         xnVFIConfigItem.InnerText = CInt(PressureDif_Units).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'write temperature_units
         xnVFIConfigItem = oXmlDoc.CreateElement("Temperature_Units")
         xnVFIConfigItem.InnerText = CInt(Temperature_Units).ToString
         oXmlDoc.DocumentElement.AppendChild(xnVFIConfigItem)

         'validate xml doc and save file
         Dim VFIConfigXsdStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(My.Resources.VFIConfigXsd))
         Dim VFIConfigXsdReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(VFIConfigXsdStream)
         ' The schema is attached only after the tree is complete; with no handler, Validate
         ' throws on the first violation and Save is skipped.
         oXmlDoc.Schemas.Add(Nothing, VFIConfigXsdReader)
         oXmlDoc.Validate(Nothing)
         ' Save overwrites an existing file of the same name.
         oXmlDoc.Save(Filename)

      Catch ex As Exception
         ' Errors from reading properties, validating and writing all surface under this message.
         Throw New Exception("An error occurred while building the configuration file.", ex)
      End Try
   End Sub
#End Region

#Region "public properties"

   ''' <summary>
   ''' Measured inputs pass straight through to the engine, in whatever units its pressure and
   ''' temperature unit settings currently hold; ReadMDT fills them from the sensors.
   ''' </summary>
   Public Property PressureAbs() As Single Implements IFlowCalculator.PressureAbs
      Get
         Return _sofo.PressureAbs
      End Get
      Set(ByVal value As Single)
         _sofo.PressureAbs = value
      End Set
   End Property
   Public Property PressureDif() As Single Implements IFlowCalculator.PressureDif
      Get
         Return _sofo.PressureDif
      End Get
      Set(ByVal value As Single)
         _sofo.PressureDif = value
      End Set
   End Property
   Public Property Temperature() As Single Implements IFlowCalculator.Temperature
      Get
         Return _sofo.Temperature
      End Get
      Set(ByVal value As Single)
         _sofo.Temperature = value
      End Set
   End Property
   Public Property RelHumidity() As Single Implements IFlowCalculator.RelHumidity
      Get
         Return _sofo.RelHumidity
      End Get
      Set(ByVal value As Single)
         _sofo.RelHumidity = value
      End Set
   End Property

   ''' <summary>
   ''' Results are read straight from the engine after Calculate has run on the current inputs.
   ''' </summary>
   Public ReadOnly Property FlowVolume() As Single Implements IFlowCalculator.FlowVolume
      Get
         Return _sofo.FlowVolume
      End Get
   End Property
   Public ReadOnly Property FlowVolumeStd() As Single Implements IFlowCalculator.FlowVolumeStd
      Get
         Return _sofo.FlowVolumeStd
      End Get
   End Property
   Public ReadOnly Property FlowMass() As Single Implements IFlowCalculator.FlowMass
      Get
         Return _sofo.FlowMass
      End Get
   End Property

   ''' <summary>
   ''' Fluid properties are also taken directly from the engine and are not stored in this class.
   ''' </summary>
   Public ReadOnly Property Density() As Single Implements IFlowCalculator.Density
      Get
         Return _sofo.Density
      End Get
   End Property
   Public ReadOnly Property Viscosity() As Single Implements IFlowCalculator.Viscosity
      Get
         Return _sofo.Viscosity
      End Get
   End Property

   ''' <summary>
   ''' The numeric values 0 and 1 are what the config file stores in its Equation element, so
   ''' renumbering them changes the meaning of saved files.
   ''' </summary>
   Public Enum EEquation
      CLASSIC = 0
      UNIVERSAL = 1
   End Enum
   Public Property Equation() As EEquation Implements IFlowCalculator.Equation
      Get
         ' The engine stores the equation as a name string. Only "Classical" and "Universal" are
         ' mapped and any other name throws, and every coefficient setter reads this getter, so it
         ' must succeed before coefficients can be set.
         If _sofo.Equation = "Classical" Then
            Return EEquation.CLASSIC
         ElseIf _sofo.Equation = "Universal" Then
            Return EEquation.UNIVERSAL
         Else
            Throw New Exception("Invalid flow equation type passed back from calculation engine: " &
                                _sofo.Equation)
         End If
      End Get
      Set(ByVal value As EEquation)
         ' Selecting an equation also copies that table's five stored coefficients into the
         ' engine's single set of slots. Example: switching to UNIVERSAL replaces engine
         ' Coefficient1 to 5 with UnvCoefficient1 to 5, while the classic values stay in their
         ' fields for a later switch back.
         If value = EEquation.CLASSIC Then
            _sofo.Equation = "Classical"
            'now make _sofo reflect the currently selected equation
            _sofo.Coefficient1 = ClsCoefficient1
            _sofo.Coefficient2 = ClsCoefficient2
            _sofo.Coefficient3 = ClsCoefficient3
            _sofo.Coefficient4 = ClsCoefficient4
            _sofo.Coefficient5 = ClsCoefficient5
         ElseIf value = EEquation.UNIVERSAL Then
            _sofo.Equation = "Universal"
            'now make _sofo reflect the currently selected equation
            _sofo.Coefficient1 = UnvCoefficient1
            _sofo.Coefficient2 = UnvCoefficient2
            _sofo.Coefficient3 = UnvCoefficient3
            _sofo.Coefficient4 = UnvCoefficient4
            _sofo.Coefficient5 = UnvCoefficient5
         Else
            ' Reached for an integer cast to EEquation outside 0 and 1; the engine's equation is
            ' left unchanged.
            Throw New Exception("Equation type " & value & " not valid")
         End If
      End Set
   End Property

   Public Property ClsCoefficient1() As Single Implements IFlowCalculator.ClsCoefficient1
      Get
         Return _ClsCoefficient1
      End Get
      Set(ByVal value As Single)
         _ClsCoefficient1 = value
         ' The value is always stored but reaches the engine only when its table is selected.
         ' Example: with CLASSIC selected, setting UnvCoefficient1 = 0.5 changes only
         ' _UnvCoefficient1, and the engine picks it up when Equation becomes UNIVERSAL.
         If Equation = EEquation.CLASSIC Then _sofo.Coefficient1 = value
      End Set
   End Property
   Public Property UnvCoefficient1() As Single Implements IFlowCalculator.UnvCoefficient1
      Get
         Return _UnvCoefficient1
      End Get
      Set(ByVal value As Single)
         _UnvCoefficient1 = value
         If Equation = EEquation.UNIVERSAL Then _sofo.Coefficient1 = value
      End Set
   End Property
   ''' <summary>
   ''' Coefficients 2 to 5 of both tables follow the same store-then-forward rule as coefficient 1.
   ''' </summary>
   Public Property ClsCoefficient2() As Single Implements IFlowCalculator.ClsCoefficient2
      Get
         Return _ClsCoefficient2
      End Get
      Set(ByVal value As Single)
         _ClsCoefficient2 = value
         If Equation = EEquation.CLASSIC Then _sofo.Coefficient2 = value
      End Set
   End Property
   Public Property UnvCoefficient2() As Single Implements IFlowCalculator.UnvCoefficient2
      Get
         Return _UnvCoefficient2
      End Get
      Set(ByVal value As Single)
         _UnvCoefficient2 = value
         If Equation = EEquation.UNIVERSAL Then _sofo.Coefficient2 = value
      End Set
   End Property
   Public Property ClsCoefficient3() As Single Implements IFlowCalculator.ClsCoefficient3
      Get
         Return _ClsCoefficient3
      End Get
      Set(ByVal value As Single)
         _ClsCoefficient3 = value
         If Equation = EEquation.CLASSIC Then _sofo.Coefficient3 = value
      End Set
   End Property
   Public Property UnvCoefficient3() As Single Implements IFlowCalculator.UnvCoefficient3
      Get
         Return _UnvCoefficient3
      End Get
      Set(ByVal value As Single)
         _UnvCoefficient3 = value
         If Equation = EEquation.UNIVERSAL Then _sofo.Coefficient3 = value
      End Set
   End Property
   Public Property ClsCoefficient4() As Single Implements IFlowCalculator.ClsCoefficient4
      Get
         Return _ClsCoefficient4
      End Get
      Set(ByVal value As Single)
         _ClsCoefficient4 = value
         If Equation = EEquation.CLASSIC Then _sofo.Coefficient4 = value
      End Set
   End Property
   Public Property UnvCoefficient4() As Single Implements IFlowCalculator.UnvCoefficient4
      Get
         Return _UnvCoefficient4
      End Get
      Set(ByVal value As Single)
         _UnvCoefficient4 = value
         If Equation = EEquation.UNIVERSAL Then _sofo.Coefficient4 = value
      End Set
   End Property
   Public Property ClsCoefficient5() As Single Implements IFlowCalculator.ClsCoefficient5
      Get
         Return _ClsCoefficient5
      End Get
      Set(ByVal value As Single)
         _ClsCoefficient5 = value
         If Equation = EEquation.CLASSIC Then _sofo.Coefficient5 = value
      End Set
   End Property
   Public Property UnvCoefficient5() As Single Implements IFlowCalculator.UnvCoefficient5
      Get
         Return _UnvCoefficient5
      End Get
      Set(ByVal value As Single)
         _UnvCoefficient5 = value
         If Equation = EEquation.UNIVERSAL Then _sofo.Coefficient5 = value
      End Set
   End Property

   ''' <summary>
   ''' Custom standard conditions are held only by the engine; the config methods save and load
   ''' enable, temperature and pressure as a group.
   ''' </summary>
   Public Property CustStdCondEnable() As Boolean Implements IFlowCalculator.CustStdCondEnable
      Get
         Return _sofo.CustStdCondEnable
      End Get
      Set(ByVal value As Boolean)
         _sofo.CustStdCondEnable = value
      End Set
   End Property
   Public Property CustStdCondTemp() As Single Implements IFlowCalculator.CustStdCondTemp
      Get
         Return _sofo.CustStdCondTemp
      End Get
      Set(ByVal value As Single)
         _sofo.CustStdCondTemp = value
      End Set
   End Property
   Public Property CustStdCondPress() As Single Implements IFlowCalculator.CustStdCondPress
      Get
         Return _sofo.CustStdCondPress
      End Get
      Set(ByVal value As Single)
         _sofo.CustStdCondPress = value
      End Set
   End Property

   ''' <summary>
   ''' These numbers are written to and read from the config file, so renumbering members changes
   ''' the meaning of saved files.
   ''' </summary>
   Public Enum EVolumeUnits
      LITERS = 0
      CUBIC_METERS = 1
      CUBIC_CENTIMETERS = 2
      CUBIC_FEET = 3
   End Enum
   ''' <summary>
   ''' One time enum serves volume, standard volume and mass flow.
   ''' </summary>
   Public Enum ETimeUnits
      PER_SECOND = 0
      PER_MINUTE = 1
      PER_HOUR = 2
   End Enum

   ''' <summary>
   ''' Flow unit selections go straight to the engine without translation, and unlike the pressure
   ''' and temperature units they are never sent to a sensor.
   ''' </summary>
   Public Property FlowVolume_VolumeUnits() As EVolumeUnits Implements IFlowCalculator.FlowVolume_VolumeUnits
      Get
         Return _sofo.FlowVolume_VolumeUnits
      End Get
      Set(ByVal value As EVolumeUnits)
         _sofo.FlowVolume_VolumeUnits = value
      End Set
   End Property
   Public Property FlowVolume_TimeUnits() As ETimeUnits Implements IFlowCalculator.FlowVolume_TimeUnits
      Get
         Return _sofo.FlowVolume_TimeUnits
      End Get
      Set(ByVal value As ETimeUnits)
         _sofo.FlowVolume_TimeUnits = value
      End Set
   End Property

   Public Property FlowVolumeStd_VolumeUnits() As EVolumeUnits Implements IFlowCalculator.FlowVolumeStd_VolumeUnits
      Get
         Return _sofo.FlowVolumeStd_VolumeUnits
      End Get
      Set(ByVal value As EVolumeUnits)
         _sofo.FlowVolumeStd_VolumeUnits = value
      End Set
   End Property
   Public Property FlowVolumeStd_TimeUnits() As ETimeUnits Implements IFlowCalculator.FlowVolumeStd_TimeUnits
      Get
         Return _sofo.FlowVolumeStd_TimeUnits
      End Get
      Set(ByVal value As ETimeUnits)
         _sofo.FlowVolumeStd_TimeUnits = value
      End Set
   End Property

   Public Enum EMassUnits
      POUNDS = 0
      KILOGRAMS = 1
      GRAMS = 2
   End Enum
   Public Property FlowMass_MassUnits() As EMassUnits Implements IFlowCalculator.FlowMass_MassUnits
      Get
         Return _sofo.FlowMass_MassUnits
      End Get
      Set(ByVal value As EMassUnits)
         _sofo.FlowMass_MassUnits = value
      End Set
   End Property
   Public Property FlowMass_TimeUnits() As ETimeUnits Implements IFlowCalculator.FlowMass_TimeUnits
      Get
         Return _sofo.FlowMass_TimeUnits
      End Get
      Set(ByVal value As ETimeUnits)
         _sofo.FlowMass_TimeUnits = value
      End Set
   End Property

   ''' <summary>
   ''' The values leave gaps between column groups and do not match the engine's numbering, so every
   ''' crossing between the two goes through the conversion functions below.
   ''' </summary>
   Public Enum EPressureUnits
      POUNDS_PER_SQUARE_INCH = 0
      'column 2
      INCHES_OF_WATER_AT_20_DEGREES_CELCIUS = 1
      INCHES_OF_WATER_AT_4_DEGREES_CELSIUS = 2
      INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT = 3
      'column 3
      MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS = 7
      MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS = 8
      MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT = 9
      'column 4
      CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS = 10
      CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS = 11
      CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT = 12
      'column 5
      INCHES_OF_MERCURY = 16
      'column 6
      CENTIMETERS_OF_MERCURY = 18
      'column 7
      MILLIMETERS_OF_MERCURY = 19
      'column 8
      KILOPASCALS = 25
      'column 9
      MILLIBAR = 28
   End Enum
   ''' <summary>
   ''' The engine's pressure codes carry no water reference temperature; that is held separately as
   ''' an ESofoTempRef.
   ''' </summary>
   Friend Enum ESofoPressureUnits
      SOFO_MILLIBAR = 0
      SOFO_KILOPASCALS = 1
      SOFO_POUNDS_PER_SQUARE_INCH = 2
      SOFO_INCHES_OF_MERCURY = 3
      SOFO_MILLIMETERS_OF_MERCURY = 4
      SOFO_CENTIMETERS_OF_MERCURY = 5
      SOFO_INCHES_OF_WATER = 6
      SOFO_MILLIMETERS_OF_WATER = 7
      SOFO_CENTIMETERS_OF_WATER = 8
   End Enum
   ''' <summary>
   ''' The reference temperature matters only for the water-column units; every other unit is stored
   ''' with AT_4_DEGREES_CELSIUS.
   ''' </summary>
   Friend Enum ESofoTempRef
      AT_4_DEGREES_CELSIUS = 0
      AT_20_DEGREES_CELSIUS = 1
      AT_60_DEGREES_FAHRENHEIT = 2
   End Enum

   Public Property PressureAbs_Units() As EPressureUnits Implements IFlowCalculator.PressureAbs_Units
      Get
         ' The getter recombines the engine's separate unit and reference values. Example: engine
         ' SOFO_INCHES_OF_WATER (6) with AT_60_DEGREES_FAHRENHEIT (2) returns
         ' INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT (3).
         Return ConvPressSofoToVFI(_sofo.PressureAbs_Units, _sofo.PressureAbs_UnitsTempRef)
      End Get
      Set(ByVal value As EPressureUnits)
         ' Both halves are written, unit first and then reference; for non-water units the
         ' reference becomes the 4 °C value, which the getter ignores for those units.
         _sofo.PressureAbs_Units = ConvPressVFIToSofo(value)
         _sofo.PressureAbs_UnitsTempRef = ConvPressVFIToSofoRef(value)

         ' With a device bound, the same unit is also pushed to the sensor so later measurements
         ' arrive in the engine's units; a sensor error is rewrapped.
         If Not _flowDevice Is Nothing And Not _sensAP Is Nothing Then
            Try
               _sensAP.Units = ConvPressVFItoMC(value)
            Catch ex As Exception
               Throw New Exception("Unable to set sensor units.", ex)
            End Try
         End If
      End Set
   End Property
   Public Property PressureDif_Units() As EPressureUnits Implements IFlowCalculator.PressureDif_Units
      Get
         Return ConvPressSofoToVFI(_sofo.PressureDif_Units, _sofo.PressureDif_UnitsTempRef)
      End Get
      Set(ByVal value As EPressureUnits)
         _sofo.PressureDif_Units = ConvPressVFIToSofo(value)
         _sofo.PressureDif_UnitsTempRef = ConvPressVFIToSofoRef(value)

         ' Same split and sensor write as PressureAbs_Units, aimed at the differential sensor.
         If Not _flowDevice Is Nothing And Not _sensDP Is Nothing Then
            Try
               _sensDP.Units = ConvPressVFItoMC(value)
            Catch ex As Exception
               Throw New Exception("Unable to set sensor units.", ex)
            End Try
         End If
      End Set
   End Property

   ''' <summary>
   ''' The numbering differs from the engine's: Fahrenheit is 0 here but 1 in ESofoTemperatureUnits,
   ''' so a direct cast would swap Celsius and Fahrenheit.
   ''' </summary>
   Public Enum ETemperatureUnits
      DEGREES_FAHRENHEIT = 0
      DEGREES_CELSIUS = 1
      KELVIN = 2
      DEGREES_RANKINE = 3
   End Enum
   Friend Enum ESofoTemperatureUnits
      SOFO_DEGREES_CELSIUS = 0
      SOFO_DEGREES_FAHRENHEIT = 1
      SOFO_KELVIN = 2
      SOFO_DEGREES_RANKINE = 3
   End Enum
   Public Property Temperature_Units() As ETemperatureUnits Implements IFlowCalculator.Temperature_Units
      Get
         Return ConvTempSofoToVFI(_sofo.Temperature_Units)
      End Get
      Set(ByVal value As ETemperatureUnits)
         ' Translated for the engine, and with a device bound also pushed to the temperature
         ' sensor through ConvTempVFItoMC.
         _sofo.Temperature_Units = ConvTempVFIToSofo(value)

         If Not _flowDevice Is Nothing And Not _sensT Is Nothing Then
            Try
               _sensT.Units = ConvTempVFItoMC(value)
            Catch ex As Exception
               Throw New Exception("Unable to set sensor units.", ex)
            End Try
         End If
      End Set
   End Property

#End Region

#Region " A.g.a.t.e units conversion functions "
   ''' <summary>
   ''' Combines the engine's unit and reference temperature into one EPressureUnits value. The
   ''' reference is consulted only for the three water-column units; mercury, pascal, bar and PSI
   ''' ignore it.
   ''' </summary>
   Friend Function ConvPressSofoToVFI(ByVal SofoPressureUnits As ESofoPressureUnits, ByVal SofoTempRef As ESofoTempRef) As EPressureUnits
      Select Case SofoPressureUnits
         Case ESofoPressureUnits.SOFO_KILOPASCALS
            Return EPressureUnits.KILOPASCALS
         Case ESofoPressureUnits.SOFO_MILLIBAR
            Return EPressureUnits.MILLIBAR
         Case ESofoPressureUnits.SOFO_POUNDS_PER_SQUARE_INCH
            Return EPressureUnits.POUNDS_PER_SQUARE_INCH
         Case ESofoPressureUnits.SOFO_CENTIMETERS_OF_MERCURY
            Return EPressureUnits.CENTIMETERS_OF_MERCURY
         Case ESofoPressureUnits.SOFO_INCHES_OF_MERCURY
            Return EPressureUnits.INCHES_OF_MERCURY
         Case ESofoPressureUnits.SOFO_MILLIMETERS_OF_MERCURY
            Return EPressureUnits.MILLIMETERS_OF_MERCURY

         Case ESofoPressureUnits.SOFO_CENTIMETERS_OF_WATER
            ' A reference matching none of the inner cases falls out of this Select and ends at
            ' the PSI catch-all below.
            Select Case SofoTempRef
               Case ESofoTempRef.AT_20_DEGREES_CELSIUS
                  Return EPressureUnits.CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
               Case ESofoTempRef.AT_4_DEGREES_CELSIUS
                  Return EPressureUnits.CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
               Case ESofoTempRef.AT_60_DEGREES_FAHRENHEIT
                  Return EPressureUnits.CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            End Select

         Case ESofoPressureUnits.SOFO_INCHES_OF_WATER
            Select Case SofoTempRef
               Case ESofoTempRef.AT_20_DEGREES_CELSIUS
                  Return EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS
               Case ESofoTempRef.AT_4_DEGREES_CELSIUS
                  Return EPressureUnits.INCHES_OF_WATER_AT_4_DEGREES_CELSIUS
               Case ESofoTempRef.AT_60_DEGREES_FAHRENHEIT
                  Return EPressureUnits.INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            End Select

         Case ESofoPressureUnits.SOFO_MILLIMETERS_OF_WATER
            Select Case SofoTempRef
               Case ESofoTempRef.AT_20_DEGREES_CELSIUS
                  Return EPressureUnits.MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
               Case ESofoTempRef.AT_4_DEGREES_CELSIUS
                  Return EPressureUnits.MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
               Case ESofoTempRef.AT_60_DEGREES_FAHRENHEIT
                  Return EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            End Select

      End Select

      'default catch all
      Return EPressureUnits.POUNDS_PER_SQUARE_INCH
   End Function
   ''' <summary>
   ''' Drops the reference temperature, so all three water variants of one length map to a single
   ''' engine code; for example CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS (11) becomes
   ''' SOFO_CENTIMETERS_OF_WATER (8). A value matching no Case returns the enum's zero value,
   ''' SOFO_MILLIBAR.
   ''' </summary>
   Friend Function ConvPressVFIToSofo(ByVal VFIPressureUnits As EPressureUnits) As ESofoPressureUnits
      Select Case VFIPressureUnits
         Case EPressureUnits.CENTIMETERS_OF_MERCURY
            Return ESofoPressureUnits.SOFO_CENTIMETERS_OF_MERCURY
         Case EPressureUnits.CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS,
         EPressureUnits.CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS,
         EPressureUnits.CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return ESofoPressureUnits.SOFO_CENTIMETERS_OF_WATER
         Case EPressureUnits.INCHES_OF_MERCURY
            Return ESofoPressureUnits.SOFO_INCHES_OF_MERCURY
         Case EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS,
         EPressureUnits.INCHES_OF_WATER_AT_4_DEGREES_CELSIUS,
         EPressureUnits.INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return ESofoPressureUnits.SOFO_INCHES_OF_WATER
         Case EPressureUnits.KILOPASCALS
            Return ESofoPressureUnits.SOFO_KILOPASCALS
         Case EPressureUnits.MILLIBAR
            Return ESofoPressureUnits.SOFO_MILLIBAR
         Case EPressureUnits.MILLIMETERS_OF_MERCURY
            Return ESofoPressureUnits.SOFO_MILLIMETERS_OF_MERCURY
         Case EPressureUnits.MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS,
         EPressureUnits.MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS,
         EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return ESofoPressureUnits.SOFO_MILLIMETERS_OF_WATER
         Case EPressureUnits.POUNDS_PER_SQUARE_INCH
            Return ESofoPressureUnits.SOFO_POUNDS_PER_SQUARE_INCH
      End Select
   End Function
   ''' <summary>
   ''' Supplies the reference half of the split; every non-water unit gets AT_4_DEGREES_CELSIUS,
   ''' which is also the zero value returned for an unmatched input.
   ''' </summary>
   Friend Function ConvPressVFIToSofoRef(ByVal VFIPressureUnits As EPressureUnits) As ESofoTempRef
      Select Case VFIPressureUnits
         Case EPressureUnits.CENTIMETERS_OF_MERCURY
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
            Return ESofoTempRef.AT_20_DEGREES_CELSIUS
         Case EPressureUnits.CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return ESofoTempRef.AT_60_DEGREES_FAHRENHEIT
         Case EPressureUnits.INCHES_OF_MERCURY
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS
            Return ESofoTempRef.AT_20_DEGREES_CELSIUS
         Case EPressureUnits.INCHES_OF_WATER_AT_4_DEGREES_CELSIUS
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return ESofoTempRef.AT_60_DEGREES_FAHRENHEIT
         Case EPressureUnits.KILOPASCALS
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.MILLIBAR
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.MILLIMETERS_OF_MERCURY
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
            Return ESofoTempRef.AT_20_DEGREES_CELSIUS
         Case EPressureUnits.MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
         Case EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return ESofoTempRef.AT_60_DEGREES_FAHRENHEIT
         Case EPressureUnits.POUNDS_PER_SQUARE_INCH
            Return ESofoTempRef.AT_4_DEGREES_CELSIUS
      End Select
   End Function
   ''' <summary>
   ''' One-to-one translation between the two temperature numberings; an unmatched value returns
   ''' zero, which is DEGREES_FAHRENHEIT in this class's enum.
   ''' </summary>
   Friend Function ConvTempSofoToVFI(ByVal SofoTemperatureUnits As ESofoTemperatureUnits) As ETemperatureUnits
      Select Case SofoTemperatureUnits
         Case ESofoTemperatureUnits.SOFO_DEGREES_CELSIUS
            Return ETemperatureUnits.DEGREES_CELSIUS
         Case ESofoTemperatureUnits.SOFO_DEGREES_FAHRENHEIT
            Return ETemperatureUnits.DEGREES_FAHRENHEIT
         Case ESofoTemperatureUnits.SOFO_KELVIN
            Return ETemperatureUnits.KELVIN
         Case ESofoTemperatureUnits.SOFO_DEGREES_RANKINE
            Return ETemperatureUnits.DEGREES_RANKINE
      End Select
   End Function
   ''' <summary>
   ''' Inverse of ConvTempSofoToVFI: KELVIN (2) maps to SOFO_KELVIN (2), but DEGREES_CELSIUS (1)
   ''' maps to SOFO_DEGREES_CELSIUS (0).
   ''' </summary>
   Friend Function ConvTempVFIToSofo(ByVal VFITemperatureUnits As ETemperatureUnits) As ESofoTemperatureUnits
      Select Case VFITemperatureUnits
         Case ETemperatureUnits.DEGREES_CELSIUS
            Return ESofoTemperatureUnits.SOFO_DEGREES_CELSIUS
         Case ETemperatureUnits.DEGREES_FAHRENHEIT
            Return ESofoTemperatureUnits.SOFO_DEGREES_FAHRENHEIT
         Case ETemperatureUnits.KELVIN
            Return ESofoTemperatureUnits.SOFO_KELVIN
         Case ETemperatureUnits.DEGREES_RANKINE
            Return ESofoTemperatureUnits.SOFO_DEGREES_RANKINE
      End Select
   End Function
#End Region

#Region "NIST conversion functions"
   ''' <summary>
   ''' Translates a sensor unit into this class's pressure enum. Any sensor unit outside these
   ''' fifteen throws, which aborts construction in the device constructor.
   ''' </summary>
   Friend Function ConvPressMCtoVFI(ByVal MCPressureUnits As CSensor.EUnits) As EPressureUnits
      Select Case MCPressureUnits
         Case CSensor.EUnits.PRESSURE_PSI
            Return EPressureUnits.POUNDS_PER_SQUARE_INCH
         Case CSensor.EUnits.PRESSURE_inW20C
            Return EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS
         Case CSensor.EUnits.PRESSURE_inW4C
            Return EPressureUnits.INCHES_OF_WATER_AT_4_DEGREES_CELSIUS
         Case CSensor.EUnits.PRESSURE_inW60F
            Return EPressureUnits.INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT
         Case CSensor.EUnits.PRESSURE_mmW20C
            Return EPressureUnits.MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
         Case CSensor.EUnits.PRESSURE_mmW4C
            Return EPressureUnits.MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
         Case CSensor.EUnits.PRESSURE_mmW60F
            Return EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
         Case CSensor.EUnits.PRESSURE_cmW20C
            Return EPressureUnits.CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
         Case CSensor.EUnits.PRESSURE_cmW4C
            Return EPressureUnits.CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
         Case CSensor.EUnits.PRESSURE_cmW60F
            Return EPressureUnits.CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
         Case CSensor.EUnits.PRESSURE_inHg0C
            Return EPressureUnits.INCHES_OF_MERCURY
         Case CSensor.EUnits.PRESSURE_cmHg0C
            Return EPressureUnits.CENTIMETERS_OF_MERCURY
         Case CSensor.EUnits.PRESSURE_mmHg0C
            Return EPressureUnits.MILLIMETERS_OF_MERCURY
         Case CSensor.EUnits.PRESSURE_kPa
            Return EPressureUnits.KILOPASCALS
         Case CSensor.EUnits.PRESSURE_mBar
            Return EPressureUnits.MILLIBAR
         ' Sensor units with no counterpart here are rejected instead of being mapped to a
         ' default.
         Case Else
            Throw New Exception("Unit " & MCPressureUnits.ToString & " is not a valid VFI pressure unit")
      End Select
   End Function
   ''' <summary>
   ''' Inverse of ConvPressMCtoVFI, used by the pressure units setters when a device is bound; an
   ''' enum value outside the fifteen listed throws before the sensor is touched.
   ''' </summary>
   Friend Function ConvPressVFItoMC(ByVal VFIPressureUnits As EPressureUnits) As CSensor.EUnits
      Select Case VFIPressureUnits
         Case EPressureUnits.POUNDS_PER_SQUARE_INCH
            Return CSensor.EUnits.PRESSURE_PSI
         Case EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS
            Return CSensor.EUnits.PRESSURE_inW20C
         Case EPressureUnits.INCHES_OF_WATER_AT_4_DEGREES_CELSIUS
            Return CSensor.EUnits.PRESSURE_inW4C
         Case EPressureUnits.INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return CSensor.EUnits.PRESSURE_inW60F
         Case EPressureUnits.MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
            Return CSensor.EUnits.PRESSURE_mmW20C
         Case EPressureUnits.MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
            Return CSensor.EUnits.PRESSURE_mmW4C
         Case EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return CSensor.EUnits.PRESSURE_mmW60F
         Case EPressureUnits.CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS
            Return CSensor.EUnits.PRESSURE_cmW20C
         Case EPressureUnits.CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS
            Return CSensor.EUnits.PRESSURE_cmW4C
         Case EPressureUnits.CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
            Return CSensor.EUnits.PRESSURE_cmW60F
         Case EPressureUnits.INCHES_OF_MERCURY
            Return CSensor.EUnits.PRESSURE_inHg0C
         Case EPressureUnits.CENTIMETERS_OF_MERCURY
            Return CSensor.EUnits.PRESSURE_cmHg0C
         Case EPressureUnits.MILLIMETERS_OF_MERCURY
            Return CSensor.EUnits.PRESSURE_mmHg0C
         Case EPressureUnits.KILOPASCALS
            Return CSensor.EUnits.PRESSURE_kPa
         Case EPressureUnits.MILLIBAR
            Return CSensor.EUnits.PRESSURE_mBar
         Case Else
            Throw New Exception("Unit " & VFIPressureUnits.ToString & " is not a valid VFI pressure unit")
      End Select
   End Function

   ''' <summary>
   ''' The temperature sensor reports its units as CSensor.EUnits members, and this function maps
   ''' four of them to the four temperature units. It must stay the exact inverse of
   ''' ConvTempVFItoMC, and every other member, including PRESSURE_ftW20C, throws.
   ''' </summary>
   Friend Function ConvTempMCtoVFI(ByVal MCTemperatureUnits As CSensor.EUnits) As ETemperatureUnits
      Select Case MCTemperatureUnits
         Case CSensor.EUnits.PRESSURE_inW20C
            Return ETemperatureUnits.DEGREES_CELSIUS
         Case CSensor.EUnits.PRESSURE_PSI
            Return ETemperatureUnits.DEGREES_FAHRENHEIT
         Case CSensor.EUnits.PRESSURE_inW4C
            Return ETemperatureUnits.KELVIN
         Case CSensor.EUnits.PRESSURE_inW60F
            Return ETemperatureUnits.DEGREES_RANKINE
         Case CSensor.EUnits.PRESSURE_ftW20C
            Throw New Exception("Unit " & CSensor.EUnits.PRESSURE_ftW20C.ToString & " is not a valid VFI temperature unit")
         Case Else
            Throw New Exception("Unit " & MCTemperatureUnits.ToString & " is not a valid VFI temperature unit")
      End Select
   End Function
   ''' <summary>
   ''' Inverse of ConvTempMCtoVFI; for example KELVIN is sent to the sensor as PRESSURE_inW4C, which
   ''' ConvTempMCtoVFI maps back to KELVIN.
   ''' </summary>
   Friend Function ConvTempVFItoMC(ByVal VFITemperatureUnits As ETemperatureUnits) As CSensor.EUnits
      Select Case VFITemperatureUnits
         Case ETemperatureUnits.DEGREES_CELSIUS
            Return CSensor.EUnits.PRESSURE_inW20C
         Case ETemperatureUnits.DEGREES_FAHRENHEIT
            Return CSensor.EUnits.PRESSURE_PSI
         Case ETemperatureUnits.KELVIN
            Return CSensor.EUnits.PRESSURE_inW4C
         Case ETemperatureUnits.DEGREES_RANKINE
            Return CSensor.EUnits.PRESSURE_inW60F
         Case Else
            Throw New Exception("Unit " & VFITemperatureUnits.ToString & " is not a valid VFI temperature unit")
      End Select
   End Function
#End Region

End Class
End Namespace
