/*
 * Caches installation settings, and vendor and device name tables, read through CFMHCSyncToolUtil
 * behind one lazily created instance. The tag mode, edition and install path are read once, when
 * GetInstance first builds the object. The name tables are loaded on the first name lookup and
 * then kept for the life of the process. A lookup for an unknown id returns an empty string rather
 * than failing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Welbetor.FM.FMHCSyncToolLib;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public class FMInfo
    {
        private static FMInfo m_instance = null;

        #region #field
        /// <summary>
        /// Static, yet written by the private constructor, so the value only holds real data once
        /// GetInstance has run.
        /// </summary>
        private static Int32 m_tagMode = 0;

        /// <summary>
        /// Stays -1 until the constructor fills it from the util.
        /// </summary>
        private static Int32 m_fmInstallEdition = -1;

        private static String m_fmInstallPath = null;

        /// <summary>
        /// Maps manufacturer id to vendor name; null until the first lookup calls
        /// CreateVendorDeviceList.
        /// </summary>
        private Dictionary<Int32, String> m_vendorList;
        /// <summary>
        /// Maps manufacturer id to a table of device type id to device name, filled in the same
        /// pass as the vendor table.
        /// </summary>
        private Dictionary<Int32, Dictionary<Int32, String>> m_deviceList;
        #endregion

        #region #initialize
        private FMInfo()
        {
            m_vendorList = null;
            m_deviceList = null;

            var util = new CFMHCSyncToolUtil();
            m_tagMode = util.GetFMTagMode();
            m_fmInstallEdition = util.GetFMInstallEdition();
            m_fmInstallPath = util.GetFMInstallPath();
        }
        #endregion

        #region #public method
        public static FMInfo GetInstance()
        {
            if (m_instance == null)
            {
                m_instance = new FMInfo();
            }
            return m_instance;
        }
        #endregion

        #region #public property

        public Int32 TagMode
        {
            get
            {
                return m_tagMode;
            }
        }

        public Int32 FMInstallEdition
        {
            get
            {
                return m_fmInstallEdition;
            }
        }

        public String FMInstallPath
        {
            get
            {
                return m_fmInstallPath;
            }
        }


        #endregion

        #region #public - Method
        /// <summary>
        /// The first call builds both tables; after that, an id that is not present yields "".
        /// </summary>
        public String GetVendorName(Int32 _manufactureId)
        {
            if (m_vendorList == null)
            {
                CreateVendorDeviceList();
            }

            String ret = "";

            lock (m_vendorList)
            {
                if (m_vendorList.ContainsKey(_manufactureId) == true)
                {
                    ret = m_vendorList[_manufactureId];
                }
            }

            return ret;
        }

        /// <summary>
        /// Both levels must match: a known manufacturer with an unknown device type still gives "".
        /// </summary>
        public String GetDeviceName(Int32 _manufactureId, Int32 _deviceTypeId)
        {
            if (m_deviceList == null)
            {
                CreateVendorDeviceList();
            }

            String ret = "";
            lock (m_deviceList)
            {
                if (m_deviceList.ContainsKey(_manufactureId) == true && m_deviceList[_manufactureId].ContainsKey(_deviceTypeId) == true)
                {
                    ret = m_deviceList[_manufactureId][_deviceTypeId];
                }
            }

            return ret;
        }

        #endregion

        #region #private - method
        /// <summary>
        /// Replaces both tables with new ones, then for each vendor asks the util for that vendor's
        /// devices and copies them into a new inner dictionary keyed under the vendor id.
        /// </summary>
        private void CreateVendorDeviceList()
        {
            m_vendorList = new Dictionary<Int32, String>();
            m_deviceList = new Dictionary<Int32, Dictionary<int, string>>();

            var util = new CFMHCSyncToolUtil();
            var vendorDic = util.GetVendorList();
            foreach (var vendor in vendorDic)
            {
                m_vendorList.Add(vendor.Key, vendor.Value);

                var devsDic = util.GetDeviceList(vendor.Key);

                var devsDicTemp = new Dictionary<Int32, String>();
                foreach (var dev in devsDic)
                {
                    devsDicTemp.Add(dev.Key, dev.Value);
                }
                m_deviceList.Add(vendor.Key, devsDicTemp);
            }
        }

        #endregion
    }
}
