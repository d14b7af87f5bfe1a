/*
 * Shows the export folder and lets the user pick a different one through a folder dialog. The view
 * model starts from the SaveDirName of the shared UserOperation instance. It updates
 * ExportLocationText, with a change notification, when the dialog returns OK.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using System.Windows.Forms;


namespace Welbetor.FM.FMHCSyncTool.UI.ViewComponent
{
    public partial class TextBlockForExportLocation : System.Windows.Controls.UserControl
    {
        public TextBlockForExportLocation()
        {
            InitializeComponent();
        }
    }
    public class TextBlockForExportLocationViewModel : Welbetor.FM.FMHCSyncTool.UI.ViewModel.ViewModelBase
    {
        public FuncCommand OnClickButton { get; private set; }
        private UserOperation m_userOperation;
        private string m_exportLocationText;
       
        public string ExportLocationText
        {
            get { return m_exportLocationText; }
            set { m_exportLocationText = value;
            OnPropertcyChanged ("ExportLocationText");}
        }

        public TextBlockForExportLocationViewModel()
        {
            
            // The UserOperation comes from GetInstance and is read here only for the starting
            // folder.
            m_userOperation = UserOperation.GetInstance();

            OnClickButton = new FuncCommand(
                (param) =>
                {
                    FolderBrowserDialog fld = new FolderBrowserDialog();
                    fld.RootFolder = Environment.SpecialFolder.Desktop;      
                    // The dialog opens at the current folder only if that folder exists; otherwise
                    // it starts at the Desktop root.
                    if (System.IO.Directory.Exists(this.ExportLocationText))
                    {
                        fld.SelectedPath = this.ExportLocationText;
                    }
                    fld.ShowNewFolderButton = false;
                    DialogResult result = fld.ShowDialog();               
                    // Cancelling the dialog leaves the text unchanged.
                    if (result == DialogResult.OK)
                    {
                        this.ExportLocationText = fld.SelectedPath;
                    }
                   
                },
                (param) =>
                {
                    // The browse command can always run.
                    return true;
                }
                );

            // The field is set directly, without a notification, since nothing can have subscribed
            // before the constructor returns.
            m_exportLocationText = m_userOperation.SaveDirName;
           
        }      
    }
}
