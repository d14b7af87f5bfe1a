/*
 * Hosts the export-selection screen as a WPF user control whose bindings resolve against the view
 * model passed in.
 */
using System.Windows;
using System.Windows.Controls;

using Welbetor.FM.FMHCSyncTool.UI.ViewComponent;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI.View
{
    public partial class SelectedDCFDataForExportView : UserControl
    {
        #region Construstor
        public SelectedDCFDataForExportView(ViewModelBase _viewModel)
        {
            this.InitializeComponent();
            this.DataContext = _viewModel;
        }
        #endregion
    }
}
