/*
 * Asks the user to confirm creating a new database entry for a device read from a DCF file. The
 * view model formats the device's vendor, type, revision, hex ID and extended tag once, in its
 * constructor. The window's OK button sets UserSelected, which the caller checks after the window
 * closes, while Cancel leaves it false.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    public partial class DlgNewCreateDBData : Window
    {
        public DlgNewCreateDBData(ViewModelBase _viewModel)
        {
            InitializeComponent();
            this.DataContext = _viewModel;
        }
        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            // Only a DlgNewCreateDBDataViewModel can record the confirmation; with any other
            // DataContext, OK just closes the window like Cancel.
            DlgNewCreateDBDataViewModel viewModel = this.DataContext as DlgNewCreateDBDataViewModel;
            if (viewModel != null)
            {
                viewModel.UserSelected = true;
            }
            this.Close();
        }
        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
    public class DlgNewCreateDBDataViewModel : ViewModelBase
    {
        public bool UserSelected { get; set; }
        private string m_titleText;
        public string TitleText
        {
            get { return m_titleText; }
            // Unlike the other display fields, TitleText raises a notification, so the shown title
            // follows later changes.
            set { m_titleText = value; OnPropertcyChanged("TitleText");
            }
        }       
        private string m_manufacureName;
        public string ManufactureName
        {
            get
            {
                return m_manufacureName;
            }
        }
        private string m_deviceTypeName;
        public string DeviceTypeName
        {
            get
            {
                return m_deviceTypeName;
            }
        }        
        private string m_deviceRevision;
        public string DeviceRevision
        {
            get
            {
                return m_deviceRevision;
            }
        }
        private string m_deviceId;
        public string DeviceID
        {
            get
            {
                return m_deviceId;
            }
        }
        private string m_deviceTag;
        public string DeviceTag
        {
            get
            {
                return m_deviceTag;
            }
        }

        public DlgNewCreateDBDataViewModel(IFMHCSyncData _data)
        {
            FMHCSyncDataUtility util = new FMHCSyncDataUtility();

            // The title is the resource text, " - ", and the file name that util derives from the
            // data's FileName.
            this.TitleText = Properties.Resources.WinTitle_CreateNewDB + " - " + util.GetDCFFileName(_data.FileName);
            m_manufacureName = util.GetVendorName((int)_data.ManufactureId);
            m_deviceTypeName = util.GetDeviceName((int)_data.ManufactureId, (int)_data.DeviceType);
            m_deviceRevision = _data.DeviceRevision.ToString();
            // The ID is shown as unpadded upper-case hex, e.g. 255 gives "FF".
            m_deviceId = _data.DeviceID.ToString("x").ToUpper();
            // The DeviceTag shown here is the extended tag built by util, not the raw tag field.
            m_deviceTag = util.GetExtendedTag((int)_data.HARTProtocolRev, _data.DeviceTag, _data.HARTDescriptor, _data.HARTMessage, _data.DeviceLongTag);
          
            this.UserSelected = false;
        }
    }
}
