using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.IO;
using System.Xml.Serialization;
using Ralrolor;
using Ralrolor.VFI;



namespace LFE_Sample
{
	public partial class Window1 : Window
	{
		// system classes
		private FlowCalculator vflow = new FlowCalculator();
		private Communicator mcomm =   new Communicator();

		// measurement variables
		private float f_dp =          0.0f;	// diff pressure
		private float f_abs =         0.0f;	// abs pressure
		private float f_temp =        0.0f;	// temperature
		private float f_hum =         0.0f;	// rel humidity

		// standard condition variables
		private float f_stdtemp =     0.0f;	// standard conditions temperature
		private float f_stdpres =     0.0f;	// standard conditions pressure

		// coefficient variables
		private float f_coeff1 =      0.0f;	//coefficient0  *classical only*
		private float f_coeff2 =      0.0f;	//coefficient1
		private float f_coeff3 =      0.0f;	//coefficient2
		private float f_coeff4 =      0.0f;	//coefficient3
		private float f_coeff5 =      0.0f;	//coefficient4  *classical only*

		// combo box index variables
		private int i_IndexDpUnits = 0;
		private int i_IndexAbsUnits = 0;
		private int i_IndexTempUnits = 0;
		private int i_IndexEquation = 0;

		// mass flow rate variables
		private int i_IndexMassFlowRateUnits      = 0;
		private int i_IndexMassFlowRateTimeUnits  = 0;

		// volumetric flow rate variables
		private int i_IndexVolFlowRateUnits       = 0;
		private int i_IndexVolFlowRateTimeUnits   = 0;

		// std. volumetric flow rate variables
		private int i_IndexVolFlowRateStdUnits     = 0;
		private int i_IndexVolFlowRateStdTimeUnits = 0;

		// enable vars
		private bool b_IndexStdEnable = false;
		/// <summary>
		/// Mirrors comboBox_StdCond (true for custom) and is the value sent to vflow.
		/// b_IndexStdEnable only holds the flag read from vflow on connect or load.
		/// </summary>
		private bool b_StdCondEnable = false;
		/// <summary>
		/// Gates every handler that writes to vflow. While it is false, edits stay in the f_ and
		/// index fields.
		/// </summary>
		private bool b_connected = false;
		private bool b_close = false;

		// config file variable
		private string str_filename = "";
		private string[] str_portnames;

		// constructor
		public Window1()
		{			       
			InitializeComponent();

			// Calculator Diff Pressure Combo Box - options
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.POUNDS_PER_SQUARE_INCH);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_4_DEGREES_CELSIUS);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_MERCURY);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_MERCURY);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_MERCURY);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.KILOPASCALS);
			comboBox_dp_units.Items.Add(FlowCalculator.EPressureUnits.MILLIBAR);
			comboBox_dp_units.SelectedIndex = 2;

			// Calculator Abs Pressure Combo Box - options
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.POUNDS_PER_SQUARE_INCH);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_20_DEGREES_CELCIUS);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_4_DEGREES_CELSIUS);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_WATER_AT_60_DEGREES_FAHRENHEIT);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_WATER_AT_20_DEGREES_CELCIUS);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_WATER_AT_4_DEGREES_CELSIUS);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_WATER_AT_60_DEGREES_FAHRENHEIT);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.INCHES_OF_MERCURY);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.CENTIMETERS_OF_MERCURY);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.MILLIMETERS_OF_MERCURY);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.KILOPASCALS);
			comboBox_abs_units.Items.Add(FlowCalculator.EPressureUnits.MILLIBAR);
			comboBox_abs_units.SelectedIndex = 0;        

			// Calculator Temp Combo Box - options
			comboBox_temp_units.Items.Add(FlowCalculator.ETemperatureUnits.DEGREES_FAHRENHEIT);
			comboBox_temp_units.Items.Add(FlowCalculator.ETemperatureUnits.DEGREES_CELSIUS);
			comboBox_temp_units.Items.Add(FlowCalculator.ETemperatureUnits.KELVIN);
			comboBox_temp_units.Items.Add(FlowCalculator.ETemperatureUnits.DEGREES_RANKINE);
			comboBox_temp_units.SelectedIndex = 0;

			// Calculator Equation Combo Box - options
			comboBox_Equation.Items.Add(FlowCalculator.EEquation.CLASSIC);
			comboBox_Equation.Items.Add(FlowCalculator.EEquation.UNIVERSAL);
			comboBox_Equation.SelectedIndex = 1;

			// Calculator Standard Conditions Combo Box - options
			comboBox_StdCond.Items.Add("CUSTOM STANDARD CONDITIONS");
			comboBox_StdCond.Items.Add("DEFAULT STANDARD CONDITIONS");
			// Setting the index here already runs comboBox_StdCond_SelectionChanged, which
			// disables the standard-condition boxes and loads the defaults.
			comboBox_StdCond.SelectedIndex = 1;                 // DEFAULT STD COND = 1

			// communicator commands
			str_portnames = mcomm.GetPorts();
			Array.Sort( str_portnames );           

			// list comm port names
			foreach(string s in str_portnames)
			{
				comboBoxCOMPort.Items.Add(s);
			}
			comboBoxCOMPort.SelectedIndex = 0;
			

			// Calculator Mass Flow Rate Units Combo Box - options
			comboBoxMassFlowRateUnits.Items.Add(FlowCalculator.EMassUnits.POUNDS);
			comboBoxMassFlowRateUnits.Items.Add(FlowCalculator.EMassUnits.KILOGRAMS);
			comboBoxMassFlowRateUnits.Items.Add(FlowCalculator.EMassUnits.GRAMS);
			comboBoxMassFlowRateUnits.SelectedIndex = 0;

			// Calculator Mass Flow Rate Time Units Combo Box - options
			comboBox_MassFlowRateTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_SECOND);
			comboBox_MassFlowRateTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_MINUTE);
			comboBox_MassFlowRateTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_HOUR);
			comboBox_MassFlowRateTimeUnits.SelectedIndex = 1;

			// Calculator Vol Flow Rate Volume Units Combo Box - options
			comboBox_VolFlowRateVolUnits.Items.Add(FlowCalculator.EVolumeUnits.LITERS);
			comboBox_VolFlowRateVolUnits.Items.Add(FlowCalculator.EVolumeUnits.CUBIC_METERS);
			comboBox_VolFlowRateVolUnits.Items.Add(FlowCalculator.EVolumeUnits.CUBIC_CENTIMETERS);
			comboBox_VolFlowRateVolUnits.Items.Add(FlowCalculator.EVolumeUnits.CUBIC_FEET);
			comboBox_VolFlowRateVolUnits.SelectedIndex = 3;

			// Calculator Vol Flow Rate Time Units Combo Box - options
			comboBox_VolFlowRateTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_SECOND);
			comboBox_VolFlowRateTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_MINUTE);
			comboBox_VolFlowRateTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_HOUR);
			comboBox_VolFlowRateTimeUnits.SelectedIndex = 1;

			// Calculator Vol Flow Rate Std Volume Units Combo Box - options
			comboBox_VolFlowRateStdUnits.Items.Add(FlowCalculator.EVolumeUnits.LITERS);
			comboBox_VolFlowRateStdUnits.Items.Add(FlowCalculator.EVolumeUnits.CUBIC_METERS);
			comboBox_VolFlowRateStdUnits.Items.Add(FlowCalculator.EVolumeUnits.CUBIC_CENTIMETERS);
			comboBox_VolFlowRateStdUnits.Items.Add(FlowCalculator.EVolumeUnits.CUBIC_FEET);
			comboBox_VolFlowRateStdUnits.SelectedIndex = 3;

			// Calculator Vol Flow Rate Std Time Units Combo Box - options
			comboBox_VolFlowRateStdTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_SECOND);
			comboBox_VolFlowRateStdTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_MINUTE);
			comboBox_VolFlowRateStdTimeUnits.Items.Add(FlowCalculator.ETimeUnits.PER_HOUR);
			comboBox_VolFlowRateStdTimeUnits.SelectedIndex = 1;

			// Std Cond Temp
			f_stdpres = 14.696f;
			f_stdtemp = 70;
			// The format gives at most six significant digits in exponent form: 14.696 shows as
			// "1.4696E+1" and 70 as "7E+1". Convert.ToSingle accepts that form when the text is
			// read back.
			textBox_StdPres.Text = f_stdpres.ToString("0.#####E+0");
			textBox_StdTemp.Text = f_stdtemp.ToString("0.#####E+0");

			// The result boxes are output only.
			textBox_MassFlowRate.IsEnabled = false;
			textBox_VolFlowRate.IsEnabled = false;
			textBox_VolFlowStd.IsEnabled = false;
			textBox_Density.IsEnabled = false;
			textBox_Viscosity.IsEnabled = false;

			// Measuring needs a device, so the toggle stays off until a connection succeeds.
			toggleButton_MeasCalc.IsEnabled = false;
		}

		// close button
		private void OnClick1(object sender, RoutedEventArgs e)
		{
			// Sets b_close before closing so that a running measurement loop stops on its next
			// pass.
			b_close = true;
			Close();
		}

		// close
		protected override void OnClosed(EventArgs e)
		{
			// Sets the same flag when the window closes by any route, such as the title bar.
			b_close = true;
			Close();
		}

		// connect
		private void OnClickConnect(object sender, RoutedEventArgs e)
		{
			// Cleared first so that every failure path below, including exceptions from opening
			// the port or searching for devices, leaves the window unconnected.
			b_connected = false;			

			if (toggleButton_Connect.IsChecked == true)
			{
				// change cursor icon
				this.Cursor = System.Windows.Input.Cursors.Wait;

				// open communicator commands
				try
				{

					// open port and find devices
					mcomm.PortOpen(comboBoxCOMPort.SelectedItem.ToString(), 115200);

					mcomm.FindDevices(false, true, false, false, 1, 239);

					// create a dev instance
					Ralrolor.CDevice dev = mcomm.SelectDevices("MDT500")[0];

					// Only a device whose product name contains "MDT500" counts as a connection.
					b_connected = dev.ProductName.Contains("MDT500");

					// create instance of FlowCalculator with dev passed to the constructor
					FlowCalculator tempcalc = new FlowCalculator();
					try
					{
						tempcalc = new FlowCalculator(ref dev);
					}

					// error catch unable to connect
					catch(Exception ex)
					{
						System.Windows.MessageBox.Show(ex.Message);
						b_connected = false;
					}

					vflow = tempcalc; 
				}
				catch (Exception ex)
				{
					System.Windows.MessageBox.Show(ex.Message.ToString(), "Error",
						System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
				}

				if (b_connected)
				{
					// update button to display connected
					Title = "MDT Flow Calculator (Connected)";
					toggleButton_Connect.Content = "Disconnect";
					comboBoxCOMPort.IsEnabled = false;

					// read the calculator property indicies and place values in their respective data controls
					i_IndexDpUnits = (int)vflow.PressureDif_Units;

					// due to enum, Units index from EEPROM is substantially different than the combo box indicies
					if (i_IndexDpUnits == 7)    { i_IndexDpUnits = 4; }
					if (i_IndexDpUnits == 8)    { i_IndexDpUnits = 5; }
					if (i_IndexDpUnits == 9)    { i_IndexDpUnits = 6; }
					if (i_IndexDpUnits == 10)   { i_IndexDpUnits = 7; }
					if (i_IndexDpUnits == 11)   { i_IndexDpUnits = 8; }
					if (i_IndexDpUnits == 12)   { i_IndexDpUnits = 9; }
					if (i_IndexDpUnits == 16)   { i_IndexDpUnits = 10;} 
					if (i_IndexDpUnits == 18)   { i_IndexDpUnits = 11; }
					if (i_IndexDpUnits == 19)   { i_IndexDpUnits = 12; }
					if (i_IndexDpUnits == 25)   { i_IndexDpUnits = 13; }
					if (i_IndexDpUnits == 28)   { i_IndexDpUnits = 14; } 

					i_IndexAbsUnits = (int)vflow.PressureAbs_Units;

					// due to enum, Units index from EEPROM is substantially different than the combo box indicies
					if (i_IndexAbsUnits == 7)   { i_IndexAbsUnits = 4;  }
					if (i_IndexAbsUnits == 8)   { i_IndexAbsUnits = 5;  }
					if (i_IndexAbsUnits == 9)   { i_IndexAbsUnits = 6;  }
					if (i_IndexAbsUnits == 10)  { i_IndexAbsUnits = 7;  }
					if (i_IndexAbsUnits == 11)  { i_IndexAbsUnits = 8;  }
					if (i_IndexAbsUnits == 12)  { i_IndexAbsUnits = 9;  }
					if (i_IndexAbsUnits == 16)  { i_IndexAbsUnits = 10; } 
					if (i_IndexAbsUnits == 18)  { i_IndexAbsUnits = 11; }
					if (i_IndexAbsUnits == 19)  { i_IndexAbsUnits = 12; }
					if (i_IndexAbsUnits == 25)  { i_IndexAbsUnits = 13; }
					if (i_IndexAbsUnits == 28)  { i_IndexAbsUnits = 14; }

					i_IndexTempUnits = (int)vflow.Temperature_Units;
					i_IndexEquation = (int)vflow.Equation;

					// Setting SelectedIndex raises each SelectionChanged handler. Because
					// b_connected is already true, those handlers map the index again and write
					// the units back to vflow. The round trip only holds while the two tables stay
					// exact inverses.
					comboBox_dp_units.SelectedIndex = i_IndexDpUnits;
					comboBox_abs_units.SelectedIndex = i_IndexAbsUnits;
					comboBox_temp_units.SelectedIndex = i_IndexTempUnits;
					// The equation must be selected before the coefficient boxes are filled. Each
					// coefficient TextChanged handler picks the Cls or Unv property from
					// comboBox_Equation.SelectedIndex, so a stale selection would write the values
					// into the other set.
					comboBox_Equation.SelectedIndex = i_IndexEquation;

					// display the coefficients based on the selected equation
					if (i_IndexEquation == 0) 
					{
						// classical
						if (vflow.ClsCoefficient1 != 0.0f)
						{
							textBox_coeff1.Text = vflow.ClsCoefficient1.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff1.Text = "";
						}

						if (vflow.ClsCoefficient2 != 0.0f)
						{
							textBox_coeff2.Text = vflow.ClsCoefficient2.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff2.Text = "";
						}

						if (vflow.ClsCoefficient3 != 0.0f)
						{
							textBox_coeff3.Text = vflow.ClsCoefficient3.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff3.Text = "";
						}

						if (vflow.ClsCoefficient4 != 0.0f)
						{
							textBox_coeff4.Text = vflow.ClsCoefficient4.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff4.Text = "";
						}

						if (vflow.ClsCoefficient5 != 0.0f)
						{
							textBox_coeff5.Text = vflow.ClsCoefficient5.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff5.Text = "";
						}
					}
					else
					{
						if (vflow.UnvCoefficient1 != 0.0f)
						{
							textBox_coeff1.Text = vflow.UnvCoefficient1.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff1.Text = "";
						}

						if (vflow.UnvCoefficient2 != 0.0f)
						{
							textBox_coeff2.Text = vflow.UnvCoefficient2.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff2.Text = "";
						}

						if (vflow.UnvCoefficient3 != 0.0f)
						{
							textBox_coeff3.Text = vflow.UnvCoefficient3.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff3.Text = "";
						}

						if (vflow.UnvCoefficient4 != 0.0f)
						{
							textBox_coeff4.Text = vflow.UnvCoefficient4.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff4.Text = "";
						}

						if (vflow.UnvCoefficient5 != 0.0f)
						{
							textBox_coeff5.Text = vflow.UnvCoefficient5.ToString("0.#####E+0");
						}
						else
						{
							textBox_coeff5.Text = "";
						}
					}

					// show standard condition temp and pressure
					ShowStdCond();

					try
					{
						// A failed read only warns. The boxes below still show whatever vflow held
						// before.
						vflow.ReadMDT();							// read the diff pressure, abs pressure, temp from the MDT
					}
					catch (Exception ex)
					{
						System.Windows.MessageBox.Show(ex.Message.ToString() + "\n\nWarning: Unable to take measurements.  Ensure that the flow element is properly connected and is being operated within its specified limits.", "Error",
							System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
					}
					// The boxes show vflow's values even when the read above failed.
					textBox_dp.Text = vflow.PressureDif.ToString("0.#####E+0");
					textBox_abs.Text = vflow.PressureAbs.ToString("0.#####E+0");
					textBox_temp.Text = vflow.Temperature.ToString("0.#####E+0");

					// disable editing of the coefficients                
					textBox_dp.IsEnabled = false;
					textBox_abs.IsEnabled = false;
					textBox_temp.IsEnabled = false;
					textBox_coeff1.IsEnabled = false;
					textBox_coeff2.IsEnabled = false;
					textBox_coeff3.IsEnabled = false;
					textBox_coeff4.IsEnabled = false;
					textBox_coeff5.IsEnabled = false;

					button_LoadFile.IsEnabled = true;
					button_SaveFile.IsEnabled = true;
					button_Calc.IsEnabled = true;

					toggleButton_MeasCalc.IsEnabled = true;
				}

				// change the cursor icon
				this.Cursor = System.Windows.Input.Cursors.Arrow;
			}
			else
			{
				// update button to display disconnected
				toggleButton_Connect.Content = "Connect";

				// close the communication port
				try
				{
					mcomm.PortClose();
				}
				catch(Exception ex)
				{
					System.Windows.MessageBox.Show(ex.Message.ToString(), "Error",
						System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
				}
				// a calculator without a device, as before connecting
				vflow = new FlowCalculator();

				// enable editing of the coefficients                
				textBox_dp.IsEnabled = true;
				textBox_abs.IsEnabled = true;
				textBox_temp.IsEnabled = true;
				textBox_coeff1.IsEnabled = true;
				textBox_coeff2.IsEnabled = true;
				textBox_coeff3.IsEnabled = true;
				textBox_coeff4.IsEnabled = true;
				textBox_coeff5.IsEnabled = true;

				button_LoadFile.IsEnabled = true;
				button_SaveFile.IsEnabled = true;
				button_Calc.IsEnabled = false;

				toggleButton_MeasCalc.IsEnabled = false;

				comboBoxCOMPort.IsEnabled = true;

				// update title
				Title = "MDT Flow Calculator (Not Connected)";

				// Unchecking the toggle ends a running OnClickMeasureCalculate loop at its next
				// pass.
				if (toggleButton_MeasCalc.IsChecked == true)
				{
					toggleButton_MeasCalc.IsChecked = false;
				}
			}
		}   

		// calculate
		private void OnClickCalculate(object sender, RoutedEventArgs e)
		{
			// An empty measurement box keeps the last parsed value rather than zero. The
			// coefficient boxes below differ: they become zero when empty.
			if( textBox_dp.Text != "" ) { f_dp = Convert.ToSingle(textBox_dp.Text); }
			vflow.PressureDif = f_dp;		// convert text to float

			if (textBox_abs.Text != "") { f_abs = Convert.ToSingle(textBox_abs.Text); }
			vflow.PressureAbs = f_abs;		// convert text to float

			if (textBox_temp.Text != "") { f_temp = Convert.ToSingle(textBox_temp.Text); }
			vflow.Temperature = f_temp;		// convert text to float

			if (textBox_hum.Text != "") { f_hum = Convert.ToSingle(textBox_hum.Text); }
			vflow.RelHumidity = f_hum;		// convert text to float

			// Rewrites the humidity box in exponent form, so 45 shows as "4.5E+1". Its TextChanged
			// handler parses that back to the same value.
			textBox_hum.Text = f_hum.ToString("0.#####E+0");

			vflow.Equation = (Ralrolor.VFI.FlowCalculator.EEquation)comboBox_Equation.SelectedIndex;       // put the index in calculator property

			// update coefficients based on selected equation
			if (comboBox_Equation.SelectedIndex == 0)
			{
				// if empty assign zero
				if (textBox_coeff1.Text == "") { f_coeff1 = 0.0f; } else { f_coeff1 = Convert.ToSingle(textBox_coeff1.Text); }
				vflow.ClsCoefficient1 = f_coeff1;		// convert text to float

				// if empty assign zero
				if (textBox_coeff2.Text == "") { f_coeff2 = 0.0f; } else { f_coeff2 = Convert.ToSingle(textBox_coeff2.Text); }
				vflow.ClsCoefficient2 = f_coeff2;		// convert text to float

				// if empty assign zero
				if (textBox_coeff3.Text == "") { f_coeff3 = 0.0f; } else { f_coeff3 = Convert.ToSingle(textBox_coeff3.Text); }
				vflow.ClsCoefficient3 = f_coeff3;		// convert text to float

				// if empty assign zero
				if (textBox_coeff4.Text == "") { f_coeff4 = 0.0f; } else { f_coeff4 = Convert.ToSingle(textBox_coeff4.Text); }
				vflow.ClsCoefficient4 = f_coeff4;		// convert text to float

				// if empty assign zero
				if (textBox_coeff5.Text == "") { f_coeff5 = 0; } else { f_coeff5 = Convert.ToSingle(textBox_coeff5.Text); }
				vflow.ClsCoefficient5 = f_coeff5;		// convert text to float
			}
			else
			{               
				// if empty assign zero
				if (textBox_coeff1.Text == "") { f_coeff1 = 0.0f; } else { f_coeff1 = Convert.ToSingle(textBox_coeff1.Text); }
				vflow.UnvCoefficient1 = f_coeff1;		// convert text to float

				// if empty assign zero
				if (textBox_coeff2.Text == "") { f_coeff2 = 0.0f; } else { f_coeff2 = Convert.ToSingle(textBox_coeff2.Text); }
				vflow.UnvCoefficient2 = f_coeff2;		// convert text to float

				// if empty assign zero
				if (textBox_coeff3.Text == "") { f_coeff3= 0.0f;} else { f_coeff3 = Convert.ToSingle(textBox_coeff3.Text); }
				vflow.UnvCoefficient3 = f_coeff3;       // convert text to float

				// if empty assign zero
				if (textBox_coeff4.Text == "") { f_coeff4 = 0.0f; } else { f_coeff4 = Convert.ToSingle(textBox_coeff4.Text); }
				vflow.UnvCoefficient4 = f_coeff4;		// convert text to float

				// if empty assign zero
				if (textBox_coeff5.Text == "") { f_coeff5 = 0; } else { f_coeff5 = Convert.ToSingle(textBox_coeff5.Text); }
				vflow.UnvCoefficient5 = f_coeff5;       // convert text to float
			}

			// update std cond values
			vflow.CustStdCondPress = f_stdpres;
			vflow.CustStdCondTemp = f_stdtemp;

			try
			{				
				vflow.Calculate();					// perform calculations
			}
			catch (Exception ex)
			{
				System.Windows.MessageBox.Show(ex.Message.ToString(), "Error",
					System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
			}

			// display calculated results
			textBox_MassFlowRate.Text = vflow.FlowMass.ToString("0.#####E+0");       // mass
			textBox_VolFlowRate.Text = vflow.FlowVolume.ToString("0.#####E+0");      // vol flow actual
			textBox_VolFlowStd.Text = vflow.FlowVolumeStd.ToString("0.#####E+0");   // vol flow std
			textBox_Density.Text = vflow.Density.ToString("0.#####E+0");            // density
			textBox_Viscosity.Text = vflow.Viscosity.ToString("0.#####E+0");        // viscosity
		}

		// measure and calculate repeatedly while the toggle button is checked
		private void OnClickMeasureCalculate(object sender, RoutedEventArgs e)
		{       
			// This loop runs on the UI thread. DoEvents lets clicks on the toggle, Disconnect or
			// Close be handled between passes. The loop ends when the toggle is unchecked, the
			// window is closing, or a read fails. Unchecking the toggle re-enters this handler
			// from DoEvents. Because this is a do-while, that nested call takes one more reading
			// before both loops see the unchecked state.
			do
			{
			   // b_close is set by the Close button and by OnClosed, so a pass that resumes after
			   // closing stops here before reading again.
			   if (b_close) // the form is closing
			   {
					toggleButton_MeasCalc.IsChecked = false;
					break;                                  // get out of the loop
			   }

				// read
				try
				{
					vflow.ReadMDT();                    // read the diff pressure, abs pressure, temp from the MDT
				}
				catch (Exception ex)
				{
					System.Windows.MessageBox.Show(ex.Message.ToString() + "\n\nWarning: Unable to take measurements.  Ensure that the flow element is properly connected and is being operated within its specified limits.", "Error",
						System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
					break;                              // get out of the loop
				}
				textBox_dp.Text = vflow.PressureDif.ToString("0.#####E+0");
				textBox_abs.Text = vflow.PressureAbs.ToString("0.#####E+0");
				textBox_temp.Text = vflow.Temperature.ToString("0.#####E+0");

				// calculate              
				OnClickCalculate(sender, e);

				System.Windows.Forms.Application.DoEvents();
			}
			while (toggleButton_MeasCalc.IsChecked == true);
		}

		// load a file
		private void OnClickLoadFile(object sender, RoutedEventArgs e)
		{
			// The dialog result is not checked. A cancelled dialog leaves FileName empty, which
			// skips the load, but the window is still refreshed from vflow below.
			OpenFileDialog dlgFile = new OpenFileDialog();
			dlgFile.InitialDirectory = "C:" ;
			dlgFile.Title = "Select a Configuration File to Load";
			dlgFile.ShowDialog();
			str_filename = dlgFile.FileName;

			// if file exists, read it
			if (str_filename != "")
			{
				try
				{
					vflow.LoadConfigFile(str_filename);
				}
				catch (Exception ex)
				{
					System.Windows.MessageBox.Show(ex.Message.ToString(), "Error",
						System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
				}
				textBox_LoadFile.Text = str_filename;
			}

			// Everything below shows vflow's state whether or not a file was loaded and whether or
			// not the load threw.
			f_dp = vflow.PressureDif;                               // float diff pressure
			f_abs = vflow.PressureAbs;                              // float abs pressure
			f_temp = vflow.Temperature;                             // float temp
			f_hum = vflow.RelHumidity;                              // float relhum

			// Setting these boxes runs their TextChanged handlers, which also update the f_ fields
			// and, when connected, vflow.
			textBox_dp.Text = f_dp.ToString("0.#####E+0");          // put text in the box
			textBox_abs.Text = f_abs.ToString("0.#####E+0");        // put text in the box
			textBox_temp.Text = f_temp.ToString("0.#####E+0");      // put text in the box
			textBox_hum.Text = f_hum.ToString("0.#####E+0");        // put text in the box

			i_IndexDpUnits = (int)vflow.PressureDif_Units;			// int units index
			
			// due to enum, Units index from EEPROM is substantially different than the combo box indicies
			if (i_IndexDpUnits == 7)    { i_IndexDpUnits = 4; }
			if (i_IndexDpUnits == 8)    { i_IndexDpUnits = 5; }
			if (i_IndexDpUnits == 9)    { i_IndexDpUnits = 6; }
			if (i_IndexDpUnits == 10)   { i_IndexDpUnits = 7; }
			if (i_IndexDpUnits == 11)   { i_IndexDpUnits = 8; }
			if (i_IndexDpUnits == 12)   { i_IndexDpUnits = 9; }
			if (i_IndexDpUnits == 16)   { i_IndexDpUnits = 10; }
			if (i_IndexDpUnits == 18)   { i_IndexDpUnits = 11; }
			if (i_IndexDpUnits == 19)   { i_IndexDpUnits = 12; }
			if (i_IndexDpUnits == 25)   { i_IndexDpUnits = 13; }
			if (i_IndexDpUnits == 28)   { i_IndexDpUnits = 14; }

			i_IndexAbsUnits = (int)vflow.PressureAbs_Units;     // int units index

			// due to enum, Units index from EEPROM is substantially different than the combo box indicies
			if (i_IndexAbsUnits == 7) { i_IndexAbsUnits = 4; }
			if (i_IndexAbsUnits == 8) { i_IndexAbsUnits = 5; }
			if (i_IndexAbsUnits == 9) { i_IndexAbsUnits = 6; }
			if (i_IndexAbsUnits == 10) { i_IndexAbsUnits = 7; }
			if (i_IndexAbsUnits == 11) { i_IndexAbsUnits = 8; }
			if (i_IndexAbsUnits == 12) { i_IndexAbsUnits = 9; }
			if (i_IndexAbsUnits == 16) { i_IndexAbsUnits = 10; }
			if (i_IndexAbsUnits == 18) { i_IndexAbsUnits = 11; }
			if (i_IndexAbsUnits == 19) { i_IndexAbsUnits = 12; }
			if (i_IndexAbsUnits == 25) { i_IndexAbsUnits = 13; }
			if (i_IndexAbsUnits == 28) { i_IndexAbsUnits = 14; }

			i_IndexTempUnits = (int)vflow.Temperature_Units;        // int units index
			i_IndexEquation = (int)vflow.Equation;                  // classical 0, universal 1

			comboBox_dp_units.SelectedIndex = i_IndexDpUnits;         // put the index in combo box
			comboBox_abs_units.SelectedIndex = i_IndexAbsUnits;       // put the index in combo box
			comboBox_temp_units.SelectedIndex = i_IndexTempUnits;     // put the index in combo box
			
			// The flow unit enums are used as combo indices without translation.
			i_IndexMassFlowRateUnits = (int)vflow.FlowMass_MassUnits;               // int units index
			i_IndexMassFlowRateTimeUnits = (int)vflow.FlowMass_TimeUnits;           // int units index

			i_IndexVolFlowRateUnits = (int)vflow.FlowVolume_VolumeUnits;            // int units index
			i_IndexVolFlowRateTimeUnits = (int)vflow.FlowVolume_TimeUnits;          // int units index

			i_IndexVolFlowRateStdUnits = (int)vflow.FlowVolumeStd_VolumeUnits;      // int units index
			i_IndexVolFlowRateStdTimeUnits = (int)vflow.FlowVolumeStd_TimeUnits;    // int units index
			
			comboBoxMassFlowRateUnits.SelectedIndex = i_IndexMassFlowRateUnits;                    //comboBoxMassFlowRateUnits
			comboBox_MassFlowRateTimeUnits.SelectedIndex = i_IndexMassFlowRateTimeUnits;           //comboBox_MassFlowRateTimeUnits

			comboBox_VolFlowRateVolUnits.SelectedIndex = i_IndexVolFlowRateUnits;                  //comboBox_VolFlowRateVolUnits
			comboBox_VolFlowRateTimeUnits.SelectedIndex = i_IndexVolFlowRateTimeUnits;             //comboBox_VolFlowRateTimeUnits

			comboBox_VolFlowRateStdUnits.SelectedIndex = i_IndexVolFlowRateStdUnits;               //comboBox_VolFlowRateStdUnits
			comboBox_VolFlowRateStdTimeUnits.SelectedIndex = i_IndexVolFlowRateStdTimeUnits;       //comboBox_VolFlowRateStdTimeUnits
			
			// Selected before the coefficient boxes are filled, for the same reason as on connect.
			comboBox_Equation.SelectedIndex = i_IndexEquation;        // put the index in combo box

			// set the coefficients based on equation selection
			if(i_IndexEquation == 0)
			{
				// classical
				if (vflow.ClsCoefficient1 != 0.0f)
				{
					textBox_coeff1.Text = vflow.ClsCoefficient1.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff1.Text = "";
				}

				if (vflow.ClsCoefficient2 != 0.0f)
				{
					textBox_coeff2.Text = vflow.ClsCoefficient2.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff2.Text = "";
				}

				if (vflow.ClsCoefficient3 != 0.0f)
				{
					textBox_coeff3.Text = vflow.ClsCoefficient3.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff3.Text = "";
				}

				if (vflow.ClsCoefficient4 != 0.0f)
				{
					textBox_coeff4.Text = vflow.ClsCoefficient4.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff4.Text = "";
				}

				if (vflow.ClsCoefficient5 != 0.0f)
				{
					textBox_coeff5.Text = vflow.ClsCoefficient5.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff5.Text = "";
				}

			}
			else
			{
				if(vflow.UnvCoefficient1 != 0.0f)
				{
					textBox_coeff1.Text = vflow.UnvCoefficient1.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff1.Text = "";
				}
				
				if (vflow.UnvCoefficient2 != 0.0f)
				{
					textBox_coeff2.Text = vflow.UnvCoefficient2.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff2.Text = "";
				}
				
				if (vflow.UnvCoefficient3 != 0.0f)
				{
					textBox_coeff3.Text = vflow.UnvCoefficient3.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff3.Text = "";
				}

				if (vflow.UnvCoefficient4 != 0.0f)
				{
					textBox_coeff4.Text = vflow.UnvCoefficient4.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff4.Text = "";
				}

				if (vflow.UnvCoefficient5 != 0.0f)
				{
					textBox_coeff5.Text = vflow.UnvCoefficient5.ToString("0.#####E+0");
				}
				else
				{
					textBox_coeff5.Text = "";
				}
			}

			// show standard condition temp and pressure, as on connect
			ShowStdCond();
		}

		// show vflow's standard conditions in the window, on connect and after a load
		private void ShowStdCond()
		{
			b_IndexStdEnable = vflow.CustStdCondEnable;
			// Selecting index 0 enables the two standard-condition boxes. vflow's values
			// are then written into them, and when connected their TextChanged handlers send
			// them back to vflow. Selecting index 1 instead makes the handler load 14.696 and
			// 70.
			if (b_IndexStdEnable == true)
			{
				comboBox_StdCond.SelectedIndex = 0;
				f_stdpres = vflow.CustStdCondPress;
				textBox_StdPres.Text = f_stdpres.ToString("0.#####E+0");
				f_stdtemp = vflow.CustStdCondTemp;
				textBox_StdTemp.Text = f_stdtemp.ToString("0.#####E+0");
			}
			else
			{
				comboBox_StdCond.SelectedIndex = 1;
			}
		}

		// save a file
		private void OnClickSaveFile(object sender, RoutedEventArgs e)
		{
			// Save first writes the window's current units, equation, coefficients and standard-condition
			// choice into vflow, so the file matches the screen. Only the coefficient set for the
			// selected equation is updated.
			SaveFileDialog dlgFile = new SaveFileDialog();
			dlgFile.InitialDirectory = "C:" ;
			dlgFile.Title = "Save Configuration File";
			dlgFile.Filter = "MDT Configuration|*.xml";
			dlgFile.DefaultExt = "xml";
			dlgFile.ShowDialog();
			str_filename = dlgFile.FileName;

			if (str_filename != "")
			{
				// read the combo box index
				i_IndexDpUnits = comboBox_dp_units.SelectedIndex;

				// due to enum, Units are put to the config file as the actual embedded index
				if (i_IndexDpUnits == 14) { i_IndexDpUnits = 28; }
				if (i_IndexDpUnits == 13) { i_IndexDpUnits = 25; }
				if (i_IndexDpUnits == 12) { i_IndexDpUnits = 19; }
				if (i_IndexDpUnits == 11) { i_IndexDpUnits = 18; }
				if (i_IndexDpUnits == 10) { i_IndexDpUnits = 16; }
				if (i_IndexDpUnits == 9) { i_IndexDpUnits = 12; }
				if (i_IndexDpUnits == 8) { i_IndexDpUnits = 11; }
				if (i_IndexDpUnits == 7) { i_IndexDpUnits = 10; }
				if (i_IndexDpUnits == 6) { i_IndexDpUnits = 9; }
				if (i_IndexDpUnits == 5) { i_IndexDpUnits = 8; }
				if (i_IndexDpUnits == 4) { i_IndexDpUnits = 7; }

				vflow.PressureDif_Units = (Ralrolor.VFI.FlowCalculator.EPressureUnits)i_IndexDpUnits;		// put the index in calculator property

				// read the combo box index
				i_IndexAbsUnits = comboBox_abs_units.SelectedIndex;

				// due to enum, Units are put to the config file as the actual embedded index
				if (i_IndexAbsUnits == 14) { i_IndexAbsUnits = 28; }
				if (i_IndexAbsUnits == 13) { i_IndexAbsUnits = 25; }
				if (i_IndexAbsUnits == 12) { i_IndexAbsUnits = 19; }
				if (i_IndexAbsUnits == 11) { i_IndexAbsUnits = 18; }
				if (i_IndexAbsUnits == 10) { i_IndexAbsUnits = 16; }
				if (i_IndexAbsUnits == 9) { i_IndexAbsUnits = 12; }
				if (i_IndexAbsUnits == 8) { i_IndexAbsUnits = 11; }
				if (i_IndexAbsUnits == 7) { i_IndexAbsUnits = 10; }
				if (i_IndexAbsUnits == 6) { i_IndexAbsUnits = 9; }
				if (i_IndexAbsUnits == 5) { i_IndexAbsUnits = 8; }
				if (i_IndexAbsUnits == 4) { i_IndexAbsUnits = 7; }
				vflow.PressureAbs_Units = (Ralrolor.VFI.FlowCalculator.EPressureUnits)i_IndexAbsUnits;         // put the index in calculator property

				vflow.Temperature_Units = (Ralrolor.VFI.FlowCalculator.ETemperatureUnits)comboBox_temp_units.SelectedIndex;           // put the index in calculator property

				vflow.Equation = (Ralrolor.VFI.FlowCalculator.EEquation)comboBox_Equation.SelectedIndex;       // put the index in calculator property

				// get the values in the text boxes
				if (comboBox_Equation.SelectedIndex == 1) 
				{
					// if empty assign zero
					if (textBox_coeff1.Text == "") { vflow.UnvCoefficient1 = 0.0f; } else { vflow.UnvCoefficient1 = Convert.ToSingle(textBox_coeff1.Text); }         // coefficient0
					if (textBox_coeff2.Text == "") { vflow.UnvCoefficient2 = 0.0f; } else { vflow.UnvCoefficient2 = Convert.ToSingle(textBox_coeff2.Text); }         // coefficient1
					if (textBox_coeff3.Text == "") { vflow.UnvCoefficient3 = 0.0f; } else { vflow.UnvCoefficient3 = Convert.ToSingle(textBox_coeff3.Text); }         // coefficient2
					if (textBox_coeff4.Text == "") { vflow.UnvCoefficient4 = 0.0f; } else { vflow.UnvCoefficient4 = Convert.ToSingle(textBox_coeff4.Text); }         // coefficient3
					if (textBox_coeff5.Text == "") { vflow.UnvCoefficient5 = 0.0f; } else { vflow.UnvCoefficient5 = Convert.ToSingle(textBox_coeff5.Text); }         // coefficient4
				}
				else
				{
					// if empty assign zero
					if (textBox_coeff1.Text == "") { vflow.ClsCoefficient1 = 0.0f; } else { vflow.ClsCoefficient1 = Convert.ToSingle(textBox_coeff1.Text); }         // coefficient0
					if (textBox_coeff2.Text == "") { vflow.ClsCoefficient2 = 0.0f; } else { vflow.ClsCoefficient2 = Convert.ToSingle(textBox_coeff2.Text); }         // coefficient1
					if (textBox_coeff3.Text == "") { vflow.ClsCoefficient3 = 0.0f; } else { vflow.ClsCoefficient3 = Convert.ToSingle(textBox_coeff3.Text); }         // coefficient2
					if (textBox_coeff4.Text == "") { vflow.ClsCoefficient4 = 0.0f; } else { vflow.ClsCoefficient4 = Convert.ToSingle(textBox_coeff4.Text); }         // coefficient3
					if (textBox_coeff5.Text == "") { vflow.ClsCoefficient5 = 0.0f; } else { vflow.ClsCoefficient5 = Convert.ToSingle(textBox_coeff5.Text); }         // coefficient4
				}

				// put the index in calculator property
				if (comboBox_StdCond.SelectedIndex == 0) 
				{
					vflow.CustStdCondEnable = true;
				}
				else
				{
					vflow.CustStdCondEnable = false;
				}
				vflow.CustStdCondPress = f_stdpres;
				vflow.CustStdCondTemp = f_stdtemp;

				// Combo indices are cast straight to the enums, relying on the constructor's list
				// order.
				vflow.FlowMass_MassUnits = (Ralrolor.VFI.FlowCalculator.EMassUnits)comboBoxMassFlowRateUnits.SelectedIndex;                    //comboBoxMassFlowRateUnits
				vflow.FlowMass_TimeUnits = (Ralrolor.VFI.FlowCalculator.ETimeUnits)comboBox_MassFlowRateTimeUnits.SelectedIndex;           //comboBox_MassFlowRateTimeUnits

				vflow.FlowVolume_VolumeUnits = (Ralrolor.VFI.FlowCalculator.EVolumeUnits)comboBox_VolFlowRateVolUnits.SelectedIndex;          //comboBox_VolFlowRateVolUnits
				vflow.FlowVolume_TimeUnits = (Ralrolor.VFI.FlowCalculator.ETimeUnits)comboBox_VolFlowRateTimeUnits.SelectedIndex;             //comboBox_VolFlowRateTimeUnits

				vflow.FlowVolumeStd_VolumeUnits = (Ralrolor.VFI.FlowCalculator.EVolumeUnits)comboBox_VolFlowRateStdUnits.SelectedIndex;       //comboBox_VolFlowRateStdUnits
				vflow.FlowVolumeStd_TimeUnits = (Ralrolor.VFI.FlowCalculator.ETimeUnits)comboBox_VolFlowRateStdTimeUnits.SelectedIndex;   //comboBox_VolFlowRateStdTimeUnits

				try
				{
					vflow.SaveConfigFile(str_filename);
				}
				catch (Exception ex)
				{
					System.Windows.MessageBox.Show(ex.Message.ToString(), "Error",
						System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
				}
				textBox_SaveFile.Text = str_filename;
			}
		}

		// handle text box for diff pressure
		private void textBox_dp_TextChanged(object sender, EventArgs e)
		{
			// A lone "." does not parse and would clear the box. Replacing it with "0." lets the
			// user start a value with the point. The assignment re-enters this handler with "0.",
			// which parses.
			if (textBox_dp.Text == ".") { textBox_dp.Text = "0."; textBox_dp.SelectionStart = textBox_dp.Text.Length + 1;}
			string text = textBox_dp.Text.Trim();
			double d;

			// Any text that does not parse clears the whole box, including partial input such as
			// "-" or "1E". Empty text also fails and stays empty.
			bool success = double.TryParse(text, out d);

			if (success)
			{
				// The value always lands in f_dp. It reaches vflow here only while connected;
				// otherwise it waits until OnClickCalculate reads the box.
				f_dp = Convert.ToSingle(textBox_dp.Text);			// convert text to float
				if (b_connected == true)
				{
					vflow.PressureDif = f_dp;						// pass to calculator controller						
				}

			}
			else
			{
				textBox_dp.Text = "";
			}           
		}
		// handle text box for abs pressure
		private void textBox_abs_TextChanged(object sender, EventArgs e)
		{
			// Same rules as textBox_dp_TextChanged.
			if (textBox_abs.Text == ".") { textBox_abs.Text = "0."; textBox_abs.SelectionStart = textBox_abs.Text.Length + 1;}
			string text = textBox_abs.Text.Trim();
			double d;

			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_abs = Convert.ToSingle(textBox_abs.Text);			// convert text to float
				if (b_connected == true)
				{
					vflow.PressureAbs = f_abs;						// pass to calculator controller						
				}

			}
			else
			{
				textBox_abs.Text = "";
			}
		}
		// handle text box for temperature
		private void textBox_temp_TextChanged(object sender, EventArgs e)
		{
			if (textBox_temp.Text == ".") { textBox_temp.Text = "0."; textBox_temp.SelectionStart = textBox_temp.Text.Length + 1; }
			string text = textBox_temp.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_temp = Convert.ToSingle(textBox_temp.Text);		// convert text to float
				if (b_connected == true)
				{
					vflow.Temperature = f_temp;						// pass to calculator controller						
				}

			}
			else
			{
				textBox_temp.Text = "";
			}
		}
		// handle text box for rel hum
		private void textBox_hum_TextChanged(object sender, EventArgs e)
		{
			if(textBox_hum.Text == "."){ textBox_hum.Text = "0."; textBox_hum.SelectionStart = textBox_hum.Text.Length + 1;}
			string text = textBox_hum.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_hum = Convert.ToSingle(textBox_hum.Text);			// convert text to float
				if (b_connected == true)
				{
					vflow.RelHumidity = f_hum;                      // pass to calculator controller						
				}

			}
			else
			{
				textBox_hum.Text = "";
			}
		}
		// handle text box for std temp
		private void textBox_StdTemp_TextChanged(object sender, EventArgs e)
		{
			if (textBox_StdTemp.Text == ".") { textBox_StdTemp.Text = "0."; textBox_StdTemp.SelectionStart = textBox_StdTemp.Text.Length + 1; }
			string text = textBox_StdTemp.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_stdtemp = Convert.ToSingle(textBox_StdTemp.Text);		// convert text to float
				if (b_connected == true)
				{                
					vflow.CustStdCondTemp = f_stdtemp;                  // pass to calculator controller						
				}

			}
			else
			{
				textBox_StdTemp.Text = "";
			}
		}
		// handle text box for std pressure
		private void textBox_StdPres_TextChanged(object sender, EventArgs e)
		{
			if (textBox_StdPres.Text == ".") { textBox_StdPres.Text = "0."; textBox_StdPres.SelectionStart = textBox_StdPres.Text.Length + 1; }
			string text = textBox_StdPres.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_stdpres = Convert.ToSingle(textBox_StdPres.Text);			// convert text to float
				if (b_connected == true)
				{
					vflow.CustStdCondPress = f_stdpres;					// pass to calculator controller						
				}

			}
			else
			{
				textBox_StdPres.Text = "";
			}
		}
		// handle text box for coefficient 1
		private void textBox_coeff1_TextChanged(object sender, EventArgs e)
		{
			if (textBox_coeff1.Text == ".") { textBox_coeff1.Text = "0."; textBox_coeff1.SelectionStart = textBox_coeff1.Text.Length + 1; }
			string text = textBox_coeff1.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_coeff1 = Convert.ToSingle(textBox_coeff1.Text);               // save to local var
				if (b_connected == true)
				{
					// The target set follows the current equation selection, so the equation must
					// be chosen before coefficients are typed.
					if (comboBox_Equation.SelectedIndex == 0)
					{
						vflow.ClsCoefficient1 = f_coeff1;			// pass to calculator controller
					}
					else
					{
						vflow.UnvCoefficient1 = f_coeff1;			// pass to calculator controller    
					}                
				}
			}
			else
			{
				textBox_coeff1.Text = "";
			}
		}
		// handle text box for coefficient 2
		private void textBox_coeff2_TextChanged(object sender, EventArgs e)
		{
			if(textBox_coeff2.Text == ".") { textBox_coeff2.Text = "0."; textBox_coeff2.SelectionStart = textBox_coeff2.Text.Length + 1; }
			string text = textBox_coeff2.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_coeff2 = Convert.ToSingle(textBox_coeff2.Text);               // save to local var
				if(b_connected == true) 
				{
					if (comboBox_Equation.SelectedIndex == 0)
					{
						vflow.ClsCoefficient2 = f_coeff2;               // pass to calculator controller
					}
					else
					{
						vflow.UnvCoefficient2 = f_coeff2;               // pass to calculator controller    
					}
				}
			}
			else
			{
				textBox_coeff2.Text = "";
			}
		}

		// handle text box for coefficient 3
		private void textBox_coeff3_TextChanged(object sender, EventArgs e)
		{
			if (textBox_coeff3.Text == ".") { textBox_coeff3.Text = "0."; textBox_coeff3.SelectionStart = textBox_coeff3.Text.Length + 1; }
			string text = textBox_coeff3.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_coeff3 = Convert.ToSingle(textBox_coeff3.Text);               // save to local var
				if (b_connected == true)
				{
					if (comboBox_Equation.SelectedIndex == 0)
					{
						vflow.ClsCoefficient3 = f_coeff3;           // pass to calculator controller
					}
					else
					{
						vflow.UnvCoefficient3 = f_coeff3;           // pass to calculator controller    
					}					
				}
			}
			else
			{
				textBox_coeff3.Text = "";
			}
		}

		// handle text box for coefficient 4
		private void textBox_coeff4_TextChanged(object sender, EventArgs e)
		{
			if (textBox_coeff4.Text == ".") { textBox_coeff4.Text = "0."; textBox_coeff4.SelectionStart = textBox_coeff4.Text.Length + 1; }
			string text = textBox_coeff4.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_coeff4 = Convert.ToSingle(textBox_coeff4.Text);               // save to local var
				if (b_connected == true)
				{
					if (comboBox_Equation.SelectedIndex == 0)
					{
						vflow.ClsCoefficient4 = f_coeff4;           // pass to calculator controller
					}
					else
					{
						vflow.UnvCoefficient4 = f_coeff4;           // pass to calculator controller    
					}					
				}
			}
			else
			{
				textBox_coeff4.Text = "";
			}
		}

		// handle text box for coefficient 5
		private void textBox_coeff5_TextChanged(object sender, EventArgs e)
		{
			if (textBox_coeff5.Text == ".") { textBox_coeff5.Text = "0."; textBox_coeff5.SelectionStart = textBox_coeff5.Text.Length + 1; }
			string text = textBox_coeff5.Text.Trim();
			double d;
			bool success = double.TryParse(text, out d);

			if (success)
			{
				f_coeff5 = Convert.ToSingle(textBox_coeff5.Text);               // save to local var
				if (b_connected == true)
				{
					if (comboBox_Equation.SelectedIndex == 0)
					{
						vflow.ClsCoefficient5 = f_coeff5;           // pass to calculator controller
					}
					else
					{
						vflow.UnvCoefficient5 = f_coeff5;           // pass to calculator controller    
					}					
				}
			}
			else
			{
				textBox_coeff5.Text = "";
			}
		}

		// combo box diff pressure
		private void comboBox_dp_units_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexDpUnits = comboBox_dp_units.SelectedIndex;			// int selected index

			// due to enum, Units index from EEPROM is substantially different than the combo box indicies
			if (i_IndexDpUnits == 14) { i_IndexDpUnits = 28; }
			if (i_IndexDpUnits == 13) { i_IndexDpUnits = 25; }
			if (i_IndexDpUnits == 12) { i_IndexDpUnits = 19; }
			if (i_IndexDpUnits == 11) { i_IndexDpUnits = 18; }
			if (i_IndexDpUnits == 10) { i_IndexDpUnits = 16; }
			if (i_IndexDpUnits == 9)  { i_IndexDpUnits = 12; }
			if (i_IndexDpUnits == 8)  { i_IndexDpUnits = 11; }
			if (i_IndexDpUnits == 7)  { i_IndexDpUnits = 10; }
			if (i_IndexDpUnits == 6)  { i_IndexDpUnits = 9;  }
			if (i_IndexDpUnits == 5)  { i_IndexDpUnits = 8;  }
			if (i_IndexDpUnits == 4)  { i_IndexDpUnits = 7;  }

			if (b_connected == true)
			{
				vflow.PressureDif_Units = (Ralrolor.VFI.FlowCalculator.EPressureUnits)i_IndexDpUnits;	// pass to calculator controller
			}            
		}
		// combo box abs pressure
		private void comboBox_abs_units_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexAbsUnits = comboBox_abs_units.SelectedIndex;			// int selected index

			// due to enum, Units index from EEPROM is substantially different than the combo box indicies
			if (i_IndexAbsUnits == 14)  { i_IndexAbsUnits = 28; }
			if (i_IndexAbsUnits == 13)  { i_IndexAbsUnits = 25; }
			if (i_IndexAbsUnits == 12)  { i_IndexAbsUnits = 19; }
			if (i_IndexAbsUnits == 11)  { i_IndexAbsUnits = 18; }
			if (i_IndexAbsUnits == 10)  { i_IndexAbsUnits = 16; }
			if (i_IndexAbsUnits == 9)   { i_IndexAbsUnits = 12; }
			if (i_IndexAbsUnits == 8)   { i_IndexAbsUnits = 11; }
			if (i_IndexAbsUnits == 7)   { i_IndexAbsUnits = 10; }
			if (i_IndexAbsUnits == 6)   { i_IndexAbsUnits = 9; }
			if (i_IndexAbsUnits == 5)   { i_IndexAbsUnits = 8; }
			if (i_IndexAbsUnits == 4)   { i_IndexAbsUnits = 7; }

			if (b_connected == true)
			{
				vflow.PressureAbs_Units = (Ralrolor.VFI.FlowCalculator.EPressureUnits)i_IndexAbsUnits;	// pass to calculator controller
			}           
		}
		// combo box temp
		private void comboBox_temp_units_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexTempUnits = comboBox_temp_units.SelectedIndex;		// int selected index
			if (b_connected == true)
			{
				vflow.Temperature_Units = (Ralrolor.VFI.FlowCalculator.ETemperatureUnits)i_IndexTempUnits;	// pass to calculator controller
			}                        
		}

		// combo box mass flow rate units
		private void comboBox_MassFlowRateUnits_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexMassFlowRateUnits = comboBoxMassFlowRateUnits.SelectedIndex;		// int selected index
			if (b_connected == true)
			{
				vflow.FlowMass_MassUnits = (Ralrolor.VFI.FlowCalculator.EMassUnits)i_IndexMassFlowRateUnits;	// pass to calculator controller
			}            
		}

		// combo box mass flow rate time units
		private void comboBox_MassFlowRateTimeUnits_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexMassFlowRateTimeUnits = comboBox_MassFlowRateTimeUnits.SelectedIndex;		// int selected index
			if (b_connected == true)
			{
				vflow.FlowMass_TimeUnits = (Ralrolor.VFI.FlowCalculator.ETimeUnits)i_IndexMassFlowRateTimeUnits;	// pass to calculator controller
			}            
		}

		// combo box vol flow rate vol units
		private void comboBox_VolFlowRateVolUnits_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexVolFlowRateUnits = comboBox_VolFlowRateVolUnits.SelectedIndex;		// int selected index
			if (b_connected == true)
			{
				vflow.FlowVolume_VolumeUnits = (Ralrolor.VFI.FlowCalculator.EVolumeUnits)i_IndexVolFlowRateUnits;	// pass to calculator controller
			}            
		}

		// combo box vol flow rate time units
		private void comboBox_VolFlowRateTimeUnits_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexVolFlowRateTimeUnits = comboBox_VolFlowRateTimeUnits.SelectedIndex;		// int selected index
			if (b_connected == true)
			{
				vflow.FlowVolume_TimeUnits = (Ralrolor.VFI.FlowCalculator.ETimeUnits)i_IndexVolFlowRateTimeUnits;	// pass to calculator controller
			}           
		}

		// combo box vol flow rate std units
		private void comboBox_VolFlowRateStdUnits_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexVolFlowRateStdUnits = comboBox_VolFlowRateStdUnits.SelectedIndex;		// int selected index
			if (b_connected == true)
			{
				vflow.FlowVolumeStd_VolumeUnits = (Ralrolor.VFI.FlowCalculator.EVolumeUnits)i_IndexVolFlowRateStdUnits;	// pass to calculator controller
			}            
		}

		// combo box vol flow rate std time units
		private void comboBox_VolFlowRateStdTimeUnits_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexVolFlowRateStdTimeUnits = comboBox_VolFlowRateStdTimeUnits.SelectedIndex;		// int selected index
			if (b_connected == true)
			{
				vflow.FlowVolumeStd_TimeUnits = (Ralrolor.VFI.FlowCalculator.ETimeUnits)i_IndexVolFlowRateStdTimeUnits;	// pass to calculator controller
			}            
		}

		// combo box standard conditions choice
		private void comboBox_StdCond_SelectionChanged(object sender, EventArgs e)
		{
			// 1 = DEFAULT STANDARD CONDITIONS
			if (comboBox_StdCond.SelectedIndex == 1)
			{
				b_StdCondEnable = false;
				textBox_StdTemp.IsEnabled = false;
				textBox_StdPres.IsEnabled = false;
				// set textbox to default values
				f_stdpres = 14.696f;
				f_stdtemp = 70;
				textBox_StdPres.Text = f_stdpres.ToString("0.#####E+0");
				textBox_StdTemp.Text = f_stdtemp.ToString("0.#####E+0");
			}
			// 0 = CUSTOM STANDARD CONDITIONS
			else
			{
				b_StdCondEnable = true;
				textBox_StdTemp.IsEnabled = true;
				textBox_StdPres.IsEnabled = true;
			}

			// only send if connected
			if (b_connected == true)
			{
				// Only the enable flag is sent here. The custom values reach vflow from the text
				// box handlers or from OnClickCalculate.
				vflow.CustStdCondEnable = b_StdCondEnable;
			}
			
		}

		// combo box equation
		private void comboBox_Equation_SelectionChanged(object sender, EventArgs e)
		{
			i_IndexEquation = comboBox_Equation.SelectedIndex;          // int selected index
			if (b_connected == true)
			{
				vflow.Equation = (Ralrolor.VFI.FlowCalculator.EEquation)i_IndexEquation;	// pass to calculator controller

				// update to reflect the correct default coefficient values

				// if classical (index = 0)
				if (i_IndexEquation == 0)
				{                
					if (vflow.ClsCoefficient1 != 0.0f)
					{
						textBox_coeff1.Text = vflow.ClsCoefficient1.ToString("0.#####E+0");
					}
					else { textBox_coeff1.Text = ""; }

					if (vflow.ClsCoefficient2 != 0.0f)
					{
						textBox_coeff2.Text = vflow.ClsCoefficient2.ToString("0.#####E+0");
					}
					else { textBox_coeff2.Text = ""; }

					if (vflow.ClsCoefficient3 != 0.0f) 
					{
						textBox_coeff3.Text = vflow.ClsCoefficient3.ToString("0.#####E+0");
					}
					else { textBox_coeff3.Text = ""; }

					if (vflow.ClsCoefficient4 != 0.0f) 
					{
						textBox_coeff4.Text = vflow.ClsCoefficient4.ToString("0.#####E+0"); 
					}
					else { textBox_coeff4.Text = ""; }

					if (vflow.ClsCoefficient5 != 0.0f)
					{
						textBox_coeff5.Text = vflow.ClsCoefficient5.ToString("0.#####E+0");
					}
					else { textBox_coeff5.Text = ""; }
				}
				// if universal
				else
				{
					if (vflow.UnvCoefficient1 != 0.0f)
					{
						textBox_coeff1.Text = vflow.UnvCoefficient1.ToString("0.#####E+0");
					}
					else { textBox_coeff1.Text = ""; }

					if (vflow.UnvCoefficient2 != 0.0f)
					{
						textBox_coeff2.Text = vflow.UnvCoefficient2.ToString("0.#####E+0");
					}
					else { textBox_coeff2.Text = ""; }

					if(vflow.UnvCoefficient3 != 0.0f)
					{
						textBox_coeff3.Text = vflow.UnvCoefficient3.ToString("0.#####E+0");
					}
					else { textBox_coeff3.Text = ""; }
					
					if(vflow.UnvCoefficient4 != 0.0f)
					{
						textBox_coeff4.Text = vflow.UnvCoefficient4.ToString("0.#####E+0");
					}
					else { textBox_coeff4.Text = ""; }
					
					if (vflow.UnvCoefficient5 != 0.0f)
					{
						textBox_coeff5.Text = vflow.UnvCoefficient5.ToString("0.#####E+0");
					}
					else { textBox_coeff5.Text = ""; }
				}
			}        
		}

	}
}
