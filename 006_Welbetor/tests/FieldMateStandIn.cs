using System;
using System.IO;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncToolLib.Tests
{
    /// <summary>
    /// A copy of the FieldMate stand-in (stubs/FieldMate) named by FIELDMATE_HOME, the day's log in a
    /// temporary folder, and DCF files written by the project's DCF writer. FieldMate's settings
    /// are read once per process (FMInfo), so every test shares this one.
    /// </summary>
    public sealed class FieldMateStandIn : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "fieldmate-" + Guid.NewGuid().ToString("N"));
        public readonly DateTime Time = new DateTime(2024, 3, 7, 9, 5, 0, DateTimeKind.Utc);

        public string Home { get { return Path.Combine(Folder, "FieldMate"); } }
        public string Work { get { return Path.Combine(Folder, "work"); } }

        public FieldMateStandIn()
        {
            CopyFolder(Path.Combine(FindRepo(), "stubs", "FieldMate"), Home);
            Directory.CreateDirectory(Work);
            Environment.SetEnvironmentVariable("FIELDMATE_HOME", Home);
            FMHCSyncToolLogger.GetInstance(Path.Combine(Folder, "log"), "tester");
        }

        /// <summary>A DCF file of the stand-in's pressure transmitter (0x37, 0x51, revision _deviceRevision).</summary>
        public string WriteDcf(string _name, ushort _deviceRevision)
        {
            string fileName = Path.Combine(Work, _name);
            using (var dcf = new CManagedDCFDataParser())
            {
                dcf.SetFileVersion(1);
                dcf.SetProtocolType("HART");
                dcf.SetManufactureID(0x37);
                dcf.SetDeviceType(0x51);
                dcf.SetDeviceRevision(_deviceRevision);
                dcf.SetHARTProtocolRev(5);
                dcf.SetDeviceID(0x0A1B2C);
                dcf.SetDeviceTag("PT101");
                dcf.SetHARTDescriptor("PRESSURE");
                dcf.SetHARTMessage("BOILER FEED");
                dcf.SetTime(Time.Ticks);
                dcf.SetAttribute(1);
                dcf.SetDDFileName("0101.fm6");
                foreach (var value in new[] { new CManagedDCFDataValue(0, 1, new byte[] { 0x0C }), new CManagedDCFDataValue(0, 2, new byte[] { 0x42, 0xC8, 0, 0 }),
                                              new CManagedDCFDataValue(1, 1, new byte[] { 0x3F, 0x80, 0, 0 }) })
                {
                    dcf.SetData(new[] { value });
                    value.Dispose();
                }
                if (dcf.Write(fileName) != ErrorCode.SuccessToWriteFile)
                    throw new IOException("DCF not written: " + fileName);
            }
            return fileName;
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("FIELDMATE_HOME", null);
            Directory.Delete(Folder, true);
        }

        private static void CopyFolder(string _source, string _target)
        {
            Directory.CreateDirectory(_target);
            foreach (string file in Directory.GetFiles(_source))
                File.Copy(file, Path.Combine(_target, Path.GetFileName(file)));
            foreach (string folder in Directory.GetDirectories(_source))
                CopyFolder(folder, Path.Combine(_target, Path.GetFileName(folder)));
        }

        private static string FindRepo()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!Directory.Exists(Path.Combine(dir.FullName, "stubs", "FieldMate")))
                dir = dir.Parent;
            return dir.FullName;
        }
    }
}
