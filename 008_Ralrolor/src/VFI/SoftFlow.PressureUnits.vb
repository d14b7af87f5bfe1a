Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Namespace VFI
Partial Friend Class SoftFlow

#Region "Pressure Conversion Functions"
    ''' <summary>
    ''' Looks up a fixed multiplier by normalising both unit labels and running a two-level Select
    ''' Case: the outer level picks the source block and the inner level picks the target entry. VB
    ''' takes the first Case whose list holds the value. The function changes no state. Apart from
    ''' its two arguments it reads only dpunits_psi, conStdPress and conPSI_2_INWC4C. The same pair
    ''' of labels therefore always gives the same factor. Callers multiply a reading by the result;
    ''' they do not divide by it.
    ''' </summary>
    Public Function ConvertPressureUnits(ByVal EUToConvertFrom As String, ByVal EUToConvertTo As String) As Single

        'Returns the pressure conversion factor necessary to convert EUToConvertFrom to EUToConvertTo

        Dim ConversionFactor As Single
        ' Receives the uppercased source label with its first degree sign removed, and is used
        ' only as the key of the outer Select Case.
        Dim cFrom As String
        ' Receives the uppercased target label, normalised the same way as cFrom, and is used only
        ' as the key of the inner Select Case chosen by cFrom.
        Dim cTo As String

        ' InStr gives the 1-based position of the first degree sign, or 0 when there is none. An
        ' empty label also gives 0, becomes "" after UCase and later falls to a Case Else.
        If InStr(1, EUToConvertFrom, "°") <> 0 Then
            ' Only the first degree sign is removed. Left keeps the characters before it and Right
            ' keeps the Len-minus-position characters after it, both uppercased. For "inH2O@ 60°F"
            ' (length 11, sign at 10) this gives "INH2O@ 60" & "F" = "INH2O@ 60F". A second degree
            ' sign stays in the text, and that text then matches no label.
            cFrom = VB.Left(VB.UCase(EUToConvertFrom), InStr(1, EUToConvertFrom, "°") - 1) & VB.Right(VB.UCase(EUToConvertFrom), Len(EUToConvertFrom) - InStr(1, EUToConvertFrom, "°"))
        Else
            ' With no degree sign, only the case changes; spaces inside or around the text stay
            ' and take part in the match.
            cFrom = (VB.UCase(EUToConvertFrom))
        End If
        ' The target label is normalised exactly like the source, so "mmH2O@ 4°C" becomes "MMH2O@
        ' 4C" and matches the entries for millimetres of water at 4C.
        If InStr(1, EUToConvertTo, "°") <> 0 Then
            ' The same Left and Right split as for cFrom: for "cmWC@20°C" (length 9, sign at 7)
            ' this gives "CMWC@20" & "C" = "CMWC@20C".
            cTo = VB.Left(VB.UCase(EUToConvertTo), InStr(1, EUToConvertTo, "°") - 1) & VB.Right(VB.UCase(EUToConvertTo), Len(EUToConvertTo) - InStr(1, EUToConvertTo, "°"))
        Else
            ' Like the source, a target label without a degree sign keeps its inner spacing, so
            ' "INH2O@ 60F" and "INH2O@60F" are separate labels that both appear in the lists.
            cTo = (VB.UCase(EUToConvertTo))
        End If

        ' Every label below must be written in uppercase and without the degree sign, because it
        ' is compared against the normalised cFrom and cTo. A label with lowercase letters or a
        ' degree sign can never match.
        Select Case cFrom
            ' Source is atmospheres. For example, 1 atm × 760 = 760 mmHg, and 760 / 25.4 gives the
            ' 29.921259 inHg entry.
            Case "ATM"
                'Convert from ATM
                Select Case cTo
                    ' Identity entry: converting a unit to itself returns 1, the same value every
                    ' Case Else gives.
                    Case "ATM"
                        ConversionFactor = 1.0#
                    Case "BAR"
                        ' Product check: this factor equals the ATM-to-KG/SQ CM entry times the
                        ' KG/SQ CM-to-BAR entry, 1.033227 × 0.980665 = 1.01325.
                        ConversionFactor = 1.01325
                    ' The absolute (A-suffixed) mercury spellings share the factor of the plain
                    ' unit. The result is a pure ratio with no offset, so no gauge-to-absolute
                    ' shift is applied here.
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' Mercury columns in cm and mm differ by exactly ten, so this 76 is the
                        ' 760 mmHg entry divided by 10.
                        ConversionFactor = 76.0
                    ' The water-column spelling with no temperature is grouped with the 20C
                    ' entries in this target list, so as a target "CMWC" converts as centimetres
                    ' of water at 20C.
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' Worked chain for 20C water: 1035.0885 cm, × 10 = 10350.885 mm in the
                        ' millimetre entries, and / 2.54 = 407.51517 inches in the inch entry.
                        ConversionFactor = 1035.0885
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ' The 4C column is shorter by the 20C-to-4C water factor: 1035.0885 ×
                        ' 0.99823 ≈ 1033.26.
                        ConversionFactor = 1033.26
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ' The 60F column applies the 20C-to-60F factor: 1035.0885 × 0.99917924 ≈
                        ' 1034.2389.
                        ConversionFactor = 1034.2389
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' Follows from the mercury entries: 760 mm / 25.4 = 29.921259 inches, the
                        ' same length step used between inHg and mmHg everywhere.
                        ConversionFactor = 29.921259
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' 1035.0885 cm of 20C water / 2.54 = 407.51517 inches, so inch and
                        ' centimetre water entries at one temperature always differ by 2.54.
                        ConversionFactor = 407.51517
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ' Also 1033.26 / 2.54 ≈ 406.794, the 4C centimetre entry turned into
                        ' inches.
                        ConversionFactor = 406.794
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ' Also 1034.2389 / 2.54 ≈ 407.1807, the 60F centimetre entry turned into
                        ' inches.
                        ConversionFactor = 407.1807
                    Case "KG/SQ CM"
                        ' The reverse of the KG/SQ CM-to-ATM entry: 1 / 0.967841 ≈ 1.033227.
                        ConversionFactor = 1.033227
                    Case "KPA"
                        ' The BAR entry times the bar-to-kPa step: 1.01325 × 100 = 101.325.
                        ConversionFactor = 101.325
                    Case "MBAR"
                        ' The BAR entry times the bar-to-mbar step: 1.01325 × 1000 = 1013.25.
                        ConversionFactor = 1013.25
                    Case "MMWC@20C", "MMH2O@ 20C"
                        ' Millimetre water factors are the matching centimetre factors times 10:
                        ' 1035.0885 × 10 = 10350.885.
                        ConversionFactor = 10350.885
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 10332.6
                    Case "MMWC@60F", "MMH20@ 60F"
                        ConversionFactor = 10342.39
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' 76 cmHg × 10 = 760 mmHg, which is also 1 / 0.0013157895 from the
                        ' mmHg-to-ATM entry.
                        ConversionFactor = 760.0
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 10350.885
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 10332.6
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 10342.39
                    ' dpunits_psi is compared with the uppercased text that has the degree sign
                    ' removed, so it matches only if it holds a value in that form.
                    Case dpunits_psi, "PSIA"
                        ' This factor comes from conStdPress, not a literal, so changing that
                        ' member also changes the ATM-to-psi result.
                        ConversionFactor = conStdPress
                    ' A known source with an unrecognised target also returns 1.0, so the reading
                    ' is left unscaled.
                    Case Else
                        ' Falls through here for target labels missing from this list, such as
                        ' "PSI" when dpunits_psi holds some other text.
                        ConversionFactor = 1.0#
                End Select
                'Convert from BAR
            Case "BAR"
                ' Source is bar. The metric steps are powers of ten: 1 bar × 100 = 100 kPa, and 1
                ' bar × 1000 = 1000 mbar.
                Select Case cTo
                    Case "ATM"
                        ' The two directions of a pair are reciprocals: 1 / 1.01325 = 0.986923,
                        ' the value in the ATM-to-BAR entry. When editing a factor, update the
                        ' matching entry in the reverse block as well.
                        ConversionFactor = 0.986923
                    ' Identity entry for bar.
                    Case "BAR"
                        ConversionFactor = 1
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' The mercury entries scale by the length step: 750.062 mm / 10 = 75.0062
                        ' cm, and 750.062 / 25.4 ≈ 29.53 in the inHg entry.
                        ConversionFactor = 75.0062
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' Centimetres of 20C water per bar; / 2.54 gives the 402.12967 inch entry
                        ' and × 10 gives the 10214.094 mm entry.
                        ConversionFactor = 1021.40936
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 1019.60144
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 1020.571
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' Rounded to four digits, unlike the other mercury entries; 750.062 / 25.4
                        ' gives about 29.5300.
                        ConversionFactor = 29.53
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' 1021.40936 / 2.54 ≈ 402.12967, the same length step as in every water
                        ' block.
                        ConversionFactor = 402.12967
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 401.41788
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 401.7996
                    Case "KG/SQ CM"
                        ' Reciprocal of the KG/SQ CM-to-BAR entry: 1 / 0.980665 ≈ 1.019716.
                        ConversionFactor = 1.019716
                    Case "KPA"
                        ConversionFactor = 100#
                    Case "MBAR"
                        ConversionFactor = 1000#
                    Case "MMWC@20C", "MMH2O@ 20C"
                        ' Ten times the centimetre entry: 1021.40936 × 10 ≈ 10214.094.
                        ConversionFactor = 10214.094
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 10196.015
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 10205.71
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' Reciprocal of the mmHg-to-BAR entry: 1 / 0.00133322 ≈ 750.062.
                        ConversionFactor = 750.062
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 10214.094
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 10196.015
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 10205.71
                    Case dpunits_psi, "PSIA"
                        ' Psi per bar. The MBAR block's psi entry, 0.0145038, is this value /
                        ' 1000.
                        ConversionFactor = 14.5038
                    Case Else
                        ' An unknown target leaves a bar reading unscaled.
                        ConversionFactor = 1
                End Select
            ' Source is centimetres of mercury. 1 cmHg × 10 = 10 mmHg, and 1 / 2.54 = 0.39370078
            ' inHg.
            Case "CMHG", "CMHG@ 0C", "CMHG@0C", "CMHGA", "CMHGA@ 0C"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-CMHG entry: 1 / 76 ≈ 0.013157895.
                        ConversionFactor = 0.013157895
                    Case "BAR"
                        ' Reciprocal of the BAR-to-CMHG entry: 1 / 75.0062 ≈ 0.0133322.
                        ConversionFactor = 0.0133322
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 1
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' The mercury-to-water column ratio at 20C. With equal length units on
                        ' both sides the units cancel, so the same 13.619558 appears for mmHg to
                        ' mmWC and inHg to inWC.
                        ConversionFactor = 13.619558
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 13.595443
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 13.6086645
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' A pure length step, cm to inches, because source and target are both
                        ' mercury.
                        ConversionFactor = 0.39370078
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' Mixes the column ratio with the length step: 13.619558 / 2.54 ≈
                        ' 5.3620307.
                        ConversionFactor = 5.3620307
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 5.3526
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 5.357688
                    Case "KG/SQ CM"
                        ConversionFactor = 0.0135951
                    Case "KPA"
                        ' The bar entry × 100: 0.0133322 × 100 = 1.33322 kPa.
                        ConversionFactor = 1.3332231
                    Case "MBAR"
                        ConversionFactor = 13.3322
                    Case "MMWC@20C", "MMH2O@ 20C"
                        ' The column ratio × 10 for cm to mm: 13.619558 × 10 = 136.19558.
                        ConversionFactor = 136.19558
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 135.95443
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 136.086645
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' Pure length step between two mercury columns.
                        ConversionFactor = 10.0
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 136.19558
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 135.95443
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 136.086645
                    Case dpunits_psi, "PSIA"
                        ' The mmHg block's psi entry × 10 (0.0193368 × 10), and also 1 / 5.17149
                        ' from the psi block.
                        ConversionFactor = 0.193368
                    Case Else
                        ' Unknown target for a cmHg source returns 1.
                        ConversionFactor = 1
                End Select
            ' Source is centimetres of water at 20C. A change of water temperature scales by a
            ' factor near 1, for example 100 × 0.99823 = 99.823 cmWC at 4C. A change of length
            ' unit at the same temperature is exact: × 10 to mm and × 0.39370078 to inches.
            Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-CMWC entry: 1 / 1035.0885 ≈ 0.00096610095.
                        ConversionFactor = 0.00096610095
                    Case "BAR"
                        ' Reciprocal of the BAR-to-CMWC entry: 1 / 1021.40936 ≈ 0.0009790395.
                        ConversionFactor = 0.0009790395
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' Reciprocal of the 13.619558 column ratio, because source and target are
                        ' both in centimetres.
                        ConversionFactor = 0.07342382
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ConversionFactor = 1.0#
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 0.99823
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ' The 20C-to-60F water factor; its reciprocal 1.0008215 is the 60F-to-20C
                        ' entry.
                        ConversionFactor = 0.99917924
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' 0.07342382 / 2.54 ≈ 0.028907: the column ratio followed by the
                        ' cm-to-inch step.
                        ConversionFactor = 0.028907017
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 0.39370078
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ' Length and temperature combined: 0.39370078 × 0.99823 ≈ 0.39300394.
                        ConversionFactor = 0.39300394
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ' Length and temperature combined: 0.39370078 × 0.99917924 ≈ 0.39337763.
                        ConversionFactor = 0.39337763
                    Case "KG/SQ CM"
                        ConversionFactor = 0.0009983422
                    Case "KPA"
                        ' Reciprocal of the KPA-to-CMWC entry: 1 / 10.2155285 ≈ 0.09789018.
                        ConversionFactor = 0.09789018
                    Case "MBAR"
                        ConversionFactor = 0.97903943
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' The column ratio reversed and moved to millimetres: 0.07342382 × 10.
                        ConversionFactor = 0.73423822
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 10.0
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 9.9823
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 9.991793
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-CMWC entry: 1 / 70.433624 ≈ 0.014197765.
                        ConversionFactor = 0.014197765
                    Case Else
                        ' Unknown target for a 20C cmWC source returns 1.
                        ConversionFactor = 1
                End Select
            ' Source is centimetres of water at 4C. The 20C entry, 1.0017731, is 1 / 0.99823, the
            ' reverse of the 20C-to-4C factor.
            Case "CMWC@4C", "CMH2O@ 4C"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-CMWC@4C entry: 1 / 1033.26 ≈ 0.000967814.
                        ConversionFactor = 0.000967814
                    Case "BAR"
                        ConversionFactor = 0.0009807753
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 0.073554058
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ConversionFactor = 1.0017731
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 1.0#
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ' The 4C-to-60F step equals 0.99917924 / 0.99823 ≈ 1.0009509, so it stays
                        ' consistent with the two 20C factors.
                        ConversionFactor = 1.0009509
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' 0.073554058 / 2.54 ≈ 0.028958, the cmHg entry moved to inches.
                        ConversionFactor = 0.028958291
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' Length step times the 4C-to-20C factor: 0.39370078 × 1.0017731 ≈
                        ' 0.39439887.
                        ConversionFactor = 0.39439887
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 0.39370078
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.39407516
                    Case "KG/SQ CM"
                        ' Very close to 1 / 1000, since 1000.0292 cm of 4C water is the KG/SQ CM
                        ' entry.
                        ConversionFactor = 0.0009999726
                    Case "KPA"
                        ConversionFactor = 0.09806365
                    Case "MBAR"
                        ConversionFactor = 0.9807754
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 0.73553187
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ' Ten times the centimetre 20C entry: 1.0017731 × 10.
                        ConversionFactor = 10.017732
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 10.0#
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 10.009509
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-CMWC@4C entry: 1 / 70.3089 ≈ 0.0142229.
                        ConversionFactor = 0.0142229
                    Case Else
                        ' Unknown target for a 4C cmWC source returns 1.
                        ConversionFactor = 1
                End Select
            ' Source is centimetres of water at 60F. Targets at the same temperature use pure
            ' length ratios: 1 / 2.54 = 0.39370078 to inches and × 10 to millimetres.
            Case "CMWC@60F", "CMH2O@ 60F"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-CMWC@60F entry: 1 / 1034.2389 ≈ 0.00096689456.
                        ConversionFactor = 0.00096689456
                    Case "BAR"
                        ConversionFactor = 0.0009798437
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 0.073482596
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' Reciprocal of the 20C-to-60F factor: 1 / 0.99917924 ≈ 1.0008215.
                        ConversionFactor = 1.0008215
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ' Reciprocal of the 4C-to-60F factor: 1 / 1.0009509 ≈ 0.99905.
                        ConversionFactor = 0.99905
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 1.0#
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ConversionFactor = 0.028930156
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' Length step times the 60F-to-20C factor: 0.39370078 × 1.0008215 ≈
                        ' 0.3940242.
                        ConversionFactor = 0.3940242
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 0.39332676
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.39370078
                    Case "KG/SQ CM"
                        ConversionFactor = 0.0009990122
                    Case "KPA"
                        ConversionFactor = 0.097969644
                    Case "MBAR"
                        ConversionFactor = 0.9798437
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 0.73483336
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 10.008215
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 9.9905
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 10.0#
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-CMWC@60F entry: 1 / 70.37581 ≈ 0.014209428.
                        ConversionFactor = 0.014209428
                    Case Else
                        ' Unknown target for a 60F cmWC source returns 1.
                        ConversionFactor = 1
                End Select
            ' Source is inches of mercury. 1 inHg = 2.54 cmHg = 25.4 mmHg. The pressure-unit
            ' entries scale together: 0.0338639 bar equals 33.8639 mbar.
            Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@0C", "INHGA@ 0C", "INHGA"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-INHG entry: 1 / 29.921259 ≈ 0.0334211.
                        ConversionFactor = 0.0334211
                    Case "BAR"
                        ConversionFactor = 0.0338639
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 2.54
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' The column ratio moved from inches to centimetres: 13.619558 × 2.54 ≈
                        ' 34.593677.
                        ConversionFactor = 34.593677
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 34.532425
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 34.566008
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ConversionFactor = 1.0#
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' Same ratio as cmHg to cmWC, because both sides use inches and the length
                        ' unit cancels.
                        ConversionFactor = 13.619558
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 13.595443
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 13.6086645
                    Case "KG/SQ CM"
                        ' Reciprocal of the KG/SQ CM-to-INHG entry: 1 / 28.959 ≈ 0.0345316.
                        ConversionFactor = 0.0345316
                    Case "KPA"
                        ' The mbar entry / 10: 33.8639 / 10 = 3.38639.
                        ConversionFactor = 3.3863866
                    Case "MBAR"
                        ConversionFactor = 33.8639
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 25.4
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ' 34.593677 cm × 10, the same chain used for the centimetre entry.
                        ConversionFactor = 345.93677
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 345.32425
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 345.66008
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-INHG entry: 1 / 2.03602 ≈ 0.49115416.
                        ConversionFactor = 0.49115416
                    Case Else
                        ConversionFactor = 1.0#
                End Select
            ' Source is inches of water at 20C. 1 inch of the same column is 2.54 cm or 25.4 mm,
            ' the values used for the 20C targets.
            Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-INWC entry: 1 / 407.51517 ≈ 0.0024538964.
                        ConversionFactor = 0.0024538964
                    Case "BAR"
                        ConversionFactor = 0.00248676
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' The inverse column ratio moved to cm of mercury: 2.54 / 13.619558 ≈
                        ' 0.1864965; the mmHg entry is ten times this.
                        ConversionFactor = 0.1864965
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ConversionFactor = 2.54
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 2.535504
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 2.5379152
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' The inverse column ratio alone, since both sides are in inches.
                        ConversionFactor = 0.07342382
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 1.0#
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ' The 20C-to-4C water factor, written with more digits than the 0.99823 in
                        ' the centimetre and millimetre blocks.
                        ConversionFactor = 0.9982323
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.9991792
                    Case "KG/SQ CM"
                        ConversionFactor = 0.0025354329
                    Case "KPA"
                        ' Reciprocal of the KPA-to-INWC entry: 1 / 4.0218616 ≈ 0.24864107.
                        ConversionFactor = 0.24864107
                    Case "MBAR"
                        ConversionFactor = 2.4867601
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 1.864965
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 25.4
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 25.355042
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 25.379152
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-INWC entry: 1 / 27.729773 ≈ 0.036062323.
                        ConversionFactor = 0.036062323
                    Case Else
                        ' Unknown target for a 20C inWC source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' Source is inches of water at 4C. Targets at the same temperature use 2.54 for cm and
            ' 25.4 for mm; the 20C targets carry the extra 1.0017731 temperature step.
            Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-INWC@4C entry: 1 / 406.794 ≈ 0.0024582.
                        ConversionFactor = 0.0024582
                    Case "BAR"
                        ConversionFactor = 0.0024911694
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 0.1868251
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' Length step times the 4C-to-20C factor: 2.54 × 1.0017731 ≈ 2.5445037.
                        ConversionFactor = 2.5445037
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 2.54
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 2.5424154
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' Inverse column ratio times the 4C-to-20C factor: 0.07342382 × 1.0017731
                        ' ≈ 0.0735539.
                        ConversionFactor = 0.0735539
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 1.0017731
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 1.0#
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 1.0009509
                    Case "KG/SQ CM"
                        ConversionFactor = 0.00253993
                    Case "KPA"
                        ConversionFactor = 0.24908167
                    Case "MBAR"
                        ConversionFactor = 2.4911695
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 1.868251
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 25.445038
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 25.4
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 25.424152
                    Case dpunits_psi, "PSIA"
                        ' Written as a literal here; it does not read conPSI_2_INWC4C, so changing
                        ' that member does not update this reverse entry.
                        ConversionFactor = 0.03612628
                    Case Else
                        ' Unknown target for a 4C inWC source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' Source is inches of water at 60F. Targets at the same temperature use 2.54 for cm
            ' and 25.4 for mm; 1.0008215 is the step from 60F to 20C.
            Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-INWC@60F entry: 1 / 407.1807 ≈ 0.002455912.
                        ConversionFactor = 0.002455912
                    Case "BAR"
                        ConversionFactor = 0.002488803
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 0.18664767
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' Length step times the 60F-to-20C factor: 2.54 × 1.0008215 ≈ 2.5420866.
                        ConversionFactor = 2.5420866
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 2.537587
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 2.54
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' Reciprocal of the 60F column ratio: 1 / 13.6086645 ≈ 0.07348333.
                        ConversionFactor = 0.07348333
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 1.0008215
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 0.99905
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 1.0#
                    Case "KG/SQ CM"
                        ConversionFactor = 0.002537491
                    Case "KPA"
                        ConversionFactor = 0.2488429
                    Case "MBAR"
                        ConversionFactor = 2.488803
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 1.8664768
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 25.420864
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 25.37587
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 25.4
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-INWC@60F entry: 1 / 27.707012 ≈ 0.036091946.
                        ConversionFactor = 0.036091946
                    Case Else
                        ' Unknown target for a 60F inWC source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' Source is kilograms per square centimetre. The label must read exactly "KG/SQ CM",
            ' with one space. For example, 1 × 98.06652 = 98.06652 kPa.
            Case "KG/SQ CM"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-KG/SQ CM entry: 1 / 1.033227 ≈ 0.967841.
                        ConversionFactor = 0.967841
                    Case "BAR"
                        ConversionFactor = 0.980665
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' The mmHg entry / 10: 735.559 / 10 = 73.5559.
                        ConversionFactor = 73.5559
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ConversionFactor = 1001.8013
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 1000.0292
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 1000.9888
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' The mmHg entry moved to inches: 735.559 / 25.4 ≈ 28.959.
                        ConversionFactor = 28.959
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' Centimetres of 20C water / 2.54: 1001.8013 / 2.54 ≈ 394.40997.
                        ConversionFactor = 394.40997
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 393.7116
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 394.09007
                    Case "KG/SQ CM"
                        ConversionFactor = 1.0#
                    Case "KPA"
                        ConversionFactor = 98.06652
                    Case "MBAR"
                        ' The bar entry × 1000, like every bar-to-mbar step in this function.
                        ConversionFactor = 980.665
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 735.559
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 10018.013
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 10000.292
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 10009.888
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-KG/SQ CM entry: 1 / 0.07030696 ≈ 14.223343.
                        ConversionFactor = 14.223343
                    Case Else
                        ' Unknown target for a KG/SQ CM source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' Source is kilopascals. 1 kPa × 0.01 = 0.01 bar and × 10 = 10 mbar, the reverses of
            ' the BAR and MBAR blocks.
            Case "KPA"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-KPA entry: 1 / 101.325 ≈ 0.009869233.
                        ConversionFactor = 0.009869233
                    Case "BAR"
                        ConversionFactor = 0.01
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' The mmHg entry / 10, since 1 kPa is 7.50062 mmHg.
                        ConversionFactor = 0.750062
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' The BAR-to-CMWC entry / 100: 1021.40936 / 100 ≈ 10.2155285.
                        ConversionFactor = 10.2155285
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 10.197458
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 10.207243
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' The BAR-to-INHG entry / 100, with the same four-digit rounding.
                        ConversionFactor = 0.2953
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 4.0218616
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 4.0147476
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 4.0185995
                    Case "KG/SQ CM"
                        ' The BAR-to-KG/SQ CM entry / 100.
                        ConversionFactor = 0.01019716
                    Case "KPA"
                        ConversionFactor = 1.0#
                    Case "MBAR"
                        ConversionFactor = 10#
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 7.50062
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 102.15529
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 101.97459
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 102.207245
                    Case dpunits_psi, "PSIA"
                        ' The bar psi entry / 100: 14.5038 / 100 ≈ 0.145038.
                        ConversionFactor = 0.14503768
                    Case Else
                        ' Unknown target for a kPa source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' Source is millibar. 1 mbar × 0.001 = 0.001 bar and × 0.1 = 0.1 kPa.
            Case "MBAR"
                Select Case cTo
                    Case "ATM"
                        ' The BAR-to-ATM entry / 1000.
                        ConversionFactor = 0.000986923
                    Case "BAR"
                        ConversionFactor = 0.001
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 0.0750062
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' The BAR-to-CMWC entry / 1000: 1021.40936 / 1000.
                        ConversionFactor = 1.0214094
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 1.0196015
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 1.020571
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' The BAR-to-INHG entry / 1000.
                        ConversionFactor = 0.02953
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 0.40212965
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ' The BAR-to-INWC@4C entry / 1000: 401.41788 / 1000.
                        ConversionFactor = 0.40141788
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.4017996
                    Case "KG/SQ CM"
                        ConversionFactor = 0.001019716
                    Case "KPA"
                        ConversionFactor = 0.1
                    Case "MBAR"
                        ConversionFactor = 1.0#
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' The BAR-to-MMHG entry / 1000: 750.062 / 1000.
                        ConversionFactor = 0.750062
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 10.214093
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 10.196014
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 10.205709
                    Case dpunits_psi, "PSIA"
                        ' The BAR psi entry / 1000.
                        ConversionFactor = 0.0145038
                    Case Else
                        ' Unknown target for an mbar source returns 1.
                        ConversionFactor = 1.0#
                End Select

            ' Source is millimetres of mercury. 1 mmHg × 0.1 = 0.1 cmHg, and 1 / 25.4 = 0.03937008
            ' inHg.
            Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-MMHG entry: 1 / 760 ≈ 0.0013157895.
                        ConversionFactor = 0.0013157895
                    Case "BAR"
                        ' Reciprocal of the BAR-to-MMHG entry: 1 / 750.062 ≈ 0.00133322.
                        ConversionFactor = 0.00133322
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = .1
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' The column ratio divided by 10, because the target is in cm and the
                        ' source in mm.
                        ConversionFactor = 1.3619558
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 1.3595443
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 1.3608665
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ConversionFactor = 0.03937008
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' The column ratio divided by 25.4: 13.619558 / 25.4 ≈ 0.5362031.
                        ConversionFactor = 0.5362031
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 0.53526
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.5357688
                    Case "KG/SQ CM"
                        ConversionFactor = 0.00135951
                    Case "KPA"
                        ' The mbar entry / 10: 1.33322 / 10.
                        ConversionFactor = 0.13332231
                    Case "MBAR"
                        ConversionFactor = 1.33322
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 1
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ' The 20C column ratio; both sides are in millimetres.
                        ConversionFactor = 13.619558
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 13.595443
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 13.6086645
                    Case dpunits_psi, "PSIA"
                        ' One tenth of the cmHg psi entry, 0.193368 / 10.
                        ConversionFactor = 0.0193368
                    Case Else
                        ' Unknown target for an mmHg source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' Source is millimetres of water at 20C. 1 mm of the same column is 0.1 cm or 1 / 25.4
            ' = 0.03937008 inch.
            Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-MMWC entry: 1 / 10350.885 ≈ 9.661009E-05; E-05
                        ' shifts the decimal point five places.
                        ConversionFactor = 9.661009E-05
                    Case "BAR"
                        ConversionFactor = 0.00009790394
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' Reciprocal of the CMHG-to-MMWC entry: 1 / 136.19558 ≈ 0.007342382.
                        ConversionFactor = 0.007342382
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ConversionFactor = 0.1
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 0.099823
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 0.09991792
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ConversionFactor = 0.002890702
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 0.03937008
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 0.039300393
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.039337765
                    Case "KG/SQ CM"
                        ConversionFactor = 9.983422E-05
                    Case "KPA"
                        ConversionFactor = 0.009789019
                    Case "MBAR"
                        ConversionFactor = 0.097903945
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' Inverse column ratio, since both sides are in millimetres.
                        ConversionFactor = 0.07342382
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 1.0#
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 0.99823
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 0.99917924
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-MMWC entry: 1 / 704.33624 ≈ 0.0014197765.
                        ConversionFactor = 0.0014197765
                    Case Else
                        ' Unknown target for a 20C mmWC source returns 1.
                        ConversionFactor = 1.0#
                End Select

            ' Source is millimetres of water at 4C. The 0.1 cm and 0.03937008 inch entries are
            ' pure length steps at the same temperature.
            Case "MMWC@4C", "MMH2O@ 4C"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-MMWC@4C entry: 1 / 10332.6 ≈ 9.67814E-05.
                        ConversionFactor = 9.67814E-05
                    Case "BAR"
                        ConversionFactor = 9.807754E-05
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 0.0073554058
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' One tenth of the 4C-to-20C factor: 1.0017731 / 10.
                        ConversionFactor = 0.10017731
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 0.1
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 0.10009509
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ConversionFactor = 0.0028958291
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 0.039439887
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 0.03937008
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.039407514
                    Case "KG/SQ CM"
                        ConversionFactor = 9.9997254E-05
                    Case "KPA"
                        ConversionFactor = 0.009806365
                    Case "MBAR"
                        ConversionFactor = 0.098077536
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' Inverse 4C column ratio: 1 / 13.595443 ≈ 0.07355319.
                        ConversionFactor = 0.07355319
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 1.0017731
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 1.0#
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 1.0009509
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-MMWC@4C entry: 1 / 703.089 ≈ 0.00142229.
                        ConversionFactor = 0.00142229
                    Case Else
                        ' Unknown target for a 4C mmWC source returns 1.
                        ConversionFactor = 1.0#
                End Select

            ' Source is millimetres of water at 60F. The same-temperature steps are 0.1 to cm and
            ' 0.03937008 to inches; the other water targets add a temperature factor near 1.
            Case "MMWC@60F", "MMH2O@ 60F"
                Select Case cTo
                    Case "ATM"
                        ' Reciprocal of the ATM-to-MMWC@60F entry: 1 / 10342.39 ≈ 9.668946E-05.
                        ConversionFactor = 9.668946E-05
                    Case "BAR"
                        ConversionFactor = 9.798437E-05
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ConversionFactor = 0.0073482596
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ' One tenth of the 60F-to-20C factor: 1.0008215 / 10.
                        ConversionFactor = 0.100082144
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 0.099905
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 0.1
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ConversionFactor = 0.0028930156
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ConversionFactor = 0.039402418
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ConversionFactor = 0.039332677
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ConversionFactor = 0.03937008
                    Case "KG/SQ CM"
                        ConversionFactor = 9.990122E-05
                    Case "KPA"
                        ConversionFactor = 0.009796965
                    Case "MBAR"
                        ConversionFactor = 0.097984366
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ' Inverse 60F column ratio: 1 / 13.6086645 ≈ 0.07348333.
                        ConversionFactor = 0.07348333
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ConversionFactor = 1.0008215
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 0.99905
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 1.0#
                    Case dpunits_psi, "PSIA"
                        ' Reciprocal of the psi-to-MMWC@60F entry: 1 / 703.7581 ≈ 0.0014209427.
                        ConversionFactor = 0.0014209427
                    Case Else
                        ' Unknown target for a 60F mmWC source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' Source is psi. 1 psi × 6.89476 = 6.89476 kPa, and ten times that, 68.9476, is the
            ' mbar entry.
            Case dpunits_psi, "PSIA"
                Select Case cTo
                    Case "ATM"
                        ' Consistent with the bar entry: 0.0689476 / 1.01325 ≈ 0.068046.
                        ConversionFactor = 0.068046
                    Case "BAR"
                        ' The kPa entry / 100.
                        ConversionFactor = 0.0689476
                    Case "CMHG", "CMHG@0C", "CMHG@ 0C", "CMHGA@ 0C", "CMHGA"
                        ' The mmHg entry / 10: 51.7149 / 10.
                        ConversionFactor = 5.17149
                    Case "CMWC", "CMH2O", "CMWC@20C", "CMH2O@ 20C"
                        ConversionFactor = 70.433624
                    Case "CMWC@4C", "CMH2O@ 4C"
                        ConversionFactor = 70.3089
                    Case "CMWC@60F", "CMH2O@ 60F"
                        ConversionFactor = 70.37581
                    Case "INHG", "INHG@0C", "INHG@ 0C", "INHGA@ 0C", "INHGA"
                        ' The mmHg entry moved to inches: 51.7149 / 25.4 ≈ 2.03602.
                        ConversionFactor = 2.03602
                    Case "INWC", "INH2O", "INWC@20C", "INH2O@ 20C", "INH2O@20C"
                        ' Centimetres of 20C water / 2.54: 70.433624 / 2.54 ≈ 27.729773.
                        ConversionFactor = 27.729773
                    Case "INWC@4C", "INH2O@ 4C", "INH2O@4C"
                        ' This factor comes from conPSI_2_INWC4C, not a literal, so changing that
                        ' member changes this entry while the other psi entries stay as written.
                        ConversionFactor = conPSI_2_INWC4C
                    Case "INWC@60F", "INH2O@ 60F", "INH2O@60F"
                        ' Centimetres of 60F water / 2.54: 70.37581 / 2.54 ≈ 27.707012.
                        ConversionFactor = 27.707012
                    Case "KG/SQ CM"
                        ConversionFactor = 0.07030696
                    Case "KPA"
                        ConversionFactor = 6.89476
                    Case "MBAR"
                        ConversionFactor = 68.9476
                    Case "MMHG", "MMHG@0C", "MMHG@ 0C", "MMHGA@ 0C", "MMHGA"
                        ConversionFactor = 51.7149
                    Case "MMWC", "MMH2O", "MMWC@20C", "MMH2O@ 20C"
                        ' Ten times the centimetre entry: 70.433624 × 10.
                        ConversionFactor = 704.33624
                    Case "MMWC@4C", "MMH2O@ 4C"
                        ConversionFactor = 703.089
                    Case "MMWC@60F", "MMH2O@ 60F"
                        ConversionFactor = 703.7581
                    Case dpunits_psi, "PSIA"
                        ' Identity; dpunits_psi and "PSIA" share every psi factor, so gauge and
                        ' absolute psi convert alike.
                        ConversionFactor = 1.0#
                    Case Else
                        ' Unknown target for a psi source returns 1.
                        ConversionFactor = 1.0#
                End Select
            ' An unrecognised source unit returns 1.0 for every target; cTo is never examined on
            ' this path.
            Case Else
                ' Because this path assigns 1.0 without a target check, even a valid cTo gives 1.0
                ' when cFrom is unknown.
                ConversionFactor = 1.0#
        End Select
        ' The result is a multiplier: a reading in EUToConvertFrom times this factor gives the
        ' reading in EUToConvertTo. For example, 2 ATM to KPA is 2 × 101.325 = 202.65. An
        ' unrecognised source or target returns 1.0, the same value as converting a unit to
        ' itself, so a misspelt unit passes readings through unchanged and raises no error.
        Return ConversionFactor
    End Function
#End Region

End Class
End Namespace
