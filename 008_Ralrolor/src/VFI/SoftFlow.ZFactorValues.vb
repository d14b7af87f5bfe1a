Namespace VFI
    Partial Friend Class SoftFlow
        ''' <summary>
        ''' Fills every fixed table used by the compressibility calculation, in place. It only
        ''' assigns and never allocates, so each array must already be dimensioned to at least the
        ''' highest index written: CharPar (21, 7), htTable and asTable (21), StatePar (58, 5), the
        ''' per-term tables bn through wn (58), InteractPar (21, 21, 4), MBWRcoeff (7, 34) and
        ''' BWRcoeff (4, 8). If any bound is smaller, the assignment throws IndexOutOfRangeException
        ''' partway through, leaving the tables half loaded. Index 0 is never written in any
        ''' dimension. Every element written gets a constant, so repeated calls leave the same
        ''' values.
        ''' </summary>
        Public Sub LoadZFactorValues()

            'Component 1:Methane
            CharPar(1, 1) = 16.043     ' Molecular weight
            ' Rows of CharPar are component numbers 1 to 21, and the same numbering indexes
            ' htTable, asTable and the first two dimensions of InteractPar. Inserting or
            ' renumbering a component means updating all of them together.
            CharPar(1, 2) = 151.3183
            ' Column 3 is written for all 21 components, and every value lies between 0.3514916
            ' (component 8) and 0.8437826 (component 19). Columns 1, 2 and 3 are positive in every
            ' row, so a zero or negative value in those columns cannot come from this sub.
            CharPar(1, 3) = 0.4619255
            ' Column 4 is 0 for components 1, 20 and 21 only.
            CharPar(1, 4) = 0
            ' Zeros are written explicitly instead of being skipped. The sub never clears the
            ' arrays first, so a slot it did not write would keep whatever an earlier caller left
            ' there. Writing 0 makes the result independent of that earlier state. CharPar column
            ' 6 is not assigned anywhere in this sub, so it does keep its earlier contents.
            CharPar(1, 5) = 0

            'Component 2:Nitrogen
            CharPar(2, 1) = 28.0135   ' Molecular weight
            ' Column 2 is positive for every component and spans about two orders of magnitude. It
            ' runs from 2.61011 for component 20 to 514.0156 for component 6. The values do not
            ' rise with component number: component 2's 99.73778 falls below component 1's
            ' 151.3183.
            CharPar(2, 2) = 99.73778
            CharPar(2, 3) = 0.4479153
            CharPar(2, 4) = 0.027815
            CharPar(2, 5) = 0

            'Component 3:Carbon Dioxide
            CharPar(3, 1) = 44.01     ' Molecular weight
            CharPar(3, 2) = 241.9606
            CharPar(3, 3) = 0.4557489
            CharPar(3, 4) = 0.189065
            ' Column 5 is nonzero only for components 3, 6 and 7. Every other component keeps 0
            ' here.
            CharPar(3, 5) = 0.69

            'Component 4:Ethane
            CharPar(4, 1) = 30.07     ' Molecular weight
            CharPar(4, 2) = 244.1667
            CharPar(4, 3) = 0.5279209
            CharPar(4, 4) = 0.0793
            CharPar(4, 5) = 0

            'Component 5:Propane
            CharPar(5, 1) = 44.097    ' Molecular weight
            CharPar(5, 2) = 298.1183
            CharPar(5, 3) = 0.583749
            CharPar(5, 4) = 0.141239
            CharPar(5, 5) = 0

            'Component 6:Water
            CharPar(6, 1) = 18.0153   ' Molecular weight
            ' Component 6 holds the largest value in the table for column 2 (514.0156), column 5
            ' (1.06775) and column 7 (1.5822, written further down). Its column 4 value (0.3325)
            ' is not the largest; components 14 and 16 to 19 all exceed it, with component 19
            ' highest at 0.469659.
            CharPar(6, 2) = 514.0156
            CharPar(6, 3) = 0.3825868
            CharPar(6, 4) = 0.3325
            ' Component 6 is the only one flagged in asTable. Together with component 7 it is also
            ' one of the only two components with a nonzero column 7 (1.5822 and 0.39).
            CharPar(6, 5) = 1.06775

            'Component 7:Hydrogen Sulfide
            CharPar(7, 1) = 34.082    ' Molecular weight
            CharPar(7, 2) = 296.355
            CharPar(7, 3) = 0.4618263
            CharPar(7, 4) = 0.0885
            CharPar(7, 5) = 0.633276

            'Component 8:Hydrogen
            CharPar(8, 1) = 2.0159    ' Molecular weight
            ' Component 8 has the smallest column 1 (2.0159) and the smallest column 3 (0.3514916)
            ' of all 21 rows. It also has the second-smallest column 2, behind only component 20.
            CharPar(8, 2) = 26.95794
            CharPar(8, 3) = 0.3514916
            CharPar(8, 4) = 0.034369
            CharPar(8, 5) = 0

            'Component 9:Carbon Monoxide
            CharPar(9, 1) = 28.01     ' Molecular weight
            CharPar(9, 2) = 105.5348
            CharPar(9, 3) = 0.4533894
            CharPar(9, 4) = 0.038953
            CharPar(9, 5) = 0

            'Component 10:Oxygen
            CharPar(10, 1) = 31.9988   ' Molecular weight
            CharPar(10, 2) = 122.7667
            CharPar(10, 3) = 0.4186954
            CharPar(10, 4) = 0.021
            CharPar(10, 5) = 0

            'Component 11:Iso-butane
            CharPar(11, 1) = 58.123    ' Molecular weight
            CharPar(11, 2) = 324.0689
            CharPar(11, 3) = 0.6406937
            CharPar(11, 4) = 0.256692
            CharPar(11, 5) = 0

            'Component 12:Normal Butane
            CharPar(12, 1) = 58.123    ' Molecular weight
            ' This has the same molecular weight as component 11 (58.123), and components 13 and
            ' 14 also share 72.15. Column 1 therefore cannot be used to identify a component. The
            ' isomers differ only in columns 2 to 4.
            CharPar(12, 2) = 337.6389
            CharPar(12, 3) = 0.6341423
            CharPar(12, 4) = 0.281835
            CharPar(12, 5) = 0

            'Component 13:Iso-Pentane
            CharPar(13, 1) = 72.15     ' Molecular weight
            ' Components 13 and 14 share a column 1 value. Component 14 is larger in each of
            ' columns 2, 3 and 4: 370.6823 against 365.5999, 0.6798307 against 0.6738577, and
            ' 0.366911 against 0.332267. Components 11 and 12 do not follow that order, because
            ' component 12's column 3 is the smaller of the two.
            CharPar(13, 2) = 365.5999
            CharPar(13, 3) = 0.6738577
            CharPar(13, 4) = 0.332267
            CharPar(13, 5) = 0

            'Component 14:Normal Pentane
            CharPar(14, 1) = 72.15     ' Molecular weight
            CharPar(14, 2) = 370.6823
            CharPar(14, 3) = 0.6798307
            CharPar(14, 4) = 0.366911
            CharPar(14, 5) = 0

            'Component 15:Hexane
            CharPar(15, 1) = 86.177    ' Molecular weight
            ' From component 15 to component 19, column 1 rises by exactly 14.027 at each step:
            ' 86.177, 100.204, 114.231, 128.258, 142.285. A mistyped digit in any of these five
            ' rows shows up as a break in that step.
            CharPar(15, 2) = 402.636293
            CharPar(15, 3) = 0.7175118
            CharPar(15, 4) = 0.289731
            CharPar(15, 5) = 0

            'Component 16:Heptane
            CharPar(16, 1) = 100.204   ' Molecular weight
            ' For components 15 to 19, columns 2 and 3 rise by shrinking steps. Column 2 goes up
            ' by about 25.09, 22.60, 20.52 and 18.72. Column 3 goes up by about 0.0350, 0.0324,
            ' 0.0303 and 0.0285. Unlike column 1, neither column has a constant step.
            CharPar(16, 2) = 427.72263
            CharPar(16, 3) = 0.7525189
            CharPar(16, 4) = 0.337542
            CharPar(16, 5) = 0

            'Component 17:Octane
            CharPar(17, 1) = 114.231   ' Molecular weight
            ' Column 4 also rises across components 15 to 19, by about 0.0478, 0.0458, 0.0440 and
            ' 0.0423. It does not carry on from component 14, though: component 14's 0.366911 is
            ' higher than component 15's 0.289731. Column 4 is therefore not ordered by component
            ' number over the whole table.
            CharPar(17, 2) = 450.325022
            CharPar(17, 3) = 0.784955
            CharPar(17, 4) = 0.383381
            CharPar(17, 5) = 0

            'Component 18:Nonane
            CharPar(18, 1) = 128.258   ' Molecular weight
            CharPar(18, 2) = 470.840891
            CharPar(18, 3) = 0.8152731
            CharPar(18, 4) = 0.427354
            CharPar(18, 5) = 0

            'Component 19:Decane
            CharPar(19, 1) = 142.285   ' Molecular weight
            CharPar(19, 2) = 489.558373
            CharPar(19, 3) = 0.8437826
            CharPar(19, 4) = 0.469659
            CharPar(19, 5) = 0

            'Component 20:Helium
            CharPar(20, 1) = 4.0026   ' Molecular weight
            ' Components 1, 20 and 21 are the only rows with 0 in all of columns 4, 5 and 7.
            ' Component 20 also has the smallest column 2 in the table (2.61011), an order of
            ' magnitude below the next smallest, component 8's 26.95794.
            CharPar(20, 2) = 2.61011
            CharPar(20, 3) = 0.3589888
            CharPar(20, 4) = 0
            CharPar(20, 5) = 0

            'Component 21:Argon
            CharPar(21, 1) = 39.948   ' Molecular weight
            CharPar(21, 2) = 119.6299
            CharPar(21, 3) = 0.4216551
            CharPar(21, 4) = 0
            CharPar(21, 5) = 0

            ' This is a per-component 0/1 flag indexed like the CharPar rows.
            htTable(1) = 0
            ' htTable and asTable each hold a single 1, at components 8 and 6 respectively, so no
            ' component is flagged in both tables.
            htTable(2) = 0
            htTable(3) = 0
            htTable(4) = 0
            htTable(5) = 0
            htTable(6) = 0
            htTable(7) = 0
            ' Component 8 is the only entry set to 1. All other components stay at 0.
            htTable(8) = 1
            htTable(9) = 0
            htTable(10) = 0
            htTable(11) = 0
            htTable(12) = 0
            htTable(13) = 0
            htTable(14) = 0
            htTable(15) = 0
            htTable(16) = 0
            htTable(17) = 0
            htTable(18) = 0
            htTable(19) = 0
            htTable(20) = 0
            htTable(21) = 0

            'Coefficients

            'Component 1

            CharPar(1, 7) = 0

            'Component 2

            CharPar(2, 7) = 0

            'Component 3

            CharPar(3, 7) = 0

            'Component 4

            CharPar(4, 7) = 0

            'Component 5

            CharPar(5, 7) = 0

            'Component 6

            CharPar(6, 7) = 1.5822

            'Component 7

            CharPar(7, 7) = 0.39

            'Component 8

            CharPar(8, 7) = 0

            'Component 9

            CharPar(9, 7) = 0

            'Component 10

            CharPar(10, 7) = 0

            'Component 11

            CharPar(11, 7) = 0

            'Component 12

            CharPar(12, 7) = 0

            'Component 13

            CharPar(13, 7) = 0

            'Component 14

            CharPar(14, 7) = 0

            'Component 15

            CharPar(15, 7) = 0

            'Component 16

            CharPar(16, 7) = 0

            'Component 17

            CharPar(17, 7) = 0

            'Component 18

            CharPar(18, 7) = 0

            'Component 19

            CharPar(19, 7) = 0

            'Component 20

            CharPar(20, 7) = 0

            'Component 21

            CharPar(21, 7) = 0

            ' This is a per-component 0/1 flag. Only component 6 is set.
            asTable(1) = 0
            asTable(2) = 0
            asTable(3) = 0
            asTable(4) = 0
            asTable(5) = 0
            asTable(6) = 1
            ' Component 7 shares nonzero CharPar columns 5 and 7 with component 6 but is not
            ' flagged here. A nonzero column 7 therefore does not by itself imply an asTable flag.
            asTable(7) = 0
            asTable(8) = 0
            asTable(9) = 0
            asTable(10) = 0
            asTable(11) = 0
            asTable(12) = 0
            asTable(13) = 0
            asTable(14) = 0
            asTable(15) = 0
            asTable(16) = 0
            asTable(17) = 0
            asTable(18) = 0
            asTable(19) = 0
            asTable(20) = 0
            asTable(21) = 0

            ' StatePar holds one row per equation term, numbered 1 to 58. Column 1 is set here and
            ' column 5 further down. bnTable, cnTable, knTable, gnTable, qnTable, fnTable, snTable
            ' and wnTable are indexed by the same term number. Reordering or inserting a term in
            ' one table without doing the same in all the others pairs a coefficient with another
            ' term's exponents and flags.
            StatePar(1, 1) = 0.1538326
            ' Signs in column 1 vary from term to term with no pattern. Of the 58 coefficients, 27
            ' are negative and 31 positive, so a sign cannot be checked against its neighbours.
            StatePar(2, 1) = 1.341953
            StatePar(3, 1) = -2.998583
            StatePar(4, 1) = -0.04831228
            StatePar(5, 1) = 0.3757965
            StatePar(6, 1) = -1.589575
            StatePar(7, 1) = -0.05358847
            StatePar(8, 1) = 0.88659463
            StatePar(9, 1) = -0.71023704
            StatePar(10, 1) = -1.471722
            StatePar(11, 1) = 1.32185035
            StatePar(12, 1) = -0.78665925
            ' The E-09 exponent is part of the value: 2.29129E-09 is 0.00000000229129. Term 35
            ' below (-5.9905E-17) is just as small. Dropping the exponent when editing would
            ' change either term by many orders of magnitude.
            StatePar(13, 1) = 2.29129E-09
            StatePar(14, 1) = 0.1576724
            StatePar(15, 1) = -0.4363864
            StatePar(16, 1) = -0.04408159
            StatePar(17, 1) = -0.003433888
            StatePar(18, 1) = 0.03205905
            StatePar(19, 1) = 0.02487355
            StatePar(20, 1) = 0.07332279
            StatePar(21, 1) = -0.001600573
            StatePar(22, 1) = 0.6424706
            StatePar(23, 1) = -0.4162601
            StatePar(24, 1) = 0.06689957
            StatePar(25, 1) = 0.2791795
            StatePar(26, 1) = -0.6966051
            StatePar(27, 1) = -0.002860589
            StatePar(28, 1) = -0.008098836
            StatePar(29, 1) = 3.150547
            StatePar(30, 1) = 0.007224479
            StatePar(31, 1) = -0.7057529
            StatePar(32, 1) = 0.5349792
            StatePar(33, 1) = -0.07931491
            StatePar(34, 1) = -1.418465
            StatePar(35, 1) = -5.9905E-17
            StatePar(36, 1) = 0.1058402
            StatePar(37, 1) = 0.03431729
            StatePar(38, 1) = -0.007022847
            StatePar(39, 1) = 0.02495587
            StatePar(40, 1) = 0.04296818
            StatePar(41, 1) = 0.7465453
            StatePar(42, 1) = -0.2919613
            ' Terms 43 and 44 hold the two largest magnitudes in column 1, with opposite signs
            ' (7.294616 and -9.936757). They also share bnTable 4, cnTable 1 and knTable 4, have
            ' column 5 values of 22 and 23, and neither carries a gn, qn, fn, sn or wn flag.
            StatePar(43, 1) = 7.294616
            StatePar(44, 1) = -9.936757
            StatePar(45, 1) = -0.005399808
            StatePar(46, 1) = -0.2432567
            StatePar(47, 1) = 0.04987016
            StatePar(48, 1) = 0.003733797
            StatePar(49, 1) = 1.874951
            StatePar(50, 1) = 0.002168144
            StatePar(51, 1) = -0.6587164
            StatePar(52, 1) = 0.000205518
            StatePar(53, 1) = 0.009776195
            StatePar(54, 1) = -0.02048708
            StatePar(55, 1) = 0.01557322
            StatePar(56, 1) = 0.006862415
            StatePar(57, 1) = -0.001226752
            StatePar(58, 1) = 0.002850908

            ' Values are small non-negative integers in runs: 1 for terms 1 to 18, 2 for 19 to 27,
            ' 3 for 28 to 37, 4 for 38 to 44, 5 for 45 to 49, and 8 for 54 to 58.
            bnTable(1) = 1
            bnTable(2) = 1
            bnTable(3) = 1
            bnTable(4) = 1
            bnTable(5) = 1
            bnTable(6) = 1
            bnTable(7) = 1
            bnTable(8) = 1
            bnTable(9) = 1
            bnTable(10) = 1
            bnTable(11) = 1
            bnTable(12) = 1
            bnTable(13) = 1
            bnTable(14) = 1
            bnTable(15) = 1
            bnTable(16) = 1
            bnTable(17) = 1
            bnTable(18) = 1
            bnTable(19) = 2
            bnTable(20) = 2
            bnTable(21) = 2
            bnTable(22) = 2
            bnTable(23) = 2
            bnTable(24) = 2
            bnTable(25) = 2
            bnTable(26) = 2
            bnTable(27) = 2
            bnTable(28) = 3
            bnTable(29) = 3
            bnTable(30) = 3
            bnTable(31) = 3
            bnTable(32) = 3
            bnTable(33) = 3
            bnTable(34) = 3
            bnTable(35) = 3
            bnTable(36) = 3
            bnTable(37) = 3
            bnTable(38) = 4
            bnTable(39) = 4
            bnTable(40) = 4
            bnTable(41) = 4
            bnTable(42) = 4
            bnTable(43) = 4
            bnTable(44) = 4
            bnTable(45) = 5
            bnTable(46) = 5
            bnTable(47) = 5
            bnTable(48) = 5
            bnTable(49) = 5
            ' Terms 50 to 52 take 6 and term 53 alone takes 7. The runs therefore cover every
            ' integer from 1 to 8, and the value never drops as the term number rises. A drop
            ' while scanning this table means an entry has moved out of place.
            bnTable(50) = 6
            bnTable(51) = 6
            bnTable(52) = 6
            bnTable(53) = 7
            bnTable(54) = 8
            bnTable(55) = 8
            bnTable(56) = 8
            bnTable(57) = 8
            bnTable(58) = 8

            ' This is a 0/1 flag per term. It is 0 for all of terms 1 to 12.
            cnTable(1) = 0
            ' Of the 58 entries, 38 are 1 and 20 are 0. The zeros are at terms 1 to 12, 19, 20,
            ' 28, 38, 39, 45, 50 and 52.
            cnTable(2) = 0
            cnTable(3) = 0
            cnTable(4) = 0
            cnTable(5) = 0
            cnTable(6) = 0
            cnTable(7) = 0
            cnTable(8) = 0
            cnTable(9) = 0
            cnTable(10) = 0
            cnTable(11) = 0
            cnTable(12) = 0
            cnTable(13) = 1
            cnTable(14) = 1
            cnTable(15) = 1
            cnTable(16) = 1
            cnTable(17) = 1
            cnTable(18) = 1
            ' Within each bnTable run, the 0 entries come before the 1 entries. Terms 1 to 12 open
            ' the run of 1s, terms 19 and 20 the run of 2s, term 28 the run of 3s, terms 38 and 39
            ' the run of 4s, and term 45 the run of 5s. The run of 6s is the exception: term 52 is
            ' 0 even though term 51 is 1.
            cnTable(19) = 0
            cnTable(20) = 0
            cnTable(21) = 1
            cnTable(22) = 1
            cnTable(23) = 1
            cnTable(24) = 1
            cnTable(25) = 1
            cnTable(26) = 1
            cnTable(27) = 1
            cnTable(28) = 0
            cnTable(29) = 1
            cnTable(30) = 1
            cnTable(31) = 1
            cnTable(32) = 1
            cnTable(33) = 1
            cnTable(34) = 1
            cnTable(35) = 1
            cnTable(36) = 1
            cnTable(37) = 1
            cnTable(38) = 0
            cnTable(39) = 0
            cnTable(40) = 1
            cnTable(41) = 1
            cnTable(42) = 1
            cnTable(43) = 1
            cnTable(44) = 1
            cnTable(45) = 0
            cnTable(46) = 1
            cnTable(47) = 1
            cnTable(48) = 1
            cnTable(49) = 1
            cnTable(50) = 0
            cnTable(51) = 1
            cnTable(52) = 0
            cnTable(53) = 1
            cnTable(54) = 1
            cnTable(55) = 1
            cnTable(56) = 1
            cnTable(57) = 1
            cnTable(58) = 1


            ' knTable is positive exactly where cnTable is 1 and 0 exactly where cnTable is 0,
            ' term by term. A change to one of the two tables has to keep that pairing.
            knTable(1) = 0
            knTable(2) = 0
            knTable(3) = 0
            knTable(4) = 0
            knTable(5) = 0
            knTable(6) = 0
            knTable(7) = 0
            knTable(8) = 0
            knTable(9) = 0
            knTable(10) = 0
            knTable(11) = 0
            knTable(12) = 0
            ' In the first run of bnTable 1s, the value falls from 3 at term 13 to 2 at terms 14
            ' to 16, then rises to 4, so knTable is not ordered. The value 3 occurs only at terms
            ' 13, 33 and 34, and the value 1 only at terms 29, 30 and 54.
            knTable(13) = 3
            knTable(14) = 2
            knTable(15) = 2
            knTable(16) = 2
            knTable(17) = 4
            knTable(18) = 4
            knTable(19) = 0
            knTable(20) = 0
            knTable(21) = 2
            knTable(22) = 2
            knTable(23) = 2
            knTable(24) = 4
            knTable(25) = 4
            knTable(26) = 4
            knTable(27) = 4
            knTable(28) = 0
            ' Inside the bnTable run of 3s, knTable climbs in pairs from term 29 to term 37: 1, 1,
            ' 2, 2, 3, 3, 4, 4, 4. It is the only run that uses every value from 1 to 4.
            knTable(29) = 1
            knTable(30) = 1
            knTable(31) = 2
            knTable(32) = 2
            knTable(33) = 3
            knTable(34) = 3
            knTable(35) = 4
            knTable(36) = 4
            knTable(37) = 4
            knTable(38) = 0
            knTable(39) = 0
            knTable(40) = 2
            knTable(41) = 2
            knTable(42) = 2
            knTable(43) = 4
            knTable(44) = 4
            knTable(45) = 0
            knTable(46) = 2
            knTable(47) = 2
            knTable(48) = 4
            knTable(49) = 4
            knTable(50) = 0
            knTable(51) = 2
            knTable(52) = 0
            knTable(53) = 2
            knTable(54) = 1
            knTable(55) = 2
            knTable(56) = 2
            knTable(57) = 2
            knTable(58) = 2

            ' This column holds non-integer values (0.5, 7.5, 12.5) and negative ones (-6, -13),
            ' so it must stay real-valued. Converting it to Integer in VB rounds half to even,
            ' which would turn 0.5 into 0, 4.5 into 4 and 12.5 into 12.
            StatePar(1, 5) = 0
            StatePar(2, 5) = 0.5
            StatePar(3, 5) = 1
            StatePar(4, 5) = 3.5
            StatePar(5, 5) = -0.5
            StatePar(6, 5) = 4.5
            StatePar(7, 5) = 0.5
            ' Within terms 1 to 12, the five terms flagged in snTable or wnTable (8 to 12) have
            ' the five highest column 5 values: 7.5, 9.5, 6, 12 and 12.5. Terms 1 to 7 stay at 4.5
            ' or below.
            StatePar(8, 5) = 7.5
            StatePar(9, 5) = 9.5
            StatePar(10, 5) = 6
            StatePar(11, 5) = 12
            StatePar(12, 5) = 12.5
            ' Column 5 is -1 or lower on exactly the four fnTable terms: 13 (-6), 27 (-1), 30 (-1)
            ' and 35 (-13). Every other negative entry is -0.5, at terms 5, 19, 28, 38 and 52.
            StatePar(13, 5) = -6
            StatePar(14, 5) = 2
            StatePar(15, 5) = 3
            StatePar(16, 5) = 2
            StatePar(17, 5) = 2
            StatePar(18, 5) = 11
            StatePar(19, 5) = -0.5
            StatePar(20, 5) = 0.5
            StatePar(21, 5) = 0
            StatePar(22, 5) = 4
            StatePar(23, 5) = 6
            ' No value falls between 12.5 and 21. The entries of 21 or more sit at terms 24, 25,
            ' 26, 36, 43, 44 and 49, and each of them has knTable 4. The reverse does not hold:
            ' term 17 also has knTable 4 but only 2 here.
            StatePar(24, 5) = 21
            StatePar(25, 5) = 23
            StatePar(26, 5) = 22
            StatePar(27, 5) = -1
            StatePar(28, 5) = -0.5
            StatePar(29, 5) = 7
            StatePar(30, 5) = -1
            StatePar(31, 5) = 6
            StatePar(32, 5) = 4
            StatePar(33, 5) = 1
            StatePar(34, 5) = 9
            StatePar(35, 5) = -13
            StatePar(36, 5) = 21
            StatePar(37, 5) = 8
            StatePar(38, 5) = -0.5
            StatePar(39, 5) = 0
            StatePar(40, 5) = 2
            StatePar(41, 5) = 7
            StatePar(42, 5) = 9
            StatePar(43, 5) = 22
            StatePar(44, 5) = 23
            StatePar(45, 5) = 1
            StatePar(46, 5) = 9
            StatePar(47, 5) = 3
            StatePar(48, 5) = 8
            StatePar(49, 5) = 23
            StatePar(50, 5) = 1.5
            StatePar(51, 5) = 5
            StatePar(52, 5) = -0.5
            StatePar(53, 5) = 4
            StatePar(54, 5) = 7
            StatePar(55, 5) = 3
            StatePar(56, 5) = 0
            StatePar(57, 5) = 1
            StatePar(58, 5) = 0

            ' gnTable, qnTable, fnTable, snTable and wnTable are 0/1 flags per term, and they
            ' never overlap. Each term has at most one of them set: gn on terms 5, 6, 25, 29, 32,
            ' 33, 34, 51, 54 and 56; qn on 7, 16, 26, 28, 37, 42, 47, 49, 52 and 58; fn on 13, 27,
            ' 30 and 35; sn on 8 and 9; wn on 10, 11 and 12.
            gnTable(1) = 0
            ' Together the five flag tables mark 29 of the 58 terms (10 gn, 10 qn, 4 fn, 2 sn and
            ' 3 wn). The other 29 terms carry no flag, for example terms 1 to 4, 14 and 43.
            gnTable(2) = 0
            gnTable(3) = 0
            gnTable(4) = 0
            ' Terms 5 and 6 are the only gn terms in the range where cnTable is 0. The other eight
            ' gn terms (25, 29, 32, 33, 34, 51, 54 and 56) all have cnTable 1.
            gnTable(5) = 1
            gnTable(6) = 1
            gnTable(7) = 0
            gnTable(8) = 0
            gnTable(9) = 0
            gnTable(10) = 0
            gnTable(11) = 0
            gnTable(12) = 0
            gnTable(13) = 0
            gnTable(14) = 0
            gnTable(15) = 0
            gnTable(16) = 0
            gnTable(17) = 0
            gnTable(18) = 0
            gnTable(19) = 0
            gnTable(20) = 0
            gnTable(21) = 0
            gnTable(22) = 0
            gnTable(23) = 0
            gnTable(24) = 0
            gnTable(25) = 1
            gnTable(26) = 0
            gnTable(27) = 0
            gnTable(28) = 0
            gnTable(29) = 1
            gnTable(30) = 0
            gnTable(31) = 0
            gnTable(32) = 1
            gnTable(33) = 1
            gnTable(34) = 1
            gnTable(35) = 0
            gnTable(36) = 0
            gnTable(37) = 0
            gnTable(38) = 0
            gnTable(39) = 0
            gnTable(40) = 0
            gnTable(41) = 0
            gnTable(42) = 0
            gnTable(43) = 0
            gnTable(44) = 0
            gnTable(45) = 0
            gnTable(46) = 0
            gnTable(47) = 0
            gnTable(48) = 0
            gnTable(49) = 0
            gnTable(50) = 0
            gnTable(51) = 1
            gnTable(52) = 0
            gnTable(53) = 0
            gnTable(54) = 1
            gnTable(55) = 0
            gnTable(56) = 1
            gnTable(57) = 0
            gnTable(58) = 0


            qnTable(1) = 0
            qnTable(2) = 0
            qnTable(3) = 0
            qnTable(4) = 0
            qnTable(5) = 0
            qnTable(6) = 0
            ' Three qn terms fall where cnTable is 0: 7, 28 and 52. The remaining seven (16, 26,
            ' 37, 42, 47, 49 and 58) have cnTable 1.
            qnTable(7) = 1
            qnTable(8) = 0
            qnTable(9) = 0
            qnTable(10) = 0
            qnTable(11) = 0
            qnTable(12) = 0
            qnTable(13) = 0
            qnTable(14) = 0
            qnTable(15) = 0
            qnTable(16) = 1
            qnTable(17) = 0
            qnTable(18) = 0
            qnTable(19) = 0
            qnTable(20) = 0
            qnTable(21) = 0
            qnTable(22) = 0
            qnTable(23) = 0
            qnTable(24) = 0
            qnTable(25) = 0
            qnTable(26) = 1
            qnTable(27) = 0
            qnTable(28) = 1
            qnTable(29) = 0
            qnTable(30) = 0
            qnTable(31) = 0
            qnTable(32) = 0
            qnTable(33) = 0
            qnTable(34) = 0
            qnTable(35) = 0
            qnTable(36) = 0
            qnTable(37) = 1
            qnTable(38) = 0
            qnTable(39) = 0
            qnTable(40) = 0
            qnTable(41) = 0
            qnTable(42) = 1
            qnTable(43) = 0
            qnTable(44) = 0
            qnTable(45) = 0
            qnTable(46) = 0
            qnTable(47) = 1
            qnTable(48) = 0
            qnTable(49) = 1
            qnTable(50) = 0
            qnTable(51) = 0
            qnTable(52) = 1
            qnTable(53) = 0
            qnTable(54) = 0
            qnTable(55) = 0
            qnTable(56) = 0
            qnTable(57) = 0
            qnTable(58) = 1

            ' Only terms 13, 27, 30 and 35 are flagged.
            fnTable(1) = 0
            fnTable(2) = 0
            fnTable(3) = 0
            fnTable(4) = 0
            fnTable(5) = 0
            fnTable(6) = 0
            fnTable(7) = 0
            fnTable(8) = 0
            fnTable(9) = 0
            fnTable(10) = 0
            fnTable(11) = 0
            fnTable(12) = 0
            ' Each of the four fn terms has cnTable 1. Their knTable values differ: 3 for term 13,
            ' 4 for 27, 1 for 30 and 4 for 35. So fnTable is not tied to a single knTable value.
            fnTable(13) = 1
            fnTable(14) = 0
            fnTable(15) = 0
            fnTable(16) = 0
            fnTable(17) = 0
            fnTable(18) = 0
            fnTable(19) = 0
            fnTable(20) = 0
            fnTable(21) = 0
            fnTable(22) = 0
            fnTable(23) = 0
            fnTable(24) = 0
            fnTable(25) = 0
            fnTable(26) = 0
            fnTable(27) = 1
            fnTable(28) = 0
            fnTable(29) = 0
            fnTable(30) = 1
            fnTable(31) = 0
            fnTable(32) = 0
            fnTable(33) = 0
            fnTable(34) = 0
            fnTable(35) = 1
            fnTable(36) = 0
            fnTable(37) = 0
            fnTable(38) = 0
            fnTable(39) = 0
            fnTable(40) = 0
            fnTable(41) = 0
            fnTable(42) = 0
            fnTable(43) = 0
            fnTable(44) = 0
            fnTable(45) = 0
            fnTable(46) = 0
            fnTable(47) = 0
            fnTable(48) = 0
            fnTable(49) = 0
            fnTable(50) = 0
            fnTable(51) = 0
            fnTable(52) = 0
            fnTable(53) = 0
            fnTable(54) = 0
            fnTable(55) = 0
            fnTable(56) = 0
            fnTable(57) = 0
            fnTable(58) = 0

            ' Only terms 8 and 9 are flagged. Both fall in the range 1 to 12, where cnTable and
            ' knTable are 0.
            snTable(1) = 0
            snTable(2) = 0
            snTable(3) = 0
            snTable(4) = 0
            snTable(5) = 0
            snTable(6) = 0
            snTable(7) = 0
            ' With the wn terms 10 to 12, the two sn terms form one unbroken block from term 8 to
            ' term 12. No gn, qn or fn flag falls inside it.
            snTable(8) = 1
            snTable(9) = 1
            snTable(10) = 0
            snTable(11) = 0
            snTable(12) = 0
            snTable(13) = 0
            snTable(14) = 0
            snTable(15) = 0
            snTable(16) = 0
            snTable(17) = 0
            snTable(18) = 0
            snTable(19) = 0
            snTable(20) = 0
            snTable(21) = 0
            snTable(22) = 0
            snTable(23) = 0
            snTable(24) = 0
            snTable(25) = 0
            snTable(26) = 0
            snTable(27) = 0
            snTable(28) = 0
            snTable(29) = 0
            snTable(30) = 0
            snTable(31) = 0
            snTable(32) = 0
            snTable(33) = 0
            snTable(34) = 0
            snTable(35) = 0
            snTable(36) = 0
            snTable(37) = 0
            snTable(38) = 0
            snTable(39) = 0
            snTable(40) = 0
            snTable(41) = 0
            snTable(42) = 0
            snTable(43) = 0
            snTable(44) = 0
            snTable(45) = 0
            snTable(46) = 0
            snTable(47) = 0
            snTable(48) = 0
            snTable(49) = 0
            snTable(50) = 0
            snTable(51) = 0
            snTable(52) = 0
            snTable(53) = 0
            snTable(54) = 0
            snTable(55) = 0
            snTable(56) = 0
            snTable(57) = 0
            snTable(58) = 0

            ' Only terms 10, 11 and 12 are flagged, all in the range 1 to 12 where cnTable and
            ' knTable are 0.
            wnTable(1) = 0
            wnTable(2) = 0
            wnTable(3) = 0
            wnTable(4) = 0
            wnTable(5) = 0
            wnTable(6) = 0
            wnTable(7) = 0
            wnTable(8) = 0
            wnTable(9) = 0
            ' All three wn terms, like both sn terms, lie in the first bnTable run of 1s, so every
            ' one of these five terms has bnTable 1.
            wnTable(10) = 1
            wnTable(11) = 1
            wnTable(12) = 1
            wnTable(13) = 0
            wnTable(14) = 0
            wnTable(15) = 0
            wnTable(16) = 0
            wnTable(17) = 0
            wnTable(18) = 0
            wnTable(19) = 0
            wnTable(20) = 0
            wnTable(21) = 0
            wnTable(22) = 0
            wnTable(23) = 0
            wnTable(24) = 0
            wnTable(25) = 0
            wnTable(26) = 0
            wnTable(27) = 0
            wnTable(28) = 0
            wnTable(29) = 0
            wnTable(30) = 0
            wnTable(31) = 0
            wnTable(32) = 0
            wnTable(33) = 0
            wnTable(34) = 0
            wnTable(35) = 0
            wnTable(36) = 0
            wnTable(37) = 0
            wnTable(38) = 0
            wnTable(39) = 0
            wnTable(40) = 0
            wnTable(41) = 0
            wnTable(42) = 0
            wnTable(43) = 0
            wnTable(44) = 0
            wnTable(45) = 0
            wnTable(46) = 0
            wnTable(47) = 0
            wnTable(48) = 0
            wnTable(49) = 0
            wnTable(50) = 0
            wnTable(51) = 0
            wnTable(52) = 0
            wnTable(53) = 0
            wnTable(54) = 0
            wnTable(55) = 0
            wnTable(56) = 0
            wnTable(57) = 0
            wnTable(58) = 0

            ' This sets all 21 x 21 x 4 = 1764 interaction entries to 1 before the specific pairs
            ' below are written. It must run first, or it would overwrite those values with 1. Any
            ' pair or slot not listed below keeps this 1.
            For i As Integer = 1 To 21
                ' The limits 21, 21 and 4 are literals. If InteractPar were dimensioned larger,
                ' the extra entries would be left untouched by this fill, so growing the component
                ' list or the slot count means raising these limits as well.
                For j As Integer = 1 To 21
                    For k As Integer = 1 To 4
                        ' This covers the diagonal (i, i) and every entry whose first index is
                        ' greater than the second. Only pairs with the lower component number
                        ' first are overridden below, so (3, 1, k) stays 1 while (1, 3, k) does
                        ' not. A lookup must put the lower index first to get the listed value.
                        InteractPar(i, j, k) = 1
                    Next
                Next
            Next

            'Component 1

            InteractPar(1, 2, 1) = 0.97164
            ' Slot 4 is set for only five pairs: (1, 3), (1, 8), (2, 3), (3, 4) and (3, 6). For
            ' every other pair slot 4 stays 1.
            InteractPar(1, 2, 2) = 0.886106
            InteractPar(1, 2, 3) = 1.00363
            InteractPar(1, 3, 1) = 0.960644
            InteractPar(1, 3, 2) = 0.963827
            InteractPar(1, 3, 3) = 0.995933
            InteractPar(1, 3, 4) = 0.807653
            ' Component 1 has no entries for partners 4, 10, 20 or 21, so every slot of those
            ' pairs keeps the 1 set by the loop above.
            InteractPar(1, 5, 1) = 0.994635
            InteractPar(1, 5, 2) = 0.990877
            InteractPar(1, 5, 3) = 1.007619
            ' Pairs with component 6 are set only with component 6 as the second index: (1, 6),
            ' (2, 6), (3, 6) and (4, 6). Their slot 1 values (0.708218, 0.746954, 0.849408 and
            ' 0.693168) are all below 0.85. No block has component 6 as the first index, so (6, j)
            ' for any j above 6 keeps 1 in every slot.
            InteractPar(1, 6, 1) = 0.708218
            InteractPar(1, 7, 1) = 0.931484
            InteractPar(1, 7, 2) = 0.736833
            InteractPar(1, 7, 3) = 1.00008
            ' Every value in InteractPar, including the default 1, is positive. The written values
            ' run from 0.370296 at (3, 4, 4) to 1.95731 here at (1, 8, 4), so an edited entry
            ' outside that band stands apart from all the others.
            InteractPar(1, 8, 1) = 1.17052
            InteractPar(1, 8, 2) = 1.15639
            InteractPar(1, 8, 3) = 1.02326
            InteractPar(1, 8, 4) = 1.95731
            InteractPar(1, 9, 1) = 0.990126
            InteractPar(1, 11, 1) = 1.01953
            InteractPar(1, 12, 1) = 0.989844
            InteractPar(1, 12, 2) = 0.992291
            InteractPar(1, 12, 3) = 0.997596
            InteractPar(1, 13, 1) = 1.00235
            InteractPar(1, 14, 1) = 0.999268
            InteractPar(1, 14, 2) = 1.00367
            InteractPar(1, 14, 3) = 1.002529
            ' Component 15 does not fit the step seen for components 16 to 19. Slot 1 here is
            ' 1.107274 against 0.88088 for component 16, and slot 2 is 1.302576 against 1.191904.
            ' Extending the 16 to 19 pattern backwards would not reproduce these values.
            InteractPar(1, 15, 1) = 1.107274
            InteractPar(1, 15, 2) = 1.302576
            InteractPar(1, 15, 3) = 0.982962
            ' For components 16 to 19 the values change by a near-constant step from one component
            ' to the next. Slot 1 rises by about 0.000094 (0.88088, 0.880973, 0.881067, 0.881161).
            ' Slot 2 rises by about 0.013865 (1.191904, 1.205769, 1.219634, 1.233498). An edited
            ' value that breaks this step stands out when checking for typing errors.
            InteractPar(1, 16, 1) = 0.88088
            InteractPar(1, 16, 2) = 1.191904
            ' Slot 3 for components 16 to 19 falls by exactly 0.000858 at each step: 0.983565,
            ' 0.982707, 0.981849, 0.980991. Component 15's 0.982962 lies below component 16's
            ' value, so slot 3 does not fall steadily from 15 onward.
            InteractPar(1, 16, 3) = 0.983565
            InteractPar(1, 17, 1) = 0.880973
            InteractPar(1, 17, 2) = 1.205769
            InteractPar(1, 17, 3) = 0.982707
            InteractPar(1, 18, 1) = 0.881067
            InteractPar(1, 18, 2) = 1.219634
            InteractPar(1, 18, 3) = 0.981849
            InteractPar(1, 19, 1) = 0.881161
            InteractPar(1, 19, 2) = 1.233498
            InteractPar(1, 19, 3) = 0.980991

            'Component 2

            InteractPar(2, 3, 1) = 1.02274
            ' Component 2's pairs reach only as far as partner 14. Every slot of (2, 15) through
            ' (2, 21) keeps 1, as do components 4's pairs with partners above 14.
            InteractPar(2, 3, 2) = 0.835058
            InteractPar(2, 3, 3) = 0.982361
            InteractPar(2, 3, 4) = 0.982746
            InteractPar(2, 4, 1) = 0.97012
            InteractPar(2, 4, 2) = 0.816431
            InteractPar(2, 4, 3) = 1.00796
            InteractPar(2, 5, 1) = 0.945939
            InteractPar(2, 5, 2) = 0.915502
            InteractPar(2, 6, 1) = 0.746954
            InteractPar(2, 7, 1) = 0.902271
            InteractPar(2, 7, 2) = 0.993476
            InteractPar(2, 7, 3) = 0.942596
            InteractPar(2, 8, 1) = 1.08632
            InteractPar(2, 8, 2) = 0.408838
            InteractPar(2, 8, 3) = 1.03227
            InteractPar(2, 9, 1) = 1.0571
            ' This is the only entry in the whole table that involves component 10. Every other
            ' pair with component 10 keeps 1 in all four slots, and (2, 10) itself keeps 1 in
            ' slots 2 to 4.
            InteractPar(2, 10, 1) = 1.021
            InteractPar(2, 11, 1) = 0.946914
            InteractPar(2, 12, 1) = 0.973384
            InteractPar(2, 12, 2) = 0.993556
            InteractPar(2, 13, 1) = 0.95934
            InteractPar(2, 14, 1) = 0.94552

            'Component 3

            InteractPar(3, 4, 1) = 0.925053
            InteractPar(3, 4, 2) = 0.96987
            InteractPar(3, 4, 3) = 1.00851
            InteractPar(3, 4, 4) = 0.370296
            InteractPar(3, 5, 1) = 0.960237
            InteractPar(3, 6, 1) = 0.849408
            ' Only slots 1 and 4 are set for this pair. Slots 2 and 3 stay 1.
            InteractPar(3, 6, 4) = 1.67309
            InteractPar(3, 7, 1) = 0.955052
            InteractPar(3, 7, 2) = 1.04529
            InteractPar(3, 7, 3) = 1.00779
            InteractPar(3, 8, 1) = 1.28179
            ' Pair (3, 9) uses the round values 1.5 and 0.9 in slots 1 and 2, while slots 3 and 4
            ' keep 1. At 1.5, slot 1 here is the largest slot 1 value written anywhere in the
            ' table.
            InteractPar(3, 9, 1) = 1.5
            InteractPar(3, 9, 2) = 0.9
            InteractPar(3, 11, 1) = 0.906849
            InteractPar(3, 12, 1) = 0.897362
            InteractPar(3, 13, 1) = 0.726255
            InteractPar(3, 14, 1) = 0.859764
            InteractPar(3, 15, 1) = 0.855134
            InteractPar(3, 15, 2) = 1.066638
            InteractPar(3, 15, 3) = 0.910183
            ' For components 15 to 19 paired with component 3, slot 1 falls by about 0.024, 0.023,
            ' 0.022 and 0.021, and slot 3 falls by about 0.015 down to 0.013. Slot 2 rises by
            ' about 0.011 down to 0.010. Unlike component 1's series, none of these steps is
            ' exactly constant.
            InteractPar(3, 16, 1) = 0.831229
            InteractPar(3, 16, 2) = 1.077634
            InteractPar(3, 16, 3) = 0.895362
            InteractPar(3, 17, 1) = 0.80831
            InteractPar(3, 17, 2) = 1.088178
            InteractPar(3, 17, 3) = 0.881152
            InteractPar(3, 18, 1) = 0.786323
            InteractPar(3, 18, 2) = 1.098291
            InteractPar(3, 18, 3) = 0.86752
            InteractPar(3, 19, 1) = 0.765171
            InteractPar(3, 19, 2) = 1.108021
            InteractPar(3, 19, 3) = 0.854406


            'Component 4

            InteractPar(4, 5, 1) = 1.02256
            InteractPar(4, 5, 2) = 1.065173
            InteractPar(4, 5, 3) = 0.986893
            InteractPar(4, 6, 1) = 0.693168
            InteractPar(4, 7, 1) = 0.946871
            InteractPar(4, 7, 2) = 0.971926
            InteractPar(4, 7, 3) = 0.99969
            InteractPar(4, 8, 1) = 1.16446
            InteractPar(4, 8, 2) = 1.61666
            InteractPar(4, 8, 3) = 1.02034
            ' Pairs (4, 11) and (4, 13) set only slot 2. Slot 1 stays 1 for them, unlike (4, 12)
            ' and (4, 14), which set both.
            InteractPar(4, 11, 2) = 1.25
            InteractPar(4, 12, 1) = 1.01306
            InteractPar(4, 12, 2) = 1.25
            InteractPar(4, 13, 2) = 1.25
            InteractPar(4, 14, 1) = 1.00532
            ' Slot 2 is 1.25 for every partner from 11 to 14. Slots 3 and 4 keep 1 for all four of
            ' these pairs.
            InteractPar(4, 14, 2) = 1.25

            'Component 5

            InteractPar(5, 8, 1) = 1.034787
            ' Component 5 has only two listed pairs, (5, 8) and (5, 12), and each sets slot 1
            ' alone. Every other pair starting with 5 keeps 1 in all slots.
            InteractPar(5, 12, 1) = 1.0049

            'Component 7

            InteractPar(7, 15, 1) = 1.008692
            InteractPar(7, 15, 2) = 1.028973
            InteractPar(7, 15, 3) = 0.96813
            ' Against components 15 to 19, component 7's slot 1 rises from 1.008692 to 1.014089
            ' and slot 2 from 1.028973 to 1.046966, while slot 3 falls from 0.96813 to 0.948338.
            ' The slot 3 steps are uneven, ranging from about 0.0041 to 0.0054.
            InteractPar(7, 16, 1) = 1.010126
            InteractPar(7, 16, 2) = 1.033754
            InteractPar(7, 16, 3) = 0.96287
            InteractPar(7, 17, 1) = 1.011501
            InteractPar(7, 17, 2) = 1.038338
            InteractPar(7, 17, 3) = 0.957828
            InteractPar(7, 18, 1) = 1.012821
            InteractPar(7, 18, 2) = 1.042735
            InteractPar(7, 18, 3) = 0.952441
            InteractPar(7, 19, 1) = 1.014089
            InteractPar(7, 19, 2) = 1.046966
            InteractPar(7, 19, 3) = 0.948338


            'Component 8

            InteractPar(8, 9, 1) = 1.1
            ' Component 8's pairs override slot 1 only. Slots 2 to 4 stay 1.
            InteractPar(8, 11, 1) = 1.3
            ' Pairs (8, 11) and (8, 12) share 1.3, and (8, 9) uses 1.1. Component 8's remaining
            ' pairs appear in earlier blocks with 8 as the second index: (1, 8), (2, 8), (3, 8),
            ' (4, 8) and (5, 8).
            InteractPar(8, 12, 1) = 1.3

            ' There are 7 rows of 34 coefficients, and the rows are not in CharPar component
            ' order. The last value of row 1 (39.948) equals component 21's column 1, and row 4's
            ' (16.043) equals component 1's. A row number here is therefore not a component
            ' number.
            MBWRcoeff(1, 1) = -65.69731294
            ' Some columns keep the same sign in all seven rows. Columns 2, 4, 6 and 29 are
            ' positive, and columns 3, 5, 27 and 28 are negative. A sign change in one row of
            ' these columns therefore stands out, while other columns, such as 1 and 7, change
            ' sign between rows.
            MBWRcoeff(1, 2) = 18229.57801
            MBWRcoeff(1, 3) = -364947.0141
            MBWRcoeff(1, 4) = 12320121.07
            MBWRcoeff(1, 5) = -861357827.4
            MBWRcoeff(1, 6) = 7.978579691
            MBWRcoeff(1, 7) = -2911.48911
            MBWRcoeff(1, 8) = 758182.1758
            MBWRcoeff(1, 9) = 878048816.9
            MBWRcoeff(1, 10) = 0.01423145989
            MBWRcoeff(1, 11) = 0.01674146131
            MBWRcoeff(1, 12) = -0.0003200447909
            MBWRcoeff(1, 13) = 2.561766372
            MBWRcoeff(1, 14) = -0.5475934941
            MBWRcoeff(1, 15) = -0.0004505032058
            MBWRcoeff(1, 16) = 2.013254653
            MBWRcoeff(1, 17) = -0.01678941273
            MBWRcoeff(1, 18) = 42.07329271
            MBWRcoeff(1, 19) = -0.5444212996
            MBWRcoeff(1, 20) = -800485501.1
            ' This value and 8092132177 two lines down, along with several in row 6, are written
            ' without a decimal point. VB types each as an Integer or Long literal and converts it
            ' to the array's element type on assignment. BWRcoeff's large values carry a trailing
            ' .0 instead.
            MBWRcoeff(1, 21) = -13193042010
            MBWRcoeff(1, 22) = -4954923.93
            MBWRcoeff(1, 23) = 8092132177
            MBWRcoeff(1, 24) = -9870.104061
            MBWRcoeff(1, 25) = 202044.1562
            MBWRcoeff(1, 26) = -16.37417205
            MBWRcoeff(1, 27) = -70389.44136
            MBWRcoeff(1, 28) = -0.01154324539
            MBWRcoeff(1, 29) = 1.555990117
            MBWRcoeff(1, 30) = -0.00001492178536
            MBWRcoeff(1, 31) = -0.001001356071
            MBWRcoeff(1, 32) = 0.02933963216
            ' Column 33 is 0.0056 in rows 1, 5 and 6 and differs in the others: 0.0172, 0.0041,
            ' 0.0096 and 0.0033033259. Row 7's value is written to many more digits than the rest.
            MBWRcoeff(1, 33) = 0.0056
            ' Columns 33 and 34 are per-row scalars rather than series coefficients. Column 34
            ' matches CharPar column 1 for some rows (39.948, 16.043, 31.9988, 4.0026) but not
            ' exactly for others (28.0134 against 28.0135, 2.01584 against 2.0159). The two tables
            ' cannot be assumed to agree digit for digit.
            MBWRcoeff(1, 34) = 39.948
            MBWRcoeff(2, 1) = -2146.684366683
            MBWRcoeff(2, 2) = 179143.3722534
            MBWRcoeff(2, 3) = -3675315.60393
            MBWRcoeff(2, 4) = 370717893.4669
            MBWRcoeff(2, 5) = -31982825667.09
            MBWRcoeff(2, 6) = 58.09379774732
            MBWRcoeff(2, 7) = -78955.70824899
            MBWRcoeff(2, 8) = 11486203.75835
            MBWRcoeff(2, 9) = 27137746291.93
            MBWRcoeff(2, 10) = -8.647124319107
            MBWRcoeff(2, 11) = 16177.27266385
            MBWRcoeff(2, 12) = -2731527.496271
            MBWRcoeff(2, 13) = -267.2283641459
            MBWRcoeff(2, 14) = -4752.38133199
            MBWRcoeff(2, 15) = -6255637.346217
            MBWRcoeff(2, 16) = 457.6234964434
            MBWRcoeff(2, 17) = -7.53483926932
            MBWRcoeff(2, 18) = 16381.71982209
            MBWRcoeff(2, 19) = -356.309074074
            MBWRcoeff(2, 20) = -18330007831.7
            MBWRcoeff(2, 21) = -1805074217378.58
            MBWRcoeff(2, 22) = -479458791.8874
            MBWRcoeff(2, 23) = 3531948289423.86
            MBWRcoeff(2, 24) = -2562571.039155
            MBWRcoeff(2, 25) = 104430825.3292
            MBWRcoeff(2, 26) = -16953.03363659
            MBWRcoeff(2, 27) = -171033422.4958
            MBWRcoeff(2, 28) = -20.54114462372
            MBWRcoeff(2, 29) = 6727.558766661
            MBWRcoeff(2, 30) = -0.1557168403328
            MBWRcoeff(2, 31) = -12.29814736077
            MBWRcoeff(2, 32) = 42.34325938573
            MBWRcoeff(2, 33) = 0.0172
            ' Row 2's column 34 value (28.054) matches no CharPar column 1 value. Unlike the other
            ' rows, it cannot be tied to a component through that column.
            MBWRcoeff(2, 34) = 28.054
            ' Row 3 has the smallest scale among rows 1 to 6. Its largest magnitude is about
            ' 1.6E+07 (column 21), against about 1E+10 to 3.5E+12 for the largest entries of the
            ' other five rows.
            MBWRcoeff(3, 1) = 46.75528393416
            MBWRcoeff(3, 2) = 4289.274251454
            MBWRcoeff(3, 3) = -51640.85596504
            MBWRcoeff(3, 4) = 296179.0279801
            MBWRcoeff(3, 5) = -302719.4968412
            MBWRcoeff(3, 6) = 1.908100320379
            MBWRcoeff(3, 7) = -133.9776859288
            MBWRcoeff(3, 8) = 30564.73115421
            MBWRcoeff(3, 9) = 6161197.159532
            MBWRcoeff(3, 10) = 0.01999981550224
            MBWRcoeff(3, 11) = 28.9637059356
            MBWRcoeff(3, 12) = -2257.803939041
            MBWRcoeff(3, 13) = -0.2287392761826
            MBWRcoeff(3, 14) = 2.446261478645
            MBWRcoeff(3, 15) = -171.818601119
            MBWRcoeff(3, 16) = -0.05465142603459
            MBWRcoeff(3, 17) = 0.0004051941401315
            MBWRcoeff(3, 18) = 0.1157595123961
            MBWRcoeff(3, 19) = -0.001269162728389
            MBWRcoeff(3, 20) = -4983023.605519
            MBWRcoeff(3, 21) = -16066760.92098
            MBWRcoeff(3, 22) = -19267.9918531
            MBWRcoeff(3, 23) = 931989.4638928
            MBWRcoeff(3, 24) = -32.22596554434
            MBWRcoeff(3, 25) = 120.6839307669
            MBWRcoeff(3, 26) = -0.0384158819747
            MBWRcoeff(3, 27) = -4.036157453608
            MBWRcoeff(3, 28) = -0.00001250868123513
            MBWRcoeff(3, 29) = 0.0001976109321888
            MBWRcoeff(3, 30) = -2.411883474011E-08
            MBWRcoeff(3, 31) = -4.127551498251E-08
            MBWRcoeff(3, 32) = 8.91797288361E-07
            MBWRcoeff(3, 33) = 0.0041
            MBWRcoeff(3, 34) = 2.01584
            MBWRcoeff(4, 1) = -1895.06118654
            MBWRcoeff(4, 2) = 104756.98719
            MBWRcoeff(4, 3) = -1574465.11658
            MBWRcoeff(4, 4) = 78254460.5655
            MBWRcoeff(4, 5) = -3820999196.23
            MBWRcoeff(4, 6) = 85.8039193151
            MBWRcoeff(4, 7) = -50299.3394999
            MBWRcoeff(4, 8) = 8814356.51333
            MBWRcoeff(4, 9) = -3270989785.94
            MBWRcoeff(4, 10) = -4.01087946417
            MBWRcoeff(4, 11) = 2703.07051249
            MBWRcoeff(4, 12) = -308038.191105
            MBWRcoeff(4, 13) = 19.4123002261
            MBWRcoeff(4, 14) = -19.8179473576
            MBWRcoeff(4, 15) = 615529.077453
            MBWRcoeff(4, 16) = -53.6626852203
            MBWRcoeff(4, 17) = 1.54281787794
            MBWRcoeff(4, 18) = -1114.09049265
            MBWRcoeff(4, 19) = 1.93931540966
            MBWRcoeff(4, 20) = 3915907312.96
            MBWRcoeff(4, 21) = -160023166109.274
            MBWRcoeff(4, 22) = 19785747.3814
            MBWRcoeff(4, 23) = 168195533155.645
            MBWRcoeff(4, 24) = 61104.1574405
            MBWRcoeff(4, 25) = 3814735.91215
            MBWRcoeff(4, 26) = 127.25779689
            MBWRcoeff(4, 27) = -3481223.35444
            MBWRcoeff(4, 28) = -0.548112616636
            MBWRcoeff(4, 29) = 188.081779935
            MBWRcoeff(4, 30) = 0.00078099990672
            MBWRcoeff(4, 31) = -0.290669323872
            MBWRcoeff(4, 32) = 3.77310956389
            MBWRcoeff(4, 33) = 0.0096
            MBWRcoeff(4, 34) = 16.043
            MBWRcoeff(5, 1) = 138.029747465691
            MBWRcoeff(5, 2) = 10845.065013488
            MBWRcoeff(5, 3) = -247132.406436209
            MBWRcoeff(5, 4) = 3455257.98080709
            MBWRcoeff(5, 5) = -427970769.066595
            MBWRcoeff(5, 6) = 10.649115669976
            MBWRcoeff(5, 7) = -1140.86707973499
            MBWRcoeff(5, 8) = 14.4490249728747
            MBWRcoeff(5, 9) = 1871457567.55327
            MBWRcoeff(5, 10) = 0.00821887688683079
            MBWRcoeff(5, 11) = 236.099049334759
            MBWRcoeff(5, 12) = -51448.0308120135
            MBWRcoeff(5, 13) = 4.91454501366803
            MBWRcoeff(5, 14) = -115.162716239893
            MBWRcoeff(5, 15) = -71680.3724664983
            MBWRcoeff(5, 16) = 7.61666761949981
            MBWRcoeff(5, 17) = -0.11309300662195
            MBWRcoeff(5, 18) = 37.3683116683089
            MBWRcoeff(5, 19) = -0.203985150758086
            MBWRcoeff(5, 20) = -1719662008.98966
            MBWRcoeff(5, 21) = -12130551997.4777
            MBWRcoeff(5, 22) = -9881399.14142789
            MBWRcoeff(5, 23) = 5619886893.51085
            MBWRcoeff(5, 24) = -18230.4396411845
            MBWRcoeff(5, 25) = -259982.649847705
            MBWRcoeff(5, 26) = -41.9189342315742
            MBWRcoeff(5, 27) = -25964.0667053023
            MBWRcoeff(5, 28) = -0.0125868320192119
            MBWRcoeff(5, 29) = 1.04928659940046
            MBWRcoeff(5, 30) = -0.0000545836930515201
            MBWRcoeff(5, 31) = -0.000767451167059717
            MBWRcoeff(5, 32) = 0.00593123287099439
            MBWRcoeff(5, 33) = 0.0056
            MBWRcoeff(5, 34) = 28.0134
            MBWRcoeff(6, 1) = -43.6585965
            MBWRcoeff(6, 2) = 20058.20677
            MBWRcoeff(6, 3) = -419790.9916
            MBWRcoeff(6, 4) = 18782153.17
            MBWRcoeff(6, 5) = -1287473398
            MBWRcoeff(6, 6) = 1.556745888
            MBWRcoeff(6, 7) = 134.3639359
            MBWRcoeff(6, 8) = -222841.5518
            MBWRcoeff(6, 9) = 476779227.5
            MBWRcoeff(6, 10) = 0.04790846641
            MBWRcoeff(6, 11) = 246.4611107
            MBWRcoeff(6, 12) = -19218.9168
            MBWRcoeff(6, 13) = -0.6978320847
            MBWRcoeff(6, 14) = -62.14145909
            MBWRcoeff(6, 15) = -18608.52567
            MBWRcoeff(6, 16) = 2.609791417
            MBWRcoeff(6, 17) = -0.02447611408
            MBWRcoeff(6, 18) = 14.57743352
            MBWRcoeff(6, 19) = -0.1726492873
            MBWRcoeff(6, 20) = -238489252
            MBWRcoeff(6, 21) = -23018077960
            MBWRcoeff(6, 22) = -27903035260
            MBWRcoeff(6, 23) = 9400577575
            MBWRcoeff(6, 24) = -4169.449637
            MBWRcoeff(6, 25) = 200849.7853
            MBWRcoeff(6, 26) = -12.5607652
            MBWRcoeff(6, 27) = -64063.62964
            MBWRcoeff(6, 28) = -0.002475580168
            MBWRcoeff(6, 29) = 1.346309703
            MBWRcoeff(6, 30) = -0.0000116150247
            MBWRcoeff(6, 31) = -0.001034699798
            MBWRcoeff(6, 32) = 0.02365936964
            MBWRcoeff(6, 33) = 0.0056
            MBWRcoeff(6, 34) = 31.9988
            ' Row 7's coefficients are many orders of magnitude smaller than those of rows 1 to 6
            ' (about 1E-05 down to 1E-19 against up to 1E+12). A value copied between rows would
            ' therefore be badly off.
            MBWRcoeff(7, 1) = 0.00004559890227431
            MBWRcoeff(7, 2) = 0.001260692007853
            MBWRcoeff(7, 3) = -0.007139657549318
            MBWRcoeff(7, 4) = 0.009728903861441
            MBWRcoeff(7, 5) = -0.01589302471562
            MBWRcoeff(7, 6) = 0.000001454229259623
            MBWRcoeff(7, 7) = -0.00004708238429298
            MBWRcoeff(7, 8) = 0.001132915232587
            MBWRcoeff(7, 9) = 0.002410763742104
            MBWRcoeff(7, 10) = -5.093547838381E-09
            MBWRcoeff(7, 11) = 0.0000026997269279
            MBWRcoeff(7, 12) = -0.00003954146691114
            MBWRcoeff(7, 13) = 1.551961438127E-09
            MBWRcoeff(7, 14) = 1.050712335785E-08
            MBWRcoeff(7, 15) = -5.50115836675E-08
            MBWRcoeff(7, 16) = -1.037673478521E-10
            MBWRcoeff(7, 17) = 6.446881346448E-13
            MBWRcoeff(7, 18) = 3.298960057071E-11
            MBWRcoeff(7, 19) = -3.555585738784E-13
            MBWRcoeff(7, 20) = -0.00688540136769
            MBWRcoeff(7, 21) = 0.009166109232806
            MBWRcoeff(7, 22) = -0.000006544314242937
            MBWRcoeff(7, 23) = -0.00003315398880031
            MBWRcoeff(7, 24) = -2.067693644676E-08
            MBWRcoeff(7, 25) = 3.850153114958E-08
            MBWRcoeff(7, 26) = -1.399040626999E-11
            MBWRcoeff(7, 27) = -1.888462892389E-12
            MBWRcoeff(7, 28) = -4.595138561035E-15
            MBWRcoeff(7, 29) = 6.872567403738E-15
            MBWRcoeff(7, 30) = -6.097223119177E-19
            MBWRcoeff(7, 31) = -7.636186157005E-18
            MBWRcoeff(7, 32) = 3.848665703556E-18
            MBWRcoeff(7, 33) = 0.0033033259
            MBWRcoeff(7, 34) = 4.0026
            ' There are 4 rows of 8 coefficients. Within a row the values span about 14 orders of
            ' magnitude (0.0000846675 to 14040800000.0). The trailing ".0" keeps the large
            ' literals Double rather than Long.
            BWRcoeff(1, 1) = 0.04991091
            BWRcoeff(1, 2) = 277379.8
            BWRcoeff(1, 3) = 14040800000.0
            BWRcoeff(1, 4) = 0.00412407
            BWRcoeff(1, 5) = 13863.44
            BWRcoeff(1, 6) = 1511650000.0
            BWRcoeff(1, 7) = 0.0000846675
            BWRcoeff(1, 8) = 0.005393795
            BWRcoeff(2, 1) = 0.0973152
            BWRcoeff(2, 2) = 196362.2
            BWRcoeff(2, 3) = 51501390000.0
            BWRcoeff(2, 4) = 0.02250097
            BWRcoeff(2, 5) = 96032.18
            BWRcoeff(2, 6) = 13071790000.0
            BWRcoeff(2, 7) = 0.0006072144
            BWRcoeff(2, 8) = 0.02200091
            BWRcoeff(3, 1) = 0.26182
            BWRcoeff(3, 2) = 214853.6
            BWRcoeff(3, 3) = 80435840000.0
            BWRcoeff(3, 4) = 0.014653
            BWRcoeff(3, 5) = 85587.2
            BWRcoeff(3, 6) = 11485190000.0
            BWRcoeff(3, 7) = 0.000071955
            BWRcoeff(3, 8) = 0.0059236
            ' Row 4 is on a smaller scale in columns 3 and 6. Its 596737100.0 and 55536280.0 sit
            ' one to two orders of magnitude below rows 1 to 3, which range from 14040800000.0 to
            ' 80435840000.0 in column 3 and from 1511650000.0 to 13071790000.0 in column 6.
            BWRcoeff(4, 1) = 0.04579973
            BWRcoeff(4, 2) = 120835.5
            BWRcoeff(4, 3) = 596737100.0
            BWRcoeff(4, 4) = 0.001981615
            BWRcoeff(4, 5) = 1509.846
            BWRcoeff(4, 6) = 55536280.0
            BWRcoeff(4, 7) = 0.000291564
            BWRcoeff(4, 8) = 0.007500286
        End Sub
    End Class
End Namespace
