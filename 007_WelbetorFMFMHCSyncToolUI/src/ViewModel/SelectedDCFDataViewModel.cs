/*
 * Lists the DCF entries the user checked, newest first, and manages the running and finished
 * states around a translation. The constructor stores the root data and window callbacks before
 * building the list view model and menu commands, because both read them. ReadytoTranslate and
 * ClearTranslate bracket a run: each switches the window style, resets ProgressValue, sets
 * ProcSts, rebuilds the menu commands and fires the status callback. While ProcSts is Run, the
 * back and language commands report that they cannot execute.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI.Properties;
using Welbetor.FM.FMHCSyncTool.UI.ViewComponent;
using Welbetor.FM.FMHCSyncTool.UI.Dlg;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
    public class SelectedDCFDataViewModel : LayoutContentViewModel
    {
        #region Constructor
        public SelectedDCFDataViewModel(IFMHCSyncData _rootdata, WindowMethod _windowMethod, bool _isExportFilePattern)
        {
            m_rootData = _rootdata;
            m_windowMethod = _windowMethod;
            // Kept so the language command can rebuild the list in the same pattern.
            m_isExportDataPattern = _isExportFilePattern;

            UpdateListViewModel(_isExportFilePattern);

            UpdateMenuCommand();
        }
        #endregion Constructor

        #region Variables
        private IFMHCSyncData m_rootData;
        private WindowMethod m_windowMethod;
        private Boolean m_isExportDataPattern;
        #endregion Variables

        #region Properties
        protected IFMHCSyncData RootData
        {
            get { return m_rootData; }
        }

        protected WindowMethod DlgMethod
        {
            get { return m_windowMethod; }
        }

        /// <summary>
        /// Assigned by subclasses; this class leaves it null.
        /// </summary>
        public FuncCommand TranslateDataCommand
        {
            get;
            protected set;
        }

        public FuncCommand BackPageCommand
        {
            get;
            private set;
        }

        private ListViewHasButtonComponetViewModel m_listViewModel;
        public ListViewHasButtonComponetViewModel ListViewModel
        {
            get { return m_listViewModel; }
            set
            {
                m_listViewModel = value;
                OnPropertcyChanged("ListViewModel");
            }
        }

        private int m_progressValue = 0;
        public int ProgressValue
        {
            get { return m_progressValue; }
            set
            {
                m_progressValue = value;
                OnPropertcyChanged("ProgressValue");
            }
        }

        private ProcessState m_procsts;
        public ProcessState ProcSts
        {
            get { return m_procsts; }
            set
            {
                m_procsts = value;
                OnPropertcyChanged("ProcSts");
            }
        }
        #endregion Properties


        #region Methods
        #region private/protected
        private void UpdateMenuCommand()
        {
            BackPageCommand = new FuncCommand((param) =>
            {
                //Back to Select DCF data.
                m_windowMethod.Translate2DCFDataView();
            }, (param) =>
            {
                // Disabled while a translation runs, so the user cannot leave the page mid-run.
                if (this.ProcSts == ProcessState.Run)
                {
                    return (false);
                }
                else
                {
                    return (true);
                }
            });

            MenuFuncCommands = null;
            MenuFuncCommands = new List<FuncCommand>();

            FuncCommand commandHelp = new FuncCommand((param) =>
            {
            }, (param) => 
            {
                return (false);
            });
            MenuFuncCommands.Add(commandHelp);

            FuncCommand commandLanguage = new FuncCommand((param) => {
                // The parameter is expected to be a culture name string; any other type arrives as
                // null. After the culture changes, the list view model is rebuilt with the stored
                // pattern.
                string language = param as string;
                ChangedCultureTo(language);
                UpdateListViewModel(m_isExportDataPattern);
            }, (param) => {
                if (this.ProcSts == ProcessState.Run)
                {
                    return (false);
                }
                else
                {
                    return (true);
                }
            });
            MenuFuncCommands.Add(commandLanguage);
        }
        private void UpdateListViewModel(bool _isExportFilePattern)
        {
            // Uses the root's first child and lists that child's children; a root without children
            // makes the indexer throw.
            IFMHCSyncData CDSDS = m_rootData.GetDataChildren()[0];

            // Keeps only entries with UserCheckStatus true; FindAll returns a new list, so the
            // sort below does not reorder the tree's own list.
            List<IFMHCSyncData> availabelCDList = CDSDS.GetDataChildren().FindAll(match =>
            {
                return match.UserCheckStatus;
            });

            SortListWithDate(ref availabelCDList);
            ListViewModel = new ListViewHasButtonComponetViewModel(availabelCDList, m_windowMethod, _isExportFilePattern);
        }

        private void SortListWithDate(ref List<IFMHCSyncData> _dataList)
        {
            _dataList.Sort((data1, data2) =>
                {
                    // FileTime is read as ticks, and Compare(date2, date1) reverses the order, so
                    // an entry at 200 ticks comes before one at 100. List.Sort is unstable, so
                    // entries with equal times may swap.
                    DateTime date1 = new DateTime(data1.FileTime);
                    DateTime date2 = new DateTime(data2.FileTime);
                    return (DateTime.Compare(date2, date1));
                });
        }

        /// <summary>
        /// The window style changes first, then ProcSts becomes Run before the commands are rebuilt
        /// and UpdateStatus fires, so the status handler already sees the running state.
        /// </summary>
        protected void ReadytoTranslate()
        {
            // Set Window style
            m_windowMethod.TranslateWindowStyle(false);
            
            Logger.WriteLog(LogType.DebugLog, Logger.LogFileName, Logger.UserName, "Start to translate data for Export");
            
            ProgressValue = 0;
            ProcSts = ProcessState.Run;
            UpdateMenuCommand();
            UpdateStatus();
        }

        /// <summary>
        /// In the export path this runs on the pool worker. The required-DD-file dialog appears
        /// only when the list is non-empty, and always before the completion message. _isExportFile
        /// picks the dialog's button caption.
        /// </summary>
        protected void ClearTranslate(ref List<ShowRequiredDDFileItem> _ddFileItemList, bool _isExportFile)
        {
            // When DD file does not exist in the file system. then write a required DD File to a File.
            if (_ddFileItemList.Count > 0)
            {
                DlgRequiredDDFileViewModel vm = new DlgRequiredDDFileViewModel(_ddFileItemList, _isExportFile);
                DlgMethod.ShowRequiredDDFileDlg(vm);
            }

            // update work space translate information.
            ProcSts = ProcessState.Finish;

            // show translate information message.
            DlgMethod.ShowMessage(Resources.Msg_CompleteSendData, MessageBoxImage.Asterisk);

            // reset windows style
            m_windowMethod.TranslateWindowStyle(true);
            Logger.WriteLog(LogType.DebugLog, Logger.LogFileName, Logger.UserName, "Complete to translate data for Export");
            
            // Progress returns to 0 and the commands are rebuilt while ProcSts is Finish, which
            // re-enables back and language.
            ProgressValue = 0;
            UpdateMenuCommand();
            UpdateStatus();
        }
        #endregion private/protected
        #endregion Methods
    }
}
