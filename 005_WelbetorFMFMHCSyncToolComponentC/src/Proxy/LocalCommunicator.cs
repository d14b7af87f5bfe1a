/*
 * Answers path lookups on the local machine instead of talking to a device. The request path
 * passed to GetDirectories selects one of five lookup functions registered in the constructor.
 * Each function reads the install path from FMInfo and asks CFMHCSyncToolUtil for the database
 * path under it. Every key except "" then passes that path on, together with the protocol, device
 * ids and database key, to get a more specific path. The result is a one-element array, and
 * Connect and DisConnect just report SUCCESS.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Welbetor.FM.FMHCSyncToolLib;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Proxy
{
    class LocalCommunicator : ICommunicator
    {
        private delegate String[] GetPathFunc(String _protocolPath, Int32 _manufacutureId, Int32 _devType, Int32 _devRev, String _dbKey);
        /// <summary>
        /// Keys are "" for the database path itself, and "DTM", "FM", "PM" and "DeviceInfo" for
        /// paths derived from it; GetDirectoryRequest picks the key from the request kind.
        /// </summary>
        private Dictionary<String, GetPathFunc> m_getPathFunc;

        public LocalCommunicator()
        {
            m_getPathFunc = new Dictionary<string, GetPathFunc>();
            // Ignores every argument and returns just the database path.
            m_getPathFunc.Add("", (protocolType, manufacureId, devType, devRev, dbKey) =>
                {
                    var fmPath = FMInfo.GetInstance().FMInstallPath;
                    var util = new CFMHCSyncToolUtil();
                    var dbPath = util.GetFMDBPath(fmPath);
                    var filePath = new List<String>() { dbPath };
                    return filePath.ToArray();
                });

            // Hands the database path plus all request values to GetDTMPath; the three lambdas
            // below follow the same steps and differ only in the util method they call.
            m_getPathFunc.Add("DTM", (protocolType, manufacureId, devType, devRev, dbKey) =>
            {
                var fmPath = FMInfo.GetInstance().FMInstallPath;
                var util = new CFMHCSyncToolUtil();
                var dbPath = util.GetFMDBPath(fmPath);
                var filePath = new List<String>() { util.GetDTMPath(dbPath, protocolType, manufacureId, devType, devRev, dbKey) };
                return filePath.ToArray();
            });

            m_getPathFunc.Add("FM", (protocolType, manufacureId, devType, devRev, dbKey) =>
            {
                var fmPath = FMInfo.GetInstance().FMInstallPath;
                var util = new CFMHCSyncToolUtil();
                var dbPath = util.GetFMDBPath(fmPath);
                var filePath = new List<String>() { util.GetFMPath(dbPath, protocolType, manufacureId, devType, devRev, dbKey) };
                return filePath.ToArray();
            });


            m_getPathFunc.Add("PM", (protocolType, manufacureId, devType, devRev, dbKey) =>
            {
                var fmPath = FMInfo.GetInstance().FMInstallPath;
                var util = new CFMHCSyncToolUtil();
                var dbPath = util.GetFMDBPath(fmPath);
                var filePath = new List<String>() { util.GetPMPath(dbPath, protocolType, manufacureId, devType, devRev, dbKey) };
                return filePath.ToArray();
            });

            m_getPathFunc.Add("DeviceInfo", (protocolType, manufacureId, devType, devRev, dbKey) =>
            {
                var fmPath = FMInfo.GetInstance().FMInstallPath;
                var util = new CFMHCSyncToolUtil();
                var dbPath = util.GetFMDBPath(fmPath);
                var filePath = new List<String>() { util.GetDeviceInfoPath(dbPath, protocolType, manufacureId, devType, devRev, dbKey) };
                return filePath.ToArray();
            });
        }

        /// <summary>
        /// Reports true because no connection is involved.
        /// </summary>
        public bool IsConnected
        {
            get { return true; }
        }

        public int Connect()
        {
            return CommunicationErrorCode.SUCCESS;
        }

        public int DisConnect()
        {
            return CommunicationErrorCode.SUCCESS;
        }

        /// <summary>
        /// A request path that was never registered makes the dictionary indexer throw
        /// KeyNotFoundException; "FM", for example, runs the FM lambda and returns its single path.
        /// </summary>
        public string[] GetDirectories(String _requestPath, String _protocolType, Int32 _manufactureId, Int32 _devType, Int32 _devRev, String _dbKey)
        {
            return m_getPathFunc[_requestPath].Invoke(_protocolType, _manufactureId, _devType, _devRev, _dbKey);
        }

        public string[] GetDirectories(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public string[] GetDirectories(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public string[] GetFiles(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public string[] GetFiles(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public int CopyFilesFromHC(String _remotePath, String _localPath)
        {
            throw new NotImplementedException();
        }
    }
}
