using std;
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Welbetor.FM.FMHCSyncToolLib
{
    /// <summary>
    /// Reports installation settings by creating a short-lived native helper for each call.
    /// </summary>
    unsafe public class CFMHCSyncToolUtil: System.IDisposable
    {
        public CFMHCSyncToolUtil() {}

        ///<summary>
        ///Checks if FM is of the advance type or of the basic type by extracting the related value.
        ///</summary>
        public int GetFMInstallEdition()
        {
            // Allocates one byte of raw storage and constructs the helper in place; if
            // construction throws, the finally block frees the storage.
            CFMHCUsingDBUtility* usingDbUtility = (CFMHCUsingDBUtility*) Module1.@new(1U);
            bool flag = false;
            CFMHCUsingDBUtility* _ptr;
            try
            {
                if ((IntPtr) (void*) usingDbUtility != IntPtr.Zero)
                {
                    _ptr = Module1.ConstructCFMHCUsingDBUtility(usingDbUtility);
                    flag = true;
                }
                else
                {
                    // A failed allocation leaves a null pointer, which is still passed to the
                    // native getter below.
                    _ptr = (CFMHCUsingDBUtility*) 0;
                    flag = true;
                }
            }
            finally
            {
                // The flag is false only when the constructor threw, so memory is freed exactly
                // once on that path.
                if (!flag)
                    Module1.delete((void*) usingDbUtility);
            }
            int installEdition = Module1.GetFMInstallEdition(_ptr);
            // The destructor runs before delete, mirroring the placement construction above.
            if ((IntPtr) (void*) _ptr != IntPtr.Zero)
            {
                Module1.DestructCFMHCUsingDBUtility(_ptr);
                Module1.delete((void*) _ptr);
            }
            return installEdition;
        }

        ///<summary>
        ///Checks the FM TAG mode by extracting the related value.
        ///</summary>
        public int GetFMTagMode()
        {
            // Follows the same allocate, construct and free sequence as GetFMInstallEdition.
            CFMHCUsingDBUtility* usingDbUtility = (CFMHCUsingDBUtility*) Module1.@new(1U);
            bool flag = false;
            CFMHCUsingDBUtility* _ptr;
            try
            {
                if ((IntPtr) (void*) usingDbUtility != IntPtr.Zero)
                {
                    _ptr = Module1.ConstructCFMHCUsingDBUtility(usingDbUtility);
                    flag = true;
                }
                else
                {
                    _ptr = (CFMHCUsingDBUtility*) 0;
                    flag = true;
                }
            }
            finally
            {
                if (!flag)
                    Module1.delete((void*) usingDbUtility);
            }
            int fmTagMode = Module1.GetFMTagMode(_ptr);
            if ((IntPtr) (void*) _ptr != IntPtr.Zero)
            {
                Module1.DestructCFMHCUsingDBUtility(_ptr);
                Module1.delete((void*) _ptr);
            }
            return fmTagMode;
        }

        ///<summary>
        ///FieldMate's install folder; empty when FieldMate is not installed.
        ///</summary>
        public string GetFMInstallPath()
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.GetFMInstallPath(&usingDbUtility);
        }

        ///<summary>
        ///FieldMate's DB folder of the install folder _fmPath.
        ///</summary>
        public string GetFMDBPath(string _fmPath)
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.GetFMDBPath(&usingDbUtility, _fmPath);
        }

        ///<summary>
        ///Folders and DeviceInfo.ini of a DB record.
        ///</summary>
        public string GetDTMPath(string _dbPath, string _protocolType, int _manufactureId, int _deviceType, int _deviceRevision, string _dbKey)
        {
            return Path.Combine(Module1.GetRecordPath(_dbPath, _protocolType, _manufactureId, _deviceType, _deviceRevision, _dbKey), "DTM");
        }

        public string GetFMPath(string _dbPath, string _protocolType, int _manufactureId, int _deviceType, int _deviceRevision, string _dbKey)
        {
            return Path.Combine(Module1.GetRecordPath(_dbPath, _protocolType, _manufactureId, _deviceType, _deviceRevision, _dbKey), "FM");
        }

        public string GetPMPath(string _dbPath, string _protocolType, int _manufactureId, int _deviceType, int _deviceRevision, string _dbKey)
        {
            return Path.Combine(Module1.GetRecordPath(_dbPath, _protocolType, _manufactureId, _deviceType, _deviceRevision, _dbKey), "PM");
        }

        public string GetDeviceInfoPath(string _dbPath, string _protocolType, int _manufactureId, int _deviceType, int _deviceRevision, string _dbKey)
        {
            return Path.Combine(Module1.GetRecordPath(_dbPath, _protocolType, _manufactureId, _deviceType, _deviceRevision, _dbKey), "DeviceInfo.ini");
        }

        ///<summary>
        ///Vendor names by manufacturer ID, and a vendor's device names by device type.
        ///</summary>
        public Dictionary<int, string> GetVendorList()
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.GetVendorList(&usingDbUtility);
        }

        public Dictionary<int, string> GetDeviceList(int _manufactureId)
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.GetDeviceList(&usingDbUtility, _manufactureId);
        }

        ///<summary>
        ///The symbol file of a device, whether it exists or not.
        ///</summary>
        public string GetSymbolFileName(int _manufactureId, int _deviceType, int _deviceRevision)
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.GetSymbolFileName(&usingDbUtility, _manufactureId, _deviceType, _deviceRevision);
        }

        ///<summary>
        ///The folder of a device's pictures, whether it exists or not.
        ///</summary>
        public string GetPictureFolderPath(string _protocolType, int _manufactureId, int _deviceType)
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.GetPictureFolderPath(&usingDbUtility, _protocolType, _manufactureId, _deviceType);
        }

        ///<summary>
        ///FieldMate's device ID of a HART device, in hexadecimal.
        ///</summary>
        public string MakeDeviceIDWithFM(ushort _hartProtocolRev, ushort _manufactureId, ushort _deviceType, uint _deviceId)
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.MakeDeviceIDWithFM(&usingDbUtility, _hartProtocolRev, _manufactureId, _deviceType, _deviceId);
        }

        ///<summary>
        ///The name FieldMate shows for a HART device under the tag mode _tagMode.
        ///</summary>
        public string GetExtendedTag(int _tagMode, int _hartRev, string _deviceTag, string _descriptor, string _message, string _longTag)
        {
            CFMHCUsingDBUtility usingDbUtility;
            return Module1.GetExtendedTag(&usingDbUtility, _tagMode, _hartRev, _deviceTag, _descriptor, _message, _longTag);
        }

        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool _disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
