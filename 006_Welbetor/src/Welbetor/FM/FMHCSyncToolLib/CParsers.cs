/*
 * Managed wrappers for four native parsers, one each for DB text, DB XML, FMDB and DNS data. Each
 * wrapper holds one native parser pointer, forwards getters, setters, Read and Write to Module1,
 * and exposes the pointer as the shared IFMHCSyncDataParser type so that one parser can read from
 * another. The text, XML and DNS wrappers allocate in their constructors and free on Dispose or
 * finalization, nulling the pointer so the free happens only once. The array methods count a
 * native list with offset arithmetic and wrap each element's pointer.
 */
using std;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Welbetor.FM.FMHCSyncToolLib
{

    public unsafe class CManagedDBTxtDataParser : IManagedFMHCSyncDataParser, IDisposable
    {
        /// <summary>
        /// Native text parser owned by this wrapper; it is null once disposed.
        /// </summary>
        private CFMDTMTxtDataParser* m_dataParser;

        public CManagedDBTxtDataParser()
        {
            // Allocates sizeof(CFMDTMTxtDataParser) bytes and runs the native constructor on them.
            m_dataParser = Module1.ConstructCFMDTMTxtDataParser((CFMDTMTxtDataParser*)Module1.@new((uint)sizeof(CFMDTMTxtDataParser)));
        }

        /// <summary>
        /// Reached only when Dispose was never called, because Dispose suppresses finalization.
        /// </summary>
        ~CManagedDBTxtDataParser()
        {
            Dispose(false);
        }

        /// <summary>
        /// Shared native view of the owned parser, passed to other parsers'
        /// Read(IManagedFMHCSyncDataParser).
        /// </summary>
        public IFMHCSyncDataParser* GetUnManagedPointer()
        {
            return (IFMHCSyncDataParser*)this.m_dataParser;
        }

        /// <summary>
        /// A constant; the text parser does not consult the native object for its extension.
        /// </summary>
        public string GetFileExtension()
        {
            return ".txt";
        }

        public string GetReason()
        {
            return Module1.GetReason(this.m_dataParser);
        }

        public void SetReason(string _value)
        {
            Module1.SetReason(this.m_dataParser, _value);
        }

        public string GetDTMName()
        {
            return Module1.GetDTMName(this.m_dataParser);
        }

        public void SetDTMName(string _value)
        {
            Module1.SetDTMName(this.m_dataParser, _value);
        }

        public string GetDTMVendor()
        {
            return Module1.GetDTMVendor(this.m_dataParser);
        }

        public void SetDTMVendor(string _value)
        {
            Module1.SetDTMVendor(this.m_dataParser, _value);
        }

        public string GetDTMVersion()
        {
            return Module1.GetDTMVersion(this.m_dataParser);
        }

        public void SetDTMVersion(string _value)
        {
            Module1.SetDTMVersion(this.m_dataParser, _value);
        }

        public void SetDTMGuid(string _value)
        {
            Module1.SetDTMGuid(this.m_dataParser, _value);
        }

        public virtual void SetData(
          CManagedDBTxtDeviceData _deviceData,
          CManagedDBTxtParameterData[] _parameterArray,
          uint _parameterNum)
        {
            // Passes the device data pointer, the first parameter's pointer and _parameterNum; the
            // count is given separately from the array length, and an empty array throws
            // IndexOutOfRangeException.
            Module1.SetData(m_dataParser, _deviceData.GetUnManagedPointer(), _parameterArray[0].GetUnManagedPointer(), _parameterNum);
        }

        public virtual int GetFileType()
        {
            // Goes through the shared interface cast, so Module1.GetFileType serves every parser
            // type.
            return Module1.GetFileType((IFMHCSyncDataParser*)m_dataParser);
        }

        public virtual int Read(IManagedFMHCSyncDataParser _dataParser)
        {
            // Always returns ErrorCode.FailToReadFile (101) and touches neither parser; text data
            // can only be read from a file.
            return ErrorCode.FailToReadFile;
        }

        public virtual int Read(string _fileName)
        {
            // The name becomes a String161, and its Data pointer is handed to the shared native
            // Read.
            String161 nativeFileName = new String161(_fileName);
            return Module1.Read((IFMHCSyncDataParser*)m_dataParser, (sbyte*)nativeFileName.Data());
        }

        public virtual int Write(string _fileName)
        {
            String161 nativeFileName = new String161(_fileName);
            return Module1.Write((IFMHCSyncDataParser*)m_dataParser, (sbyte*)nativeFileName.Data());
        }

        public unsafe long GetTime()
        {
            // ulltoStructLong turns the native time into long; SetTime uses structLongToullong for
            // the reverse conversion.
            return Module1.ulltoStructLong(Module1.Getm_time(m_dataParser));
        }

        public unsafe void SetTime(long _time)
        {
           Module1.Setm_time(this.m_dataParser, Module1.structLongToullong(_time));
        }

        public CFMDTMTxtDataParser GetCFMDTMTxtDataParser()
        {
            // Dereferencing returns a copy of the native struct, so changing the copy leaves the
            // parser this wrapper owns untouched.
            return *m_dataParser;
        }

        public CFMDTMTxtDataParser* GetUnCFMDTMTxtDataParser()
        {
            // The raw pointer stays owned by this wrapper and is invalid once it has been
            // disposed.
            return m_dataParser;
        }
        
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
            // Both branches end in DisposeUnmanaged, because DisposeManaged only forwards to it.
            if (_disposing)
                DisposeManaged();
            else
            {
                DisposeUnmanaged();
            }
        }

        private void DisposeManaged()
        {
            DisposeUnmanaged();
        }

        private void DisposeUnmanaged()
        {
            // Destructs and frees the parser, then nulls the pointer so that repeated calls do
            // nothing.
            if (m_dataParser != null)
            {
                Module1.DestructCFMDTMTxtDataParser(m_dataParser);
                Module1.delete(m_dataParser);
                m_dataParser = null;
            }
        }
    }

  public unsafe class CManagedDBXmlDataParser : IManagedFMHCSyncDataParser, IDisposable
  {
    /// <summary>
    /// Native XML parser owned by this wrapper; it is null once disposed.
    /// </summary>
    private CFMDTMXmlDataParser* m_dataParser;

        public CManagedDBXmlDataParser()
        {
            // Allocates sizeof(CFMDTMXmlDataParser) bytes and runs the native constructor on them.
            m_dataParser = Module1.ConstructCFMDTMXmlDataParser((CFMDTMXmlDataParser*)Module1.@new((uint)sizeof(CFMDTMXmlDataParser)));
        }

        ~CManagedDBXmlDataParser()
        {
            Dispose(false);
        }

        public IFMHCSyncDataParser* GetUnManagedPointer()
        {
            return (IFMHCSyncDataParser*)this.m_dataParser;
        }

        public string GetFileExtension()
        {
            // A constant, as for the text parser.
            return ".xml";
        }

        public void SetXml(string _value)
        {
            Module1.SetXml(this.m_dataParser, _value);
        }

    public virtual void SetData(
      CManagedDBXmlDeviceData _deviceData,
      CManagedDBXmlParameterData[] _parameterArray,
      uint _parameterNum)
    {
      // As in the text parser, the first parameter's pointer and a separate count are passed, and
      // an empty array throws.
      Module1.SetData(m_dataParser, _deviceData.GetUnManagedPointer(), _parameterArray[0].GetUnManagedPointer(), _parameterNum);
    }

    public virtual int GetFileType()
    {
            return Module1.GetFileType((IFMHCSyncDataParser*)m_dataParser);
    }

    public virtual int Read(IManagedFMHCSyncDataParser _dataParser)
    {
            // Always returns ErrorCode.FailToReadFile (101); XML data can only be read from a
            // file.
            return ErrorCode.FailToReadFile;
    }

    public virtual int Read(string _fileName)
    {
      String161 nativeFileName = new String161(_fileName);
            return Module1.Read((IFMHCSyncDataParser*)m_dataParser, (sbyte*)nativeFileName.Data());
    }

    public virtual int Write(string _fileName)
    {
      String161 nativeFileName = new String161(_fileName);
            return Module1.Write((IFMHCSyncDataParser*)m_dataParser, (sbyte*)nativeFileName.Data());
    }
        public unsafe long GetTime()
        {
            return Module1.ulltoStructLong(Module1.Getm_time(m_dataParser));
        }

        public unsafe void SetTime(long _time)
        {
            Module1.Setm_time(this.m_dataParser, Module1.structLongToullong(_time));
        }

        public CFMDTMXmlDataParser GetCFMDTMXmlDataParser()
    {
      // Returns a copy of the native struct, not a view of the owned parser.
      return *m_dataParser;
    }

    public CFMDTMXmlDataParser* GetUNCFMDTMXmlDataParser()
    {
      return m_dataParser;
    }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
            if (_disposing)
                DisposeManaged();
            else
            {
                DisposeUnmanaged();
            }
        }

        private void DisposeManaged()
        {
            DisposeUnmanaged();
        }

        private void DisposeUnmanaged()
        {
            // Destructs, frees and nulls the pointer, so the free happens only once.
            if (m_dataParser != null)
            {
                Module1.DestructCFMDTMXmlDataParser(m_dataParser);
                Module1.delete(m_dataParser);
                m_dataParser = null;
            }
        }
    }

  public unsafe partial class CManagedFMDBDataParser : IManagedFMHCSyncDataParser, IDisposable
  {
    /// <summary>
    /// Native FMDB parser pointer used by every method below.
    /// </summary>
    private CFMDBDataParser* m_dataParser;
    
    public virtual CManagedFMDBDataValue[] GetData()
    {
      var values = Module1.ReadFMDB(m_dataParser);
      // The count is (int at offset 4 minus int at offset 0) >> 2; for example, 0x3018 - 0x3000 =
      // 24 gives 6 values.
      int length = (*(int*) ((byte*) values + 4) - *(int*) values >> 2);
      CManagedFMDBDataValue[] mdbDataValueArray = new CManagedFMDBDataValue[length];
      // At yields the address of a slot that itself holds a CFMDBDataValue pointer, so one
      // dereference gives the value pointer that gets wrapped.
      for (int _dindex = 0; _dindex < length; ++_dindex)
        mdbDataValueArray[_dindex] = new CManagedFMDBDataValue((*(CFMDBDataValue**)Module1.At(values, _dindex)));
      return mdbDataValueArray;
    }

    public virtual void SetData(CManagedFMDBDataValue[] _dataArray, uint _ifactorySpecificMarker)
    {
        // The managed array is converted to native pointers, and each pointer is written.
        CFMDBDataValue** val = Module1.unmgdarray(_dataArray);
        // The loop uses the managed length to index the native pointer array in step. The marker
        // becomes true only when it equals 1, so 0, 2 or any other value is written as false.
        for (int _index = 0; _index < _dataArray.Length; ++_index)
            Module1.WriteFMDB(this.m_dataParser, val[_index], _ifactorySpecificMarker == 1U);
    }

    public virtual CManagedFMDBDataValue[] GetValues(int _index, int _beginDataCode, int _endDataCode)
    {
      // Same counting and unwrapping as GetData, applied to the values chosen by record index and
      // data code range.
      var values = Module1.Values(m_dataParser, _index, _beginDataCode, _endDataCode);
      int length = (*(int*) ((byte*) values + 4) - *(int*) values >> 2);
      CManagedFMDBDataValue[] mdbDataValueArray = new CManagedFMDBDataValue[length];
      for (int _dindex = 0; _dindex < length; ++_dindex)
        mdbDataValueArray[_dindex] = new CManagedFMDBDataValue((*(CFMDBDataValue**) Module1.At(values, _dindex)));
      return mdbDataValueArray;
    }

    public virtual int GetFileType()
    {
            return Module1.GetFileType((IFMHCSyncDataParser*)m_dataParser);
    }

    public virtual int Read(IManagedFMHCSyncDataParser _dataParser)
    {
            // Unlike the text and XML wrappers, this one forwards to the native Read, taking its
            // data from another parser's native object.
            return Module1.Read((IFMHCSyncDataParser*)m_dataParser, _dataParser.GetUnManagedPointer());
    }

    public virtual int Read(string _fileName)
    {
      String161 nativeFileName = new String161(_fileName);
            return Module1.Read((IFMHCSyncDataParser*)m_dataParser, (sbyte*)nativeFileName.Data());
    }

    public virtual int Write(string _fileName)
    {
      String161 nativeFileName = new String161(_fileName);
            return Module1.Write((IFMHCSyncDataParser*)m_dataParser, (sbyte*)nativeFileName.Data());
    }

    public ushort GetManufactureID()
    {
      return Module1.GetManufactureID(m_dataParser);
    }

    public void SetManufactureID(ushort _manufactureId)
    {
      Module1.SetManufactureID(this.m_dataParser, _manufactureId);
    }

    public ushort GetDeviceType()
    {
      return Module1.GetDeviceType(this.m_dataParser);
    }

    public void SetDeviceType(ushort _deviceType)
    {
      Module1.SetDeviceType(this.m_dataParser, _deviceType);
    }

    public ushort GetDeviceRevision()
    {
      return Module1.GetDeviceRevision(this.m_dataParser);
    }

    public void SetDeviceRevision(ushort _deviceRevision)
    {
      Module1.SetDeviceRevision(this.m_dataParser, _deviceRevision);
    }

    /// <summary>
    /// The FMDB device ID is a ulong, while the DCF and DNS wrappers use uint.
    /// </summary>
    public ulong GetDeviceID()
    {
      return Module1.GetDeviceID(this.m_dataParser);
    }

    public void SetDeviceID(ulong _deviceID)
    {
      Module1.SetDeviceID(this.m_dataParser, _deviceID);
    }

    public ushort GetHARTProtocolRev()
    {
      return Module1.GetHARTProtocolRev(this.m_dataParser);
    }

    public void SetHARTProtocolRev(ushort _hartProtocolRev)
    {
      Module1.SetHARTProtocolRev(this.m_dataParser, _hartProtocolRev);
    }

    public ushort GetAddress()
    {
      return Module1.GetAddress(m_dataParser);
    }

    public void SetAddress(ushort _address)
    {
      Module1.SetAddress(this.m_dataParser, _address);
    }

    public CFMDBDataParser GetCFMDBDataParser()
    {
      // Returns a copy of the native struct; the wrapper keeps the original.
      return *m_dataParser;
    }

    public CFMDBDataParser* GetUnCFMDBDataParser()
    {
      return m_dataParser;
    }
        public void Dispose()
        {
            Dispose(true);
            // Suppresses finalization after Dispose(true), so the finalizer does not run again.
            GC.SuppressFinalize(this);
        }
    }

  public unsafe class CManagedUDtmDataParser : IManagedFMHCSyncDataParser, IDisposable
  {
    /// <summary>
    /// Native DNS parser owned by this wrapper; it is null once disposed.
    /// </summary>
    private CFMUDTMDnsDataParser* m_dataParser;

        public CManagedUDtmDataParser()
        {
            // Allocates sizeof(CFMUDTMDnsDataParser) bytes and runs the native constructor on
            // them.
            m_dataParser = Module1.ConstructCFMUDTMDnsDataParser((CFMUDTMDnsDataParser*)Module1.@new((uint)sizeof(CFMUDTMDnsDataParser)));
        }

        ~CManagedUDtmDataParser()
        {
            Dispose(false);
        }

        public string GetFileExtension()
        {
            // A constant, as for the other file-based wrappers.
            return ".dns";
        }

        public void SetWorkSpaceFolderPath(string _folderPath)
        {
            Module1.SetWorkSpaceFolderPath(this.m_dataParser, _folderPath);
        }

        public string GetProtocolType()
        {
            return Module1.GetDNSProtocolType(this.m_dataParser);
        }

        public string GetDeviceTag()
        {
            return Module1.GetDNSDeviceTag(this.m_dataParser);
        }

        public string GetDTMName()
        {
            return Module1.GetDTMName(this.m_dataParser);
        }

        public string GetDTMVendor()
        {
            return Module1.GetDTMVendor(this.m_dataParser);
        }

        public string GetDTMRevision()
        {
            return Module1.GetDTMRevision(this.m_dataParser);
        }

        public string GetDTMGuid()
        {
            return Module1.GetDTMGuid(this.m_dataParser);
        }

        public string GetXmlData()
        {
            return Module1.GetXmlData(this.m_dataParser);
        }

    public virtual CManagedUDtmDataValue[] GetData()
    {
      NativeDataVectorAlt* uDtmDnsDataValues = Module1.ReadDNS(m_dataParser);
      // The element count is the int at offset 4 minus the int at offset 0, then >> 2; for
      // example, 8 bytes apart gives 2 values.
      CManagedUDtmDataValue[] managedUdtmDataValueArray = new CManagedUDtmDataValue[*(int*)((byte*)uDtmDnsDataValues + 4) - *(int*)uDtmDnsDataValues >> 2];
      // Each slot wraps the pointer At returns, so the array refers to the parser's data.
      for (int _index = 0; _index < managedUdtmDataValueArray.Length; ++_index)
        managedUdtmDataValueArray[_index] = new CManagedUDtmDataValue(Module1.At(uDtmDnsDataValues, _index));
      return managedUdtmDataValueArray;
    }

    public virtual void SetData(
      CManagedUDtmDataValue[] _dataArray,
      uint _ifactorySpecificMarker)
    {
      // As with FMDB, each value is written, and only a marker of exactly 1 is passed as true.
      for (int _index = 0; _index < _dataArray.Length; ++_index)
        Module1.WriteDNS(this.m_dataParser, _dataArray[_index].GetUnManagedPointer(), _ifactorySpecificMarker == 1U);
    }

    public virtual CManagedUDtmDataValue[] GetValues(
      int _index,
      int _beginDataCode,
      int _endDataCode)
    {
      // Values selects by record index and a data code range, then counts the result the same way
      // as GetData.
      NativeDataVectorAlt* values = Module1.Values(m_dataParser, _index, _beginDataCode, _endDataCode);
      int length = *(int*)((byte*)values + 4) - *(int*)values >> 2;
      CManagedUDtmDataValue[] managedUdtmDataValueArray = new CManagedUDtmDataValue[length];
      for (int _index1 = 0; _index1 < length; ++_index1)
        managedUdtmDataValueArray[_index1] = new CManagedUDtmDataValue(Module1.At(values, _index1));
      return managedUdtmDataValueArray;
    }

    public unsafe IFMHCSyncDataParser* GetUnManagedPointer()
    {
      // Shared native view that other parsers read from through Read(IManagedFMHCSyncDataParser).
      return (IFMHCSyncDataParser*) this.m_dataParser;
    }

    public virtual int GetFileType()
    {
            return Module1.GetFileType((IFMHCSyncDataParser*)m_dataParser);
    }

    public int GetFileVersion()
    {
      return Module1.GetDNSFileVersion(this.m_dataParser);
    }

    public void SetFileVersion(int _fileVersion)
    {
      Module1.SetDNSFileVersion(this.m_dataParser, _fileVersion);
    }

    public int GetFileSize()
    {
      return Module1.GetDNSFileSize(this.m_dataParser);
    }

    public void SetFileSize(int _fileSize)
    {
      Module1.SetDNSFileSize(this.m_dataParser, _fileSize);
    }

    public ushort GetManufactureID()
    {
      return Module1.GetDNSManufactureID(this.m_dataParser);
    }

    public void SetManufactureID(ushort _manufactureId)
    {
      Module1.SetDNSManufactureID(this.m_dataParser, _manufactureId);
    }

    public ushort GetDeviceType()
    {
      return Module1.GetDNSDeviceType(this.m_dataParser);
    }

    public void SetDeviceType(ushort _deviceType)
    {
      Module1.SetDNSDeviceType(this.m_dataParser, _deviceType);
    }

    public ushort GetDeviceRevision()
    {
      return Module1.GetDNSDeviceRevision(this.m_dataParser);
    }

    public void SetDeviceRevision(ushort _deviceRevision)
    {
      Module1.SetDNSDeviceRevision(this.m_dataParser, _deviceRevision);
    }

    public uint GetDeviceID()
    {
      return Module1.GetDNSDeviceID(this.m_dataParser);
    }

    public void SetDeviceID(uint _deviceID)
    {
      Module1.SetDNSDeviceID(this.m_dataParser, _deviceID);
    }

    public ushort GetAddress()
    {
      return Module1.GetDNSAddress(this.m_dataParser);
    }

    public void SetAddress(ushort _address)
    {
      Module1.SetDNSAddress(this.m_dataParser, _address);
    }

    public long GetTime()
    {
      // Converts with ulltoStructLong; SetTime uses structLongToullong for the reverse direction.
      return Module1.ulltoStructLong(Module1.GetDNSTime(this.m_dataParser));
    }

    public void SetTime(long _time)
    {
      Module1.SetDNSTime(this.m_dataParser, Module1.structLongToullong(_time));
    }

    public void SetFMTagMode(int _tagMode)
    {
      Module1.SetFMTagMode(this.m_dataParser, _tagMode);
    }

        public int GetDataCount()
        {
            // Calls ReadDNS again and returns only the offset-based count, without wrappers.
            NativeDataVectorAlt* uDtmDnsDataValues = Module1.ReadDNS(this.m_dataParser);
            return *(int*)((byte*)uDtmDnsDataValues + 4) - *(int*)uDtmDnsDataValues >> 2;
        }

        public virtual int Read(string _fileName)
        {
            String161 nativeFileName = new String161(_fileName);
            // The name becomes a String161, and its Data pointer goes to ReadDNS as a native char
            // string.
            return Module1.ReadDNS(this.m_dataParser, (sbyte*)nativeFileName.Data());
        }

        public virtual int Read(IManagedFMHCSyncDataParser _dataParser)
        {
            // Reads from another parser's native object instead of a file.
            return Module1.ReadDNS(this.m_dataParser, _dataParser.GetUnManagedPointer());
        }

        public virtual int Write(string _fileName)
        {
            String161 nativeFileName = new String161(_fileName);
            return Module1.WriteDNS(this.m_dataParser, (sbyte*)nativeFileName.Data());
        }

        private void DisposeManaged()
        {
            DisposeUnmanaged();
        }

        private void DisposeUnmanaged()
        {
            // The null check, together with the reset below, lets Dispose and the finalizer both
            // call this safely.
            if (m_dataParser != null)
            {
                Module1.DestructCFMUDTMDnsDataParser(m_dataParser);
                Module1.delete(m_dataParser);
                m_dataParser = null;
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
            // Both branches end in DisposeUnmanaged, because DisposeManaged only forwards to it.
            if (_disposing)
                DisposeManaged();
            else
            {
                DisposeUnmanaged();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
