using System.Windows.Controls;
using System.Windows.Input;
namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    /// <summary>
    /// Interaction logic for SearchViewComponent.xaml
    /// </summary>
    public partial class SearchViewComponent : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SearchViewComponent"/> class.
        /// </summary>
        public SearchViewComponent()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Process when user push Enter key.
        /// </summary>
        /// <param name="sender">Object that call method.</param>
        /// <param name="e">Data of event.</param>
        private void TextBox_KeyDown(object sender, KeyEventArgs e)
        {
            // The typed text is copied into SearchWord before searching. The Text binding normally
            // updates only when focus is lost, so SearchWord could still hold the old word.
            if (e.Key == Key.Return)
            {
                // If the DataContext is some other type, the Enter key is ignored.
                SearchViewComponentViewModel m_viewModel = this.DataContext as SearchViewComponentViewModel;
                if (m_viewModel != null)
                {
                    TextBox tbox = sender as TextBox;
                    if (tbox != null)
                    {
                        m_viewModel.SearchWord = tbox.Text;
                        m_viewModel.SearchButton.OnClickCommand.Execute(null);
                    }
                }
            }
        }
    }
}
