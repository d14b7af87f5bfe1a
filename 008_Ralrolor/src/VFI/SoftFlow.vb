Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.IO
Imports System.Security
Imports System.Runtime.InteropServices

Namespace VFI
Partial Friend Class SoftFlow

    Private Temp1 As Single
    Private Temp2 As Single
    Private Temp3 As Single
    Private Temp4 As Single
    Private GasEquTempR As Single

    Public LowerBound As Integer
    Public UpperBound As Integer
    Public FluidLstIndex As Integer

    Public b_NatGasSelected As Boolean

    Public Const LFE_INFO As Integer = 1
    Public Const UNITS_INFO As Integer = 2
    Public Const FLUID_INFO As Integer = 3
    Public Const REMOTEDEV_INFO As Integer = 4
    Public Const OTHER_GASES As Integer = 8

    Public Fluidinfo As FileFluidData
    Public LFEinfo As FileLFEdata
    Public InputLFEData As FileLFEdata
    Public Unitsinfo As FileUnitsData
    Public NGGasinfo() As FileUserGasSelections

    ' Global record length variable
    Dim RecordLen As Integer ' Holds length of Random Access file, in bytes.

    ' Globals
    Dim File As Integer '   Active slot


    ' Used in Heat Flux calculations
    Private Term1 As Single
    Private Term2 As Single
    Private Term3 As Single
    Private Term4 As Single
    Private Term5 As Single
    Private Term6 As Single
    Private K1 As Single
    Private K2 As Single


    Public Const DP_NODE As Integer = 1
    Public Const AP_NODE As Integer = 2
    Public Const RH_NODE As Integer = 3
    Public Const TMP_NODE As Integer = 4

    Public Const LF_ACTUALVOL As Integer = 1
    Public Const LF_STDVOL As Integer = 2
    Public Const LF_MASSFLOW As Integer = 3
    Public Const LF_SCALEDSTDVOL As Integer = 4
    Public Const LF_ABSPRESS As Integer = 5
    Public Const LF_DIFFPRESS As Integer = 6
    Public Const LF_HUMIDITY As Integer = 7
    Public Const LF_TEMP As Integer = 8

    Public Const LF_TIMESTAMP As Integer = 9
    Public Const LF_COMMENT As Integer = 10

    '============================================================================
    '               Help Constants
    '============================================================================

    Public Const MAX_PATH As Integer = 260

    Public Const APP_HELP_CONTENTS As Integer = 512

    '============================================================================
    '               Diagnostic Help Constants
    '============================================================================

    Public Const DIAGHELP_CONTENTS As Integer = &H10


    '==============================================


    Public Const SCROLL_OFFSET As Integer = 32727
    Public Const MAX_QA_PRESSURES As Integer = 13
    Public Const MAX_QA_LOCATIONS As Integer = 24

    '=================================================================================
    '               Temperature conversion  constants
    '=================================================================================
    Public Const DEGREE_F2R As Double = 459.67
    ''' <summary>
    ''' Offsets to absolute scales. Add DEGREE_F2R to °F for °R, so 70 °F becomes 529.67 °R. Add
    ''' DEGREE_C2K to °C for K, so 20 °C becomes 293.15 K.
    ''' </summary>
    Public Const DEGREE_C2K As Double = 273.15

    Public AppendFile As Boolean


    Public AquiringData As Boolean '  Program running state variable.

    Public CommTimeOut As Boolean

    Public Cal4To20ScreenUp As Boolean

    Public CurrentAddress As Integer

    Public DataAcqStatus As Integer '  DataAcqStatus holds state of data acquisition.
    Public DataAcqAddress As Integer

    Public DecimalPlaces As Integer
    Public DisplayFP As Integer
    Public LogDataFormat As Integer
    Public LogDecimal As Integer
    Public EngineeringUnits As Integer

    Public ErrorStatusFlag As Integer
    Public LastAddress As Integer
    Public ModData As Integer
    Public RetryCount As Integer
    Public ScrollBarValue As Integer '  Holds new value from API


    Public SettingNewSlaveAddress As Boolean

    Public SlaveAddressFlag As Integer


    Public TempLong As Long
    Public ConversionFactor As Single

    Public TempFloat As Single
    Public CommMonitorCurrentPathAndFile As String
    Public FileName As String '  Variable to hold name of config file.
    Public ViewerName As String  ' Name of Viewer to Load (optionally set in Config file).


    '*******************************Public String variables*********************************
    Public SlaveAddressHigh As String
    Public SlaveAddressLow As String
    Public SlaveFunction As String
    Public SerialModData As String
    Public DataSent As String
    Public DataReceived As String
    Public NewSlaveAddress As String
    Public SerialNumber As String


    '******************************** Command constants ***********************************

    Public Const LbperFtToKgperM As Single = 16.01846


    Public Const regSLAVE As String = "00000001"
    Public Const regPRESSURE As String = "002F0002"
    Public Const regENG_UNIT As String = "00020001"
    Public Const regDAMP_RATE As String = "00030001"
    Public Const regFACTORY_ZERO As String = "00040002"
    Public Const regUSER_ZERO As String = "00060002"
    Public Const reg4MA_PRESS As String = "00080002"
    Public Const reg20MA_PRESS As String = "000A0002"
    Public Const regSENSOR_ID As String = "00230006"
    Public Const regVERSION As String = "00290002"
    Public Const regFULLSCALE As String = "00210002"
    Public Const regCOEFFICIENTS As String = "000C0014"
    Public Const reg4MA_D2A As String = "002B0002"
    Public Const reg20MA_D2A As String = "002D0002"

    Public Const regHOLD As String = "00010001"

    '*========== Communication Constants ==================================================
    '  Status Flag Values:
    Public Const STOP_ACQUIRING As Integer = 0
    ''' <summary>
    ''' The base states 0 to 3 fit in the low two bits. SUSPENDED (4) and AUTO_AQUIRE (8) are higher
    ''' single bits, so they never overlap those states or each other.
    ''' </summary>
    Public Const START_ACQUIRING As Integer = 1
    Public Const SHUTTING_DOWN As Integer = 2
    Public Const SUSPENDED As Integer = 4  ' Must be a power of 2
    Public Const AUTO_AQUIRE As Integer = 8 ' Must be a power of 2
    Public Const COMMAND_SENT As Integer = 3

    '*** User Define Constants
    Public Const FP_NORMAL As Integer = 0
    Public Const FP_EXP As Integer = 1
    Public Const FP_FIXPNT As Integer = 2

    Public Const TX_TIMEOUT As Integer = 2000
    Public Const SmTxWRITE As String = "10" ' 10 Hex
    Public Const SmTxWrtMULTIPLE As String = "3D"
    Public Const SmTxREAD As String = "03" ' 5-03 Hex

    Public Const MBfcREADRegs As String = "03"
    Public Const MBfcREADID As String = "11"

    '  Parameter select constants:
    Public Const mdNO_REGISTER As Integer = 0
    Public Const mdSLAVEADD As Integer = 1
    Public Const mdPRESSURE As Integer = 2
    Public Const mdENGUNITS As Integer = 3
    Public Const mdDAMPRATE As Integer = 4
    Public Const mdFACTORYZERO As Integer = 5
    Public Const mdUSERZERO As Integer = 6
    Public Const md4TO20PRESSMIN As Integer = 7
    Public Const md4TO20PRESSMAX As Integer = 8
    Public Const mdSENSORID As Integer = 9
    Public Const mdVERSION As Integer = 10
    Public Const mdFULLSCALE As Integer = 11
    Public Const mdCOEFFICIENTS As Integer = 12
    Public Const md4MAOUTPUT As Integer = 13
    Public Const md20MAOUTPUT As Integer = 14
    Public Const mdFORCED2A As Integer = 15

    Public Const mdHOLDREG As Integer = 20

    Public Const mdRLDDATA As Integer = 102
    Public Const mdRLSENSORID As Integer = 103
    Public Const mdRLTUNITS As Integer = 104 ' Rate calib readings Temp UNITs
    Public Const mdRLHUNITS As Integer = 105 ' Rate calib reading - Humidity units 
    Public Const mdRLTRES As Integer = 106

    'Persistance Constants
    Public Const ITMSTYPE As String = "ITMS"
    Public Const IAMSTYPE As String = "IAMS"
    Public Const ITMSRESTYPE As String = "ITMSRES"

    Public Const RH_0to1VdcRange As Integer = 5
    Public Const RH_0to5VdcRange As Integer = 7
    Public Const RH_4to20maRange As Integer = 15

    Public Const Temp_DegFUnits As Integer = 0

    Public Const SLAVE_ADDRESS_INVALID As Integer = 0
    ''' <summary>
    ''' -1 and 0 are the numeric values of True and False in Visual Basic.
    ''' </summary>
    Public Const SLAVE_ADDRESS_VALID As Integer = -1
    ''' <summary>
    ''' The codes other than ADDRESS_OK are distinct bits (1, 2, 4), so they can be combined and
    ''' tested separately.
    ''' </summary>
    Public Const ADDRESS_OK As Integer = 0
    Public Const ADDRESS_OUT_OF_RANGE As Integer = 1
    Public Const NO_SLAVE_ADDRESS As Integer = 2
    Public Const ADDRESS_EXCLUDED As Integer = 4

    Public Const eguPSI As Integer = 0
    Public Const eguINWC20C As Integer = 1
    Public Const eguINWC60F As Integer = 2
    Public Const eguINWC4C As Integer = 3
    Public Const eguKGCM2 As Integer = 4
    Public Const eguKPA As Integer = 5
    Public Const eguMBAR As Integer = 6
    Public Const eguBAR As Integer = 7
    Public Const eguCMWC20C As Integer = 8
    Public Const eguINHG As Integer = 9
    Public Const eguMMHG As Integer = 10
    'Error Constants
    Public Const errNO_ERROR As Integer = 0
    ''' <summary>
    ''' Each error code is a distinct bit from 1 to 8192, so several errors fit together in one
    ''' Integer and can be told apart with And. For example, 4 + 64 = 68 means a timeout and a bad
    ''' checksum. errNO_ERROR is 0, with no bits set.
    ''' </summary>
    Public Const errCOMM_NOT_OPEN As Integer = 1
    Public Const errCOMM_SETTINGS As Integer = 2
    Public Const errCOMM_TIMEOUT As Integer = 4
    Public Const errCOMM_BAD_FUNCTION_CODE As Integer = 8
    Public Const errADDRESS_ERR As Integer = 16
    Public Const errNO_REG_SELECT As Integer = 32
    Public Const errBAD_CHECKSUM As Integer = 64
    Public Const errBAD_HEX As Integer = 128
    Public Const errOUT_OF_RANGE As Integer = 256
    Public Const errADD_EXCLUDED As Integer = 512
    Public Const errMSG_LENGTH As Integer = 1024
    Public Const errFLOATING_PT As Integer = 2048
    Public Const errLONG_NUMBER As Integer = 4096
    Public Const errCOMM_ZERO_BAD_RANGE As Integer = 8192
    ''' <summary>
    ''' Colour values are in BGR order: the low byte is red and the high byte is blue. So
    ''' &amp;HFF0000 is pure blue, &amp;HC0 is a dark red, and &amp;HFFFF (red plus green) is
    ''' yellow.
    ''' </summary>
    Public Const BLUE As Integer = &HFF0000
    Public Const LIGHT_BLUE As Integer = &HFF8080
    Public Const BLACK As Long = &H0
    Public Const RED As Long = &HC0
    Public Const YELLOW As Long = &HFFFF&

    '  Global constants
    Public Const WHITE As Integer = &HFFFFFF
    Public Const CYAN As Integer = &HFFFF80

    ' Character display constants:
    Public Const WARNING_COLOR As Long = &HFFFF
    ' Help Constants
    Public Const HELP_CONTEXT As Integer = &H1
    Public Const HELP_QUIT As Integer = &H2
    Public Const HELP_INDEX As Integer = &H3
    ''' <summary>
    ''' HELP_CONTENTS equals HELP_INDEX (3), and HELP_SETCONTENTS equals HELP_SETINDEX (5). A Select
    ''' Case on these values cannot tell either pair apart.
    ''' </summary>
    Public Const HELP_CONTENTS As Integer = &H3
    Public Const HELP_HELPONHELP As Integer = &H4
    Public Const HELP_SETINDEX As Integer = &H5
    Public Const HELP_SETCONTENTS As Integer = &H5
    Public Const HELP_CONTEXTPOPUP As Integer = &H8
    Public Const HELP_FORCEFILE As Integer = &H9
    Public Const HELP_KEY As Integer = &H101
    Public Const HELP_COMMAND As Integer = &H102
    Public Const HELP_PARTIALKEY As Integer = &H105
    Public Const HELP_MULTIKEY As Integer = &H201
    Public Const HELP_SETWINPOS As Integer = &H203
    Public Const HELP_CONTEXTMENU As Integer = &HA
    Public Const HELP_FINDER As Integer = &HB
    Public Const HELP_WM_HELP As Integer = &HC
    Public Const HELP_SETPOPUP_POS As Integer = &HD
    Public Const HELP_TCARD As Integer = &H8000
    Public Const HELP_TCARD_DATA As Integer = &H10
    Public Const HELP_TCARD_OTHER_CALLER As Integer = &H11
    '============================================================================
    '               Internal Error Values
    '============================================================================
    Public Const IDH_NO_HELP As Integer = 28440
    Public Const IDH_MISSING_CONTEXT As Integer = 28441 ' Control doesn't have topic  (95+ only)
    Public Const IDH_GENERIC_HELP_BUTTON As Integer = 28442 ' Calls Help_Form topic
    Public Const IDH_OK As Integer = 28443
    Public Const IDH_CANCEL As Integer = 28444
    Public Const IDH_HELP As Integer = 28445
    '=================================================================
    '  Error Flags declared here
    Public Const NoRcvError As Integer = 0
    Public Const RcvError As Integer = 1
    Public Const ClearError As Integer = 2

    '==================================================


    Public Declare Function GetShortPathName Lib "Kernel32" Alias "GetShortPathNameA" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Long) As Long
    Public Declare Function GetWindowsDirectoryA Lib "Kernel32" (ByVal lpBuffer As String, ByVal nSize As Long) As Long


    '==================================================

    Public Declare Function WinHelp Lib "user32" Alias "WinHelpA" (ByVal hWnd As Long, ByVal lpHelpFile As String, ByVal wCommand As Long, ByVal dwData As Long) As Long


    '*************************************** Programmable Flow Calculation stuff ********************************************
    Public Const conDPCutOff As Double = 0.0

    Public Const conStdVisc As Single = 181.8718
    ''' <summary>
    ''' Default base conditions, used by Calculate when BaseCond is 0. conStdTempF of 70 °F is
    ''' 529.67 °R.
    ''' </summary>
    Public Const conStdPress As Single = 14.696
    Public Const conStdTempF As Single = 70
    Public Const conStdRH As Single = 0.0

    '******** Scaled Flows *******
    '********** Pressure Units **********************
    Public Const dpunits_mbar As String = "mbar"
    Public Const dpunits_kpa As String = "kpa"
    Public Const dpunits_psi As String = "PSI"
    Public Const dpunits_inHg As String = "inHg"
    Public Const dpunits_mmHg As String = "mmHg"
    Public Const dpunits_cmHg As String = "cmHg"
    Public Const dpunits_inH2O As String = "inH2O"
    Public Const dpunits_mmH2O As String = "mmH2O"
    Public Const dpunits_cmH2O As String = "cmH2O"

    '****************************** Coefficient Units ********************
    Public Const Coeffunits_liters As String = "liters"
    Public Const Coeffunits_cuMeter As String = "cuMeter"
    Public Const Coeffunits_cc As String = "cc"
    Public Const Coeffunits_cuFt As String = "cuFt"

    '*************** Beginning of Gas Library ********************
    Public Const Air As Integer = 0
    Public Const NaturalGas As Integer = 1
    Public Const Argon As Integer = 2
    Public Const CO2 As Integer = 3
    Public Const Helium As Integer = 4
    Public Const Hydrogen As Integer = 5
    Public Const Nitrogen As Integer = 6
    Public Const Oxygen As Integer = 7
    Public Const GasMix As Integer = 8
    Public Const Methane As Integer = 9
    Public Const Ethylene As Integer = 10
    Public Const Propane As Integer = 11
    Public Const Sulfur_Dioxide As Integer = 12

    Public Const AirMoleWt As Single = 28.9644

    '*************** End of Gas Library ********************

    Public b_OnLine As Boolean
    Public AssistantIsRunning As Boolean
    Public glb_bCloseRequested As Boolean

    ' Flag to indicate that Scan process is Active.
    Public bScanActive As Boolean

    Public glb_SuppressHeader As Boolean
    Public glb_AddDate2TimeStamp As Boolean
    Public glb_LogEntryComment As Boolean
    Public glb_NoComment As Boolean
    Public glb_UserBaseCondition As Boolean
    Public PerformMixRangeCheck As Boolean
    Public DoDensityRangeCheck As Boolean
    Public PerformBaroRangeCheck As Boolean
    Public UsingGaugeSensor As Boolean
    Public ProcessNodeAlarms As Boolean
    Public glb_FlowPrecision As Integer
    Public glb_MassFlowPrecision As Integer
    Public glb_MaxLogRecords As Long
    Public glb_TDegF As Single
    Public glb_RH As Single
    Public glb_UnitCode As Integer
    Public glb_TmpResolution As Integer  ' Added for Temperature Resolution Change betw. Qs 6.L and 7

    Public glb_DPValue_UserUnits As Single
    Public glb_APValue_UserUnits As Single
    Public glb_TDeg_UserUnits As Single

    Public glb_DPValue As Single
    Public glb_APValue As Single
    Public glb_BaroValue As Single
    Public glb_StdZRatio As Single
    Public APSubValue As Single

    Public glb_bModbusBusy As Single
    Public glb_bZeroReq As Single
    Public glb_BaroUnits As String
    Public glb_DensityUnits As String
    Public glb_ViscUnits As String
    Public glb_LogFileName As String
    Public glb_LogFileExt As String
    Public glb_ConfigFileName As String
    Public glb_bDataChange As Boolean
    Public glb_OldSampleUnits As Integer
    Public glb_SampleTime As Single

    Public glb_FluidData As FluidData
    Public InputAccTubeData As AccTubeDataRecord

    '*************** Begin Stuff for Programmable Flow
    Public glb_sDPCutOff As Single
    Public glb_sStdTemp As Single
    Public glb_sStdPress As Single
    Public glb_sViscFlow As Single
    Public glb_sVisc_Std As Single
    Public glb_sViscWet As Single
    Public glb_IndividualeTimeStamp
    Public glb_sACFM As Single
    Public glb_sSCFM As Single
    Public glb_sMassFlow As Single
    Public glb_sVolumeFlow As Single
    Public glb_sCorrVolFlow As Single
    Public glb_CFMcurve As Single
    Public glb_sVolFlowFactored As Single
    Public glb_ZFactor As Single
    Public glb_strTimeBaseUnits As String
    Public glb_strVolFlowUnits As String
    Public glb_strCorrVFlowUnits As String
    Public glb_strdPUnits As String
    Public glb_strPressUnits As String
    Public glb_BaroPressUnits As String
    Public glb_strTemperatureUnits As String
    Public glb_MassFlowUnits As String
    Public glb_strdPTref As String
    Public glb_strAPTref As String

    ' flow constant not declared in any form
    Public glb_sRHDensCorr As Single
    '**************  End Stuff for programmable Flow
    '
    Public glb_sRHViscCorr As Single
    Public glb_sDensity_Flowing As Single

    Public glb_FieldDelimter As String
    Public ByteCountIn As Integer
    Public ByteCountOut As Integer

    'All Comm stuff
    Public RetryForColon As Integer
    Public GotColon As Boolean

    Public Const MaxAddress As Integer = 20


    Public glb_bFlowUpdateFlag As Boolean

    Public intSWState As Integer

    ' Are Units entered - Not currently used
    Public bUnitsEntered As Boolean
    Public bPEEntered As Boolean

    ' Has File Type been selected
    Public bFTypeEntered As Boolean

    ' Flag to indicate that Code is currently scanning the bus
    '   used for delay.
    Public Const NotScanning As Integer = 0
    Public Const Scanning As Integer = 1


    ' flag to indicate form activity

    '   Each control is associated with a specific window
    Public bFlowDspForm_flag As Boolean
    Public bUnitsSUForm_flag As Boolean
    Public bPriElemForm_flag As Boolean
    Public bFluidDataForm_flag As Boolean
    Public bLogSelectForm_flag As Boolean
    Public LogFileAppend As Boolean ' Flag used for Configuration import

    Public SystemBusDevices As Integer
    Public glb_FileErrorFlag As Integer

    Public ConvertedSensorData As ConvSensorData
    Public stOutMessage As String
    '   Data formats for import/export files:

    Public logfile As Integer
    Public PlotId As Integer
    Public PlotRange As Single
    '******************************** Log file items *********************************
    Public LoggingActive As Boolean
    Public LogRecordCount As Integer
    Public LogSampleCount As Integer
    Public glb_intLogMax As Integer
    Public glb_LogFormOpened As Boolean
    Public bPlotOn As Boolean

    '******************************* Moved from UnivFluidForm Declarations ************************************
    Public Const MaxGasComponents As Integer = 40 ' 40 component Mixes
    Public GasMoleWt() As MoleWtRecord
    Public ActiveGasArray As GasData
    Public ViscCoeff() As GasData      ' Dynamc visc coefficient table. Dim as 25 Mix for now
    Public GasMixtureProperties As CustomGas ' Container for GasMixt properties

    '
    Public CurrentGasList() As String

    'DENSITY
    Public Denslbft3 As Single

    '************************ End ************************************************************************
    Public useMBWR As Boolean
    Public useBWR As Boolean

    ''' <summary>
    ''' Multiply psi by this for inches of water at 4 °C: 0.5 psi gives about 13.84 inH2O.
    ''' </summary>
    Public Const conPSI_2_INWC4C As Single = 27.6807

    Public Const molarmassPar As Integer = 1
    Public Const energyPar As Integer = 2
    Public Const sizePar As Integer = 3
    Public Const orientPar As Integer = 4
    Public Const quadPar As Integer = 5
    Public Const hightempPar As Integer = 6
    Public Const dipolePar As Integer = 7
    Public Const associationPar As Integer = 8

    '************  Subscripts into EOS State Parameter Tables **************
    Public Const aSubn As Integer = 1
    Public Const bSubn As Integer = 2
    Public Const cSubn As Integer = 3
    Public Const kSubn As Integer = 4
    Public Const uSubn As Integer = 5
    Public Const gSubn As Integer = 6
    Public Const qSubn As Integer = 7
    Public Const fSubn As Integer = 8
    Public Const sSubn As Integer = 9
    Public Const wSubn As Integer = 10

    Public Const Esubij As Integer = 1
    Public Const Usubij As Integer = 2
    Public Const Ksubij As Integer = 3
    Public Const Gsubij As Integer = 4
    '************ MBWR constant 
    '   Subscripts into CoeffArray for MBWR.
    Public Const ArgonMBWR As Integer = 1
    Public Const EthyleneMBWR As Integer = 2
    Public Const HydrogenMBWR As Integer = 3
    Public Const MethaneMBWR As Integer = 4
    Public Const NitrogenMBWR As Integer = 5
    Public Const OxygenMBWR As Integer = 6
    Public Const HeliumMBWR As Integer = 7
    Public Const GammaConst As Integer = 33
    Public Const Weight As Integer = 34
    Public BWRentry As BWRcoeffStruct
    Public MBWRentry As MBWRcoeffStruct

    'BWR' declarations
    Public Const CO2BWR As Integer = 1
    Public Const PropaneBWR As Integer = 2
    Public Const SulfurDioxideBWR As Integer = 3
    Public Const NitrogenBWR As Integer = 4

    ' Add This to Non-Register functions.
    ' LFE & Other Non-Register constants change here!
    Public Property Coefficient1() As Single
        Set(ByVal Value As Single)
            ' Store to UNIVERSAL Flow data record
            InputLFEData.InputClassCoeff(0) = Value
            ' Both coefficient arrays get the same value, but the getter reads only
            ' InputClassCoeff. A later write to InputUnivCoeff alone will not show through
            ' Coefficient1. Coefficient1 to Coefficient5 use indexes 0 to 4, so both arrays need
            ' at least five elements before any of these setters runs.
            InputLFEData.InputUnivCoeff(0) = Value
        End Set

        Get
            Coefficient1 = InputLFEData.InputClassCoeff(0)
        End Get
    End Property

    Public Property Coefficient2() As Single
        Set(ByVal Value As Single)
            ' Store to UNIVERSAL Flow data record
            InputLFEData.InputClassCoeff(1) = Value
            InputLFEData.InputUnivCoeff(1) = Value
        End Set

        Get
            Coefficient2 = InputLFEData.InputClassCoeff(1)
        End Get
    End Property

    Public Property Coefficient3() As Single
        Set(ByVal Value As Single)
            ' Store to UNIVERSAL Flow data record
            InputLFEData.InputClassCoeff(2) = Value
            InputLFEData.InputUnivCoeff(2) = Value
        End Set

        Get
            Coefficient3 = InputLFEData.InputClassCoeff(2)
        End Get
    End Property


    Public Property Coefficient4() As Single
        Set(ByVal Value As Single)
            ' Store to UNIVERSAL Flow data record
            InputLFEData.InputClassCoeff(3) = Value
            InputLFEData.InputUnivCoeff(3) = Value
        End Set

        Get
            Coefficient4 = InputLFEData.InputClassCoeff(3)
        End Get
    End Property

    Public Property Coefficient5() As Single
        Set(ByVal Value As Single)
            ' Store to UNIVERSAL Flow data record
            InputLFEData.InputClassCoeff(4) = Value
            InputLFEData.InputUnivCoeff(4) = Value
        End Set

        Get
            Coefficient5 = InputLFEData.InputClassCoeff(4)
        End Get
    End Property

    Public Property Equation() As String
        Set(ByVal Value As String)
            ' Save in local array based on input class
            InputLFEData.FlowCalcEqu = Value
        End Set

        Get
            Equation = InputLFEData.FlowCalcEqu
        End Get
    End Property

    ' LFE & Other Non-Register constants change here!

    Public Property CustStdCondEnable() As Boolean
        Set(ByVal Value As Boolean)

            ' Stored as 1 or 0 in BaseCond. The getter reports True only for 1, while Calculate
            ' treats any non-zero BaseCond as custom conditions.
            If Value = True Then
                InputLFEData.BaseCond = 1
            Else
                InputLFEData.BaseCond = 0
            End If
        End Set

        Get
            If InputLFEData.BaseCond = 1 Then
                CustStdCondEnable = True
            Else
                CustStdCondEnable = False

            End If
        End Get
    End Property

    Public Property CustStdCondTemp() As Single
        Set(ByVal Value As Single)
            ' Shares LFEFlowT with the record. A value written here becomes the base temperature
            ' only while BaseCond is non-zero, and Calculate uses it unconverted. CustStdCondPress
            ' works the same way with LFEFlowP.
            InputLFEData.LFEFlowT = Value
        End Set
        Get
            CustStdCondTemp = InputLFEData.LFEFlowT

        End Get

    End Property

    Public Property CustStdCondPress() As Single
        Set(ByVal Value As Single)
            InputLFEData.LFEFlowP = Value
        End Set
        Get
            CustStdCondPress = InputLFEData.LFEFlowP
        End Get
    End Property

    Public Property FlowVolume_VolumeUnits() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.VolFlowUnits = Value

            ' The text joins these volume units with the stored time units. It is only complete
            ' once both VolFlowUnits and VolFlowTime hold the intended values, and setting them in
            ' either order gives the same final text. The standard-volume and mass-flow pairs
            ' below follow the same rule.
            glb_strVolFlowUnits = ConvertVolFlowUnitsToText(Unitsinfo.VolFlowUnits) & ConvertFlowTimeToText(Unitsinfo.VolFlowTime)
        End Set


        Get
            FlowVolume_VolumeUnits = Unitsinfo.VolFlowUnits
        End Get
    End Property

    Public Property FlowVolume_TimeUnits() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.VolFlowTime = Value
            ' The Flow Units string below is set here.  Later when doing a log it will be accessed to conmbine with the appropriate log time
            glb_strVolFlowUnits = ConvertVolFlowUnitsToText(Unitsinfo.VolFlowUnits) & ConvertFlowTimeToText(Unitsinfo.VolFlowTime)
        End Set


        Get
            FlowVolume_TimeUnits = Unitsinfo.VolFlowTime
        End Get
    End Property

    Public Property FlowVolumeStd_VolumeUnits() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.CorrVFlowUnits = Value
            ' The Flow Units string below is set here.  Later when doing a log it will be accessed to conmbine with the appropriate log time
            glb_strCorrVFlowUnits = ConvertVolFlowUnitsToText(Unitsinfo.CorrVFlowUnits) & ConvertFlowTimeToText(Unitsinfo.CorrVolFlowTime)
        End Set

        Get
            FlowVolumeStd_VolumeUnits = Unitsinfo.CorrVFlowUnits
        End Get
    End Property

    Public Property FlowVolumeStd_TimeUnits() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.CorrVolFlowTime = Value
            ' The Flow Units string below is set here.  Later when doing a log it will be accessed to conmbine with the appropriate log time
            glb_strCorrVFlowUnits = ConvertVolFlowUnitsToText(Unitsinfo.CorrVFlowUnits) & ConvertFlowTimeToText(Unitsinfo.CorrVolFlowTime)
        End Set


        Get
            FlowVolumeStd_TimeUnits = Unitsinfo.CorrVolFlowTime
        End Get
    End Property

    Public Property FlowMass_MassUnits() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.MassFlowUnits = Value
            ' The Flow Units string below is set here.  Later when doing a log it will be accessed to conmbine with the appropriate log time
            glb_MassFlowUnits = ConvertMassFlowUnitsToText(Unitsinfo.MassFlowUnits) & ConvertFlowTimeToText(Unitsinfo.MassFlowTime)
        End Set


        Get
            FlowMass_MassUnits = Unitsinfo.MassFlowUnits
        End Get
    End Property

    Public Property FlowMass_TimeUnits() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.MassFlowTime = Value
            ' The Flow Units string below is set here.  Later when doing a log it will be accessed to conmbine with the appropriate log time
            glb_MassFlowUnits = ConvertMassFlowUnitsToText(Unitsinfo.MassFlowUnits) & ConvertFlowTimeToText(Unitsinfo.MassFlowTime)
        End Set


        Get
            FlowMass_TimeUnits = Unitsinfo.MassFlowTime
        End Get
    End Property

    Public Property PressureAbs_Units() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task
            Unitsinfo.PressUnits = Value
            ' The reference text is rebuilt from the stored APTref on every set. Setting
            ' PressureAbs_Units and PressureAbs_UnitsTempRef in either order ends with the same
            ' string.
            glb_strAPTref = ConvertTRefToText(Unitsinfo.APTref)

            ' glb_strPressUnits is the text Calculate passes to ConvertPressureUnits with "PSIA".
            ' Changing how this text is built changes what Calculate looks up. The factor must
            ' turn one user unit into psia, because Calculate multiplies by it; a factor of about
            ' 0.145 turns 101.325 kPa into 14.696.
            glb_strPressUnits = TrefAppend(ConvertAbsPressUnitsToText(Unitsinfo.PressUnits), glb_strAPTref)
        End Set


        Get
            PressureAbs_Units = Unitsinfo.PressUnits
        End Get
    End Property

    Public Property PressureAbs_UnitsTempRef() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.APTref = Value
            glb_strAPTref = ConvertTRefToText(Unitsinfo.APTref)
            glb_strPressUnits = TrefAppend(ConvertAbsPressUnitsToText(Unitsinfo.PressUnits), glb_strAPTref)
        End Set


        Get
            PressureAbs_UnitsTempRef = Unitsinfo.APTref
        End Get
    End Property

    Public Property PressureDif_Units() As Integer
        Set(ByVal Value As Integer)

            ' This property is written to at the begining of each task fo
            Unitsinfo.dPressUnits = Value

            ' The temp Reference string below is set here up.  Later when doing a log it will be accessed to conmbine with the appropriate log time
            glb_strdPTref = ConvertTRefToText(Unitsinfo.dPTref)
            ' glb_strdPUnits is the text Calculate converts to "INH2O@4C". Both the dP units and
            ' their temperature reference must be set before Calculate, or the conversion uses
            ' whatever text was built last.
            glb_strdPUnits = TrefAppend(ConvertDpPressUnitsToText(Unitsinfo.dPressUnits), glb_strdPTref)
        End Set


        Get
            PressureDif_Units = Unitsinfo.dPressUnits
        End Get
    End Property

    Public Property PressureDif_UnitsTempRef() As Integer
        Set(ByVal Value As Integer)

            ' This property is written to at the beginning of each task for 
            Unitsinfo.dPTref = Value

            ' The temp Reference string below is set here up.  Later when doing a log it will be accessed to conmbine with the appropriate log time
            glb_strdPTref = ConvertTRefToText(Unitsinfo.dPTref)
            glb_strdPUnits = TrefAppend(ConvertDpPressUnitsToText(Unitsinfo.dPressUnits), glb_strdPTref)

        End Set

        Get
            PressureDif_UnitsTempRef = Unitsinfo.dPTref

        End Get
    End Property

    '  Temperature Although Temperature Units are stored in the Unitsinfo it is not needed for flow calculaitons
    '  When programmed it must be stored here.
    Public Property Temperature_Units() As Integer
        Set(ByVal Value As Integer)
            ' This property is written to at the begining of each task for 
            Unitsinfo.TemperatureUnits = Value
            glb_strTemperatureUnits = ConvertTempUnitsToText(Unitsinfo.TemperatureUnits)

        End Set

        Get
            Temperature_Units = Unitsinfo.TemperatureUnits
        End Get
    End Property

    ''' <summary>Fluid codes for Fluid, as ConvertFluidTypeToText numbers them.</summary>
    Public Enum EFluid
        FLUID_AIR = 0
    End Enum

    Public Property Fluid() As Integer
        Set(ByVal Value As Integer)
            Fluidinfo.Type = Value
            ' glb_FluidData carries the same code as Fluidinfo, and the gas name below is derived
            ' from it. This assignment must come before ConvertFluidTypeToText.
            glb_FluidData.glb_intFluidType = Fluidinfo.Type

            ' This is where we set up the most currently selected fluid gas.
            ActiveGasArray.strGas = ConvertFluidTypeToText(glb_FluidData.glb_intFluidType)
            ' Setting Fluid switches the active gas at once through SetActiveGas, not at the next
            ' Calculate.
            SetActiveGas(ActiveGasArray.strGas)

        End Set

        Get
            Fluid = Fluidinfo.Type
        End Get

    End Property

    ''' <summary>
    ''' Holds the reading in the user's units. Calculate writes the converted value to glb_APValue
    ''' and leaves this one as it was set, so the getter returns the raw reading, not psia.
    ''' </summary>
    Public Property PressureAbs() As Single
        Set(ByVal Value As Single)
            ' This property is written to at the begining of each read of pressure. Conversion is
            ' through the properties set above.

            ' Store Units to global variable
            glb_APValue_UserUnits = Value
        End Set

        Get
            ' This Converson occurs in Modbus Acquire.
            PressureAbs = glb_APValue_UserUnits
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as PressureAbs: the raw value stays here in user units. The value converted to
    ''' inches of water at 4 °C goes to glb_DPValue when Calculate runs.
    ''' </summary>
    Public Property PressureDif() As Single
        Set(ByVal Value As Single)

            ' Store Units to global variable
            glb_DPValue_UserUnits = Value

        End Set

        Get
            PressureDif = glb_DPValue_UserUnits
        End Get
    End Property

    ''' <summary>
    ''' Raw user units. Calculate converts a copy to degrees F in glb_TDegF through
    ''' UserTempToStandardTemp and leaves this value unchanged.
    ''' </summary>
    Public Property Temperature() As Single
        Set(ByVal Value As Single)
            glb_TDeg_UserUnits = Value

        End Set

        Get
            Temperature = glb_TDeg_UserUnits
        End Get
    End Property

    ''' <summary>
    ''' Unlike the pressure and temperature inputs, this goes straight into glb_RH. It has no
    ''' separate user-units copy and gets no conversion step in Calculate.
    ''' </summary>
    Public Property RelHumidity() As Single
        Set(ByVal Value As Single)
            glb_RH = Value

        End Set

        Get
            RelHumidity = glb_RH
        End Get
    End Property

    ''' <summary>
    ''' The read-only outputs just return globals. Before anything assigns those globals they read
    ''' 0, and they keep their last values when Calculate gets an operation it does not match.
    ''' </summary>
    Public ReadOnly Property FlowVolume() As Single
        Get
            FlowVolume = glb_sVolumeFlow
        End Get
    End Property

    Public ReadOnly Property FlowVolumeStd() As Single
        Get
            FlowVolumeStd = glb_sCorrVolFlow
        End Get
    End Property


    Public ReadOnly Property FlowMass() As Single
        Get
            FlowMass = glb_sMassFlow
        End Get
    End Property

    Public ReadOnly Property Density() As Single
        Get
            Density = glb_sDensity_Flowing
        End Get
    End Property

    Public ReadOnly Property Viscosity() As Single
        Get
            Viscosity = glb_sViscWet
        End Get
    End Property

    ''' <summary>
    ''' Runs one calculation from the readings and unit texts last stored through the properties
    ''' above. The output properties only return globals and never call this method themselves.
    ''' Nothing is recomputed until this runs, however often the inputs change.
    ''' </summary>
    Public Sub Calculate(ByVal operation As String)
        ' There is no Case Else. An operation string that matches no Case is ignored without an
        ' error and changes no global, so every output keeps its previous value.
        Select Case operation

            ' Only this exact operation string runs the calculation. Inside it the readings are
            ' converted first, the base conditions are set second, and only then are
            ' CalculateGasProperties and CalcFlow called. That way any of these globals read by
            ' those two calls already hold this call's values rather than the previous ones.
            Case "E3F19AE6A5C64054ACAED3034EDFDFFA"

                ' Convert Variables to internal code used for calcs
                ' Convert Pressure Units to PSI
                glb_APValue = glb_APValue_UserUnits * ConvertPressureUnits(glb_strPressUnits, "PSIA")

                ' Convert dP to inH2O
                glb_DPValue = glb_DPValue_UserUnits * ConvertPressureUnits(glb_strdPUnits, "INH2O@4C")

                ' COnvert temp to Deg F
                glb_TDegF = UserTempToStandardTemp(glb_TDeg_UserUnits)

                ' Set Base condition for calcs
                If InputLFEData.BaseCond = 0 Then
                    ' BaseCond 0 selects the fixed defaults, 14.696 and 70 °F. Any other value
                    ' takes the custom branch, not just the 1 that CustStdCondEnable writes.
                    glb_sStdPress = conStdPress
                    glb_sStdTemp = conStdTempF
                Else
                    ' The custom base pressure and temperature are copied with no unit conversion,
                    ' unlike the measured readings above. They must already be in the internal
                    ' units: the same pressure unit as conStdPress, and degrees F.
                    glb_sStdPress = InputLFEData.LFEFlowP

                    ' CustStdCondTemp - property is in degrees F
                    glb_sStdTemp = InputLFEData.LFEFlowT

                End If

                ' Set Gas
                CalculateGasProperties("AIR")

                ' Perform programmable Flow calculaions
                CalcFlow()

        End Select
    End Sub

End Class
End Namespace
