/*
 * A copy-or-replace prompt window. The constructor binds the given view model as the DataContext.
 * Each of the three buttons writes Copy, NotCopy or Cancel into that view model's
 * UserSelectedResult and then closes the window, so the choice is read from the view model
 * afterwards.
 */
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    /// <summary>
    /// DlgCopyReplaceFile.xaml の相互作用ロジック
    /// </summary>
    public partial class DlgCopyReplaceFile : Window
    {
        /// <summary>
        /// Any ViewModelBase is accepted here, but the button handlers cast the DataContext with as
        /// and use it directly, so it must be a DlgCopyReplaceFileViewModel.
        /// </summary>
        public DlgCopyReplaceFile(ViewModelBase _viewModel)
        {
            InitializeComponent();

            //Attach View Model            
            this.DataContext = _viewModel;
        }

        private void CopyButton_Click(object sender, RoutedEventArgs e)
        {
            //選択された結果を取得して、閉じる　
            var viewModel = this.DataContext as DlgCopyReplaceFileViewModel;
            viewModel.UserSelectedResult = DlgCopyAndReplaceResult.Copy;
            Close();

        }

        /// <summary>
        /// Skip records NotCopy, which is also the view model's starting value, so closing the
        /// window without pressing a button also reads as a skip.
        /// </summary>
        private void SkipButton_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = this.DataContext as DlgCopyReplaceFileViewModel;
            viewModel.UserSelectedResult = DlgCopyAndReplaceResult.NotCopy;
            Close();
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = this.DataContext as DlgCopyReplaceFileViewModel;
            viewModel.UserSelectedResult = DlgCopyAndReplaceResult.Cancel;
            Close();
        }
    }
}
