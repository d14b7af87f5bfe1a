using System.Runtime.InteropServices;

// The native half of FMHCSyncToolLib: the unmanaged layouts that the managed wrappers point at.
// All of them live on the native heap (Module1.@new) and are set up and torn down by Module1's
// Construct*/Destruct* calls. Only two things are read by the wrappers themselves: the file type
// at offset 0 of every parser, and the two ints at offsets 0 and 4 of a data vector.

/// <summary>
/// Head of every native parser: the SyncFileType code that tells Module1 which parser a pointer
/// is.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
public struct IFMHCSyncDataParser
{
    internal int m_fileType;
}

/// <summary>
/// A run of bytes on the native heap (UTF-8 text is kept with a terminating zero).
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct NativeText
{
    internal byte* m_data;
    internal int m_length;
}

/// <summary>
/// One data value of a device: record index, data code and the value's bytes.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal struct NativeValue
{
    internal int m_index;
    internal int m_dataCode;
    internal int m_factorySpecific;
    internal NativeText m_data;
}

/// <summary>
/// The values of a parser: a growing table of pointers to separately allocated values, so a
/// value keeps its address while the table grows.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct NativeValuePool
{
    internal void** m_items;
    internal int m_count;
    internal int m_capacity;
}

/// <summary>
/// A view on some values of a pool. m_first and m_last (offsets 0 and 4) are byte offsets of the
/// begin and end of m_slots, a table of 4-byte slot numbers into the pool, so that
/// (m_last - m_first) >> 2 is the element count on any pointer size.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal unsafe struct NativeSlots
{
    internal int m_first;
    internal int m_last;
    internal int m_capacity;
    internal int m_reserved;
    internal int* m_slots;
    internal NativeValuePool* m_pool;
}

/// <summary>DCF values; Module1.At gives the value itself.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct NativeDataVector
{
    internal NativeSlots m_slots;
}

/// <summary>DNS values; Module1.At gives the value itself.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct NativeDataVectorAlt
{
    internal NativeSlots m_slots;
}

/// <summary>FieldMate DB values; Module1.At gives the pool entry that points at the value.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct NativeDataPtrVector
{
    internal NativeSlots m_slots;
}

[StructLayout(LayoutKind.Sequential)]
public struct CDCFDataValue
{
    internal NativeValue m_value;
}

[StructLayout(LayoutKind.Sequential)]
public struct CFMDBDataValue
{
    internal NativeValue m_value;
}

[StructLayout(LayoutKind.Sequential)]
public struct CUDtmDataValue
{
    internal NativeValue m_value;
}

/// <summary>
/// The device and file fields that DCF, FieldMate DB and DNS data share.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
internal struct CDeviceHeader
{
    internal int m_fileVersion;
    internal int m_fileSize;
    internal int m_attribute;
    internal ushort m_manufactureId;
    internal ushort m_deviceType;
    internal ushort m_deviceRevision;
    internal ushort m_address;
    internal ushort m_hartProtocolRev;
    internal ulong m_deviceId;
    // FILETIME: 100 ns units since 1601-01-01 UTC.
    internal ulong m_time;
    internal NativeText m_protocolType;
    internal NativeText m_deviceTag;
    internal NativeText m_deviceLongTag;
    internal NativeText m_hartDescriptor;
    internal NativeText m_hartMessage;
    internal NativeText m_ddFileName;
    internal NativeText m_dbKey;
}

[StructLayout(LayoutKind.Sequential)]
public struct CDCFDataParser
{
    internal IFMHCSyncDataParser m_base;
    internal CDeviceHeader m_header;
    internal NativeValuePool m_values;
    internal NativeDataVector m_all;
    internal NativeDataVector m_selected;
}

[StructLayout(LayoutKind.Sequential)]
public struct CFMDBDataParser
{
    internal IFMHCSyncDataParser m_base;
    internal CDeviceHeader m_header;
    internal NativeValuePool m_values;
    internal NativeDataPtrVector m_all;
    internal NativeDataPtrVector m_selected;
}

[StructLayout(LayoutKind.Sequential)]
public struct CFMUDTMDnsDataParser
{
    internal IFMHCSyncDataParser m_base;
    internal CDeviceHeader m_header;
    internal NativeValuePool m_values;
    internal NativeDataVectorAlt m_all;
    internal NativeDataVectorAlt m_selected;
    internal int m_tagMode;
    internal NativeText m_workspaceFolder;
    internal NativeText m_dtmName;
    internal NativeText m_dtmVendor;
    internal NativeText m_dtmRevision;
    internal NativeText m_dtmGuid;
}

/// <summary>
/// The DTM text file: time, reason, DTM identity and, from SetData, the device and parameter
/// lines.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
public struct CFMDTMTxtDataParser
{
    internal IFMHCSyncDataParser m_base;
    internal ulong m_time;
    internal NativeText m_reason;
    internal NativeText m_dtmName;
    internal NativeText m_dtmVendor;
    internal NativeText m_dtmVersion;
    internal NativeText m_dtmGuid;
    internal NativeText m_deviceData;
}

/// <summary>
/// The DTM XML file: time and the XML data.
/// </summary>
[StructLayout(LayoutKind.Sequential)]
public struct CFMDTMXmlDataParser
{
    internal IFMHCSyncDataParser m_base;
    internal ulong m_time;
    internal NativeText m_xml;
}

/// <summary>Device identity given to SetData of the text and XML parsers.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct CDTMDeviceData
{
    internal ushort m_manufactureId;
    internal ushort m_deviceType;
    internal ushort m_deviceRevision;
    internal uint m_deviceId;
    internal NativeText m_deviceTag;
}

/// <summary>One named parameter value given to SetData of the text and XML parsers.</summary>
[StructLayout(LayoutKind.Sequential)]
internal struct CDTMParameterData
{
    internal NativeText m_name;
    internal NativeText m_value;
}

[StructLayout(LayoutKind.Sequential)]
public struct CFMDTMTxtDeviceData
{
    internal CDTMDeviceData m_data;
}

[StructLayout(LayoutKind.Sequential)]
public struct CFMDTMTxtParameterData
{
    internal CDTMParameterData m_data;
}

[StructLayout(LayoutKind.Sequential)]
public struct CFMDTMXmlDeviceData
{
    internal CDTMDeviceData m_data;
}

[StructLayout(LayoutKind.Sequential)]
public struct CFMDTMXmlParameterData
{
    internal CDTMParameterData m_data;
}

/// <summary>
/// FieldMate's settings as the tool reads them; it holds no state (one byte, as the wrappers
/// allocate it), every call reads the FieldMate folder again.
/// </summary>
[StructLayout(LayoutKind.Sequential, Size = 1)]
internal struct CFMHCUsingDBUtility
{
}
