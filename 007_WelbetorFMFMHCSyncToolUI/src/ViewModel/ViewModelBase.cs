/*
 * Base for the tool's view models: raises INotifyPropertyChanged events for derived setters, gives
 * each instance its own Resources object for binding localized text, and tracks the display
 * language. ChangedCultureTo switches the current thread's UI culture and then notifies both
 * LangSts and Resources so bound text can refresh.
 */
using System.ComponentModel;
using UIProp = Welbetor.FM.FMHCSyncTool.UI.Properties;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewModel
{
    /// <summary>
    /// ViewModel基底クラス
    /// </summary>
    public class ViewModelBase : INotifyPropertyChanged
    {
        #region イベント定義
        /// <summary>
        /// プロパティ更新イベント
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region 保護メソッド
        /// <summary>
        /// プロパティ更新イベント通知
        /// </summary>
        /// <param name="_propertyName">更新プロパティ名</param>
        protected virtual void OnPropertcyChanged(string _propertyName)
        {
            // Raising is skipped when no handler is attached, e.g. before any view has bound to
            // the instance.
            if (null != PropertyChanged)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(_propertyName));
            }
        }
        #endregion

        #region public メソッド
        /// <summary>
        /// ウィンドウクローズ前処理
        /// 子ViewModelで必要な場合のみオーバーライド実装を行う
        /// </summary>
        public virtual void ViewModelClosing(){ }
        #endregion

        #region プロパティ
        /// <summary>
        /// 多言語リソース
        /// </summary>
        public UIProp.Resources Resources
        {
            // Each view model creates its own Resources instance when it is constructed.
            get {return m_resources; }
        }
        /// <summary>
        /// 現メインウィンドウ表示言語ステータス
        /// </summary>
        public MultiLangStatus LangSts
        {
            get { return m_langSts; }
            set
            {
                m_langSts = value;
                OnPropertcyChanged("LangSts");
            }
        }
        #endregion

        #region Privateフィールド
        /// <summary>
        /// 多言語リソースフィールド
        /// </summary>
        private UIProp.Resources m_resources =  new UIProp.Resources();
        /// <summary>
        /// 現メインウィンドウ表示言語ステータスフィールド
        /// </summary>
        private MultiLangStatus m_langSts;
        #endregion

        #region メソッド
        /// <summary>
        /// 表示言語変更メソッド
        /// </summary>
        /// <param name="_culture">言語文字列</param>
        internal void ChangedCultureTo(string _culture)
        {
            // Only the exact string "ja-JP" selects Japanese; any other value, including "ja",
            // "JA-JP" or null, falls back to "en".
            if (_culture == "ja-JP")
            {
                // Only the calling thread's UI culture changes; other threads keep theirs.
                System.Threading.Thread.CurrentThread.CurrentUICulture =
                        System.Globalization.CultureInfo.GetCultureInfo(_culture);
                LangSts = MultiLangStatus.Jpn;
            }
            else
            {
                System.Threading.Thread.CurrentThread.CurrentUICulture =
                        System.Globalization.CultureInfo.GetCultureInfo("en");
                LangSts = MultiLangStatus.Eng;
            }

            //ResourceManager再オープン
            OnPropertcyChanged("Resources");
        }
        #endregion
    }
}
