using System;
using System.Collections.Generic;
using System.IO;

namespace Welbetor.FM.FMHCSyncToolLib.Tests
{
    /// <summary>
    /// A copy of the FieldMate stand-in (stubs/FieldMate) named by FIELDMATE_HOME, and DCF files
    /// written by the project's DCF writer. FieldMate's settings are read once per process (FMInfo),
    /// so the tests of a project share one. 004's tests compile this file too.
    /// </summary>
    public sealed class FieldMateStandIn : IDisposable
    {
        public static readonly string Repo = FindRepo();
        public static readonly DateTime Time = new DateTime(2024, 3, 7, 9, 5, 0, DateTimeKind.Utc);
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

        /// <summary>
        /// The DCF file of a HART pressure transmitter (PT101, of revision _pressureRevision) or flow
        /// transmitter (FT201, revision 2) of the stand-in's lists; returns _fileName.
        /// </summary>
        public static string WriteDcf(string _fileName, bool _pressure, ushort _pressureRevision = 1)
        {
            using (var dcf = new CManagedDCFDataParser())
            {
                dcf.SetFileVersion(1);
                dcf.SetProtocolType("HART");
                dcf.SetManufactureID(0x37);
                dcf.SetDeviceType((ushort)(_pressure ? 0x51 : 0xE152));
                dcf.SetDeviceRevision(_pressure ? _pressureRevision : (ushort)2);
                dcf.SetHARTProtocolRev((ushort)(_pressure ? 5 : 7));
                dcf.SetDeviceID(_pressure ? 0x0A1B2CU : 0x00BEEFU);
                dcf.SetDeviceTag(_pressure ? "PT101" : "FT201");
                dcf.SetHARTDescriptor(_pressure ? "PRESSURE" : "FLOW");
                dcf.SetHARTMessage(_pressure ? "BOILER FEED" : "LINE 2");
                dcf.SetTime(Time.Ticks);
                dcf.SetAttribute(_pressure ? 1 : 0);
                dcf.SetDDFileName(_pressure ? "0101.fm6" : "0201.fm8");
                var values = new List<CManagedDCFDataValue> { new CManagedDCFDataValue(0, 1, new byte[] { 0x0C }), new CManagedDCFDataValue(0, 2, new byte[] { 0x42, 0xC8, 0, 0 }) };
                if (_pressure)
                {
                    values.Add(new CManagedDCFDataValue(1, 1, new byte[] { 0x3F, 0x80, 0, 0 }));
                }
                foreach (var value in values)
                {
                    dcf.SetData(new[] { value });
                    value.Dispose();
                }
                if (dcf.Write(_fileName) != ErrorCode.SuccessToWriteFile)
                {
                    throw new IOException("DCF not written: " + _fileName);
                }
            }
            return _fileName;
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
            while (!Directory.Exists(Path.Combine(dir.FullName, "stubs", "FieldMate")))
            {
                dir = dir.Parent;
            }
            return dir.FullName;
        }
    }
}
