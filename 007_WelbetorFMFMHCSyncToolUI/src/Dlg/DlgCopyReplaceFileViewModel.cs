/*
 * Holds the state behind the copy-or-replace prompt: a fixed title built from the file name, a
 * bindable "do the same" check flag, and the user's choice, which starts as NotCopy until a dialog
 * button overwrites it.
 */
using System;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using Welbetor.FM.FMHCSyncTool.Component;

namespace Welbetor.FM.FMHCSyncTool.UI.Dlg
{
    public class DlgCopyReplaceFileViewModel : ViewModelBase
    {
        private string m_title;
        private bool m_doSameFuncChecked;
        public DlgCopyReplaceFileViewModel(String _fileName)
        {
            // The title has no setter and is built once, e.g. the file name "a.dcf" gives "Copy
            // File : a.dcf".
            m_title = "Copy File : " + _fileName;
            m_doSameFuncChecked = false;
            UserSelectedResult = DlgCopyAndReplaceResult.NotCopy;
        }

        public string Title
        {
            get
            {
                return m_title;
            }
        }

        public bool DoSameFuncChecked
        {
            get
            {
                return m_doSameFuncChecked;
            }
            set
            {
                m_doSameFuncChecked = value;
                // The notification is raised on every set, even when the value is unchanged.
                OnPropertcyChanged("DoSameFuncChecked");
            }
        }

        /// <summary>
        /// Plain auto-property with no change notification; the dialog's button handlers write it.
        /// </summary>
        public DlgCopyAndReplaceResult UserSelectedResult { get; set; } //set by user
    }
}
