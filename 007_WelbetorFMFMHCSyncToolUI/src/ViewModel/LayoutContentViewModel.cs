/*
 * Base class for content view models. It holds the shared logger, a bindable menu command list and
 * a status callback, and it loads device database entries from disk into a data tree.
 * UpdateLocalData rebuilds a data object's children from every DeviceInfo.ini under the database
 * folder that its COM proxy reports. For HART entries, AddDTMItem attaches one child per .dns file
 * found in that device's DTM folder.
 */
using System;
using System.Collections.Generic;
using System.IO;

using Welbetor.FM.FMHCSyncTool.Component;
namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
    public class LayoutContentViewModel:ViewModelBase
    {
        #region Member Variables
        private FMHCSyncToolLogger m_logger;

        #endregion

        #region Constructor
        public LayoutContentViewModel()
        {
            // Every view model obtains the logger through FMHCSyncToolLogger.GetInstance.
            m_logger = FMHCSyncToolLogger.GetInstance();
        }
        #endregion

        #region public for binding
        public List<FuncCommand> MenuFuncCommands
        {
            get;
            protected set;
        }

        public Action OnStatusChanged
        {
            get;
            set;
        }

        /// <summary>
        /// Calls OnStatusChanged directly, so a handler must be assigned before this runs; with
        /// none it throws NullReferenceException.
        /// </summary>
        protected void UpdateStatus()
        {
            OnStatusChanged();
        }

        #endregion


        #region Protected Properity
        protected FMHCSyncToolLogger Logger
        {
            get { return m_logger; }
        }
        #endregion

        #region Protected Methods
        /// <summary>
        /// Update information of local data.
        /// </summary>
        /// <param name="_localData">local data class.</param>
        protected void UpdateLocalData(IFMHCSyncData _localData)
        {
            // Existing children are dropped first, so a missing database folder leaves the object
            // empty rather than holding stale entries.
            _localData.RemoveItems();
            string[] paths = _localData.ComProxy.GetDirectories("", "", 0, 0, 0, "");
            // Only the first returned path is used as the database root; an empty array throws
            // IndexOutOfRangeException here.
            Logger.WriteLog(LogType.DebugLog, Logger.LogFileName, Logger.UserName, string.Format("Get DB Path = {0}", paths[0]));
            if (Directory.Exists(paths[0]) != false)
            {
                // file select
                string[] iniFiles = System.IO.Directory.GetFiles(paths[0], "DeviceInfo.ini", SearchOption.AllDirectories);

                FMHCSyncDataFactory factory = new FMHCSyncDataFactory();
                foreach (string iniFile in iniFiles)
                {
                    // Each entry gets the parent's DataId and proxy; its own children are cleared
                    // right after reading, so it holds only DTM items added below.
                    IFMHCSyncData fm = factory.CreateFMDBData(_localData.DataId, _localData.ComProxy);
                    fm.Read(iniFile);
                    fm.RemoveItems();

                    // Exact, case-sensitive match; entries of other protocols are added without
                    // DTM children.
                    if (fm.ProtocolType == "HART")
                    {
                        AddDTMItem(fm);
                    }
                    _localData.AddItem(fm);
                }
            }
        }

        private void AddDTMItem(IFMHCSyncData _fmdbData)
        {
            // read DTM (*.dns) files
            string[] dnfPath = _fmdbData.ComProxy.GetDirectories("DTM", _fmdbData.ProtocolType, (int)_fmdbData.ManufactureId, (int)_fmdbData.DeviceType, (int)_fmdbData.DeviceRevision, _fmdbData.DBKey);
            if (Directory.Exists(dnfPath[0]) != false)
            {
                // Only the top level of the DTM folder is searched; when the folder is missing,
                // the else branch logs an error and the entry gets no DTM children.
                string[] xmlDNSdnfFiles = System.IO.Directory.GetFiles(dnfPath[0], "*.dns", SearchOption.TopDirectoryOnly);
                FMHCSyncDataFactory factory = new FMHCSyncDataFactory();
                foreach (string dnfFile in xmlDNSdnfFiles)
                {
                    IFMHCSyncData dns = factory.CreateDTMData(_fmdbData.DataId);
                    dns.Read(dnfFile);
                    _fmdbData.AddItem(dns);
                }
            }
            else
            {
                Logger.WriteLog(LogType.ErrorLog, Logger.LogFileName, Logger.UserName, string.Format("Not Exist Directory = {0}", dnfPath[0]));
            }
        }
        #endregion

    }
}
