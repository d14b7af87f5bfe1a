/*
 * Builds the command that writes the selected items into a database, driven by the IsAutoSave flag
 * in UserOperation. The constructor passes false to the base class, reads
 * UserOperation.GetInstance() and then creates TranslateDataCommand. When run, the command stops
 * if IsFieldMateRunning is true. Otherwise it calls ReadytoTranslate on the UI thread and then
 * processes every list member in order on a thread-pool thread, updating ProgressValue and
 * collecting the items that ended with NoSymbolFileResult. Last, it passes that list to
 * ClearTranslate.
 */
using System;
using System.Threading;
using System.Windows;
using System.Collections.Generic;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.UI.ViewComponent;
using Welbetor.FM.FMHCSyncTool.UI.Dlg;


namespace Welbetor.FM.FMHCSyncTool.UI.View
{
    /// <summary>
    /// Class of ViewModel for SelectedDCFDataForDBView.
    /// </summary>
    public class SelectedDCFDataForDBViewModel : SelectedDCFDataViewModel
    {
        #region Private

        /// <summary>
        /// User setting value.
        /// </summary>
        private UserOperation m_userOperation;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="SelectedDCFDataForDBViewModel"/> class.
        /// </summary>
        /// <param name="_rootdata">Root Data</param>
        /// <param name="_windowMethod">Result of child dialog</param>
        public SelectedDCFDataForDBViewModel(IFMHCSyncData _rootdata, WindowMethod _windowMethod)
            : base(_rootdata, _windowMethod, false)
        {
            // User setting
            m_userOperation = UserOperation.GetInstance();

            // Initialize command
            InitCommand();
        }

        #endregion

        #region Property
        /// <summary>
        /// Gets or sets a value indicating whether the database is saved automatically.
        /// </summary>
        public bool CreateDataBaseAuto
        {
            // The value lives in the UserOperation object from GetInstance, not in this class, so
            // code using that same object reads and changes the same flag.
            get
            {
                return this.m_userOperation.IsAutoSave;
            }

            set
            {
                this.m_userOperation.IsAutoSave = value;
                this.OnPropertcyChanged("CreateDataBaseAuto");
            }
        }

        #endregion

        #region Method
        /// <summary>
        /// Initialize commands.
        /// </summary>
        private void InitCommand()
        {
            this.TranslateDataCommand = new FuncCommand(
                param =>
                {
                    if (new FMHCSyncDataUtility().IsFieldMateRunning)
                    {
                        // Write log
                        Logger.WriteLog(LogType.ERROR, Logger.LogFileName, Logger.UserName, "FieldMate is running.");

                        // Show error message.
                        DlgMethod.ShowMessage(Properties.Resources.Msg_WarnRunFieldMate, MessageBoxImage.Exclamation);
                        // Returning here skips ReadytoTranslate and queues no work, so the view
                        // keeps its state.
                        return;
                    }

                    // Ready for translate data.
                    this.ReadytoTranslate();

                    // Get Culture info
                    var culInfo = System.Threading.Thread.CurrentThread.CurrentUICulture;

                    // Translate data other Thread
                    ThreadPool.QueueUserWorkItem(
                        _ =>
                        {
                            // Set Culture info
                            System.Threading.Thread.CurrentThread.CurrentUICulture = culInfo;

                            // Translation targets the second child of the root, so the root must
                            // have at least two children or this indexer throws.
                            IFMHCSyncData rootChild = this.RootData.GetDataChildren()[1];

                            this.UpdateLocalData(rootChild);

                            int count = 0;

                            List<UInt64> deviceId = new List<UInt64>();
                            deviceId.Clear();
                            List<ShowRequiredDDFileItem> showRequiredDDFileItemList = new List<ShowRequiredDDFileItem>();
                            showRequiredDDFileItemList.Clear();
                            // Set to true for an item whose DeviceId was already recorded by an
                            // earlier item; it is reset for each item.
                            bool isSimilarFile = false;

                            foreach (ShowDCFData4SelectedViewModel item in this.ListViewModel.ListViewMembers)
                            {
                                isSimilarFile = false;
                                // Example: item A has DeviceId 5 and DoSkipSameDeviceIDItem set,
                                // so 5 is recorded after A; a later item B with DeviceId 5 then
                                // gets true here.
                                if (deviceId.Exists(match => item.DeviceId == match))
                                {
                                    isSimilarFile = true;
                                }

                                item.StartTranslateData(rootChild, this.CreateDataBaseAuto, isSimilarFile);

                                // Increment progress value.
                                count++;
                                // The cast to double comes before the division, so integer
                                // division cannot drop the result to 0. Example: after 2 of 3
                                // items, 2/3*100 is 66.67 and Convert.ToInt32 rounds it to 67. The
                                // last item always gives 100.
                                double value =
                                    (double)count / this.ListViewModel.ListViewMembers.Count * 100.0;
                                this.ProgressValue =
                                    Convert.ToInt32(value);

                                //既知のデバイスIDのをリストで取得する
                                if (item.DoSkipSameDeviceIDItem)
                                {
                                    // Recording happens after StartTranslateData, so it affects
                                    // later items only, never the current one.
                                    deviceId.Add(item.DeviceId);
                                }
                                if (item.ProcessResult == item.NoSymbolFileResult)
                                {
                                    //取り出しに失敗しているファイルを記録
                                    ShowRequiredDDFileItem data = new ShowRequiredDDFileItem(item.ManufactureId, item.DeviceType, item.DeviceRev, item.FileName);
                                    // Keeps the manufacturer, device type, revision and file name
                                    // of each item whose symbol file was missing, for
                                    // ClearTranslate.
                                    showRequiredDDFileItemList.Add(data);
                                }

                                if (item.ProcessResult == item.SuccessResult)
                                {
                                    // The local data is reloaded after each success, so later
                                    // items are checked against the newly written data.
                                    this.UpdateLocalData(rootChild);
                                }
                                            }
                            // Runs on the pool thread once every item is done. It gets the
                            // missing-file list, which is empty if no item hit NoSymbolFileResult.
                            ClearTranslate(ref showRequiredDDFileItemList,false);
                        });
                },
                param => true);
        }
        #endregion
    }
}
