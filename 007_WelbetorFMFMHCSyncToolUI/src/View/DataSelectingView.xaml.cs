/*
 * Loads the user control's XAML and makes the passed view model its DataContext, so every binding
 * resolves against that object.
 */
using System.Windows;
using System.Windows.Controls;

using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI.Properties;

namespace Welbetor.FM.FMHCSyncTool.UI.View
{
	/// <summary>
	/// DataSelectingView.xaml の相互作用ロジック
	/// </summary>
	public partial class DataSelectingView : UserControl
	{
		public DataSelectingView(ViewModelBase _viewModel)
		{
			this.InitializeComponent();
			// 引数でバインディング対象のViewModelを受け取る
			this.DataContext = _viewModel;
		}
	}
}
