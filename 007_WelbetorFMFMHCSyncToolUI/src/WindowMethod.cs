using System;
using System.Windows;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI
{
    /// <summary>
    /// Methods passed from main window.
    /// </summary>
    public class WindowMethod
    {
        /// <summary>
        /// Method of update data for StatusBar.
        /// </summary>
        private Action<StatusViewModel> m_updateStatusBarAction = null;

        /// <summary>
        /// Method of change Close button status.
        /// </summary>
        private Action<bool> m_changeCloseButtonStatusAction = null;

        /// <summary>
        /// Method of translate view.
        /// </summary>
        private Action<ViewType> m_translateViewAction = null;

        /// <summary>
        /// Method of show child dialog.
        /// </summary>
        private Action<ViewType, ViewModelBase> m_showDlgAction = null;

        /// <summary>
        /// Method of show MessageBox.
        /// </summary>
        private Action<string, MessageBoxImage> m_showMessageBoxAction = null;

        /// <summary>
        /// Method of close window.
        /// </summary>
        private Action m_closeWindowAction = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="WindowMethod"/> class.
        /// Set method passed from window.
        /// </summary>
        /// <param name="_updateStatusBarAction">method for update data for StatusBar.</param>
        /// <param name="_changeCloseButtonStatusAction">method for change Close button status.</param>
        /// <param name="_translateViewAction">method for translate view.</param>
        /// <param name="_showDlgAction">method for show child dialog.</param>
        /// <param name="_showMessageBoxAction">Method for show MessageBox.</param>
        /// <param name="_closeWindowAction">Method for close window.</param>
        public WindowMethod(
            Action<StatusViewModel> _updateStatusBarAction,
            Action<bool> _changeCloseButtonStatusAction,
            Action<ViewType> _translateViewAction,
            Action<ViewType, ViewModelBase> _showDlgAction,
            Action<string, MessageBoxImage> _showMessageBoxAction,
            Action _closeWindowAction)
        {
            // Nothing is checked for null. A null delegate makes the matching method below throw
            // NullReferenceException when it is called.
            this.m_updateStatusBarAction = _updateStatusBarAction;
            this.m_changeCloseButtonStatusAction = _changeCloseButtonStatusAction;
            this.m_translateViewAction = _translateViewAction;
            this.m_showDlgAction = _showDlgAction;
            this.m_showMessageBoxAction = _showMessageBoxAction;
            this.m_closeWindowAction = _closeWindowAction;
        }

        /// <summary>
        ///  Switch enable/disable close button.
        /// </summary>
        /// <param name="_isEnabledCloseButton">true: enable / false: disable</param>
        public void TranslateWindowStyle(bool _isEnabledCloseButton)
        {
            // FMHCSyncToolWindow marshals this call to its dispatcher synchronously, so a worker
            // thread may call it.
            this.m_changeCloseButtonStatusAction.Invoke(_isEnabledCloseButton);
        }

        /// <summary>
        /// Translate to the StartView.
        /// </summary>
        public void Translate2StartView()
        {
            // FMHCSyncToolWindow queues the view change with BeginInvoke. This returns before the
            // new view exists, so a command of the current view model can call it and still finish
            // running.
            this.m_translateViewAction.Invoke(ViewType.StartView);
        }

        /// <summary>
        /// Translate to the DCFDataView.
        /// </summary>
        public void Translate2DCFDataView()
        {
            this.m_translateViewAction.Invoke(ViewType.DCFDataView);
        }

        /// <summary>
        /// Translate to the SelectedDCFDataView.
        /// </summary>
        public void Translate2SelectedDCFDataView()
        {
            this.m_translateViewAction.Invoke(ViewType.SelectedDCFDataView);
        }

        /// <summary>
        /// Translate to the SelectedDCFDataForExport.
        /// </summary>
        public void Translate2SelectedDCFDataForExportView()
        {
            this.m_translateViewAction.Invoke(ViewType.SelectedDCFDataForExportView);
        }

        /// <summary>
        /// show DetailInfoDlg window.
        /// </summary>
        /// <param name="_viewModel">ViewModel of dialog</param>
        public void ShowDetailInfoDlg(ViewModelBase _viewModel)
        {
            // FMHCSyncToolWindow runs ShowDialog through Dispatcher.Invoke, so the caller, even a
            // worker thread, waits here until the dialog is closed.
            this.m_showDlgAction.Invoke(ViewType.DlgDetailInfo, _viewModel);
        }

        /// <summary>
        /// show CreateNewDBDlg window.
        /// </summary>
        /// <param name="_viewModel">ViewModel of dialog</param>
        public void ShowCreateNewDBDlg(ViewModelBase _viewModel)
        {
            this.m_showDlgAction.Invoke(ViewType.DlgNewCreateDBView, _viewModel);
        }

        /// <summary>
        /// show ConfirmOverWriteDTMDataDlg window.
        /// </summary>
        /// <param name="_viewModel">ViewModel of dialog</param>
        public void ShowConfirmOverWriteDTMDataDlg(ViewModelBase _viewModel)
        {
            this.m_showDlgAction.Invoke(ViewType.DlgExistingDTMDataView, _viewModel);
        }

        /// <summary>
        /// show ConfirmExistingDBDataDlg window.
        /// </summary>
        /// <param name="_viewModel">ViewModel of dialog</param>
        public void ShowConfirmExistingDBDataDlg(ViewModelBase _viewModel)
        {
            this.m_showDlgAction.Invoke(ViewType.DlgExistingDBView, _viewModel);
        }

        /// <summary>
        /// show ShowOverWriteFileDlg window.
        /// </summary>
        /// <param name="_viewModel">ViewModel of dialog</param>
        public void ShowOverWriteFileDlg(ViewModelBase _viewModel)
        {
            this.m_showDlgAction.Invoke(ViewType.DlgCopyReplaceFile, _viewModel);
        }

        /// <summary>
        /// show ShowRequiredDDFileDlg window.
        /// </summary>
        /// <param name="_viewModel">ViewModel of dialog</param>
        public void ShowRequiredDDFileDlg(ViewModelBase _viewModel)
        {
            // Like the other dialogs, this blocks the caller until the user closes the dialog.
            this.m_showDlgAction.Invoke(ViewType.DlgRequiredDDFile, _viewModel);
        }

        /// <summary>
        /// Show the MessageBox.
        /// </summary>
        /// <param name="_msg">Message </param>
        /// <param name="_image">Icon</param>
        public void ShowMessage(string _msg, MessageBoxImage _image)
        {
            // FMHCSyncToolWindow shows the box synchronously with an OK button only, so the caller
            // waits until the user confirms.
            this.m_showMessageBoxAction.Invoke(_msg, _image);
        }

        /// <summary>
        /// Close current window.
        /// </summary>
        public void CloseWindow()
        {
            // For FMHCSyncToolWindow this goes through Close, which raises OnClosing and so
            // ViewModelClosing on the current view model.
            this.m_closeWindowAction.Invoke();
        }

        /// <summary>
        /// Update status bar
        /// </summary>
        /// <param name="_viewModel">View model of StatusViewModel</param>
        public void StatusBarUpdateAction(StatusViewModel _viewModel)
        {
            // FMHCSyncToolWindow passes an empty method here, so for that window this call does
            // nothing.
            this.m_updateStatusBarAction.Invoke(_viewModel);
        }
    }
}
