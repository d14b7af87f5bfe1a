using System;
using System.IO;
using Welbetor.FM.FMHCSyncToolLib;
using Xunit;

namespace Welbetor.FM.FMHCSyncTool.Component.Tests
{
    /// <summary>
    /// A copy of the FieldMate stand-in (stubs/FieldMate) named by FIELDMATE_HOME, and DCF files
    /// written by the project's DCF writer. FieldMate's settings are read once per process (FMInfo),
    /// so every test class shares this one; the log and the workspace are the tool's own, under
    /// CommonApplicationData.
    /// </summary>
    public sealed class FieldMateStandIn : IDisposable
    {
        public static readonly string Repo = FindRepo();
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "fieldmate-" + Guid.NewGuid().ToString("N"));

        public string Home { get { return Path.Combine(Folder, "FieldMate"); } }
        public string Work { get { return Path.Combine(Folder, "work"); } }

        public FieldMateStandIn()
        {
            CopyFolder(Path.Combine(Repo, "stubs", "FieldMate"), Home);
            Directory.CreateDirectory(Work);
            Environment.SetEnvironmentVariable("FIELDMATE_HOME", Home);
        }

        /// <summary>Empties the DB folder, so that a test sees only the records it registers.</summary>
        public void ClearDB()
        {
            foreach (string folder in Directory.GetDirectories(Path.Combine(Home, "DB")))
            {
                Directory.Delete(folder, true);
            }
        }

        /// <summary>The DCF file of a HART pressure transmitter (PT101) or flow transmitter (FT201) of the stand-in's lists.</summary>
        public static void WriteDcf(string _fileName, bool _pressure)
        {
            using (var dcf = new CManagedDCFDataParser())
            {
                dcf.SetFileVersion(1);
                dcf.SetProtocolType("HART");
                dcf.SetManufactureID(0x37);
                dcf.SetDeviceType((ushort)(_pressure ? 0x51 : 0xE152));
                dcf.SetDeviceRevision((ushort)(_pressure ? 1 : 2));
                dcf.SetHARTProtocolRev((ushort)(_pressure ? 5 : 7));
                dcf.SetDeviceID(_pressure ? 0x0A1B2CU : 0x00BEEFU);
                dcf.SetDeviceTag(_pressure ? "PT101" : "FT201");
                dcf.SetHARTDescriptor(_pressure ? "PRESSURE" : "FLOW");
                dcf.SetHARTMessage(_pressure ? "BOILER FEED" : "LINE 2");
                dcf.SetTime(new DateTime(2024, 3, 7, 9, 5, 0, DateTimeKind.Utc).Ticks);
                dcf.SetDDFileName(_pressure ? "0101.fm6" : "0201.fm8");
                foreach (var value in new[] { new CManagedDCFDataValue(0, 1, new byte[] { 0x0C }), new CManagedDCFDataValue(0, 2, new byte[] { 0x42, 0xC8, 0, 0 }) })
                {
                    dcf.SetData(new[] { value });
                    value.Dispose();
                }
                if (dcf.Write(_fileName) != ErrorCode.SuccessToWriteFile)
                {
                    throw new IOException("DCF not written: " + _fileName);
                }
            }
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
            {
                File.Copy(file, Path.Combine(_target, Path.GetFileName(file)));
            }
            foreach (string folder in Directory.GetDirectories(_source))
            {
                CopyFolder(folder, Path.Combine(_target, Path.GetFileName(folder)));
            }
        }

        private static string FindRepo()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!File.Exists(Path.Combine(dir.FullName, "stubs", "Handheld", "start.sh")))
            {
                dir = dir.Parent;
            }
            return dir.FullName;
        }
    }

    [CollectionDefinition("FMHCSyncTool")]
    public class FMHCSyncToolCollection : ICollectionFixture<FieldMateStandIn>
    {
    }
}
