/*
 * Three native parser structs handle the DTM data of a HART device. The .dns parser gets its data
 * in one of two ways. It can copy a DCF parser's header and values, which needs the device's
 * symbol file and takes the DTM identity from FieldMate.ini [UDTM]. Or it can load a .dns XML
 * file; either way it can save one. The .txt parser holds the time, reason and DTM fields, plus a
 * text block that SetData builds from device and parameter data. The .xml parser holds a
 * DeviceData element as a string, set by SetData or SetXml, and wraps it in DTMData with a time
 * when written. The read calls return ErrorCode values for file and format problems.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using Welbetor.FM.FMHCSyncToolLib;

/// <summary>
/// DTM data of a HART device, as the DTM that FieldMate.ini's [UDTM] names keeps it:
/// - .dns, the data set (XML): DtmDataSet (fileVersion) with Device (identity, HART fields, time
///   as FILETIME, and fmTag, the name FieldMate shows under its tag mode), Dtm (name, vendor,
///   version, guid) and one Value (record, code, factorySpecific, bytes in hexadecimal) per value;
/// - .txt, what FieldMate lists of it: section [DTMData] with Time (local), Reason, DTMName,
///   DTMVendor, DTMVersion, DTMGuid, then the [Device] and [Parameter] lines of SetData;
/// - .xml, the device's parameters: DTMData (time) holding DeviceData (identity) with one
///   Parameter (name from the symbol file, record, code, value) per value.
/// </summary>
internal static unsafe partial class Module1
{
    /// <summary>
    /// Every .dns built from DCF data is stamped with this version, in place of the DCF's own.
    /// </summary>
    private const int DnsFileVersion = 1;
    /// <summary>
    /// Seven fraction digits keep the full tick precision, so a time written to .txt or .xml and
    /// parsed back keeps the same ticks. For example, half a second past a minute is written as
    /// ".5000000".
    /// </summary>
    private const string TimeFormat = "yyyy-MM-dd HH:mm:ss.fffffff";

    // ---- .dns ----

    internal static CFMUDTMDnsDataParser* ConstructCFMUDTMDnsDataParser(CFMUDTMDnsDataParser* _parser)
    {
        // The DNS tag marks this parser's type. The value slot setup matches the DCF parser.
        _parser->m_base.m_fileType = SyncFileType.DNS;
        InitSlots(&_parser->m_all.m_slots, &_parser->m_values);
        InitSlots(&_parser->m_selected.m_slots, &_parser->m_values);
        return _parser;
    }

    /// <summary>
    /// Besides the header, values and slots, this also frees the workspace folder and the four DTM
    /// text fields.
    /// </summary>
    internal static void DestructCFMUDTMDnsDataParser(CFMUDTMDnsDataParser* _parser)
    {
        FreeHeader(&_parser->m_header);
        FreeValues(&_parser->m_values);
        FreeSlots(&_parser->m_all.m_slots);
        FreeSlots(&_parser->m_selected.m_slots);
        FreeText(&_parser->m_workspaceFolder);
        FreeText(&_parser->m_dtmName);
        FreeText(&_parser->m_dtmVendor);
        FreeText(&_parser->m_dtmRevision);
        FreeText(&_parser->m_dtmGuid);
    }

    /// <summary>
    /// The pointer is into the parser, and each call refills the same m_all vector.
    /// </summary>
    internal static NativeDataVectorAlt* ReadDNS(CFMUDTMDnsDataParser* _parser)
    {
        SelectSlots(&_parser->m_all.m_slots, -1, 0, 0);
        return &_parser->m_all;
    }

    /// <summary>
    /// The filtered selection goes into m_selected, leaving m_all as it was.
    /// </summary>
    internal static NativeDataVectorAlt* Values(CFMUDTMDnsDataParser* _parser, int _index, int _beginDataCode, int _endDataCode)
    {
        SelectSlots(&_parser->m_selected.m_slots, _index, _beginDataCode, _endDataCode);
        return &_parser->m_selected;
    }

    /// <summary>
    /// The value is stored through the same PutValue as the DCF write, with the caller's bool
    /// stored as 1 or 0.
    /// </summary>
    internal static void WriteDNS(CFMUDTMDnsDataParser* _parser, CUDtmDataValue* _value, bool _factorySpecific)
    {
        if (_value != null)
            PutValue(&_parser->m_values, &_value->m_value, _factorySpecific ? 1 : 0);
    }

    /// <summary>A file name relative to the workspace folder, when one is set.</summary>
    private static string DnsPath(CFMUDTMDnsDataParser* _parser, sbyte* _fileName)
    {
        // Only a non-empty relative name is joined to the workspace. For example, workspace
        // "/tmp/ws" with "a.dns" gives "/tmp/ws/a.dns". Rooted names, empty names, and any name
        // when no workspace is set are used as given.
        string path = FilePath(_fileName);
        string workspace = GetText(&_parser->m_workspaceFolder);
        if (path.Length != 0 && !Path.IsPathRooted(path) && workspace.Length != 0)
            path = Path.Combine(workspace, path);
        return path;
    }

    /// <summary>DTM data of DCF data; the device needs its symbol file.</summary>
    internal static int ReadDNS(CFMUDTMDnsDataParser* _parser, IFMHCSyncDataParser* _source)
    {
        // Only a DCF parser is accepted as the source.
        if (_source == null || _source->m_fileType != SyncFileType.DCF)
            return ErrorCode.UnavailableReadParam;
        CDCFDataParser* source = (CDCFDataParser*)_source;
        CDeviceHeader* header = &source->m_header;
        // The symbol-file check runs first, so nothing is copied when it fails.
        if (SymbolNames(header->m_manufactureId, header->m_deviceType, header->m_deviceRevision) == null)
            return ErrorCode.NoSymbolFile;
        CopyHeader(&_parser->m_header, header);
        CopyValues(&_parser->m_values, &source->m_values);
        // The version is replaced after CopyHeader has copied the DCF's own.
        _parser->m_header.m_fileVersion = DnsFileVersion;
        // The Name, Vendor, Version and Guid keys of [UDTM] in FieldMate.ini become the DTM fields
        // that are written into the Dtm element.
        var ini = FieldMateIni(FieldMateFolder(), "FieldMate.ini");
        SetText(&_parser->m_dtmName, IniValue(ini, "UDTM", "Name"));
        SetText(&_parser->m_dtmVendor, IniValue(ini, "UDTM", "Vendor"));
        SetText(&_parser->m_dtmRevision, IniValue(ini, "UDTM", "Version"));
        SetText(&_parser->m_dtmGuid, IniValue(ini, "UDTM", "Guid"));
        return ErrorCode.SuccessToReadFile;
    }

    internal static int ReadDNS(CFMUDTMDnsDataParser* _parser, sbyte* _fileName)
    {
        string path = DnsPath(_parser, _fileName);
        XDocument document;
        long size;
        try
        {
            // The size is taken from disk before loading. Both calls sit inside the try, so a
            // missing file gives FailToReadFile. XmlException is caught first, so malformed XML
            // maps to a format error rather than a file error.
            size = new FileInfo(path).Length;
            document = XDocument.Load(path);
        }
        catch (XmlException)
        {
            return ErrorCode.IncorrectReadFileFormat;
        }
        catch (Exception e) when (IsFileError(e))
        {
            return ErrorCode.FailToReadFile;
        }

        CDeviceHeader* header = &_parser->m_header;
        // The parser is cleared only after the load succeeds. A file that loads but fails the
        // element checks leaves the parser empty.
        ClearHeader(header);
        ClearValues(&_parser->m_values);
        XElement root = document.Root;
        XElement device = root.Element("Device");
        XElement dtm = root.Element("Dtm");
        if (root.Name != "DtmDataSet" || device == null || dtm == null)
            return ErrorCode.IncorrectReadFileFormat;
        try
        {
            // The explicit XAttribute casts throw ArgumentNullException for a missing attribute,
            // FormatException for bad text and OverflowException for out-of-range numbers. The
            // catch below turns all three into a format error.
            header->m_fileVersion = (int)root.Attribute("fileVersion");
            // The file size is the byte length on disk, not a value stored in the file.
            header->m_fileSize = (int)size;
            header->m_manufactureId = (ushort)(uint)device.Attribute("manufacturerID");
            header->m_deviceType = (ushort)(uint)device.Attribute("deviceType");
            header->m_deviceRevision = (ushort)(uint)device.Attribute("deviceRevision");
            header->m_deviceId = (ulong)device.Attribute("deviceID");
            header->m_address = (ushort)(uint)device.Attribute("address");
            header->m_hartProtocolRev = (ushort)(uint)device.Attribute("hartProtocolRevision");
            header->m_time = (ulong)device.Attribute("time");
            SetText(&header->m_protocolType, (string)device.Attribute("protocol"));
            SetText(&header->m_deviceTag, (string)device.Attribute("tag"));
            SetText(&header->m_deviceLongTag, (string)device.Attribute("longTag"));
            SetText(&header->m_hartDescriptor, (string)device.Attribute("descriptor"));
            SetText(&header->m_hartMessage, (string)device.Attribute("message"));
            SetText(&header->m_ddFileName, (string)device.Attribute("ddFileName"));
            SetText(&_parser->m_dtmName, (string)dtm.Attribute("name"));
            SetText(&_parser->m_dtmVendor, (string)dtm.Attribute("vendor"));
            SetText(&_parser->m_dtmRevision, (string)dtm.Attribute("version"));
            SetText(&_parser->m_dtmGuid, (string)dtm.Attribute("guid"));
            // Values are added in document order. FromHex turns each element's hex text back into
            // bytes.
            foreach (XElement value in root.Elements("Value"))
                AddValue(&_parser->m_values, (int)value.Attribute("record"), (int)value.Attribute("code"), (int)value.Attribute("factorySpecific"), FromHex(value.Value));
        }
        catch (Exception e) when (e is ArgumentNullException || e is FormatException || e is OverflowException)
        {
            return ErrorCode.IncorrectReadFileFormat;
        }
        return ErrorCode.SuccessToReadFile;
    }

    internal static int WriteDNS(CFMUDTMDnsDataParser* _parser, sbyte* _fileName)
    {
        CDeviceHeader* header = &_parser->m_header;
        // A parser that was never filled has no protocol text, so writing it fails with
        // UnavailableWriteParam.
        if (header->m_protocolType.m_length == 0)
            return ErrorCode.UnavailableWriteParam;
        // The tagMode and fmTag attributes are written here but not read back by the .dns file
        // read. GetExtendedTag computes fmTag from the tag mode, the protocol revision and the
        // four tag-related fields.
        var root = new XElement("DtmDataSet",
            new XAttribute("fileVersion", header->m_fileVersion),
            new XElement("Device",
                new XAttribute("protocol", GetText(&header->m_protocolType)),
                new XAttribute("manufacturerID", header->m_manufactureId),
                new XAttribute("deviceType", header->m_deviceType),
                new XAttribute("deviceRevision", header->m_deviceRevision),
                new XAttribute("deviceID", header->m_deviceId),
                new XAttribute("address", header->m_address),
                new XAttribute("hartProtocolRevision", header->m_hartProtocolRev),
                new XAttribute("time", header->m_time),
                new XAttribute("tag", GetText(&header->m_deviceTag)),
                new XAttribute("longTag", GetText(&header->m_deviceLongTag)),
                new XAttribute("descriptor", GetText(&header->m_hartDescriptor)),
                new XAttribute("message", GetText(&header->m_hartMessage)),
                new XAttribute("ddFileName", GetText(&header->m_ddFileName)),
                new XAttribute("tagMode", _parser->m_tagMode),
                new XAttribute("fmTag", GetExtendedTag(null, _parser->m_tagMode, header->m_hartProtocolRev, GetText(&header->m_deviceTag),
                    GetText(&header->m_hartDescriptor), GetText(&header->m_hartMessage), GetText(&header->m_deviceLongTag)))),
            new XElement("Dtm",
                new XAttribute("name", GetText(&_parser->m_dtmName)),
                new XAttribute("vendor", GetText(&_parser->m_dtmVendor)),
                new XAttribute("version", GetText(&_parser->m_dtmRevision)),
                new XAttribute("guid", GetText(&_parser->m_dtmGuid))));
        // Each stored value becomes one Value element holding its bytes as hex text. For example,
        // the bytes 42 C8 00 00 become "42C80000".
        for (int i = 0; i < _parser->m_values.m_count; ++i)
        {
            NativeValue* value = ValueAt(&_parser->m_values, i);
            root.Add(new XElement("Value",
                new XAttribute("record", value->m_index),
                new XAttribute("code", value->m_dataCode),
                new XAttribute("factorySpecific", value->m_factorySpecific),
                ToHex(GetBytes(&value->m_data))));
        }
        // The path is resolved against the workspace only when the file is saved.
        string path = DnsPath(_parser, _fileName);
        try
        {
            new XDocument(new XDeclaration("1.0", "utf-8", null), root).Save(path);
            // After the save, the header holds the saved file's byte length read from disk.
            header->m_fileSize = (int)new FileInfo(path).Length;
        }
        catch (Exception e) when (IsFileError(e))
        {
            return ErrorCode.FailToWriteFile;
        }
        return ErrorCode.SuccessToWriteFile;
    }

    /// <summary>The device's parameters as XML, named from its symbol file where it has one.</summary>
    internal static string GetXmlData(CFMUDTMDnsDataParser* _parser)
    {
        // Names are looked up by SymbolKey of record index and data code. Without a symbol file
        // the lookup is empty, and every name is written as "".
        CDeviceHeader* header = &_parser->m_header;
        Dictionary<long, string> names = SymbolNames(header->m_manufactureId, header->m_deviceType, header->m_deviceRevision)
            ?? new Dictionary<long, string>();
        XElement device = DeviceXml(GetText(&header->m_protocolType), header->m_manufactureId, header->m_deviceType,
            header->m_deviceRevision, header->m_deviceId, GetText(&header->m_deviceTag));
        for (int i = 0; i < _parser->m_values.m_count; ++i)
        {
            NativeValue* value = ValueAt(&_parser->m_values, i);
            string name;
            names.TryGetValue(SymbolKey(value->m_index, value->m_dataCode), out name);
            device.Add(new XElement("Parameter",
                new XAttribute("name", name ?? ""),
                new XAttribute("record", value->m_index),
                new XAttribute("code", value->m_dataCode),
                new XAttribute("value", ToHex(GetBytes(&value->m_data)))));
        }
        // Only the DeviceData element is returned, with no XML declaration. That is the shape
        // WriteXmlFile parses and wraps in DTMData.
        return device.ToString();
    }

    /// <summary>
    /// Both GetXmlData and the .xml parser's SetData build their DeviceData element here. SetData
    /// passes an empty protocol.
    /// </summary>
    private static XElement DeviceXml(string _protocolType, ushort _manufactureId, ushort _deviceType, ushort _deviceRevision, ulong _deviceId, string _deviceTag)
    {
        return new XElement("DeviceData",
            new XAttribute("protocol", _protocolType),
            new XAttribute("manufacturerID", _manufactureId),
            new XAttribute("deviceType", _deviceType),
            new XAttribute("deviceRevision", _deviceRevision),
            new XAttribute("deviceID", _deviceId),
            new XAttribute("tag", _deviceTag));
    }

    internal static void SetWorkSpaceFolderPath(CFMUDTMDnsDataParser* _parser, string _folder) { SetText(&_parser->m_workspaceFolder, _folder); }
    internal static void SetFMTagMode(CFMUDTMDnsDataParser* _parser, int _tagMode) { _parser->m_tagMode = _tagMode; }
    internal static int GetDNSFileVersion(CFMUDTMDnsDataParser* _parser) { return _parser->m_header.m_fileVersion; }
    internal static void SetDNSFileVersion(CFMUDTMDnsDataParser* _parser, int _value) { _parser->m_header.m_fileVersion = _value; }
    internal static int GetDNSFileSize(CFMUDTMDnsDataParser* _parser) { return _parser->m_header.m_fileSize; }
    internal static void SetDNSFileSize(CFMUDTMDnsDataParser* _parser, int _value) { _parser->m_header.m_fileSize = _value; }
    internal static ushort GetDNSManufactureID(CFMUDTMDnsDataParser* _parser) { return _parser->m_header.m_manufactureId; }
    internal static void SetDNSManufactureID(CFMUDTMDnsDataParser* _parser, ushort _value) { _parser->m_header.m_manufactureId = _value; }
    internal static ushort GetDNSDeviceType(CFMUDTMDnsDataParser* _parser) { return _parser->m_header.m_deviceType; }
    internal static void SetDNSDeviceType(CFMUDTMDnsDataParser* _parser, ushort _value) { _parser->m_header.m_deviceType = _value; }
    internal static ushort GetDNSDeviceRevision(CFMUDTMDnsDataParser* _parser) { return _parser->m_header.m_deviceRevision; }
    internal static void SetDNSDeviceRevision(CFMUDTMDnsDataParser* _parser, ushort _value) { _parser->m_header.m_deviceRevision = _value; }
    internal static uint GetDNSDeviceID(CFMUDTMDnsDataParser* _parser) { return (uint)_parser->m_header.m_deviceId; }
    internal static void SetDNSDeviceID(CFMUDTMDnsDataParser* _parser, uint _value) { _parser->m_header.m_deviceId = _value; }
    internal static ushort GetDNSAddress(CFMUDTMDnsDataParser* _parser) { return _parser->m_header.m_address; }
    internal static void SetDNSAddress(CFMUDTMDnsDataParser* _parser, ushort _value) { _parser->m_header.m_address = _value; }
    internal static ulong GetDNSTime(CFMUDTMDnsDataParser* _parser) { return _parser->m_header.m_time; }
    internal static void SetDNSTime(CFMUDTMDnsDataParser* _parser, ulong _value) { _parser->m_header.m_time = _value; }
    internal static string GetDNSProtocolType(CFMUDTMDnsDataParser* _parser) { return GetText(&_parser->m_header.m_protocolType); }
    internal static string GetDNSDeviceTag(CFMUDTMDnsDataParser* _parser) { return GetText(&_parser->m_header.m_deviceTag); }
    internal static string GetDTMName(CFMUDTMDnsDataParser* _parser) { return GetText(&_parser->m_dtmName); }
    internal static string GetDTMVendor(CFMUDTMDnsDataParser* _parser) { return GetText(&_parser->m_dtmVendor); }
    internal static string GetDTMRevision(CFMUDTMDnsDataParser* _parser) { return GetText(&_parser->m_dtmRevision); }
    internal static string GetDTMGuid(CFMUDTMDnsDataParser* _parser) { return GetText(&_parser->m_dtmGuid); }

    // ---- .txt ----

    internal static CFMDTMTxtDataParser* ConstructCFMDTMTxtDataParser(CFMDTMTxtDataParser* _parser)
    {
        // The .txt parser holds no values, so it sets up no slots.
        _parser->m_base.m_fileType = SyncFileType.DBTXT;
        return _parser;
    }

    internal static void DestructCFMDTMTxtDataParser(CFMDTMTxtDataParser* _parser)
    {
        FreeText(&_parser->m_reason);
        FreeText(&_parser->m_dtmName);
        FreeText(&_parser->m_dtmVendor);
        FreeText(&_parser->m_dtmVersion);
        FreeText(&_parser->m_dtmGuid);
        FreeText(&_parser->m_deviceData);
    }

    /// <summary>Keeps the device and parameter lines that Write puts after the DTM data.</summary>
    internal static void SetData(CFMDTMTxtDataParser* _parser, CFMDTMTxtDeviceData* _device, CFMDTMTxtParameterData* _parameters, uint _parameterNum)
    {
        // Each call replaces the stored block. Numbers are written in decimal, so a manufacturer
        // ID of 0x37 is written as "ManufacturerID=55". Names, values and the tag are escaped so
        // each entry stays on one line.
        var text = new StringBuilder();
        CDTMDeviceData* device = &_device->m_data;
        text.AppendLine("[Device]");
        text.AppendLine("ManufacturerID=" + device->m_manufactureId);
        text.AppendLine("DeviceType=" + device->m_deviceType);
        text.AppendLine("DeviceRevision=" + device->m_deviceRevision);
        text.AppendLine("DeviceID=" + device->m_deviceId);
        text.AppendLine("Tag=" + Escape(GetText(&device->m_deviceTag)));
        text.AppendLine("[Parameter]");
        // Entries 0 through _parameterNum - 1 are read from the array, so the caller must supply
        // at least that many.
        for (uint i = 0; i < _parameterNum; ++i)
            text.AppendLine(Escape(GetText(&_parameters[i].m_data.m_name)) + "=" + Escape(GetText(&_parameters[i].m_data.m_value)));
        SetText(&_parser->m_deviceData, text.ToString());
    }

    internal static int ReadTxtFile(CFMDTMTxtDataParser* _parser, string _fileName)
    {
        // A missing file fails before any parsing starts.
        if (!File.Exists(_fileName))
            return ErrorCode.FailToReadFile;
        Dictionary<string, Dictionary<string, string>> ini;
        try
        {
            // A FormatException from ReadIni counts as a bad format, while a null result counts as
            // a failed read.
            ini = ReadIni(_fileName);
        }
        catch (FormatException)
        {
            return ErrorCode.IncorrectReadFileFormat;
        }
        if (ini == null)
            return ErrorCode.FailToReadFile;
        DateTime time;
        // Only the [DTMData] section and a Time in the exact format are required. Missing keys
        // become "" through Unescape.
        if (!ini.ContainsKey("DTMData")
            || !DateTime.TryParseExact(IniValue(ini, "DTMData", "Time"), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out time))
            return ErrorCode.IncorrectReadFileFormat;
        // The parsed ticks are stored through structLongToullong, and the write reverses them
        // through ulltoStructLong.
        _parser->m_time = structLongToullong(time.Ticks);
        SetText(&_parser->m_reason, Unescape(IniValue(ini, "DTMData", "Reason")));
        SetText(&_parser->m_dtmName, Unescape(IniValue(ini, "DTMData", "DTMName")));
        SetText(&_parser->m_dtmVendor, Unescape(IniValue(ini, "DTMData", "DTMVendor")));
        SetText(&_parser->m_dtmVersion, Unescape(IniValue(ini, "DTMData", "DTMVersion")));
        SetText(&_parser->m_dtmGuid, Unescape(IniValue(ini, "DTMData", "DTMGuid")));
        return ErrorCode.SuccessToReadFile;
    }

    internal static int WriteTxtFile(CFMDTMTxtDataParser* _parser, string _fileName)
    {
        var text = new StringBuilder();
        text.AppendLine("; DTM data of a FieldMate DB record");
        text.AppendLine("[DTMData]");
        // The ticks are formatted with TimeFormat in the invariant culture, so a read can parse
        // them back exactly.
        text.AppendLine("Time=" + new DateTime(ulltoStructLong(_parser->m_time)).ToString(TimeFormat, CultureInfo.InvariantCulture));
        text.AppendLine("Reason=" + Escape(GetText(&_parser->m_reason)));
        text.AppendLine("DTMName=" + Escape(GetText(&_parser->m_dtmName)));
        text.AppendLine("DTMVendor=" + Escape(GetText(&_parser->m_dtmVendor)));
        text.AppendLine("DTMVersion=" + Escape(GetText(&_parser->m_dtmVersion)));
        text.AppendLine("DTMGuid=" + Escape(GetText(&_parser->m_dtmGuid)));
        // The device block already ends in a newline, because SetData builds it with AppendLine.
        text.Append(GetText(&_parser->m_deviceData));
        try
        {
            // The file is written as UTF-8 without a byte order mark.
            File.WriteAllText(_fileName, text.ToString(), new UTF8Encoding(false));
        }
        catch (Exception e) when (IsFileError(e))
        {
            return ErrorCode.FailToWriteFile;
        }
        return ErrorCode.SuccessToWriteFile;
    }

    /// <summary>One line per value: backslashes and line breaks are written as \\ and \n.</summary>
    private static string Escape(string _text)
    {
        // Backslashes are doubled first, so the backslashes added for line breaks are not doubled
        // again. "\r\n" is replaced before "\n" and "\r", so one CRLF becomes a single \n. For
        // example, a\b, then a line break, then c is written as a\\b\nc.
        return _text.Replace("\\", "\\\\").Replace("\r\n", "\\n").Replace("\n", "\\n").Replace("\r", "\\n");
    }

    private static string Unescape(string _text)
    {
        if (_text == null)
            return "";
        var text = new StringBuilder();
        for (int i = 0; i < _text.Length; ++i)
        {
            // A backslash followed by any character yields that character, except n, which yields
            // Environment.NewLine. A lone backslash at the end is kept as it stands.
            if (_text[i] == '\\' && i + 1 < _text.Length)
            {
                ++i;
                text.Append(_text[i] == 'n' ? Environment.NewLine : _text[i].ToString());
            }
            else
                text.Append(_text[i]);
        }
        return text.ToString();
    }

    /// <summary>
    /// The time is the raw value set by the read or by Setm_time.
    /// </summary>
    internal static ulong Getm_time(CFMDTMTxtDataParser* _parser) { return _parser->m_time; }
    internal static void Setm_time(CFMDTMTxtDataParser* _parser, ulong _time) { _parser->m_time = _time; }
    internal static string GetReason(CFMDTMTxtDataParser* _parser) { return GetText(&_parser->m_reason); }
    internal static void SetReason(CFMDTMTxtDataParser* _parser, string _value) { SetText(&_parser->m_reason, _value); }
    internal static string GetDTMName(CFMDTMTxtDataParser* _parser) { return GetText(&_parser->m_dtmName); }
    internal static void SetDTMName(CFMDTMTxtDataParser* _parser, string _value) { SetText(&_parser->m_dtmName, _value); }
    internal static string GetDTMVendor(CFMDTMTxtDataParser* _parser) { return GetText(&_parser->m_dtmVendor); }
    internal static void SetDTMVendor(CFMDTMTxtDataParser* _parser, string _value) { SetText(&_parser->m_dtmVendor, _value); }
    internal static string GetDTMVersion(CFMDTMTxtDataParser* _parser) { return GetText(&_parser->m_dtmVersion); }
    internal static void SetDTMVersion(CFMDTMTxtDataParser* _parser, string _value) { SetText(&_parser->m_dtmVersion, _value); }
    internal static void SetDTMGuid(CFMDTMTxtDataParser* _parser, string _value) { SetText(&_parser->m_dtmGuid, _value); }

    // ---- .xml ----

    internal static CFMDTMXmlDataParser* ConstructCFMDTMXmlDataParser(CFMDTMXmlDataParser* _parser)
    {
        // The DBXML tag marks this parser's type. It keeps only an XML string and a time.
        _parser->m_base.m_fileType = SyncFileType.DBXML;
        return _parser;
    }

    internal static void DestructCFMDTMXmlDataParser(CFMDTMXmlDataParser* _parser)
    {
        FreeText(&_parser->m_xml);
    }

    /// <summary>The XML data of a device and its named parameter values.</summary>
    internal static void SetData(CFMDTMXmlDataParser* _parser, CFMDTMXmlDeviceData* _device, CFMDTMXmlParameterData* _parameters, uint _parameterNum)
    {
        // Unlike GetXmlData, this writes an empty protocol, and each Parameter carries only a name
        // and a value, with no record or code.
        CDTMDeviceData* device = &_device->m_data;
        XElement xml = DeviceXml("", device->m_manufactureId, device->m_deviceType, device->m_deviceRevision, device->m_deviceId, GetText(&device->m_deviceTag));
        for (uint i = 0; i < _parameterNum; ++i)
            xml.Add(new XElement("Parameter",
                new XAttribute("name", GetText(&_parameters[i].m_data.m_name)),
                new XAttribute("value", GetText(&_parameters[i].m_data.m_value))));
        // The element is kept as a string, replacing any earlier one. WriteXmlFile parses it
        // again.
        SetText(&_parser->m_xml, xml.ToString());
    }

    internal static int ReadXmlFile(CFMDTMXmlDataParser* _parser, string _fileName)
    {
        XDocument document;
        try
        {
            // XmlException is caught before the file-error filter, so malformed XML reports a bad
            // format.
            document = XDocument.Load(_fileName);
        }
        catch (XmlException)
        {
            return ErrorCode.IncorrectReadFileFormat;
        }
        catch (Exception e) when (IsFileError(e))
        {
            return ErrorCode.FailToReadFile;
        }
        // The first child node must be an element; a leading comment or text node fails the check
        // below.
        XElement data = document.Root.FirstNode as XElement;
        DateTime time;
        // Both the root's name and its time attribute are checked, the time in TimeFormat.
        if (document.Root.Name != "DTMData" || data == null
            || !DateTime.TryParseExact((string)document.Root.Attribute("time"), TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out time))
            return ErrorCode.IncorrectReadFileFormat;
        _parser->m_time = structLongToullong(time.Ticks);
        // Only the inner element is kept; the DTMData wrapper is rebuilt on write.
        SetText(&_parser->m_xml, data.ToString());
        return ErrorCode.SuccessToReadFile;
    }

    internal static int WriteXmlFile(CFMDTMXmlDataParser* _parser, string _fileName)
    {
        XElement data;
        try
        {
            // A stored string that isn't well-formed XML fails the write with
            // UnavailableWriteParam before any file is touched.
            data = XElement.Parse(GetText(&_parser->m_xml));
        }
        catch (XmlException)
        {
            return ErrorCode.UnavailableWriteParam;
        }
        // The wrapper gets the time from m_time, in the same format as the .txt file.
        var root = new XElement("DTMData",
            new XAttribute("time", new DateTime(ulltoStructLong(_parser->m_time)).ToString(TimeFormat, CultureInfo.InvariantCulture)),
            data);
        try
        {
            new XDocument(new XDeclaration("1.0", "utf-8", null), root).Save(_fileName);
        }
        catch (Exception e) when (IsFileError(e))
        {
            return ErrorCode.FailToWriteFile;
        }
        return ErrorCode.SuccessToWriteFile;
    }

    internal static ulong Getm_time(CFMDTMXmlDataParser* _parser) { return _parser->m_time; }
    internal static void Setm_time(CFMDTMXmlDataParser* _parser, ulong _time) { _parser->m_time = _time; }
    internal static void SetXml(CFMDTMXmlDataParser* _parser, string _xml) { SetText(&_parser->m_xml, _xml); }
}
