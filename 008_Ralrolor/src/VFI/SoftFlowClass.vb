Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Namespace VFI
Partial Friend Class SoftFlow

    Friend Structure FileErrorFlags
        Dim FlwCalErrFlag As Boolean
    End Structure
    Friend Structure UserPlot
        Dim Param As Integer
        Dim Color As Integer
        Dim Range As Single
    End Structure
    ''****************************************************************************
    ''*     DATA CLASS DECLARATION for GAS EQUATION
    ''****************************************************************************

    '*****************************************************************************

    'Public Declarations

    ''' <summary>
    ''' The numbers in these declarations are upper bounds, so (4) gives five elements, 0–4; the
    ''' node loops use 1–4.
    ''' </summary>
    Public RemoteDevinfo(4) As FileDeviceData
    Public UserGasinfo(40) As FileUserGasSelections
    Public CnvBytes(4) As Byte

    Public glb_bNodeErrorFlags(4) As Boolean

    Public NodeAddrArray(4) As String
    Public NodeDeviceId(4) As String
    Public NodeUnitsArray(4) As Integer 'added 02.12.20 for Logging
    Public NodeResCode(4) As Integer
    Public glb_sRHCorrConst(3) As Single
    Public LoggingSelect(9) As LogSelectEntry
    Public PlottingSelect(7) As UserPlot

    'Haynes Expanded Constants

    Public CharPar(21, 8) As Double 'Characterization parameter arrays to be used by routines to calculate Z factor
    Public StatePar(58, 10) As Double 'These are all arrays because they are used for both the mixture and individual gases
    ''' <summary>
    ''' These tables are Long, so every exponent taken from them is a whole number.
    ''' </summary>
    Public bnTable(58), cnTable(58), knTable(58), gnTable(58), qnTable(58), fnTable(58), snTable(58), wnTable(58) As Long 'These arrays are used to hold the State Parameters for each line of the State Parameters table
    Public htTable(21), asTable(21) As Long 'These two arrays are for the characteristic parameters when dealing with the mixture
    Public InteractPar(21, 21, 4) As Double

    Public MBWRcoeff(7, 34) As Double
    Public BWRcoeff(4, 8) As Double

#Region "Initialize Flow Calculations"
    Public Sub New()
        ' LoadRoutine must run first because it ReDims the coefficient and component arrays
        ' written below. A ReDim without Preserve discards earlier contents.
        LoadRoutine()

        ' Initialize input classical coefficients
        InputLFEData.InputClassCoeff(0) = 0
        InputLFEData.InputClassCoeff(1) = 0
        InputLFEData.InputClassCoeff(2) = 0
        InputLFEData.InputClassCoeff(3) = 0
        InputLFEData.InputClassCoeff(4) = 0

        ' Initialize input universal class coefficients
        InputLFEData.InputUnivCoeff(0) = 0.0#
        InputLFEData.InputUnivCoeff(1) = 0.0#
        InputLFEData.InputUnivCoeff(2) = 0.0#
        InputLFEData.InputUnivCoeff(3) = 0.0#
        InputLFEData.InputUnivCoeff(4) = 0.0#

        ' Initially set flow equation to metric
        InputLFEData.FlowCalcEqu = "Universal"
        InputLFEData.PriElement = "LFE"
        InputLFEData.LFEFlowT = 0
        InputLFEData.LFEFlowP = 0
        InputLFEData.BaseCond = 0
        InputLFEData.DPCutOff = 0
        InputLFEData.DPCutOffBaseCond = 0

        ' Units
        ' 1 = English/USA units
        ' 0 = metric units
        ' time Base
        ' Default to English
        ' 1= per second
        ' 0= per hour
        Unitsinfo.TimeBaseUnits = 1
        Unitsinfo.VolFlowUnits = 3
        Unitsinfo.CorrVFlowUnits = 3
        Unitsinfo.dPressUnits = 6
        Unitsinfo.PressUnits = 2
        Unitsinfo.TemperatureUnits = 1
        Unitsinfo.MassFlowUnits = 0
        Unitsinfo.APTref = 0
        Unitsinfo.dPTref = 0

        Unitsinfo.VolFlowTime = 1
        Unitsinfo.CorrVolFlowTime = 1
        Unitsinfo.MassFlowTime = 1
        glb_strVolFlowUnits = ConvertVolFlowUnitsToText(Unitsinfo.VolFlowUnits) & ConvertFlowTimeToText(Unitsinfo.VolFlowTime)
        glb_strCorrVFlowUnits = ConvertVolFlowUnitsToText(Unitsinfo.CorrVFlowUnits) & ConvertFlowTimeToText(Unitsinfo.CorrVolFlowTime)
        ' The reference-temperature texts are built first because TrefAppend appends them to the
        ' pressure unit texts below.
        glb_strdPTref = ConvertTRefToText(Unitsinfo.dPTref)
        glb_strAPTref = ConvertTRefToText(Unitsinfo.APTref)
        glb_strdPUnits = TrefAppend(ConvertDpPressUnitsToText(Unitsinfo.dPressUnits), glb_strdPTref)
        glb_strPressUnits = TrefAppend(ConvertAbsPressUnitsToText(Unitsinfo.PressUnits), glb_strAPTref)
        glb_strTemperatureUnits = ConvertTempUnitsToText(Unitsinfo.TemperatureUnits)
        glb_MassFlowUnits = ConvertMassFlowUnitsToText(Unitsinfo.MassFlowUnits) & ConvertFlowTimeToText(Unitsinfo.MassFlowTime)


        'Fluid Data.
        ' Gas types
        '0. AIR
        '1. CARBON DIOXIDE
        '2. ETHYLENE
        '3. Methane
        '4. Nitrogen
        '5. Oxygen
        '6. SULFER DIOXIDE
        '7. HYDROGEN SULFIDE
        'DENSITY UNITS
        '0. Kilograms/Cubic Meters
        '1. Pounds/Cubic Foot
        'Viscosity UNITS
        '0. Pascal Second
        '1. Pound/FT Second
        '2. Centi(Poises)
        ' Fluid type is Applicable for Liquids Only
        '1= Water
        '0= Non-Water
        Fluidinfo.Type = "0"
        Fluidinfo.Density = "0"
        Fluidinfo.Viscosity = "0"
        Fluidinfo.SGravity = "1"
        Fluidinfo.DensUnits = "0"
        Fluidinfo.ViscUnits = "0"
        Fluidinfo.GaugeStatic = False
        Fluidinfo.GaugeBarometric = 0

        glb_FluidData.glb_intFluidType = Fluidinfo.Type
        ActiveGasArray.strGas = ConvertFluidTypeToText(glb_FluidData.glb_intFluidType)
        ' SetActiveGas is called only after strGas has been filled from the fluid type code.
        SetActiveGas(ActiveGasArray.strGas)

        glb_FluidData.glb_sFldRefDens = Fluidinfo.Density
        glb_FluidData.glb_sFldSG = Fluidinfo.SGravity
        ' With the default SGravity of "1" this branch does not run. When it does, SG is reset to
        ' 1 and Err.Raise then throws out of the constructor.
        If (glb_FluidData.glb_sFldSG <= 0.0#) Then
            ' Specific Gravity Default Value
            glb_FluidData.glb_sFldSG = 1.0#
            Err.Raise(-1, "SoftFlow.FlowCalc", "Specific Gravity Data Error:" & vbNewLine & "SG set to default 1.0")
        End If
        glb_FluidData.glb_sFldRefVisc = Fluidinfo.Viscosity
        glb_FluidData.glb_intFldDensUnits = Fluidinfo.DensUnits
        glb_FluidData.glb_intFldViscUnits = Fluidinfo.ViscUnits

        CalculateGasProperties("AIR")
        glb_TmpResolution = 1
        UsingGaugeSensor = False
    End Sub

#End Region

#Region "Load Routine Area"

    '***LoadRoutine***
    'This routine loads the defaults and the prior values into the appropriate variables.
    '**********************************************************

    Private Sub LoadRoutine()
        Dim GasCntr, i As Integer

        ' Read User Data
        ReDim LFEinfo.InputClassCoeff(5)
        ReDim LFEinfo.InputUnivCoeff(4)
        ReDim InputLFEData.InputClassCoeff(5)
        ReDim InputLFEData.InputUnivCoeff(4)
        ' GasComp gets indices 0–40. The loops below run from 1 to MaxGasComponents, so index 0 is
        ' not touched by them.
        ReDim GasMixtureProperties.GasComp(40)

        'Initialize the Input class coeffs to zero
        For i = 0 To UBound(InputLFEData.InputClassCoeff) - 1
            InputLFEData.InputClassCoeff(i) = 0.0#
        Next
        For i = 0 To UBound(InputLFEData.InputUnivCoeff) - 1
            InputLFEData.InputUnivCoeff(i) = 0.0#
        Next
        InputLFEData.FlowCalcEqu = "Classical"
        InputLFEData.PriElement = "LFE"
        InputLFEData.LFEFlowT = conStdTempF
        InputLFEData.LFEFlowP = conStdPress
        InputLFEData.BaseCond = 0 'B-1 Standard


        ' Dual Base Stds,Added T for Pressure Base & P for Temperature Base
        If InputLFEData.BaseCond = 0 Then 'B-1 Standard Condition
            'Pressure Base Check
            glb_sStdPress = conStdPress
            'Temperature Base Check
            glb_sStdTemp = conStdTempF
        Else
            'Pressure at base condition used to obtain flowrate
            glb_sStdPress = InputLFEData.LFEFlowP
            'Temperature at base condition used to obtain flowrate
            glb_sStdTemp = InputLFEData.LFEFlowT
        End If

        'Differential Pressure Cutoff Units
        InputLFEData.DPCutOffBaseCond = 0
        InputLFEData.DPCutOff = 0

        'Temperature at base condition used to measure DP CutOff
        If InputLFEData.DPCutOffBaseCond = 0 Then
            glb_sDPCutOff = 0.0#
        Else
            glb_sDPCutOff = InputLFEData.DPCutOffBaseCond
        End If

        'Initialize Acc tube Constants
        InputAccTubeData.sKCoeff = 1
        InputAccTubeData.sLineDiam = 0.6
        InputAccTubeData.sFra = 1
        InputAccTubeData.sProbeDiam = 0

        ' Blank out English units
        glb_strVolFlowUnits = " "
        glb_strCorrVFlowUnits = " "
        glb_strCorrVFlowUnits = " "
        glb_MassFlowUnits = " "
        glb_strPressUnits = " "

        ' This loop clears NodeUnitsArray from index 0. The next loop touches only indices 1–4,
        ' leaving NodeAddrArray(0) and NodeDeviceId(0) as Nothing.
        For GasCntr = LBound(NodeUnitsArray) To UBound(NodeUnitsArray)
            NodeUnitsArray(GasCntr) = 0
        Next GasCntr

        For GasCntr = 1 To 4
            NodeAddrArray(GasCntr) = "0"
            NodeDeviceId(GasCntr) = "0"
            NodeUnitsArray(GasCntr) = 0
            NodeResCode(GasCntr) = 0
        Next GasCntr
        glb_strTimeBaseUnits = "seconds "
        'User Gas Selections

        For GasCntr = 1 To MaxGasComponents
            GasMixtureProperties.GasComp(GasCntr).Selected = 0
            GasMixtureProperties.GasComp(GasCntr).MolePct = 0
        Next GasCntr

        For GasCntr = 1 To MaxGasComponents
            GasMixtureProperties.GasComp(GasCntr).Selected = 0
            GasMixtureProperties.GasComp(GasCntr).MolePct = 0
        Next GasCntr
        GasMixtureProperties.SGGasMix = 0
        GasMixtureProperties.ViscGasMix = 0
        GasMixtureProperties.DensGasMix = 0

        ' CALL to load Gas Data
        LoadGasArrays()

        ErrorStatusFlag = 0

        glb_SampleTime = 250
        glb_FileErrorFlag = 0

        glb_LogFormOpened = False   'added 2011.11.22

        b_NatGasSelected = False
        intSWState = 0 ''January 30, 2007
        bFlowDspForm_flag = False  'May 25, 2007
        bUnitsEntered = False
        bPEEntered = False 'May 25, 2007
        bFTypeEntered = False 'May 25, 2007
        PlotId = -1 '02.12.20
        PlotRange = 1000 '02.12.20
        glb_intLogMax = 0 'Zero for unlimited logging, 100 to 1000 used for logging record limits

        glb_bDataChange = False
        glb_strTemperatureUnits = "°F"
        glb_strPressUnits = "2"
        glb_strdPUnits = "inH2O @4°C"
        ' NodeUnitsArray(1) is set to 3 after the loops above cleared it.
        NodeUnitsArray(1) = 3

        ProcessNodeAlarms = False

    End Sub

#End Region

#Region "Haynes Gas Equations Fortran Code Conversion To VB"
    ''******************************************
    ''HAYNES GAS EQUATION FUNCTIONS FROM FORTRAN CODE
    'temp really means absolute temp (must be converted by adding DEGREE_F2R, rather than 459 (same goes for viscosity code)
    'mw has to be a double precision real number to work properly
    ''******************************************
    Public Function GasVisc(ByVal GasEquData As GasData, ByVal TempF As Single) As Single
        ' Calculate the dynamic viscosity of a gas given its (V)iscosity coefficients.  TempF is
        ' converted to absolute temperature before being used in the calculation.
        GasEquTempR = DEGREE_F2R + TempF
        ' °F becomes °R, then /1.8 gives kelvin; 70 °F gives 529.67 °R and 294.26 K. The a·T^b/(1
        ' + c/T + d/T²) result is scaled by 10^7.
        Temp1 = GasEquData.a * ((GasEquTempR / 1.8) ^ GasEquData.b)
        Temp2 = GasEquData.c / (GasEquTempR / 1.8)
        Temp3 = GasEquData.D / ((GasEquTempR / 1.8) ^ 2)
        Temp4 = Temp1 / (1 + Temp2 + Temp3) * 10000000
        GasVisc = Temp4
    End Function
    '******************************************
    Public Function HGasVisc(ByVal GasEquData As GasData, ByVal TempF As Single) As Single
        ' The °F-to-kelvin conversion matches GasVisc; here b, c and D are added to T rather than
        ' dividing it.
        GasEquTempR = DEGREE_F2R + TempF
        Temp1 = GasEquData.a * ((GasEquTempR / 1.8) ^ 1.5)
        Temp2 = (GasEquTempR / 1.8) + GasEquData.b
        Temp3 = (GasEquTempR / 1.8) + GasEquData.c
        Temp4 = (GasEquTempR / 1.8) + GasEquData.D
        HGasVisc = Temp1 * Temp3 * 84.11 / (Temp2 * Temp4)
    End Function
    '******************************************
    Public Function AirGasVisc(ByVal TempF As Single) As Single
        GasEquTempR = DEGREE_F2R + TempF
        Dim AbsTemp As Single
        AbsTemp = GasEquTempR / 1.8
        ' This is Sutherland's law for air with C = 110.4 K; 14.58 is 1.458e-6 scaled by 10^7, the
        ' same scale as GasVisc. At 294.26 K: 14.58 × 5047.7 / 404.66 ≈ 181.9, about 1.82e-5 Pa·s.
        AirGasVisc = 14.58 * AbsTemp ^ 1.5 / (110.4 + AbsTemp)
    End Function
    '******************************************
    Public Function fcnDensity_Air(ByVal lcl_PressPSIA As Single, ByVal lcl_TempF As Single, ByVal lcl_RH As Single) As Single
        '' Calculate the density of moist air given the absolute pressure in psia,
        '' the temperature in °F, and relative humidity in percent.
        '' Checks for the value of pressure.
        Dim CpaFact, lcl_PressPA, lcl_TempC, lcl_TempK, lcl_ClseFact As Double
        Dim lcl_VapPress, lcl_TempR As Double

        lcl_TempC = (lcl_TempF - 32) / 1.8 'Convert temp to deg C for easy solution
        ' CpaFact divides the ideal-gas result, so it acts as a compressibility correction in
        ' psia, °C and RH. At 0 psia, 0 °C and 0 % RH it equals 1.00001.
        CpaFact = 1.00001 - (0.000040029 * lcl_PressPSIA) + (0.000000012551 * lcl_PressPSIA ^ 2) - (0.00000033297 * lcl_TempC) + (0.00000085636 * lcl_PressPSIA * lcl_TempC) - (0.000000000095827 * lcl_PressPSIA ^ 2 * lcl_TempC) + (0.0000000024925 * lcl_TempC ^ 2) - (0.0000000043349 * lcl_PressPSIA * lcl_TempC ^ 2) + (0.00000000000025753 * lcl_PressPSIA ^ 2 * lcl_TempC ^ 2) - 0.00000035 * lcl_RH - 0.000000005 * lcl_RH ^ 2
        ' This is a Magnus-type saturation vapour pressure in hPa. At 20 °C, 7.5 × 20 / 257.7 =
        ' 0.582, 10^0.582 ≈ 3.82, and × 6.11 ≈ 23.3 hPa.
        lcl_VapPress = 6.11 * (10 ^ (7.5 * lcl_TempC / (237.7 + lcl_TempC)))
        ' This is the partial water-vapour pressure in hPa; 50 % RH at 20 °C gives about 11.7 hPa.
        lcl_ClseFact = lcl_RH * lcl_VapPress / 100
        ' A pressure of zero or below returns 0, because the vapour ratio below divides by
        ' pressure.
        If (lcl_PressPSIA > 0) Then
            lcl_PressPA = (lcl_PressPSIA * 68.94757) 'Convert to hectopascals
            ' This is the virtual temperature T/(1 − 0.378·e/p), with both pressures in hPa so the
            ' ratio has no unit. At 20 °C, 50 % RH and 14.696 psia (1013.25 hPa): 293.15 / (1 −
            ' 0.378 × 11.7 / 1013.25) ≈ 294.43 K.
            lcl_TempK = (lcl_TempC + DEGREE_C2K) / (1 - (lcl_ClseFact / lcl_PressPA * 0.378)) 'Get Kelvin from C
            ' Kelvin goes back to Rankine here, which equals K × 1.8; 294.43 K gives 529.97 °R.
            lcl_TempR = ((lcl_TempK - DEGREE_C2K) * 1.8 + 32 + DEGREE_F2R)
            ' 1718 is the air gas constant in ft·lbf/(slug·°R), so the quotient is in slug/ft³,
            ' and × 32.17405 gives lbm/ft³. Dry air at 70 °F and 14.696 psia with CpaFact 1:
            ' 2116.2 / (529.67 × 1718) × 32.174 ≈ 0.0748 lbm/ft³.
            fcnDensity_Air = lcl_PressPSIA * 144 / (lcl_TempR * 1718 * CpaFact) * 32.17405  'Return lbm/ft^3
        Else    '01.10.15 Avoids division by zero
            lcl_PressPA = 0.0#
            lcl_TempK = 0
            lcl_TempR = 0
            fcnDensity_Air = 0
        End If
    End Function

#End Region

#Region "Choose Between Imperial and Metric Environment"
    Public Function fcnDensity_Gas(ByVal lcl_GasEquData As GasData, ByVal lcl_TempF As Single, ByVal lcl_PressPSIA As Single) As Single
        ' Branch order sets precedence: the natural-gas flag wins, then useBWR, then useMBWR. The
        ' first and last branches compute the same Z-factor density.
        If b_NatGasSelected = True Then
            glb_ZFactor = fcnZFactor(lcl_GasEquData, lcl_TempF, lcl_PressPSIA)
            ' P·M/(10.73·T·Z) uses R in psia·ft³/(lbmol·°R) and gives lbm/ft³. M 28.96 at 14.696
            ' psia, 70 °F and Z 1 gives 425.6 / 5683.4 ≈ 0.0749.
            fcnDensity_Gas = lcl_PressPSIA * lcl_GasEquData.m / (10.73 * (lcl_TempF + DEGREE_F2R) * glb_ZFactor)
        ElseIf useBWR = True Then
            'added April 2011
            fcnDensity_Gas = fcnDensityBWR(fcnConversion(lcl_TempF, "°F", "K"), lcl_PressPSIA * 6894.757, lcl_GasEquData)
        ElseIf useMBWR = True Then
            'added April 2011
            fcnDensity_Gas = fcnDensityMBWR(fcnConversion(lcl_TempF, "°F", "K"), lcl_PressPSIA * 6894.757, lcl_GasEquData)
        Else    ' Start Taking output from Z factor Calc here.
            'output for natural gas is Z factor
            glb_ZFactor = fcnZFactor(lcl_GasEquData, lcl_TempF, lcl_PressPSIA)
            fcnDensity_Gas = lcl_PressPSIA * lcl_GasEquData.m / (10.73 * (lcl_TempF + DEGREE_F2R) * glb_ZFactor)
        End If
    End Function


    Private Function fcnZFactor(ByVal lcl_GasEquData As GasData, ByVal TempF As Single, ByVal Ppsi As Single) As Single
        'Calculates the Z factor of a gas given its composition, pressure and
        'temperature using the method developed by Starling and Savidge of the
        'University of Oklahoma for the A.G.A.
        Dim TempAbs As Double '02.01.06 changed from Single to better handle conversion issues
        Dim DensKmol As Double 'Molar Density in KMol (values up to 5 digits- double needed for exactness) added 02.01.07
        Dim sum1, sum2 As Double
        Dim FktDs, Bterm, Rn, tn1 As Double
        Dim Term1, Term2, Term3 As Long
        Dim Index, GasIndex As Integer
        Dim GasCount As Integer
        TempAbs = ((TempF - 32) * (5 / 9)) + DEGREE_C2K
        ' TempAbs is in kelvin; 70 °F gives 294.26 K.
        TempAbs = fcnConversion(TempF, "°F", "K")
        ''// Sum1 is the summation of the composition times the acentric factors of
        'each component
        sum1 = 0 'The summation of the composition times the acentric factor of each component.
        If LowerBound < UpperBound Then 'only search if more that one component
            For Index = LowerBound To UpperBound
                If GasMixtureProperties.GasComp(Index).Selected Then 'Only select gasses are used

                    'Use one search routine for the each component
                    GasIndex = SyncZFactorTables(GasMixtureProperties.GasComp(Index).GasName)
                    ' A component counts only when it is selected and its name maps to a table
                    ' index above zero. A name with no table is skipped silently rather than
                    ' raising an error.
                    If GasIndex > 0 Then
                        sum1 = sum1 + CharPar(GasIndex, 1) * (GasMixtureProperties.GasComp(Index).MolePct / 100)
                        GasCount = GasCount + 1
                    End If
                End If
            Next Index
        End If

        ' This also catches LowerBound >= UpperBound, where the counting loop never runs and
        ' GasCount stays 0. Err.Raise throws, so with fewer than two tabled components the caller
        ' gets an error instead of a normal Z value.
        If GasCount < 2 Then
            Err.Raise(-1, "SoftFlow.FlowCalc", "Less than 2 gasses selected, Cannot calculate gas density")
            fcnZFactor = 1
            Return fcnZFactor
        End If

        'Starling uses rho to stand for molar density, rather than mass density like everybody else.
        DensKmol = fcnMolDensityCalc(lcl_GasEquData, TempAbs, Ppsi)

        ' Z starts as 1 plus molar density times the second virial coefficient. The
        ' density-dependent terms below are then subtracted and added to it.
        sum2 = 1 + (DensKmol * fcnVirialCoeff(TempAbs))

        '' Begin the calculation for F(k)*Density.... Fk to save a few operations.
        sum1 = 0
        ' Only StatePar rows 13 to 18 form the subtracted term. Column 5 of each row is used as a
        ' negative power of absolute temperature.
        For Index = 13 To 18
            Bterm = StatePar(Index, 5)
            sum1 = sum1 + (fcnComposition(Index)) * (TempAbs ^ (-Bterm))
        Next Index
        FktDs = fcnReducedDensity(DensKmol) 'FktDs equals FK*Rho
        sum2 = sum2 - (FktDs * sum1)

        ''getting out the second part of the Density*F(k)
        sum1 = 0
        ' Rows 13 through 58 all add an exponential term, so StatePar must be filled over its
        ' whole first dimension.
        For Index = 13 To 58
            Rn = fcnComposition(Index)
            Bterm = StatePar(Index, 5)
            Term2 = cnTable(Index)
            Term3 = knTable(Index)
            Term1 = bnTable(Index)
            tn1 = Term2 * Term3 * (FktDs ^ Term3)
            ' 709.782712893 is the natural log of Double.MaxValue, the largest argument Math.Exp
            ' takes before the result overflows to infinity. At or past it, the Z calculation
            ' stops with an error instead of carrying an infinite value into Z.
            If (-Term2 * (FktDs ^ Term3)) >= 709.782712893 Then
                Err.Raise(-1, "SoftFlow.FlowCalc", "There has been an error calculating Z-Factor.")
                fcnZFactor = 1.0#
                Return fcnZFactor
            End If
            sum1 = sum1 + Rn * (TempAbs ^ (-Bterm)) * (Term1 - tn1) * (FktDs ^ Term1) * Math.Exp(-tn1)
        Next Index

        sum2 = sum2 + sum1
        fcnZFactor = sum2
    End Function

    ''' <summary>
    ''' This reads glb_RH and glb_TDegF, so both must be set before the call. The result goes to
    ''' glb_sRHViscCorr; the function value itself is never assigned, so callers get Nothing.
    ''' </summary>
    Public Function fcnRHViscCorr()
        Dim lclRHCorrConstArray(2) As Single
        Dim lclVsc_RH_InputVal As Single
        lclVsc_RH_InputVal = glb_RH

        ' Below 3 % RH the constants give exactly 1 at any temperature. An RH of NaN fails every
        ' comparison, leaves all constants at 0 and yields a correction of 0.
        If (lclVsc_RH_InputVal < 3) Then
            lclRHCorrConstArray(0) = 1
            lclRHCorrConstArray(1) = 0
            lclRHCorrConstArray(2) = 0
        ElseIf (lclVsc_RH_InputVal <= 10) Then
            lclRHCorrConstArray(0) = 0.998092
            lclRHCorrConstArray(1) = 0.00005892857
            lclRHCorrConstArray(2) = -0.000000452381
        ElseIf (lclVsc_RH_InputVal <= 20) Then
            lclRHCorrConstArray(0) = 0.995011
            lclRHCorrConstArray(1) = 0.0001560714
            lclRHCorrConstArray(2) = -0.000001214285
        ElseIf (lclVsc_RH_InputVal <= 30) Then
            lclRHCorrConstArray(0) = 0.996268
            lclRHCorrConstArray(1) = 0.0001360714
            lclRHCorrConstArray(2) = -0.000001214286
        ElseIf (lclVsc_RH_InputVal <= 40) Then
            lclRHCorrConstArray(0) = 0.995138
            lclRHCorrConstArray(1) = 0.0001821429
            lclRHCorrConstArray(2) = -0.000001666667
        ElseIf (lclVsc_RH_InputVal <= 50) Then
            lclRHCorrConstArray(0) = 0.995714
            lclRHCorrConstArray(1) = 0.0001742857
            lclRHCorrConstArray(2) = -0.000001714286
        ElseIf (lclVsc_RH_InputVal <= 60) Then
            lclRHCorrConstArray(0) = 0.997442
            lclRHCorrConstArray(1) = 0.0001521429
            lclRHCorrConstArray(2) = -0.000001809524
        ElseIf (lclVsc_RH_InputVal <= 70) Then
            lclRHCorrConstArray(0) = 0.994474
            lclRHCorrConstArray(1) = 0.0002446429
            lclRHCorrConstArray(2) = -0.000002595238
        ElseIf (lclVsc_RH_InputVal <= 80) Then
            lclRHCorrConstArray(0) = 0.994829
            lclRHCorrConstArray(1) = 0.0002407143
            lclRHCorrConstArray(2) = -0.000002714286
        ElseIf (lclVsc_RH_InputVal <= 90) Then
            lclRHCorrConstArray(0) = 0.992258
            lclRHCorrConstArray(1) = 0.0003296429
            lclRHCorrConstArray(2) = -0.000003547619
        ElseIf (lclVsc_RH_InputVal > 90) Then
            lclRHCorrConstArray(0) = 0.9913839
            lclRHCorrConstArray(1) = 0.0003244048
            lclRHCorrConstArray(2) = -0.0000046845
        End If

        ' The correction is a quadratic in °F whose constants depend on the RH band. Each band
        ' includes its upper edge, so RH 10 uses the 3–10 set. RH 50 at 70 °F gives 0.995714 +
        ' 0.0122 − 0.0084 = 0.999514.
        glb_sRHViscCorr = lclRHCorrConstArray(0) + (lclRHCorrConstArray(1) * glb_TDegF) + (lclRHCorrConstArray(2) * glb_TDegF ^ 2)
    End Function

    Private Function fcnVirialCoeff(ByVal AbsTemp As Double) As Double
        Dim Index As Integer
        Dim StateParam, StateParExp, VSum, VirialCoeff As Double
        VSum = 0
        For Index = 1 To 18
            StateParam = StatePar(Index, 1)
            StateParExp = StatePar(Index, 5)
            ' Rows 1 to 18 of StatePar build the second virial coefficient. Each row adds its
            ' column-1 coefficient times T raised to minus column 5, times the pair sum for that
            ' row.
            VSum = VSum + (StateParam * (AbsTemp ^ (-StateParExp)) * TwoSums(Index))
        Next Index
        VirialCoeff = VSum
        fcnVirialCoeff = VirialCoeff
    End Function

    ''' <summary>
    ''' FirstIndex is a StatePar row, 1 to 18, chosen by fcnVirialCoeff.
    ''' </summary>
    Private Function TwoSums(ByVal FirstIndex As Integer) As Double 'Sum1 in VB6
        Dim SecondIndex, ThirdIndex, Gas1, Gas2 As Integer
        'NOTE: CharPar(X, index of parameter) gets the characteristic param of gas # X
        Dim k12, BinaryCoeff As Double
        Dim DD1, DD2, KAppa1, Mol1, Mol2, TwoSum As Double


        TwoSum = 0
        For SecondIndex = LowerBound To UpperBound
            If GasMixtureProperties.GasComp(SecondIndex).Selected Then 'Only select gasses are used

                'Use one search routine for the first index
                Gas1 = SyncZFactorTables(GasMixtureProperties.GasComp(SecondIndex).GasName)
                If Gas1 > 0 Then
                    'Use one search routine for the second index
                    For ThirdIndex = LowerBound To UpperBound
                        If GasMixtureProperties.GasComp(ThirdIndex).Selected Then 'Only select gasses are used
                            Gas2 = SyncZFactorTables(GasMixtureProperties.GasComp(ThirdIndex).GasName)
                            If Gas2 > 0 Then
                                Mol1 = GasMixtureProperties.GasComp(SecondIndex).MolePct / 100
                                Mol2 = GasMixtureProperties.GasComp(ThirdIndex).MolePct / 100
                                k12 = fcnBinaryPar(Gas1, Gas2)
                                KAppa1 = StatePar(FirstIndex, 5)
                                DD1 = CharPar(Gas1, 3)
                                DD2 = CharPar(Gas2, 3)
                                BinaryCoeff = fcnBinaryCoeff(FirstIndex, Gas1, Gas2)
                                ' The double loop visits every ordered pair of selected, tabled
                                ' components, including each component paired with itself. Unlike
                                ' pairs therefore appear twice.
                                TwoSum = TwoSum + (Mol1 * Mol2) * (k12 ^ KAppa1) * (DD1 * DD2) ^ 1.5 * BinaryCoeff
                            End If
                        End If
                    Next 'ThirdIndex
                End If
            End If
        Next 'SecondIndex

        TwoSums = TwoSum
    End Function

    Private Function fcnComposition(ByVal Index As Integer) As Double
        Dim StateParmR, StateParB, reduces, Q1Q2, liketerm, Kaft, Mixtt1, Mixsize, StateParExp As Double
        Dim SortedComposition As Double
        StateParmR = StatePar(Index, 1)
        'fcnOrientation =  S1
        'fcnQuadrupole  =  S2
        'fcnMixHighTemp =  S3
        'fcnMixture     =  S4

        StateParB = fcnOrientation()
        reduces = gnTable(Index)
        Q1Q2 = fcnQuadrupole()
        Kaft = qnTable(Index)
        Mixtt1 = fcnMixHighTemp()
        Mixsize = fnTable(Index)
        liketerm = fcnMixture()
        StateParExp = StatePar(Index, 5)
        ' With an exponent g of 0, a factor (x + 1 − g)^g equals 1, and with g of 1 it equals x.
        ' The orientation, quadrupole and high-temperature factors follow this form; the last
        ' factor is a plain power.
        SortedComposition = StateParmR * ((StateParB + 1 - reduces) ^ reduces) * ((Q1Q2 ^ 2 + 1 - Kaft) ^ Kaft) * ((Mixtt1 + 1 - Mixsize) ^ Mixsize) * (liketerm ^ StateParExp)

        fcnComposition = SortedComposition
    End Function

    Private Function fcnReducedDensity(ByVal molarDensity As Double) As Double
        ' Reduced density is K cubed times molar density; K = 1.1 and density 0.04 give 1.331 ×
        ' 0.04 = 0.05324.
        fcnReducedDensity = fcnMixSize() ^ 3 * molarDensity
    End Function

    Private Function fcnBinaryPar(ByVal FirstIndex As Integer, ByVal SecondIndex As Integer) As Double 'Returns k12 from Starling's program
        Dim interact, y2, y1, reducek12 As Double
        interact = InteractPar(FirstIndex, SecondIndex, 1)
        y1 = CharPar(FirstIndex, 2)
        y2 = CharPar(SecondIndex, 2)
        ' Interaction 1.0 with parameters 1.2 and 1.0 gives 1.0 × √1.2 ≈ 1.0954.
        reducek12 = interact * (y1 * y2) ^ 0.5
        fcnBinaryPar = reducek12
    End Function

    ''Function that returns the Binaries portion of the virial coefficient.
    Private Function fcnBinaryCoeff(ByVal FirstIndex As Integer, ByVal SecondIndex As Integer, ByVal ThirdIndex As Integer) As Double
        Dim HOrient, Shape1, Shape2, LinAsym, Q1Q2 As Double
        Dim OrientExp, KHM, HighTemp1, HighTemp2, HighTempExp, UnitFluid, LinAsym1, LinAsym2, AsymExp As Long

        '1= Orientation
        '2= Quadrupole
        '3=High Temperature
        '4=Mixture
        'The number of component is Second and third Index
        'the First index is always choosing between the fist, second, third, fourth
        'type of calculation...if First Index=2 then we are looking at the quadrupole
        'calculation.
        HOrient = fcnBinaryOrient(SecondIndex, ThirdIndex) 'This will be the fcnBinaryOrient neglecting the Ks's
        OrientExp = gnTable(FirstIndex)
        Shape1 = CharPar(SecondIndex, 5)
        Shape2 = CharPar(ThirdIndex, 5)
        KHM = qnTable(FirstIndex)
        HighTemp1 = htTable(SecondIndex)
        HighTemp2 = htTable(ThirdIndex)
        HighTempExp = fnTable(FirstIndex)
        LinAsym = CharPar(SecondIndex, 7)
        Q1Q2 = CharPar(ThirdIndex, 7)
        UnitFluid = snTable(FirstIndex)
        LinAsym1 = asTable(SecondIndex)
        LinAsym2 = asTable(ThirdIndex)
        AsymExp = wnTable(FirstIndex)
        ' This uses the same (x + 1 − g)^g pattern. The exponent variables are Long, so the table
        ' exponents are whole numbers.
        fcnBinaryCoeff = (HOrient + 1 - OrientExp) ^ OrientExp * (Shape1 * Shape2 + 1 - KHM) ^ KHM * (HighTemp1 ^ 0.5 * HighTemp2 ^ 0.5 + 1 - HighTempExp) ^ HighTempExp * (LinAsym * Q1Q2 + 1 - UnitFluid) ^ UnitFluid * (LinAsym1 * LinAsym2 + 1 - AsymExp) ^ AsymExp

    End Function

    Private Function fcnBinaryOrient(ByVal FirstIndex As Integer, ByVal SecondIndex As Integer) As Double

        Dim interact, asym1, asym2 As Double
        interact = InteractPar(FirstIndex, SecondIndex, 4)
        asym1 = CharPar(FirstIndex, 4)
        asym2 = CharPar(SecondIndex, 4)

        '(1/2)*interact*(asym1+asym2)
        fcnBinaryOrient = interact * (asym1 + asym2) / 2
    End Function

    Private Function fcnMixSize() As Object
        Dim volnt, Vn1, Vn2, Vn1Vn2, PolarSum, gammanexp, gamman As Double
        Dim idx, first, second, secondGas As Integer
        volnt = 0
        For idx = LowerBound To UpperBound
            If GasMixtureProperties.GasComp(idx).Selected Then 'Only select gasses are used
                first = SyncZFactorTables(GasMixtureProperties.GasComp(idx).GasName)
                If first > 0 Then
                    ''' Mixture representative volume is a power average (exponent 2.5)
                    ''  of the representative volumes of the components, obtained
                    ''  from Equation (52) of Reference 1.

                    Vn1 = GasMixtureProperties.GasComp(idx).MolePct / 100
                    gamman = CharPar(first, 3)
                    volnt = volnt + Vn1 * (gamman ^ 2.5)
                End If
            End If
        Next idx


        ' Calculate the exponent for volume
        volnt = volnt ^ 2

        '''      Contribution to mixture representative volume due to unlike molecules.
        ''C
        ''C     E(Vn+Vm)**2.5*(Knm-1)
        ''C     */4*Xn*Xm*-----------
        ''C            2

        PolarSum = 0
        For idx = LowerBound To UpperBound - 1
            If GasMixtureProperties.GasComp(idx).Selected Then 'Only select gasses are used
                first = SyncZFactorTables(GasMixtureProperties.GasComp(idx).GasName)
                If first > 0 Then
                    For second = idx + 1 To UpperBound
                        If GasMixtureProperties.GasComp(second).Selected Then 'Only select gasses are used
                            secondGas = SyncZFactorTables(GasMixtureProperties.GasComp(second).GasName)
                            If secondGas > 0 Then

                                '      NOTE: It is mis-stated in the article that the subroutine gets KBar(N,M).
                                '            It is only called for unlike molecules, so the subroutine actually
                                '            gets Kbar(N,M) for N > M.

                                'Need to convert XN and XM from percent to fractions
                                Vn1 = GasMixtureProperties.GasComp(idx).MolePct / 100
                                Vn2 = GasMixtureProperties.GasComp(second).MolePct / 100
                                gammanexp = InteractPar(first, secondGas, 3)
                                gamman = CharPar(first, 3)
                                Vn1Vn2 = CharPar(secondGas, 3)

                                '          Accumulate the contribution of all unlike pairs.
                                PolarSum = PolarSum + Vn1 * Vn2 * (gammanexp ^ 5 - 1) * (gamman * Vn1Vn2) ^ 2.5

                            End If
                        End If
                    Next second
                End If
            End If
        Next idx


        ''' Combine the original and the unlike interaction contributions together and
        'take the 1/5 power.
        PolarSum = 2 * PolarSum
        ' This is the fifth root of the summed power averages. For one component with mole
        ' fraction 1 and CharPar value K, (K^2.5)^2 = K^5 and the result is K. The function
        ' returns Object, so its value is late-bound in fcnReducedDensity.
        fcnMixSize = (volnt + PolarSum) ^ 0.2
    End Function

    Private Function fcnOrientation() As Double

        Dim Comp, value, compm, St2, useg, usegm, interact As Double
        Dim first, second, firstGas, secondGas As Integer
        St2 = 0
        For first = LowerBound To UpperBound
            If GasMixtureProperties.GasComp(first).Selected = 1 Then 'Only select gasses are used
                Comp = GasMixtureProperties.GasComp(first).MolePct / 100
                useg = CharPar(SyncZFactorTables(GasMixtureProperties.GasComp(first).GasName), 4)
                St2 = St2 + Comp * useg
            End If
        Next first

        'Now this is a calculation that only depends on the interaction between two gases.
        value = 0
        For first = LowerBound To UpperBound - 1
            If GasMixtureProperties.GasComp(first).Selected Then 'Only select gasses are used
                firstGas = SyncZFactorTables(GasMixtureProperties.GasComp(first).GasName)
                For second = first + 1 To UpperBound
                    If GasMixtureProperties.GasComp(second).Selected Then 'Only select gasses are used
                        secondGas = SyncZFactorTables(GasMixtureProperties.GasComp(second).GasName)
                        Comp = GasMixtureProperties.GasComp(first).MolePct / 100
                        compm = GasMixtureProperties.GasComp(second).MolePct / 100
                        interact = InteractPar(firstGas, secondGas, 4)
                        useg = CharPar(firstGas, 4)
                        usegm = CharPar(secondGas, 4)
                        If firstGas > 0 And secondGas > 0 Then value = value + Comp * compm * (interact - 1) * (useg + usegm)
                    End If
                Next second
            End If
        Next first
        fcnOrientation = St2 + value
    End Function

    Private Function fcnMixture() As Double
        Dim first As Integer
        Dim Partn, parn, value, compm, Bk12kmn12, bdkn1, bdkn2 As Double
        Dim second, bdkn, bdknm As Integer
        Partn = 0
        For first = LowerBound To UpperBound
            If GasMixtureProperties.GasComp(first).Selected Then 'Only select gasses are used
                Bk12kmn12 = GasMixtureProperties.GasComp(first).MolePct / 100
                'The following is the step where the volume is multiplied by the mole pct
                bdkn = SyncZFactorTables(GasMixtureProperties.GasComp(first).GasName)
                If bdkn > 0 Then
                    bdkn1 = CharPar(bdkn, 2)
                    Partn = Partn + Bk12kmn12 * (bdkn1 ^ 2.5)
                End If
            End If
        Next first
        Partn = Partn ^ 2
        'Now this is a calculation that has to do with the interactions between two gasses.

        value = 0
        For first = LowerBound To UpperBound - 1
            If GasMixtureProperties.GasComp(first).Selected Then 'Only select gasses are used
                bdkn = SyncZFactorTables(GasMixtureProperties.GasComp(first).GasName)
                If bdkn > 0 Then
                    For second = first + 1 To UpperBound
                        If GasMixtureProperties.GasComp(second).Selected Then 'Only select gasses are used
                            bdknm = SyncZFactorTables(GasMixtureProperties.GasComp(second).GasName)
                            If bdknm > 0 Then
                                Bk12kmn12 = GasMixtureProperties.GasComp(first).MolePct / 100
                                compm = GasMixtureProperties.GasComp(second).MolePct / 100
                                parn = InteractPar(bdkn, bdknm, 2)
                                bdkn1 = CharPar(bdkn, 2)
                                bdkn2 = CharPar(bdknm, 2)
                                value = value + Bk12kmn12 * compm * (parn ^ 5 - 1) * ((bdkn1 * bdkn2) ^ 2.5)
                            End If
                        End If
                    Next second
                End If
            End If
        Next first
        value = 2 * value
        ' Math.Abs keeps the base non-negative. In VB a negative number raised to 0.2 gives NaN,
        ' which would otherwise pass through fcnComposition into Z.
        fcnMixture = (Math.Abs(Partn + value)) ^ 0.2
    End Function

    Private Function fcnQuadrupole() As Double
        Dim first As Integer
        Dim sum As Double
        Dim n As Integer
        Dim comp, qk As Double
        sum = 0
        For first = LowerBound To UpperBound
            If GasMixtureProperties.GasComp(first).Selected Then 'Only select gasses are used
                'First test if there is any gas in this position, if there is check if there is a characteristic table
                'If there is a table then continue with the curve fit algorithm. If there is no gas in the point or
                'there is no table set the contribution to this curve fit to zero. Both cases can be achieved by
                'checking for a table first.
                'The gasses are not necessarily in numerical order in the list
                n = SyncZFactorTables(GasMixtureProperties.GasComp(first).GasName)
                If n > 0 Then
                    comp = GasMixtureProperties.GasComp(first).MolePct / 100
                    qk = CharPar(n, 5)
                    sum = sum + comp * qk
                End If
            End If
        Next
        ' This is a mole-fraction weighted mean when the percentages total 100. 90 % at 0.2 and 10
        ' % at 0 give 0.18.
        fcnQuadrupole = sum
    End Function

    Private Function fcnMixHighTemp() As Double
        Dim first As Integer
        Dim comp, value, st1 As Double
        value = 0
        For first = LowerBound To UpperBound
            If GasMixtureProperties.GasComp(first).Selected Then 'Only select gasses are used
                comp = GasMixtureProperties.GasComp(first).MolePct / 100
                st1 = htTable(SyncZFactorTables(GasMixtureProperties.GasComp(first).GasName))
                ' Only like terms contribute: each selected component adds its squared mole
                ' fraction times its htTable entry, so 90 % with an entry of 1 adds 0.81.
                value = value + (comp ^ 2) * st1
            End If
        Next first
        fcnMixHighTemp = value
    End Function

#End Region

End Class
End Namespace
