' Builds a synthetic daily mean temperature series for one year in the shared array taday, month
' by month, and records each month's lowest and highest daily value in minti and maxti. Monthly
' parameters come from 26-value blocks of rdt, which is replaced by rdtF while rdtF(0) is
' positive, and are shifted so they line up with the monthly levels in tti. For each month a
' radiation-dependent random walk decides only the order of the days. The days then receive, in
' that order, the values of a piecewise linear profile through seven anchor temperatures in tdm.
' In January (north) or July (south) the coldest four-day stretch is pulled toward a target from
' rdt, and when imp_tad is set the existing taday values are kept instead.
Option Strict Off
Option Explicit On
Imports MN8.Shared
Imports RdmTools.Lib
Imports System.Data.OleDb
Partial Module mngen
	
	
	''' <summary>
	''' Reads tti, tdi, tnr, sy, ghdm, GHmaxDy, ghi, latrad, latitude and rdt, and writes tdm,
	''' thmini, thmaxi, tddmin, tddmax, the dpm arrays, dtti, taday, minti and maxti.
	''' </summary>
	Public Sub TaGenDay3()
        '***********************************************************************
        ' #################
        ' ### Tageswerte ###
        ' ##################

        Static cg(36) As Short
		Dim tna, i, timaxm, timinm As Single
		Dim ftam As Single
		Dim temax As Single
		Dim tres As Single
		Dim derde As Single
		Dim der As Single
		Dim dunt As Single
		Dim dvor As Single
		Dim qtna As Single
		Dim udt As Single
		Dim vdt As Single
		Dim imon As Short
		Dim ptem As Short
        Dim dkm(12) As Single
		Dim dtg(12) As Single
		Dim dtm(743) As Single
		Dim itimon As Short
		Dim itage As Short
		Dim tmax As Single
		Dim tna_old As Single
		Dim dofile As String

        Dim Rn_seed As Single
        Dim rdt0() As Single
        Dim fileno As Short = FreeFile()

        Dim ta1(12) As Single
        Dim ta2(12) As Single
        Dim ta3(12) As Single
        Dim ta4(12) As Single
        Dim ta5(12) As Single
        Dim tax(12) As Single
        Dim txa(12) As Single
        Dim txn(12) As Single
        Dim taa(12) As Single
        Dim dko(12) As Single

        ' ''zufaelliger startwert für pseudo-zufallszahlengenerator
        Select Case RandomSeed
            ' Calling Rnd with a negative argument reseeds VB's generator from that value, so each
            ' RandomSeed repeats the same sequence. 0 and 1 share a seed, values above 10 go 0.001
            ' further below -0.053 per step (11 gives -0.064), and a negative RandomSeed matches
            ' no case and leaves the generator as it is.
            Case 0, 1
                Rn_seed = Rnd(-0.153)
            Case 2
                Rn_seed = Rnd(-0.253)
            Case 3
                Rn_seed = Rnd(-0.353)
            Case 4
                Rn_seed = Rnd(-0.453)
            Case 5
                Rn_seed = Rnd(-0.553)
            Case 6
                Rn_seed = Rnd(-0.653)
            Case 7
                Rn_seed = Rnd(-0.753)
            Case 8
                Rn_seed = Rnd(-0.853)
            Case 9
                Rn_seed = Rnd(-0.953)
            Case 10
                Rn_seed = Rnd(-0.053)
            Case Is > 10
                Rn_seed = Rnd(-0.053 - RandomSeed * 0.001)
        End Select

        dofile = CStr(CLng(rdt(0)))

        'backup of the day data
        ReDim rdt0(332)
        ' The Clone replaces the array made by ReDim; rdt0 keeps the caller's rdt so that rdtF's
        ' values apply only until rdt is restored at the end.
        rdt0 = rdt.Clone
        If rdtF(0) > 0 Then
            rdt = rdtF.Clone
        End If
        '' ####################################
        ' ##### monatliche berechnung der #####
        ' ##### tagesendwerte  'tti', tdm #####
        ' ####################################
        For imon = 0 To 11
            ' Within a month's block, offset 11 is the reference level; dtti is its distance from
            ' tti plus dko, so subtracting dtti from the other offsets moves the whole block onto
            ' the tti level.
            dtg(imon) = rdt(12 + imon * 26 - 1)
            dtti = rdt(12 + imon * 26 - 1) - (tti(imon) + dko(imon))
            ta1(imon) = rdt(21 + imon * 26 - 1)
            ' tddmin and tddmax come from offsets 12 and 13 only when imp_tdist is off.
            If Not imp_tdist Then tddmin(imon) = rdt(13 + imon * 26 - 1)
            If Not imp_tdist Then tddmax(imon) = rdt(14 + imon * 26 - 1)
            For ptem = 0 To 6 'monthly temperatures at PVrise,PV1,PV2,PVfall,PV4,PVset
                ' Anchors 1 to 5 come from offsets 5 to 9; anchors 0 and 6 written by this loop
                ' are overwritten from offsets 21 and 22 just below.
                tdm(ptem, imon) = rdt(4 + ptem + imon * 26) - dtti
            Next
            tdm(0, imon) = rdt(22 + imon * 26 - 1) - dtti
            tdm(6, imon) = rdt(23 + imon * 26 - 1) - dtti
            ' A value below -998 marks thmini as unset; it is then, or whenever imp_tdist is off,
            ' taken from offset 23.
            If thmini(imon) < -998 Or imp_tdist = False Then
                'Theoretical min 'at PVrise
                thmini(imon) = rdt(24 + imon * 26 - 1) - dtti
            End If
            ' When the theoretical minimum is not at least 0.5 below anchor 0, anchor 0 is
            ' extrapolated from anchors 1 and 2 and clamped to thmini. Example: tdm1 = 2, tdm2 =
            ' 3, thmini = 1.8 gives 1, raised to 1.8; tdm1 stays 2 because it is not below 1.8.
            If thmini(imon) > tdm(0, imon) - 0.5 Then
                tdm(0, imon) = tdm(1, imon) - (tdm(2, imon) - tdm(1, imon))
                If tdm(0, imon) < thmini(imon) Then tdm(0, imon) = thmini(imon)
                If tdm(1, imon) < thmini(imon) Then tdm(1, imon) = thmini(imon) + 0.1
            End If
            If thmaxi(imon) < -998 Or imp_tdist = False Then
                'Theoretical max 'at PVset
                thmaxi(imon) = rdt(25 + imon * 26 - 1) - dtti
                ' Above latitude 30 the July maximum (below -30 the January one) gets 0.5 here and
                ' another 0.5 further down, so a freshly derived value rises by 1.
                If latitude > 30 Then
                    If imon = 6 Then thmaxi(imon) = thmaxi(imon) + 0.5
                End If
                If latitude < -30 Then
                    If imon = 0 Then thmaxi(imon) = thmaxi(imon) + 0.5
                End If
            End If
            ' Same repair at the warm end: anchor 6 is extrapolated from anchors 4 and 5 and
            ' capped at thmaxi, and anchor 5 is held 0.1 below thmaxi.
            If thmaxi(imon) < tdm(6, imon) + 0.5 Then
                tdm(6, imon) = tdm(5, imon) + (tdm(5, imon) - tdm(4, imon))
                If tdm(6, imon) > thmaxi(imon) Then tdm(6, imon) = thmaxi(imon)
                If tdm(5, imon) > thmaxi(imon) Then tdm(5, imon) = thmaxi(imon) - 0.1
            End If
            ' This runs whether or not thmaxi was just derived, so an existing thmaxi also gets
            ' 0.5. It comes after the check above, so anchor 6 is not tested against the raised
            ' value.
            If latitude > 30 Then
                If imon = 6 Then thmaxi(imon) = thmaxi(imon) + 0.5
                If imon = 0 Then thmini(imon) = thmini(imon) - 0
            End If
            If latitude < -30 Then
                If imon = 0 Then thmaxi(imon) = thmaxi(imon) + 0.5
                If imon = 6 Then thmini(imon) = thmini(imon) - 0
            End If
            ' taa and txn give the daily mean step and txa and tax its spread. The first pair is
            ' used for days with ghdm at most half of ghi, the second for brighter days.
            taa(imon) = rdt(17 + imon * 26 - 1)
            txa(imon) = rdt(18 + imon * 26 - 1)
            txn(imon) = rdt(19 + imon * 26 - 1)
            tax(imon) = rdt(20 + imon * 26 - 1)
        Next imon

        ' tmax is the target for the coldest four-day mean used further down. North of the equator
        ' it and January's start anchor take January's offset, and rdt(318) can only raise July's
        ' end anchor. For latrad zero or below, the months swap and rdt(317) and rdt(318) swap
        ' roles.
        If latrad > 0 Then
            'North of gl. Equator
            dtti = dtg(0) - tti(0)
            If rdt(317) - dtti < tdm(0, 0) Then 'tdm_h_start
                tdm(0, 0) = rdt(317) - dtti
            End If
            tmax = rdt(316) - dtti 'tdm_h_julian
            dtti = dtg(6) - tti(6)
            If rdt(318) - dtti > tdm(6, 6) Then 'tdm_hmm_start
                tdm(6, 6) = rdt(318) - dtti
            End If
        Else
            dtti = dtg(6) - tti(6)
            If rdt(318) - dtti < tdm(0, 6) Then 'tdm_h_start
                tdm(0, 6) = rdt(318) - dtti
            End If
            tmax = rdt(316) - dtti 'tdm_h_julian
            dtti = dtg(0) - tti(0)
            If rdt(317) - dtti > tdm(6, 0) Then 'tdm_hmm_start
                tdm(6, 0) = rdt(317) - dtti
            End If
        End If


        For imon = 0 To 11
            ' The offset is taken against tdi here, so dpmm comes out equal to tdi(imon) and
            ' offsets 26 to 29 keep their distance to it.
            dtti = rdt(25 + imon * 26) - tdi(imon)
            dpmm(imon) = rdt(25 + imon * 26) - dtti '25
            dpmi(imon) = rdt(26 + imon * 26) - dtti '26
            dpmx(imon) = rdt(27 + imon * 26) - dtti '27
            dpmmi(imon) = rdt(28 + imon * 26) - dtti '28
            dpmmx(imon) = rdt(29 + imon * 26) - dtti '29

        Next imon
        For imon = 0 To 11
            dkm(imon) = tti(imon) + dko(imon)
        Next

        ' The 13th slot repeats January so that December's end-of-month check can read dkm(imon +
        ' 1).
        dkm(12) = dkm(0)




        For imon = 0 To 11
            itimon = DaysPerMonth(imon)
            '------------------------------------------------------------
            ' '##########################
            ' '# Tagesmittelwerte: ERM#
            ' '##########################
            '------------------------------------------------------------
            i = 0
            For dofm = 0 To itimon - 1
                ' dofy is the day-of-year index of day dofm, counted from the month's start taken
                ' from tnr.
                dofy = dofm + tnr(imon + 1, sy(imon + 1))

                ' With imp_tad the stored value is saved and written back at the end of the
                ' iteration, so the walk runs but the day keeps its value.
                If imp_tad Then tna_old = taday(dofy)

                ' On clear days (ghdm at least 1 and above 80% of GHmaxDy) today's pair is chosen
                ' by brightness. On other days dvor and derde keep the values of the last clear
                ' day, even from an earlier month, and stay 0 before the first one.
                If ghdm(dofy) >= 1 And ghdm(dofy) > 0.8 * GHmaxDy(dofy) Then
                    If ghdm(dofy) > 0.5 * ghi(imon) Then
                        dvor = txn(imon) / 24
                        derde = tax(imon) / 24
                    Else
                        dvor = taa(imon) / 24
                        derde = txa(imon) / 24
                    End If
                End If

                If dofy > 0 Then
                    'middle temperature daily amplitude between today and yesterday in °C
                    If ghdm(dofy - 1) > 0.5 * ghi(imon) Then
                        dunt = txn(imon) / 24
                        der = tax(imon) / 24
                    Else
                        dunt = taa(imon) / 24
                        der = txa(imon) / 24
                    End If

                    ' The step uses the average of today's and yesterday's pairs. Example: both
                    ' days bright with txn = 1.2 and tax = 2.4 gives ftam = 0.05 and qtna = 0.1,
                    ' so after the *24 below the day changes by 1.2 + 2.4*Gauss().
                    ftam = (dvor + dunt) / 2
                    qtna = (derde + der) / 2
                End If

                ' Days without radiation get no drift, only the random part.
                If ghdm(dofy) > 0 Then
                    TNA = ftam + Gauss() * qtna
                Else
                    TNA = Gauss() * qtna
                End If

                ' Each day adds the step to the previous day, which for a month's first day is the
                ' final value left by the previous month; day 0 of the year starts at the mean of
                ' December's and January's tti.
                If dofy > 0 Then
                    'adds actual gauss distribution temp. day value to temp.of day before:+
                    TADAY(dofy) = TADAY(dofy - 1) + TNA * 24

                Else
                    TADAY(dofy) = (tti(11) + tti(0)) / 2
                End If


                If imp_tad Then TADAY(dofy) = tna_old
            Next dofm

            If imp_tad = False Then
                ' After the loop dofy is still the month's last day and dofm equals itimon; temax
                ' is how far that day ends from the mean of this month's and next month's dkm.
                temax = taday(dofy) - (dkm(imon) + dkm(imon + 1)) / 2
                ' The tolerance widens to 4 when the two months differ by more than 4 or the
                ' spread qtna exceeds 3.
                If Math.Abs(dkm(imon) - dkm(imon + 1)) > 4 Or qtna > 3 Then
                    udt = 4
                Else
                    udt = 2
                End If

                If Math.Abs(temax) > udt Then
                    If temax > udt Then
                        ' Example: temax = 5, udt = 2, 31 days gives vdt = 3/31 ≈ 0.097. The last
                        ' day (dofm 30) drops by about 2.90 and ends 2.10 above the mean, because
                        ' the divisor is itimon but the largest factor is itimon - 1.
                        vdt = (temax - udt) / dofm
                    Else
                        vdt = (temax + udt) / dofm
                    End If
                    'open the GAP  or overlapping:
                    i = 0
                    For dofm = 0 To itimon - 1
                        dofy = dofm + tnr(imon + 1, sy(imon + 1))
                        tres = 0

                        ' A linear tilt: the first day is unchanged and later days drop more,
                        ' which also moves where the next month's walk starts.
                        TADAY(dofy) = TADAY(dofy) - vdt * dofm
                        i = i + TADAY(dofy)
                    Next dofm
                End If
            End If 'imp_tad

            timinm = 50
            timaxm = -90

            '###########################################################
            '############ Temperaturverteilung im Monat #################
            '############# 'at PVrisemin and PVsetmax ##################
            '###########################################################

            Dim tdayH(30) As Single
            ' tdayH is indexed by rank, not date: anchor 0 at the lowest rank, anchor 6 at the
            ' highest, the other anchors at fixed ranks and linear interpolation between them.
            tdayH(0) = tdm(0, imon)
            tdayH(itimon - 1) = tdm(6, imon)

            For dofm = 0 To itimon - 1
                dofy = dofm + tnr(imon + 1, sy(imon + 1))
                If dofm = 1 Then
                    tdayH(dofm) = (tdm(0, imon) + tdm(1, imon)) / 2
                End If
                If dofm = 2 Then tdayH(dofm) = tdm(1, imon)

                ' Example for dofm 3: two thirds of anchor 1 plus one third of anchor 2.
                If (dofm > 2 And dofm < 5) Then tdayH(dofm) = CSng(tdm(1, imon) * ((5 - dofm) / 3) + tdm(2, imon) * ((dofm - 2) / 3))
                If dofm = 5 Then tdayH(dofm) = tdm(2, imon)

                ' 31-day months place anchors 3, 4 and 5 at ranks 15, 25 and 28, and 30-day months
                ' at 15, 24 and 27. Shorter months use 14, 23 and 25, with midpoints at 24 and 26.
                If itimon > 29 Then
                    If (dofm > 5 And dofm < 15) Then tdayH(dofm) = CSng(tdm(2, imon) * ((15 - dofm) / 10) + tdm(3, imon) * ((dofm - 5) / 10))
                    If dofm = 15 Then tdayH(dofm) = tdm(3, imon)

                    If itimon = 31 Then
                        If (dofm > 15 And dofm < 25) Then tdayH(dofm) = CSng(tdm(3, imon) * ((25 - dofm) / 10) + tdm(4, imon) * ((dofm - 15) / 10))
                        If dofm = 25 Then tdayH(dofm) = tdm(4, imon)
                        If (dofm > 25 And dofm < 28) Then tdayH(dofm) = CSng(tdm(4, imon) * ((28 - dofm) / 3) + tdm(5, imon) * ((dofm - 25) / 3))
                        If dofm = 28 Then tdayH(dofm) = tdm(5, imon)
                        If dofm = 29 Then tdayH(dofm) = (tdm(5, imon) + tdm(6, imon)) / 2
                    Else
                        If (dofm > 15 And dofm < 24) Then tdayH(dofm) = CSng(tdm(3, imon) * ((24 - dofm) / 9) + tdm(4, imon) * ((dofm - 15) / 9))
                        If dofm = 24 Then tdayH(dofm) = tdm(4, imon)
                        If (dofm > 24 And dofm < 27) Then tdayH(dofm) = CSng(tdm(4, imon) * ((27 - dofm) / 3) + tdm(5, imon) * ((dofm - 24) / 3))
                        If dofm = 27 Then tdayH(dofm) = tdm(5, imon)
                        If dofm = 28 Then tdayH(dofm) = (tdm(5, imon) + tdm(6, imon)) / 2
                    End If
                Else
                    If (dofm > 5 And dofm < 14) Then tdayH(dofm) = CSng(tdm(2, imon) * ((14 - dofm) / 9) + tdm(3, imon) * ((dofm - 5) / 9))
                    If dofm = 14 Then tdayH(dofm) = tdm(3, imon)
                    If (dofm > 14 And dofm < 23) Then tdayH(dofm) = CSng(tdm(3, imon) * ((23 - dofm) / 9) + tdm(4, imon) * ((dofm - 14) / 9))
                    If dofm = 23 Then tdayH(dofm) = tdm(4, imon)

                    If dofm = 24 Then tdayH(dofm) = (tdm(4, imon) + tdm(5, imon)) * 0.5
                    If dofm = 25 Then tdayH(dofm) = tdm(5, imon)
                    If dofm = 26 Then tdayH(dofm) = (tdm(5, imon) + tdm(6, imon)) / 2
                End If
            Next dofm


            Dim dtayS(itimon - 1) As Single
            Dim itgs(itimon - 1) As Short

            For itage = 0 To itimon - 1
                dofy = itage + tnr(imon + 1, sy(imon + 1))
                dtayS(itage) = TADAY(dofy)
                itgs(itage) = itage
            Next
            ' Array.Sort with a key array sorts the walk values ascending and carries the day
            ' numbers along, so itgs lists the days from coldest to warmest.
            System.Array.Sort(dtayS, itgs)

            If imp_tad = False Then
                For dofm = 0 To itimon - 1
                    ' The k-th coldest day receives tdayH(k), so the walk only sets the order of
                    ' the days. Example: if day 17 is the third coldest, it gets tdayH(2), which
                    ' is anchor 1.
                    TADAY(itgs(dofm) + tnr(imon + 1, sy(imon + 1))) = tdayH(dofm)

                Next dofm
            End If

            ' ======================================================================
            ' ### Holzkamp-Algorithmus zum Schliessen der Kaeltepitze von TA ##

            ' 'PVrisemin:
            Dim itmi As Short
            ' Runs only for January when latrad is positive or July when it is negative; latrad of
            ' exactly 0 skips it. ishift 181 is July's first day-of-year index in a 365-day year.
            If (imon = 0 And latrad > 0) Or (imon = 6 And latrad < 0) Then
                itmi = 0
                Dim m4(30) As Single
                Dim dtmin As Single
                Dim ishift As Short
                Dim m3 As Single
                dtmin = 100
                If imon = 6 Then ishift = 181 Else ishift = 0
                For itage = CShort(0 + ishift) To itimon - 4 + ishift
                    ' m4 is the mean of four consecutive days starting at itage; itmi keeps the
                    ' start of the coldest window and dtmin its mean.
                    m4(itage - ishift) = (taday(itage) + taday(itage + 1) + taday(itage + 2) + taday(itage + 3)) / 4
                    If m4(itage - ishift) < dtmin Then
                        dtmin = m4(itage - ishift)
                        itmi = itage
                    End If
                Next itage
                ' m3 is how far the coldest window sits above the tmax target; a gap of 0.25 or
                ' less, or exactly 1, leaves the days untouched.
                m3 = dtmin - tmax

                If imp_tad = False Then

                    ' Moderate gaps only shift the four window days by m3, never below the month's
                    ' start anchor; a day already equal to that anchor is not shifted.
                    If Math.Abs(m3) > 0.25 And Math.Abs(m3) < 1 Then
                        For itage = 0 To 3
                            If latrad > 0 Then
                                If tdm(0, 0) = taday(itage + itmi) Then
                                Else
                                    taday(itage + itmi) = taday(itage + itmi) - m3
                                End If
                                If taday(itage + itmi) < tdm(0, 0) Then
                                    taday(itage + itmi) = tdm(0, 0)
                                End If
                            Else
                                If tdm(0, 6) = taday(itage + itmi) Then
                                Else
                                    taday(itage + itmi) = taday(itage + itmi) - m3
                                End If
                                If taday(itage + itmi) < tdm(0, 6) Then
                                    taday(itage + itmi) = tdm(0, 6)
                                End If
                            End If
                        Next itage
                    ElseIf Math.Abs(m3) > 1 Then
                        ' Larger gaps also shift a neighbouring four-day block the other way,
                        ' capped at the month's end anchor. The block is the four days before the
                        ' window when it starts after index 15, otherwise the four after it.
                        ' Example: dtmin = -3 and tmax = -5 give m3 = 2, so the window drops by 2
                        ' and the neighbours rise by 2.
                        If latrad > 0 Then
                            For itage = 0 To 3    'Winter: vom Minimum zum Maximum
                                If tdm(0, 0) = taday(itage + itmi) Then
                                Else
                                    taday(itage + itmi) = taday(itage + itmi) - m3
                                End If
                                If taday(itage + itmi) < tdm(0, 0) Then
                                    taday(itage + itmi) = tdm(0, 0)
                                End If
                            Next


                            If itmi > 15 Then
                                For itage = 0 To 3    'Sommer: vom Maximum nach Minimum
                                    If taday(itage + itmi - 4) = tdm(6, 0) Then
                                    Else
                                        taday(itage + itmi - 4) = taday(itage + itmi - 4) + m3
                                    End If
                                    If taday(itage + itmi - 4) > tdm(6, 0) Then
                                        taday(itage + itmi - 4) = tdm(6, 0)
                                    End If
                                Next itage
                            Else
                                For itage = 0 To 3    'Sommer: vom Maximum nach Minimum
                                    If taday(itage + itmi + 4) = tdm(6, 0) Then
                                    Else
                                        taday(itage + itmi + 4) = taday(itage + itmi + 4) + m3
                                    End If
                                    If taday(itage + itmi + 4) > tdm(6, 0) Then
                                        taday(itage + itmi + 4) = tdm(6, 0)
                                    End If
                                Next itage
                            End If


                        Else
                            For itage = 0 To 3    'Winter: vom Minimum zum Maximum
                                If tdm(0, 6) = taday(itage + itmi) Then
                                Else
                                    taday(itage + itmi) = taday(itage + itmi) - m3
                                End If
                                If taday(itage + itmi) < tdm(0, 6) Then
                                    taday(itage + itmi) = tdm(0, 6)
                                End If
                            Next

                            ' 196 is index 15 of July, matching the 15 used for January.
                            If itmi > 196 Then
                                For itage = 0 To 3    'Sommer: vom Maximum nach Minimum
                                    If taday(itage + itmi - 4) = tdm(6, 6) Then
                                    Else
                                        taday(itage + itmi - 4) = taday(itage + itmi - 4) + m3
                                    End If
                                    If taday(itage + itmi - 4) > tdm(6, 6) Then
                                        taday(itage + itmi - 4) = tdm(6, 6)
                                    End If
                                Next


                            Else
                                For itage = 0 To 3    'Sommer: vom Maximum nach Minimum
                                    If taday(itage + itmi + 4) = tdm(6, 6) Then
                                    Else
                                        taday(itage + itmi + 4) = taday(itage + itmi + 4) + m3
                                    End If
                                    If taday(itage + itmi + 4) > tdm(6, 6) Then
                                        taday(itage + itmi + 4) = tdm(6, 6)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If 'imp.tad
            End If


            ' '########################################################
            ' **************  Minimum/maximum per month************
            timaxm = -50
            ' Because the scan starts from these bounds, minti never exceeds 40 and maxti never
            ' falls below -50.
            timinm = 40

            'Mean temp
            i = 0

            Dim sumt As Single
            Dim sumn As Single

            sumt = 0
            sumn = 0
            ' 'Minimum / Maximum festlegen:
            For dofm = 0 To itimon - 1
                dofy = dofm + tnr(imon + 1, sy(imon + 1))
                If taday(dofy) > timaxm Then timaxm = taday(dofy)
                If taday(dofy) < timinm Then timinm = taday(dofy)
                i = i + taday(dofy)
            Next dofm
            'write the result of actual months
            minti(imon) = timinm
            maxti(imon) = timaxm

        Next imon

        ' restore the day data
        rdt = rdt0.Clone

    End Sub

End Module
