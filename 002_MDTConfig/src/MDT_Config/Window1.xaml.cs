/*
 * Runs a configuration window that connects over a chosen serial port to an MDT500 device and
 * finds its EPI and ERI modules. It then opens three sensors: differential and absolute pressure
 * on the EPI, and temperature on the ERI. Connecting reads each sensor once to fill the offset
 * boxes and damping controls, then starts a background loop that polls all three about once a
 * second and pushes the values to the UI through the Dispatcher. The button handlers write offsets
 * and damping filters to the same sensor objects, so they depend on a successful connect having
 * set them. One command object and one communicator serve both the UI thread and the poll loop.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using System.Threading;
using Ralrolor;
using MSP = Ralrolor.MSP;

namespace MDT_Config
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>

    public partial class Window1 : Window
    {
        public bool InvokeRequired;
        /// <summary>
        /// The only communicator in the window; the connect handler, the button handlers' sensor
        /// objects and the poll loop all go through this one open port.
        /// </summary>
        private Communicator mcomm = new Communicator();
        /// <summary>
        /// One get-measurement command reused for every read, on both threads; each read retargets
        /// it by setting its destination address and channel enables before calling Transact.
        /// </summary>
        private MSP.CMD_GET_MEAS msp_GetMeas = new MSP.CMD_GET_MEAS();
        /// <summary>
        /// Holds whichever channel of msp_GetMeas is being enabled at the moment; its initial value
        /// is replaced on the first read.
        /// </summary>
        private MSP.CMD_GET_MEAS_CHAN mspchan = new MSP.CMD_GET_MEAS_CHAN();

        /// <summary>
        /// Short-lived results of the device and module lookups; each is set back to null once the
        /// needed entry has been taken.
        /// </summary>
        private CDevice[] devices = null;
        private CDevice mdt500 = null;
        private CModule[] modules = null;
        private CModule epi = null;
        private CModule eri = null;
        /// <summary>
        /// Sensors opened on connect; they stay null until a connect succeeds, which is why every
        /// button that uses them starts disabled.
        /// </summary>
        private CSensor dp_sensor = null;
        private CSensor abs_sensor = null;
        private CSensor temp_sensor = null;

        /// <summary>
        /// The poll worker. Each connect starts a new one, so a worker that a disconnect cancelled
        /// can finish its last pass while the next one polls the reopened port.
        /// </summary>
        private static BackgroundWorker _bw = new BackgroundWorker();

        /// <summary>
        /// The 1-based port number built from the combo index, e.g. index 2 gives 3 for COM3.
        /// </summary>
        private short s_COMPort = 0;
        private bool b_connected = false;
        /// <summary>
        /// Set only when the window closes; the poll loop tests it at the end of each pass.
        /// </summary>
        private bool _stopThreads = false;

        /// <summary>
        /// Latest readings, written first by the connect handler and then on every pass of the poll
        /// loop.
        /// </summary>
        private float f_dp = 0.0F;
        private float f_abs = 0.0F;
        private float f_temp = 0.0F;
        private float f_absoffset = 0.0F;
        private float f_tempoffset = 0.0F;

        /// <summary>
        /// The filter fields hold combo indexes (0 Exponential, 1 Smart), and the time fields hold
        /// damping times as last read from or written to the sensors.
        /// </summary>
        private int i_dpfilter = 0;
        private float f_dpdamptime = 0.0F;
        private int i_absfilter = 0;
        private float f_absdamptime = 0.0F;
        private int i_tempfilter = 0;
        private float f_tempdamptime = 0.0F;

        public Window1()
        {
            // If the XAML fails to load, only its message is shown and construction carries on.
            try
            {
                InitializeComponent();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

            //  add in the COM1 - COM20 for the combo box
            comboBoxCOMPort.Items.Add("COM1");
            comboBoxCOMPort.Items.Add("COM2");
            comboBoxCOMPort.Items.Add("COM3");
            comboBoxCOMPort.Items.Add("COM4");
            comboBoxCOMPort.Items.Add("COM5");
            comboBoxCOMPort.Items.Add("COM6");
            comboBoxCOMPort.Items.Add("COM7");
            comboBoxCOMPort.Items.Add("COM8");
            comboBoxCOMPort.Items.Add("COM9");
            comboBoxCOMPort.Items.Add("COM10");
            comboBoxCOMPort.Items.Add("COM11");
            comboBoxCOMPort.Items.Add("COM12");
            comboBoxCOMPort.Items.Add("COM13");
            comboBoxCOMPort.Items.Add("COM14");
            comboBoxCOMPort.Items.Add("COM15");
            comboBoxCOMPort.Items.Add("COM16");
            comboBoxCOMPort.Items.Add("COM17");
            comboBoxCOMPort.Items.Add("COM18");
            comboBoxCOMPort.Items.Add("COM19");
            comboBoxCOMPort.Items.Add("COM20");
            // default selection of combo box at start up
            comboBoxCOMPort.SelectedIndex = 0;

            // Item order matters: index 0 is Exponential and 1 is Smart. GetDamping relies on this
            // when it uses the filter type value as an index, and the set handlers rely on it when
            // they test for 1.
            comboBox_dpdamp.Items.Add("Exponential");
            comboBox_dpdamp.Items.Add("Smart");
            comboBox_absdamp.Items.Add("Exponential");
            comboBox_absdamp.Items.Add("Smart");
            comboBox_tempdamp.Items.Add("Exponential");
            comboBox_tempdamp.Items.Add("Smart");

            // default textboxes
            textBox_dpoffset.Text = "0.0";
            // Every button that touches a sensor starts disabled, because the sensor fields are
            // null until a connect succeeds.
            button_absdampset.IsEnabled = false;
            button_applyabs.IsEnabled = false;
            button_applytemp.IsEnabled = false;

            button_dpsetdamp.IsEnabled = false;
            button_absdampset.IsEnabled = false;
            button_absX.IsEnabled = false;
            button_tempsetdamp.IsEnabled = false;
            button_tempX.IsEnabled = false;
            button_applydp.IsEnabled = false;
        }

        // CONNECT BUTTON
        private void OnClickConnect(object sender, RoutedEventArgs e)
        {
            // The toggle state picks the branch: checked means connect, unchecked means
            // disconnect. b_connected is cleared first, so only a full device, module and sensor
            // lookup marks the window connected.
            bool pport_OK = false;
            msp_GetMeas.Cmd_Operation = MSP.CMD_GET_MEAS.EGetMeasOperation.MEASUREMENT;
            // A base-typed reference to the same command, because Transact takes it by ref as
            // MSP.CCMD.
            MSP.CCMD per_GetMeas = msp_GetMeas;
            b_connected = false;

            if (toggleButton_Connect.IsChecked == true)   // we should connect
            {
                // Example: the COM5 entry has index 4, which becomes 5 after the increment below.
                s_COMPort = Convert.ToInt16(comboBoxCOMPort.SelectedIndex);     // get the current selected index
                s_COMPort += 1;     //  we make it count from 1 - 20

                // Get ready to connect, lets wait
                this.Cursor = Cursors.Wait;

                // Opens the port at 115200 baud. A failure unchecks the toggle and skips the
                // device lookup, which leads to the not-connected branch below.
                try
                {
                    // connect to the COM port
                    mcomm.PortOpen(s_COMPort, 115200);
                    pport_OK = true;
                }
                catch (Exception ex)
                {
                    // bring the button back into its original state
                    toggleButton_Connect.IsChecked = false;
                    MessageBox.Show(ex.Message);
                }

                if (pport_OK == true)
                {
                    // make sure the serial port is connected and all the devices are present in the system.
                    // then open the devices.
                    try
                    {
                        // A missing device or module throws inside this try, so b_connected stays
                        // false and the port is closed again below.
                        mcomm.FindDevices(false, true, false, false, 1, 239);
                        // Only the first MDT500 found is used; an empty result is turned into an
                        // error message.
                        devices = mcomm.SelectDevices("MDT500");
                        if (devices.Length < 1)
                        {
                            throw new Exception("MDT500 not found");
                        }
                        mdt500 = devices[0];
                        devices = null;

                        // EPI is taken as the first module of type EPI in the measurement class. Its
                        // channel 1 is read as differential pressure and channel 2 as absolute
                        // pressure.
                        modules = mdt500.SelectModules(CModule.EModuleClass.MEASUREMENT_SIMULATION, CModule.EModuleType.MEAS_EPI);
                        if (modules.Length < 1)
                        {
                            throw new Exception("EPI not found");
                        }
                        epi = modules[0];

                        // ERI is also looked up under the measurement class, with the ERI
                        // type. Its channel 1 is the temperature sensor.
                        modules = mdt500.SelectModules(CModule.EModuleClass.MEASUREMENT_SIMULATION, CModule.EModuleType.MEAS_ERI);
                        if (modules.Length < 1)
                        {
                            throw new Exception("ERI not found");
                        }
                        eri = modules[0];

                        modules = null;

                        // get sensors open
                        dp_sensor = epi.SSensor(CSensor.ECMSChannel.CHANNEL_1);
                        abs_sensor = epi.SSensor(CSensor.ECMSChannel.CHANNEL_2);
                        temp_sensor = eri.SSensor(CSensor.ECMSChannel.CHANNEL_1);

                        b_connected = true;
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message);
                    }
                }

                if (b_connected == true) // Connection OK so enable meas displays
                {
                    this.Title = "MDT Config (Connected)";
                    toggleButton_Connect.Content = "Disconnect";

                    // lets get the measurements to update the first time through, then start the worker thread.
                    try
                    {
                        // The initial read runs on the UI thread before the worker starts. The
                        // same command goes out three times: to the EPI with Channel1 enabled,
                        // again with Channel2 also enabled, then to the ERI with Channel2 cleared.
                        // A failure here only shows a message; the window still counts as
                        // connected and polling starts.
                        msp_GetMeas.Cmd_DestAddress = epi.Address;
                        mspchan = msp_GetMeas.Channel1;
                        mspchan.Cmd_EnableChannel = true;
                        mcomm.Transact(ref per_GetMeas, 3);
                        f_dp = msp_GetMeas.Channel1.Rsp_Measurement;
                        mspchan = msp_GetMeas.Channel2;
                        mspchan.Cmd_EnableChannel = true;
                        mcomm.Transact(ref per_GetMeas, 3);
                        f_abs = msp_GetMeas.Channel2.Rsp_Measurement;

                        msp_GetMeas.Cmd_DestAddress = eri.Address;
                        msp_GetMeas.Channel2.Cmd_EnableChannel = false;    // the ERI has no channel 2: clear the enable left by the abs read
                        mspchan = msp_GetMeas.Channel1;
                        mspchan.Cmd_EnableChannel = true;
                        mcomm.Transact(ref per_GetMeas, 3);
                        f_temp = msp_GetMeas.Channel1.Rsp_Measurement;

                        // populate the offset text boxes
                        textBox_absoffset.Text = f_abs.ToString();
                        // The offset boxes start with the readings just taken, so pressing Apply
                        // without editing sends the value last read.
                        textBox_tempoffset.Text = f_temp.ToString();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message);
                    }

                    // A fresh worker is made on each connect, with the poll loop as its DoWork.
                    // Cancellation support is switched on before any later disconnect click can
                    // call CancelAsync, since both run on the UI thread.
                    _bw = new BackgroundWorker();
                    _bw.DoWork += new DoWorkEventHandler(ThreadGetMeasurements);
                    _bw.RunWorkerAsync();
                    _bw.WorkerSupportsCancellation = true;

                    GetDamping();       // read in the device's damping to start with and display it

                    // enable all the buttons so that the user can change the displayed values
                    button_absdampset.IsEnabled = true;
                    button_applyabs.IsEnabled = true;
                    button_applytemp.IsEnabled = true;

                    // for new button method
                    button_dpsetdamp.IsEnabled = true;
                    button_absdampset.IsEnabled = true;
                    button_absX.IsEnabled = true;
                    button_tempsetdamp.IsEnabled = true;
                    button_tempX.IsEnabled = true;
                    button_applydp.IsEnabled = true;
                }
                else // connection failed so reset the controls
                {
                    // Failed connect: the port opened above is closed and the controls are put
                    // back as after a disconnect.
                    toggleButton_Connect.Content = "Connect";
                    comboBoxCOMPort.IsEnabled = true;
                    try
                    {
                        mcomm.PortClose();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message);
                    }

                    if (_bw.IsBusy)
                    {
                        _bw.CancelAsync();
                    }

                    // disable all the buttons so that the user cannot try to change anything
                    button_absdampset.IsEnabled = false;
                    button_applyabs.IsEnabled = false;
                    button_applytemp.IsEnabled = false;

                    // for new button method
                    button_dpsetdamp.IsEnabled = false;
                    button_absdampset.IsEnabled = false;
                    button_absX.IsEnabled = false;
                    button_tempsetdamp.IsEnabled = false;
                    button_tempX.IsEnabled = false;
                    button_applydp.IsEnabled = false;

                    this.Title = "MDT Config (Not Connected)";
                }
            }
            else
            {
                // Disconnect path: closes the port, asks the poll worker to cancel, and disables
                // every sensor button.
                toggleButton_Connect.Content = "Connect";
                comboBoxCOMPort.IsEnabled = true;
                try
                {
                    mcomm.PortClose();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }

                // The poll loop ends at the top of its next pass.
                if (_bw.IsBusy)
                {
                    _bw.CancelAsync();
                }

                // disable all the buttons so that the user cannot try to change anything
                button_absdampset.IsEnabled = false;
                button_applyabs.IsEnabled = false;
                button_applytemp.IsEnabled = false;

                // for new button method
                button_dpsetdamp.IsEnabled = false;
                button_absdampset.IsEnabled = false;
                button_absX.IsEnabled = false;
                button_tempsetdamp.IsEnabled = false;
                button_tempX.IsEnabled = false;
                button_applydp.IsEnabled = false;

                this.Title = "MDT Config (Not Connected)";
            }

            // Reached on every path, so the wait cursor set for a connect is always cleared.
            this.Cursor = Cursors.Arrow;        // back to normal cursor
        }       // end connectclicked



        protected override void OnClosed(EventArgs e)
        {
            // Sets the flag the poll loop tests at the end of each pass, so the loop stops after
            // its current pass rather than at once; the port is closed right after.
            _stopThreads = true;
            mcomm.PortClose();
            base.OnClosed(e);
        }   // end of OnClosed() )

        // we want to set the present DP as the offset
        private void OnClickApplyDPOffset(object sender, RoutedEventArgs e)
        {
            // The DP offset comes from the sensor's present reading through Zero; no value is sent
            // from the window.
            try
            {
                dp_sensor.Zero();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void OnClickApplyAbsOffset(object sender, RoutedEventArgs e)
        {
            // The text is parsed with the current culture. Empty or non-numeric text is reported
            // like a failed offset.
            try
            {
                f_absoffset = Convert.ToSingle(textBox_absoffset.Text);
                abs_sensor.OffsetTo(f_absoffset);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Same flow as the absolute offset: the text is parsed with the current culture, and any
        /// parse or device error is only shown.
        /// </summary>
        private void OnClickApplyTempOffset(object sender, RoutedEventArgs e)
        {
            try
            {
                f_tempoffset = Convert.ToSingle(textBox_tempoffset.Text);
                temp_sensor.OffsetTo(f_tempoffset);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Sends an offset change of 0.0 through OffsetBy, unlike the apply handlers, which use
        /// OffsetTo with the typed value.
        /// </summary>
        private void OnClickRestoreAbsOffset(object sender, RoutedEventArgs e)
        {
            try
            {
                abs_sensor.OffsetBy(0.0F);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// The temperature counterpart of the absolute restore: OffsetBy with 0.0, with errors only
        /// shown.
        /// </summary>
        private void OnClickRestoreTempOffset(object sender, RoutedEventArgs e)
        {
            try
            {
                temp_sensor.OffsetBy(0.0F);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Reads the filter type and time from each sensor and shows them. Each sensor has its own
        /// try, so a failure on one still lets the others be shown. The type is cast to int and
        /// used as the combo index, so the enum's numeric values must line up with the combo order
        /// set in the constructor.
        /// </summary>
        private void GetDamping()
        {
            // differential pressure
            try
            {
                i_dpfilter = (int)dp_sensor.FilterType;
                f_dpdamptime = dp_sensor.FilterTimeLength;

                comboBox_dpdamp.SelectedIndex = i_dpfilter;
                textBox_dpdamp.Text = f_dpdamptime.ToString();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

            // atmos abs
            try
            {
                i_absfilter = (int)abs_sensor.FilterType;
                f_absdamptime = abs_sensor.FilterTimeLength;

                comboBox_absdamp.SelectedIndex = i_absfilter;
                textBox_absdamp.Text = f_absdamptime.ToString();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

            // temperature
            try
            {
                i_tempfilter = (int)temp_sensor.FilterType;
                f_tempdamptime = temp_sensor.FilterTimeLength;

                comboBox_tempdamp.SelectedIndex = i_tempfilter;
                textBox_tempdamp.Text = f_tempdamptime.ToString();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        private void OnClickSetDPDamp(object sender, RoutedEventArgs e)
        {
            // Empty or non-numeric text is reported and nothing is set. An index of 1 selects
            // Smart, and any other index, including -1 for no selection, selects Exponential.
            try
            {
                f_dpdamptime = Convert.ToSingle(textBox_dpdamp.Text);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return;
            }
            // Taken only after the parse succeeded, so a bad time leaves both the stored index and
            // the device unchanged.
            i_dpfilter = comboBox_dpdamp.SelectedIndex;

            if (i_dpfilter == 1)    // smart
            {
                try
                {
                    // The type is set before the time in one try, so if setting the type throws,
                    // the time is not sent.
                    dp_sensor.FilterType = CSensor.EFilterType.SMART_DAMPENING;
                    dp_sensor.FilterTimeLength = f_dpdamptime;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
            else    // exponential
            {
                try
                {
                    dp_sensor.FilterType = CSensor.EFilterType.EXPONENTIAL_DAMPENING;
                    dp_sensor.FilterTimeLength = f_dpdamptime;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
        }

        /// <summary>
        /// Same flow as the DP handler: parse the time, stop on a bad value, then set Smart for
        /// index 1 and Exponential for any other index.
        /// </summary>
        private void OnClickSetAbsDamp(object sender, RoutedEventArgs e)
        {
            try
            {
                f_absdamptime = Convert.ToSingle(textBox_absdamp.Text);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return;
            }
            i_absfilter = comboBox_absdamp.SelectedIndex;

            if (i_absfilter == 1)    // smart
            {
                try
                {
                    abs_sensor.FilterType = CSensor.EFilterType.SMART_DAMPENING;
                    abs_sensor.FilterTimeLength = f_absdamptime;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
            else    // exponential
            {
                try
                {
                    abs_sensor.FilterType = CSensor.EFilterType.EXPONENTIAL_DAMPENING;
                    abs_sensor.FilterTimeLength = f_absdamptime;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
        }

        /// <summary>
        /// Same flow as the DP handler, applied to the temperature sensor on the ERI.
        /// </summary>
        private void OnClickSetTempDamp(object sender, RoutedEventArgs e)
        {
            try
            {
                f_tempdamptime = Convert.ToSingle(textBox_tempdamp.Text);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return;
            }
            i_tempfilter = comboBox_tempdamp.SelectedIndex;

            if (i_tempfilter == 1)    // smart
            {
                try
                {
                    temp_sensor.FilterType = CSensor.EFilterType.SMART_DAMPENING;
                    temp_sensor.FilterTimeLength = f_tempdamptime;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
            else    // exponential
            {
                try
                {
                    temp_sensor.FilterType = CSensor.EFilterType.EXPONENTIAL_DAMPENING;
                    temp_sensor.FilterTimeLength = f_tempdamptime;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
        }

        // Thread return function to read in all the sensors
        // data measurements etc.
        private void ThreadGetMeasurements(object sender, DoWorkEventArgs e)
        {
            // Runs on the worker thread. Each pass reads DP, absolute pressure and temperature in
            // turn. Each read has its own try, so one failing read shows dashes for that value
            // while the others still update.
            MSP.CCMD per_GetMeas;

            msp_GetMeas.Cmd_Operation = MSP.CMD_GET_MEAS.EGetMeasOperation.MEASUREMENT;
            per_GetMeas = msp_GetMeas;

            do
            {
                // Cancellation is checked only here, at the top of a pass, so a disconnect lets
                // the current pass finish first.
                if (((BackgroundWorker)sender).CancellationPending)
                {
                    e.Cancel = true;
                    break;
                }

                // read in the Differential Pressure
                try
                {
                    // Retargets the shared command to the EPI on every pass, because the
                    // temperature read at the end of the previous pass pointed it at the ERI.
                    msp_GetMeas.Cmd_DestAddress = epi.Address;
                    mspchan = msp_GetMeas.Channel1;
                    mspchan.Cmd_EnableChannel = true;
                    mcomm.Transact(ref per_GetMeas, 3);
                    f_dp = msp_GetMeas.Channel1.Rsp_Measurement;

                    // update the text box
                    Dispatcher.Invoke(DispatcherPriority.Normal, (Action)(() =>
                    {
                        // Runs on the UI thread through Dispatcher.Invoke, which blocks the worker
                        // until the text is set; WPF controls may only be touched from the thread
                        // that owns them.
                        textBox_dpmeas.Text = f_dp.ToString();
                    }));
                }
                catch (Exception ex)
                {
                    // On any error the box shows dashes instead of a stale value; the exception
                    // text itself is not shown.
                    Dispatcher.Invoke(DispatcherPriority.Normal, (Action)(() =>
                    {
                        textBox_dpmeas.Text = "--------";      // indicate no reading
                    }));
                }

                // read in the Absolute Pressure
                try
                {
                    msp_GetMeas.Cmd_DestAddress = epi.Address;
                    // Channel2 is enabled here, and Channel1's enable from the DP read is not
                    // cleared first, so this request goes out with both enables set.
                    mspchan = msp_GetMeas.Channel2;
                    mspchan.Cmd_EnableChannel = true;
                    mcomm.Transact(ref per_GetMeas, 3);
                    f_abs = msp_GetMeas.Channel2.Rsp_Measurement;

                    // update the text box
                    Dispatcher.Invoke(DispatcherPriority.Normal, (Action)(() =>
                    {
                        textBox_absmeas.Text = f_abs.ToString();
                    }));
                }
                catch (Exception ex)
                {
                    Dispatcher.Invoke(DispatcherPriority.Normal, (Action)(() =>
                    {
                        textBox_absmeas.Text = "--------";       // indicate no reading
                    }));
                }

                try
                {
                    // read in the temp
                    msp_GetMeas.Cmd_DestAddress = eri.Address;
                    msp_GetMeas.Channel2.Cmd_EnableChannel = false;    // the ERI has no channel 2: clear the enable left by the abs read
                    mspchan = msp_GetMeas.Channel1;
                    mspchan.Cmd_EnableChannel = true;
                    mcomm.Transact(ref per_GetMeas, 3);
                    // Example pass after the first: the DP request has Channel1 only, the absolute
                    // request has Channel1 and Channel2, and the temperature request goes to the
                    // ERI with Channel1 only.
                    f_temp = msp_GetMeas.Channel1.Rsp_Measurement;

                    // update the text box
                    Dispatcher.Invoke(DispatcherPriority.Normal, (Action)(() =>
                    {
                        textBox_tempmeas.Text = f_temp.ToString();
                    }));
                }
                catch (Exception ex)
                {
                    Dispatcher.Invoke(DispatcherPriority.Normal, (Action)(() =>
                    {
                        textBox_tempmeas.Text = "--------";    // indicate no reading
                    }));
                }

                // With three transactions per pass, each update cycle lasts one second plus the
                // time those transactions take.
                Thread.Sleep(1000);      // make sure we are not reading too often.
            } while (!this._stopThreads);
        }
    }
}
