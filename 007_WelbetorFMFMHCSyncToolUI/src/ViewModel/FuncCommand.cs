using System;
using System.Windows.Input;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
	/// <summary>
	/// ボタン動作を定義した分
	/// </summary>
	/// <remarks>
	/// Execute=実施内容
	/// CanExecute=実行できるかどうか
	/// </remarks>
	public class FuncCommand : ICommand
	{
		/// <summary>
		/// 実行できるかどうか、実際の実行内容
		/// </summary>
		/// <param name="executeAction"></param>
		/// <param name="canExecuteAction"></param>
		public FuncCommand(Action<object> executeAction, Func<object, Boolean> canExecuteAction)
		{
			this.ExecuteHandler = executeAction;
			this.CanExecuteHandler = canExecuteAction;
		}

		/// <summary>
		/// 実行できるかのイベント
		/// </summary>
		public Func<object, Boolean> CanExecuteHandler { get; set; }

		/// <summary>
		/// 実行できるかをチェックする関数
		/// </summary>
		/// <param name="parameter"></param>
		/// <returns></returns>
		public Boolean CanExecute(object parameter)
		{
			if(CanExecuteHandler != null)
			{
				// When no handler is given the command is always allowed to run.
				return this.CanExecuteHandler(parameter);
			}
			return true;
		}

		/// <summary>
		/// 実行イベント
		/// </summary>
		public Action<Object> ExecuteHandler { get; set; }

		/// <summary>
		/// 実行
		/// </summary>
		/// <param name="parameter"></param>
		public void Execute(object parameter)
		{
			if(ExecuteHandler != null)
			{
				ExecuteHandler(parameter);
			}
		}

		/// <summary>
		/// イベントを受け取る受け取り先
		/// </summary>
		public event EventHandler CanExecuteChanged;

		/// <summary>
		/// 動作できるかどうかを再設定する
		/// </summary>
		public void RaiseCanExecuteChanged()
		{
			if(CanExecuteChanged != null)
			{
				// Passes null for the event arguments; the event has to be raised by hand because
				// this command does not hook into CommandManager requery.
				CanExecuteChanged(this, null);
			}
		}
	}
}
