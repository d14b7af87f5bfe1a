/*
 * Builds the row models for a selectable list of data items: one ShowDCFData4SelectedViewModel per
 * input item, in input order, each given the same WindowMethod and export flag. The export flag
 * also picks the column header text, the export file name in export mode or the creation reason
 * otherwise, which matches what each row puts into its Reason property.
 */
using System.Collections.Generic;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using UIProp = Welbetor.FM.FMHCSyncTool.UI.Properties;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    /// <summary>
    ///汎用的なシンボルファイル選択リストのViewModel
    /// </summary>
    public class ListViewHasButtonComponetViewModel : ViewModelBase
    {
        #region Privateフィールド

        /// <summary>
        /// 選択データリストビューモデルコレクション
        /// </summary>
        private List<ShowDCFData4SelectedViewModel> m_listViewMembers;
        
        /// <summary>
        /// 列ヘッダ名文字列
        /// </summary>
        private string m_headerNameValue;

        #endregion

        #region コンストラクタ

        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="_showDataList">表示用のIFMSyncDataリスト</param>
        /// <param name="_windowMethod">WindowMethod</param>
        /// <param name="_isExportFilePattern">エクスポートファイル作成時の処理かどうか</param>
        public ListViewHasButtonComponetViewModel
                            (List<IFMHCSyncData> _showDataList, WindowMethod _windowMethod, bool _isExportFilePattern )
        {
            // フィールドを初期化する
            m_listViewMembers = new List<ShowDCFData4SelectedViewModel>();
            // An empty input list gives an empty row list; a null list throws when the foreach
            // starts.
            foreach (IFMHCSyncData fmHCData in _showDataList)
            {
                // Each row derives its own display strings, device ID and Reason in its
                // constructor, so building many rows does that work once per item here.
                ShowDCFData4SelectedViewModel addModel =
                                    new ShowDCFData4SelectedViewModel(fmHCData, _windowMethod, _isExportFilePattern);
                m_listViewMembers.Add(addModel);
            }

            // 列ヘッダ名を設定する
            if (_isExportFilePattern)
            {
                // エクスポートファイル作成の場合
                HeaderNameValue = UIProp.Resources.HeaderTitle_ExportFileName;
            }
            else
            {
                // シンボルファイル作成の場合
                HeaderNameValue = UIProp.Resources.HeaderTitle_Reason;
            }
        }
        #endregion

        #region プロパティ

        /// <summary>
        /// 列コレクション
        /// </summary>
        public List<ShowDCFData4SelectedViewModel> ListViewMembers
        {
            // Change notification fires only when the whole list is replaced; List<T> raises no
            // events, so rows added to the existing list are not announced to the view.
            get { return m_listViewMembers; }
            set
            {
                m_listViewMembers = value;
                OnPropertcyChanged("ListViewMembers");
            }
        }

        /// <summary>
        /// 列ヘッダ名文字列
        /// </summary>
        public string HeaderNameValue
        {
            get { return m_headerNameValue; }
            set
            {
                // Set once by the constructor, after the rows are built, but notifies so a later
                // change of header text would reach the bound column.
                m_headerNameValue = value;
                OnPropertcyChanged("HeaderNameValue");
            }
        }

        #endregion

    }
}
