/*
 * Talks to a handheld field communicator over a serial-style port. Connect scans the ports for one
 * whose name contains "Field Communicator", opens it and keeps the first WinCE device found. The
 * listing and copy methods then run against that device and report SUCCESS or COMMUNICATION_ERROR.
 * On any exception they drop the link through DisConnect, so the next Connect starts over.
 */
using System;
using System.IO;
using Ralrolor;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm.Proxy
{
    class HCCommunicator : ICommunicator
    {
        /// <summary>
        /// Set only when Connect found a device; every device call treats null as "not connected".
        /// </summary>
        private WinCEDevice m_hcDev;
        /// <summary>
        /// Port-level connection; null before Connect, after DisConnect and after a failed Connect.
        /// </summary>
        private Communicator m_comm;

        public HCCommunicator()
        {
        }

        public Boolean IsConnected
        {
            get
            {
                if (m_comm == null)
                {
                    return false;
                }
                return m_comm.IsOpen;
            }
        }

        /// <summary>
        /// When a Communicator already exists, nothing is done and NONE comes back, so a second
        /// call without DisConnect does not reconnect.
        /// </summary>
        public Int32 Connect()
        {
            var result = CommunicationErrorCode.NONE;

            if (m_comm == null)
            {
                m_comm = new Communicator();

                var ports = m_comm.GetPorts();
                m_hcDev = null;

                // Ports are tried in order, and the loop stops at the first one that yields a
                // device; a port that throws ends the whole scan rather than moving on to the next
                // port.
                foreach (String port in ports)
                {
                    if (port.Contains("Field Communicator") == true)
                    {
                        try
                        {
                            m_comm.PortOpen(port, 921600);
                            m_comm.FindDevices(false, true, false, false, 1, 239);
                            var hcs = m_comm.SelectDevices<WinCEDevice>("");
                            if (hcs.Length > 0)
                            {
                                // Keeps only the first device returned.
                                m_hcDev = hcs[0];
                                break;
                            }
                        }
                        catch
                        {
                            m_hcDev = null;
                            break;
                        }
                    }
                }

                if (m_hcDev != null)
                {
                    result = CommunicationErrorCode.SUCCESS;
                }
                else
                {
                    // The port is closed and the Communicator discarded, so IsConnected reads
                    // false and the next Connect scans again.
                    result = CommunicationErrorCode.COMMUNICATION_ERROR;
                    m_comm.PortClose();
                    m_comm = null;
                }

            }

            return result;
        }

        /// <summary>
        /// Returns NONE after tearing down an existing link, and SUCCESS when there was none to
        /// tear down.
        /// </summary>
        public Int32 DisConnect()
        {
            var result = CommunicationErrorCode.NONE;

            if (m_comm != null)
            {

                if (m_comm.IsOpen == true)
                {
                    m_comm.PortClose();
                }
                // The link is dropped even when the port closed on its own, so a later Connect
                // starts from scratch.
                m_comm = null;
                m_hcDev = null;
            }
            else
            {
                result = CommunicationErrorCode.SUCCESS;
            }

            return result;
        }

        public string[] GetDirectories(String _requestPath, String _protocolType, Int32 _manufactureId, Int32 _devType, Int32 _devRev, String _dbKey)
        {
            throw new NotImplementedException();
        }

        public string[] GetDirectories(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            return GetDirectories(_requestPath, _wildcard, SearchOption.TopDirectoryOnly, ref _errorCode);
        }

        public string[] GetDirectories(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {
            // Returns a one-element array holding "", not an empty array, both here and on
            // exceptions, so callers must check _errorCode rather than the array length.
            if (m_hcDev == null)
            {
                _errorCode = CommunicationErrorCode.COMMUNICATION_ERROR;
                return new String[] { "" };
            }

            try
            {
                var strArr = m_hcDev.Directory.GetDirectories(_requestPath, _wildcard, _searchOption);
                _errorCode = CommunicationErrorCode.SUCCESS;
                return strArr;
            }
            catch
            {
                // Any device error tears down the link, so the next request needs a fresh Connect.
                this.DisConnect();
                _errorCode = CommunicationErrorCode.COMMUNICATION_ERROR;
                return new String[] { "" };
            }
        }

        public string[] GetFiles(String _requestPath, String _wildcard, ref Int32 _errorCode)
        {
            return GetFiles(_requestPath, _wildcard, SearchOption.TopDirectoryOnly, ref _errorCode);
        }

        public string[] GetFiles(String _requestPath, String _wildcard, SearchOption _searchOption, ref Int32 _errorCode)
        {

            if (m_hcDev == null)
            {
                _errorCode = CommunicationErrorCode.COMMUNICATION_ERROR;
                return new String[] { "" };
            }

            try
            {
                var strArr = m_hcDev.Directory.GetFiles(_requestPath, _wildcard, _searchOption);
                _errorCode = CommunicationErrorCode.SUCCESS;
                return strArr;
            }
            catch
            {
                this.DisConnect();
                _errorCode = CommunicationErrorCode.COMMUNICATION_ERROR;
                return new String[] { "" };
            }
        }

        /// <summary>
        /// An existing local file is deleted first so the copy replaces it; if either the delete or
        /// the copy fails, the link is dropped and COMMUNICATION_ERROR is returned.
        /// </summary>
        public Int32 CopyFilesFromHC(String _remotePath, String _localPath)
        {
            if (m_hcDev == null)
            {
                return CommunicationErrorCode.COMMUNICATION_ERROR;
            }

            try
            {
                if (System.IO.File.Exists(_localPath) == true)
                {
                    System.IO.File.Delete(_localPath);
                }

                // The local destination is the first argument and the remote source the second.
                m_hcDev.CopyFileFromDevice(_localPath, _remotePath);

                return CommunicationErrorCode.SUCCESS;
            }
            catch
            {
                this.DisConnect();
                return CommunicationErrorCode.COMMUNICATION_ERROR;
            }
        }
    }
}
