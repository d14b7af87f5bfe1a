using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.UI.ViewModel;
using System.Windows;
using System.Windows.Controls;
using Welbetor.FM.FMHCSyncTool.UI.Properties;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Diagnostics;

namespace Welbetor.FM.FMHCSyncTool.UI
{
    /// <summary>
    /// Interaction logic for FMHCSyncToolWindow.xaml
    /// </summary>
    public partial class FMHCSyncToolWindow : Window
    {
        /// <summary>
        /// Import dll
        /// </summary>
        [DllImport("user32.dll")]
        private static extern IntPtr GetSystemMenu(IntPtr hWnd, uint bRevert);

        /// <summary>
        ///  Import dll
        /// </summary>
        [DllImport("user32.dll")]
        private static extern uint EnableMenuItem(IntPtr hMenu, uint uIDEnableItem, uint uEnable);

        /// <summary>
        /// GWL_STYLE
        /// </summary>
        private const int GWL_STYLE = -16;

        /// <summary>
        /// WS_SYSMENU
        /// </summary>
        private const int WS_SYSMENU = 0x00080000;

        /// <summary>
        /// SC_CLOSE
        /// </summary>
        private const uint SC_CLOSE = 0xF060;

        /// <summary>
        /// MF_GRAYED
        /// </summary>
        private const uint MF_GRAYED = 0x00000001;

        /// <summary>
        /// MF_ENABLED
        /// </summary>
        private const uint MF_ENABLED = 0x00000000;

        /// <summary>
        /// MainWindow's viewmodel.
        /// </summary>
        private FMHCSyncToolWindowViewModel m_viewModel;

        /// <summary>
        /// Passes this window to ViewModel
        /// </summary>
        private WindowMethod m_methods;

        /// <summary>
        /// Delegate method of update data for StatusBar.
        /// </summary>
        private Action<StatusViewModel> m_updateStatusBarAction = null;

        /// <summary>
        /// Delegate method of change Close button status.
        /// </summary>
        private Action<bool> m_changedCloseButtonEnableAction = null;

        /// <summary>
        /// Delegate method of translate view.
        /// </summary>
        private Action<ViewType> m_viewTranslateAction = null;

        /// <summary>
        /// Delegate method of show child dialog.
        /// </summary>
        private Action<ViewType, ViewModelBase> m_showDlgAction = null;

        /// <summary>
        /// Delegate method of show MessageBox.
        /// </summary>
        private Action<string, MessageBoxImage> m_showMessageBoxAction = null;

        /// <summary>
        /// Delegate method of close window.
        /// </summary>
        private Action m_closeWindowAction = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="FMHCSyncToolWindow"/> class.
        /// </summary>
        /// <param name="_rootData">IFMHCSyncData</param>
        public FMHCSyncToolWindow(IFMHCSyncData _rootData)
        {
            // Initialize component
            InitializeComponent();

            // Initialize delegate
            // Access close button only when window close.
            this.m_changedCloseButtonEnableAction = new Action<bool>(
                bParam =>
                {
                    // Invoke is synchronous, so the close button state has changed by the time the
                    // caller continues, even on a worker thread.
                    this.Dispatcher.Invoke(
                        (Action)(() =>
                        {
                            if (bParam)
                            {
                                // Enable close button.
                                IntPtr hMenu = GetSystemMenu(new WindowInteropHelper(this).Handle, 0);
                                // Passing 0 as bRevert gets the window's current system menu, and
                                // the state of its SC_CLOSE item also controls the title-bar close
                                // button. The handle is zero until the window has been shown.
                                EnableMenuItem(hMenu, SC_CLOSE, MF_ENABLED);
                            }
                            else
                            {
                                // Disable close button.
                                IntPtr hMenu = GetSystemMenu(new WindowInteropHelper(this).Handle, 0);
                                // Graying SC_CLOSE disables the close button without removing it,
                                // so enabling it again later works.
                                EnableMenuItem(hMenu, SC_CLOSE, MF_GRAYED);
                            }
                        }));
                });

            this.m_viewTranslateAction = new Action<ViewType>(
                viewType =>
                {
                    // BeginInvoke lets the calling command return before its view model is
                    // replaced by TranslateView.
                    this.Dispatcher.BeginInvoke(
                        (Action)(() =>
                        {
                            this.m_viewModel.TranslateView(viewType);
                        }));
                });

            // Kept as an empty method so that StatusBarUpdateAction can be called without a null
            // check.
            this.m_updateStatusBarAction = new Action<StatusViewModel>(
                param =>
                {
                    // ステータスバーがないため空メソッド
                });

            this.m_showDlgAction = new Action<ViewType, ViewModelBase>(
                (viewType, viewModel) =>
                {
                    // Invoke with ShowDialog blocks the caller until the dialog closes. Setting
                    // Owner keeps the dialog above this window.
                    this.Dispatcher.Invoke(
                        (Action)(() =>
                        {
                            Window dlg = new ViewFactory().CreateDlg(viewType, viewModel);
                            dlg.Owner = this;
                            dlg.ShowDialog();
                        }));
                });

            this.m_showMessageBoxAction = new Action<string, MessageBoxImage>(
                (paramMsg, paramImage) =>
                {
                    this.Dispatcher.Invoke(
                        (Action)(() =>
                        {
                            // Every message uses the application title as its caption and offers
                            // only an OK button.
                            MessageBox.Show(paramMsg, Properties.Resources.AppTitle, MessageBoxButton.OK, paramImage);
                        }));
                });

            this.m_closeWindowAction = new Action(
                () =>
                {
                    this.Dispatcher.Invoke(
                        (Action)(() =>
                        {
                            // Close raises OnClosing, which hands the close on to the current view
                            // model.
                            this.Close();
                        }));
                });

            // Initialize private member
            this.m_methods = new WindowMethod(
                this.m_updateStatusBarAction,
                this.m_changedCloseButtonEnableAction,
                this.m_viewTranslateAction,
                this.m_showDlgAction,
                this.m_showMessageBoxAction,
                this.m_closeWindowAction);

            // The view model constructor already switches to DCFDataView, which needs m_methods,
            // so m_methods must be created first. DataContext is set only afterwards.
            this.m_viewModel = new FMHCSyncToolWindowViewModel(_rootData, this.m_methods);

            // Show data.
            this.DataContext = this.m_viewModel;
        }

        /// <summary>
        /// Handles the Click event of the Help control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void Help_Click(object sender, RoutedEventArgs e)
        {
            string openFileName = "";

            // Any language status other than Jpn opens the English manual.
            switch (this.m_viewModel.LangSts)
            {
                case MultiLangStatus.Jpn:
                    openFileName = "FMHCDataConverter_Manual_ja.pdf";
                    break;
                case MultiLangStatus.Eng:
                    openFileName = "FMHCDataConverter_Manual_en.pdf";
                    break;
                default:
                    //デフォルト表示
                    openFileName = "FMHCDataConverter_Manual_en.pdf";
                    break;
            }

            //存在確認
            if (File.Exists(openFileName))
            {
                // Process.Start with a document path opens it with the application associated with
                // that file type.
                System.Diagnostics.Process.Start(openFileName);
            }
            else
            {
                MessageBox.Show(string.Format(Properties.Resources.Msg_FileisnotFound, openFileName), Properties.Resources.AppTitle, MessageBoxButton.OK);
            }
        }

        /// <summary>
        /// Handles the Click event of the VersionInfo control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs"/> instance containing the event data.</param>
        private void VersionInfo_Click(object sender, RoutedEventArgs e)
        {
            StringBuilder msg = new StringBuilder();

            msg.Append(Properties.Resources.AppTitle);
            msg.Append(Environment.NewLine);
            msg.Append(Environment.NewLine);
            msg.Append("Version 1.01.00");
            msg.Append(Environment.NewLine);
            msg.Append(Environment.NewLine);
            msg.Append("Copyright (C) 2014 Contoso Instruments Ltd.");
            msg.Append(Environment.NewLine);

            // The caption reads as the version info title, then " - ", then the application title.
            string msgTitle = Properties.Resources.MenuTitle_VersionInfo + " - " + Properties.Resources.AppTitle;
            MessageBox.Show(msg.ToString(), msgTitle, MessageBoxButton.OK);
        }

        /// <summary>
        /// Close this widnow.
        /// </summary>
        /// <param name="e">Event info</param>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            // Execute for close this window.
            this.m_viewModel.ViewModelClosing();

            // Close this window.
            base.OnClosing(e);
        }

        /// <summary>
        /// FMHCSyncToolWindow ViewModel
        /// </summary>
        private class FMHCSyncToolWindowViewModel : ViewModelBase
        {
            /// <summary>
            /// Root data
            /// </summary>
            private IFMHCSyncData m_rootData;

            /// <summary>
            /// Instance of WindowMethod.
            /// </summary>
            private WindowMethod m_windowMethod;

            /// <summary>
            /// Current viewModel.
            /// </summary>
            /// <remarks>
            /// This instance changes according to view changing.
            /// </remarks>
            private LayoutContentViewModel m_currentViewModel;

            /// <summary>
            /// Current viewType.
            /// </summary>
            private ViewType m_currentViewType;

            /// <summary>
            /// UserControl instance of content area.
            /// </summary>
            private UserControl m_content;

            /// <summary>
            /// Command.
            /// </summary>
            private FuncCommand m_updateFuncCommand;

            /// <summary>
            /// Change culture command
            /// </summary>
            private FuncCommand m_changedLangCommand;

            /// <summary>
            /// number of selected items string
            /// </summary>
            private string m_itemCountStr;

            /// <summary>
            /// Window Title
            /// </summary>
            private string m_winTitle;

            /// <summary>
            /// Application Menu title
            /// </summary>
            private string m_menuTitle;

            /// <summary>
            /// Initializes a new instance of the <see cref="FMHCSyncToolWindowViewModel"/> class.
            /// </summary>
            /// <param name="_rootData">Instance of root data.</param>
            /// <param name="_windowMethod">Instance of window method.</param>
            public FMHCSyncToolWindowViewModel(IFMHCSyncData _rootData, WindowMethod _windowMethod)
            {
                this.m_rootData = _rootData;
                this.m_windowMethod = _windowMethod;

                //初期化言語対応
                this.ChangedCultureTo(System.Threading.Thread.CurrentThread.CurrentUICulture.Name);

                //言語切替
                this.ChangedLangCommand = new FuncCommand(param =>
                    {
                        //match to Back Command.
                        this.m_currentViewModel.MenuFuncCommands[1].Execute(param);
                        ChangedCultureTo(System.Threading.Thread.CurrentThread.CurrentUICulture.Name);
                        // The view type is unchanged, so only the title and menu text are reloaded
                        // in the new language.
                        this.SetTitle(m_currentViewType);
                    },
                    param => true);

                // Translate to DCFDataView.
                this.TranslateView(ViewType.DCFDataView);
            }

            /// <summary>
            /// Gets or sets CurrentContent.
            /// </summary>
            public UserControl CurrentContent
            {
                get
                {
                    return this.m_content;
                }

                set
                {
                    this.m_content = value;
                    this.OnPropertcyChanged("CurrentContent");
                }
            }

            /// <summary>
            /// Gets or sets Command which related to "Update" button in menu area.
            /// </summary>
            public FuncCommand UpdateFuncCommand
            {
                get
                {
                    return this.m_updateFuncCommand;
                }

                set
                {
                    this.m_updateFuncCommand = value;
                    this.OnPropertcyChanged("UpdateFuncCommand");
                }
            }

            /// <summary>
            /// Gets or sets Command which related to "change language" button in menu area.
            /// </summary>
            public FuncCommand ChangedLangCommand
            {
                get
                {
                    return this.m_changedLangCommand;
                }

                set
                {
                    this.m_changedLangCommand = value;
                    this.OnPropertcyChanged("ChangedLangCommand");
                }
            }

            /// <summary>
            /// Gets or sets ItemCountStr.
            /// </summary>
            public string ItemCountStr
            {
                get
                {
                    return this.m_itemCountStr;
                }

                set
                {
                    this.m_itemCountStr = value;
                    this.OnPropertcyChanged("ItemCountStr");
                }
            }

            /// <summary>
            /// Gets or sets Title of main window.
            /// </summary>
            public string MainWinTitle
            {
                get
                {
                    return this.m_winTitle;
                }

                set
                {
                    this.m_winTitle = value;
                    this.OnPropertcyChanged("MainWinTitle");
                }
            }

            /// <summary>
            /// Gets or sets Title of the Application Menu.
            /// </summary>
            public string MenuTitle
            {
                get
                {
                    return this.m_menuTitle;
                }
                set
                {
                    this.m_menuTitle = value;
                    this.OnPropertcyChanged("MenuTitle");
                }
            }

            /// <summary>
            /// Close the current view model.
            /// </summary>
            public override void ViewModelClosing()
            {
                // Only the view model that is current at closing time gets this call.
                this.m_currentViewModel.ViewModelClosing();
            }

            /// <summary>
            /// Translate to new view.
            /// </summary>
            /// <param name="_viewType">ViewType of new view.</param>
            public void TranslateView(ViewType _viewType)
            {
                this.m_currentViewModel = null;

                // ChangedStatus right below reads m_currentViewModel.MenuFuncCommands, so the
                // factory must return a view model for every view type passed in.
                this.m_currentViewModel = new ViewModelFactory().CreateViewModel(this.m_rootData, _viewType, this.m_windowMethod);

                this.ChangedStatus();

                // Change the status of button depending on selected item count.
                if (this.m_currentViewModel != null)
                {
                    // Set current view type.
                    this.m_currentViewType = _viewType;

                    //ステータスの変更を各viewに伝える
                    this.m_currentViewModel.OnStatusChanged = () =>
                    {
                        // Lets the current view refresh the Update command and the checked item
                        // count.
                        this.ChangedStatus();
                    };

                    //ウィンドウタイトルの設定
                    this.SetTitle(_viewType);
                }

                // Clearing the content first detaches the old view from the ContentControl before
                // the new view is created.
                this.CurrentContent = null;

                // Create new view
                this.CurrentContent = new ViewFactory().CreateView(_viewType, this.m_currentViewModel);
            }

            /// <summary>
            /// Change the status of button depending selected item count.
            /// </summary>
            private void ChangedStatus()
            {
                // change for DCFDataView
                this.UpdateFuncCommand = this.m_currentViewModel.MenuFuncCommands[0];

                // Counts only the direct children of the first root child whose UserCheckStatus is
                // true. For example, 3 checked out of 10 gives "3".
                IFMHCSyncData rootChild = this.m_rootData.GetDataChildren()[0];
                List<IFMHCSyncData> list = rootChild.GetDataChildren().FindAll(match => match.UserCheckStatus);

                this.ItemCountStr = list.Count.ToString();
            }

            /// <summary>
            /// Change window title
            /// </summary>
            /// <param name="_viewType">View Type</param>
            private void SetTitle(ViewType _viewType)
            {
                switch (_viewType)
                {
                    case ViewType.DCFDataView:
                        this.MainWinTitle = Properties.Resources.WinTitle_SelectingData;
                        this.MenuTitle = Properties.Resources.Msg_Step1;
                        break;
                    case ViewType.SelectedDCFDataView:
                        this.MainWinTitle = Properties.Resources.WinTitle_ConfirmData;
                        this.MenuTitle = Properties.Resources.Msg_Step2_1;
                        break;
                    case ViewType.SelectedDCFDataForExportView:
                        this.MainWinTitle = Properties.Resources.WinTitle_ConfirmData;
                        this.MenuTitle = Properties.Resources.Msg_Step2_2;
                        break;
                    // Unknown view types get the same title and menu text as the selection step.
                    default:
                        this.MainWinTitle = Properties.Resources.WinTitle_SelectingData;
                        this.MenuTitle = Properties.Resources.Msg_Step1;
                        break;
                }
            }
        }
    }
}
