/*
 * Moves a device record between a FieldMate DB record file (DeviceInfo.ini) and the native
 * CFMDBDataParser, which holds one device header and one list of values. A record comes either
 * from a record file (ReadFMDBFile) or from a DCF parser's header (ReadFMDB with a source), and
 * WriteFMDB adds values before WriteFMDBFile saves header and values back as ini text. ReadFMDB
 * without a source and Values both hand out slot vectors that are set up over the parser's single
 * value list. The parser must be constructed before any other call, and DestructCFMDBDataParser
 * frees the header, the values and both slot vectors.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using Welbetor.FM.FMHCSyncToolLib;

/// <summary>
/// A FieldMate DB record: DeviceInfo.ini in the record folder, section [DeviceInfo] with DBKey,
/// Protocol, ManufacturerID, DeviceType, DeviceRevision, DeviceID (FieldMate's, hexadecimal),
/// Tag, LongTag, Address, HARTProtocolRevision, Descriptor, Message, and section [Data] with
/// ValueN=record index,data code,factory specific (0/1),bytes in hexadecimal.
/// </summary>
internal static unsafe partial class Module1
{
    internal static CFMDBDataParser* ConstructCFMDBDataParser(CFMDBDataParser* _parser)
    {
        // Tags the parser as FMDB, so code that checks m_fileType (as ReadFMDB does for DCF) can
        // tell it apart.
        _parser->m_base.m_fileType = SyncFileType.FMDB;
        // Both vectors are set up over the same m_values, so they select from one shared list and
        // never own copies of it.
        InitSlots(&_parser->m_all.m_slots, &_parser->m_values);
        InitSlots(&_parser->m_selected.m_slots, &_parser->m_values);
        return _parser;
    }

    internal static void DestructCFMDBDataParser(CFMDBDataParser* _parser)
    {
        // Frees the header texts, the value list and both slot vectors; nothing else of the parser
        // needs freeing.
        FreeHeader(&_parser->m_header);
        FreeValues(&_parser->m_values);
        FreeSlots(&_parser->m_all.m_slots);
        FreeSlots(&_parser->m_selected.m_slots);
    }

    internal static NativeDataPtrVector* ReadFMDB(CFMDBDataParser* _parser)
    {
        // Reselects into m_all with index -1 and zero data codes, unlike Values, which passes the
        // caller's index and data code range; the returned pointer stays owned by the parser.
        SelectSlots(&_parser->m_all.m_slots, -1, 0, 0);
        return &_parser->m_all;
    }

    internal static NativeDataPtrVector* Values(CFMDBDataParser* _parser, int _index, int _beginDataCode, int _endDataCode)
    {
        // The selection replaces whatever m_selected held before, so a caller must finish with one
        // result before calling Values again.
        SelectSlots(&_parser->m_selected.m_slots, _index, _beginDataCode, _endDataCode);
        return &_parser->m_selected;
    }

    internal static void WriteFMDB(CFMDBDataParser* _parser, CFMDBDataValue* _value, bool _factorySpecific)
    {
        // A null value is skipped silently; the flag is stored as 1 or 0, the same form the Data
        // lines use.
        if (_value != null)
            PutValue(&_parser->m_values, &_value->m_value, _factorySpecific ? 1 : 0);
    }

    /// <summary>
    /// A new record for the device of DCF data: its identity and HART fields, FieldMate's device
    /// ID and a new DBKey.
    /// </summary>
    internal static int ReadFMDB(CFMDBDataParser* _parser, IFMHCSyncDataParser* _source)
    {
        // Only a DCF parser's header can be copied, since the cast below assumes a CDCFDataParser.
        if (_source == null || _source->m_fileType != SyncFileType.DCF)
            return ErrorCode.UnavailableReadParam;
        CDeviceHeader* header = &_parser->m_header;
        CopyHeader(header, &((CDCFDataParser*)_source)->m_header);
        ClearValues(&_parser->m_values);
        // Example: HART 5, manufacturer 0x37, device type 0x05, device ID 0x123456 gives
        // "3705123456"; with HART 7 and device type 0xE0A5 it gives "E0A5123456". Only the low 24
        // bits of the DCF device ID are used.
        string deviceId = MakeDeviceIDWithFM(null, header->m_hartProtocolRev, header->m_manufactureId, header->m_deviceType, (uint)header->m_deviceId);
        // The hexadecimal text is parsed back, so the header keeps FieldMate's form of the ID as a
        // number.
        header->m_deviceId = ulong.Parse(deviceId, NumberStyles.HexNumber);
        // A fresh GUID as 32 uppercase hexadecimal digits without dashes, so each call makes a new
        // record.
        SetText(&header->m_dbKey, Guid.NewGuid().ToString("N").ToUpperInvariant());
        return ErrorCode.SuccessToReadFile;
    }

    internal static int ReadFMDBFile(CFMDBDataParser* _parser, string _fileName)
    {
        if (!File.Exists(_fileName))
            return ErrorCode.FailToReadFile;
        Dictionary<string, Dictionary<string, string>> ini;
        try
        {
            ini = ReadIni(_fileName);
        }
        catch (FormatException)
        {
            return ErrorCode.IncorrectReadFileFormat;
        }
        // ReadIni may return null without throwing; that counts as a read failure, not a format
        // error.
        if (ini == null)
            return ErrorCode.FailToReadFile;

        CDeviceHeader* header = &_parser->m_header;
        // Header and values are cleared before any field is checked, so earlier data is gone even
        // if the read then fails.
        ClearHeader(header);
        ClearValues(&_parser->m_values);
        string dbKey = IniValue(ini, "DeviceInfo", "DBKey");
        string protocol = IniValue(ini, "DeviceInfo", "Protocol");
        ulong? manufactureId = ParseNumber(IniValue(ini, "DeviceInfo", "ManufacturerID"));
        ulong? deviceType = ParseNumber(IniValue(ini, "DeviceInfo", "DeviceType"));
        ulong? deviceRevision = ParseNumber(IniValue(ini, "DeviceInfo", "DeviceRevision"));
        // These five fields are required because they name the record folder (protocol, IDs,
        // revision, DBKey); the rest fall back to zero or are set from missing text.
        if (string.IsNullOrEmpty(dbKey) || string.IsNullOrEmpty(protocol) || !manufactureId.HasValue || !deviceType.HasValue || !deviceRevision.HasValue)
            return ErrorCode.IncorrectReadFileFormat;
        SetText(&header->m_dbKey, dbKey);
        SetText(&header->m_protocolType, protocol);
        header->m_manufactureId = (ushort)manufactureId.Value;
        header->m_deviceType = (ushort)deviceType.Value;
        header->m_deviceRevision = (ushort)deviceRevision.Value;
        // A missing or unreadable DeviceID leaves 0; other numbers are cast down to ushort, so
        // larger values keep only their low 16 bits.
        header->m_deviceId = ParseNumber(IniValue(ini, "DeviceInfo", "DeviceID")) ?? 0;
        header->m_address = (ushort)(ParseNumber(IniValue(ini, "DeviceInfo", "Address")) ?? 0);
        header->m_hartProtocolRev = (ushort)(ParseNumber(IniValue(ini, "DeviceInfo", "HARTProtocolRevision")) ?? 0);
        SetText(&header->m_deviceTag, IniValue(ini, "DeviceInfo", "Tag"));
        SetText(&header->m_deviceLongTag, IniValue(ini, "DeviceInfo", "LongTag"));
        SetText(&header->m_hartDescriptor, IniValue(ini, "DeviceInfo", "Descriptor"));
        SetText(&header->m_hartMessage, IniValue(ini, "DeviceInfo", "Message"));

        Dictionary<string, string> data;
        if (ini.TryGetValue("Data", out data))
        {
            // Only the values are read; the ValueN key names play no part.
            foreach (string line in data.Values)
            {
                string[] fields = line.Split(',');
                // A line must have exactly four comma-separated fields; any other count makes the
                // whole file a format error.
                ulong? index = fields.Length == 4 ? ParseNumber(fields[0]) : null;
                ulong? dataCode = fields.Length == 4 ? ParseNumber(fields[1]) : null;
                if (!index.HasValue || !dataCode.HasValue)
                    return ErrorCode.IncorrectReadFileFormat;
                try
                {
                    // The factory flag is 1 only for the exact text "1", and anything else reads
                    // as 0. A bad hex field stops the read with a format error.
                    AddValue(&_parser->m_values, (int)index.Value, (int)dataCode.Value, fields[2].Trim() == "1" ? 1 : 0, FromHex(fields[3].Trim()));
                }
                catch (FormatException)
                {
                    return ErrorCode.IncorrectReadFileFormat;
                }
            }
        }
        return ErrorCode.SuccessToReadFile;
    }

    internal static int WriteFMDBFile(CFMDBDataParser* _parser, string _fileName)
    {
        CDeviceHeader* header = &_parser->m_header;
        // ReadFMDBFile rejects a record without DBKey or Protocol, so such a header is not
        // written.
        if (header->m_dbKey.m_length == 0 || header->m_protocolType.m_length == 0)
            return ErrorCode.UnavailableWriteParam;
        var text = new StringBuilder();
        text.AppendLine("; FieldMate DB record");
        text.AppendLine("[DeviceInfo]");
        text.AppendLine("DBKey=" + GetText(&header->m_dbKey));
        text.AppendLine("Protocol=" + GetText(&header->m_protocolType));
        text.AppendLine("ManufacturerID=" + header->m_manufactureId);
        text.AppendLine("DeviceType=" + header->m_deviceType);
        text.AppendLine("DeviceRevision=" + header->m_deviceRevision);
        // DeviceID is written as hexadecimal with a 0x prefix; ManufacturerID, DeviceType,
        // DeviceRevision, Address and HARTProtocolRevision are written in decimal.
        text.AppendLine("DeviceID=0x" + header->m_deviceId.ToString("X"));
        text.AppendLine("Tag=" + GetText(&header->m_deviceTag));
        text.AppendLine("LongTag=" + GetText(&header->m_deviceLongTag));
        text.AppendLine("Address=" + header->m_address);
        text.AppendLine("HARTProtocolRevision=" + header->m_hartProtocolRev);
        text.AppendLine("Descriptor=" + GetText(&header->m_hartDescriptor));
        text.AppendLine("Message=" + GetText(&header->m_hartMessage));
        text.AppendLine("[Data]");
        for (int i = 0; i < _parser->m_values.m_count; ++i)
        {
            NativeValue* value = ValueAt(&_parser->m_values, i);
            // Keys are numbered from 1 in list order, e.g. the third value becomes Value3.
            text.AppendLine(string.Format("Value{0}={1},{2},{3},{4}", i + 1, value->m_index, value->m_dataCode, value->m_factorySpecific, ToHex(GetBytes(&value->m_data))));
        }
        try
        {
            // UTF-8 without a byte order mark; only exceptions that IsFileError accepts become
            // FailToWriteFile, others propagate.
            File.WriteAllText(_fileName, text.ToString(), new UTF8Encoding(false));
        }
        catch (Exception e) when (IsFileError(e))
        {
            return ErrorCode.FailToWriteFile;
        }
        return ErrorCode.SuccessToWriteFile;
    }

    /// <summary>
    /// Plain accessors for the header; the text fields can only be read here.
    /// </summary>
    internal static ushort GetManufactureID(CFMDBDataParser* _parser) { return _parser->m_header.m_manufactureId; }
    internal static void SetManufactureID(CFMDBDataParser* _parser, ushort _value) { _parser->m_header.m_manufactureId = _value; }
    internal static ushort GetDeviceType(CFMDBDataParser* _parser) { return _parser->m_header.m_deviceType; }
    internal static void SetDeviceType(CFMDBDataParser* _parser, ushort _value) { _parser->m_header.m_deviceType = _value; }
    internal static ushort GetDeviceRevision(CFMDBDataParser* _parser) { return _parser->m_header.m_deviceRevision; }
    internal static void SetDeviceRevision(CFMDBDataParser* _parser, ushort _value) { _parser->m_header.m_deviceRevision = _value; }
    internal static ulong GetDeviceID(CFMDBDataParser* _parser) { return _parser->m_header.m_deviceId; }
    internal static void SetDeviceID(CFMDBDataParser* _parser, ulong _value) { _parser->m_header.m_deviceId = _value; }
    internal static ushort GetHARTProtocolRev(CFMDBDataParser* _parser) { return _parser->m_header.m_hartProtocolRev; }
    internal static void SetHARTProtocolRev(CFMDBDataParser* _parser, ushort _value) { _parser->m_header.m_hartProtocolRev = _value; }
    internal static ushort GetAddress(CFMDBDataParser* _parser) { return _parser->m_header.m_address; }
    internal static void SetAddress(CFMDBDataParser* _parser, ushort _value) { _parser->m_header.m_address = _value; }
    internal static string GetProtocolType(CFMDBDataParser* _parser) { return GetText(&_parser->m_header.m_protocolType); }
    internal static string GetDeviceTag(CFMDBDataParser* _parser) { return GetText(&_parser->m_header.m_deviceTag); }
    internal static string GetDeviceLongTag(CFMDBDataParser* _parser) { return GetText(&_parser->m_header.m_deviceLongTag); }
    internal static string GetDBKey(CFMDBDataParser* _parser) { return GetText(&_parser->m_header.m_dbKey); }
    internal static string GetHARTDescriptor(CFMDBDataParser* _parser) { return GetText(&_parser->m_header.m_hartDescriptor); }
    internal static string GetHARTMessage(CFMDBDataParser* _parser) { return GetText(&_parser->m_header.m_hartMessage); }
}
