Imports Ralrolor.VFI
Imports Xunit

''' <summary>
''' FlowCalculator built on the MDT500 stand-in's device (DP 4 inW20C on EPI channel 1, absolute
''' 14.62 psi on EPI channel 2, 21.7 degC on ERI channel 1, MCU temperatures on channel 4 of each;
''' LFE coefficients classical 0, 6.2512, -0.01184, 0, 0 and universal 1137.4, -213500, 0, 0, 0).
''' </summary>
<Collection("MDT500")>
Public Class FlowCalculatorDeviceTests

    ''' <summary>
    ''' Supplied by xUnit through the MDT500 collection, so every test here drives the same device,
    ''' and any setting a test changes on it stays unless the test restores it.
    ''' </summary>
    Private ReadOnly f As MDT500Fixture

    Public Sub New(ByVal fixture As MDT500Fixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' Passes when actual is within 0.01% of expected either way: for 4.0 the range is 3.9996 to
    ''' 4.0004. An expected value of 0 collapses the range to exactly 0.
    ''' </summary>
    Private Shared Sub Near(ByVal expected As Double, ByVal actual As Double)
        Assert.InRange(actual, expected - Math.Abs(expected) * 0.0001, expected + Math.Abs(expected) * 0.0001)
    End Sub

    <Fact>
    Public Sub BuiltOnTheDevicePicksItsSensorsUnitsAndCoefficients()
        Dim fc As New FlowCalculator(f.Device)

        ' Construction only picks the sensors, units and coefficients; the three readings asserted
        ' below are filled in by this call.
        fc.ReadMDT()

        Near(4.0, fc.PressureDif)
        Near(14.62, fc.PressureAbs)
        Near(21.7, fc.Temperature)
        Assert.Equal(FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS, fc.PressureDif_Units)
        Assert.Equal(FlowCalculator.EPressureUnits.POUNDS_PER_SQUARE_INCH, fc.PressureAbs_Units)
        Assert.Equal(FlowCalculator.ETemperatureUnits.DEGREES_CELSIUS, fc.Temperature_Units)
        ' Single arrays are compared element by element with exact equality, so the coefficients
        ' must come from the device unchanged, not rounded or rescaled.
        Assert.Equal({0.0F, 6.2512F, -0.01184F, 0.0F, 0.0F}, {fc.ClsCoefficient1, fc.ClsCoefficient2, fc.ClsCoefficient3, fc.ClsCoefficient4, fc.ClsCoefficient5})
        Assert.Equal({1137.4F, -213500.0F, 0.0F, 0.0F, 0.0F}, {fc.UnvCoefficient1, fc.UnvCoefficient2, fc.UnvCoefficient3, fc.UnvCoefficient4, fc.UnvCoefficient5})
    End Sub

    <Fact>
    Public Sub UnitsSetThroughItReachTheSensors()
        Dim fc As New FlowCalculator(f.Device)
        ' The com-bridge module's channel 1 sensor and the first ERI simulation module's channel 1
        ' sensor, read directly to show that the unit changes land on the device itself.
        Dim dp As CSensor = f.Device.ComBridgeModule.SSensor(CSensor.ECMSChannel.CHANNEL_1)
        Dim t As CSensor = f.Device.SelectModules(CModule.EModuleClass.MEASUREMENT_SIMULATION, CModule.EModuleType.MEAS_ERI)(0).SSensor(CSensor.ECMSChannel.CHANNEL_1)
        ' The Finally puts the original units back because they are written to the shared device
        ' and would otherwise change the readings other tests expect.
        Try
            fc.PressureDif_Units = FlowCalculator.EPressureUnits.KILOPASCALS
            fc.Temperature_Units = FlowCalculator.ETemperatureUnits.KELVIN

            Assert.Equal(CSensor.EUnits.PRESSURE_kPa, dp.Units)
            Assert.Equal(CSensor.EUnits.TEMPERATURE_Kelvin, t.Units)
            fc.ReadMDT()
            ' The device's differential pressure in kPa: 4 × about 0.2486408 = 0.9945631.
            Near(0.9945631, fc.PressureDif)      ' 4 inW20C
            ' Kelvin is Celsius plus 273.15: 21.7 + 273.15 = 294.85.
            Near(294.85, fc.Temperature)         ' 21.7 degC
        Finally
            fc.PressureDif_Units = FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS
            fc.Temperature_Units = FlowCalculator.ETemperatureUnits.DEGREES_CELSIUS
        End Try
    End Sub

End Class

''' <summary>The handheld stand-in links a fixed port name, so this runs when nothing else does.</summary>
<CollectionDefinition("Handheld alone", DisableParallelization:=True)>
Public Class HandheldAloneCollection
End Class

<Collection("Handheld alone")>
Public Class FlowCalculatorNotMdtTests
    Implements IClassFixture(Of HandheldFixture)

    ''' <summary>
    ''' One fixture for this class, created before its first test and disposed after its last.
    ''' </summary>
    Private ReadOnly h As HandheldFixture

    Public Sub New(ByVal fixture As HandheldFixture)
        h = fixture
    End Sub

    <Fact>
    Public Sub DeviceThatIsNotAnMdtIsRefused()
        ' Construction itself throws, so no calculator is left to clean up; the outer message is
        ' generic and the reason is carried in InnerException.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New FlowCalculator(h.Device))

        Assert.Equal("An error occured while identifying MDT devices.", ex.Message)
        Assert.Equal("MDTDevice not identified as a MDT series product", ex.InnerException.Message)
    End Sub

End Class
