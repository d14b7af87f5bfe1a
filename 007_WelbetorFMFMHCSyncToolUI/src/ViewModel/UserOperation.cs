/*
 * Process-wide singleton holding the user's session choices: search settings, the check-all and
 * show-all flags, the save data type, auto-save and the save folder. The first GetInstance call
 * builds it. That build reads the save folder through a Setting.ini path under the common
 * application data folder and falls back to the desktop when the lookup returns an empty result.
 */
using System;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
    public sealed class UserOperation
    {
        //+ Public property
        public int SearchIndex { get; set; }
        public string SearchWord { get; set; }
        public bool IsAllDataChecked { get; set; }
        public bool ShowAllData { get; set; }
        public SelectDataType SavetoSelectDataType { get; set; }
        public bool IsAutoSave { get; set; }
        public string SaveDirName { get; set; }

        //+ Instancs 
        private static UserOperation m_instance;

        //- Constructor
        private UserOperation()
        {
            SearchIndex = 0;
            SearchWord = "";
            IsAllDataChecked = false;
            ShowAllData = false;
            SavetoSelectDataType = SelectDataType.MaintenanceInfo;
            IsAutoSave = true;
            string settingPath = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
            settingPath += @"\WELBETOR\FMHCSyncTool\Setting.ini";
            SaveDirName = new FMHCSyncDataUtility().GetSelectedFolder(settingPath);
            // Only an exactly empty string triggers the desktop fallback; a null return from
            // GetSelectedFolder is kept as it is.
            if (SaveDirName == "")
            {
                SaveDirName = Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop); 
            }
        }
        // + Public method

        public static UserOperation GetInstance()
        {
            // Lazy creation: the settings file is read only on the first call, and later changes
            // to it are not picked up.
            if (m_instance == null)
            {
                m_instance = new UserOperation();
            }
            return m_instance;
        }

    }
}
