' The library's example: opens the serial port named on the command line, finds the devices on it,
' prints each device with its modules and sensors and reads every sensor, runs the flow calculator on
' it (reads the MDT, saves and loads back a configuration, calls Calculate), changes a unit and a
' sensor name, zeros the differential pressure and prints the device's LFE calibration.
' Usage: RalrolorExample PORT   (run it with LD_PRELOAD=stubs/serial/libptyshim.so on a stand-in
' port, see stubs/MDT500/start.sh)
Imports Ralrolor

Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: RalrolorExample PORT")
            Return 2
        End If

        Dim comm As New Communicator
        comm.PortOpen(args(0), 115200)
        Try
            comm.FindDevices()
            For Each dev As CDevice In comm.Devices
                Console.WriteLine("Device {0} ""{1}"", stack S/N {2}, firmware suite {3}", dev.ProductName, dev.Name, dev.StackSN, dev.FirmwareSuiteRev)
                For Each modu As CModule In dev.Modules
                    Console.WriteLine("  Module {0} ""{1}"", S/N {2}: {3}", modu.Address, modu.Name, modu.ModuleSN, modu.Description)
                    For Each sens As CSensor In modu.Sensors
                        Console.WriteLine("    Sensor {0} ""{1}"": {2} {3}", sens.CMSChannel, sens.Name, sens.Measure(), sens.UnitText)
                    Next
                Next

                FlowRun(dev)

                ' The differential pressure is channel 1 of the com bridge module.
                Dim dp As CSensor = dev.ComBridgeModule.SSensor(CSensor.ECMSChannel.CHANNEL_1)
                dp.Units = CSensor.EUnits.PRESSURE_Pa
                dp.Name = "Flow DP"
                Console.WriteLine("Sensor ""{0}"" now in {1}: {2}", dp.Name, dp.UnitText, dp.Measure())
                dp.Zero()
                Console.WriteLine("After zero: {0} {1}", dp.Measure(), dp.UnitText)

                Console.WriteLine("LFE calibration:")
                Console.WriteLine(dev.DumpLFEString())
            Next
        Finally
            comm.PortClose()
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The flow calculator on the device: its sensors, units and LFE coefficients, a reading of the
    ''' MDT, a configuration saved and loaded back, and Calculate.
    ''' </summary>
    Sub FlowRun(ByVal dev As CDevice)
        Dim flow As New VFI.FlowCalculator(dev)
        flow.ReadMDT()
        Console.WriteLine("Flow calculator: dP {0} {1}, absolute {2} {3}, temperature {4} {5}",
                          flow.PressureDif, flow.PressureDif_Units, flow.PressureAbs, flow.PressureAbs_Units, flow.Temperature, flow.Temperature_Units)
        Console.WriteLine("  LFE coefficients: classical {0} {1} {2} {3} {4}, universal {5} {6} {7} {8} {9}",
                          flow.ClsCoefficient1, flow.ClsCoefficient2, flow.ClsCoefficient3, flow.ClsCoefficient4, flow.ClsCoefficient5,
                          flow.UnvCoefficient1, flow.UnvCoefficient2, flow.UnvCoefficient3, flow.UnvCoefficient4, flow.UnvCoefficient5)

        flow.Equation = VFI.FlowCalculator.EEquation.CLASSIC
        flow.FlowVolume_VolumeUnits = VFI.FlowCalculator.EVolumeUnits.LITERS
        flow.FlowMass_MassUnits = VFI.FlowCalculator.EMassUnits.KILOGRAMS
        Dim config As String = IO.Path.Combine(IO.Path.GetTempPath(), "RalrolorExample-" & Guid.NewGuid().ToString("N") & ".VFIConfig.xml")
        Try
            flow.SaveConfigFile(config)
            flow.Equation = VFI.FlowCalculator.EEquation.UNIVERSAL
            flow.LoadConfigFile(config)
            Console.WriteLine("  configuration saved and loaded back: equation {0}, volume flow in {1} {2}, mass flow in {3} {4}",
                              flow.Equation, flow.FlowVolume_VolumeUnits, flow.FlowVolume_TimeUnits, flow.FlowMass_MassUnits, flow.FlowMass_TimeUnits)
        Finally
            IO.File.Delete(config)
        End Try

        ' The engine computes only for its own validation token, which Calculate does not hold,
        ' so the outputs stay as they were.
        flow.Calculate()
        Console.WriteLine("  after Calculate: volume flow {0}, standard volume flow {1}, mass flow {2}, density {3}, viscosity {4}",
                          flow.FlowVolume, flow.FlowVolumeStd, flow.FlowMass, flow.Density, flow.Viscosity)
    End Sub

End Module
