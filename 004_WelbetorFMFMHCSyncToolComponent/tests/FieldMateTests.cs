/*
 * Runs the FieldMate DB jobs end to end on the FieldMateStandIn fixture. A DCF file is written and
 * read, a device record is created under the Local node, DTM data is written next to it, and the
 * records are loaded back from disk. A DCF is also exported as a lone .dns file, and the day's log
 * gets checked. The private helpers copy the window's steps in the order the tests call them:
 * ReadDcf, then NewRecord, then WriteDtmData, then LoadRecords. Each test starts from an empty DB
 * because the constructor clears it. The shared xUnit collection keeps these tests from running in
 * parallel with the handheld tests.
 */
using System;
using System.IO;
using System.Linq;
using Welbetor.FM.FMHCSyncTool.Component.Comm;
using Welbetor.FM.FMHCSyncToolLib.Tests;
using Xunit;

namespace Welbetor.FM.FMHCSyncTool.Component.Tests
{
    /// <summary>
    /// The FieldMate DB jobs through the root data of FMHCSyncDataFactory and its Local node, as
    /// App.xaml.cs joins them and the window's view models call them, on the FieldMate stand-in.
    /// </summary>
    [Collection("FMHCSyncTool")]
    public class FieldMateTests
    {
        /// <summary>
        /// One instance is shared by every class in the "FMHCSyncTool" collection, through the
        /// ICollectionFixture that HandheldStandIn.cs declares.
        /// </summary>
        private readonly FieldMateStandIn m_fieldMate;
        private readonly FMHCSyncDataFactory m_factory = new FMHCSyncDataFactory();
        private readonly FMHCSyncToolLogger m_logger = FMHCSyncToolLogger.GetInstance();
        /// <summary>
        /// This is the Local node: the second child of the root data. Records are created under it
        /// and loaded back into it.
        /// </summary>
        private readonly IFMHCSyncData m_local;

        public FieldMateTests(FieldMateStandIn _fieldMate)
        {
            m_fieldMate = _fieldMate;
            // xUnit builds a new instance of this class for each test, so every test begins with
            // no records. The "-01.dns" name and the two-record count that the tests expect depend
            // on this.
            m_fieldMate.ClearDB();
            var proxies = new CommunicatorProxyFactory();
            // The handheld proxy comes first and the local proxy second. The index 1 on the next
            // line relies on this order.
            IFMHCSyncData root = m_factory.CreateRootData(new[] { proxies.CreateHCCommunicatorProxy(), proxies.CreateLocalCommunicatorProxy() });
            m_local = root.GetDataChildren()[1];
        }

        private IFMHCSyncData ReadDcf(bool _pressure)
        {
            // The "N" format gives 32 hex digits with no hyphens, so every DCF read in a test gets
            // its own file name in Work.
            string fileName = Path.Combine(m_fieldMate.Work, Guid.NewGuid().ToString("N") + ".dcf");
            // true writes the device tagged PT101 and false writes FT201, as the tag checks in the
            // tests show.
            FieldMateStandIn.WriteDcf(fileName, _pressure);
            // The DCF data gets a fresh parent ID that is tied to no node.
            IFMHCSyncData dcf = m_factory.CreateDCFData(Guid.NewGuid());
            Assert.Equal(FunctionErrorCode.READ_SUCCESS, dcf.Read(fileName));
            return dcf;
        }

        /// <summary>As ShowDCFData4SelectedViewModel.CreateNewFMDBFile.</summary>
        private IFMHCSyncData NewRecord(IFMHCSyncData _dcf)
        {
            // This mirrors the window's limit check, so a test never creates a record past the
            // count at which the window refuses one.
            Assert.True(m_local.GetDataCount() < ProjDef.MAX_FMDB_DATA_COUNT);
            IFMHCSyncData fmdb = m_factory.CreateFMDBData(m_local.DataId, m_local.ComProxy);
            Assert.Equal(FunctionErrorCode.READ_SUCCESS, fmdb.Read(_dcf));
            // The folder is found from the identity fields that fmdb took from the DCF in Read, so
            // Read must run before this lookup.
            string[] folders = m_local.ComProxy.GetDirectories(ProjDef.GROUP_DEV_INFO, fmdb.ProtocolType, fmdb.ManufactureId, fmdb.DeviceType, fmdb.DeviceRevision, fmdb.DBKey);
            // The record is written into the first folder that GetDirectories returns.
            Assert.Equal(FunctionErrorCode.WRITE_SUCCESS, fmdb.Write(folders[0], (int)FunctionType.TRANSLATE_DCF_TO_FMDB));
            string message;
            m_logger.CreateLogMessage4CreateNewDB(fmdb, out message);
            // The line is later found in DaysLog by its CREATEDBINFO prefix.
            m_logger.WriteLog(LogType.FMDBCreateLog, m_logger.LogFileName, m_logger.UserName, message);
            return fmdb;
        }

        /// <summary>As MakeNextDTMFileName and TranslateDTMData; returns the .dns file written.</summary>
        private string WriteDtmData(IFMHCSyncData _fmdb, IFMHCSyncData _dcf)
        {
            // This is the record's "DTM" folder, found from the same identity fields and DBKey as
            // the record itself.
            string[] folders = _fmdb.ComProxy.GetDirectories("DTM", _fmdb.ProtocolType, _fmdb.ManufactureId, _fmdb.DeviceType, _fmdb.DeviceRevision, _fmdb.DBKey);
            // The name is chosen by trying DBKey-01.dns through DBKey-05.dns in order and taking
            // the first file that doesn't exist. For example, with -01 present it yields -02. If
            // all five exist, First throws InvalidOperationException.
            string fileName = Enumerable.Range(1, 5).Select(i => folders[0] + "\\" + _fmdb.DBKey + string.Format("-{0}.dns", i.ToString("d2"))).First(f => !File.Exists(f));
            // The DTM data takes the record's DataId as its parent.
            IFMHCSyncData dtm = m_factory.CreateDTMData(_fmdb.DataId);
            Assert.Equal(FunctionErrorCode.READ_SUCCESS, dtm.Read(_dcf));
            // The reason must be set before Write so that it reaches the .txt file. The first test
            // reads it back from there.
            dtm.Reason = "registered by a test";
            // The test checks that .dns, .txt and .xml files all exist under this name.
            Assert.Equal(FunctionErrorCode.WRITE_SUCCESS, dtm.Write(fileName, (int)FunctionType.TRANSLATE_DCF_TO_FMDB));
            string message;
            m_logger.CreateLogMessage4DCFTranslate(_dcf, _fmdb, out message);
            m_logger.WriteLog(LogType.TranslateLog, m_logger.LogFileName, m_logger.UserName, message);
            return fileName;
        }

        /// <summary>As LayoutContentViewModel.UpdateLocalData and AddDTMItem.</summary>
        private void LoadRecords()
        {
            // Clearing first keeps a second load from adding the same records twice.
            m_local.RemoveItems();
            // The first folder returned for an empty group and zero identity is searched below, at
            // any depth, for records.
            string dbPath = m_local.ComProxy.GetDirectories("", "", 0, 0, 0, "")[0];
            // Each DeviceInfo.ini file found becomes one record under the Local node.
            foreach (string iniFile in Directory.GetFiles(dbPath, "DeviceInfo.ini", SearchOption.AllDirectories))
            {
                IFMHCSyncData fm = m_factory.CreateFMDBData(m_local.DataId, m_local.ComProxy);
                Assert.Equal(FunctionErrorCode.READ_SUCCESS, fm.Read(iniFile));
                // The record's DTM items are rebuilt only from the .dns files on disk.
                fm.RemoveItems();
                string dtmFolder = fm.ComProxy.GetDirectories("DTM", fm.ProtocolType, fm.ManufactureId, fm.DeviceType, fm.DeviceRevision, fm.DBKey)[0];
                // Only .dns files directly in the record's DTM folder count, not those in
                // subfolders.
                foreach (string dnsFile in Directory.GetFiles(dtmFolder, "*.dns", SearchOption.TopDirectoryOnly))
                {
                    IFMHCSyncData dns = m_factory.CreateDTMData(fm.DataId);
                    Assert.Equal(FunctionErrorCode.READ_SUCCESS, dns.Read(dnsFile));
                    fm.AddItem(dns);
                }
                m_local.AddItem(fm);
            }
        }

        /// <summary>The day's log file, at the place Mono maps the logger's CommonApplicationData path to.</summary>
        private static string[] DaysLog()
        {
            // The file name takes the date from the local clock, so a test that runs across
            // midnight reads the next day's file.
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WELBETOR", "FMHCSyncTool", "Log");
            return File.ReadAllLines(Path.Combine(folder, "FMHCSyncToolLog-" + DateTime.Now.ToString("yyyy_MM_dd") + ".log"));
        }

        /// <summary>
        /// A pressure DCF becomes a new record with one DTM data file. Because the DB starts empty,
        /// that file is numbered -01.
        /// </summary>
        [Fact]
        public void DcfRegistersAsANewRecordWithItsDtmData()
        {
            IFMHCSyncData dcf = ReadDcf(true);

            IFMHCSyncData record = NewRecord(dcf);
            string dnsFile = WriteDtmData(record, dcf);

            Assert.EndsWith(record.DBKey + "-01.dns", dnsFile);
            foreach (string extension in new[] { ".dns", ".txt", ".xml" })
            {
                Assert.True(File.Exists(Path.ChangeExtension(dnsFile, extension)), extension);
            }
            // The .dns file is read back into new DTM data, so the values checked next come from
            // disk rather than from memory.
            IFMHCSyncData read = m_factory.CreateDTMData(record.DataId);
            Assert.Equal(FunctionErrorCode.READ_SUCCESS, read.Read(dnsFile));
            // DataSelectingDCFViewModel.CheckTranslatedData marks a DCF registered by its FileTime.
            Assert.Equal(new object[] { "registered by a test", "HART Device DTM (stand-in)", 0x0A1B2CUL, dcf.FileTime, 3 },
                new object[] { read.Reason, read.DTMName, read.DeviceID, read.FileTime, read.GetDataCount() });
            // The .xml names the values from the device's symbol file.
            Assert.Contains("name=\"Upper Range Value\" record=\"0\" code=\"2\" value=\"42C80000\"", File.ReadAllText(Path.ChangeExtension(dnsFile, ".xml")));
            // The fields of each log line are separated by tabs.
            string[] log = DaysLog();
            // In the create line, the DBKey field comes directly before the tag field.
            Assert.Contains(log, l => l.StartsWith("CREATEDBINFO\t") && l.Contains("\t" + record.DBKey + "\tPT101\t"));
            // The translate line names both the tag and the DBKey, in either order.
            Assert.Contains(log, l => l.StartsWith("DCFTOFMDBINFO\t") && l.Contains("\tPT101\t") && l.Contains("\t" + record.DBKey + "\t"));
        }

        [Fact]
        public void RecordsLoadWithTheirDtmDataAndAnExistingOneTakesMore()
        {
            // The flow record gets no DTM data; the pressure record gets one file.
            IFMHCSyncData flow = NewRecord(ReadDcf(false));
            IFMHCSyncData pressureDcf = ReadDcf(true);
            IFMHCSyncData pressure = NewRecord(pressureDcf);
            WriteDtmData(pressure, pressureDcf);

            LoadRecords();

            // The tags are sorted because Directory.GetFiles promises no order.
            Assert.Equal(new[] { "FT201", "PT101" }, m_local.GetDataChildren().Select(r => r.DeviceTag).OrderBy(t => t));
            IFMHCSyncData existing = m_local.GetDataChildren().Single(r => r.DBKey == pressure.DBKey);
            // ShowDCFData4SelectedViewModel finds a DCF's record by this device ID.
            string deviceId = new FMHCSyncDataUtility().MakeDeviceId(pressureDcf.HARTProtocolRev, pressureDcf.ManufactureId, pressureDcf.DeviceType, (uint)pressureDcf.DeviceID);
            // The hex device ID from MakeDeviceId, parsed in base 16, must equal the DeviceID of
            // the loaded record.
            Assert.Equal(new object[] { Convert.ToUInt64(deviceId, 16), "PRESSURE", "BOILER FEED" }, new object[] { existing.DeviceID, existing.HARTDescriptor, existing.HARTMessage });
            Assert.Equal(FMHCSyncDataType.DTM_TYPE, existing.GetDataChildren().Single().DataType);
            Assert.Equal("HART Device DTM (stand-in)", existing.GetDataChildren()[0].DTMName);
            // The flow record had no .dns written, so it loads with no children.
            Assert.Equal(0, m_local.GetDataChildren().Single(r => r.DBKey == flow.DBKey).GetDataCount());

            // The record chosen in the existing-data dialog takes the next DTM data file.
            Assert.EndsWith(pressure.DBKey + "-02.dns", WriteDtmData(existing, ReadDcf(true)));
            // The DB is loaded again so the second .dns file shows up in the count.
            LoadRecords();
            Assert.Equal(2, m_local.GetDataChildren().Single(r => r.DBKey == pressure.DBKey).GetDataCount());
        }

        [Fact]
        public void ExportWritesTheDnsFileAloneAndTheDaysLogGetsItsLine()
        {
            IFMHCSyncData dcf = ReadDcf(true);
            // Each export gets its own fresh folder, so the file listing below sees only this
            // export's output.
            string exportFolder = Path.Combine(m_fieldMate.Work, Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(exportFolder);

            // As StartTranslateDataForExport and ExecuteCreateDnsFile.
            IFMHCSyncData dtm = m_factory.CreateDTMData(Guid.NewGuid());
            // The DTM data for the export is read straight from the DCF.
            Assert.Equal(FunctionErrorCode.READ_SUCCESS, dtm.Read(dcf));
            // TRANSLATE_FMDB_TO_DTM writes only the .dns file, which the single-name check below
            // confirms.
            Assert.Equal(FunctionErrorCode.WRITE_SUCCESS, dtm.Write(exportFolder + "\\" + "PT101 export" + ".dns", (int)FunctionType.TRANSLATE_FMDB_TO_DTM));
            string message;
            // An export belongs to no record, so null is passed in place of the FieldMate DB data.
            m_logger.CreateLogMessage4DCFTranslate(dcf, null, out message);
            m_logger.WriteLog(LogType.ExportFileLog, m_logger.LogFileName, m_logger.UserName, message);

            Assert.Equal(new[] { "PT101 export.dns" }, Directory.GetFiles(exportFolder).Select(Path.GetFileName));
            // The line must end with the user name and then the whole message, each after a tab.
            Assert.Contains(DaysLog(), l => l.StartsWith("DCFTODNSINFO\t") && l.EndsWith("\t" + m_logger.UserName + "\t" + message));
        }

        [Fact]
        public void DeviceWhosePictureFolderHoldsNoBitmapShowsTheDefaultPicture()
        {
            // As a DCF row of the flow transmitter, whose picture folder is there but empty.
            string folder = Path.Combine(m_fieldMate.Home, "Picture", "HART", "0037", "E152");
            // The folder names are the IDs as four uppercase hex digits: 0x37 becomes "0037" and
            // 0xE152 becomes "E152".
            Directory.CreateDirectory(folder);
            try
            {
                // Because this folder holds no bitmap, GetPicturePath falls back to Device.bmp
                // under 0000\0000.
                Assert.Equal(Path.Combine(m_fieldMate.Home, "Picture", "HART", "0000", "0000", "Device.bmp"), new FMHCSyncDataUtility().GetPicturePath("HART", 0x37, 0xE152));
            }
            finally
            {
                // The non-recursive Delete removes only this empty leaf folder. It succeeds only
                // while the folder stays empty.
                Directory.Delete(folder);
            }
        }

        [Fact]
        public void DcfThatFailsToReadIsLoggedAsAnError()
        {
            // This file is never written, so the read fails.
            string missing = Path.Combine(m_fieldMate.Work, "missing.dcf");

            Assert.Equal(FunctionErrorCode.READ_FAIL, m_factory.CreateDCFData(Guid.NewGuid()).Read(missing));

            // The error line starts with ERROR and includes a "Fail to read file:" field. It names
            // the file alone, without its folder.
            Assert.Contains(DaysLog(), l => l.StartsWith("ERROR\t") && l.Contains("Fail to read file:\t") && l.Contains("\tmissing.dcf\t"));
        }
    }
}
