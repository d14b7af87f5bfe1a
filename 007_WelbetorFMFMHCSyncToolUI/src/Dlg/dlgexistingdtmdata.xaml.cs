/*
 * Lists the DTM data records already stored under one device, so the user can pick one to
 * overwrite or skip. The view model turns the device's children into numbered rows and builds a
 * title from the device tag, ID and DCF file name. OK copies the selected row's underlying record
 * into SelectedDTMData, while Skip or no selection leaves it null. DoSkipNextItem is a bindable
 * flag that the caller can read after the dialog closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.Component;
using System.Text;

namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    public partial class DlgExistingDTMData : Window
    {
        public DlgExistingDTMData(ViewModelBase _viewModel)
        {
            InitializeComponent();
            this.DataContext = _viewModel;          
        }
        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            // SelectedIndex is -1 when no row is selected, and OK then acts like Skip.
            if (this.ListView.SelectedIndex != -1)
            {
                DlgExistingDTMDataViweModel viewModel = this.DataContext as DlgExistingDTMDataViweModel;
                if (viewModel != null)
                {
                    // The index maps straight into DTMDataList, so the ListView must show that
                    // list in its original order.
                    viewModel.SelectedDTMData = viewModel.DTMDataList[this.ListView.SelectedIndex].BaseData;
                }
            }
            this.Close();
        }
        private void SkipButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
    public class DlgExistingDTMDataViweModel : ViewModelBase
    {
        public string TitleText { get; private set; }
        public string MsgforUser { get; private set; }
        private List<ShowDTMDataItem> m_dtmDataList;
        public List<ShowDTMDataItem> DTMDataList
        {
            get { return this.m_dtmDataList; }
        }
        public IFMHCSyncData SelectedDTMData { get; set; }

        private bool m_doSkipNextItem;
        public bool DoSkipNextItem
        {
            get { return this.m_doSkipNextItem; }
            set { this.m_doSkipNextItem = value;
                OnPropertcyChanged("DoSkipNextItem");
            }
        }
        public DlgExistingDTMDataViweModel(IFMHCSyncData _fmdbData, string _dcfFileName)
        {
            FMHCSyncDataUtility util = new FMHCSyncDataUtility();
            StringBuilder titleText = new StringBuilder();
            titleText.Append(Properties.Resources.WinTitle_OverWriteData);
            titleText.Append(" | ");
            titleText.Append(util.GetExtendedTag((int)_fmdbData.HARTProtocolRev, _fmdbData.DeviceTag, _fmdbData.HARTDescriptor, _fmdbData.HARTMessage, _fmdbData.DeviceLongTag));
            titleText.Append(" | ");
            // Here the ID is padded to ten upper-case hex digits, e.g. 42 gives "000000002A".
            titleText.Append(_fmdbData.DeviceID.ToString("x10").ToUpper());
            titleText.Append(" | ");
            titleText.Append(_dcfFileName);
            this.TitleText = titleText.ToString();

            string strMsg = Properties.Resources.Msg_More5DTM;
            // The resource message carries a [FileName] placeholder, which is replaced by the DCF
            // file name.
            this.MsgforUser = strMsg.Replace("[FileName]", _dcfFileName);

            m_dtmDataList = new List<ShowDTMDataItem>();
            // Rows are numbered from 1, in the order GetDataChildren returns them, and the number
            // is stored as text.
            int no = 1;
            foreach (IFMHCSyncData item in _fmdbData.GetDataChildren())
            {
                ShowDTMDataItem dtmItem = new ShowDTMDataItem(item, no.ToString());
                this.m_dtmDataList.Add(dtmItem);
                 no++;
            }
            SelectedDTMData = null;
            this.DoSkipNextItem = false;
        }
    }
    public class ShowDTMDataItem : ViewModelBase
    {
        /// <summary>
        /// Keeping the original record lets OK hand it back directly, without a lookup by DataId.
        /// </summary>
        private IFMHCSyncData m_data;
        public IFMHCSyncData BaseData
        {
            get { return this.m_data; }
        }
        public ShowDTMDataItem(IFMHCSyncData _dtmData,string _no)
        {
            this.DataId = _dtmData.DataId;
            this.No = _no;
            this.Reason = _dtmData.Reason;
            // FileTime is read as DateTime ticks. The result has an unspecified kind, which
            // ToLocalTime treats as UTC, so the time is shifted to local time and formatted with
            // the current culture.
            this.Date = new DateTime(_dtmData.FileTime).ToLocalTime().ToString();
            this.DTMName = _dtmData.DTMName;
            this.DTMVendor = _dtmData.DTMVendor;
            this.DTMVersion = _dtmData.DTMVersion;
            this.m_data = _dtmData;
        }
        public Guid DataId { get; set; }
        public string No { get; set; }
        public string Reason { get; set; }
        public string Date { get;  set; }
        public string DTMName { get; set; }
        public string DTMVendor { get; set; }
        public string DTMVersion { get; set; }
    }
}
