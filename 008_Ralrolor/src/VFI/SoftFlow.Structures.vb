' Declares the record types that the partial SoftFlow class uses for fluid properties, gas tables
' and mixtures, flow-element coefficients, unit selections, device and log entries, and file
' records, plus one function that turns a gas name into a table number. The structures are plain
' field holders with no behaviour of their own. Several come in pairs: one holds numeric working
' values, and a file counterpart holds the same quantities mostly as strings or with extra fields.
' SyncZFactorTables shares no state with the structures and can be called at any time.
Namespace VFI
Partial Friend Class SoftFlow

    ''' <summary>
    ''' Numeric fluid properties; units are stored separately as integer codes, so a density or
    ''' viscosity value is only meaningful together with its matching units field.
    ''' </summary>
    Public Structure FluidData
        'Fluid Data
        Public glb_sFldRefDens As Single
        Public glb_sFldRefVisc As Single
        Public glb_sFldSG As Single
        Public glb_intFluidType As Integer
        Public glb_intFldDensUnits As Integer
        Public glb_intFldViscUnits As Integer
    End Structure

    Public Structure GasData
        '----------------------------------
        'Gas Table record structure for File I/O
        '----------------------------------
        Public strGas As String 'name
        Public GasNo As Integer 'number
        Public a As Single
        Public b As Single      'MoleWt.
        Public c As Single      'gamma
        Public D As Single      'SG
        Public m As Single      'H
    End Structure

    ''' <summary>
    ''' One row of a user's gas mixture; FileUserGasSelections below carries the same selection and
    ''' percentage, but holds the percentage as text and has no name.
    ''' </summary>
    Public Structure UserGasSelections
        Public Selected As Integer
        Public MolePct As Single
        Public GasName As String
    End Structure

	''' <summary>
	''' GasComp is declared without a size, so it is Nothing in a new instance until code assigns or
	''' ReDims it; NumberGases is a separate count, and nothing here keeps it equal to the array
	''' length.
	''' </summary>
	Public Structure CustomGas
		Public NumberGases As Integer
		Public SGGasMix As Single
		Public DensGasMix As Single
		Public ViscGasMix As Single
		Public Compressibility As Single
		Public GasComp() As UserGasSelections
	End Structure

	''' <summary>
	''' Holds the first four fields of CustomGas without the compressibility or the component array,
	''' so it has a fixed shape with no array member.
	''' </summary>
	Public Structure GasHeader
		Public NumberGases As Integer
		Public SGGasMix As Single
		Public DensGasMix As Single
		Public ViscGasMix As Single
	End Structure

    ''' <summary>
    ''' Both coefficient arrays start as Nothing and must be sized before any element is written.
    ''' </summary>
    Public Structure LFEDataRecord
        Public InputClassCoeff() As Single
        Public InputUnivCoeff() As Single
        Public FlowCalcEqu As String
        Public PriElement As String
        Public LFEFlowT As Single
        Public LFEFlowP As Single
        Public BaseCond As Integer
        Public DPCutOff As Single
        Public DPCutOffBaseCond As Integer
    End Structure

    ''' <summary>
    ''' Every unit selection is an Integer code, so this record holds choices only and no numeric
    ''' quantities.
    ''' </summary>
    Public Structure FileUnitsData
        Public TimeBaseUnits As Integer
        Public VolFlowUnits As Integer
        Public CorrVFlowUnits As Integer
        Public dPressUnits As Integer
        Public PressUnits As Integer
        Public TemperatureUnits As Integer
        Public MassFlowUnits As Integer
        Public APTref As Integer
        Public dPTref As Integer
        Public VolFlowTime As Integer
        Public CorrVolFlowTime As Integer
        Public MassFlowTime As Integer
    End Structure

    ''' <summary>
    ''' Inside a Structure, members declared with Dim are Public, so these fields are as accessible
    ''' as the ones declared Public elsewhere in this file.
    ''' </summary>
    Public Structure ModBusDevice
        Dim Address As Integer
        Dim Device As String
    End Structure

    Public Structure LogSelectEntry
        Dim Status As Integer
        Dim Header As String
        Dim Units As String
    End Structure

    '---------------------------------------------------------------------------------
    'The following structure contains the properties for the acoustic tube calibration
    'NOTE one K coefficient and one line diam are read from disk no frequency dependence
    '---------------------------------------------------------------------------------
    Public Structure AccTubeDataRecord
        Public sKCoeff As Single
        Public sLineDiam As Single
        Public sProbeDiam As Integer
        Public sFra As Single
    End Structure

    'NOTE : Added to handle mole wt of gas by mixing rule
    Public Structure MoleWtRecord
        Public MoleWt As Single
        Public GasName As String
    End Structure

    'Gas property structures for Virtual PIP com object
    Public Structure MBWRcoeffStruct
        Dim GasName As String
        Dim A1 As Double
        Dim A2 As Double
        Dim A3 As Double
        Dim A4 As Double
        Dim A5 As Double
        Dim A6 As Double
        Dim A7 As Double
        Dim A8 As Double
        Dim A9 As Double
        Dim A10 As Double
        Dim A11 As Double
        Dim A12 As Double
        Dim A13 As Double
        Dim A14 As Double
        Dim A15 As Double
        Dim A16 As Double
        Dim A17 As Double
        Dim A18 As Double
        Dim A19 As Double
        Dim A20 As Double
        Dim A21 As Double
        Dim A22 As Double
        Dim A23 As Double
        Dim A24 As Double
        Dim A25 As Double
        Dim A26 As Double
        Dim A27 As Double
        Dim A28 As Double
        Dim A29 As Double
        Dim A30 As Double
        Dim A31 As Double
        Dim A32 As Double
        Dim A33 As Double
        Dim A34 As Double
    End Structure

    '-------------------------------------------------------------------------------
    ' Data structures used for communication with the Virtual PIP com object module
    '-------------------------------------------------------------------------------
    Public Structure BWRcoeffStruct
        Public GasName As String     'name
        Public Bsub0 As Double
        Public Asub0 As Double
        Public Csub0 As Double
        Public b As Double
        Public a As Double
        Public c As Double
        Public Alpha As Double
        Public Theta As Double
    End Structure

    ''' <summary>
    ''' Has the same field names as BWRcoeffStruct, but every field is a String, so it can carry a
    ''' text label for each coefficient column.
    ''' </summary>
    Public Structure Header
        Public GasName As String
        Public Bsub0 As String
        Public Asub0 As String
        Public Csub0 As String
        Public b As String
        Public a As String
        Public c As String
        Public Alpha As String
        Public Theta As String
    End Structure

    '---------------------------------
    ' Keyboard and Menu Command Codes
    '---------------------------------

    '----------------------------
    ' Analog output command codes
    '----------------------------

    '----------------------------------------------------------
    'Structure for setup of analog input from virtual analog card
    'md20AnalogInput Command Code is defined in "DECLARE.VB".
    '----------------------------------------------------------
    Public Structure ConvSensorData
        Dim strConvAP As String
        Dim strConvDP As String
        Dim strConvRH As String
        Dim strConvTemp As String
        Dim strConvDPCutOff As String
    End Structure

    '---------------------------
    ' Function to sync Z factor
    ' Table to Tcl gas selection
    '----------------------------
    Public Function SyncZFactorTables(ByVal GasName As String) As Integer
        Dim GasNum As Integer
        Select Case UCase(GasName)
            Case "METHANE"
                GasNum = 1
            Case "NITROGEN"
                GasNum = 2
            Case "CARBON DIOXIDE"
                GasNum = 3
            Case "ETHANE"
                GasNum = 4
            Case "PROPANE"
                GasNum = 5
            Case "WATER"
                GasNum = 6
            Case "HYDROGEN SULFIDE"
                GasNum = 7
            Case "HYDROGEN"
                GasNum = 8
            Case "CARBON MONOXIDE"
                GasNum = 9
            Case "OXYGEN"
                GasNum = 10
            ' Two spellings share one number; the same holds for the pentane case below.
            Case "I-BUTANE", "ISOBUTANE"
                GasNum = 11
            Case "N-BUTANE"
                GasNum = 12
            Case "I-PENTANE", "ISOPENTANE"
                GasNum = 13
            Case "N-PENTANE"
                GasNum = 14
            Case "N-HEXANE"
                GasNum = 15
            Case "N-HEPTANE"
                GasNum = 16
            Case "N-OCTANE"
                GasNum = 17
            Case "N-NONANE"
                GasNum = 18
            Case "N-DECANE"
                GasNum = 19
            Case "HELIUM"
                GasNum = 20
            Case "ARGON"
                GasNum = 21
            Case Else
                GasNum = 0 'Custom Gas
        End Select
        ' Assigning to the function name sets the return value; no path leaves it unset, because
        ' Case Else covers every unmatched name.
        SyncZFactorTables = GasNum
    End Function

	'====================================
	'VFI File data structures
	'====================================
	Public Structure FileFluidData
		''' <summary>
		''' Unlike FluidData, type, density, viscosity, gravity and unit choices are all text here,
		''' so they have to be converted before use in calculations.
		''' </summary>
		Dim Type As String
		Dim Density As String
		Dim Viscosity As String
		Dim SGravity As String
		Dim DensUnits As String
		Dim ViscUnits As String
		Dim GaugeStatic As Boolean
		Dim GaugeBarometric As Single
	End Structure

	''' <summary>
	''' Mirrors LFEDataRecord field for field and adds UserSelection; its arrays are likewise
	''' Nothing until sized.
	''' </summary>
	Public Structure FileLFEdata
		Dim InputClassCoeff() As Single
		Dim InputUnivCoeff() As Single
		Dim UserSelection As String
		Dim FlowCalcEqu As String
		Dim PriElement As String
		Dim LFEFlowT As Single
		Dim LFEFlowP As Single
		Dim BaseCond As Integer
		Dim DPCutOff As Single
		Dim DPCutOffBaseCond As Integer
	End Structure

	''' <summary>
	''' Address and serial number are text, while units and the remaining code are integers.
	''' </summary>
	Public Structure FileDeviceData
		Dim Addr As String
		Dim SerialNo As String
		Dim Units As Integer
		Dim Res As Integer
	End Structure

	Public Structure FileUserGasSelections
		Dim Selected As Integer
		Dim MolePct As String
	End Structure

End Class
End Namespace
