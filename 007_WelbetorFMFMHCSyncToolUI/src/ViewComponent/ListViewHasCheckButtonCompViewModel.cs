/*
 * Builds the row view models for a checkable list of sync data and handles the list's check-all
 * header. The constructor sorts the incoming list newest-first by FileTime, wraps each item in a
 * ShowDCFDataViewModel that shares the same status-changed callback, and wires
 * HeaderCheckedCommand to AllDataCheck. Row check states live on the underlying IFMHCSyncData
 * objects. The header state lives in the shared UserOperation singleton, so it carries over
 * between instances of this list.
 */
using System;
using System.Collections.Generic;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    public class ListViewHasCheckButtonCompViewModel : ViewModelBase
    {
        /// <summary>
        /// Shared singleton: IsHeaderChecked reads and writes its IsAllDataChecked, so every
        /// instance of this class sees the same header state.
        /// </summary>
        private UserOperation m_userOperation;//for check all

        private Action m_onStatusChangedAction;
        private List<ShowDCFDataViewModel> m_listDCFMembers;

        public ListViewHasCheckButtonCompViewModel(List<IFMHCSyncData> _showDataList,
            Action _onstatusChangedAction, IFMHCSyncData _localData)
        {
            m_listDCFMembers = new List<ShowDCFDataViewModel>();
            m_onStatusChangedAction = _onstatusChangedAction;

            // The sort is done in place, so the caller's list is reordered as well as the rows
            // built here.
            SortListWithDate(ref _showDataList);

            foreach (var data in _showDataList)
            {
                var member = new ShowDCFDataViewModel(data, _onstatusChangedAction, _localData);
                m_listDCFMembers.Add(member);
            }

            m_userOperation = UserOperation.GetInstance();
            // The command acts only when its parameter is a bool; any other parameter, including
            // null, is ignored, and the command can always execute.
            HeaderCheckedCommand = new FuncCommand((param) =>
            {
                if (param is bool)
                {
                    AllDataCheck((bool)param);
                }
            }, (param) => true);

        }

        #region Property 

        public List<ShowDCFDataViewModel> ShowDCFDataMembers
        {
            get
            {
                return m_listDCFMembers;
            }
            set
            {
                m_listDCFMembers = value;
                OnPropertcyChanged("ShowDCFDataMembers");
            }
        }

        public bool IsHeaderChecked
        {
            get
            {
                return m_userOperation.IsAllDataChecked;
            }
            set
            {
                m_userOperation.IsAllDataChecked = value;
                OnPropertcyChanged("IsHeaderChecked");
            }
        }

        public FuncCommand HeaderCheckedCommand { get; private set; }

        #endregion

        #region Private Methods

        private void SortListWithDate(ref List<IFMHCSyncData> _dataList)
        {
            // Comparing data2 to data1 reverses the usual order, giving descending ticks, e.g.
            // FileTime 200 sorts before 100. new DateTime throws ArgumentOutOfRangeException for
            // negative or too-large tick values.
            _dataList.Sort(delegate(IFMHCSyncData data1, IFMHCSyncData data2)
            {
                DateTime src_data1 = new DateTime(data1.FileTime);
                DateTime dst_data2 = new DateTime(data2.FileTime);
                return DateTime.Compare(dst_data2, src_data1);      //降順に並び変える
            });
        }

        /// <summary>
        /// Only rows that are not yet translated change; translated rows keep their check state.
        /// Each IsChecked set fires the status callback once per changed row, and the call after
        /// the loop fires it once more. The singleton flag is set directly, so no IsHeaderChecked
        /// notification comes from here.
        /// </summary>
        private void AllDataCheck(bool _doCheck)
        {
            //Check status was changed
            m_userOperation.IsAllDataChecked = _doCheck;

            //Add or Remove Data
            foreach (var data in ShowDCFDataMembers)
            {
                if (data.CanTranslated)
                {
                    data.IsChecked = _doCheck;
                }
            }

            //View update
            m_onStatusChangedAction.Invoke();
        }



        #endregion

    }

    /// <summary>
    /// Row view model: the display strings are computed once in the constructor, while IsChecked
    /// reads and writes UserCheckStatus on the wrapped data object.
    /// </summary>
    public class ShowDCFDataViewModel : ViewModelBase
    {
        private IFMHCSyncData m_data;
        // parent class ListViewHasCheckButtonCompViewModel method
        private Action m_statusChangedAction;

        public ShowDCFDataViewModel(IFMHCSyncData _dcfData, Action _onstatusChangedAction, IFMHCSyncData _localData)
        {
            m_data = _dcfData;
            m_statusChangedAction = _onstatusChangedAction;

            DataId = _dcfData.DataId;
            FMHCSyncDataUtility utility = new FMHCSyncDataUtility();
            Tag = utility.GetExtendedTag((int)_dcfData.HARTProtocolRev, _dcfData.DeviceTag, _dcfData.HARTDescriptor,
                    _dcfData.HARTMessage, _dcfData.DeviceLongTag);
            Vendor = utility.GetVendorName((int)_dcfData.ManufactureId);
            DevType = utility.GetDeviceName((int)_dcfData.ManufactureId, (int)_dcfData.DeviceType);
            DevRev = _dcfData.DeviceRevision.ToString();
            // Formats the number as at least six lowercase hex digits and then uppercases it, e.g.
            // 4660 becomes "001234".
            DeviceID = _dcfData.DeviceID.ToString("x6").ToUpper();
            FileName = utility.GetDCFFileName(_dcfData.FileName);
            Date = utility.GetDateStr(_dcfData.FileTime);
            FileType = utility.GetDCFFieType(_dcfData.DataAttribute);
            PictureSource = utility.GetPicturePath(_dcfData.ProtocolType, (int)_dcfData.ManufactureId, (int)_dcfData.DeviceType);
            HasBeenTranslated = _dcfData.HasBeenTranslated;
            // CanTranslated is the inverse of HasBeenTranslated and is fixed at construction; it
            // decides which rows the check-all header can change.
            CanTranslated = !_dcfData.HasBeenTranslated;

        }

        public Guid DataId { get; set; }

        public bool IsChecked
        {
            get
            {
                return m_data.UserCheckStatus;
            }
            // Writes through to the data object and invokes the parent's callback on every set,
            // even when the value is unchanged.
            set
            {
                m_data.UserCheckStatus = value;
                OnPropertcyChanged("IsChecked");
                m_statusChangedAction.Invoke();
            }
        }
        public string Tag { get; private set; }
        public string DevType { get; private set; }
        public string DevRev { get; private set; }
        public string Vendor { get; private set; }
        public string DeviceID { get; private set; }
        public string FileName { get; private set; }
        public string Date { get; private set; }
        public string FileType { get; private set; }
        public string PictureSource { get; private set; }
        public bool HasBeenTranslated { get; private set; }
        public bool CanTranslated { get; private set; }
    }



}
