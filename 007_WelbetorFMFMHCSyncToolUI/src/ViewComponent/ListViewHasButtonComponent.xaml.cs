/*
 * Code-behind for a user control that hosts a list. On every size change it copies the control's
 * actual height onto the inner ListView, so the list always fills the control vertically.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    /// <summary>
    /// 汎用的なシンボルファイル選択リスト
    /// </summary>
    public partial class ListViewHasButtonComponent : UserControl
    {
        #region コンストラクタ
        public ListViewHasButtonComponent()
        {
            InitializeComponent();
        }
        #endregion

        #region private メソッド
        /// <summary>
        /// サイズ変更イベントハンドラ
        /// </summary>
        /// <param name="sender">イベント発火オブジェクト</param>
        /// <param name="e">イベント引数</param>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // The NaN check keeps an undefined height from ever being assigned to the list.
            if (!double.IsNaN(ActualHeight))
            {
                ListView.Height = ActualHeight;
            }
        }
        #endregion
    }
}
