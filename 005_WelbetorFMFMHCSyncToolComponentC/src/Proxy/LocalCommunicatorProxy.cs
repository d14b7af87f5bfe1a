/*
 * Exposes the local path lookup through the common proxy surface. One shared instance wraps a
 * LocalCommunicator and forwards connection state and the six-argument GetDirectories call to it.
 * Unlike the device proxy it has no worker thread, so each call runs at once on the caller's
 * thread.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Proxy
{
    class LocalCommunicatorProxy : CommunicatorProxy
    {
        private static LocalCommunicatorProxy m_instance;

        /// <summary>
        /// Builds the communicator and queue once; GetInstance keeps the object in a static field
        /// so later callers share it.
        /// </summary>
        private LocalCommunicatorProxy()
        {
            m_commLib = new LocalCommunicator();
            m_requestQueue = new Queue<RequestComponent>();
        }

        /// <summary>
        /// Returns the cached instance, creating it on the first call.
        /// </summary>
        public static LocalCommunicatorProxy GetInstance()
        {
            var ret = m_instance ?? new LocalCommunicatorProxy();
            m_instance = ret;
            return ret;
        }

        /// <summary>
        /// Always true, because the local communicator needs no link.
        /// </summary>
        public override Boolean IsConnected
        {
            get { return m_commLib.IsConnected; }
        }

        public override Int32 RequestCount
        {
            get { throw new NotImplementedException(); }
        }

        /// <summary>
        /// Both Connect and DisConnect report SUCCESS without doing any work.
        /// </summary>
        public override int Connect()
        {
            return m_commLib.Connect();
        }

        public override int DisConnect()
        {
            return m_commLib.DisConnect();
        }
 
        /// <summary>
        /// The request path is passed through as the lookup key: "PM" with the device ids, for
        /// example, yields a one-element array holding the PM path.
        /// </summary>
        public override string[] GetDirectories(String _requestPath, String _protocolType, Int32 _manufactureId, Int32 _devType, Int32 _devRev, String _dbKey)
        {
            return m_commLib.GetDirectories(_requestPath, _protocolType, _manufactureId, _devType, _devRev, _dbKey);
        }

        public override string[] GetDirectories(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public override string[] GetDirectories(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public override string[] GetFiles(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public override string[] GetFiles(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {
            throw new NotImplementedException();
        }

        public override int CopyFilesFromHC(String _remotePath, String _localPath)
        {
            throw new NotImplementedException();
        }

        public override void RemoveRequest()
        {
            throw new NotImplementedException();
        }

        public override void StopCommunicationThread()
        {
            throw new NotImplementedException();
        }
    }
}
