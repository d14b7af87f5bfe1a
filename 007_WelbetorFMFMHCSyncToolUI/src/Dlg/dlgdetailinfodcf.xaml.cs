/*
 * Shows a read-only summary of one device data item from a DCF file, with one text field the user
 * may edit before confirming. The view model reads and formats every field once, in its
 * constructor, and the window only binds to it. After the window closes, the caller reads
 * UserSelected, which only the OK button sets, and Reason, the editable text. The same text field
 * is labelled as an export file name or as a reason, depending on how the view model was built.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    public partial class DlgDetailInfoDCF : Window
    {
        /// <summary>
        /// The window accepts any view model, but its OK handler can record the choice only on a
        /// DlgDetailInfoDCFViewModel.
        /// </summary>
        public DlgDetailInfoDCF(ViewModelBase _viewModel)
        {
            InitializeComponent();
            this.DataContext = _viewModel;
        }
        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            // With any other DataContext, OK just closes the window, the same as Cancel.
            DlgDetailInfoDCFViewModel viewModel = this.DataContext as DlgDetailInfoDCFViewModel;
            if (viewModel != null)
            {
                viewModel.UserSelected = true;
            }
            this.Close();
        }
        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            // Cancel leaves UserSelected at false, the value the constructor gave it.
            this.Close();
        }
    }
    public class DlgDetailInfoDCFViewModel : ViewModelBase
    {
        /// <summary>
        /// This is true only after OK was pressed; callers test it once the window has closed.
        /// </summary>
        public bool UserSelected { get; set; }
        private string m_titleText;
        /// <summary>
        /// This property and the other display properties have only getters and raise no change
        /// notification, so their values are fixed at construction.
        /// </summary>
        public string TitleText
        {
            get { return m_titleText; }
        }      
        private string m_imagePath;
        public string ImagePath
        {
            get
            {
                return m_imagePath;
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
        private string m_fileName;
        public string FileName
        {
            get
            {
                return m_fileName;
            }
        }
        private string m_strDate;
        public string Date
        {
            get
            {
                return m_strDate;
            }
        }
        private string m_longTag;
        public string LongTag
        {
            get
            {
                return m_longTag;
            }
        }
        private string m_hartProtocolRev;
        public string HARTProtocolRev
        {
            get
            {
                return m_hartProtocolRev;
            }
        }
        private string m_hartDescriptor;
        public string HARTDescriptor
        {
            get
            {
                return m_hartDescriptor;
            }
        }
        private string m_hartMessage;
        public string HARTMessage
        {
            get
            {
                return m_hartMessage;
            }
        }
        private string m_userInputItemTitle;
        public string UserInputItemTitle
        {
            get
            {
                return m_userInputItemTitle;
            }
        }
        private string m_reason;
        /// <summary>
        /// This is the only property with a setter and notification, so it is the one field the
        /// dialog lets the user change. It starts as the data item's Reason.
        /// </summary>
        public string Reason
        {
            get
            {
                return m_reason;
            }
            set
            {
                m_reason = value;
                OnPropertcyChanged("Reason");
            }
        }
        public DlgDetailInfoDCFViewModel(IFMHCSyncData _dcfData,bool _isExportPattern)
        {
            FMHCSyncDataUtility util = new FMHCSyncDataUtility();

            // The title is the device name and the extended tag joined by ":". The extended tag is
            // built by util from the protocol revision and the tag, descriptor, message and long
            // tag fields.
            string titleString = util.GetDeviceName((int)_dcfData.ManufactureId, (int)_dcfData.DeviceType) + ":" + util.GetExtendedTag((int)_dcfData.HARTProtocolRev, _dcfData.DeviceTag, _dcfData.HARTDescriptor, _dcfData.HARTMessage, _dcfData.DeviceLongTag);
            this.m_titleText = titleString;

            // The picture depends on protocol type, manufacturer and device type together.
            m_imagePath = util.GetPicturePath(_dcfData.ProtocolType, (int)_dcfData.ManufactureId, (int)_dcfData.DeviceType);

            m_manufacureName = util.GetVendorName((int)_dcfData.ManufactureId);
            m_deviceTypeName = util.GetDeviceName((int)_dcfData.ManufactureId, (int)_dcfData.DeviceType);
            m_deviceRevision = _dcfData.DeviceRevision.ToString();
            // The ID is shown as upper-case hex without padding, e.g. 10815 gives "2A3F".
            m_deviceId = _dcfData.DeviceID.ToString("x").ToUpper();
            m_deviceTag = _dcfData.DeviceTag;
            m_fileName = util.GetDCFFileName(_dcfData.FileName);
            m_strDate = util.GetDateStr(_dcfData.FileTime);
            m_longTag = _dcfData.DeviceLongTag;
            m_hartProtocolRev = _dcfData.HARTProtocolRev.ToString();
            m_hartDescriptor = _dcfData.HARTDescriptor;
            m_hartMessage = _dcfData.HARTMessage;
            // The Reason field's label is chosen here, so the meaning of the text the caller reads
            // back depends on _isExportPattern.
            if (_isExportPattern)
            {
                m_userInputItemTitle = Properties.Resources.ItemTitle_ExportFileName;
            }
            else
            {
                m_userInputItemTitle = Properties.Resources.ItemTile_Reason;
            }
            this.m_reason = _dcfData.Reason;
            
            this.UserSelected = false;
        }
    }
}
