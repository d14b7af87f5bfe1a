/*
 * Starts the sync tool as a single copy by claiming a named mutex, then stops with a warning if
 * the data utility reports a related program or its setup already running. If the driver library
 * loads and the required install is found, it builds the handheld and local communicator proxies,
 * hands both to a root data object and shows the main window with it. On exit, while the mutex
 * field is still set, it disconnects the handheld proxy, waits for the disconnect, stops its
 * thread, deletes the workspace folder and releases the mutex.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Threading;
using Welbetor.FM.FMHCSyncTool.Component;
using Welbetor.FM.FMHCSyncTool.Component.Comm;
using Welbetor.FM.FMHCSyncTool.UI;
using Welbetor.FM.FMHCSyncTool.UI.Properties;
using System.Runtime.InteropServices;
using System.IO;

namespace Welbetor.FM.FMHCSyncTool
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Named mutex that keeps a second copy from running; set to null when startup gives up
        /// early, which tells Application_Exit to skip all of its cleanup.
        /// </summary>
        private Mutex m_mutex;

        public App()
        {
            // Passing false means creating the mutex takes no ownership, so construction works
            // even when another copy holds it; ownership is claimed later by WaitOne in startup.
            m_mutex = new Mutex(false, "FMHCSyncTool");
        }

        #region Dynamic Link Library
        /// <summary>
        /// LoadLibrary Method
        /// </summary>
        /// <param name="dllToLoad"> load Library file name</param>
        [DllImport("kernel32.dll")]
        private static extern IntPtr LoadLibrary(string dllToLoad);

        /// <summary>
        /// FreeLibrary Method
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern bool FreeLibrary(IntPtr hModule);

        #endregion

        /// <summary>
        /// FMHCSyncTool App Startup Method
        /// </summary>
        void Application_Startup(object sender, StartupEventArgs e)
        {
            // A zero timeout makes WaitOne return at once; false means another process owns the
            // mutex, so this copy closes its handle without releasing it, since it never owned it.
            if (!m_mutex.WaitOne(0, false))
            {
                m_mutex.Close();
                m_mutex = null;

                this.Shutdown();
                return;
            }

            FMHCSyncDataUtility fmHCSyncDataUtility = new FMHCSyncDataUtility();

            if (fmHCSyncDataUtility.IsFieldMateRunning)
            {
                MessageBox.Show(Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.Msg_WarnRunFieldMate, Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning);
                // Here the mutex is owned, so it is released before it is closed; setting it to
                // null makes Application_Exit skip its shutdown work.
                m_mutex.ReleaseMutex();
                m_mutex.Close();
                m_mutex = null;

                this.Shutdown();
                return;
            }

            if (fmHCSyncDataUtility.IsFieldMateSetupRunning)
            {
                MessageBox.Show(Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.Msg_WarnRunFieldMateSetup, Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning);
                m_mutex.ReleaseMutex();
                m_mutex.Close();
                m_mutex = null;

                this.Shutdown();
                return;
            }

            FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
            logger.WriteLog(LogType.INFO, logger.LogFileName, logger.UserName, "--START Application--");

            // When the launch checks fail, m_mutex stays set, so Application_Exit still
            // disconnects the proxy, deletes the workspace and releases the mutex.
            if (this.CanLaunchApplication())
            {
                CommunicatorProxyFactory communicatorProxyFactory = new CommunicatorProxyFactory();

                logger.WriteLog(LogType.INFO, logger.LogFileName, logger.UserName, "Start to create HC Communicator Proxy Instance");
                CommunicatorProxy hcCommunicatorProxy = communicatorProxyFactory.CreateHCCommunicatorProxy();
                logger.WriteLog(LogType.INFO, logger.LogFileName, logger.UserName, "Created Handheld Communicator Proxy Instance");
                logger.WriteLog(LogType.INFO, logger.LogFileName, logger.UserName, "Start to create Local Communicator Proxy Instance");
                CommunicatorProxy localCommunicatorProxy = communicatorProxyFactory.CreateLocalCommunicatorProxy();
                logger.WriteLog(LogType.INFO, logger.LogFileName, logger.UserName, "Created Local Communicator Proxy Instance");

                // The handheld proxy goes in first and the local proxy second, and ToArray keeps
                // that order for CreateRootData.
                List<CommunicatorProxy> communiCommunicatorProxys = new List<CommunicatorProxy>();
                communiCommunicatorProxys.Add(hcCommunicatorProxy);
                communiCommunicatorProxys.Add(localCommunicatorProxy);

                FMHCSyncDataFactory fmHCSyncDataFactory = new FMHCSyncDataFactory();
                IFMHCSyncData rootFmHCSyncData = fmHCSyncDataFactory.CreateRootData(communiCommunicatorProxys.ToArray());

                this.MainWindow = new FMHCSyncToolWindow(rootFmHCSyncData);
                this.MainWindow.Show();

                //Set ShutdownMode property only when Main Window Display  
                this.ShutdownMode = ShutdownMode.OnMainWindowClose;
            }
            else
            {
                Application.Current.Shutdown();
            }
        }

        void Application_Exit(object sender, ExitEventArgs e)
        {
            if (this.m_mutex != null)
            {
                FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
                logger.WriteLog(LogType.INFO, logger.LogFileName, logger.UserName, "--Exit Application--");

                // The handheld proxy is taken from a new factory call here, not from a reference
                // kept at startup.
                CommunicatorProxy hcCommunicatorProxy = new CommunicatorProxyFactory().CreateHCCommunicatorProxy();

                if (hcCommunicatorProxy.IsConnected)
                {
                    hcCommunicatorProxy.DisConnect();
                }

                // Polls once a second until IsConnected turns false; there is no timeout, so exit
                // waits as long as the proxy reports a connection.
                while (hcCommunicatorProxy.IsConnected)
                {
                    Thread.Sleep(1000);
                }
                
                // The communication thread is stopped only after the loop above has seen the proxy
                // disconnected.
                hcCommunicatorProxy.StopCommunicationThread();
                
                string highWayWorkspaceFolder = new FMHCSyncDataUtility().GetWorkspaceFolder();
                if (Directory.Exists(highWayWorkspaceFolder))
                {
                    // The recursive flag removes the workspace folder together with all files and
                    // subfolders in it.
                    Directory.Delete(highWayWorkspaceFolder, true);
                }

                // ReleaseMutex must come before Close and must run on the thread that claimed the
                // mutex in startup.
                m_mutex.ReleaseMutex();
                m_mutex.Close();
                GC.Collect();
            }
        }

        /// <summary>
        /// judging whether FMHCSync Tool can be launched
        /// </summary>
        private bool CanLaunchApplication()
        {
            bool canLaunch = false;

            FMHCSyncToolLogger logger = FMHCSyncToolLogger.GetInstance();
            logger.WriteLog(LogType.INFO, logger.LogFileName, logger.UserName, "--START Application--");

            // The driver is tested by loading FTD2XX.DLL; a zero handle means the load failed, so
            // an error is logged, a stop message is shown and false is returned.
            IntPtr ftd2xxDLLptr = LoadLibrary("FTD2XX.DLL");
            if (ftd2xxDLLptr == IntPtr.Zero)
            {
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logger.MSG_NOTINSTALLHCDRIVER);
                MessageBox.Show(Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.Msg_NotInstallDriver_Error, Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.AppTitle, MessageBoxButton.OK, MessageBoxImage.Stop);
                return canLaunch;
            }
            else
            {
                // Only the load test matters, so the module handle is freed at once.
                FreeLibrary(ftd2xxDLLptr);
                ftd2xxDLLptr = IntPtr.Zero;
            }

            FMHCSyncDataUtility utility = new FMHCSyncDataUtility();
            // The second check needs the required install; when it is missing, false is returned
            // and startup shuts the application down.
            if (!utility.IsinstalledFM())
            {
                logger.WriteLog(LogType.ERROR, logger.LogFileName, logger.UserName, logger.MSG_NOTINSTALLFIELDMATE);
                MessageBox.Show(Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.Msg_NotInstallFM_Error, Welbetor.FM.FMHCSyncTool.UI.Properties.Resources.AppTitle, MessageBoxButton.OK, MessageBoxImage.Stop);
                return canLaunch;
            }

            canLaunch = true;
            return canLaunch;
        }
    }
}
