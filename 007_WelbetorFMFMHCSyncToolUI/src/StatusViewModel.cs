using System;

using Welbetor.FM.FMHCSyncTool.UI.ViewModel;

namespace Welbetor.FM.FMHCSyncTool.UI
{
	/// <summary>
	/// ステータスバーのViewModel
	/// </summary>
	public class StatusViewModel : ViewModelBase
	{
		/// <summary>
		/// コンストラクタ
		/// </summary>
		public StatusViewModel()
		{
		}

		/// <summary>
		/// ステータスID
		/// </summary>
		public int Status { get; set; }

		/// <summary>
		/// ステータスメッセージ
		/// </summary>
		public String StatusMsg { get; set; }
	}
}
