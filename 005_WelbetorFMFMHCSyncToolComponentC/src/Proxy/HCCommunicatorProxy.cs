/*
 * Serializes access to the handheld device link. One shared instance owns an HCCommunicator and a
 * queue of request objects. A thread-pool worker takes requests off the queue one at a time and
 * runs each against the communicator while holding the communicator's lock. The direct methods
 * bypass the queue and forward straight to the communicator. Stopping sets a flag under the status
 * lock, empties the queue and waits until the worker reports it has finished.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Proxy
{
    class HCCommunicatorProxy : CommunicatorProxy
    {
        private static HCCommunicatorProxy m_instance;

        /// <summary>
        /// Shared between the worker and ThreadStop: NotifyThreadStop asks the loop to end, and
        /// IsThreadAlive reports whether the loop is still running.
        /// </summary>
        private MyThreadStatus m_status;

        #region #private - initialize
        private HCCommunicatorProxy()
        {
            m_commLib = new HCCommunicator();
            m_requestQueue = new Queue<RequestComponent>();
            m_status = new MyThreadStatus();
        }
        #endregion

        #region #public static - method
        /// <summary>
        /// Creates the instance on the first call and returns that same instance afterwards.
        /// </summary>
        public static HCCommunicatorProxy GetInstance()
        {
            var ret = m_instance ?? new HCCommunicatorProxy();
            m_instance = ret;
            return ret;
        }
        #endregion

        #region #public property
        public override Boolean IsConnected
        {
            get { return m_commLib.IsConnected; }
        }

        /// <summary>
        /// The count is read under the queue lock, the same lock the worker takes before dequeuing.
        /// </summary>
        public override Int32 RequestCount
        {
            get
            {
                var ret = 0;

                lock (m_requestQueue)
                {
                    ret = m_requestQueue.Count;
                }

                return ret;
            }
        }
        #endregion

        #region #public method
        public override Int32 Connect()
        {
            return m_commLib.Connect();
        }

        public override Int32 DisConnect()
        {
            return m_commLib.DisConnect();
        }

        public override string[] GetDirectories(String _requestPath, String _protocolType, Int32 _manufactureId, Int32 _devType, Int32 _devRev, String _dbKey)
        {
            throw new NotImplementedException();
        }

        public override string[] GetDirectories(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            return m_commLib.GetDirectories(_requestPath, _wildcard, ref _errorCode);
        }

        public override string[] GetDirectories(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {
            return m_commLib.GetDirectories(_requestPath, _wildcard, _searchOption, ref _errorCode);
        }

        public override string[] GetFiles(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            return m_commLib.GetFiles(_requestPath, _wildcard, ref _errorCode);
        }

        public override string[] GetFiles(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {
            return m_commLib.GetFiles(_requestPath, _wildcard, _searchOption, ref _errorCode);
        }

        public override Int32 CopyFilesFromHC(String _remotePath, String _localPath)
        {
            return m_commLib.CopyFilesFromHC(_remotePath, _localPath);
        }

        /// <summary>
        /// Drops every pending request; a request the worker has already dequeued still runs to its
        /// end.
        /// </summary>
        public override void RemoveRequest()
        {
            lock (m_requestQueue)
            {
                m_requestQueue.Clear();
            }
        }

        /// <summary>
        /// The queue is emptied first, and then the worker is told to stop and waited on.
        /// </summary>
        public override void StopCommunicationThread()
        {
            this.RemoveRequest();
            this.ThreadStop();
        }
        #endregion

        #region #private method
        #region #private  thread
        /// <summary>
        /// The loop polls the queue once a second while it is empty and checks the stop flag after
        /// every pass. Clearing IsThreadAlive is its last step, which is what lets ThreadStop
        /// return.
        /// </summary>
        private void ThreadStart()
        {
            ThreadPool.QueueUserWorkItem(_ =>
                {
                    m_status.NotifyThreadStop = false;
                    m_status.IsThreadAlive = true;

                    while (true)
                    {
                        RequestComponent req = null;
                        lock (m_requestQueue)
                        {
                            if (m_requestQueue.Count > 0)
                            {
                                req = m_requestQueue.Dequeue();
                            }
                            else
                            {
                                Thread.Sleep(1000);
                            }
                        }

                        if (req != null)
                        {
                            // The request receives the communicator and reports its outcome
                            // through its own Callback, on this worker thread.
                            lock (m_commLib)
                            {
                                req.Invoke(m_commLib);
                            }
                        }

                        lock (m_status)
                        {
                            if (m_status.NotifyThreadStop == true)
                            {
                                break;
                            }
                        }
                    }

                    m_status.IsThreadAlive = false;
                });

        }

        /// <summary>
        /// Blocks the caller, checking every 500 ms until the worker has cleared IsThreadAlive.
        /// With no worker running, the flag is already false and the method returns at once; it
        /// returns true in every case.
        /// </summary>
        private Boolean ThreadStop()
        {
            lock (m_status)
            {
                m_status.NotifyThreadStop = true;
            }

            lock (m_requestQueue)
            {
                m_requestQueue.Clear();
            }

            while (m_status.IsThreadAlive == true)
            {
                Thread.Sleep(500);
            }

            return true;
        }
        #endregion

        #endregion

        /// <summary>
        /// Mutable flag holder that also serves as the lock object for the stop flag.
        /// </summary>
        private class MyThreadStatus
        {
            public MyThreadStatus()
            {
                this.IsThreadAlive = false;
                this.NotifyThreadStop = false;
            }

            public Boolean IsThreadAlive { get; set; }
            public Boolean NotifyThreadStop { get; set; }
        }
    }
}
