/*
 * Backs two dialogs with view models and row types. DlgExistingDBDataViewModel takes a newly
 * created sync data object and a list of existing database entries. It formats the new entry's
 * vendor, device type, revision, hex ID and tag through FMHCSyncDataUtility. It also mirrors each
 * existing entry as a ShowDBItem row in the same order, so a row can be matched back to its source
 * object by DataId. DlgRequiredDDFile shows the ShowRequiredDDFileItem rows held by
 * DlgRequiredDDFileViewModel, and after the user picks a target in a save dialog it writes them as
 * a tab-separated text file with duplicate lines dropped.
 */
using System;
using System.Collections.Generic;
using System.Windows;

using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI;
using Welbetor.FM.FMHCSyncTool.UI.Properties;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    /// <summary>
    /// View model for choosing between the newly created data and one of the existing database
    /// entries; every display string is computed once in the constructor, so later changes to the
    /// source objects are not reflected.
    /// </summary>
    public class DlgExistingDBDataViewModel : ViewModelBase
    {
        #region Definition
        /// <summary>
        /// Which side of the choice is selected: the new data (0) or one of the existing entries
        /// (1); the constructor starts on CreateData.
        /// </summary>
        public enum SelectDataType
        {
            CreateData = 0,
            AvailableData = 1
        }
        #endregion

        #region Member Variable
        /// <summary>
        /// Existing entries as passed in; GetSelectDBData searches this list to turn a row back
        /// into its data object.
        /// </summary>
        private List<IFMHCSyncData> m_showDBList;
        private IFMHCSyncData m_showCreateData;

        private string m_titleText;
        private SelectDataType m_selectingDataType;

        /// <summary>
        /// One row per entry of m_showDBList, built in the same order; this class fills it once and
        /// never changes it afterwards.
        /// </summary>
        private List<ShowDBItem> m_dbDataList;

        /// <summary>
        /// Defaults to 0; GetSelectDBData takes its index as a parameter and does not read this
        /// field.
        /// </summary>
        private int m_selectedIndex;

        private string m_manufacureName = "";
        private string m_deviceTypeName = "";
        private string m_deviceRevision = "";
        private string m_deviceId = "";
        private string m_deviceTag = "";
        #endregion

        #region Constructor
        /// <summary>
        /// Both arguments are used immediately: _targetNewData's fields are read and _targetDBList
        /// is enumerated. The list is stored by reference, so later changes by the caller are seen
        /// by GetSelectDBData but not by the rows already built.
        /// </summary>
        public DlgExistingDBDataViewModel(List<IFMHCSyncData> _targetDBList, IFMHCSyncData _targetNewData)
        {
            m_showDBList = _targetDBList;
            m_showCreateData = _targetNewData;

            FMHCSyncDataUtility utility = new FMHCSyncDataUtility();
            // Title is the resource window title, " - ", and the DCF file name that the utility
            // derives from the new data's FileName.
            m_titleText = Resources.WinTitle_ExistingDB + " - " + utility.GetDCFFileName(_targetNewData.FileName);

            m_manufacureName = utility.GetVendorName((int)_targetNewData.ManufactureId);
            m_deviceTypeName = utility.GetDeviceName((int)_targetNewData.ManufactureId, (int)_targetNewData.DeviceType);
            m_deviceRevision = _targetNewData.DeviceRevision.ToString();
            // Lower-case hex without padding, then upper-cased: a DeviceID of 6699 shows as 1A2B.
            m_deviceId = _targetNewData.DeviceID.ToString("x").ToUpper();
            // Which of short tag, descriptor, message and long tag end up in the text is decided
            // by GetExtendedTag from the HART protocol revision.
            m_deviceTag = utility.GetExtendedTag((int)_targetNewData.HARTProtocolRev, _targetNewData.DeviceTag, _targetNewData.HARTDescriptor, _targetNewData.HARTMessage, _targetNewData.DeviceLongTag);


            m_dbDataList = new List<ShowDBItem>();
            // An empty list gives an empty DBDataList and no rows.
            foreach (IFMHCSyncData item in _targetDBList)
            {
				// The row keeps the entry's DataId, the only link GetSelectDBData has back to the
				// source object.
				m_dbDataList.Add(new ShowDBItem(item.DataId, utility.GetVendorName((int)item.ManufactureId),
                        utility.GetDeviceName((int)item.ManufactureId, (int)item.DeviceType), item.DeviceRevision.ToString(),
                        utility.GetExtendedTag((int)item.HARTProtocolRev, item.DeviceTag, item.HARTDescriptor, item.HARTMessage, item.DeviceLongTag)));
            }

            // Set through the property so the change notification is raised.
            SelectingDataType = SelectDataType.CreateData;
            UserSelectedData = null;
        }
        #endregion
        #region Public Methods
        public IFMHCSyncData CreateData
        {
            get { return (m_showCreateData); }
        }

        /// <summary>
        /// Reads the row at _index and returns the first entry in m_showDBList with the same
        /// DataId, or null if none matches. An index outside DBDataList throws
        /// ArgumentOutOfRangeException. Since rows follow list order, index 2 normally yields the
        /// third entry, but if an earlier entry shares its DataId that earlier one is returned.
        /// </summary>
        public IFMHCSyncData GetSelectDBData(int _index)
        {
            IFMHCSyncData selectData = m_showDBList.Find(match =>
                {
                    if (match.DataId != DBDataList[_index].DataId)
                    {
                        return false;
                    }

                    return true;
                });

            return selectData;
        }

        /// <summary>
        /// Starts null; nothing in this class assigns it, and it raises no change notification.
        /// </summary>
        public IFMHCSyncData UserSelectedData
        {
            get;
            set;
        }

        public string SubTitleText
        {
            get;
            set;
        }
        #endregion

        #region Get/Set Method(notify changed)
        public string TitleText
        {
            get { return (m_titleText); }
        }

        /// <summary>
        /// Raises SelectingDataType change notification on every set, even when the value is
        /// unchanged.
        /// </summary>
        public SelectDataType SelectingDataType
        {
            get { return (m_selectingDataType); }
            set
            {
                m_selectingDataType = value;
                this.OnPropertcyChanged("SelectingDataType");
            }
        }

        public List<ShowDBItem> DBDataList
        {
            get { return (m_dbDataList); }
        }

        /// <summary>
        /// Raises SelectedIndex change notification on every set.
        /// </summary>
        public int SelectedIndex
        {
            get { return (m_selectedIndex); }
            set
            {
                m_selectedIndex = value;
                this.OnPropertcyChanged("SelectedIndex");
            }
        }


        public string ManufactureName
        {
            get { return (m_manufacureName); }
        }

        public string DeviceTypeName
        {
            get { return (m_deviceTypeName); }
        }

        public string DeviceRevision
        {
            get { return (m_deviceRevision); }
        }

        public string DeviceID
        {
            get { return (m_deviceId); }
        }

        public string DeviceTag
        {
            get { return (m_deviceTag); }
        }
        #endregion
    }

    /// <summary>
    /// Display row for one existing entry: formatted strings plus the DataId that GetSelectDBData
    /// matches on. Its setters raise no change notifications.
    /// </summary>
    public class ShowDBItem : ViewModelBase
    {
        #region Constructor
        public ShowDBItem(Guid _id, string _vendor, string _devType, string _devRev, string _tag)
        {
            DataId = _id;
            Vendor = _vendor;
            DeviceType = _devType;
            DeviceRev = _devRev;
            DeviceTag = _tag;
        }
        #endregion

        #region Public Variable
        public Guid DataId
        {
            get;
            set;
        }

        public string Vendor
        {
            get;
            set;
        }

        public string DeviceType
        {
            get;
            set;
        }

        public string DeviceRev
        {
            get;
            set;
        }

        public string DeviceTag
        {
            get;
            set;
        }
        #endregion
    }

    public partial class DlgRequiredDDFile:Window
    {
        #region Constructor
        /// <summary>
        /// Accepts any ViewModelBase, but the export button only writes a file when the DataContext
        /// is a DlgRequiredDDFileViewModel.
        /// </summary>
        public DlgRequiredDDFile(ViewModelBase _viewModel)
        {
            InitializeComponent();
            this.DataContext = _viewModel;
        }
        #endregion

        private void RequiredDDFileButton_Click(object sender, RoutedEventArgs e)
        {
            // set save file name and location.
            System.Windows.Forms.SaveFileDialog saveFileDlg = new System.Windows.Forms.SaveFileDialog();
            #region Create saveFileDlg
            saveFileDlg.FileName = "RequiredDDFiles.txt";              // default file name
            // set initial directory
            string settingFile =   System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            // Same Setting.ini that SelectedDCFDataForExportViewModel.WriteSelectedFolder writes
            // the chosen export folder into, so the dialog opens where the last export went.
            settingFile += "\\WELBETOR\\FMHCSyncTool\\Setting.ini";
            FMHCSyncDataUtility utility = new FMHCSyncDataUtility();
            string initialPath = utility.GetSelectedFolder(settingFile);
            // A stored folder that no longer exists, or a null or empty path, fails
            // Directory.Exists and the dialog falls back to the desktop.
            if (System.IO.Directory.Exists(initialPath) != false)
            {
                saveFileDlg.InitialDirectory = initialPath;
            }
            else
            {
                saveFileDlg.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
            }
            saveFileDlg.Filter = Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.FileFilter_txt; // Filter files by extension
            saveFileDlg.Title = Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.WinTitle_SavetoRequiredDDFile;
            #endregion


            // Show save file dialog box
            System.Windows.Forms.DialogResult result = saveFileDlg.ShowDialog();

            // Process save file dialog box results
            if (result == System.Windows.Forms.DialogResult.OK)
            {
                // Data export to file.
                DlgRequiredDDFileViewModel viewModel = this.DataContext as DlgRequiredDDFileViewModel;
                // On Cancel, or when the DataContext is another view model type, nothing is
                // written.
                if (viewModel != null)
                {
                    viewModel.ExportFile(saveFileDlg.FileName);
                }
            }
        }

        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
    /// <summary>
    /// Holds the rows that need a DD file and the message text for the required-DD-file dialog, and
    /// writes the rows out through ExportFile.
    /// </summary>
    public class DlgRequiredDDFileViewModel : ViewModelBase
    {
        #region Constructor
        public DlgRequiredDDFileViewModel(List<ShowRequiredDDFileItem> _requiredDDFileItemList, bool _isExportFile)
        {
            TitleText = Resources.WinTitle_RequiredDDFile + " - " + Resources.AppTitle;
            string outMsg = Resources.Msg_RequiredDDFile;
            // string.Replace swaps every "[ButtonCaption]" placeholder in the message for the
            // Export caption or the Send caption, chosen by _isExportFile.
            if (_isExportFile)
            {
                Msg = outMsg.Replace("[ButtonCaption]", Resources.BtnCaption_Export);
            }
            else
            {
                Msg = outMsg.Replace("[ButtonCaption]", Resources.BtnCaption_Send);
            }

            // Stored by reference; ExportFile reads whatever the list holds when it is called.
            m_requriredDDFileItems = _requiredDDFileItemList;
        }
        #endregion

        #region Variables
        private List<ShowRequiredDDFileItem> m_requriredDDFileItems;
        #endregion

        #region Public Method
        public string TitleText
        {
            get;
            private set;
        }

        public string Msg
        {
            get;
            private set;
        }

        public List<ShowRequiredDDFileItem> RequiredDDFileList
        {
            get { return m_requriredDDFileItems; }
        }

        /// <summary>
        /// Formats each row as one tab-separated line, drops repeated lines, then writes a header
        /// line followed by the lines in first-seen order. The file is created or overwritten.
        /// </summary>
        public void ExportFile(string _exportFileName)
        {
            List<string> strList = new List<string>();

            foreach (ShowRequiredDDFileItem item in RequiredDDFileList)
            {
                // Make message Vendor(manuId) +"\t"+ devType(devTypeId) + "\t"+ Rev
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append(item.Vendor);
                sb.Append("(0x");
                // Six hex digits with leading zeros: a VendorId of 38 prints as 000026; larger
                // values print in full.
                sb.Append(item.VendorId.ToString("x6"));
                sb.Append(")");
                sb.Append("\t");
                sb.Append(item.DeviceType);
                sb.Append("(0x");
                // Four hex digits: a DeviceTypeId of 4660 prints as 1234, so a finished line reads
                // like Vendor(0x000026)<tab>Type(0x1234)<tab>3.
                sb.Append(item.DeviceTypeId.ToString("x4"));
                sb.Append(")");
                sb.Append("\t");
                sb.Append(item.DeviceRev);

                // Check duplication
                if (strList.Contains(sb.ToString()) == false)
                {
                    // Comparison is on the whole formatted line, so rows that differ only in
                    // FileName collapse into one line.
                    strList.Add(sb.ToString());
                }
            }

            // make header message
            System.Text.StringBuilder headerMsg = new System.Text.StringBuilder();
            // Header follows the same three tab-separated columns and is written before the data
            // lines.
            headerMsg.Append(Resources.HeaderTitle_DeviceVendor);
            headerMsg.Append("\t");
            headerMsg.Append(Resources.HeaderTitle_DeviceType);
            headerMsg.Append("\t");
            headerMsg.Append(Resources.HeaderTitle_DeviceRev);

            // Export to file
            System.IO.StreamWriter sw = new System.IO.StreamWriter(_exportFileName);
            // StreamWriter(path) creates or truncates the file and writes UTF-8.
            sw.WriteLine(headerMsg.ToString());
            foreach (string devInfom in strList)
            {
                sw.WriteLine(devInfom);
            }
            // Close flushes the buffered lines to disk.
            sw.Close();
        }
        #endregion
    }

    /// <summary>
    /// One device that needs a DD file. Vendor and device type names are resolved from the IDs
    /// once, at construction. FileName is stored, but ExportFile does not write it.
    /// </summary>
    public class ShowRequiredDDFileItem : ViewModelBase
    {
        #region Constructor
        public ShowRequiredDDFileItem(int _manufactureId, int _deviceType, int _deviceRev, string _dcfFileName)
        {
            FMHCSyncDataUtility utility = new FMHCSyncDataUtility();
            Vendor = utility.GetVendorName(_manufactureId);
            VendorId = _manufactureId;

            DeviceType = utility.GetDeviceName(_manufactureId, _deviceType);
            DeviceTypeId = _deviceType;

            DeviceRev = _deviceRev.ToString();

            FileName = _dcfFileName;
        }
        #endregion

        #region Public Properties
        public string Vendor
        {
            get;
            private set;
        }

        public int VendorId
        {
            get;
            private set;
        }

        public string DeviceType
        {
            get;
            private set;
        }

        public int DeviceTypeId
        {
            get;
            private set;
        }

        public string DeviceRev
        {
            get;
            private set;
        }

        public string FileName
        {
            get;
            private set;
        }
        #endregion
    }
}
