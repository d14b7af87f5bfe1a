' Computes flow readings for a gas flow element from the current pressures, temperature and
' humidity, and holds the gas property tables those readings depend on. LoadGasArrays fills a
' viscosity-coefficient table and a molecular-weight table. SetActiveGas copies one row of the
' first table into ActiveGasArray. CalcFlow then reads that row and the shared glb_ sensor values
' and sets density, viscosity, actual and corrected flow, and converted flows in class-level
' fields. ConvertUnits separately turns the raw sensor values into display strings. The tables
' must be loaded before SetActiveGas runs, and SetActiveGas must run before CalcFlow.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Namespace VFI
Partial Friend Class SoftFlow



    '*************************************************************************************************


    '*************************************************************************************************
    '**************************************************************************************************

    Public Sub CalcFlow()
        'Calculates sDensity_Flowing, sViscFlow, sViscWet, fCorrVolFlow,
        ' fMassFlow

        '/************************************************************************************/
        'Purpose : Performs the Volumetric flow calculations


        Dim nDxGas As Integer
        Dim strGas As String                'temp string for the Gas name.


        ' CalcFlow works in a fixed order: density, then viscosity, then the humidity correction,
        ' then the flow curve, then corrected flow and unit conversion, because each step reads
        ' fields that an earlier step set. The gas tests compare upper-cased text, so "Air" and
        ' "AIR" both match.
        If UCase(ActiveGasArray.strGas) = "AIR" Then

            ' Only air density also takes relative humidity into account.
            glb_sDensity_Flowing = fcnDensity_Air(glb_APValue, glb_TDegF, glb_RH)

        ElseIf UCase(ActiveGasArray.strGas) = "NATURAL GAS" Or UCase(ActiveGasArray.strGas) = "GAS MIXTURE" Then    'e.g.if Nat. gas or mixture use Methane as approximation

            ' Natural gas and gas mixtures take their density from the Methane row of the
            ' viscosity table rather than from ActiveGasArray.
            nDxGas = ViscTableEntry("METHANE")
            glb_sDensity_Flowing = fcnDensity_Gas(ViscCoeff(nDxGas), glb_TDegF, glb_APValue)

        Else                                                                                                        'else just use the current gas

            ' Any other gas uses the coefficients that SetActiveGas copied into ActiveGasArray.
            glb_sDensity_Flowing = fcnDensity_Gas(ActiveGasArray, glb_TDegF, glb_APValue)
        End If

        'Calculate the flowing viscosity from the viscosity module.
        'first CASE just like others above
        '20090223 adds Hydrogen use HGasVisc module
        '20090223 adds Gas Mixture to use MBWR equation to calculate viscosity

        Select Case UCase(ActiveGasArray.strGas)                          'can handle different viscosity functions for different gases
            ' The viscosity branch is chosen apart from the density branch. Air and hydrogen have
            ' their own functions, both mixture names use the mixture calculation, and every other
            ' name falls through to GasVisc with the active row.
            Case "AIR"
                glb_sViscFlow = AirGasVisc(glb_TDegF)
            Case "HYDROGEN"
                glb_sViscFlow = HGasVisc(ActiveGasArray, glb_TDegF)      'hydrogen use HGasVisc module to calculate viscosity
                                                                        'change for E.cpa CV0212 on 8/14/09 
            Case "GAS MIXTURE"
                glb_sViscFlow = CalcViscosityOfMix()     'mixture use MBWR equation to calculate viscosity
            Case "NATURAL GAS" ' for cpa CV0214
                glb_sViscFlow = CalcViscosityOfMix()     'mixture use MBWR equation to calculate viscosity
            Case Else
                glb_sViscFlow = GasVisc(ActiveGasArray, glb_TDegF)
        End Select

        ' fcnRHViscCorr sets glb_sRHViscCorr, which the next line and both flow equations read, so
        ' it must run before them.
        fcnRHViscCorr()         'Calc viscosity correction for RH
        ' Wet viscosity is the dry-gas viscosity scaled by the humidity factor. Only the Universal
        ' equation receives it as a value; the Classical path forms the same product inline.
        glb_sViscWet = glb_sViscFlow * glb_sRHViscCorr

        'Calculate the standard cuft per min flowrate based on present DP and flowing
        'viscosity and visc corr
        'Universal equation- cfm = flowing density width/visc. times the DP

        'This section added to correctly compute Flow Quantity in for LFE style probe

        If Left(UCase(InputLFEData.FlowCalcEqu), 1) = "C" Then
            ' Only the first letter of FlowCalcEqu selects the equation. If it starts with neither
            ' C nor U, glb_CFMcurve and glb_sACFM keep their values from the previous call.
            glb_CFMcurve = Classical_Calc(glb_DPValue, InputLFEData.InputClassCoeff(0), InputLFEData.InputClassCoeff(1), InputLFEData.InputClassCoeff(2), _
            InputLFEData.InputClassCoeff(3), InputLFEData.InputClassCoeff(4), InputLFEData.InputClassCoeff(5))

            ' If either viscosity term is zero, the division is skipped and glb_sACFM keeps its
            ' previous value.
            If glb_sViscFlow <> 0 And glb_sRHViscCorr <> 0 Then
                ' The Classical curve is scaled by conStdVisc over the wet viscosity, so a gas
                ' twice as viscous as conStdVisc gives half the curve flow. For example, a curve
                ' value of 10 with a wet viscosity equal to conStdVisc gives 10.
                glb_sACFM = glb_CFMcurve * (conStdVisc / (glb_sViscFlow * glb_sRHViscCorr))
            End If
        ElseIf Left(UCase(InputLFEData.FlowCalcEqu), 1) = "U" Then
            ' The Universal equation already includes viscosity and density, so its result is used
            ' as the actual flow with no further scaling.
            glb_CFMcurve = Universal_Calc(glb_DPValue, InputLFEData.InputUnivCoeff(0), InputLFEData.InputUnivCoeff(1), InputLFEData.InputUnivCoeff(2), _
            InputLFEData.InputUnivCoeff(3), InputLFEData.InputUnivCoeff(4), glb_sViscWet, glb_sDensity_Flowing)
            glb_sACFM = glb_CFMcurve
        End If


        'Calc Corrected flow fNome= Q*D/Dref  Refs are pres and temp on cal. card.

        On Error Resume Next
        ' Corrected flow is actual flow times flowing density over the reference density. On Error
        ' Resume Next stays in effect for the rest of the method, so a statement from here on that
        ' raises an error is skipped and the method carries on.
        glb_sSCFM = glb_sACFM * glb_sDensity_Flowing / glb_FluidData.glb_sFldRefDens

        ' Both flows are formatted to nine decimals and, under Option Strict Off, converted back
        ' to numbers. When they differ by less than 0.001 percent, the corrected flow is set
        ' exactly equal to the actual flow. For example, actual 10 and corrected 10.00005 differ
        ' by 0.0005 percent, so corrected becomes 10.
        If Math.Abs((Format(glb_sSCFM, "#0.000000000") - Format(glb_sACFM, "#0.000000000")) / Format(glb_sACFM, "#0.000000000")) * 100 < 0.001 Then
            glb_sSCFM = glb_sACFM
        End If
        ' These converters read glb_sACFM and glb_sSCFM, so they must run after both values are
        ' final.
        glb_sVolumeFlow = ConvertVolumeFlowUnits()
        glb_sCorrVolFlow = ConvertCVolFlowUnits()
        glb_sMassFlow = ConvertMassUnits()
    End Sub

    ''' <summary>
    ''' Evaluates a fifth-order polynomial in differential pressure with A_Coeff as the constant.
    ''' For example, DP 2 with A 1, B 3 and the rest 0 gives 1 + 6 = 7.
    ''' </summary>
    Private Function Classical_Calc(ByVal DP_Value As Single, ByVal A_Coeff As Single, ByVal B_Coeff As Single, ByVal C_Coeff As Single, ByVal D_Coeff As Single, _
    ByVal E_Coeff As Single, ByVal F_Coeff As Single) As Single

        ' Term1 to Term6 are not declared in this function, so each call overwrites those outer
        ' variables with its individual terms.
        Term1 = A_Coeff
        Term2 = DP_Value * B_Coeff
        Term3 = (DP_Value ^ 2) * C_Coeff
        Term4 = (DP_Value ^ 3) * D_Coeff
        Term5 = (DP_Value ^ 4) * E_Coeff
        Term6 = (DP_Value ^ 5) * F_Coeff

        Classical_Calc = Term1 + Term2 + Term3 + Term4 + Term5 + Term6

    End Function

    ''' <summary>
    ''' Flow curve built from a polynomial in a density-pressure-viscosity term; the caller passes
    ''' wet viscosity and flowing density.
    ''' </summary>
    Private Function Universal_Calc(ByVal DP_Value As Single, ByVal A0_Coeff As Single, ByVal A1_Coeff As Single, ByVal A2_Coeff As Single, ByVal A3_Coeff As Single, _
    ByVal A4_Coeff As Single, ByVal lcl_Viscosity As Single, ByVal lcl_Density As Single) As Single

        Dim PR As Single

        ' Because ^ binds tighter than /, PR is density times DP over viscosity squared. For
        ' example, density 0.075, DP 4 and viscosity 0.5 give 0.3 / 0.25 = 1.2.
        PR = lcl_Density * DP_Value / lcl_Viscosity ^ 2

        ' The fourth-order polynomial in PR is multiplied by DP over viscosity. Continuing the
        ' example with A0 1, A1 2 and the rest 0: (1 + 2.4) × (4 / 0.5) = 3.4 × 8 = 27.2.
        Universal_Calc = (A0_Coeff + A1_Coeff * PR + A2_Coeff * PR ^ 2 + A3_Coeff * PR ^ 3 + A4_Coeff * PR ^ 4) * (DP_Value / lcl_Viscosity)

    End Function

    ''' <summary>
    ''' Keeps only characters that compare from "!" through "~" inclusive, so spaces, tabs and line
    ''' breaks are dropped. For example, "A b" becomes "Ab". An empty input returns an empty string.
    ''' </summary>
    Public Function MakeAscii(ByVal ParseStr As String) As String

        'Purpose : Will strip out all non Ascii characters
        '           from the given string.
        Dim ResultStr As String
        Dim CurrPsn As Integer
        ResultStr = ""
        ' Mid is 1-based, so the loop runs from 1 to Len; a zero-length string skips the loop
        ' entirely.
        For CurrPsn = 1 To Len(ParseStr)
            If (VB.Mid(ParseStr, CurrPsn, 1) >= "!") And (VB.Mid(ParseStr, CurrPsn, 1) <= "~") Then
                ResultStr = ResultStr + VB.Mid(ParseStr, CurrPsn, 1)
            End If
        Next CurrPsn
        MakeAscii = ResultStr
    End Function

    ''' <summary>
    ''' Copies the named gas's row into ActiveGasArray, or the row ViscTableEntry gives for "OTHER"
    ''' when the name is not matched. It then stores the caller's exact name in strGas. CalcFlow
    ''' branches on that stored name, so its density and viscosity choices follow the caller's name
    ''' even when the coefficients come from the fallback row.
    ''' </summary>
    Public Sub SetActiveGas(ByVal GasName As String)

        ' ViscTableEntry returns UBound(ViscCoeff) when nothing matches, so an index below that
        ' bound means the name was found.
        If ViscTableEntry(GasName) < UBound(ViscCoeff) Then
            ActiveGasArray = ViscCoeff(ViscTableEntry(GasName))
        Else
            ActiveGasArray = ViscCoeff(ViscTableEntry("OTHER"))
        End If

        '20090309 gas name doesn't save into LFE file, add to display when user change the gas selection
        '20100406 Add real gas name for all gas
        ActiveGasArray.strGas = GasName
    End Sub

    ''' <summary>
    ''' Builds both gas tables from constants, loads the Z-factor values and resets the
    ''' mixture-viscosity flags. ReDim discards whatever the arrays held, so any earlier
    ''' SetActiveGas must be repeated after a reload. The ViscCoeff rows are tied together only by
    ''' index: entry n of strGas, a, b, c, D and m all describe the same gas. A new gas must
    ''' therefore get the same index in every block.
    ''' </summary>
    Public Sub LoadGasArrays()

        ' Rows 0 to 38 are filled below; any rows past 38 keep default field values.
        ReDim ViscCoeff(0 To MaxGasComponents - 1)

        ' ViscTableEntry matches names case-insensitively, so the capitalisation here does not
        ' affect lookups. Ethene and Ethylene, and Helium 4 and Helium, carry identical values in
        ' every block below, so either name of a pair gives the same results.
        ViscCoeff(0).strGas = "Acetylene"
        ViscCoeff(1).strGas = "Air"
        ViscCoeff(2).strGas = "Argon"
        ViscCoeff(3).strGas = "Benzene"
        ViscCoeff(4).strGas = "Carbon Dioxide"
        ViscCoeff(5).strGas = "Carbon Monoxide"
        ViscCoeff(6).strGas = "CycloHexane"
        ViscCoeff(7).strGas = "Hydrogen"
        ViscCoeff(8).strGas = "Hydrogen Sulfide"
        ViscCoeff(9).strGas = "Ethane"
        ViscCoeff(10).strGas = "Ethene"
        ViscCoeff(11).strGas = "Ethylene"
        ViscCoeff(12).strGas = "Helium 3"
        ViscCoeff(13).strGas = "Helium 4"
        ViscCoeff(14).strGas = "Helium"
        ViscCoeff(15).strGas = "IsoButane"
        ViscCoeff(16).strGas = "IsoHeptane"
        ViscCoeff(17).strGas = "IsoHexane"
        ViscCoeff(18).strGas = "IsoPentane"
        ViscCoeff(19).strGas = "Methane"
        ViscCoeff(20).strGas = "n-Butane"
        ViscCoeff(21).strGas = "n-Decane"
        ViscCoeff(22).strGas = "n-Heptane"
        ViscCoeff(23).strGas = "n-Hexane"
        ViscCoeff(24).strGas = "n-Nonane"
        ViscCoeff(25).strGas = "n-Octane"
        ViscCoeff(26).strGas = "n-Pentane"
        ViscCoeff(27).strGas = "Neon"
        ViscCoeff(28).strGas = "Nitrogen"
        ViscCoeff(29).strGas = "Oxygen"
        ViscCoeff(30).strGas = "Ozone"
        ViscCoeff(31).strGas = "Propane"
        ViscCoeff(32).strGas = "Propane2"
        ViscCoeff(33).strGas = "Propene"
        ViscCoeff(34).strGas = "Sulfur Dioxide"
        ViscCoeff(35).strGas = "Toluene"
        ViscCoeff(36).strGas = "Water"
        ViscCoeff(37).strGas = "Xenon"
        ViscCoeff(38).strGas = "Xylene"

        ' The a, b, c, D and m fields of a row reach GasVisc, HGasVisc and fcnDensity_Gas as a
        ' whole row, through ActiveGasArray or the Methane row in CalcFlow.
        ViscCoeff(0).a = 0.0000012
        ViscCoeff(1).a = 0.00000144
        ViscCoeff(2).a = 0.000000839
        ViscCoeff(3).a = 0.0000000313
        ViscCoeff(4).a = 0.00000215
        ViscCoeff(5).a = 0.00000111
        ViscCoeff(6).a = 0.0000000677
        ViscCoeff(7).a = 0.000000156
        ViscCoeff(8).a = 0.000000429
        ViscCoeff(9).a = 0.00000782
        ViscCoeff(10).a = 0.00000208
        ViscCoeff(11).a = 0.00000208
        ViscCoeff(12).a = 0.000000434
        ViscCoeff(13).a = 0.000000325
        ViscCoeff(14).a = 0.000000325
        ViscCoeff(15).a = 0.000000178
        ViscCoeff(16).a = 0.00000101
        ViscCoeff(17).a = 0.00000112
        ViscCoeff(18).a = 0.00000128
        ViscCoeff(19).a = 0.0000132
        ViscCoeff(20).a = 0.0000103
        ViscCoeff(21).a = 0.0000000264
        ViscCoeff(22).a = 0.00000108
        ViscCoeff(23).a = 0.00000294
        ViscCoeff(24).a = 0.000000021
        ViscCoeff(25).a = 0.0000000105
        ViscCoeff(26).a = 0.000000682
        ViscCoeff(27).a = 0.000000835
        ViscCoeff(28).a = 0.000000763
        ViscCoeff(29).a = 0.000000804
        ViscCoeff(30).a = 0.000000425
        ViscCoeff(31).a = 0.00000016
        ViscCoeff(32).a = 0.00000221
        ViscCoeff(33).a = 0.00000879
        ViscCoeff(34).a = 0.000000686
        ViscCoeff(35).a = 0.0000000292
        ViscCoeff(36).a = 0.0000027
        ViscCoeff(37).a = 0.00000139
        ViscCoeff(38).a = 0.0092

        ViscCoeff(0).b = 0.495
        ViscCoeff(1).b = 0.52
        ViscCoeff(2).b = 0.618
        ViscCoeff(3).b = 0.968
        ViscCoeff(4).b = 0.46
        ViscCoeff(5).b = 0.534
        ViscCoeff(6).b = 0.837
        ViscCoeff(7).b = 0.706
        ViscCoeff(8).b = 0.672
        ViscCoeff(9).b = 0.273
        ViscCoeff(10).b = 0.416
        ViscCoeff(11).b = 0.416
        ViscCoeff(12).b = 0.646
        ViscCoeff(13).b = 0.716
        ViscCoeff(14).b = 0.716
        ViscCoeff(15).b = 0.695
        ViscCoeff(16).b = 0.456
        ViscCoeff(17).b = 0.454
        ViscCoeff(18).b = 0.441
        ViscCoeff(19).b = 0.18
        ViscCoeff(20).b = 0.208
        ViscCoeff(21).b = 0.949
        ViscCoeff(22).b = 0.467
        ViscCoeff(23).b = 0.354
        ViscCoeff(24).b = 0.985
        ViscCoeff(25).b = 1.08
        ViscCoeff(26).b = 0.524
        ViscCoeff(27).b = 0.645
        ViscCoeff(28).b = 0.588
        ViscCoeff(29).b = 0.605
        ViscCoeff(30).b = 0.594
        ViscCoeff(31).b = 0.7531
        ViscCoeff(32).b = 0.382
        ViscCoeff(33).b = 0.232
        ViscCoeff(34).b = 0.611
        ViscCoeff(35).b = 0.965
        ViscCoeff(36).b = 0.498
        ViscCoeff(37).b = 0.579
        ViscCoeff(38).b = -0.584

        ViscCoeff(0).c = 291
        ViscCoeff(1).c = 108
        ViscCoeff(2).c = 75.4
        ViscCoeff(3).c = 7.9
        ViscCoeff(4).c = 290
        ViscCoeff(5).c = 94.7
        ViscCoeff(6).c = 36.7
        ViscCoeff(7).c = -5.87
        ViscCoeff(8).c = 167
        ViscCoeff(9).c = 981
        ViscCoeff(10).c = 353
        ViscCoeff(11).c = 353
        ViscCoeff(12).c = 1.26
        ViscCoeff(13).c = -9.6
        ViscCoeff(14).c = -9.6
        ViscCoeff(15).c = 25
        ViscCoeff(16).c = 360
        ViscCoeff(17).c = 375
        ViscCoeff(18).c = 354
        ViscCoeff(19).c = 718
        ViscCoeff(20).c = 1010
        ViscCoeff(21).c = 71
        ViscCoeff(22).c = 502
        ViscCoeff(23).c = 718
        ViscCoeff(24).c = 52.5
        ViscCoeff(25).c = -36.5
        ViscCoeff(26).c = 274
        ViscCoeff(27).c = 11.6
        ViscCoeff(28).c = 67.8
        ViscCoeff(29).c = 70.3
        ViscCoeff(30).c = -17.8
        ViscCoeff(31).c = 142
        ViscCoeff(32).c = 405
        ViscCoeff(33).c = 800
        ViscCoeff(34).c = 217
        ViscCoeff(35).c = 0
        ViscCoeff(36).c = 1260
        ViscCoeff(37).c = 184
        ViscCoeff(38).c = 3130

        ViscCoeff(0).D = 0
        ViscCoeff(1).D = 0
        ViscCoeff(2).D = -433
        ViscCoeff(3).D = 0
        ViscCoeff(4).D = 0
        ViscCoeff(5).D = 0
        ViscCoeff(6).D = 0
        ViscCoeff(7).D = 210
        ViscCoeff(8).D = 0        '20090323 value removed as it looks wrong
        ViscCoeff(9).D = -30300
        ViscCoeff(10).D = 0      '' 20090113: replace the ethylene with all 0.
        ViscCoeff(11).D = 0
        ViscCoeff(12).D = -15.2
        ViscCoeff(13).D = 107
        ViscCoeff(14).D = 107
        ViscCoeff(15).D = 12100       ' 20090112: replace iButane
        ViscCoeff(16).D = 0
        ViscCoeff(17).D = 0
        ViscCoeff(18).D = 0
        ViscCoeff(19).D = -8900        '20090320 changed
        ViscCoeff(20).D = 8100      ' 20090112: replace first air data
        ViscCoeff(21).D = 0
        ViscCoeff(22).D = 0
        ViscCoeff(23).D = 0
        ViscCoeff(24).D = 0
        ViscCoeff(25).D = 0
        ViscCoeff(26).D = 0
        ViscCoeff(27).D = 0
        ViscCoeff(28).D = 0
        ViscCoeff(29).D = 0
        ViscCoeff(30).D = 0
        ViscCoeff(31).D = 0
        ViscCoeff(32).D = 0
        ViscCoeff(33).D = 12000
        ViscCoeff(34).D = 0
        ViscCoeff(35).D = 0
        ViscCoeff(36).D = -19600
        ViscCoeff(37).D = 0
        ViscCoeff(38).D = 3980000

        ViscCoeff(0).m = 39.94
        ViscCoeff(1).m = 28.951
        ViscCoeff(2).m = 39.948
        ViscCoeff(3).m = 78.114
        ViscCoeff(4).m = 44.01
        ViscCoeff(5).m = 28.011
        ViscCoeff(6).m = 84.161
        ViscCoeff(7).m = 2.016
        ViscCoeff(8).m = 34.082
        ViscCoeff(9).m = 30.07
        ViscCoeff(10).m = 28.054
        ViscCoeff(11).m = 28.054
        ViscCoeff(12).m = 3.016
        ViscCoeff(13).m = 4.003
        ViscCoeff(14).m = 4.003
        ViscCoeff(15).m = 58.123
        ViscCoeff(16).m = 100.204
        ViscCoeff(17).m = 86.177
        ViscCoeff(18).m = 72.15
        ViscCoeff(19).m = 16.043
        ViscCoeff(20).m = 58.123
        ViscCoeff(21).m = 142.285
        ViscCoeff(22).m = 100.204
        ViscCoeff(23).m = 86.177
        ViscCoeff(24).m = 128.258
        ViscCoeff(25).m = 114.231
        ViscCoeff(26).m = 72.15
        ViscCoeff(27).m = 20.18
        ViscCoeff(28).m = 28.013
        ViscCoeff(29).m = 31.999
        ViscCoeff(30).m = 47.998
        ViscCoeff(31).m = 44.0972
        ViscCoeff(32).m = 44.098
        ViscCoeff(33).m = 42.081
        ViscCoeff(34).m = 64.065
        ViscCoeff(35).m = 92.141
        ViscCoeff(36).m = 18.015
        ViscCoeff(37).m = 131.29
        ViscCoeff(38).m = 106.167

        'b (CPAs
        'A (CPAs
        'c (CPAs)
        'd (CPAs)
        'M (kg/kmol)

        'load the gas molecular weight table
        '+++added 20090316+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        ReDim GasMoleWt(0 To errNO_REG_SELECT - 1)

        ' GasMoleWt lists gases in a different order from ViscCoeff and omits several of them. For
        ' example, Methane is row 3 here but 19 there. The two tables can therefore only be joined
        ' by name, as GetMoleWt does.
        GasMoleWt(0).GasName = "Acetylene"
        GasMoleWt(1).GasName = "Air"
        GasMoleWt(2).GasName = "Argon"
        GasMoleWt(3).GasName = "Methane"
        GasMoleWt(4).GasName = "Carbon Dioxide"
        GasMoleWt(5).GasName = "Carbon Monoxide"
        GasMoleWt(6).GasName = "Ethane"
        GasMoleWt(7).GasName = "Ethylene"
        GasMoleWt(8).GasName = "Helium"
        GasMoleWt(9).GasName = "Helium 3"
        GasMoleWt(10).GasName = "Helium 4"
        GasMoleWt(11).GasName = "Hydrogen"
        GasMoleWt(12).GasName = "Hydrogen Sulfide"
        GasMoleWt(13).GasName = "IsoButane"
        GasMoleWt(14).GasName = "IsoHexane"
        GasMoleWt(15).GasName = "IsoPentane"
        GasMoleWt(16).GasName = "n-Butane"
        GasMoleWt(17).GasName = "n-Decane"
        GasMoleWt(18).GasName = "n-Heptane"
        GasMoleWt(19).GasName = "n-Hexane"
        GasMoleWt(20).GasName = "n-Nonane"
        GasMoleWt(21).GasName = "n-Octane"
        GasMoleWt(22).GasName = "n-Pentane"
        GasMoleWt(23).GasName = "Nitrogen"
        GasMoleWt(24).GasName = "Neon"
        GasMoleWt(25).GasName = "Oxygen"
        GasMoleWt(26).GasName = "Ozone"
        GasMoleWt(27).GasName = "Propane"
        GasMoleWt(28).GasName = "Sulfur Dioxide"
        GasMoleWt(29).GasName = "Water"
        GasMoleWt(30).GasName = "Xenon"

        GasMoleWt(0).MoleWt = 26.038
        ' Air takes its weight from AirMoleWt rather than from a literal as the other rows do.
        GasMoleWt(1).MoleWt = AirMoleWt
        GasMoleWt(2).MoleWt = 39.948
        GasMoleWt(3).MoleWt = 16.043
        GasMoleWt(4).MoleWt = 44.01
        GasMoleWt(5).MoleWt = 28.0105
        GasMoleWt(6).MoleWt = 30.0701
        GasMoleWt(7).MoleWt = 28.054
        GasMoleWt(8).MoleWt = 4.0026
        GasMoleWt(9).MoleWt = 3.016
        GasMoleWt(10).MoleWt = 4.003
        GasMoleWt(11).MoleWt = 2.0159
        GasMoleWt(12).MoleWt = 34.082
        GasMoleWt(13).MoleWt = 58.1243
        GasMoleWt(14).MoleWt = 86.177
        GasMoleWt(15).MoleWt = 72.15
        GasMoleWt(16).MoleWt = 58.123
        GasMoleWt(17).MoleWt = 142.286
        GasMoleWt(18).MoleWt = 100.205
        GasMoleWt(19).MoleWt = 86.178
        GasMoleWt(20).MoleWt = 128.259
        GasMoleWt(21).MoleWt = 114.232
        GasMoleWt(22).MoleWt = 72.1514
        GasMoleWt(23).MoleWt = 28.0134
        GasMoleWt(24).MoleWt = 20.183
        GasMoleWt(25).MoleWt = 31.9988
        GasMoleWt(26).MoleWt = 47.998
        GasMoleWt(27).MoleWt = 44.0972
        GasMoleWt(28).MoleWt = 64.063
        GasMoleWt(29).MoleWt = 18.01534
        GasMoleWt(30).MoleWt = 131.3

        '20090328
        LoadZFactorValues()

        '20090223 for gas mixture viscosity calculation
        useMBWR = False  'initial to false
        ' Each reload of the tables leaves both mixture-viscosity flags False.
        useBWR = False  'initial to false

    End Sub

    ''' <summary>
    ''' Searches GasMoleWt by name, case-insensitively, and returns the first match's weight; a
    ''' missing name raises an error with "SoftFlow.FlowCalc" as source and the name in the message.
    ''' </summary>
    Public Function GetMoleWt(ByVal NameOfGas As String) As Single

        Dim n As Integer

        For n = 0 To UBound(GasMoleWt) - 1
            If UCase(GasMoleWt(n).GasName) = UCase(NameOfGas) Then Exit For
        Next n

        ' If the loop ends without Exit For, n is left one past its last value, which is
        ' UBound(GasMoleWt). So n below that bound means a match was found.
        If n < UBound(GasMoleWt) Then
            GetMoleWt = GasMoleWt(n).MoleWt
        Else
            VB.Err.Raise(-1, "SoftFlow.FlowCalc", "Could not locate " & NameOfGas & Chr(13) + Chr(10) & "in the gas molecular weight table")
            GetMoleWt = 1
        End If
    End Function

    ''' <summary>
    ''' After LoadGasArrays, returns the index of the first row whose name matches
    ''' case-insensitively, or UBound(ViscCoeff) as the not-found marker that SetActiveGas tests
    ''' for.
    ''' </summary>
    Public Function ViscTableEntry(ByVal GasName As String) As Integer
        'Finds the row of the ViscArray
        'table whose values correspond to a given standard gas.

        Dim i As Integer

        For i = 0 To UBound(ViscCoeff) - 1
            If UCase(ViscCoeff(i).strGas) = UCase(GasName) Then
                ViscTableEntry = i
                Exit For
            Else
                ' The marker is rewritten on every row that does not match, and Exit For stops the
                ' matched index from being overwritten by later rows.
                ViscTableEntry = UBound(ViscCoeff)
            End If             'change for E.cpa CV0212 on 8/14/09
        Next i

    End Function


    ''' <summary>
    ''' Turns the raw sensor readings into strings in the user's units and stores them in
    ''' ConvertedSensorData. The numeric results are assigned to String variables, which Option
    ''' Strict Off converts implicitly.
    ''' </summary>
    Public Sub ConvertUnits()

        Dim strLocalAP As String
        Dim strLocalDP As String
        Dim strLocalRH As String
        Dim strLocalT As String
        Dim strLocalDPCutOff As String

        If UsingGaugeSensor Then
            ' Absolute pressure is held in PSIA and multiplied by the PSIA-to-user-unit factor,
            ' and both branches apply that same conversion.
            strLocalAP = (glb_APValue * ConvertPressureUnits("PSIA", glb_strPressUnits))
        Else
            strLocalAP = (glb_APValue * ConvertPressureUnits("PSIA", glb_strPressUnits))    '20080724 changed sPSIG_IN_SI to sPSIA_IN_SI.
        End If
        ' Differential pressure is converted from the transmitter's own unit, looked up through
        ' NodeUnitsArray(1), rather than from a fixed unit.
        strLocalDP = (ConvertPressureUnits(SmartXmitUnits(NodeUnitsArray(1)), glb_strdPUnits) * glb_DPValue)


        ' The DP cutoff from the flow element data is converted for the selected dP unit before it
        ' is stored.
        strLocalDPCutOff = ConvertToH2OCutOff(glb_strdPUnits, InputLFEData.DPCutOff)
        ConvertedSensorData.strConvDPCutOff = strLocalDPCutOff

        ConvertedSensorData.strConvAP = strLocalAP

        'glb_APValue       'Absolute Pressure to AP converted string
        ConvertedSensorData.strConvDP = strLocalDP
        'glb_DPValue       'Differential Pressure to dP converted string
        ConvertedSensorData.strConvRH = glb_RH 'Relative Humidity string
        'glb_RH
        ConvertedSensorData.strConvTemp = StandardTempToUserTemp(glb_TDegF) '' Temperature to T converted string
        'glb_TDegF
    End Sub

    ''' <summary>
    ''' glb_sACFM is in cubic feet per minute, the case that is returned unchanged. Other units
    ''' multiply by 28.316 litres, 0.028316 cubic metres or 28316 cc per cubic foot, and divide or
    ''' multiply by 60 for seconds or hours. For example, 10 cfm in "liters/hr." is 10 × 28.316 × 60
    ''' = 16989.6. Unit strings must match exactly, including case and the trailing period.
    ''' </summary>
    Public Function ConvertVolumeFlowUnits() As Single

        Select Case glb_strVolFlowUnits
            Case "cuFt/sec."
                ConvertVolumeFlowUnits = glb_sACFM / 60
            Case "liters/sec."
                ConvertVolumeFlowUnits = glb_sACFM * 28.316 / 60.0
            Case "cuMeter/sec."
                ConvertVolumeFlowUnits = glb_sACFM * 0.028316 / 60.0
            Case "cc/sec."
                ConvertVolumeFlowUnits = glb_sACFM * 28316 / 60
            Case "cuFt/min."
                ConvertVolumeFlowUnits = glb_sACFM
            Case "liters/min."
                ConvertVolumeFlowUnits = glb_sACFM * 28.316
            Case "cuMeter/min."
                ConvertVolumeFlowUnits = glb_sACFM * 0.028316
            Case "cc/min."
                ConvertVolumeFlowUnits = glb_sACFM * 28316
            Case "cuFt/hr."
                ConvertVolumeFlowUnits = glb_sACFM * 60
            Case "liters/hr."
                ConvertVolumeFlowUnits = glb_sACFM * 28.316 * 60.0
            Case "cuMeter/hr."
                ConvertVolumeFlowUnits = glb_sACFM * 0.028316 * 60.0
            Case "cc/hr."
                ConvertVolumeFlowUnits = glb_sACFM * 28316 * 60
            Case Else

                ' A unit string that matches no case returns 1.0, not the unconverted flow.
                ConvertVolumeFlowUnits = 1.0 ' Default value
        End Select
    End Function

    ''' <summary>
    ''' Uses the same factors and unit strings as ConvertVolumeFlowUnits, applied to glb_sSCFM
    ''' instead of glb_sACFM.
    ''' </summary>
    Public Function ConvertCVolFlowUnits() As Single
        'Converts the corrected volume flow
        'to the user specified corrected volume
        'flow units.

        Dim TmpConv As Single

        Select Case glb_strCorrVFlowUnits
            Case "cuFt/sec."
                TmpConv = glb_sSCFM / 60
            Case "liters/sec."
                TmpConv = glb_sSCFM * 28.316 / 60.0
            Case "cuMeter/sec."
                TmpConv = glb_sSCFM * 0.028316 / 60.0
            Case "cc/sec."
                TmpConv = glb_sSCFM * 28316 / 60
            Case "cuFt/min."
                TmpConv = glb_sSCFM
            Case "liters/min."
                TmpConv = glb_sSCFM * 28.316
            Case "cuMeter/min."
                TmpConv = glb_sSCFM * 0.028316
            Case "cc/min."
                TmpConv = glb_sSCFM * 28316
            Case "cuFt/hr."
                TmpConv = glb_sSCFM * 60
            Case "liters/hr."
                TmpConv = glb_sSCFM * 28.316 * 60.0
            Case "cuMeter/hr."
                TmpConv = glb_sSCFM * 0.028316 * 60.0
            Case "cc/hr."
                TmpConv = glb_sSCFM * 28316 * 60
        End Select

        ' For an unmatched unit TmpConv keeps its default, so the corrected flow returns 0,
        ' whereas the actual-flow converter returns 1.0.
        ConvertCVolFlowUnits = TmpConv

    End Function

End Class
End Namespace
