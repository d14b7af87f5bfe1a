' Turns numeric selector indexes into unit and fluid label strings, and converts temperatures
' between degrees Fahrenheit and the user's chosen temperature unit. Each Convert… and units
' function is a standalone Select Case lookup that returns a fixed text for a known index and a
' sentinel for any other value. The sentinel is not the same everywhere: a single space, an empty
' string, "N/A" or "error", so callers must test for the right one. The two temperature functions
' share no state except the global glb_strTemperatureUnits, whose text they match against the
' symbols that ConvertTempUnitsToText produces.
Option Strict Off
Option Explicit On

Namespace VFI
Partial Friend Class SoftFlow



#Region "Convert Routines"

    ''' <summary>
    ''' Index 0 to 3 gives a temperature symbol, and any other index gives a single space.
    ''' StandardTempToUserTemp and UserTempToStandardTemp compare glb_strTemperatureUnits against
    ''' these same four literals, so editing one symbol here without editing those cases would
    ''' silently fall into their pass-through Else branch.
    ''' </summary>
    Public Function ConvertTempUnitsToText(ByVal TempFileIndex As Integer) As String

        Dim TempString As String

        Select Case TempFileIndex
            Case 0
                TempString = "°C"
            Case 1
                TempString = "°F"
            Case 2
                TempString = "K"
            Case 3
                TempString = "°R"
            Case Else
                TempString = " "    ' Error condition
        End Select

        ConvertTempUnitsToText = TempString

    End Function

    ''' <summary>
    ''' Accepts indexes 0 to 10. Indexes 3 to 5 use literal strings ending in "A", and 9 and 10
    ''' exist only here, so the same index can give different text than ConvertDpPressUnitsToText.
    ''' </summary>
    Public Function ConvertAbsPressUnitsToText(ByVal PressFileIndex As Integer) As String

        Dim TempString As String

        ' Pressure File Index is set by the form or hard coded(case 0: and case 1:) for compound pressure transmitters
        Select Case PressFileIndex
            Case 0
                TempString = dpunits_mbar
            Case 1
                TempString = dpunits_kpa
            Case 2
                ' InStr returns 0 when the letter is absent, and UCase makes the test ignore case.
                ' "A" is checked first, so an id containing both letters gives "PSIA". Only an id
                ' with "G" and no "A" gives dpunits_psi, and an id with neither letter also falls
                ' back to "PSIA".
                If InStr(1, UCase(NodeDeviceId(2)), "A") <> 0 Then
                    TempString = "PSIA"
                ElseIf InStr(1, UCase(NodeDeviceId(2)), "G") <> 0 Then
                    TempString = dpunits_psi
                Else
                    TempString = "PSIA"
                End If
            Case 3
                TempString = "inHgA"
            Case 4
                TempString = "mmHgA"
            Case 5
                TempString = "cmHgA"
            Case 6
                TempString = dpunits_inH2O
            Case 7
                TempString = dpunits_mmH2O
            Case 8
                TempString = dpunits_cmH2O
            Case 9
                TempString = "bar"
            Case 10
                TempString = "kg/cm^2"
            Case Else
                TempString = " "    ' Error condition
        End Select

        ConvertAbsPressUnitsToText = TempString

    End Function

    ''' <summary>
    ''' Accepts only indexes 0 to 8. Index 9 or 10, which are valid for the absolute function,
    ''' returns a single space here.
    ''' </summary>
    Public Function ConvertDpPressUnitsToText(ByVal PressFileIndex As Integer) As String

        Dim TempString As String

        ' Pressure File Index is set by the form or hard coded(case 0: and case 1:) for compound pressure transmitters
        Select Case PressFileIndex
            Case 0
                TempString = dpunits_mbar
            Case 1
                TempString = dpunits_kpa
            Case 2
                TempString = dpunits_psi
            Case 3
                TempString = dpunits_inHg
            Case 4
                TempString = dpunits_mmHg
            Case 5
                TempString = dpunits_cmHg
            Case 6
                TempString = dpunits_inH2O
            Case 7
                TempString = dpunits_mmH2O
            Case 8
                TempString = dpunits_cmH2O
            Case Else
                TempString = " "    ' Error condition
        End Select

        ConvertDpPressUnitsToText = TempString

    End Function

    ''' <summary>
    ''' Index 0 to 3 selects one of the shared Coeffunits_ volume labels, and anything else returns
    ''' a single space.
    ''' </summary>
    Public Function ConvertVolFlowUnitsToText(ByVal PressFileIndex As Integer) As String

        Dim TempString As String

        Select Case PressFileIndex
            Case 0
                TempString = Coeffunits_liters
            Case 1
                TempString = Coeffunits_cuMeter
            Case 2
                TempString = Coeffunits_cc
            Case 3
                TempString = Coeffunits_cuFt
            Case Else
                TempString = " "    ' Error condition
        End Select

        ConvertVolFlowUnitsToText = TempString

    End Function

    ''' <summary>
    ''' Each suffix starts with "/" so that it reads as a rate when placed after a volume or mass
    ''' unit. An out-of-range index returns a single space.
    ''' </summary>
    Public Function ConvertFlowTimeToText(ByVal PressFileIndex As Integer) As String

        Dim TempString As String

        Select Case PressFileIndex
            Case 0
                TempString = "/sec."
            Case 1
                TempString = "/min."
            Case 2
                TempString = "/hr."
            Case Else
                TempString = " "    ' Error condition
        End Select

        ConvertFlowTimeToText = TempString

    End Function

    ''' <summary>
    ''' Each text begins with "@ ", the same form that SmartXmitUnits embeds in its water-column
    ''' labels, such as "inH2O@ 20°C".
    ''' </summary>
    Public Function ConvertTRefToText(ByVal PressFileIndex As Integer) As String

        Dim TempString As String

        Select Case PressFileIndex
            Case 0
                TempString = "@ 4°C"
            Case 1
                TempString = "@ 20°C"
            Case 2
                TempString = "@ 60°F"
            Case Else
                TempString = " "    ' Error condition
        End Select

        ConvertTRefToText = TempString

    End Function

    ''' <summary>
    ''' Index 0 to 2 gives a mass unit, and any other index gives a single space.
    ''' </summary>
    Public Function ConvertMassFlowUnitsToText(ByVal PressFileIndex As Integer) As String

        Dim TempString As String

        Select Case PressFileIndex
            Case 0
                TempString = "lbs"
            Case 1
                TempString = "Kg"
            Case 2
                TempString = "grams"
            Case Else
                TempString = " "    ' Error condition
        End Select

        ConvertMassFlowUnitsToText = TempString

    End Function

    ''' <summary>
    ''' Index 0 to 11 gives a gas name. The error value is an empty string, not the single space
    ''' used by the other Convert functions, so a blank check must match this function's sentinel.
    ''' </summary>
    Public Function ConvertFluidTypeToText(ByVal TempFileIndex As Integer) As String

        Dim TempString As String

        Select Case TempFileIndex
            Case 0
                TempString = "Air"
            Case 1
                TempString = "Argon"
            Case 2
                TempString = "Carbon Dioxide"
            Case 3
                TempString = "Ethylene"
            Case 4
                TempString = "Helium"
            Case 5
                TempString = "Hydrogen"
            Case 6
                TempString = "Methane"
            Case 7
                TempString = "Natural Gas"
            Case 8
                TempString = "Nitrogen"
            Case 9
                TempString = "Oxygen"
            Case 10
                TempString = "Propane"
            Case 11
                TempString = "Sulfur Dioxide"
            Case Else
                TempString = ""    ' Error condition
        End Select

        ConvertFluidTypeToText = TempString

    End Function

#End Region

#Region "Additional Convert Routines"

    ''' <summary>
    ''' Appends the reference-temperature text only when PUnits equals one of the three water-column
    ''' constants exactly, and returns PUnits unchanged for every other unit. For example,
    ''' dpunits_mmH2O with Tref "@ 4°C" returns the two strings joined, while dpunits_psi comes back
    ''' as is.
    ''' </summary>
    Public Function TrefAppend(ByVal PUnits As String, ByVal Tref As String) As String

        Select Case PUnits
            Case dpunits_inH2O
                TrefAppend = PUnits & Tref
            Case dpunits_mmH2O
                TrefAppend = PUnits & Tref
            Case dpunits_cmH2O
                TrefAppend = PUnits & Tref
            Case Else
                TrefAppend = PUnits

        End Select


    End Function

    Public Function StandardTempToUserTemp(ByVal TempInFahrenheit As Single) As Single

        Dim ReturnFloat As Single
        ' SMARTX Standard Temp is Deg. F
        ' Given a temperature input in °F, conversion is required to the user's units
        ' Degree F to °R = Degree F + DEG F2R
        ' Degree F to Degrees K = (Degree F + DEG F2R)/1.8
        ' Degrees F to Degrees C = (5/9)*(Degrees F - 32)

        Select Case glb_strTemperatureUnits
            Case "°C"
                ' Worked example: 212 °F becomes (5/9)*(212-32) = 100 °C. The CSng narrows the
                ' Double arithmetic back to Single.
                ReturnFloat = CSng((5 / 9) * (TempInFahrenheit - 32))
            Case "°F"
                ReturnFloat = TempInFahrenheit
            Case "K"
                ' Adds DEGREE_F2R to move to the Rankine scale, then divides by 1.8 to rescale to
                ' kelvins. UserTempToStandardTemp reverses these two steps in the opposite order.
                ReturnFloat = CSng((TempInFahrenheit + DEGREE_F2R) / 1.8)
            Case "°R"
                ReturnFloat = CSng(TempInFahrenheit + DEGREE_F2R)
            ' An unrecognised or unset unit string returns the Fahrenheit value untouched, so the
            ' caller gets no error signal.
            Case Else
                ReturnFloat = TempInFahrenheit
        End Select

        StandardTempToUserTemp = ReturnFloat

    End Function

    ''' <summary>
    ''' Mirror of StandardTempToUserTemp. Each case must stay the algebraic inverse of the matching
    ''' case there, so that a value converted to user units and back returns to the same Fahrenheit
    ''' number, apart from Single rounding.
    ''' </summary>
    Public Function UserTempToStandardTemp(ByVal TempInUserUnits As Single) As Single

        Dim ReturnFloat As Single

        Select Case glb_strTemperatureUnits
            Case "°C"
                ' return from °C to °F
                ReturnFloat = CSng((1.8 * TempInUserUnits) + 32)
            Case "°F"
                ReturnFloat = TempInUserUnits
            Case "K"
                ' return from Kelvin to °F
                ReturnFloat = CSng((1.8 * TempInUserUnits) - DEGREE_F2R)

            Case "°R"
                ' Subtracting DEGREE_F2R undoes the Rankine offset added in
                ' StandardTempToUserTemp.
                ReturnFloat = CSng(TempInUserUnits - DEGREE_F2R)
            Case Else
                ReturnFloat = TempInUserUnits
        End Select

        UserTempToStandardTemp = ReturnFloat

    End Function


    ''' <summary>
    ''' Maps unit codes 0 to 10 to labels. Codes 1 to 3 and 8 carry their reference temperature
    ''' inside the string, not through TrefAppend. Unknown codes return "N/A".
    ''' </summary>
    Public Function SmartXmitUnits(ByVal UnitsCode As Integer) As String

        Dim TempString As String

        Select Case UnitsCode
            Case 0
                TempString = dpunits_psi
            Case 1
                TempString = "inH2O@ 20°C"
            Case 2
                TempString = "inH2O@ 60°F"
            Case 3
                TempString = "inH2O@ 4°C"
            Case 4
                TempString = "Kg/cm2"
            Case 5
                TempString = "kPa"
            Case 6
                TempString = "mBar"
            Case 7
                TempString = "Bar"
            Case 8
                TempString = "cmH2O@ 20°C"
            Case 9
                TempString = dpunits_inHg
            Case 10
                TempString = dpunits_mmHg
            Case Else
                TempString = "N/A"
        End Select

        SmartXmitUnits = TempString

    End Function


    ''' <summary>
    ''' Two independent lookup tables chosen by DevTypeCode. When DevTypeCode matches neither
    ''' mdRLTUNITS nor mdRLHUNITS, the function name is never assigned, so the result is Nothing
    ''' rather than "error".
    ''' </summary>
    Public Function RedLionUnits(ByVal UnitsCode As Integer, ByVal DevTypeCode As Integer) As String

        If DevTypeCode = mdRLTUNITS Then

            Select Case UnitsCode
                Case 0
                    RedLionUnits = "°F"
                Case 1
                    RedLionUnits = "°C"

                Case Else
                    RedLionUnits = "error"
            End Select

        End If

        ' For this device type, codes 0 to 11 are voltage ranges and 12 to 17 are current ranges.
        ' Any other code returns "error".
        If DevTypeCode = mdRLHUNITS Then
            Select Case UnitsCode
                Case 0
                    RedLionUnits = "0-20 mV"
                Case 1
                    RedLionUnits = "0-50 mV"
                Case 2
                    RedLionUnits = "0-100 mV"
                Case 3
                    RedLionUnits = "0-200 mV"
                Case 4
                    RedLionUnits = "0-500 mV"
                Case 5
                    RedLionUnits = "0-1 V"
                Case 6
                    RedLionUnits = "0-2 V"
                Case 7
                    RedLionUnits = "0-5 V"
                Case 8
                    RedLionUnits = "0-10 V"
                Case 9
                    RedLionUnits = "0-20 V"
                Case 10
                    RedLionUnits = "0-50 V"
                Case 11
                    RedLionUnits = "0-100 V"
                Case 12
                    RedLionUnits = "0-2 mA"
                Case 13
                    RedLionUnits = "0-5 mA"
                Case 14
                    RedLionUnits = "0-10 mA"
                Case 15
                    RedLionUnits = "0-20 mA"
                Case 16
                    RedLionUnits = "0-50 mA"
                Case 17
                    RedLionUnits = "0-100 mA"
                Case Else
                    RedLionUnits = "error"
            End Select
        End If

    End Function

#End Region

End Class
End Namespace
