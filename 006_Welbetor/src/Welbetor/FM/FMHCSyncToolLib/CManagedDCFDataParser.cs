/*
 * Wraps one native DCF parser object for managed callers. The constructor allocates and constructs
 * the object, and every getter, setter, Read and Write forwards to a Module1 call on that pointer.
 * GetData and GetValues count a native list and wrap each element's pointer. Those wrappers come
 * from the pointer constructor, so they are not owned and disposing them frees nothing. Dispose or
 * the finalizer destructs and frees the parser once and then nulls the pointer.
 */
using std;
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Welbetor.FM.FMHCSyncToolLib
{

    public unsafe class CManagedDCFDataParser : IManagedFMHCSyncDataParser, IDisposable
    {
        /// <summary>
        /// Native parser owned by this wrapper; it is null after disposal, and later forwarding
        /// calls would then pass null.
        /// </summary>
        private CDCFDataParser* m_dataParser;

        public CManagedDCFDataParser()
        {
            // Allocates sizeof(CDCFDataParser) bytes and runs the native constructor on them; the
            // pointer this returns is the one every later call and disposal uses.
            m_dataParser = Module1.ConstructCDCFDataParser((CDCFDataParser*)Module1.@new((uint)sizeof(CDCFDataParser)));
        }

        /// <summary>
        /// Runs only when Dispose was not called, because Dispose suppresses finalization; it frees
        /// the native parser through the same path.
        /// </summary>
        ~CManagedDCFDataParser()
        {
            Dispose(false);
        }

        public virtual CManagedDCFDataValue[] GetData()
        {
            NativeDataVector* dcfDataValues = Module1.ReadDCF(m_dataParser);
            // The element count is the int at offset 4 minus the int at offset 0, shifted right by
            // 2; subtraction binds tighter than >>, so no parentheses are needed. For example,
            // 0x2010 - 0x2000 = 16, and 16 >> 2 gives 4 values.
            CManagedDCFDataValue[] managedDcfDataValueArray = new CManagedDCFDataValue[*(int*)((byte*)dcfDataValues + 4) - *(int*)dcfDataValues >> 2];
            // Each slot wraps the pointer At returns for that index, so the array refers to the
            // parser's data rather than holding copies.
            for (int _index = 0; _index < managedDcfDataValueArray.Length; ++_index)
                managedDcfDataValueArray[_index] = new CManagedDCFDataValue(Module1.At(dcfDataValues, _index));
            return managedDcfDataValueArray;
        }

        public virtual void SetData(CManagedDCFDataValue[] _dataArray)
        {
            // Only the first element's pointer reaches WriteDCF, so an empty array throws
            // IndexOutOfRangeException before any native call is made.
            Module1.WriteDCF(m_dataParser, _dataArray[0].GetUnManagedPointer());
        }

        public virtual CManagedDCFDataValue[] GetValues(
          int _index,
          int _beginDataCode,
          int _endDataCode)
        {
            // Values selects by record index and a data code range; its result is counted and
            // wrapped the same way as in GetData.
            NativeDataVector* values = Module1.Values(m_dataParser, _index, _beginDataCode, _endDataCode);
            int length = *(int*)((byte*)values + 4) - *(int*)values >> 2;
            CManagedDCFDataValue[] managedDcfDataValueArray = new CManagedDCFDataValue[length];
            for (int _index1 = 0; _index1 < length; ++_index1)
                managedDcfDataValueArray[_index1] = new CManagedDCFDataValue(Module1.At(values, _index1));
            return managedDcfDataValueArray;
        }

        /// <summary>
        /// Casts the owned pointer to the shared native parser type; another parser's
        /// Read(IManagedFMHCSyncDataParser) uses it to read from this one.
        /// </summary>
        public unsafe IFMHCSyncDataParser* GetUnManagedPointer()
        {
            return (IFMHCSyncDataParser*)this.m_dataParser;
        }

        public virtual int GetFileType()
        {
            return Module1.GetDCFFileType(this.m_dataParser);
        }

        public int GetFileVersion()
        {
            return Module1.GetDCFFileVersion(this.m_dataParser);
        }

        public void SetFileVersion(int _fileVersion)
        {
            Module1.SetDCFFileVersion(this.m_dataParser, _fileVersion);
        }

        public int GetFileSize()
        {
            return Module1.GetDCFFileSize(this.m_dataParser);
        }

        public void SetFileSize(int _fileSize)
        {
            Module1.SetDCFFileSize(this.m_dataParser, _fileSize);
        }

        public ushort GetManufactureID()
        {
            return Module1.GetDCFManufactureID(this.m_dataParser);
        }

        public void SetManufactureID(ushort _manufactureId)
        {
            Module1.SetDCFManufactureID(this.m_dataParser, _manufactureId);
        }

        public ushort GetDeviceType()
        {
            return Module1.GetDCFDeviceType(this.m_dataParser);
        }

        public void SetDeviceType(ushort _deviceType)
        {
            Module1.SetDCFDeviceType(this.m_dataParser, _deviceType);
        }

        public ushort GetDeviceRevision()
        {
            return Module1.GetDCFDeviceRevision(this.m_dataParser);
        }

        public void SetDeviceRevision(ushort _deviceRevision)
        {
            Module1.SetDCFDeviceRevision(this.m_dataParser, _deviceRevision);
        }

        public uint GetDeviceID()
        {
            return Module1.GetDCFDeviceID(this.m_dataParser);
        }

        public void SetDeviceID(uint _deviceID)
        {
            Module1.SetDCFDeviceID(this.m_dataParser, _deviceID);
        }

        public ushort GetAddress()
        {
            return Module1.GetDCFAddress(this.m_dataParser);
        }

        public void SetAddress(ushort _address)
        {
            Module1.SetDCFAddress(this.m_dataParser, _address);
        }

        public long GetTime()
        {
            // ulltoStructLong converts the native time to long, and SetTime uses the reverse
            // helper, structLongToullong.
            return Module1.ulltoStructLong(Module1.GetDCFTime(this.m_dataParser));
        }

        public void SetTime(long _time)
        {
            Module1.SetDCFTime(this.m_dataParser, Module1.structLongToullong(_time));
        }

        public int GetAttribute()
        {
            return Module1.GetDCFAttribute(this.m_dataParser);
        }

        public void SetAttribute(int _attribute)
        {
            Module1.SetDCFAttribute(this.m_dataParser, _attribute);
        }

        public ushort GetHARTProtocolRev()
        {
            return Module1.GetDCFHARTProtocolRev(this.m_dataParser);
        }

        public void SetHARTProtocolRev(ushort _hartRev)
        {
            Module1.SetDCFHARTProtocolRev(this.m_dataParser, _hartRev);
        }

        public string GetProtocolType()
        {
            return Module1.GetDCFProtocolType(this.m_dataParser);
        }

        public void SetProtocolType(string _protocolType)
        {
            Module1.SetDCFProtocolType(this.m_dataParser, _protocolType);
        }

        public string GetDeviceTag()
        {
            return Module1.GetDCFDeviceTag(this.m_dataParser);
        }

        public void SetDeviceTag(string _deviceTag)
        {
            Module1.SetDCFDeviceTag(this.m_dataParser, _deviceTag);
        }

        public string GetDeviceLongTag()
        {
            return Module1.GetDCFDeviceLongTag(this.m_dataParser);
        }

        public void SetDeviceLongTag(string _deviceLongTag)
        {
            Module1.SetDCFDeviceLongTag(this.m_dataParser, _deviceLongTag);
        }

        public string GetHARTDescriptor()
        {
            return Module1.GetDCFHARTDescriptor(this.m_dataParser);
        }

        public void SetHARTDescriptor(string _descriptor)
        {
            Module1.SetDCFHARTDescriptor(this.m_dataParser, _descriptor);
        }

        public string GetHARTMessage()
        {
            return Module1.GetDCFHARTMessage(this.m_dataParser);
        }

        public void SetHARTMessage(string _message)
        {
            Module1.SetDCFHARTMessage(this.m_dataParser, _message);
        }

        public string GetDDFileName()
        {
            return Module1.GetDCFDDFileName(this.m_dataParser);
        }

        public void SetDDFileName(string _ddFileName)
        {
            Module1.SetDCFDDFileName(this.m_dataParser, _ddFileName);
        }

        public int GetDataCount()
        {
            // Calls ReadDCF again and returns the same offset-based count as GetData, without
            // building any wrappers.
            NativeDataVector* dcfDataValues = Module1.ReadDCF(this.m_dataParser);
            return *(int*)((byte*)dcfDataValues + 4) - *(int*)dcfDataValues >> 2;
        }

        public virtual int Read(string _fileName)
        {
            // The name becomes a String161, and its Data pointer is passed as a native char
            // string; the int result is a read code.
            String161 nativeFileName = new String161(_fileName);
            return Module1.ReadDCF(this.m_dataParser, (sbyte*)nativeFileName.Data());
        }

        public virtual int Read(IManagedFMHCSyncDataParser _dataParser)
        {
            // Reads from another parser's native object rather than from a file.
            return Module1.ReadDCF(this.m_dataParser, _dataParser.GetUnManagedPointer());
        }

        public virtual int Write(string _fileName)
        {
            String161 nativeFileName = new String161(_fileName);
            return Module1.WriteDCF(this.m_dataParser, (sbyte*)nativeFileName.Data());
        }

        private void DisposeManaged()
        {
            DisposeUnmanaged();
        }

        private void DisposeUnmanaged()
        {
            // The null check, together with the reset below, makes a second Dispose, or a
            // finalizer running after an explicit Dispose, do nothing.
            if (m_dataParser != null)
            {
                Module1.DestructCDCFDataParser(m_dataParser);
                Module1.delete(m_dataParser);
                m_dataParser = null;
            }
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
            // Both branches end in DisposeUnmanaged, because DisposeManaged does nothing else.
            if (!_disposing)
            {
                DisposeUnmanaged();
            }
            else
                DisposeManaged();
        }

        public void Dispose()
        {
            Dispose(true);
            // Frees the parser now and stops the finalizer from repeating the work.
            GC.SuppressFinalize(this);
        }
    }
}
