using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.UI.ViewComponent;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    /// <summary>
    /// DlgExistingDBData.xaml の相互作用ロジック
    /// </summary>
    public partial class DlgExistingDBData : Window
    {
        #region コンストラクタ

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public DlgExistingDBData(ViewModelBase _viewModel)
        {
            InitializeComponent();
            DataContext = _viewModel;
        }
        #endregion

        #region プライベートメソッド
        /// <summary>
        /// OKボタン押下時処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OKButton_Click(object sender, RoutedEventArgs e)
        {
            // Any other view model type is ignored and the dialog simply closes, leaving
            // UserSelectedData unchanged.
            DlgExistingDBDataViewModel viewModel = (DataContext as DlgExistingDBDataViewModel);
            if (null != viewModel)
            {
                // 新規作成ボタンクリック場合、FMDB新規作成を意図する
                if (viewModel.SelectingDataType == 0)
                {
                    viewModel.UserSelectedData = viewModel.CreateData;
                }
                else if (ListView.SelectedIndex != -1) // データを選択するボタンの場合
                {
                    // With no row selected UserSelectedData stays null, which the caller treats
                    // as a skip.
                    viewModel.UserSelectedData = viewModel.GetSelectDBData(ListView.SelectedIndex);
                }
            }

            this.Close();
        }
        /// <summary>
        /// キャンセルボタン押下時処理
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SkipButton_Click(object sender, RoutedEventArgs e)
        {
            // Closing without setting UserSelectedData leaves it null, which the caller treats as
            // a skip.
            this.Close();
        }
        #endregion
    }
}
