Imports System.IO
Imports Ralrolor.VFI
Imports Xunit

''' <summary>FlowCalculator jobs that need no device: configuration files, LFE files, Calculate.</summary>
Public Class FlowCalculatorTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID-named folder for each instance. xUnit makes a new instance for each test, so every
    ''' test writes into its own folder, and Dispose deletes that folder with all its contents.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "flowcalc-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub ConfigSavedAndLoadedBackWithEveryValue()
        ' Every setting gets a value away from a fresh calculator's defaults, so a field that
        ' SaveConfigFile or LoadConfigFile drops shows up as a mismatch and cannot pass by
        ' matching a default.
        Dim a As New FlowCalculator()
        a.Equation = FlowCalculator.EEquation.CLASSIC
        a.ClsCoefficient1 = 1.5F : a.ClsCoefficient2 = -0.25F : a.ClsCoefficient3 = 0.003F : a.ClsCoefficient4 = -0.000035F : a.ClsCoefficient5 = 12.75F
        a.UnvCoefficient1 = 3000 : a.UnvCoefficient2 = -20000 : a.UnvCoefficient3 = 0.5F : a.UnvCoefficient4 = 4.25F : a.UnvCoefficient5 = -7
        a.CustStdCondEnable = True : a.CustStdCondTemp = 60 : a.CustStdCondPress = 14.5F
        a.FlowVolume_VolumeUnits = FlowCalculator.EVolumeUnits.LITERS : a.FlowVolume_TimeUnits = FlowCalculator.ETimeUnits.PER_HOUR
        a.FlowVolumeStd_VolumeUnits = FlowCalculator.EVolumeUnits.CUBIC_METERS : a.FlowVolumeStd_TimeUnits = FlowCalculator.ETimeUnits.PER_SECOND
        a.FlowMass_MassUnits = FlowCalculator.EMassUnits.GRAMS : a.FlowMass_TimeUnits = FlowCalculator.ETimeUnits.PER_HOUR
        a.PressureAbs_Units = FlowCalculator.EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT
        a.PressureDif_Units = FlowCalculator.EPressureUnits.CENTIMETERS_OF_MERCURY
        a.Temperature_Units = FlowCalculator.ETemperatureUnits.KELVIN
        Dim file As String = Path.Combine(_dir, "config.xml")

        a.SaveConfigFile(file)
        ' b starts fresh, so its values can come only from LoadConfigFile reading the file a
        ' wrote.
        Dim b As New FlowCalculator()
        b.LoadConfigFile(file)

        Assert.Equal(a.Equation, b.Equation)
        Assert.Equal({a.ClsCoefficient1, a.ClsCoefficient2, a.ClsCoefficient3, a.ClsCoefficient4, a.ClsCoefficient5},
                     {b.ClsCoefficient1, b.ClsCoefficient2, b.ClsCoefficient3, b.ClsCoefficient4, b.ClsCoefficient5})
        Assert.Equal({a.UnvCoefficient1, a.UnvCoefficient2, a.UnvCoefficient3, a.UnvCoefficient4, a.UnvCoefficient5},
                     {b.UnvCoefficient1, b.UnvCoefficient2, b.UnvCoefficient3, b.UnvCoefficient4, b.UnvCoefficient5})
        Assert.True(b.CustStdCondEnable)
        ' 60 and 14.5 are exactly representable as Single, so exact equality holds after the round
        ' trip through the file's text.
        Assert.Equal(60.0F, b.CustStdCondTemp)
        Assert.Equal(14.5F, b.CustStdCondPress)
        Assert.Equal(a.FlowVolume_VolumeUnits, b.FlowVolume_VolumeUnits)
        Assert.Equal(a.FlowVolume_TimeUnits, b.FlowVolume_TimeUnits)
        Assert.Equal(a.FlowVolumeStd_VolumeUnits, b.FlowVolumeStd_VolumeUnits)
        Assert.Equal(a.FlowVolumeStd_TimeUnits, b.FlowVolumeStd_TimeUnits)
        Assert.Equal(a.FlowMass_MassUnits, b.FlowMass_MassUnits)
        Assert.Equal(a.FlowMass_TimeUnits, b.FlowMass_TimeUnits)
        Assert.Equal(a.PressureAbs_Units, b.PressureAbs_Units)
        Assert.Equal(a.PressureDif_Units, b.PressureDif_Units)
        Assert.Equal(a.Temperature_Units, b.Temperature_Units)
    End Sub

    <Fact>
    Public Sub ConfigThatBreaksTheSchemaIsRefusedAndNothingLoaded()
        Dim a As New FlowCalculator()
        a.Equation = FlowCalculator.EEquation.CLASSIC
        a.ClsCoefficient1 = 2
        Dim file As String = Path.Combine(_dir, "config.xml")
        ' The file is saved valid first, so the only thing wrong with it is the element added
        ' below.
        a.SaveConfigFile(file)
        ' Every value is still readable, but an element the schema does not declare is added.
        Dim doc As New Xml.XmlDocument()
        doc.Load(file)
        ' The element is created in the root's own namespace, so the failure comes from the schema
        ' not declaring Colour, not from a foreign namespace.
        doc.DocumentElement.AppendChild(doc.CreateElement("Colour", doc.DocumentElement.NamespaceURI)).InnerText = "red"
        doc.Save(file)

        Dim b As New FlowCalculator()
        ' The loader reports the failure wrapped, with the schema validation error as its
        ' InnerException.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() b.LoadConfigFile(file))

        Assert.IsAssignableFrom(Of Xml.Schema.XmlSchemaException)(ex.InnerException)
        ' Nothing partial is applied: b keeps UNIVERSAL and a ClsCoefficient1 of 0, not the
        ' CLASSIC and 2 that the file holds.
        Assert.Equal(FlowCalculator.EEquation.UNIVERSAL, b.Equation)
        Assert.Equal(0.0F, b.ClsCoefficient1)
    End Sub

    <Fact>
    Public Sub LfeFileLoadsBothCoefficientTables()
        Dim file As String = Path.Combine(_dir, "lfe.xml")
        ' A complete LFE document, header fields included, with five coefficients in each table
        ' and counts of 5 to match. The values mix fractions, a negative exponent and zeros to
        ' exercise parsing.
        System.IO.File.WriteAllText(file,
            "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<LFE xmlns=""http://www.ralrolor.com/schema/LFE.xsd"">" &
            "<LFEHeaderRev>1</LFEHeaderRev><CoefficientTableRev>1</CoefficientTableRev><HardwareRev>1</HardwareRev>" &
            "<LFESerialNumber>LFE-0001</LFESerialNumber><LFEModelNumber>50MH10-2</LFEModelNumber>" &
            "<CalibrationDate>2011-12-16</CalibrationDate><CalibrationFileName>CAL0001</CalibrationFileName>" &
            "<MDTSerialNumber>MDT-0001</MDTSerialNumber><FlowStandardSerialNumber>FS-0001</FlowStandardSerialNumber>" &
            "<ClsCoefficientCount>5</ClsCoefficientCount><ClsCoefficient1>0.5</ClsCoefficient1><ClsCoefficient2>2</ClsCoefficient2>" &
            "<ClsCoefficient3>0.1</ClsCoefficient3><ClsCoefficient4>-3.5E-05</ClsCoefficient4><ClsCoefficient5>0</ClsCoefficient5>" &
            "<UnvCoefficientCount>5</UnvCoefficientCount><UnvCoefficient1>3000</UnvCoefficient1><UnvCoefficient2>-20000</UnvCoefficient2>" &
            "<UnvCoefficient3>1.25</UnvCoefficient3><UnvCoefficient4>0</UnvCoefficient4><UnvCoefficient5>-7</UnvCoefficient5>" &
            "</LFE>")
        Dim fc As New FlowCalculator()

        fc.LoadLFEFile(file)

        ' The text -3.5E-05 must parse to the same Single as the literal -0.000035F, and each
        ' table must land in its own five properties.
        Assert.Equal({0.5F, 2.0F, 0.1F, -0.000035F, 0.0F}, {fc.ClsCoefficient1, fc.ClsCoefficient2, fc.ClsCoefficient3, fc.ClsCoefficient4, fc.ClsCoefficient5})
        Assert.Equal({3000.0F, -20000.0F, 1.25F, 0.0F, -7.0F}, {fc.UnvCoefficient1, fc.UnvCoefficient2, fc.UnvCoefficient3, fc.UnvCoefficient4, fc.UnvCoefficient5})
    End Sub

    <Fact>
    Public Sub CalculateLeavesTheOutputsAsTheyWere()
        ' Calculate hands the engine a placeholder token that the engine's check refuses.
        Dim fc As New FlowCalculator()
        ' A completed calculation would turn these nonzero inputs into nonzero outputs, so zeros
        ' afterward show that no result was written.
        fc.PressureAbs = 14.7F : fc.PressureDif = 4 : fc.Temperature = 70 : fc.UnvCoefficient1 = 3000

        fc.Calculate()

        ' All five outputs still hold the 0 that a new calculator starts with.
        Assert.Equal({0.0F, 0.0F, 0.0F, 0.0F, 0.0F}, {fc.FlowVolume, fc.FlowVolumeStd, fc.FlowMass, fc.Density, fc.Viscosity})
    End Sub

End Class
