/*
 * Reads and writes the binary DCF file into a native parser struct. The header fields go into
 * m_header and the values into m_values. Two slot views, m_all and m_selected, are laid over those
 * same values. The construct call must run before any other call, and the destruct call frees the
 * parts the parser owns. A file read loads the whole file first, then clears the parser and parses
 * in order. It checks the magic bytes, counts, lengths, the final position and the stored size,
 * and reports problems as ErrorCode values rather than exceptions. A write builds the file in
 * memory, patches the size in, and then saves it in one call.
 */
using System;
using System.IO;
using System.Text;
using Welbetor.FM.FMHCSyncToolLib;

/// <summary>
/// DCF, the handheld's device configuration file. Little-endian binary:
///   "DCF" 0, int file version, int file size (the whole file), int attribute (0 As Left,
///   1 As Found, 2 As Modified), ushort manufacturer ID, device type, device revision, address,
///   HART protocol revision, uint device ID, ulong time (FILETIME, UTC),
///   strings (length-prefixed UTF-8) protocol, tag, long tag, HART descriptor, HART message,
///   DD file name, then int value count and per value: int record index, int data code,
///   int length, the bytes.
/// </summary>
internal static unsafe partial class Module1
{
    /// <summary>
    /// These four bytes open every DCF. A read rejects any file that doesn't begin with them.
    /// </summary>
    private static readonly byte[] DcfMagic = { (byte)'D', (byte)'C', (byte)'F', 0 };

    /// <summary>
    /// m_fileType is the tag that the copy reads and the .dns read check before casting a source
    /// parser. Both slot views are bound to the same m_values.
    /// </summary>
    internal static CDCFDataParser* ConstructCDCFDataParser(CDCFDataParser* _parser)
    {
        _parser->m_base.m_fileType = SyncFileType.DCF;
        InitSlots(&_parser->m_all.m_slots, &_parser->m_values);
        InitSlots(&_parser->m_selected.m_slots, &_parser->m_values);
        return _parser;
    }

    /// <summary>
    /// This frees the header text, the values and both slot lists. The parser struct itself belongs
    /// to the caller.
    /// </summary>
    internal static void DestructCDCFDataParser(CDCFDataParser* _parser)
    {
        FreeHeader(&_parser->m_header);
        FreeValues(&_parser->m_values);
        FreeSlots(&_parser->m_all.m_slots);
        FreeSlots(&_parser->m_selected.m_slots);
    }

    /// <summary>
    /// The returned pointer points into the parser, so it is valid only while the parser lives.
    /// Each call refills the same m_all vector.
    /// </summary>
    internal static NativeDataVector* ReadDCF(CDCFDataParser* _parser)
    {
        SelectSlots(&_parser->m_all.m_slots, -1, 0, 0);
        return &_parser->m_all;
    }

    /// <summary>
    /// The filtered selection by record index and data-code range goes into m_selected, so it never
    /// disturbs m_all.
    /// </summary>
    internal static NativeDataVector* Values(CDCFDataParser* _parser, int _index, int _beginDataCode, int _endDataCode)
    {
        SelectSlots(&_parser->m_selected.m_slots, _index, _beginDataCode, _endDataCode);
        return &_parser->m_selected;
    }

    /// <summary>Stores one value, replacing the value of the same record index and data code.</summary>
    internal static void WriteDCF(CDCFDataParser* _parser, CDCFDataValue* _value)
    {
        // A null value is ignored. The factory-specific flag comes from the value itself, whereas
        // the .dns write takes it as a separate argument.
        if (_value != null)
            PutValue(&_parser->m_values, &_value->m_value, _value->m_value.m_factorySpecific);
    }

    internal static int ReadDCF(CDCFDataParser* _parser, sbyte* _fileName)
    {
        byte[] file;
        try
        {
            // The whole file is read into memory so the length checks below can compare against
            // file.Length.
            file = File.ReadAllBytes(FilePath(_fileName));
        }
        catch (Exception e) when (IsFileError(e))
        {
            // Only file errors that IsFileError accepts become FailToReadFile; other exceptions
            // propagate.
            return ErrorCode.FailToReadFile;
        }

        CDeviceHeader* header = &_parser->m_header;
        // The parser is cleared only after the file was read, so a FailToReadFile result leaves
        // the earlier contents in place.
        ClearHeader(header);
        ClearValues(&_parser->m_values);
        try
        {
            // Fields are stored as they are read, so a damaged file still shows what came first.
            using (var reader = new BinaryReader(new MemoryStream(file), Encoding.UTF8))
            {
                // At end of file, ReadBytes returns fewer bytes instead of throwing. The length
                // test comes first in the condition below, so a short file is rejected before it
                // can be indexed past its end.
                byte[] magic = reader.ReadBytes(DcfMagic.Length);
                for (int i = 0; i < DcfMagic.Length; ++i)
                    if (magic.Length != DcfMagic.Length || magic[i] != DcfMagic[i])
                        return ErrorCode.IncorrectReadFileFormat;
                header->m_fileVersion = reader.ReadInt32();
                // The stored size is kept here and compared with the real length at the end.
                header->m_fileSize = reader.ReadInt32();
                header->m_attribute = reader.ReadInt32();
                header->m_manufactureId = reader.ReadUInt16();
                header->m_deviceType = reader.ReadUInt16();
                header->m_deviceRevision = reader.ReadUInt16();
                header->m_address = reader.ReadUInt16();
                header->m_hartProtocolRev = reader.ReadUInt16();
                header->m_deviceId = reader.ReadUInt32();
                header->m_time = reader.ReadUInt64();
                // BinaryReader reads a 7-bit-encoded byte length before the UTF-8 bytes. For
                // example, "PT101" is stored as the byte 5 followed by five bytes.
                SetText(&header->m_protocolType, reader.ReadString());
                SetText(&header->m_deviceTag, reader.ReadString());
                SetText(&header->m_deviceLongTag, reader.ReadString());
                SetText(&header->m_hartDescriptor, reader.ReadString());
                SetText(&header->m_hartMessage, reader.ReadString());
                SetText(&header->m_ddFileName, reader.ReadString());
                int count = reader.ReadInt32();
                // A negative count is rejected. An oversized count runs out of bytes, and the
                // EndOfStreamException that follows is caught below.
                if (count < 0)
                    return ErrorCode.IncorrectReadFileFormat;
                for (int i = 0; i < count; ++i)
                {
                    int index = reader.ReadInt32();
                    int dataCode = reader.ReadInt32();
                    int length = reader.ReadInt32();
                    // Capping a length at the file size stops a damaged field from asking for more
                    // bytes than the file holds. For example, a length of 100000 in a 300-byte
                    // file is rejected.
                    if (length < 0 || length > file.Length)
                        return ErrorCode.IncorrectReadFileFormat;
                    byte[] data = reader.ReadBytes(length);
                    // A value cut off by the end of the file is rejected.
                    if (data.Length != length)
                        return ErrorCode.IncorrectReadFileFormat;
                    // The DCF format has no factory-specific field, so every value read from it
                    // gets 0.
                    AddValue(&_parser->m_values, index, dataCode, 0, data);
                }
                // Trailing bytes, or a stored size that differs from the real one, fail the read.
                // The values already stored stay in the parser. For example, a 300-byte file whose
                // stored size says 296 fails.
                if (reader.BaseStream.Position != file.Length || header->m_fileSize != file.Length)
                    return ErrorCode.IncorrectReadFileFormat;
            }
        }
        catch (Exception e) when (e is EndOfStreamException || e is FormatException || e is IOException || e is ArgumentException)
        {
            // Bad string lengths, bad UTF-8 and reads past the end all map to a format error.
            return ErrorCode.IncorrectReadFileFormat;
        }
        return ErrorCode.SuccessToReadFile;
    }

    /// <summary>Copies another DCF parser's data.</summary>
    internal static int ReadDCF(CDCFDataParser* _parser, IFMHCSyncDataParser* _source)
    {
        // Only a DCF parser is accepted, because the cast below depends on the m_fileType tag.
        if (_source == null || _source->m_fileType != SyncFileType.DCF)
            return ErrorCode.UnavailableReadParam;
        CDCFDataParser* source = (CDCFDataParser*)_source;
        CopyHeader(&_parser->m_header, &source->m_header);
        CopyValues(&_parser->m_values, &source->m_values);
        return ErrorCode.SuccessToReadFile;
    }

    internal static int WriteDCF(CDCFDataParser* _parser, sbyte* _fileName)
    {
        CDeviceHeader* header = &_parser->m_header;
        // The stream is declared outside the using block. MemoryStream.ToArray still works after
        // the writer has closed it.
        var stream = new MemoryStream();
        using (var writer = new BinaryWriter(stream, Encoding.UTF8))
        {
            writer.Write(DcfMagic);
            writer.Write(header->m_fileVersion);
            long sizePosition = stream.Position;
            // This writes a 0 placeholder for the file size, which is patched once the length is
            // known.
            writer.Write(0);
            writer.Write(header->m_attribute);
            writer.Write(header->m_manufactureId);
            writer.Write(header->m_deviceType);
            writer.Write(header->m_deviceRevision);
            writer.Write(header->m_address);
            writer.Write(header->m_hartProtocolRev);
            // Only the low 32 bits of the device ID are written, matching the uint that the read
            // takes back.
            writer.Write((uint)header->m_deviceId);
            writer.Write(header->m_time);
            writer.Write(GetText(&header->m_protocolType));
            writer.Write(GetText(&header->m_deviceTag));
            writer.Write(GetText(&header->m_deviceLongTag));
            writer.Write(GetText(&header->m_hartDescriptor));
            writer.Write(GetText(&header->m_hartMessage));
            writer.Write(GetText(&header->m_ddFileName));
            // The values follow their count, in the order m_values holds them.
            writer.Write(_parser->m_values.m_count);
            for (int i = 0; i < _parser->m_values.m_count; ++i)
            {
                NativeValue* value = ValueAt(&_parser->m_values, i);
                writer.Write(value->m_index);
                writer.Write(value->m_dataCode);
                writer.Write(value->m_data.m_length);
                writer.Write(GetBytes(&value->m_data));
            }
            // Flushing first makes stream.Length count every byte written.
            writer.Flush();
            // The header also keeps the written size, so a later call to GetDCFFileSize returns
            // it.
            header->m_fileSize = (int)stream.Length;
            // Seeking back and writing four bytes overwrites the placeholder without changing the
            // stream's length.
            stream.Position = sizePosition;
            writer.Write(header->m_fileSize);
        }
        try
        {
            // The file is written only after the whole image is built, so nothing is saved if
            // building it throws.
            File.WriteAllBytes(FilePath(_fileName), stream.ToArray());
        }
        catch (Exception e) when (IsFileError(e))
        {
            return ErrorCode.FailToWriteFile;
        }
        return ErrorCode.SuccessToWriteFile;
    }

    /// <summary>
    /// The header accessors read or write one field each, with no checks.
    /// </summary>
    internal static int GetDCFFileType(CDCFDataParser* _parser) { return _parser->m_base.m_fileType; }
    internal static int GetDCFFileVersion(CDCFDataParser* _parser) { return _parser->m_header.m_fileVersion; }
    internal static void SetDCFFileVersion(CDCFDataParser* _parser, int _value) { _parser->m_header.m_fileVersion = _value; }
    internal static int GetDCFFileSize(CDCFDataParser* _parser) { return _parser->m_header.m_fileSize; }
    internal static void SetDCFFileSize(CDCFDataParser* _parser, int _value) { _parser->m_header.m_fileSize = _value; }
    internal static ushort GetDCFManufactureID(CDCFDataParser* _parser) { return _parser->m_header.m_manufactureId; }
    internal static void SetDCFManufactureID(CDCFDataParser* _parser, ushort _value) { _parser->m_header.m_manufactureId = _value; }
    internal static ushort GetDCFDeviceType(CDCFDataParser* _parser) { return _parser->m_header.m_deviceType; }
    internal static void SetDCFDeviceType(CDCFDataParser* _parser, ushort _value) { _parser->m_header.m_deviceType = _value; }
    internal static ushort GetDCFDeviceRevision(CDCFDataParser* _parser) { return _parser->m_header.m_deviceRevision; }
    internal static void SetDCFDeviceRevision(CDCFDataParser* _parser, ushort _value) { _parser->m_header.m_deviceRevision = _value; }
    /// <summary>
    /// The device ID is returned as its low 32 bits.
    /// </summary>
    internal static uint GetDCFDeviceID(CDCFDataParser* _parser) { return (uint)_parser->m_header.m_deviceId; }
    internal static void SetDCFDeviceID(CDCFDataParser* _parser, uint _value) { _parser->m_header.m_deviceId = _value; }
    internal static ushort GetDCFAddress(CDCFDataParser* _parser) { return _parser->m_header.m_address; }
    internal static void SetDCFAddress(CDCFDataParser* _parser, ushort _value) { _parser->m_header.m_address = _value; }
    internal static ulong GetDCFTime(CDCFDataParser* _parser) { return _parser->m_header.m_time; }
    internal static void SetDCFTime(CDCFDataParser* _parser, ulong _value) { _parser->m_header.m_time = _value; }
    internal static int GetDCFAttribute(CDCFDataParser* _parser) { return _parser->m_header.m_attribute; }
    internal static void SetDCFAttribute(CDCFDataParser* _parser, int _value) { _parser->m_header.m_attribute = _value; }
    internal static ushort GetDCFHARTProtocolRev(CDCFDataParser* _parser) { return _parser->m_header.m_hartProtocolRev; }
    internal static void SetDCFHARTProtocolRev(CDCFDataParser* _parser, ushort _value) { _parser->m_header.m_hartProtocolRev = _value; }
    internal static string GetDCFProtocolType(CDCFDataParser* _parser) { return GetText(&_parser->m_header.m_protocolType); }
    internal static void SetDCFProtocolType(CDCFDataParser* _parser, string _value) { SetText(&_parser->m_header.m_protocolType, _value); }
    internal static string GetDCFDeviceTag(CDCFDataParser* _parser) { return GetText(&_parser->m_header.m_deviceTag); }
    internal static void SetDCFDeviceTag(CDCFDataParser* _parser, string _value) { SetText(&_parser->m_header.m_deviceTag, _value); }
    internal static string GetDCFDeviceLongTag(CDCFDataParser* _parser) { return GetText(&_parser->m_header.m_deviceLongTag); }
    internal static void SetDCFDeviceLongTag(CDCFDataParser* _parser, string _value) { SetText(&_parser->m_header.m_deviceLongTag, _value); }
    internal static string GetDCFHARTDescriptor(CDCFDataParser* _parser) { return GetText(&_parser->m_header.m_hartDescriptor); }
    internal static void SetDCFHARTDescriptor(CDCFDataParser* _parser, string _value) { SetText(&_parser->m_header.m_hartDescriptor, _value); }
    internal static string GetDCFHARTMessage(CDCFDataParser* _parser) { return GetText(&_parser->m_header.m_hartMessage); }
    internal static void SetDCFHARTMessage(CDCFDataParser* _parser, string _value) { SetText(&_parser->m_header.m_hartMessage, _value); }
    internal static string GetDCFDDFileName(CDCFDataParser* _parser) { return GetText(&_parser->m_header.m_ddFileName); }
    internal static void SetDCFDDFileName(CDCFDataParser* _parser, string _value) { SetText(&_parser->m_header.m_ddFileName, _value); }
}
