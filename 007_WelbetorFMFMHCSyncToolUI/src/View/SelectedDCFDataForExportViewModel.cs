/*
 * Drives the export step. Each checked DCF entry's Reason text is validated as an output file
 * name, then the export folder is checked and stored, and the entries are translated on a
 * thread-pool worker. InitCommand builds the Translate command after the base constructor has
 * created the list view model and menu commands. ReadytoTranslate puts the screen into its running
 * state before the worker starts. The worker then updates ProgressValue after each entry, collects
 * entries that came back with the no-symbol-file result, and finishes with ClearTranslate, which
 * reports those entries and restores the screen.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using System.IO;

using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI.Dlg;
using Welbetor.FM.FMHCSyncTool.UI.Properties;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.UI.ViewComponent;

namespace Welbetor.FM.FMHCSyncTool.UI.View
{
    public class SelectedDCFDataForExportViewModel : SelectedDCFDataViewModel
    {
        #region Constructor
        /// <summary>
        /// Passes true to the base as the export pattern, which the base hands on to the list view
        /// model. The base leaves TranslateDataCommand unset, so InitCommand supplies it.
        /// </summary>
        public SelectedDCFDataForExportViewModel(IFMHCSyncData _rootdata, WindowMethod _windowMethod)
            : base(_rootdata, _windowMethod, true)
        {
            ExportLocationViewModel = new TextBlockForExportLocationViewModel();

            // The instance returned by UserOperation.GetInstance receives the chosen folder in
            // SaveDirName each time a translation starts.
            m_userOperation = UserOperation.GetInstance();
            InitCommand();
        }
        #endregion Constructor

        #region Variables
        private UserOperation m_userOperation;
        #endregion Variables

        #region Properties
        private TextBlockForExportLocationViewModel m_exportTextLocationViewModel;
        public TextBlockForExportLocationViewModel ExportLocationViewModel
        {
            get { return m_exportTextLocationViewModel; }
            set
            {
                m_exportTextLocationViewModel = value;
                OnPropertcyChanged("ExportLocationViewModel");
            }
        }
        #endregion Properties


        #region Methods
        #region private/protected

        private void InitCommand()
        {
            // Validation stops at the first entry that fails, shows a single message and skips the
            // remaining entries. The folder check and translation run only when every entry
            // passes.
            TranslateDataCommand = new FuncCommand((param) =>
            {
                // check avaible cd list
                bool isInValidChar = false;
                bool isNullName = false;
                bool isOverPath = false;
                FMHCSyncDataUtility utility = new FMHCSyncDataUtility();
                foreach (ShowDCFData4SelectedViewModel dcfViewModel in ListViewModel.ListViewMembers)
                {
                    // check include invalid character.
                    isInValidChar = utility.HasInvalidFileName(dcfViewModel.Reason);
                    if (isInValidChar == true)
                    {
                        string msg = Resources.Msg_InvalidFileName + Environment.NewLine + dcfViewModel.Reason;
                        DlgMethod.ShowMessage(msg, MessageBoxImage.Exclamation);
                        break;
                    }
                    // check null file name.
                    else if (dcfViewModel.Reason == "")
                    {
                        isNullName = true;
                        string msg = Resources.Msg_InvalidFileName + Environment.NewLine + dcfViewModel.Reason;
                        DlgMethod.ShowMessage(msg, MessageBoxImage.Exclamation);
                        break;
                    }
                    else 
                    {
                        // The limit counts folder, one separator and name: a 200-character folder
                        // with a 50-character name gives 251 and is rejected, while a 49-character
                        // name gives exactly 250 and is accepted.
                        int pathLength = ExportLocationViewModel.ExportLocationText.Length + "\\".Length + dcfViewModel.Reason.Length;
                        if (pathLength > 250)
                        {
                            isOverPath = true;
                            string msg = Resources.Msg_InvalidFileName;
                            DlgMethod.ShowMessage(msg, MessageBoxImage.Exclamation);
                            break;
                        }
                    }
                }

                // Check halting process.
                if ((isInValidChar != true) && (isNullName != true) && (isOverPath != true))
                {
                    // check exist directory
                    if (Directory.Exists(ExportLocationViewModel.ExportLocationText) == false)
                    {
                        // write a log : directory is not existed.
                        Logger.WriteLog(LogType.WarnLog, Logger.LogFileName, Logger.UserName, "Selected directory is not existed");

                        // show message dialog : Please select a exist directory.
                        DlgMethod.ShowMessage(Resources.Msg_WarnIsExistDirectory, MessageBoxImage.Exclamation);
                    }
                    else
                    {
                        // write selected directory to setting.ini
                        string settingFile = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                        settingFile += "\\WELBETOR\\FMHCSyncTool\\Setting.ini";
                        // Replaces Setting.ini with just this folder; the required-DD-file save
                        // dialog reads it back as its starting directory.
                        this.WriteSelectedFolder(ExportLocationViewModel.ExportLocationText, settingFile);

                        // Save user selected box data
                        m_userOperation.SaveDirName = ExportLocationViewModel.ExportLocationText;

                        #region thread translate
                        // Ready transration processing
                        ReadytoTranslate();

                        // Start thread : change UI language by switching model on the thread use this culture information.
                        System.Globalization.CultureInfo culInfo = System.Threading.Thread.CurrentThread.CurrentUICulture;
                        // The work is queued to the thread pool, so the command returns at once;
                        // ProcSts stays Run until ClearTranslate sets Finish.
                        ThreadPool.QueueUserWorkItem(new WaitCallback((parameter) =>
                        {
                            // Reapplies the UI culture captured on the calling thread, so resource
                            // strings looked up on this worker use the same language as the
                            // window.
                            System.Threading.Thread.CurrentThread.CurrentUICulture = culInfo;
                            int index = 0;
                            // Both flags are declared once and passed by ref to every entry, so
                            // whatever one entry's call leaves in them is what the next entry's
                            // call receives.
                            bool deviceChangeCommandResult = false;
                            bool requestDDFileResult = false;
                            List<ShowRequiredDDFileItem> requiredDDFileItemList = new List<ShowRequiredDDFileItem>();
                            requiredDDFileItemList.Clear();
                            foreach (ShowDCFData4SelectedViewModel dcfViewModel in ListViewModel.ListViewMembers)
                            {
                                dcfViewModel.StartTranslateDataForExport(ExportLocationViewModel.ExportLocationText, ref deviceChangeCommandResult, ref requestDDFileResult);

                                #region update progress bar
                                index = index + 1;
                                // Percentage of entries done, rounded by Convert.ToInt32 to the
                                // even integer on ties: 1 of 8 gives 12.5 and shows 12, 3 of 8
                                // gives 37.5 and shows 38.
                                double progressParcent = ((double)index / (double)ListViewModel.ListViewMembers.Count) * 100;
                                ProgressValue = Convert.ToInt32(progressParcent);
                                #endregion
                                #region make the least required DD file list
                                // Adds one row per entry with this result; repeated device lines
                                // are removed only later, in ExportFile.
                                if (dcfViewModel.ProcessResult == dcfViewModel.NoSymbolFileResult)
                                {
                                    ShowRequiredDDFileItem ddFileItem = new ShowRequiredDDFileItem(dcfViewModel.ManufactureId,
                                        dcfViewModel.DeviceType, dcfViewModel.DeviceRev, dcfViewModel.FileName);
                                    requiredDDFileItemList.Add(ddFileItem);
                                }
                                #endregion
                            }

                            // Runs on the pool thread; true selects the Export caption for the
                            // required-DD-file dialog message.
                            ClearTranslate(ref requiredDDFileItemList, true);
                        }));
                        #endregion
                    }
                }
            }, (param) =>
            {
                // Always executable; the validation inside the command decides whether anything
                // happens.
                return (true);
            });
        }

        /// <summary>
        /// Overwrites the file with a single line holding the folder. The containing directory must
        /// already exist, otherwise the StreamWriter constructor throws DirectoryNotFoundException.
        /// The finally block closes the writer even if WriteLine throws.
        /// </summary>
        private void WriteSelectedFolder(string _folder, string _writeFileName)
        {
            // Write selected folder to setting file.
            StreamWriter sw = new StreamWriter(_writeFileName, false);
            try
            {
                sw.WriteLine(_folder);
            }
            finally
            {
                sw.Close();
            }
        }
        #endregion private/protected
        #endregion Methods
    }
}
