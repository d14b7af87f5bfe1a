/*
 * A singleton proxy that sends every communicator call straight to a nested simulator working on
 * the local file system, where connecting only sets a flag. It also holds a request queue and a
 * thread-pool worker loop that takes queued requests one at a time and invokes them against the
 * same communicator. Stopping clears the queue, raises a stop flag under a lock, and waits until
 * the worker reports it has left its loop.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Proxy
{
    /// <summary>
    /// SimCommunicatorProxyクラス
    /// </summary>
    class SimCommunicatorProxy : CommunicatorProxy
    {
        /// <summary>
        /// インスタンス保持
        /// </summary>
        private static SimCommunicatorProxy m_instance = null;
        /// <summary>
        /// スレッドステータス
        /// </summary>
        private MyThreadStatus m_status;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        private SimCommunicatorProxy()
        {
            // Fills the inherited fields: the communicator is the nested simulator, so every
            // forwarded call runs against local paths.
            m_commLib = new SimlatorCommunicator();
            m_requestQueue = new Queue<RequestComponent>();
            m_status = new MyThreadStatus();
        }

        /// <summary>
        /// インスタンス取得
        /// </summary>
        /// <returns></returns>
        public static SimCommunicatorProxy GetInstance()
        {
            // The first call creates the instance and later calls return the stored one; the
            // private constructor makes this the only way to obtain it.
            SimCommunicatorProxy instance = m_instance ?? new SimCommunicatorProxy();

            m_instance = instance;

            return instance;
        }

        public override bool IsConnected
        {
            get
            {
                return m_commLib.IsConnected;
            }
        }

        /// <summary>
        /// Reads the count under the same queue lock used by the worker and the clear methods, so
        /// it never sees a half-done dequeue.
        /// </summary>
        public override int RequestCount
        {
            get
            {
                int count = 0;
                lock (m_requestQueue)
                {
                    count = m_requestQueue.Count;
                }

                return count;
            }
        }

        /// <summary>
        /// The simulator only sets its connected flag and returns SUCCESS (0).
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
        /// Throws NotImplementedException here and in the simulator, so callers must use the
        /// wildcard overloads.
        /// </summary>
        public override string[] GetDirectories(string _requestPath, string _protocolType, int _manufactureId, int _devType, int _devRev, string _dbKey)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Runs synchronously on the caller's thread without going through the request queue; the
        /// result code comes back through the ref argument.
        /// </summary>
        public override string[] GetDirectories(string _requestPath, string _wildcard, ref int _errorCode)
        {
            //処理をHCに依頼
            return m_commLib.GetDirectories(_requestPath, _wildcard, ref _errorCode);
        }

        public override string[] GetDirectories(string _requestPath, string _wildcard, SearchOption _searchOption, ref int _errorCode)
        {
            return m_commLib.GetDirectories(_requestPath, _wildcard, _searchOption, ref _errorCode);
        }

        public override string[] GetFiles(string _requestPath, string _wildcard, ref int _errorCode)
        {
            return m_commLib.GetFiles(_requestPath, _wildcard, ref _errorCode);
        }

        public override string[] GetFiles(string _requestPath, string _wildcard, SearchOption _searchOption, ref int _errorCode)
        {
            return m_commLib.GetFiles(_requestPath, _wildcard, _searchOption, ref _errorCode);
        }

        public override int CopyFilesFromHC(string _remotePath, string _localPath)
        {
            return m_commLib.CopyFilesFromHC(_remotePath, _localPath);
        }

        /// <summary>
        /// Pending requests are dropped first, so the worker finds nothing more to run while it is
        /// being stopped.
        /// </summary>
        public override void StopCommunicationThread()
        {
            RemoveRequest();
            ThreadStop();
        }

        /// <summary>
        /// Queued requests are discarded without running; a request the worker has already dequeued
        /// still runs to completion.
        /// </summary>
        public override void RemoveRequest()
        {
            lock (m_requestQueue)
            {
                m_requestQueue.Clear();
            }
        }

        private void ThreadStart()
        {
            ThreadPool.QueueUserWorkItem((_task) =>
                {
                    // Both flags are reset at start, so a stop flag left over from an earlier stop
                    // does not end the new loop at once.
                    m_status.NotifyThreadStop = false;
                    m_status.IsThreadAlive = true;
                    while (true)
                    {
                        RequestComponent task = null;

                        //タスクの取得
                        lock (m_requestQueue)
                        {
                            // On an empty queue the task stays null and the pass only sleeps.
                            if (m_requestQueue.Count > 0)
                            {
                                task = m_requestQueue.Dequeue();
                            }
                        }

                        //タスクの実行
                        //*HC処理をここで処理
                        if (task != null)
                        {
                            // Invoked outside the queue lock, so callers can keep enqueuing or
                            // counting while the request runs.
                            task.Invoke(m_commLib);
                        }

                        // With an empty queue, this pause keeps the loop from spinning on the
                        // processor.
                        Thread.Sleep(10);

                        //スレッド停止通知
                        lock (m_status)
                        {
                            // The flag is checked only after a pass, so a running request always
                            // finishes before the loop exits.
                            if (m_status.NotifyThreadStop)
                            {
                                break;
                            }
                        }
                    }
                    // Clearing this lets the wait loop in ThreadStop end.
                    m_status.IsThreadAlive = false;
                });
        }

        /// <summary>
        /// Sets the stop flag under the lock the worker reads it under, then polls IsThreadAlive.
        /// If no worker was started the flag is already false and the method returns at once. It
        /// returns true in every case.
        /// </summary>
        private bool ThreadStop()
        {
            lock (m_status)
            {
                m_status.NotifyThreadStop = true;
            }

            lock (m_requestQueue)
            {
                m_requestQueue.Clear();
            }

            //スレッド停止確認
            while (m_status.IsThreadAlive)
            {
                // For example, if the worker is in the middle of a 500 ms GetFiles call, this loop
                // waits in one or two 500 ms steps.
                Thread.Sleep(500);
            }

            return true;
        }

        #region 

        /// <summary>
        /// 独自スレッドステータス
        /// </summary>
        private class MyThreadStatus
        {
            public MyThreadStatus()
            {
                IsThreadAlive = false;
                NotifyThreadStop = false;
            }

            public bool IsThreadAlive { get; set; }
            public bool NotifyThreadStop { get; set; }
        }

        /// <summary>
        /// Implements the communicator against the local disk, so remote paths are plain local
        /// paths.
        /// </summary>
        private class SimlatorCommunicator : ICommunicator
        {
            /// <summary>
            /// Changed only by Connect and DisConnect; no other method checks it, so listings and
            /// copies work while disconnected too.
            /// </summary>
            private bool m_isConnected;

            public SimlatorCommunicator()
            {
                m_isConnected = false;
            }

            public bool IsConnected
            {
                get
                {
                    return m_isConnected;
                }
            }

            public int Connect()
            {
                m_isConnected = true;
                return CommunicationErrorCode.SUCCESS;
            }

            public int DisConnect()
            {
                m_isConnected = false;
                return CommunicationErrorCode.SUCCESS;
            }

            public string[] GetDirectories(string _requestPath, string _protocolType, int _manufactureId, int _devType, int _devRev, string _dbKey)
            {
                throw new NotImplementedException();
            }

            public string[] GetDirectories(string _requestPath, string _wildcard, ref int _errorCode)
            {
                return GetDirectories(_requestPath, _wildcard, SearchOption.TopDirectoryOnly, ref _errorCode);
            }

            public string[] GetDirectories(string _requestPath, string _wildcard, SearchOption _searchOption, ref int _errorCode)
            {
                // Only the last path segment is kept: listing C:\a with "*" where C:\a\x and
                // C:\a\y exist gives {"x","y"}; with AllDirectories, C:\a\x\y also gives "y", so
                // the same name can appear twice.
                string[] directories = Directory.GetDirectories(_requestPath, _wildcard, _searchOption);
                List<string> dirNames = new List<string>(); 
                foreach (string path in directories)
                {
                    dirNames.Add(Path.GetFileName(path));
                }

                // Exceptions from the listing, such as a missing folder, are thrown to the caller
                // instead of being turned into an error code.
                _errorCode = CommunicationErrorCode.SUCCESS;
                return dirNames.ToArray();
            }

            public string[] GetFiles(string _requestPath, string _wildcard, ref int _errorCode)
            {
                return GetFiles(_requestPath, _wildcard, SearchOption.TopDirectoryOnly, ref _errorCode);
            }

            public string[] GetFiles(string _requestPath, string _wildcard, SearchOption _searchOption, ref int _errorCode)
            {
                // Each file listing waits 500 ms before the lookup runs.
                Thread.Sleep(500);
                _errorCode = CommunicationErrorCode.SUCCESS;

                // Full paths are returned here, whereas GetDirectories returns bare names.
                return Directory.GetFiles(_requestPath, _wildcard, _searchOption);
            }

            public int CopyFilesFromHC(string _remotePath, string _localPath)
            {
                // The whole source is read as text into memory, then written to the local path,
                // replacing any existing file there.
                StreamReader reader = new StreamReader(_remotePath);

                string content = reader.ReadToEnd();

                reader.Close();
 
                StreamWriter writer = new StreamWriter(_localPath);
                writer.Write(content);

                writer.Close();

                // Any read or write failure surfaces as an exception, so the return value here is
                // always SUCCESS.
                return CommunicationErrorCode.SUCCESS;
            }
        }
        #endregion
    }
}
