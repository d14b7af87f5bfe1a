/*
 * Defines the shared surface through which callers reach either the handheld device link or the
 * local path lookup. Each subclass owns a request queue and an ICommunicator, and forwards
 * connection, directory listing, file listing and copy calls to that communicator. In the listing
 * overloads that take a ref error code, a failure is reported through that code rather than
 * through the returned array.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public abstract class CommunicatorProxy
    {
        /// <summary>
        /// Pending requests; the device subclass locks the queue object itself around every access.
        /// </summary>
        protected Queue<RequestComponent> m_requestQueue;
        protected ICommunicator m_commLib;

        public abstract Boolean IsConnected{get;}
        public abstract Int32 RequestCount { get; }

        protected CommunicatorProxy()
        {
        }

        public abstract Int32 Connect();
        public abstract Int32 DisConnect();
        public abstract String[] GetDirectories(String _requestPath, String _protocolType, Int32 _manufactureId, Int32 _devType, Int32 _devRev, String _dbKey);
        public abstract String[] GetDirectories(String _requestPath, String _wildcard, ref Int32 _errorCode);
        public abstract String[] GetDirectories(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode);
        public abstract String[] GetFiles(String _requestPath, String _wildcard, ref Int32 _errorCode);
        public abstract String[] GetFiles(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode);
        public abstract Int32 CopyFilesFromHC(String _remotePath, String _localPath);

        public abstract void RemoveRequest();

        public abstract void StopCommunicationThread();
    }
}
