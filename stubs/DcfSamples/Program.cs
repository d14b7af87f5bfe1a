// Sample DCF files for the stand-ins (the handheld's library), written by the project's own DCF
// writer (006's CManagedDCFDataParser). Usage: DcfSamples.exe FOLDER   (or make.sh FOLDER)
using System;
using System.IO;
using Welbetor.FM.FMHCSyncToolLib;

static class Program
{
    static int Main(string[] _args)
    {
        if (_args.Length != 1)
        {
            Console.Error.WriteLine("usage: DcfSamples.exe FOLDER");
            return 2;
        }
        Directory.CreateDirectory(_args[0]);
        // A HART 5 pressure transmitter and a HART 7 flow transmitter of the FieldMate stand-in's lists.
        int pressure = Write(Path.Combine(_args[0], "PT101.dcf"), 0x37, 0x51, 1, 5, 0x0A1B2C, "PT101", "", "PRESSURE", "BOILER FEED",
            new DateTime(2024, 3, 7, 9, 5, 0, DateTimeKind.Utc), 1, "0101.fm6",
            new[] { new CManagedDCFDataValue(0, 1, new byte[] { 0x0C }), new CManagedDCFDataValue(0, 2, new byte[] { 0x42, 0xC8, 0, 0 }),
                    new CManagedDCFDataValue(0, 3, new byte[] { 0, 0, 0, 0 }), new CManagedDCFDataValue(1, 1, new byte[] { 0x3F, 0x80, 0, 0 }) });
        int flow = Write(Path.Combine(_args[0], "FT201.dcf"), 0x37, 0xE152, 2, 7, 0x00BEEF, "FT201", "FT201-COOLING-WATER-RETURN", "FLOW", "LINE 2",
            new DateTime(2024, 5, 21, 14, 30, 0, DateTimeKind.Utc), 0, "0201.fm8",
            new[] { new CManagedDCFDataValue(0, 1, new byte[] { 0x13 }), new CManagedDCFDataValue(0, 2, new byte[] { 0x43, 0x48, 0, 0 }) });
        return pressure == ErrorCode.SuccessToWriteFile && flow == ErrorCode.SuccessToWriteFile ? 0 : 1;
    }

    static int Write(string _fileName, ushort _manufactureId, ushort _deviceType, ushort _deviceRevision, ushort _hartRev, uint _deviceId,
        string _tag, string _longTag, string _descriptor, string _message, DateTime _time, int _attribute, string _ddFileName,
        CManagedDCFDataValue[] _values)
    {
        using (var dcf = new CManagedDCFDataParser())
        {
            dcf.SetFileVersion(1);
            dcf.SetProtocolType("HART");
            dcf.SetManufactureID(_manufactureId);
            dcf.SetDeviceType(_deviceType);
            dcf.SetDeviceRevision(_deviceRevision);
            dcf.SetHARTProtocolRev(_hartRev);
            dcf.SetDeviceID(_deviceId);
            dcf.SetDeviceTag(_tag);
            dcf.SetDeviceLongTag(_longTag);
            dcf.SetHARTDescriptor(_descriptor);
            dcf.SetHARTMessage(_message);
            dcf.SetTime(_time.Ticks);
            dcf.SetAttribute(_attribute);
            dcf.SetDDFileName(_ddFileName);
            foreach (CManagedDCFDataValue value in _values)
            {
                dcf.SetData(new[] { value });
                value.Dispose();
            }
            return dcf.Write(_fileName);
        }
    }
}
