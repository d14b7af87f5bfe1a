/*
 * Reads DCF files written by FieldMateStandIn.WriteDcf through FMHCSyncDataFactory and checks each
 * identity field and the value count. It checks the error codes for a missing, foreign, truncated
 * or symbol-less file, the vendor and device names from FieldMate's lists, and the transfer of DB
 * values from one parser to another. All tests in the class share one FieldMateStandIn fixture and
 * its folders.
 */
using System;
using System.IO;
using System.Linq;
using Welbetor.FM.FMHCSyncTool.Component;
using Xunit;

namespace Welbetor.FM.FMHCSyncToolLib.Tests
{
    /// <summary>
    /// DCF files and FieldMate names through 004's FMHCSyncDataFactory as the window's view models
    /// call it, on the FieldMate stand-in. 004's FieldMateTests write and read back the DB records
    /// and DTM data.
    /// </summary>
    public class FMHCSyncDataTests : IClassFixture<FieldMateStandIn>
    {
        private readonly FieldMateStandIn m_fieldMate;
        /// <summary>
        /// xUnit builds a new test-class instance per test, so each test gets its own factory while
        /// the fixture is shared.
        /// </summary>
        private readonly FMHCSyncDataFactory m_factory = new FMHCSyncDataFactory();

        public FMHCSyncDataTests(FieldMateStandIn _fieldMate)
        {
            // The fixture is the same object for every test here, so files in Work accumulate;
            // each test therefore writes under its own file names.
            m_fieldMate = _fieldMate;
            // The day's log goes to the stand-in's temporary folder.
            FMHCSyncToolLogger.GetInstance(Path.Combine(m_fieldMate.Folder, "log"), "tester");
        }

        private IFMHCSyncData ReadDcf(string _fileName)
        {
            // A failed read stops the test here, before any field is compared.
            IFMHCSyncData dcf = m_factory.CreateDCFData(Guid.NewGuid());
            Assert.Equal(ErrorCode.SuccessToReadFile, dcf.Read(_fileName));
            return dcf;
        }

        [Fact]
        public void DcfFileIsRead()
        {
            // true selects PT101 at revision 1, with three values.
            string fileName = FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "read.dcf"), true);

            IFMHCSyncData dcf = ReadDcf(fileName);

            Assert.True(dcf.CanTranslated);
            Assert.Equal(new FileInfo(fileName).Length, dcf.FileSize);
            // The array holds the arguments WriteDcf passes for the pressure device. Boxed values
            // are compared with Equals, so each expected value must have the property's own type:
            // a (ushort)0x37 equals ManufactureId, but an int 0x37 would not.
            Assert.Equal(new object[] { "HART", (ushort)0x37, (ushort)0x51, (ushort)1, 0x0A1B2CUL, "PT101", (ushort)5, "PRESSURE", "BOILER FEED", "0101.fm6", 1 },
                new object[] { dcf.ProtocolType, dcf.ManufactureId, dcf.DeviceType, dcf.DeviceRevision, dcf.DeviceID, dcf.DeviceTag, dcf.HARTProtocolRev,
                               dcf.HARTDescriptor, dcf.HARTMessage, dcf.DDFileName, dcf.DataAttribute });
            Assert.Equal(FieldMateStandIn.Time.Ticks, dcf.FileTime);
            // The wrappers count the native vector as (end - begin) >> 2.
            Assert.Equal(3, dcf.GetDataCount());
        }

        [Fact]
        public void VendorAndDeviceNamesComeFromFieldMate()
        {
            var utility = new FMHCSyncDataUtility();

            // The vendor and device names come from FieldMate's lists copied into the fixture's
            // Home.
            Assert.Equal("Sample Instruments", utility.GetVendorName(0x37));
            Assert.Equal("Sample Flow Transmitter", utility.GetDeviceName(0x37, 0xE152));
            // A maker not in the list comes back as its number in hex, padded to six digits: 0xFF
            // gives "(0x0000ff)".
            Assert.Equal("(0x0000ff)", utility.GetVendorName(0xFF));
        }

        [Fact]
        public void MissingOrUnreadableDcfIsReportedWithItsErrorCode()
        {
            string garbage = Path.Combine(m_fieldMate.Work, "garbage.dcf");
            File.WriteAllText(garbage, "not a DCF file");
            string truncated = Path.Combine(m_fieldMate.Work, "truncated.dcf");
            byte[] whole = File.ReadAllBytes(FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "whole.dcf"), true));
            // The whole DCF less its last two bytes.
            File.WriteAllBytes(truncated, whole.Take(whole.Length - 2).ToArray());

            // A file that cannot be opened gives a different code from one whose content is wrong.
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
            // Revision 9 is the case this test expects to have no symbol file.
            IFMHCSyncData dcf = ReadDcf(FieldMateStandIn.WriteDcf(Path.Combine(m_fieldMate.Work, "nosymbol.dcf"), true, 9));

            Assert.Equal(ErrorCode.NoSymbolFile, m_factory.CreateDTMData(Guid.NewGuid()).Read(dcf));
        }

        [Fact]
        public void EveryFieldMateDbValueGivenIsSet()
        {
            string record = Path.Combine(m_fieldMate.Work, "DeviceInfo.ini");
            File.WriteAllLines(record, new[] { "[DeviceInfo]", "DBKey=K1", "Protocol=HART", "ManufacturerID=0x37", "DeviceType=0x51", "DeviceRevision=1",
                                               "[Data]", "Value1=0,1,0,0C", "Value2=0,2,0,42C80000" });
            using (var source = new CManagedFMDBDataParser())
            using (var target = new CManagedFMDBDataParser())
            {
                Assert.Equal(ErrorCode.SuccessToReadFile, source.Read(record));
                // Values read by one native parser are handed to another, so the copy works across
                // two separately owned objects.
                target.SetData(source.GetData(), 0);

                // Both Data entries of the record arrive, none dropped.
                Assert.Equal(2, target.GetData().Length);
            }
        }
    }
}
