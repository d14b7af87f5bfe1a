using System;
using System.IO;
using System.Linq;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.Component.Comm;
using Xunit;

namespace Welbetor.FM.FMHCSyncToolLib.Tests
{
    /// <summary>
    /// DCF, FieldMate DB and DTM files through 004's FMHCSyncDataFactory as the window's view
    /// models call it, on the FieldMate stand-in.
    /// </summary>
    public class FMHCSyncDataTests : IClassFixture<FieldMateStandIn>
    {
        private readonly FieldMateStandIn m_fieldMate;
        private readonly FMHCSyncDataFactory m_factory = new FMHCSyncDataFactory();
        private readonly IFMHCSyncData m_local;

        public FMHCSyncDataTests(FieldMateStandIn _fieldMate)
        {
            m_fieldMate = _fieldMate;
            // The day's log goes to the stand-in's temporary folder.
            FMHCSyncToolLogger.GetInstance(Path.Combine(m_fieldMate.Folder, "log"), "tester");
            m_local = m_factory.CreateLocalData(Guid.NewGuid(), new CommunicatorProxyFactory().CreateLocalCommunicatorProxy());
        }

        private IFMHCSyncData ReadDcf(string _fileName)
        {
            IFMHCSyncData dcf = m_factory.CreateDCFData(Guid.NewGuid());
            Assert.Equal(ErrorCode.SuccessToReadFile, dcf.Read(_fileName));
            return dcf;
        }

        /// <summary>A new DB record of the DCF data, as ShowDCFData4SelectedViewModel.CreateNewFMDBFile makes it.</summary>
        private IFMHCSyncData CreateRecord(IFMHCSyncData _dcf)
        {
            IFMHCSyncData fmdb = m_factory.CreateFMDBData(m_local.DataId, m_local.ComProxy);
            Assert.Equal(ErrorCode.SuccessToReadFile, fmdb.Read(_dcf));
            string[] deviceInfo = m_local.ComProxy.GetDirectories(ProjDef.GROUP_DEV_INFO, fmdb.ProtocolType, fmdb.ManufactureId, fmdb.DeviceType, fmdb.DeviceRevision, fmdb.DBKey);
            Assert.Equal(ErrorCode.SuccessToWriteFile, fmdb.Write(deviceInfo[0], (int)FunctionType.TRANSLATE_DCF_TO_FMDB));
            return fmdb;
        }

        [Fact]
        public void DcfFileIsRead()
        {
            string fileName = FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "read.dcf"), true);

            IFMHCSyncData dcf = ReadDcf(fileName);

            Assert.True(dcf.CanTranslated);
            Assert.Equal(new FileInfo(fileName).Length, dcf.FileSize);
            Assert.Equal(new object[] { "HART", (ushort)0x37, (ushort)0x51, (ushort)1, 0x0A1B2CUL, "PT101", (ushort)5, "PRESSURE", "BOILER FEED", "0101.fm6", 1 },
                new object[] { dcf.ProtocolType, dcf.ManufactureId, dcf.DeviceType, dcf.DeviceRevision, dcf.DeviceID, dcf.DeviceTag, dcf.HARTProtocolRev,
                               dcf.HARTDescriptor, dcf.HARTMessage, dcf.DDFileName, dcf.DataAttribute });
            Assert.Equal(FieldMateStandIn.Time.Ticks, dcf.FileTime);
            // The wrappers count the native vector as (end - begin) >> 2.
            Assert.Equal(3, dcf.GetDataCount());
        }

        [Fact]
        public void NewDbRecordIsMadeFromDcfAndReadBack()
        {
            IFMHCSyncData dcf = ReadDcf(FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "record.dcf"), true));

            IFMHCSyncData record = CreateRecord(dcf);

            // Loaded as LayoutContentViewModel.UpdateLocalData finds the records.
            string dbPath = m_local.ComProxy.GetDirectories("", "", 0, 0, 0, "")[0];
            string iniFile = Directory.GetFiles(dbPath, "DeviceInfo.ini", SearchOption.AllDirectories).Single(f => f.Contains(record.DBKey));
            IFMHCSyncData read = m_factory.CreateFMDBData(m_local.DataId, m_local.ComProxy);
            Assert.Equal(ErrorCode.SuccessToReadFile, read.Read(iniFile));
            Assert.Equal(new object[] { record.DBKey, "HART", (ushort)0x37, (ushort)0x51, (ushort)1, "PT101", "PRESSURE", "BOILER FEED" },
                new object[] { read.DBKey, read.ProtocolType, read.ManufactureId, read.DeviceType, read.DeviceRevision, read.DeviceTag, read.HARTDescriptor, read.HARTMessage });
            // ShowDCFData4SelectedViewModel finds a DCF's record by this device ID.
            string deviceId = new FMHCSyncDataUtility().MakeDeviceId(dcf.HARTProtocolRev, dcf.ManufactureId, dcf.DeviceType, (uint)dcf.DeviceID);
            Assert.Equal(Convert.ToUInt64(deviceId, 16), read.DeviceID);
            foreach (string folder in new[] { "DTM", "FM", "PM" })
                Assert.True(Directory.Exists(Path.Combine(Path.GetDirectoryName(iniFile), folder)), folder);
        }

        [Fact]
        public void DtmDataIsWrittenAndReadBack()
        {
            IFMHCSyncData dcf = ReadDcf(FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "dtm.dcf"), true));
            IFMHCSyncData record = CreateRecord(dcf);
            string dtmFolder = record.ComProxy.GetDirectories("DTM", record.ProtocolType, record.ManufactureId, record.DeviceType, record.DeviceRevision, record.DBKey)[0];
            // Named and written as ShowDCFData4SelectedViewModel.MakeNextDTMFileName and TranslateDTMData do.
            string dnsFile = dtmFolder + "\\" + record.DBKey + "-01.dns";
            IFMHCSyncData dtm = m_factory.CreateDTMData(record.DataId);
            Assert.Equal(ErrorCode.SuccessToReadFile, dtm.Read(dcf));
            dtm.Reason = "dtm.dcf : Data from FieldMate Handheld Communicator\non 2024/03/07";

            Assert.Equal(ErrorCode.SuccessToWriteFile, dtm.Write(dnsFile, (int)FunctionType.TRANSLATE_DCF_TO_FMDB));

            IFMHCSyncData read = m_factory.CreateDTMData(record.DataId);
            Assert.Equal(ErrorCode.SuccessToReadFile, read.Read(Directory.GetFiles(dtmFolder, "*.dns").Single()));
            Assert.Equal(new object[] { dtm.Reason.Replace("\n", Environment.NewLine), "HART Device DTM (stand-in)", "Stand-in DTM Vendor", "1.0.0" },
                new object[] { read.Reason, read.DTMName, read.DTMVendor, read.DTMVersion });
            Assert.Equal(new object[] { "HART", (ushort)0x37, (ushort)0x51, (ushort)1, 0x0A1B2CUL, "PT101", 3 },
                new object[] { read.ProtocolType, read.ManufactureId, read.DeviceType, read.DeviceRevision, read.DeviceID, read.DeviceTag, read.GetDataCount() });
            // DataSelectingDCFViewModel.CheckTranslatedData marks a DCF registered by this time.
            Assert.Equal(dcf.FileTime, read.FileTime);
            // The .xml names the values from the device's symbol file.
            string xml = File.ReadAllText(Path.Combine(dtmFolder, record.DBKey + "-01.xml"));
            Assert.Contains("name=\"Upper Range Value\" record=\"0\" code=\"2\" value=\"42C80000\"", xml);
        }

        [Fact]
        public void VendorAndDeviceNamesComeFromFieldMate()
        {
            var utility = new FMHCSyncDataUtility();

            Assert.Equal("Sample Instruments", utility.GetVendorName(0x37));
            Assert.Equal("Sample Flow Transmitter", utility.GetDeviceName(0x37, 0xE152));
            Assert.Equal("(0x0000ff)", utility.GetVendorName(0xFF));
        }

        [Fact]
        public void MissingOrUnreadableDcfIsReportedWithItsErrorCode()
        {
            string garbage = Path.Combine(m_fieldMate.Work, "garbage.dcf");
            File.WriteAllText(garbage, "not a DCF file");
            string truncated = Path.Combine(m_fieldMate.Work, "truncated.dcf");
            byte[] whole = File.ReadAllBytes(FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "whole.dcf"), true));
            File.WriteAllBytes(truncated, whole.Take(whole.Length - 2).ToArray());

            Assert.Equal(ErrorCode.FailToReadFile, m_factory.CreateDCFData(Guid.NewGuid()).Read(Path.Combine(m_fieldMate.Work, "missing.dcf")));
            Assert.Equal(ErrorCode.IncorrectReadFileFormat, m_factory.CreateDCFData(Guid.NewGuid()).Read(garbage));
            IFMHCSyncData dcf = m_factory.CreateDCFData(Guid.NewGuid());
            Assert.Equal(ErrorCode.IncorrectReadFileFormat, dcf.Read(truncated));
            Assert.False(dcf.CanTranslated);
            // A failed read still shows the identity that came before the damage.
            Assert.Equal("PT101", dcf.DeviceTag);
        }

        [Fact]
        public void DtmDataOfDeviceWithoutSymbolFileIsRefused()
        {
            IFMHCSyncData dcf = ReadDcf(FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "nosymbol.dcf"), true, 9));

            Assert.Equal(ErrorCode.NoSymbolFile, m_factory.CreateDTMData(Guid.NewGuid()).Read(dcf));
        }
    }
}
