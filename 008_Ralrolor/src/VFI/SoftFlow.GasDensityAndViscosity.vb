' Computes gas density and viscosity for the flow calculations. Density comes from Newton
' iterations on equations of state: a composition-driven mixture equation in fcnMolDensityCalc, a
' BWR form for four named gases and a modified BWR form for seven. Each solver converges on molar
' density, and the two BWR solvers then convert it to mass density. CalcGasDensity,
' CalcGasViscosity and CalculateGasProperties map a gas name to a ViscCoeff row, clear and then
' set the shared useBWR, useMBWR and b_NatGasSelected flags, and evaluate at the shared standard
' temperature and pressure. Mixtures take their values from GasMixtureProperties, and
' CalcViscosityOfMix averages the component viscosities.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Namespace VFI
Partial Friend Class SoftFlow
	
	'Constants
	' TSK Correlation Predefined Gases List
	' --------------------------------------------------
	' --------------------------------------------------


    Function fcnMolDensityCalc(ByVal lcl_GasEquData As GasData, ByVal AbsTemp As Double, ByVal Ppsi As Single) As Double
        ' Converts psi to MPa, which matches the gas constant 0.0083144 used in the residual
        ' below. The result is stored back into the Single parameter.
        Ppsi = Ppsi * 0.006894757
        Dim TempA, TempBn As Long
        Dim TempBni, d1, d2, TempMa As Double
        Dim TempK As Long
        Dim TempM As Double
        Dim d_ As Double 'mol density
        Dim d_ig As Double
        Dim TempDsum, TempDsumDeriv, TempNumer, TempDenom As Double
        Dim TempBnK, TempBnExp, TempBnSum As Double
        Dim M_TempSum, Fx, FxRatio As Double
        Dim K_Index As Integer
        Dim ExitLOOP As Integer
        ' Ideal-gas starting point in kmol/m3, with pressure turned back into Pa for the 8314.33
        ' constant. For example, 0.101325 MPa at 288.15 K gives 101325 / 2395774, about 0.0423.
        d_ = (Ppsi * 1000000) / (8314.33! * AbsTemp) ' Fletcher's initial guess at density
        ' The mixture size factor is fixed for the whole solve. It scales density into d_ig as
        ' Ma^3 times d on every pass.
        TempMa = fcnMixSize()
        ExitLOOP = 0
        ' Iterate on d to find the density
        Do
            ' this method, is from Fletcher reports, is the same as Dykstra, 2003
            ' only difference is the residual derivative uses the ideal molar density
            ' not the real molar density.
            d_ig = Math.Pow(TempMa, 3) * d_
            ' Temperature-only sum over indices 13 to 18. It is reused both in the residual and in
            ' the derivative denominator.
            TempDsum = 0
            K_Index = 13
            Do While K_Index <= 18 ' ideal molar density is always from temp coeff ~ 13 to 18
                TempM = StatePar(K_Index, 5) ' M goes into the or T part of generalized equation
                TempBni = fcnComposition(K_Index)
                TempDenom = TempBni * Math.Pow(AbsTemp, -TempM)
                TempDsum = TempDsum + TempDenom
                K_Index = K_Index + 1
            Loop
            ' Next get the summation part of the derivative of the residual
            TempDsumDeriv = 0
            M_TempSum = 0
            K_Index = 13
            Do While (K_Index <= 58)
                TempBni = fcnComposition(K_Index)
                TempBn = cnTable(K_Index)
                TempK = knTable(K_Index)
                TempA = bnTable(K_Index)
                TempM = StatePar(K_Index, 5) ' M goes into the or T part of generalized equation
                If (-TempBn * Math.Pow(d_ig, TempK) >= 709.782712893) Then
                    Err.Raise(-1, "SoftFlow.FlowCalc", "There has been an error calculating mole density 'd' coefficent")
                    GoTo CleanUp
                End If
                TempBnK = TempK * TempBn * Math.Pow(TempMa, 3 * TempA + 3 * TempK)
                TempBnExp = Math.Exp(-TempBn * Math.Pow(d_, TempK) * Math.Pow(TempMa, 3 * TempK))
                TempDenom = TempBni * Math.Pow(AbsTemp, -TempM)
                TempNumer = Math.Pow(d_, (TempA + TempK))
                TempDsumDeriv = TempDsumDeriv + (TempDenom) * (TempA - TempBn * TempK * Math.Pow(d_ig, TempK)) * Math.Pow(d_ig, TempA) * Math.Exp(-TempBn * Math.Pow(d_ig, TempK))

                M_TempSum = M_TempSum + ((TempA + 1) * ((TempDenom) * TempA * Math.Pow(d_, TempA) * Math.Pow(TempMa, 3 * TempA)) * TempBnExp - (TempDenom) * TempA * TempNumer * TempBnK * TempBnExp - (TempK + TempA + 1) * ((TempDenom) * TempBnK * TempNumer) * TempBnExp + (TempDenom) * TempBnK * Math.Pow(d_, (TempK + TempA + 1)) * (TempK * TempBn * Math.Pow(d_, (TempK - 1)) * Math.Pow(TempMa, 3 * TempK) * TempBnExp))
                K_Index = K_Index + 1
            Loop
            TempBnSum = TempDsum + TempDsumDeriv

            ' Residual F(d): model pressure in MPa minus the target pressure. It is zero at the
            ' solved density.
            Fx = -(Ppsi) + d_ * 0.0083144 * AbsTemp * (1 + d_ * fcnVirialCoeff(AbsTemp) - d_ig * (TempBnSum))
            ' now calculate the next estimate for 'd'
            FxRatio = (Fx) / (0.0083144 * AbsTemp + 2 * 0.0083144 * AbsTemp * d_ * fcnVirialCoeff(AbsTemp) - 2 * d_ * 0.0083144 * AbsTemp * Math.Pow(TempMa, 3) * (TempDsum) + 0.0083144 * AbsTemp * (M_TempSum))
            d1 = d_ - (FxRatio)
            d2 = (d_ - d1)
            ExitLOOP = ExitLOOP + 1
            d_ = d1
        Loop While (Math.Abs(d2) > Math.Abs(0.00003)) And (ExitLOOP <= 10)

CleanUp:
        ' d1 is the last Newton estimate, which the loop has also copied into d_.
        fcnMolDensityCalc = d1
	End Function
    
	''' <summary>
	''' Newton solve of the BWR pressure equation for one of four gases, returning mass density
	''' after unit conversion.
	''' </summary>
	Function fcnDensityBWR(ByVal TempK As Single, ByVal PressmPa As Single, ByVal lcl_GasEquData As GasData) As Double
		
        Dim Pest, d_est As Double
        Dim ddes_Real As Double
		'UPGRADE_NOTE: i was upgraded to i_Renamed. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
        Dim i_Renamed As Integer

		Dim LoopCnter As Integer
        Dim B0 As Double
        Dim A0 As Double
        Dim cc As Double
        Dim aa As Double
        Dim b As Double
        Dim cc_tk4 As Double
        Dim C As Double
        Dim Gamma As Double
		'UPGRADE_NOTE: dFdx was upgraded to dFdx_Renamed. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
        Dim dFdx_Renamed As Double
        '******************** Modify the BWR paramters here.
        d_est = PressmPa / (8314.33! * TempK)
        ' first determine what gas we are working with
        If UCase(BWRentry.GasName) <> UCase(lcl_GasEquData.strGas) Then
            Select Case lcl_GasEquData.strGas
                Case "Carbon Dioxide"
                    i_Renamed = 1
                Case "Propane"
                    i_Renamed = 2
                Case "Sulfur Dioxide"
                    i_Renamed = 3
                Case "Nitrogen"
                    i_Renamed = 4
            End Select
        End If
        ' Eight coefficients are read from the selected BWRcoeff row. Columns 1 to 6 carry the
        ' units noted beside them.
        A0 = BWRcoeff(i_Renamed, 1) 'bar m6 kmol-2
        aa = BWRcoeff(i_Renamed, 2) 'bar m9 kmol-3
        cc = BWRcoeff(i_Renamed, 3) 'bar m6 K kmol-2
        B0 = BWRcoeff(i_Renamed, 4) 'm3 kmol-1
        b = BWRcoeff(i_Renamed, 5) 'm6 kmol-2
        cc_tk4 = BWRcoeff(i_Renamed, 6) 'm9 K kmol-3
        C = BWRcoeff(i_Renamed, 7)
        Gamma = BWRcoeff(i_Renamed, 8)

        ' From Rathnasiri,2006
        ' Tk = temp in K; Pest = P est in mPa; d_est  = kmol/m3
        LoopCnter = 1
        Do While LoopCnter <= 10000
            ' Residual: BWR pressure at d_est minus the target pressure. The polynomial in d is
            ' capped by the d^3(1+γd^2)e^(-γd^2) term.
            Pest = -PressmPa + 8314.33! * TempK * d_est + (A0 * 8314.33! * TempK - aa - cc / TempK ^ 2) * ((d_est) ^ 2) + (B0 * 8314.33! * TempK - b) * (d_est ^ 3) + b * C * d_est ^ 6 + cc_tk4 * d_est ^ 3 / (TempK ^ 2) * (1 + Gamma * d_est ^ 2) * Math.Exp(-Gamma * d_est ^ 2)
            ' Analytic derivative of the residual. The exponential term is differentiated by the
            ' product rule, giving the two bracketed groups.
            dFdx_Renamed = 8314.33! * TempK + 2 * (A0 * 8314.33! * TempK - aa - cc / TempK ^ 2) * d_est + 3 * (B0 * 8314.33! * TempK - b) * d_est ^ 2 + 6 * b * C * d_est ^ 5 + Math.Exp(-Gamma * d_est ^ 2) * (3 * cc_tk4 * d_est ^ 2 / TempK ^ 2 + 5 * cc_tk4 * Gamma * d_est ^ 4 / TempK ^ 2) + (cc_tk4 * d_est ^ 3 / TempK ^ 2 + cc_tk4 * Gamma * d_est ^ 5 / TempK ^ 2) * (-2 * Gamma * d_est * Math.Exp(-Gamma * d_est ^ 2))
            ddes_Real = d_est - (Pest / dFdx_Renamed)

            ' Stops when the Newton step is at most 1e-7 kmol/m3. After 10000 passes without
            ' converging, the loop ends with the last estimate still in d_est.
            If (Math.Abs(d_est - ddes_Real) <= 0.0000001) Then
                Exit Do
            Else
                d_est = ddes_Real
                LoopCnter = LoopCnter + 1
            End If
        Loop
        ' Re-evaluates the pressure at the converged density. The assignment is to a ByVal copy,
        ' so the caller's value is unchanged.
        PressmPa = 8314.33! * TempK * d_est + (A0 * 8314.33! * TempK - aa - cc / TempK ^ 2) * ((d_est) ^ 2) + (B0 * 8314.33! * TempK - b) * (d_est ^ 3) + b * C * d_est ^ 6 + cc_tk4 * d_est ^ 3 / (TempK ^ 2) * (1 + Gamma * d_est ^ 2) * Math.Exp(-Gamma * d_est ^ 2)
        ' now convert from molar density to just the density
        d_est = (d_est * lcl_GasEquData.m) / 16.01846
        fcnDensityBWR = d_est
	End Function
	
	''' <summary>
	''' Same Newton scheme as fcnDensityBWR, but on the 32-coefficient modified BWR equation with an
	''' exponential term in Temp_b32.
	''' </summary>
	Function fcnDensityMBWR(ByVal TempK As Single, ByVal PressmPa As Single, ByVal lcl_GasEquData As GasData) As Double
        Dim Pest, d_est As Double
		'UPGRADE_NOTE: i was upgraded to i_Renamed. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
        Dim i_Renamed As Integer

		Dim LoopCnter As Integer
		Dim Ddes_Real As Double
		
		Dim Temp_a1, Temp_a2, Temp_a3, Temp_a4, Temp_a5, Temp_a6, Temp_a7, Temp_a8, Temp_a9, Temp_a10 As Double
		Dim Temp_a11, Temp_a12, Temp_a13, Temp_a14, Temp_a15, Temp_a16, Temp_a17, Temp_a18, Temp_a19, Temp_a20 As Double
		Dim Temp_a21, Temp_a22, Temp_a23, Temp_a24, Temp_a25, Temp_a26, Temp_a27, Temp_a28, Temp_a29, Temp_a30 As Double
		Dim Temp_a31, Temp_a32 As Double
        Dim Temp_b32 As Double
		
		Dim Temp_C1, Temp_C2, Temp_C3, Temp_C4, Temp_C5, Temp_C6, Temp_C7, Temp_C8 As Double
		Dim Temp_C9, Temp_C10, Temp_C11, Temp_C12, Temp_C13, Temp_C14, Temp_C15 As Double
		
        Dim MB1WR As Double
        ' Ideal-gas start in kmol/m3, using 8314.4 rather than the 8314.33 of the other solvers.
        d_est = PressmPa / (8314.4 * TempK)
		
		' the correlation calls for temp to be in K, dens in kmol/m3 and pressure is Pa
        Select Case lcl_GasEquData.strGas
            Case "Argon"
                i_Renamed = 1
            Case "Methane"
                i_Renamed = 4
            Case "Hydrogen"
                i_Renamed = 3
            Case "Ethylene"
                i_Renamed = 2
            Case "Helium"
                i_Renamed = 7
            Case "Nitrogen"
                i_Renamed = 5
            Case "Oxygen"
                i_Renamed = 6
            ' Any gas other than the seven listed raises an error before the coefficient table is
            ' read.
            Case Else
                Err.Raise(-1, "SoftFlow.FlowCalc", "something wrong!")
        End Select

        Temp_a1 = MBWRcoeff(i_Renamed, 1)
        Temp_a2 = MBWRcoeff(i_Renamed, 2)
        Temp_a3 = MBWRcoeff(i_Renamed, 3)
        Temp_a4 = MBWRcoeff(i_Renamed, 4)
        Temp_a5 = MBWRcoeff(i_Renamed, 5)
        Temp_a6 = MBWRcoeff(i_Renamed, 6)
        Temp_a7 = MBWRcoeff(i_Renamed, 7)
        Temp_a8 = MBWRcoeff(i_Renamed, 8)
        Temp_a9 = MBWRcoeff(i_Renamed, 9)
        Temp_a10 = MBWRcoeff(i_Renamed, 10)
        Temp_a11 = MBWRcoeff(i_Renamed, 11)
        Temp_a12 = MBWRcoeff(i_Renamed, 12)
        Temp_a13 = MBWRcoeff(i_Renamed, 13)
        Temp_a14 = MBWRcoeff(i_Renamed, 14)
        Temp_a15 = MBWRcoeff(i_Renamed, 15)
        Temp_a16 = MBWRcoeff(i_Renamed, 16)
        Temp_a17 = MBWRcoeff(i_Renamed, 17)
        Temp_a18 = MBWRcoeff(i_Renamed, 18)
        Temp_a19 = MBWRcoeff(i_Renamed, 19)
        Temp_a20 = MBWRcoeff(i_Renamed, 20)
        Temp_a21 = MBWRcoeff(i_Renamed, 21)
        Temp_a22 = MBWRcoeff(i_Renamed, 22)
        Temp_a23 = MBWRcoeff(i_Renamed, 23)
        Temp_a24 = MBWRcoeff(i_Renamed, 24)
        Temp_a25 = MBWRcoeff(i_Renamed, 25)
        Temp_a26 = MBWRcoeff(i_Renamed, 26)
        Temp_a27 = MBWRcoeff(i_Renamed, 27)
        Temp_a28 = MBWRcoeff(i_Renamed, 28)
        Temp_a29 = MBWRcoeff(i_Renamed, 29)
        Temp_a30 = MBWRcoeff(i_Renamed, 30)
        Temp_a31 = MBWRcoeff(i_Renamed, 31)
        Temp_a32 = MBWRcoeff(i_Renamed, 32)
        ' The exponential coefficient comes from column GammaConst rather than a fixed column
        ' number.
        Temp_b32 = MBWRcoeff(i_Renamed, GammaConst)
		
        ' C1 to C15 depend only on temperature. Computing them once leaves only powers of density
        ' inside the 10000-pass loop.
        Temp_C1 = 8314.4 * TempK
        Temp_C2 = Temp_a1 * TempK + Temp_a2 * TempK ^ 0.5 + Temp_a3 + Temp_a4 * TempK ^ -1 + Temp_a5 * TempK ^ -2
        Temp_C3 = Temp_a6 * TempK + Temp_a7 + Temp_a8 * TempK ^ -1 + Temp_a9 * TempK ^ -2
        Temp_C4 = Temp_a10 * TempK + Temp_a11 + Temp_a12 * TempK ^ -1
        Temp_C5 = Temp_a13
        Temp_C6 = Temp_a14 * TempK ^ -1 + Temp_a15 * TempK ^ -2
        Temp_C7 = Temp_a16 * TempK ^ -1
        Temp_C8 = Temp_a17 * TempK ^ -1 + Temp_a18 * TempK ^ -2
        Temp_C9 = Temp_a19 * TempK ^ -2
        Temp_C10 = Temp_a20 * TempK ^ -2 + Temp_a21 * TempK ^ -3
        Temp_C11 = Temp_a22 * TempK ^ -2 + Temp_a23 * TempK ^ -4
        Temp_C12 = Temp_a24 * TempK ^ -2 + Temp_a25 * TempK ^ -3
        Temp_C13 = Temp_a26 * TempK ^ -2 + Temp_a27 * TempK ^ -4
        Temp_C14 = Temp_a28 * TempK ^ -2 + Temp_a29 * TempK ^ -3
        Temp_C15 = Temp_a30 * TempK ^ -2 + Temp_a31 * TempK ^ -3 + Temp_a32 * TempK ^ -4
		LoopCnter = 1
        Do While LoopCnter <= 10000
            ' Residual: the sum of C_n·d^n for n = 1 to 9, plus odd powers 3 to 13 times
            ' e^(-b·d^2), minus the target pressure.
            Pest = -PressmPa + Temp_C1 * d_est + Temp_C2 * (d_est) ^ 2 + Temp_C3 * (d_est) ^ 3 + Temp_C4 * (d_est) ^ 4 + Temp_C5 * (d_est) ^ 5 + Temp_C6 * (d_est) ^ 6 + Temp_C7 * (d_est) ^ 7 + Temp_C8 * (d_est) ^ 8 + Temp_C9 * (d_est) ^ 9 + (Temp_C10 * (d_est) ^ 3 + Temp_C11 * (d_est) ^ 5 + Temp_C12 * (d_est) ^ 7 + Temp_C13 * (d_est) ^ 9 + Temp_C14 * (d_est) ^ 11 + Temp_C15 * (d_est) ^ 13) * Math.Exp(-Temp_b32 * (d_est) ^ 2)
            ' Derivative of that residual. The odd-power group is differentiated both directly and
            ' through its exponential factor.
            MB1WR = Temp_C1 + 2 * Temp_C2 * d_est + 3 * Temp_C3 * (d_est) ^ 2 + 4 * Temp_C4 * (d_est) ^ 3 + 5 * Temp_C5 * (d_est) ^ 4 + 6 * Temp_C6 * (d_est) ^ 5 + 7 * Temp_C7 * (d_est) ^ 6 + 8 * Temp_C8 * (d_est) ^ 7 + 9 * Temp_C9 * (d_est) ^ 8 + Math.Exp(-Temp_b32 * (d_est) ^ 2) * (3 * Temp_C10 * (d_est) ^ 2 + 5 * Temp_C11 * (d_est) ^ 4 + 7 * Temp_C12 * (d_est) ^ 6 + 9 * Temp_C13 * (d_est) ^ 8 + 11 * Temp_C14 * (d_est) ^ 10 + 13 * Temp_C15 * (d_est) ^ 12) + (Temp_C10 * (d_est) ^ 3 + Temp_C11 * (d_est) ^ 5 + Temp_C12 * (d_est) ^ 7 + Temp_C13 * (d_est) ^ 9 + Temp_C14 * (d_est) ^ 11 + Temp_C15 * (d_est) ^ 13) * (-2 * Temp_b32 * d_est * Math.Exp(-Temp_b32 * (d_est) ^ 2))
			
            Ddes_Real = d_est - (Pest) / (MB1WR)
			
			' Tolerance is 1e-10, much tighter than the BWR solver's 1e-7.
			If (Math.Abs(d_est - Ddes_Real) <= 0.0000000001) Then
				Exit Do
			Else
				'UPDATE THE DENSITY ESTIMATE
				d_est = Ddes_Real
				LoopCnter = LoopCnter + 1
			End If
		Loop 

        PressmPa = Temp_C1 * d_est + Temp_C2 * (d_est) ^ 2 + Temp_C3 * (d_est) ^ 3 + Temp_C4 * (d_est) ^ 4 + Temp_C5 * (d_est) ^ 5 + Temp_C6 * (d_est) ^ 6 + Temp_C7 * (d_est) ^ 7 + Temp_C8 * (d_est) ^ 8 + Temp_C9 * (d_est) ^ 9 + (Temp_C10 * (d_est) ^ 3 + Temp_C11 * (d_est) ^ 5 + Temp_C12 * (d_est) ^ 7 + Temp_C13 * (d_est) ^ 9 + Temp_C14 * (d_est) ^ 11 + Temp_C15 * (d_est) ^ 13) * Math.Exp(-Temp_b32 * (d_est) ^ 2)
        ' now convert from molar density to just the density
        d_est = (d_est * lcl_GasEquData.m) / 16.01846
        fcnDensityMBWR = d_est
    End Function
	
	''' <summary>
	''' Returns the viscosity at the global standard temperature for a named gas, choosing a
	''' special-case routine by upper-cased name.
	''' </summary>
	Function CalcGasViscosity(ByVal GasName As String) As Single
		
        Dim TableID As Integer
		
		
		TableID = ViscTableEntry(UCase(GasName))
		
        ' Only table indices below the upper bound of ViscCoeff count as supported; anything else
        ' raises.
        If TableID < UBound(ViscCoeff) Then
            Select Case UCase(GasName)
                Case "AIR"
                    ' Air, hydrogen and every other tabulated gas are evaluated at glb_sStdTemp.
                    ' Natural gas and gas mixtures reuse the value already stored in
                    ' GasMixtureProperties.
                    CalcGasViscosity = AirGasVisc(glb_sStdTemp)
                Case "NATURAL GAS"
                    CalcGasViscosity = GasMixtureProperties.ViscGasMix
                Case "HYDROGEN"
                    CalcGasViscosity = HGasVisc(ViscCoeff(TableID), glb_sStdTemp)
                Case "GAS MIXTURE"
                    CalcGasViscosity = GasMixtureProperties.ViscGasMix
                Case Else
                    CalcGasViscosity = GasVisc(ViscCoeff(TableID), glb_sStdTemp)
            End Select
        Else
            Err.Raise(-1, "SoftFlow.FlowCalc", "The gas viscosity for " & GasName & vbLf & vbCr & "is not supported using this method. Viscosity was not calculated")
            CalcGasViscosity = 1 '1 Pa*s
        End If
	End Function
	
	''' <summary>
	''' Returns density at standard conditions for a named gas. Along the way it sets which
	''' equation-of-state flag applies.
	''' </summary>
	Function CalcGasDensity(ByVal GasName As String) As Single
		
		Dim TableID As Integer
		
		' Flags are cleared first so a previous gas's choice does not carry over. They are set
		' before any density call is made.
		b_NatGasSelected = False
		useMBWR = False
		useBWR = False
		
		TableID = ViscTableEntry(GasName)
		
        ' Same support rule as CalcGasViscosity, except that the name is passed to ViscTableEntry
        ' without upper-casing.
        If TableID < UBound(ViscCoeff) Then
            Select Case UCase(GasName)
                Case "METHANE"
                    useMBWR = True
                Case "ETHYLENE"
                    useMBWR = True
                Case "ARGON"
                    useMBWR = True
                Case "CARBON DIOXIDE"
                    useBWR = True
                Case "HELIUM"
                    useMBWR = True
                Case "HYDROGEN"
                    useMBWR = True
                Case "NITROGEN"
                    useBWR = True
                Case "OXYGEN"
                    useMBWR = True
                Case "PROPANE"
                    useBWR = True
                Case "SULFUR DIOXIDE"
                    useBWR = True
            End Select

            Select Case UCase(GasName)
                Case "AIR"
                    ' With Option Strict Off, the CStr text is converted back to Single on return.
                    CalcGasDensity = CStr(fcnDensity_Air(glb_sStdPress, glb_sStdTemp, 0))
                Case "NATURAL GAS"
                    CalcGasDensity = CStr(GasMixtureProperties.DensGasMix)
                Case "HYDROGEN"
                    CalcGasDensity = CStr(fcnDensity_Gas(ViscCoeff(TableID), glb_sStdTemp, glb_sStdPress))
                Case "GAS MIXTURE"
                    CalcGasDensity = CStr(GasMixtureProperties.DensGasMix)
                Case Else
                    CalcGasDensity = CStr(fcnDensity_Gas(ViscCoeff(TableID), glb_sStdTemp, glb_sStdPress))
            End Select
        Else
            Err.Raise(-1, "SoftFlow.FlowCalc", "The density calculation for " & GasName & vbLf & vbCr & "is not supported using this method")
            CalcGasDensity = CStr(fcnDensity_Air(glb_sStdPress, glb_sStdTemp, 0))
        End If

    End Function

    ''' <summary>
    ''' Mixture viscosity as a weighted mean of component viscosities. Each selected component has
    ''' weight (molar mass / 2) × (mole percent / 100).
    ''' </summary>
    Public Function CalcViscosityOfMix() As Single
        Dim dMolWt, dGasDynamicVisc As Single
        Dim CustomGasDynamicVisc As Single
        Dim CustomMolWt As Single
        Dim i As Integer
        For i = LowerBound To UpperBound
            If GasMixtureProperties.GasComp(i).Selected = 0 Then
                'do nothing
            Else
                ' get the gas dynamic viscosity from our built in table
                dMolWt = GetMoleWt(GasMixtureProperties.GasComp(i).GasName)
                dGasDynamicVisc = CalcGasViscosity(GasMixtureProperties.GasComp(i).GasName)
                ' The /2 appears in both sums and cancels in the ratio. For example, 50% of molar
                ' mass 2 and 50% of 32 give weights 0.5 and 8, so the result is (0.5·v1 + 8·v2) /
                ' 8.5.
                CustomGasDynamicVisc += (dMolWt ^ (1)) / (2) * ((GasMixtureProperties.GasComp(i).MolePct) / 100) * dGasDynamicVisc
                CustomMolWt += (dMolWt ^ (1)) / (2) * ((GasMixtureProperties.GasComp(i).MolePct) / 100)
            End If
        Next i
        ' If no component is selected, or all weights are zero, the function is never assigned and
        ' returns 0.
        If CustomMolWt <> 0 Then
            CalcViscosityOfMix = CustomGasDynamicVisc / CustomMolWt
        End If
    End Function

	''' <summary>
	''' Looks up the gas's coefficient record and sets the equation-of-state flags. It then writes
	''' the standard viscosity and density into glb_sVisc_Std, Denslbft3 and glb_FluidData.
	''' </summary>
	Sub CalculateGasProperties(ByVal NameOfGas As String)
		'UPGRADE_NOTE: gl_GasData was upgraded to gl_GasData_Renamed. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
		Dim gl_GasData_Renamed As GasData
		
		' Flags are reset so only the branch below can turn one on for this gas.
		b_NatGasSelected = False
		useMBWR = False
		useBWR = False
		
		'Get information from structure
		If UCase(NameOfGas) = "METHANE" Then
			' Resume Next stays in effect for the rest of the routine. A failed lookup leaves Err
			' set, so no flag is raised, and later errors are skipped silently.
			On Error Resume Next
			gl_GasData_Renamed = ViscCoeff(ViscTableEntry("METHANE"))
			If Err.Number = 0 Then useMBWR = True
		ElseIf UCase(NameOfGas) = "ETHYLENE" Then 
			On Error Resume Next
			gl_GasData_Renamed = ViscCoeff(ViscTableEntry("ETHYLENE"))
			If Err.Number = 0 Then useMBWR = True
		ElseIf UCase(NameOfGas) = "PROPANE" Then 
			On Error Resume Next
			gl_GasData_Renamed = ViscCoeff(ViscTableEntry("PROPANE"))
			If Err.Number = 0 Then useBWR = True
		ElseIf UCase(NameOfGas) = "SULFUR DIOXIDE" Then 
			On Error Resume Next
			gl_GasData_Renamed = ViscCoeff(ViscTableEntry("SULFUR DIOXIDE"))
			If Err.Number = 0 Then useBWR = True
		Else
			On Error Resume Next
			' This branch looks the name up exactly as given, without upper-casing; the named
			' branches above use fixed upper-case keys.
			gl_GasData_Renamed = ViscCoeff(ViscTableEntry(NameOfGas))
			If Err.Number = 0 Then
				Select Case UCase(NameOfGas)
					Case "NATURAL GAS"
						b_NatGasSelected = True
					Case "ARGON"
						useMBWR = True
					Case "CARBON DIOXIDE"
						useBWR = True
					Case "HELIUM"
						useMBWR = True
					Case "HYDROGEN"
						useMBWR = True
					Case "NITROGEN"
						useBWR = True
					Case "OXYGEN"
						useMBWR = True
				End Select
			End If
		End If
		
		' get other properties now, sVisc_Std and sDensity
		Select Case UCase(NameOfGas)
			Case "AIR"
				glb_sVisc_Std = AirGasVisc(glb_sStdTemp)
                ' The reference viscosity is copied into glb_FluidData right after the global is
                ' set, so the two always hold the same value.
                glb_FluidData.glb_sFldRefVisc = glb_sVisc_Std
				Denslbft3 = fcnDensity_Air(glb_sStdPress, glb_sStdTemp, 0)
                glb_FluidData.glb_sFldRefDens = Denslbft3
			Case "NATURAL GAS"
				glb_sVisc_Std = GasMixtureProperties.ViscGasMix
                glb_FluidData.glb_sFldRefVisc = glb_sVisc_Std
                ' The mixture density is narrowed to Single with CSng before being stored.
                Denslbft3 = CSng(GasMixtureProperties.DensGasMix)
                glb_FluidData.glb_sFldRefDens = Denslbft3
			Case "GAS MIXTURE"
                glb_sVisc_Std = GasMixtureProperties.ViscGasMix
                glb_FluidData.glb_sFldRefVisc = glb_sVisc_Std
                Denslbft3 = CSng(GasMixtureProperties.DensGasMix)
                glb_FluidData.glb_sFldRefDens = Denslbft3
			Case Else
				' Methane, ethylene, propane, sulfur dioxide and other tabulated gases use the
				' gl_GasData_Renamed record fetched above. If that lookup failed, this record is
				' still at its default value.
				glb_sVisc_Std = GasVisc(gl_GasData_Renamed, glb_sStdTemp)
                glb_FluidData.glb_sFldRefVisc = glb_sVisc_Std

                Denslbft3 = fcnDensity_Gas(gl_GasData_Renamed, glb_sStdTemp, glb_sStdPress)
                glb_FluidData.glb_sFldRefDens = Denslbft3
		End Select
	End Sub

End Class
End Namespace
