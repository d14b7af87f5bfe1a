/*
 * Manages the native-heap data behind the parsers: zeroed memory blocks, UTF-8 byte runs kept with
 * a trailing zero, growable pools of separately allocated values, and slot views that pick values
 * out of a pool by record index and data-code range. Values enter a pool through AddValue or
 * PutValue and are read back by calling SelectSlots and then SlotAt or At, so a view shows the
 * pool as it was at its last SelectSlots. Whoever owns a text, pool or header frees it with
 * FreeText, FreeValues or FreeHeader, and the copy helpers clear their target before filling it.
 * Read and Write choose a parser by the file-type code at its head. The rest are helpers for ini
 * files, numbers, hex text and FILETIME ticks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Welbetor.FM.FMHCSyncToolLib;

/// <summary>
/// The native half of FMHCSyncToolLib: memory, native text, value pools and the vectors that the
/// wrappers count. The file formats are in the other parts of this class.
/// </summary>
internal static unsafe partial class Module1
{
    // ---- memory ----

    /// <summary>Zeroed native memory; never null (an allocation failure throws).</summary>
    internal static void* @new(uint _size)
    {
        // A zero size still allocates one byte, so the result is always a real block. AllocHGlobal
        // leaves memory uninitialised, so the loop zeroes the _size bytes the caller asked for.
        byte* memory = (byte*)Marshal.AllocHGlobal((IntPtr)(_size == 0 ? 1 : _size));
        for (uint i = 0; i < _size; ++i)
            memory[i] = 0;
        return memory;
    }

    internal static void delete(void* _memory)
    {
        // The null check lets callers free pointers that were never allocated, such as the table
        // of an empty pool or view.
        if (_memory != null)
            Marshal.FreeHGlobal((IntPtr)_memory);
    }

    // ---- native text ----

    internal static void FreeText(NativeText* _text)
    {
        // Leaves the text empty (null data, zero length), so freeing it again or reassigning it is
        // harmless.
        delete(_text->m_data);
        _text->m_data = null;
        _text->m_length = 0;
    }

    internal static void SetBytes(NativeText* _text, byte[] _bytes)
    {
        // The old buffer is released first so that reassigning does not leak. A null array leaves
        // the text empty, while an empty array gets a one-byte zero block with length 0.
        FreeText(_text);
        if (_bytes == null)
            return;
        // One byte more keeps text zero-terminated.
        _text->m_data = (byte*)@new((uint)_bytes.Length + 1);
        for (int i = 0; i < _bytes.Length; ++i)
            _text->m_data[i] = _bytes[i];
        _text->m_length = _bytes.Length;
    }

    internal static byte[] GetBytes(NativeText* _text)
    {
        // Copies m_length bytes and leaves out the terminating zero. An empty text never reads
        // m_data.
        byte[] bytes = new byte[_text->m_length];
        for (int i = 0; i < bytes.Length; ++i)
            bytes[i] = _text->m_data[i];
        return bytes;
    }

    internal static void SetText(NativeText* _text, string _value)
    {
        // A null string is stored like "", so GetText returns "" in both cases.
        SetBytes(_text, Encoding.UTF8.GetBytes(_value ?? ""));
    }

    internal static string GetText(NativeText* _text)
    {
        return Encoding.UTF8.GetString(GetBytes(_text));
    }

    internal static void CopyText(NativeText* _target, NativeText* _source)
    {
        // The bytes pass through a managed array, so the target may be the source itself: they are
        // read before SetBytes frees the target.
        SetBytes(_target, GetBytes(_source));
    }

    /// <summary>A zero-terminated UTF-8 string from the wrappers (String161.Data).</summary>
    internal static string FromNative(sbyte* _text)
    {
        if (_text == null)
            return "";
        // Length counts bytes up to the first zero, not characters; the bytes are then decoded as
        // UTF-8.
        int length = 0;
        while (_text[length] != 0)
            ++length;
        return new string(_text, 0, length, Encoding.UTF8);
    }

    /// <summary>
    /// A file name from the wrappers as this system opens it: callers join paths with
    /// backslashes, which are separators here as on Windows.
    /// </summary>
    internal static string FilePath(sbyte* _fileName)
    {
        string path = FromNative(_fileName);
        // Where the separator is already a backslash the path is unchanged; elsewhere
        // "Data\Dev.dcf" becomes "Data/Dev.dcf".
        if (Path.DirectorySeparatorChar != '\\')
            path = path.Replace('\\', Path.DirectorySeparatorChar);
        return path;
    }

    // ---- std ----

    /// <summary>
    /// Assigns _count characters of _source from _offset to _target, both in the 28-byte wide
    /// string layout of std.StringBuffer (up to 7 characters inline, longer ones on the heap with
    /// the pointer at offset 0).
    /// </summary>
    internal static void AssignSubstring(std.StringBuffer* _target, std.StringBuffer* _source, uint _offset, uint _count)
    {
        // The code uses offset 16 as the string length and offset 20 as the capacity that tells
        // inline storage from heap storage.
        uint sourceLength = *(uint*)((byte*)_source + 16);
        if (_offset > sourceLength)
            throw new ArgumentOutOfRangeException("_offset");
        // The count is clamped to the characters left: with length 10, offset 4 and count 100 it
        // copies 6. An offset equal to the length gives an empty string.
        uint length = Math.Min(_count, sourceLength - _offset);
        // A capacity of 8 or more means the characters are on the heap behind the pointer at
        // offset 0; otherwise they start at offset 0 itself.
        char* source = (8u <= *(uint*)((byte*)_source + 20) ? *(char**)_source : (char*)_source) + _offset;
        // The characters are copied out before the target is reset, so _target and _source may be
        // the same buffer.
        char[] copy = new char[length];
        for (uint i = 0; i < length; ++i)
            copy[i] = source[i];
        std.StringBuffer.Reset(_target);
        char* target = (char*)_target;
        // Eight or more characters plus the terminator do not fit inline, so they get length + 1
        // two-byte characters on the heap: 10 characters take 22 bytes. Shorter strings stay
        // inline.
        if (8u <= length)
        {
            target = (char*)@new((length + 1) * 2);
            *(char**)_target = target;
            *(uint*)((byte*)_target + 20) = length;
        }
        for (uint i = 0; i < length; ++i)
            target[i] = copy[i];
        // The terminator is written in both cases, and the length is set last.
        target[length] = '\0';
        *(uint*)((byte*)_target + 16) = length;
    }

    // ---- values and vectors ----

    internal static NativeValue* AddValue(NativeValuePool* _pool)
    {
        // A full table grows from 0 to 16 and then doubles (16, 32, 64…). Only the pointer table
        // moves; each value keeps its address.
        if (_pool->m_count == _pool->m_capacity)
        {
            int capacity = _pool->m_capacity == 0 ? 16 : _pool->m_capacity * 2;
            void** items = (void**)@new((uint)(capacity * sizeof(void*)));
            for (int i = 0; i < _pool->m_count; ++i)
                items[i] = _pool->m_items[i];
            delete(_pool->m_items);
            _pool->m_items = items;
            _pool->m_capacity = capacity;
        }
        // The value is zeroed, so its m_data starts as empty text.
        NativeValue* value = (NativeValue*)@new((uint)sizeof(NativeValue));
        _pool->m_items[_pool->m_count++] = value;
        return value;
    }

    /// <summary>Stores a copy of _value, replacing a value of the same record index and data code.</summary>
    internal static void PutValue(NativeValuePool* _pool, NativeValue* _value, int _factorySpecific)
    {
        // A null value is ignored.
        if (_value == null)
            return;
        int index = _value->m_index;
        int dataCode = _value->m_dataCode;
        // The bytes are copied out before the search, because the match may be _value itself and
        // SetBytes frees the target's old data.
        byte[] data = GetBytes(&_value->m_data);
        NativeValue* target = null;
        // The first entry with the same record index and data code is overwritten. With (3, 10) in
        // the pool, putting (3, 10) replaces its bytes and factory-specific flag, while (3, 11) is
        // appended.
        for (int i = 0; i < _pool->m_count && target == null; ++i)
        {
            NativeValue* item = (NativeValue*)_pool->m_items[i];
            if (item->m_index == index && item->m_dataCode == dataCode)
                target = item;
        }
        if (target == null)
            target = AddValue(_pool);
        target->m_index = index;
        target->m_dataCode = dataCode;
        target->m_factorySpecific = _factorySpecific;
        SetBytes(&target->m_data, data);
    }

    internal static void AddValue(NativeValuePool* _pool, int _index, int _dataCode, int _factorySpecific, byte[] _data)
    {
        // Unlike PutValue, this appends without looking for an existing index and data code.
        NativeValue* value = AddValue(_pool);
        value->m_index = _index;
        value->m_dataCode = _dataCode;
        value->m_factorySpecific = _factorySpecific;
        SetBytes(&value->m_data, _data);
    }

    internal static void ClearValues(NativeValuePool* _pool)
    {
        // Each value and its bytes are freed, but the pointer table and its capacity stay for
        // reuse; FreeValues also releases the table.
        for (int i = 0; i < _pool->m_count; ++i)
        {
            FreeText(&((NativeValue*)_pool->m_items[i])->m_data);
            delete(_pool->m_items[i]);
        }
        _pool->m_count = 0;
    }

    internal static void FreeValues(NativeValuePool* _pool)
    {
        ClearValues(_pool);
        delete(_pool->m_items);
        _pool->m_items = null;
        _pool->m_capacity = 0;
    }

    internal static void CopyValues(NativeValuePool* _target, NativeValuePool* _source)
    {
        ClearValues(_target);
        for (int i = 0; i < _source->m_count; ++i)
        {
            NativeValue* value = (NativeValue*)_source->m_items[i];
            AddValue(_target, value->m_index, value->m_dataCode, value->m_factorySpecific, GetBytes(&value->m_data));
        }
    }

    /// <summary>
    /// There is no range check; _item must be below m_count.
    /// </summary>
    internal static NativeValue* ValueAt(NativeValuePool* _pool, int _item)
    {
        return (NativeValue*)_pool->m_items[_item];
    }

    /// <summary>
    /// The view only refers to the pool. FreeSlots releases the view's slot table and never the
    /// pool.
    /// </summary>
    internal static void InitSlots(NativeSlots* _slots, NativeValuePool* _pool)
    {
        _slots->m_first = 0;
        _slots->m_last = 0;
        _slots->m_capacity = 0;
        _slots->m_slots = null;
        _slots->m_pool = _pool;
    }

    internal static void FreeSlots(NativeSlots* _slots)
    {
        delete(_slots->m_slots);
        _slots->m_slots = null;
        _slots->m_first = _slots->m_last = _slots->m_capacity = 0;
    }

    /// <summary>
    /// Fills the view with the pool's values whose record index is _index and whose data code lies
    /// in [_beginDataCode, _endDataCode]; a negative _index takes every value.
    /// </summary>
    internal static NativeSlots* SelectSlots(NativeSlots* _slots, int _index, int _beginDataCode, int _endDataCode)
    {
        NativeValuePool* pool = _slots->m_pool;
        // Capacity is counted in bytes, 4 per slot, and sized for the whole pool because every
        // value may match. The table is replaced only when the pool has outgrown it.
        int bytes = pool->m_count * 4;
        if (_slots->m_capacity < bytes)
        {
            delete(_slots->m_slots);
            _slots->m_slots = (int*)@new((uint)bytes);
            _slots->m_capacity = bytes;
        }
        int count = 0;
        for (int i = 0; i < pool->m_count; ++i)
        {
            NativeValue* value = ValueAt(pool, i);
            // A negative _index takes every value whatever its data code; otherwise both code
            // bounds are inclusive. Index 2 with [100, 199] picks the values of record 2 with
            // codes 100 to 199.
            if (_index < 0 || (value->m_index == _index && value->m_dataCode >= _beginDataCode && value->m_dataCode <= _endDataCode))
                _slots->m_slots[count++] = i;
        }
        _slots->m_first = 0;
        // Byte offsets: 5 matches give m_last = 20, and (20 - 0) >> 2 = 5 elements.
        _slots->m_last = count * 4;
        return _slots;
    }

    internal static void** SlotAt(NativeSlots* _slots, int _index)
    {
        // m_first is a byte offset, so >> 2 turns it into a slot number; _index is not range
        // checked. The address returned lies inside the pool's pointer table, which AddValue
        // replaces when it grows, so it must not be kept across additions.
        int slot = _slots->m_slots[(_slots->m_first >> 2) + _index];
        return &_slots->m_pool->m_items[slot];
    }

    internal static CDCFDataValue* At(NativeDataVector* _vector, int _index)
    {
        // The DCF and DNS forms dereference the pool entry to the value, while the DB form returns
        // the entry itself.
        return (CDCFDataValue*)*SlotAt(&_vector->m_slots, _index);
    }

    internal static CUDtmDataValue* At(NativeDataVectorAlt* _vector, int _index)
    {
        return (CUDtmDataValue*)*SlotAt(&_vector->m_slots, _index);
    }

    internal static CFMDBDataValue** At(NativeDataPtrVector* _vector, int _index)
    {
        return (CFMDBDataValue**)SlotAt(&_vector->m_slots, _index);
    }

    /// <summary>
    /// The native pointers of managed FieldMate DB values, in a per-thread table that the next
    /// call reuses; an empty array gives a single null entry.
    /// </summary>
    internal static CFMDBDataValue** unmgdarray(CManagedFMDBDataValue[] _values)
    {
        // At least one entry is kept, so an empty array still gives a table whose first entry is
        // null. The table only grows and is overwritten by this thread's next call, so the caller
        // must use it before then.
        int count = Math.Max(_values.Length, 1);
        if (t_valueTableCount < count)
        {
            delete(t_valueTable);
            t_valueTable = (CFMDBDataValue**)@new((uint)(count * sizeof(void*)));
            t_valueTableCount = count;
        }
        t_valueTable[0] = null;
        for (int i = 0; i < _values.Length; ++i)
            t_valueTable[i] = _values[i].GetUnManagedPointer();
        return t_valueTable;
    }

    /// <summary>
    /// ThreadStatic gives each thread its own table, which starts out null with a count of 0.
    /// </summary>
    [ThreadStatic]
    private static CFMDBDataValue** t_valueTable;

    [ThreadStatic]
    private static int t_valueTableCount;

    // ---- the device header shared by DCF, FieldMate DB and DNS ----

    internal static void FreeHeader(CDeviceHeader* _header)
    {
        FreeText(&_header->m_protocolType);
        FreeText(&_header->m_deviceTag);
        FreeText(&_header->m_deviceLongTag);
        FreeText(&_header->m_hartDescriptor);
        FreeText(&_header->m_hartMessage);
        FreeText(&_header->m_ddFileName);
        FreeText(&_header->m_dbKey);
    }

    internal static void ClearHeader(CDeviceHeader* _header)
    {
        // Frees the seven texts first, then zeroes every field, so the header can be filled again.
        FreeHeader(_header);
        *_header = default(CDeviceHeader);
    }

    internal static void CopyHeader(CDeviceHeader* _target, CDeviceHeader* _source)
    {
        ClearHeader(_target);
        // The struct copy carries the plain fields. The text fields are blanked before assignment
        // so that the target never shares the source's buffers; otherwise freeing one header would
        // free the other's texts. Each text is then deep-copied.
        CDeviceHeader copy = *_source;
        copy.m_protocolType = copy.m_deviceTag = copy.m_deviceLongTag = copy.m_hartDescriptor = default(NativeText);
        copy.m_hartMessage = copy.m_ddFileName = copy.m_dbKey = default(NativeText);
        *_target = copy;
        CopyText(&_target->m_protocolType, &_source->m_protocolType);
        CopyText(&_target->m_deviceTag, &_source->m_deviceTag);
        CopyText(&_target->m_deviceLongTag, &_source->m_deviceLongTag);
        CopyText(&_target->m_hartDescriptor, &_source->m_hartDescriptor);
        CopyText(&_target->m_hartMessage, &_source->m_hartMessage);
        CopyText(&_target->m_ddFileName, &_source->m_ddFileName);
        CopyText(&_target->m_dbKey, &_source->m_dbKey);
    }

    // ---- time ----

    // DateTime ticks of 1601-01-01, where FILETIME counts from.
    private const long FileTimeEpochTicks = 504911232000000000L;

    /// <summary>Native FILETIME to DateTime ticks (UTC).</summary>
    internal static long ulltoStructLong(ulong _time)
    {
        // For example, FILETIME 0 gives the ticks of 1601-01-01 and 10,000,000 gives one second
        // later.
        return (long)_time + FileTimeEpochTicks;
    }

    /// <summary>DateTime ticks (UTC) to native FILETIME; times before 1601 become 0.</summary>
    internal static ulong structLongToullong(long _time)
    {
        // Ticks of exactly 1601-01-01 give 0, and so does any earlier time.
        return _time < FileTimeEpochTicks ? 0UL : (ulong)(_time - FileTimeEpochTicks);
    }

    // ---- the parser kind ----

    internal static int GetFileType(IFMHCSyncDataParser* _parser)
    {
        return _parser->m_fileType;
    }

    /// <summary>Reads a file into any parser, by its kind.</summary>
    internal static int Read(IFMHCSyncDataParser* _parser, sbyte* _fileName)
    {
        // The DCF and DNS readers get the raw native name, while the other three get it through
        // FilePath with backslashes converted. An unknown code gives FailToReadFile.
        int fileType = _parser->m_fileType;
        if (fileType == SyncFileType.DCF)
            return ReadDCF((CDCFDataParser*)_parser, _fileName);
        if (fileType == SyncFileType.FMDB)
            return ReadFMDBFile((CFMDBDataParser*)_parser, FilePath(_fileName));
        if (fileType == SyncFileType.DNS)
            return ReadDNS((CFMUDTMDnsDataParser*)_parser, _fileName);
        if (fileType == SyncFileType.DBTXT)
            return ReadTxtFile((CFMDTMTxtDataParser*)_parser, FilePath(_fileName));
        if (fileType == SyncFileType.DBXML)
            return ReadXmlFile((CFMDTMXmlDataParser*)_parser, FilePath(_fileName));
        return ErrorCode.FailToReadFile;
    }

    /// <summary>Fills a parser from another one: a FieldMate DB record from DCF data.</summary>
    internal static int Read(IFMHCSyncDataParser* _parser, IFMHCSyncDataParser* _source)
    {
        // Only a DB parser accepts another parser as its source; every other kind gets
        // UnavailableReadParam.
        if (_parser->m_fileType == SyncFileType.FMDB)
            return ReadFMDB((CFMDBDataParser*)_parser, _source);
        return ErrorCode.UnavailableReadParam;
    }

    /// <summary>Writes any parser's file, by its kind.</summary>
    internal static int Write(IFMHCSyncDataParser* _parser, sbyte* _fileName)
    {
        // Dispatches like Read; an unknown code gives FailToWriteFile.
        int fileType = _parser->m_fileType;
        if (fileType == SyncFileType.DCF)
            return WriteDCF((CDCFDataParser*)_parser, _fileName);
        if (fileType == SyncFileType.FMDB)
            return WriteFMDBFile((CFMDBDataParser*)_parser, FilePath(_fileName));
        if (fileType == SyncFileType.DNS)
            return WriteDNS((CFMUDTMDnsDataParser*)_parser, _fileName);
        if (fileType == SyncFileType.DBTXT)
            return WriteTxtFile((CFMDTMTxtDataParser*)_parser, FilePath(_fileName));
        if (fileType == SyncFileType.DBXML)
            return WriteXmlFile((CFMDTMXmlDataParser*)_parser, FilePath(_fileName));
        return ErrorCode.FailToWriteFile;
    }

    // ---- plain ini files (DeviceInfo.ini and FieldMate's settings) ----

    /// <summary>
    /// Sections of key=value lines; ';' starts a comment line. Returns null when the file can't be
    /// read; a line that is neither throws FormatException.
    /// </summary>
    internal static Dictionary<string, Dictionary<string, string>> ReadIni(string _path)
    {
        string[] lines;
        try
        {
            // Only these four exception kinds turn into null; any other read failure propagates.
            lines = File.ReadAllLines(_path, Encoding.UTF8);
        }
        catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ArgumentException || e is NotSupportedException)
        {
            return null;
        }
        // Section names and keys compare without regard to case.
        var ini = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
        Dictionary<string, string> section = null;
        foreach (string rawLine in lines)
        {
            string line = rawLine.Trim();
            if (line.Length == 0 || line[0] == ';')
                continue;
            // A repeated section header continues the existing section, and a later duplicate key
            // overwrites the earlier one.
            if (line[0] == '[' && line[line.Length - 1] == ']')
            {
                string name = line.Substring(1, line.Length - 2).Trim();
                if (!ini.TryGetValue(name, out section))
                    ini[name] = section = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                continue;
            }
            int equal = line.IndexOf('=');
            // A key line before any section, a line without '=', or one starting with '=' throws,
            // with the line as the message. The split is at the first '=', so values may contain
            // further '='.
            if (equal <= 0 || section == null)
                throw new FormatException(line);
            section[line.Substring(0, equal).Trim()] = line.Substring(equal + 1).Trim();
        }
        return ini;
    }

    internal static string IniValue(Dictionary<string, Dictionary<string, string>> _ini, string _section, string _key)
    {
        Dictionary<string, string> section;
        string value;
        // Returns null for a null ini, a missing section or a missing key.
        if (_ini != null && _ini.TryGetValue(_section, out section) && section.TryGetValue(_key, out value))
            return value;
        return null;
    }

    /// <summary>A decimal number or a hexadecimal one with 0x; null when it is neither.</summary>
    internal static ulong? ParseNumber(string _text)
    {
        ulong number;
        if (_text == null)
            return null;
        _text = _text.Trim();
        // "0x1F" and "31" both give 31. "0x", "0xZZ", negative numbers and values beyond ulong
        // give null.
        if (_text.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
        {
            if (ulong.TryParse(_text.Substring(2), System.Globalization.NumberStyles.HexNumber, null, out number))
                return number;
            return null;
        }
        if (ulong.TryParse(_text, out number))
            return number;
        return null;
    }

    internal static string ToHex(byte[] _bytes)
    {
        // Two uppercase digits per byte: {0x0A, 0xFF} becomes "0AFF".
        var text = new StringBuilder(_bytes.Length * 2);
        foreach (byte b in _bytes)
            text.Append(b.ToString("X2"));
        return text.ToString();
    }

    internal static byte[] FromHex(string _text)
    {
        // An odd length throws here, and a pair that is not hex throws from Convert.ToByte.
        // Lowercase digits are accepted.
        if (_text.Length % 2 != 0)
            throw new FormatException(_text);
        byte[] bytes = new byte[_text.Length / 2];
        for (int i = 0; i < bytes.Length; ++i)
            bytes[i] = Convert.ToByte(_text.Substring(i * 2, 2), 16);
        return bytes;
    }

    internal static bool IsFileError(Exception _e)
    {
        // The four kinds ReadIni turns into null, plus SecurityException.
        return _e is IOException || _e is UnauthorizedAccessException || _e is ArgumentException || _e is NotSupportedException
            || _e is System.Security.SecurityException;
    }
}
