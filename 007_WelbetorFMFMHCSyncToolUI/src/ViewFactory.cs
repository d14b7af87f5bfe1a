/*
 * Maps a ViewType value to a new WPF view or dialog, passing the given view model to its
 * constructor. CreateView covers the three data-list views and CreateDlg the six dialogs; a
 * ViewType handled by neither switch, or passed to the other method, yields null, so callers must
 * check the result.
 */
using System.Windows.Controls;
using Welbetor.FM.FMHCSyncTool.UI;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.UI.View;
using Welbetor.FM.FMHCSyncTool.UI.Dlg;
using System.Windows;

namespace Welbetor.FM.FMHCSyncTool.UI
{
    /// <summary>
    /// Viewインスタンス生成クラス
    /// </summary>
    class ViewFactory
    {
        #region コンストラクタ
        /// <summary>
        /// Holds no state; each call builds a fresh instance, so one factory can serve any number
        /// of requests.
        /// </summary>
        public ViewFactory(){}
        #endregion
        #region public メソッド
        /// <summary>
        /// Viewインスタンスの生成
        /// </summary>
        /// <param name="_viewType">View種別</param>
        /// <param name="_viewModel">ViewModel</param>
        /// <returns>View</returns>
        public UserControl CreateView(ViewType _viewType, ViewModelBase _viewModel)
        {
            // Starts as null and stays null for any ViewType without a case below, such as a
            // dialog type.
            UserControl userControl = null;

            switch (_viewType)
            {
                case ViewType.DCFDataView:
                    // DCFデータ情報View
                    userControl = new DataSelectingView(_viewModel);
                    break;

                case ViewType.SelectedDCFDataView:
                    // 選択DCFデータ情報View
                    userControl = new SelectedDCFDataView(_viewModel);
                    break;

                case ViewType.SelectedDCFDataForExportView:
                    // エクスポートファイル選択DCFデータ情報View
                    userControl = new SelectedDCFDataForExportView(_viewModel);
                    break;
            }
            return userControl;
        }
        /// <summary>
        /// Windowインスタンスの生成
        /// </summary>
        /// <param name="_viewType">View種別</param>
        /// <param name="_viewModel">ViewModel</param>
        /// <returns>Window</returns>
        public Window CreateDlg(ViewType _viewType, ViewModelBase _viewModel)
        {
            // Same pattern as CreateView: only the six dialog types produce a Window, and the view
            // model goes to the dialog's constructor, which for DlgExistingDBData becomes its
            // DataContext.
            Window window = null;

            switch (_viewType)
            {
                case ViewType.DlgDetailInfo:
                    // シンボルファイル情報ダイアログ
                    window = new DlgDetailInfoDCF(_viewModel);
                    break;

                case ViewType.DlgNewCreateDBView:
                    // DB作成確認ダイアログ
                    window = new DlgNewCreateDBData(_viewModel);
                    break;

                case ViewType.DlgExistingDBView:
                    // 上書き確認ダイアログ
                    window = new DlgExistingDBData(_viewModel);
                    break;

                case ViewType.DlgExistingDTMDataView:
                    // 上書き確認ダイアログ
                    window = new DlgExistingDTMData(_viewModel);
                    break;
                case ViewType.DlgCopyReplaceFile:
                    //上書き確認ダイアログ
                    window = new DlgCopyReplaceFile(_viewModel);
                    break;
                case ViewType.DlgRequiredDDFile:
                    window = new DlgRequiredDDFile(_viewModel);
                    break;
            }
            return window;
        }
        #endregion
    }
}
