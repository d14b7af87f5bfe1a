' The library's example: opens the serial port named on the command line, finds the devices on it,
' prints each device with its modules and sensors and reads every sensor, changes a unit and a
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

End Module
