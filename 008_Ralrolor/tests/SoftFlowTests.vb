Imports Ralrolor.VFI
Imports Xunit

''' <summary>
''' The calculation steps that SoftFlow.Calculate runs once its validation-token check has passed.
''' That check is never passed here: each test starts behind it, at one of the steps. Expected
''' values are worked out from the formulas in the code (Sutherland viscosity, moist-air density,
''' RH viscosity correction, classical and universal equations, unit factors).
''' </summary>
Public Class SoftFlowTests

    Private Shared Sub Near(ByVal expected As Double, ByVal actual As Double)
        Dim tol As Double = Math.Abs(expected) * 0.0001
        Assert.InRange(actual, expected - tol, expected + tol)
    End Sub

    <Fact>
    Public Sub ReadingsConvertToPsiaInchesOfWaterAt4CAndFahrenheit()
        Dim s As New SoftFlow()
        s.PressureAbs_Units = 1                                   ' kPa
        s.PressureDif_Units = 6 : s.PressureDif_UnitsTempRef = 1  ' inH2O @ 20 °C
        s.Temperature_Units = 2                                   ' K

        ' 101.325 kPa is one atmosphere, 14.696 psia; 1 inH2O@20°C is 0.9982323 inH2O@4°C;
        ' 300 K is 300 * 1.8 - 459.67 = 80.33 °F.
        Near(14.69594, 101.325 * s.ConvertPressureUnits(s.glb_strPressUnits, "PSIA"))
        Near(9.982323, 10 * s.ConvertPressureUnits(s.glb_strdPUnits, "INH2O@4C"))
        Near(80.33, s.UserTempToStandardTemp(300))
        ' A water column written with no temperature converts as at 20 °C, as source and as target.
        Assert.Equal(s.ConvertPressureUnits("INH2O@20C", "PSIA"), s.ConvertPressureUnits("INH2O", "PSIA"))
    End Sub

    <Fact>
    Public Sub AirPropertiesAtTheBaseConditions()
        Dim s As New SoftFlow()
        s.glb_sStdPress = 15 : s.glb_sStdTemp = 60

        s.CalculateGasProperties("AIR")

        ' 60 °F = 288.71 K: 14.58 * T^1.5 / (110.4 + T); density 15 * 144 / (519.67 * 1718 * CpaFact) * 32.17405.
        Near(179.20597, s.glb_sVisc_Std)
        Near(0.07787285, s.glb_FluidData.glb_sFldRefDens)
    End Sub

    ''' <summary>Air at 12 psia, 100 °F, 50 % RH and 4 inH2O@4°C, referred to 14.696 psia and 70 °F.</summary>
    Private Shared Function FlowingAir() As SoftFlow
        Dim s As New SoftFlow()
        s.glb_sStdPress = SoftFlow.conStdPress : s.glb_sStdTemp = SoftFlow.conStdTempF
        s.CalculateGasProperties("AIR")
        s.glb_APValue = 12 : s.glb_TDegF = 100 : s.glb_RH = 50 : s.glb_DPValue = 4
        s.FlowVolume_VolumeUnits = 0 : s.FlowVolume_TimeUnits = 1          ' liters/min.
        s.FlowVolumeStd_VolumeUnits = 3 : s.FlowVolumeStd_TimeUnits = 2    ' cuFt/hr.
        s.FlowMass_MassUnits = 1 : s.FlowMass_TimeUnits = 1                ' Kg/min.
        Return s
    End Function

    <Fact>
    Public Sub ClassicalEquationGivesActualStandardAndMassFlow()
        Dim s As SoftFlow = FlowingAir()
        s.Equation = "Classical"
        s.Coefficient1 = 0.5 : s.Coefficient2 = 2 : s.Coefficient3 = 0.1

        s.CalcFlow()

        ' curve 0.5 + 2*4 + 0.1*16 = 10.1 cfm, scaled by 181.8718 / (189.72594 * RH factor 0.99599971).
        Near(0.05697140, s.Density)
        Near(188.96698, s.Viscosity)
        Near(9.7207732 * 28.316, s.FlowVolume)
        Near(7.3989344 * 60, s.FlowVolumeStd)
        Near(0.25119463, s.FlowMass)
    End Sub

    <Fact>
    Public Sub UniversalEquationUsesWetViscosityAndFlowingDensity()
        Dim s As SoftFlow = FlowingAir()
        s.Equation = "Universal"
        s.Coefficient1 = 3000 : s.Coefficient2 = -20000

        s.CalcFlow()

        ' PR = 0.0569714 * 4 / 188.96698^2; ACFM = (3000 - 20000 * PR) * 4 / 188.96698.
        Near(63.500456 * 28.316, s.FlowVolume)
        Near(48.333162 * 60, s.FlowVolumeStd)
    End Sub

End Class
