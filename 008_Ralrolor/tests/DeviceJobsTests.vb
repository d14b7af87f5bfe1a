Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports Ralrolor.MSP
Imports Xunit

''' <summary>
''' 008's device jobs through the Communicator, as a caller uses it, on the MDT500 stand-in: a com
''' bridge EPI module (channel 1 differential pressure 4 inW20C, channel 2 absolute pressure 14.62
''' psi) and an ERI module (channel 1 temperature 21.7 degC) on network 7. Each test puts back what
''' it changes.
''' </summary>
<Collection("MDT500")>
Public Class DeviceJobsTests

    Private ReadOnly f As MDT500Fixture

    ''' <summary>
    ''' xUnit hands in the fixture of the "MDT500" collection; tests in one collection run one at a
    ''' time against the same device, so a change a test leaves behind would be seen by every later
    ''' test.
    ''' </summary>
    Public Sub New(ByVal fixture As MDT500Fixture)
        f = fixture
    End Sub

    ''' <summary>
    ''' Read again on each use, so it follows whatever the current device reports as its com bridge
    ''' module.
    ''' </summary>
    Private ReadOnly Property Epi As CModule
        Get
            Return f.Device.ComBridgeModule
        End Get
    End Property

    Private ReadOnly Property Eri As CModule
        Get
            ' Takes the first module of the measurement-simulation class and ERI type; indexing
            ' fails with an exception if the selection is empty.
            Return f.Device.SelectModules(CModule.EModuleClass.MEASUREMENT_SIMULATION, CModule.EModuleType.MEAS_ERI)(0)
        End Get
    End Property

    Private Function Channels(ByVal m As CModule) As CSensor.ECMSChannel()
        ' Keeps module order, so assertions on the result check both which channels exist and
        ' their sequence.
        Return m.Sensors.Select(Function(s) s.CMSChannel).ToArray()
    End Function

    <Fact>
    Public Sub FindsTheDeviceItsModulesAndSensorsInAWorkerThread()
        ' The port list is only checked for Unix device paths; ports named any other way skip this
        ' assertion.
        If f.Port.StartsWith("/dev/") Then Assert.Contains(f.Port, f.Comm.GetPorts())

        ' The search runs on a worker, and this test polls its status every 50 ms until one of the
        ' two completed states appears; an error run then fails on the message check below.
        f.Comm.FindDevices(RunInSeparateThread:=True)
        Do While f.Comm.WorkerThreadStatus <> Communicator.EWorkerThreadStatus.COMPLETED_SUCCESSFULLY _
             And f.Comm.WorkerThreadStatus <> Communicator.EWorkerThreadStatus.COMPLETED_WITH_ERROR
            System.Threading.Thread.Sleep(50)
        Loop
        Assert.Equal("Complete", f.Comm.WorkerThreadLastMessage)

        ' Assert.Single returns the only matching device and fails if there are none or several.
        Dim dev As CDevice = Assert.Single(f.Comm.SelectDevices("MDT500"))
        Assert.Equal("MDT500", dev.ProductName)
        Assert.Equal("MDT5-0042", dev.StackSN)
        Assert.Equal(New String() {"7.240.32", "7.240.48"}, dev.Modules.Select(Function(m) m.Address).ToArray())
        Assert.Equal("7.240.32", dev.ComBridgeModule.Address)
        ' Channel 3 is not among the bridge module's sensors, and the ERI module carries channels
        ' 1 and 4 only.
        Assert.Equal(New CSensor.ECMSChannel() {CSensor.ECMSChannel.CHANNEL_1, CSensor.ECMSChannel.CHANNEL_2, CSensor.ECMSChannel.CHANNEL_4}, Channels(dev.ComBridgeModule))
        Assert.Equal(New CSensor.ECMSChannel() {CSensor.ECMSChannel.CHANNEL_1, CSensor.ECMSChannel.CHANNEL_4}, Channels(Eri))
        ' Each sensor's serial number is read from its own channel.
        Assert.Equal(CSensor.ECMSChannel.CHANNEL_2, Assert.Single(dev.ComBridgeModule.SelectSensors("AP24-20415")).CMSChannel)
    End Sub

    <Fact>
    Public Sub AbortStopsAWorkerSearchBetweenAddresses()
        ' Network 7 is outside 8 to 120, so the search scans address by address.
        f.Comm.FindDevices(RunInSeparateThread:=True, MinNetworkAddress:=8, MaxNetworkAddress:=120)
        ' Declared outside the Try so the Finally block can fill them and the assertions after it
        ' can read them.
        Dim status As Communicator.EWorkerThreadStatus, message As String
        Try
            ' Waiting for this message ensures the worker has started the per-address scan before
            ' the abort flag is raised.
            Do Until f.Comm.WorkerThreadLastMessage.StartsWith("Scanning network address")
                System.Threading.Thread.Sleep(20)
            Loop
            f.Comm.WorkerThreadAbortFlag = True
        Finally
            ' The flag is only honoured between addresses, so the worker may still be busy for one
            ' address after it is set.
            Do While f.Comm.WorkerThreadStatus = Communicator.EWorkerThreadStatus.WORKING
                System.Threading.Thread.Sleep(20)
            Loop
            status = f.Comm.WorkerThreadStatus
            message = f.Comm.WorkerThreadLastMessage
            ' Status and message are captured first; this foreground search then rebuilds the
            ' device list the other tests depend on.
            f.Comm.FindDevices()
        End Try
        Assert.Equal(Communicator.EWorkerThreadStatus.COMPLETED_WITH_ERROR, status)
        Assert.Equal("Thread aborted", message)
    End Sub

    <Fact>
    Public Sub WorkerSearchForTheFirstDeviceWithoutItsModulesCompletes()
        ' The worker stops at the first device and skips module discovery, so the run ends with a
        ' single device in Devices.
        f.Comm.FindDevices(RunInSeparateThread:=True, FindAllModules:=False, StopAtFirstDevice:=True)
        Dim status As Communicator.EWorkerThreadStatus, stackSN As String = Nothing
        Try
            ' 400 polls of 50 ms cap the wait at about 20 seconds, so a stuck worker fails the
            ' status assertion instead of hanging the run.
            For i As Integer = 1 To 400
                status = f.Comm.WorkerThreadStatus
                If status = Communicator.EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Or status = Communicator.EWorkerThreadStatus.COMPLETED_WITH_ERROR Then Exit For
                System.Threading.Thread.Sleep(50)
            Next
            ' StackSN is read only after a successful run; on failure the status assertion below
            ' reports the problem once cleanup is done.
            If status = Communicator.EWorkerThreadStatus.COMPLETED_SUCCESSFULLY Then stackSN = Assert.Single(f.Comm.Devices).StackSN
        Finally
            ' A full foreground search restores the devices and modules that this limited search
            ' left out.
            f.Comm.FindDevices()
        End Try
        Assert.Equal(Communicator.EWorkerThreadStatus.COMPLETED_SUCCESSFULLY, status)
        Assert.Equal("MDT5-0042", stackSN)
    End Sub

    <Fact>
    Public Sub ResetLeavesEveryModuleOffline()
        Try
            ' Later rounds reset modules that are already offline, showing that Reset does not
            ' depend on their state.
            For round As Integer = 1 To 3
                f.Device.Reset()
                Assert.All(f.Device.Modules, Sub(m) Assert.True(m.IsOffline))
            Next
        Finally
            ' Brings every module back online for the tests that follow.
            For Each m As CModule In f.Device.Modules
                m.GoOnline()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub MeasuresReadingsPercentagesAndSessionMaxMin()
        Dim dp As CSensor = Epi.SSensor(CSensor.ECMSChannel.CHANNEL_1)
        Dim ap As CSensor = Epi.SSensor(CSensor.ECMSChannel.CHANNEL_2)
        Assert.Equal(4.0, dp.Measure(), 3)
        Assert.Equal(21.7, Eri.SSensor(CSensor.ECMSChannel.CHANNEL_1).Measure(), 3)

        ' Absolute pressure 14.62 psi on an 8 to 17 psi sensor.
        Dim ofRange As Single
        ' MeasurePercent returns the share of the 8 to 17 psi span, (14.62 - 8) / 9 = 73.56 %, and
        ' passes out the share of the 17 psi full scale, 14.62 / 17 = 86 %.
        Assert.Equal(73.56, ap.MeasurePercent(ofRange), 2)
        Assert.Equal(86.0, ofRange, 2)

        ' The session extremes are cleared first so that max and min reflect only this test.
        ap.ResetSessionMaxMin()
        ap.OffsetBy(1.0F)
        Try
            Dim arod, rrod As Short, max, min As Single
            ' Measure also passes back arod, rrod and the session max and min; after a +1 offset
            ' the reading is 15.62, while min stays at the earlier 14.62.
            Assert.Equal(15.62, ap.Measure(arod, rrod, max, min), 3)
            Assert.Equal(15.62, max, 3)
            Assert.Equal(14.62, min, 3)
        Finally
            ' Offsetting by 0 clears the offset, as MDT_Config's X buttons do.
            ap.OffsetBy(0.0F)
        End Try
        ' Once the offset is cleared, the reading returns to the plain 14.62 psi.
        Assert.Equal(14.62, ap.Measure(), 3)
    End Sub

    <Fact>
    Public Sub NamesAreWrittenToTheDeviceAndReadBack()
        Dim dev As CDevice = f.Device
        Dim temp As CSensor = Eri.SSensor(CSensor.ECMSChannel.CHANNEL_1)
        Dim deviceName As String = dev.Name, sensorName As String = temp.Name
        Try
            dev.Name = "Bench 2"
            temp.Name = "Inlet air"
            Assert.Equal("Bench 2", dev.Name)
            Assert.Equal("Inlet air", temp.Name)
            ' A lookup by the new name returns the same sensor object, so the name is matched when
            ' the lookup runs.
            Assert.Same(temp, Eri.SSensor("Inlet air"))
        Finally
            dev.Name = deviceName
            temp.Name = sensorName
        End Try
    End Sub

    <Fact>
    Public Sub UnitsChangeTheReadingAndItsText()
        Dim dp As CSensor = Epi.SSensor(CSensor.ECMSChannel.CHANNEL_1)
        dp.Units = CSensor.EUnits.PRESSURE_kPa
        Try
            Assert.Equal(CSensor.EUnits.PRESSURE_kPa, dp.Units)
            Assert.Equal("kPa", dp.UnitText)
            ' The coefficient converts inW20C to kPa: 4 inW20C times about 0.24864 gives about
            ' 0.99457 kPa, compared to five decimals.
            Assert.Equal(0.24864, dp.ConversionCoefficient, 5)
            Assert.Equal(0.99457, dp.Measure(), 5)
        Finally
            ' Set back to inW20C, the unit the other tests assume when they expect 4.0.
            dp.Units = CSensor.EUnits.PRESSURE_inW20C
        End Try
    End Sub

    <Fact>
    Public Sub FilterSettingsAreKeptPerChannel()
        Dim dp As CSensor = Epi.SSensor(CSensor.ECMSChannel.CHANNEL_1)
        Dim time As Single = dp.FilterTimeLength
        dp.FilterTimeLength = 4.5F
        ' Choosing a filter type also switches the filter state on, as the FILTER_ON check shows.
        dp.FilterType = CSensor.EFilterType.SMART_DAMPENING
        Try
            Assert.Equal(4.5F, dp.FilterTimeLength)
            Assert.Equal(CSensor.EFilterType.SMART_DAMPENING, dp.FilterType)
            Assert.Equal(CSensor.EFilterState.FILTER_ON, dp.FilterState)
            ' Channel 2 still has the time it started with, so filter settings belong to a single
            ' channel, not to the module.
            Assert.Equal(time, Epi.SSensor(CSensor.ECMSChannel.CHANNEL_2).FilterTimeLength)
        Finally
            dp.FilterTimeLength = time
            ' Cleanup restores the saved time but sets exponential dampening rather than the type
            ' that was there before.
            dp.FilterType = CSensor.EFilterType.EXPONENTIAL_DAMPENING
        End Try
    End Sub

    <Fact>
    Public Sub ZeroAndOffsetShowInTheNextReadings()
        Dim dp As CSensor = Epi.SSensor(CSensor.ECMSChannel.CHANNEL_1)
        Dim ap As CSensor = Epi.SSensor(CSensor.ECMSChannel.CHANNEL_2)
        ' Zeroing makes the differential reading 0, and OffsetTo(4.0) in the Finally block brings
        ' back the 4 inW20C reading.
        dp.Zero()
        Try
            Assert.Equal(0.0, dp.Measure(), 4)
            ap.OffsetTo(15.0F)
            Assert.Equal(15.0, ap.Measure(), 4)
            ' An absolute reading has no zero; the device refuses it.
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() ap.Zero())
            ' The refusal arrives as an exception whose message names the device's status code.
            Assert.Contains("CMD3_UNSUP_OR_INVLD", ex.Message)
        Finally
            dp.OffsetTo(4.0F)
            ap.OffsetTo(14.62F)
        End Try
        Assert.Equal(4.0, dp.Measure(), 4)
    End Sub

    <Fact>
    Public Sub ModuleClockAndAddressAreSetAndReadBack()
        Dim m As CModule = Eri
        ' The year written is read back both on its own and through ClockDateTime.
        m.ClockYear = 2031
        Assert.Equal(2031, m.ClockYear)
        Assert.Equal(2031, m.ClockDateTime.Year)

        ' The last part of Address follows ModuleAddr: 48 becomes 49, giving "7.240.49", and the
        ' sensor still answers at the new address.
        m.ModuleAddr = 49
        Try
            Assert.Equal("7.240.49", m.Address)
            Assert.Equal(CByte(49), m.ModuleAddr)
            Assert.Equal(21.7, m.SSensor(CSensor.ECMSChannel.CHANNEL_1).Measure(), 3)
        Finally
            m.ModuleAddr = 48
        End Try
    End Sub

    <Fact>
    Public Sub FieldRecalibrationStepsThroughTransactCorrectTheReading()
        Dim addr As String = Eri.Address
        Dim start As New CMD_FIELD_RECAL_START With {.Cmd_DestAddress = addr, .Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1, .Cmd_RecalNumber = 1, .Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.PERFORM}
        Dim cmd As CCMD = start
        f.Comm.Transact(cmd)
        ' START replies with how many calibration points the channel expects, two here, which the
        ' loop below steps through.
        Assert.Equal(CByte(2), start.Rsp_NumberOfPoints)
        For point As Byte = 1 To 2
            If point > 1 Then
                ' Before each point after the first, NEXT is sent with the point just finished:
                ' for point 2, Cmd_CurrentPoint is 1.
                cmd = New CMD_FIELD_RECAL_NEXT With {.Cmd_DestAddress = addr, .Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1, .Cmd_RecalNumber = 1, .Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.PERFORM, .Cmd_CurrentPoint = point - CByte(1), .Cmd_NumberOfPoints = 2}
                f.Comm.Transact(cmd)
            End If
            ' Each point is saved with the same 22.5 degC stimulus, which is why the reading after
            ' FINISH is 22.5 and not 21.7.
            Dim save As New CMD_FIELD_RECAL_SAVE With {.Cmd_DestAddress = addr, .Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1, .Cmd_RecalNumber = 1, .Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.PERFORM, .Cmd_CurrentPoint = point, .Cmd_NumberOfPoints = 2, .Cmd_Stimulus = 22.5F}
            cmd = save
            f.Comm.Transact(cmd)
            ' The response fields are read through the typed variables, which refer to the same
            ' objects passed to Transact as CCMD.
            Assert.Equal(point, save.Rsp_CurrentPoint)
        Next
        Dim finish As New CMD_FIELD_RECAL_FINISH With {.Cmd_DestAddress = addr, .Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1, .Cmd_RecalNumber = 1, .Cmd_RecalOperation = CMD_FIELD_RECAL_START.ERecalOperation.PERFORM, .Cmd_FinishOperation = CMD_FIELD_RECAL_FINISH.EFieldRecalFinishOperation.SAVE, .Cmd_RecalState = CMD_FIELD_RECAL_STATE.ERecalState.ENABLED}
        cmd = finish
        f.Comm.Transact(cmd)
        Assert.Equal(CMessage.EStatusIndividual.GOOD, finish.Rsp_StatusIndividual)
        Assert.Equal(22.5, Eri.SSensor(CSensor.ECMSChannel.CHANNEL_1).Measure(), 3)

        ' Restoring the default calibration undoes the recalibration, and the reading goes back to
        ' 21.7.
        cmd = New CMD_FIELD_RECAL_RESTORE_DEFAULT With {.Cmd_DestAddress = addr, .Cmd_Channel = CSensor.ECMSChannel.CHANNEL_1}
        f.Comm.Transact(cmd)
        Assert.Equal(21.7, Eri.SSensor(CSensor.ECMSChannel.CHANNEL_1).Measure(), 3)
    End Sub

    <Fact>
    Public Sub LfeDumpMatchesLfeXsd()
        Dim schemas As New XmlSchemaSet
        ' The schema comes from an embedded resource, and passing Nothing takes the target
        ' namespace from the schema itself.
        schemas.Add(Nothing, XmlReader.Create(New StringReader(Global.Ralrolor.My.Resources.Resources.LFEXsd)))
        Dim settings As New XmlReaderSettings With {.ValidationType = ValidationType.Schema, .Schemas = schemas}
        ' Warnings are reported as well, so any warning also fails Assert.Empty.
        settings.ValidationFlags = settings.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings
        Dim problems As New List(Of String)
        ' With a handler attached, validation problems are collected instead of thrown, so the
        ' test can report all of them together.
        AddHandler settings.ValidationEventHandler, Sub(s, e) problems.Add(e.Message)

        ' GetTempFileName creates an empty file, which the dump overwrites and the Finally block
        ' deletes.
        Dim file As String = Path.GetTempFileName()
        Try
            f.Device.DumpLFEFile(file)
            Dim doc As New XmlDocument
            Using r As XmlReader = XmlReader.Create(file, settings)
                doc.Load(r)
            End Using
            Assert.Empty(problems)
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ' XPath needs a prefix bound to the LFE namespace to match its qualified elements.
            ns.AddNamespace("l", "http://www.ralrolor.com/schema/LFE.xsd")
            Assert.Equal("LFE-10458", doc.SelectSingleNode("/l:LFE/l:LFESerialNumber", ns).InnerText)
            Assert.Equal("2023-03-15", doc.SelectSingleNode("/l:LFE/l:CalibrationDate", ns).InnerText)
            ' Parsed with the invariant culture because XML numbers use "." whatever the host
            ' culture is.
            Assert.Equal(6.2512F, Single.Parse(doc.SelectSingleNode("/l:LFE/l:ClsCoefficient2", ns).InnerText, Globalization.CultureInfo.InvariantCulture))
            ' The dump leaves this element out rather than writing it empty.
            Assert.Null(doc.SelectSingleNode("/l:LFE/l:Unv2CoefficientCount", ns))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub NoAnswerEndsInATimeout()
        ' FindModules' address sweep takes this TimeoutException as "no more modules".
        Dim cmd As CCMD = New CMD_GET_MEAS With {.Cmd_DestAddress = "99.240.32"}
        ' No module answers at network 99, so even with the second argument the call ends in
        ' TimeoutException.
        Assert.Throws(Of TimeoutException)(Sub() f.Comm.Transact(cmd, 2))
    End Sub

    <Fact>
    Public Sub ReplyWithBadCrcIsRefused()
        Dim meas As New CMD_GET_MEAS With {.Cmd_DestAddress = Epi.Address}
        ' Channel 1 has to be enabled for the reply to include its measurement.
        meas.Channel1.Cmd_EnableChannel = True
        Dim cmd As CCMD = meas
        f.SpoilNextReply("bad-crc")
        ' With the default argument, one spoiled reply is enough to make Transact fail.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() f.Comm.Transact(cmd))
        Assert.Contains("Bad CRC", ex.Message)

        f.SpoilNextReply("bad-crc")
        ' With 2 as the second argument, Transact gets past one spoiled reply and returns the good
        ' measurement.
        f.Comm.Transact(cmd, 2)
        Assert.Equal(4.0F, meas.Channel1.Rsp_Measurement, 3)
    End Sub

    <Fact>
    Public Sub ReplyFromAnotherAddressIsRefused()
        Dim cmd As CCMD = New CMD_GET_MEAS With {.Cmd_DestAddress = Eri.Address}
        f.SpoilNextReply("wrong-source")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() f.Comm.Transact(cmd))
        ' The reply is checked against the destination address, not just accepted from whichever
        ' node answers.
        Assert.Contains("not from the address the command was sent to", ex.Message)
    End Sub

    <Fact>
    Public Sub OpeningAnOpenPortFailsAndKeepsItOpen()
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() f.Comm.PortOpen(f.Port, 115200))
        Assert.Equal("Port is already open", ex.Message)
        ' The failed PortOpen leaves the open port working, as the successful measurement shows.
        Assert.Equal(4.0, Epi.SSensor(CSensor.ECMSChannel.CHANNEL_1).Measure(), 3)
    End Sub

End Class
