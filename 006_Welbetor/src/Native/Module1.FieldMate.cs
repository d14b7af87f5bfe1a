using System;
using System.Collections.Generic;
using System.IO;

/// <summary>
/// What the tool asks of FieldMate, the host program: its install folder (named by the
/// FIELDMATE_HOME environment variable), and in it FieldMate.ini (edition, tag mode, DB folder,
/// the DTM that takes HART data), DeviceList.ini (vendor and device names), the symbol files
/// Symbol/MMMM/TTTT/RR.sym and the device pictures Picture/PROTOCOL/MMMM/TTTT/*.bmp
/// (M manufacturer ID, T device type, R device revision, in hexadecimal).
/// A FieldMate DB record is the folder DB/PROTOCOL/MMMM/TTTT/RR/DBKEY with DeviceInfo.ini and the
/// folders DTM, FM and PM.
/// </summary>
internal static unsafe partial class Module1
{
    internal const string FieldMateHomeSetting = "FIELDMATE_HOME";

    /// <summary>FieldMate's install folder, or null when it is not installed.</summary>
    internal static string FieldMateFolder()
    {
        string folder = Environment.GetEnvironmentVariable(FieldMateHomeSetting);
        if (string.IsNullOrEmpty(folder) || !File.Exists(Path.Combine(folder, "FieldMate.ini")))
            return null;
        return Path.GetFullPath(folder);
    }

    /// <summary>An ini file of the install folder, or null when there is none or it is unreadable.</summary>
    internal static Dictionary<string, Dictionary<string, string>> FieldMateIni(string _installPath, string _fileName)
    {
        if (string.IsNullOrEmpty(_installPath))
            return null;
        try
        {
            return ReadIni(Path.Combine(_installPath, _fileName));
        }
        catch (FormatException)
        {
            return null;
        }
    }

    internal static CFMHCUsingDBUtility* ConstructCFMHCUsingDBUtility(CFMHCUsingDBUtility* _utility)
    {
        return _utility;
    }

    internal static void DestructCFMHCUsingDBUtility(CFMHCUsingDBUtility* _utility)
    {
    }

    /// <summary>FM_BASIC (0) or FM_ADVANCE (1) as FieldMate.ini says; -1 when not installed.</summary>
    internal static int GetFMInstallEdition(CFMHCUsingDBUtility* _utility)
    {
        ulong? edition = ParseNumber(IniValue(FieldMateIni(FieldMateFolder(), "FieldMate.ini"), "FieldMate", "Edition"));
        return edition.HasValue && edition.Value <= 1 ? (int)edition.Value : -1;
    }

    /// <summary>How FieldMate names HART devices (see GetExtendedTag); 0 when not set.</summary>
    internal static int GetFMTagMode(CFMHCUsingDBUtility* _utility)
    {
        ulong? tagMode = ParseNumber(IniValue(FieldMateIni(FieldMateFolder(), "FieldMate.ini"), "FieldMate", "TagMode"));
        return tagMode.HasValue ? (int)tagMode.Value : 0;
    }

    internal static string GetFMInstallPath(CFMHCUsingDBUtility* _utility)
    {
        return FieldMateFolder() ?? "";
    }

    /// <summary>The DB folder of an install folder: FieldMate.ini's DBPath, relative to it (DB when not set).</summary>
    internal static string GetFMDBPath(CFMHCUsingDBUtility* _utility, string _installPath)
    {
        if (string.IsNullOrEmpty(_installPath))
            return "";
        string dbPath = IniValue(FieldMateIni(_installPath, "FieldMate.ini"), "FieldMate", "DBPath");
        return Path.GetFullPath(Path.Combine(_installPath, string.IsNullOrEmpty(dbPath) ? "DB" : dbPath));
    }

    internal static string GetRecordPath(string _dbPath, string _protocolType, int _manufactureId, int _deviceType, int _deviceRevision, string _dbKey)
    {
        return Path.Combine(_dbPath, _protocolType ?? "", _manufactureId.ToString("X4"), _deviceType.ToString("X4"), _deviceRevision.ToString("X2"), _dbKey ?? "");
    }

    internal static Dictionary<int, string> GetVendorList(CFMHCUsingDBUtility* _utility)
    {
        return NameList(FieldMateIni(FieldMateFolder(), "DeviceList.ini"), "Vendor");
    }

    internal static Dictionary<int, string> GetDeviceList(CFMHCUsingDBUtility* _utility, int _manufactureId)
    {
        var ini = FieldMateIni(FieldMateFolder(), "DeviceList.ini");
        if (ini != null)
            foreach (string section in ini.Keys)
                if (section.StartsWith("Device.", StringComparison.OrdinalIgnoreCase) && ParseNumber(section.Substring(7)) == (ulong)_manufactureId)
                    return NameList(ini, section);
        return new Dictionary<int, string>();
    }

    private static Dictionary<int, string> NameList(Dictionary<string, Dictionary<string, string>> _ini, string _section)
    {
        var names = new Dictionary<int, string>();
        Dictionary<string, string> section;
        if (_ini != null && _ini.TryGetValue(_section, out section))
            foreach (var entry in section)
            {
                ulong? id = ParseNumber(entry.Key);
                if (id.HasValue)
                    names[(int)id.Value] = entry.Value;
            }
        return names;
    }

    internal static string GetSymbolFileName(CFMHCUsingDBUtility* _utility, int _manufactureId, int _deviceType, int _deviceRevision)
    {
        string folder = FieldMateFolder();
        if (folder == null)
            return "";
        return Path.Combine(folder, "Symbol", _manufactureId.ToString("X4"), _deviceType.ToString("X4"), _deviceRevision.ToString("X2") + ".sym");
    }

    /// <summary>
    /// The parameter names of a symbol file ([Parameter] record.code=name), keyed by record index
    /// and data code; null when the device has no symbol file.
    /// </summary>
    internal static Dictionary<long, string> SymbolNames(int _manufactureId, int _deviceType, int _deviceRevision)
    {
        string fileName = GetSymbolFileName(null, _manufactureId, _deviceType, _deviceRevision);
        if (!File.Exists(fileName))
            return null;
        var names = new Dictionary<long, string>();
        Dictionary<string, string> section;
        Dictionary<string, Dictionary<string, string>> ini = null;
        try
        {
            ini = ReadIni(fileName);
        }
        catch (FormatException)
        {
        }
        if (ini != null && ini.TryGetValue("Parameter", out section))
            foreach (var entry in section)
            {
                string[] key = entry.Key.Split('.');
                ulong? index = key.Length == 2 ? ParseNumber(key[0]) : null;
                ulong? dataCode = key.Length == 2 ? ParseNumber(key[1]) : null;
                if (index.HasValue && dataCode.HasValue)
                    names[SymbolKey((int)index.Value, (int)dataCode.Value)] = entry.Value;
            }
        return names;
    }

    internal static long SymbolKey(int _index, int _dataCode)
    {
        return ((long)_index << 32) | (uint)_dataCode;
    }

    internal static string GetPictureFolderPath(CFMHCUsingDBUtility* _utility, string _protocolType, int _manufactureId, int _deviceType)
    {
        string folder = FieldMateFolder();
        if (folder == null)
            return "";
        return Path.Combine(folder, "Picture", _protocolType ?? "", _manufactureId.ToString("X4"), _deviceType.ToString("X4"));
    }

    /// <summary>
    /// FieldMate's device ID of a HART device, in hexadecimal: its unique identifier, the
    /// expanded device type and the device ID from HART 7 on, the manufacturer ID, device type
    /// and device ID before.
    /// </summary>
    internal static string MakeDeviceIDWithFM(CFMHCUsingDBUtility* _utility, ushort _hartProtocolRev, ushort _manufactureId, ushort _deviceType, uint _deviceId)
    {
        ulong id = _deviceId & 0xFFFFFFUL;
        if (_hartProtocolRev >= 7)
            id |= (ulong)_deviceType << 24;
        else
            id |= ((ulong)(_manufactureId & 0xFF) << 32) | ((ulong)(_deviceType & 0xFF) << 24);
        return id.ToString("X10");
    }

    /// <summary>
    /// The name FieldMate shows for a HART device under its tag mode: 1 the long tag (HART 6 on,
    /// when set), 2 the tag and descriptor, 3 the tag and message, otherwise the tag.
    /// </summary>
    internal static string GetExtendedTag(CFMHCUsingDBUtility* _utility, int _tagMode, int _hartRev, string _deviceTag, string _descriptor, string _message, string _longTag)
    {
        string tag = (_deviceTag ?? "").Trim();
        switch (_tagMode)
        {
            case 1:
                return _hartRev >= 6 && !string.IsNullOrEmpty((_longTag ?? "").Trim()) ? _longTag.Trim() : tag;
            case 2:
                return tag + "_" + (_descriptor ?? "").Trim();
            case 3:
                return tag + "_" + (_message ?? "").Trim();
            default:
                return tag;
        }
    }
}
