' Converts flow, pressure, viscosity, density and temperature values between display units for the
' partial SoftFlow class. Each function picks a factor by matching a unit string or index in a
' Select Case. ConvertMassUnits and TempToFahrenheit read shared globals (glb_sACFM,
' glb_sDensity_Flowing, glb_MassFlowUnits, glb_strTemperatureUnits) instead of parameters, so
' those globals must be set before either is called. The two pressure functions are inverses: one
' scales a value in inH2O at 4°C to a user unit, and the other scales InputLFEData.DPCutOff back
' to inH2O with reciprocal factors. Most functions return strings built with CStr.
Namespace VFI
Partial Friend Class SoftFlow


    Public Function ConvertMassUnits() As Single

        ' Kgperm3 scales the flowing density so that glb_sACFM times it gives kilograms on the
        ' same per-minute basis that the lbs/min. case uses with glb_sDensity_Flowing. The
        ' per-second cases divide by 60 and the per-hour cases multiply by 60.
        Dim Kgperm3 As Single
        Dim sMassFlow As Single
        Dim Mass As Single
        Dim MassType As String

        Kgperm3 = glb_sDensity_Flowing * LbperFtToKgperM * 0.028316F
        MassType = glb_MassFlowUnits

        ' Unit strings must match exactly, trailing period included, and an unmatched MassType
        ' leaves Mass at its default of 0. Example: glb_sACFM 100 and density 0.075 give 7.5 for
        ' lbs/min., 0.125 for lbs/sec. and 450 for lbs/hr.
        Select Case MassType

            Case "lbs/sec."
                Mass = glb_sACFM * glb_sDensity_Flowing / 60

            Case "lbs/min."
                Mass = glb_sACFM * glb_sDensity_Flowing

            Case "lbs/hr."
                Mass = glb_sACFM * glb_sDensity_Flowing * 60

            Case "Kg/sec."
                Mass = glb_sACFM * Kgperm3 / 60

            Case "Kg/min."
                Mass = glb_sACFM * Kgperm3

            Case "Kg/hr."
                Mass = glb_sACFM * Kgperm3 * 60

            Case "grams/sec."
                Mass = glb_sACFM * Kgperm3 * 1000 / 60

            Case "grams/min."
                Mass = glb_sACFM * Kgperm3 * 1000

            Case "grams/hr."
                ' 60000 is 1000 grams per kilogram times 60 minutes per hour.
                Mass = glb_sACFM * Kgperm3 * 60000
        End Select
        sMassFlow = Mass

        Return sMassFlow
    End Function


    Public Function ConvertinH2OToUserUnits(ByVal UserUnits As String, ByVal InputVal As Single) As String

        Dim localtemp As Single
        ' localtemp is a Single, so the string "1" becomes 1 and each CStr result below is
        ' converted back to a number before the final CStr; a unit matching no case returns "1".
        localtemp = "1"

        ' InputVal is treated as inches of water at 4°C, which is the case whose factor is 1.
        ' Example: 100 with "bar" gives 0.2491.
        Select Case UserUnits
            Case "kg/cm^2"
                localtemp = CStr(0.0025354 * InputVal)
            Case "bar"
                localtemp = CStr(0.002491 * InputVal)
            Case dpunits_mbar
                localtemp = CStr(2.491 * InputVal)
            Case dpunits_kpa
                localtemp = CStr(0.2491 * InputVal)
            ' Gauge and absolute spellings share one factor, so only the unit label differs
            ' between them.
            Case dpunits_psi, "PSIA"
                localtemp = CStr(InputVal / conPSI_2_INWC4C)
            Case dpunits_mmHg, "mmHgA"
                localtemp = CStr(1.865 * InputVal)
            Case dpunits_cmHg, "cmHgA"
                localtemp = CStr(0.1865 * InputVal)
            Case dpunits_inHg, "inHgA"
                localtemp = CStr(0.073555885 * InputVal)
            Case "inH2O@ 20°C"
                localtemp = CStr(1.00179622 * InputVal)
            Case "inH2O@ 4°C"
                localtemp = CStr(1 * InputVal)
            Case "inH2O@ 60°F"
                localtemp = CStr(1.000985971 * InputVal)
            Case "mmH2O@ 20°C"
                localtemp = CStr(25.44562401 * InputVal)
            Case "mmH2O@ 4°C"
                localtemp = CStr(25.4 * InputVal)
            Case "mmH2O@ 60°F"
                localtemp = CStr(25.42504366 * InputVal)
            Case "cmH2O@ 20°C"
                localtemp = CStr(2.544562401 * InputVal)
            Case "cmH2O@ 4°C"
                localtemp = CStr(2.54 * InputVal)
            Case "cmH2O@ 60°F"
                localtemp = CStr(2.542504366 * InputVal)
        End Select

        Return (CStr(localtemp))

    End Function

    Public Function ConvertToH2OCutOff(ByVal DPCutOffInH2O As String, ByVal DPCutOff As Single) As String

        Dim localtemp As Single
        ' As in ConvertinH2OToUserUnits, a unit matching no case returns "1".
        localtemp = "1"


        ' Each factor is the reciprocal of the matching one in ConvertinH2OToUserUnits, so the two
        ' functions round-trip: 1/0.002491 is about 401.445 for bar, and 1/1.865 is about 0.5362
        ' for mmHg. The psi case multiplies by conPSI_2_INWC4C where the other function divides.
        ' The value scaled is InputLFEData.DPCutOff.
        Select Case DPCutOffInH2O
            Case "kg/cm^2"
                localtemp = CStr(394.70464251600526 * InputLFEData.DPCutOff)
            Case "bar"
                localtemp = CStr(401.4452027298274 * InputLFEData.DPCutOff)
            Case dpunits_mbar
                localtemp = CStr(0.40144520272982737 * InputLFEData.DPCutOff)
            Case dpunits_kpa
                localtemp = CStr(4.014452027298274 * InputLFEData.DPCutOff)
            Case dpunits_psi, "PSIA"
                localtemp = CStr((InputLFEData.DPCutOff) * (conPSI_2_INWC4C))
            Case dpunits_mmHg, "mmHgA"
                localtemp = CStr(0.5361930294906166 * InputLFEData.DPCutOff)
            Case dpunits_cmHg, "cmHgA"
                localtemp = CStr(5.361930294906166 * InputLFEData.DPCutOff)
            Case dpunits_inHg, "inHgA"
                localtemp = CStr(13.595105272678046 * InputLFEData.DPCutOff)
            Case "inH2O@ 20°C"
                localtemp = CStr(0.998207000621344 * InputLFEData.DPCutOff)
            Case "inH2O@ 4°C"
                localtemp = CStr(1 * InputLFEData.DPCutOff)
            Case "inH2O@ 60°F"
                localtemp = CStr(0.9990150001812563 * InputLFEData.DPCutOff)
            Case "mmH2O@ 20°C"
                localtemp = CStr(0.03929948817946084 * InputLFEData.DPCutOff)
            Case "mmH2O@ 4°C"
                localtemp = CStr(0.03937007874015748 * InputLFEData.DPCutOff)
            Case "mmH2O@ 60°F"
                localtemp = CStr(0.039331299224994135 * InputLFEData.DPCutOff)
            Case "cmH2O@ 20°C"
                localtemp = CStr(0.39299488179460845 * InputLFEData.DPCutOff)
            Case "cmH2O@ 4°C"
                localtemp = CStr(0.39370078740157477 * InputLFEData.DPCutOff)
            Case "cmH2O@ 60°F"
                localtemp = CStr(0.3933129922499413 * InputLFEData.DPCutOff)
        End Select

        Return (CStr(localtemp))


    End Function


    Public Function CalcViscUnits(ByVal ViscMicroPoise As Single, ByVal ViscUnitsIndex As Integer) As String

        Dim localtemp As String

        ' Index 0 and any unlisted index leave the micropoise value unchanged. Index 1 scales by
        ' 0.0001, so 1000 micropoise becomes 0.1. The numeric result is implicitly converted to
        ' the String localtemp.
        Select Case ViscUnitsIndex
            Case 0 'MicroPoise
                localtemp = ViscMicroPoise
            Case 1 'CenPoise
                localtemp = ViscMicroPoise * 0.0001
            Case Else ' default to MicroPoise
                localtemp = ViscMicroPoise
        End Select
        Return (CStr(localtemp))

    End Function

    Public Function CalcDensUnits(ByVal Denslbft3 As Single, ByVal DensUnitsIndex As Integer) As String

        Dim localtemp As String

        ' Index 1 multiplies by 16.01846, so 0.075 lb/ft3 becomes about 1.2014 kg/m3; other
        ' indexes return the value as given.
        Select Case DensUnitsIndex
            Case 0 'lb/Ft3
                localtemp = Denslbft3
            Case 1 'Kg/M3
                localtemp = Denslbft3 * 16.01846
            Case Else ' default to lb/Ft3
                localtemp = Denslbft3
        End Select
        Return (CStr(localtemp))

    End Function


    Function fcnConversion(ByVal InitialVal As Object, ByVal InitialUnits As String, ByVal FinalUnits As String) As Object

        Dim StrTemp As Object
        Dim TempUnit1, TempUnit2 As String

        ' A multi-character unit is reduced to one letter. If it starts with a degree sign, the
        ' next character is taken; otherwise the first of C, F, K or R found anywhere in the
        ' uppercased text wins, checked in that order, and text with none of them becomes "?". For
        ' example, "°c" gives "C". A one-character or empty unit is kept as is and uppercased in
        ' the Select below.
        If Len(InitialUnits) > 1 Then
            If Left(UCase(InitialUnits), 1) = "°" Then
                TempUnit1 = Mid(UCase(InitialUnits), 2, 1)
            ElseIf InStr(1, UCase(InitialUnits), "C") <> 0 Then
                TempUnit1 = "C"
            ElseIf InStr(1, UCase(InitialUnits), "F") <> 0 Then
                TempUnit1 = "F"
            ElseIf InStr(1, UCase(InitialUnits), "K") <> 0 Then
                TempUnit1 = "K"
            ElseIf InStr(1, UCase(InitialUnits), "R") <> 0 Then
                TempUnit1 = "R"
            Else
                TempUnit1 = "?"
            End If
        Else
            TempUnit1 = InitialUnits
        End If

        If Len(FinalUnits) > 1 Then
            If Left(UCase(FinalUnits), 1) = "°" Then
                TempUnit2 = Mid(UCase(FinalUnits), 2, 1)
            ElseIf InStr(1, UCase(FinalUnits), "C") <> 0 Then
                TempUnit2 = "C"
            ElseIf InStr(1, UCase(FinalUnits), "F") <> 0 Then
                TempUnit2 = "F"
            ElseIf InStr(1, UCase(FinalUnits), "K") <> 0 Then
                TempUnit2 = "K"
            ElseIf InStr(1, UCase(FinalUnits), "R") <> 0 Then
                TempUnit2 = "R"
            Else
                TempUnit2 = "?"
            End If
        Else
            TempUnit2 = FinalUnits
        End If

        ' Only F and C are handled as source units. Any other source leaves StrTemp unassigned, so
        ' Nothing is returned, while an unknown target under F or C returns 0. The arithmetic on
        ' the Object InitialVal relies on late binding.
        Select Case UCase(TempUnit1)
            Case "F"
                Select Case UCase(TempUnit2)
                    Case "C"
                        ' 0.5555555555555556 is 5/9, the inverse of the 1.8 used in the C branch.
                        StrTemp = (((InitialVal) - errNO_REG_SELECT) * (0.5555555555555556))
                    Case "F"
                        StrTemp = InitialVal
                    Case "K"
                        StrTemp = ((((InitialVal) - errNO_REG_SELECT) * (0.5555555555555556)) + DEGREE_C2K)
                    Case "R"
                        StrTemp = (InitialVal + DEGREE_F2R)
                    Case Else
                        StrTemp = 0
                End Select
            Case "C"
                Select Case UCase(TempUnit2)
                    Case "C"
                        StrTemp = (InitialVal)
                    Case "F"
                        StrTemp = ((InitialVal * (1.8)) + errNO_REG_SELECT)
                    Case "K"
                        StrTemp = (InitialVal + DEGREE_C2K)
                    Case "R"
                        StrTemp = (((InitialVal * (1.8)) + errNO_REG_SELECT) + DEGREE_F2R)
                    Case Else
                        StrTemp = 0
                End Select
        End Select
        Return StrTemp

    End Function

    'sControl for temperature conversion
    Public Function TempToFahrenheit(ByVal TempToConvert As Single) As Single

        ' The source unit comes from glb_strTemperatureUnits, not a parameter. Kelvin is matched
        ' as "K" without a degree sign, and an unmatched unit returns the input unchanged.
        ' Example: 100 with "°C" gives 212.
        Select Case glb_strTemperatureUnits
            Case "°C"
                TempToFahrenheit = (TempToConvert * 1.8) + 32
            Case "°F"
                TempToFahrenheit = TempToConvert
            Case "K"
                TempToFahrenheit = ((TempToConvert - DEGREE_C2K) * 1.8) + 32
            Case "°R"
                TempToFahrenheit = (TempToConvert - DEGREE_F2R)
            Case Else
                TempToFahrenheit = TempToConvert
        End Select


    End Function

End Class
End Namespace
