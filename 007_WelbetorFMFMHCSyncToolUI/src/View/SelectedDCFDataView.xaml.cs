/*
 * Code-behind for a user control that only loads its XAML and binds whatever view model it is
 * given as its DataContext.
 */
using System.Windows;
using System.Windows.Controls;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.View
{
    /// <summary>
    /// SelectedDCFDataView.xaml の相互作用ロジック
    /// </summary>
    public partial class SelectedDCFDataView : System.Windows.Controls.UserControl
    {
        public SelectedDCFDataView(ViewModelBase _viewModel)
        {
            InitializeComponent();

            this.DataContext = _viewModel;
        }
    }
}
