' Turns monthly global irradiance totals into daily values and then into hourly profiles, working
' through shared module arrays. KTdGenCs runs first: it draws a random daily clearness sequence
' for each month from a transition table in a random-access file until the monthly mean matches
' ghi, and then writes ktdy and ghdm for each day of the year. KThGenSODA_mp_v2 then reads ghdm
' and spreads each day over 24 hours in proportion to the clear-sky profile Gcs, clamps the hours,
' and rescales them to keep the daily mean. Both routines may overwrite ghi, ghi(12) or ghdm with
' the values they actually reached.
Imports PVModelling.MinuteSplitter

Partial Module mngen

    ''' <summary>
    ''' Sets NotPossFlag to -1 and returns early when a month fails to converge within 1251 passes.
    ''' Any other error closes the file and is rethrown as a new Exception that carries only the
    ''' message.
    ''' </summary>
    Sub KTdGenCs() '7.11.11
        Dim i, l, m, n, Fr, ijnb, ktdind As Short
        Dim Ran, kds, tkz, ML, ktdst, ktdmin, ktdsum, z, ghmsum, ghkwh As Single
        Dim dz(9), ktd(31) As Single
        Dim ktdmax_i As Single
        Dim km2, ktdmd As Single '9.7.10
        Dim ktdstart_i, ktdend_i, ktdmax_ide As Short
        Dim kdm() As Single '9.7.10
        ReDim kdm(12) '9.7.10

        Fr = FreeFile()
        Try
            ' Each record is 40 bytes, which is exactly the 10 Single values of dz. Record
            ' (ijnb-1)*10+m is row ijnb and state m, so the file is read as 10 rows of 10 states.
            FileOpen(Fr, datadir & "KTDlup_csc.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 40)
            '10.8.11
            Ran = Rnd(-(0.153))
            ' Rnd with a negative argument reseeds the generator, so each RandomSeed value gives a
            ' repeatable sequence. Values 0 and 1 share a seed.
            Select Case RandomSeed
                Case 0, 1
                    Ran = Rnd(-(0.153))
                Case 2
                    Ran = Rnd(-(0.253))
                Case 3
                    Ran = Rnd(-(0.353))
                Case 4
                    Ran = Rnd(-(0.453))
                Case 5
                    Ran = Rnd(-(0.553))
                Case 6
                    Ran = Rnd(-(0.653))
                Case 7
                    Ran = Rnd(-(0.753))
                Case 8
                    Ran = Rnd(-(0.853))
                Case 9
                    Ran = Rnd(-(0.953))
                Case 10
                    Ran = Rnd(-(0.053))
                Case Is > 10
                    ' For example, RandomSeed 11 seeds with -0.064 and RandomSeed 12 seeds with
                    ' -0.065.
                    Ran = Rnd(-0.053 - RandomSeed * 0.001)
            End Select

            NotPossFlag = 0
            ' kdm is the monthly ratio to clear-sky irradiance and ktm the ratio to
            ' extraterrestrial irradiance. A zero divisor gives 0.
            For i = 0 To 11

                If gcsi(i) > 0 Then
                    kdm(i) = ghi(i) / gcsi(i) '25.10.10
                Else
                    kdm(i) = 0 '25.10.10
                End If
                If ghex(i) > 0 Then
                    ktm(i) = ghi(i) / ghex(i) '9.7.10
                Else
                    ktm(i) = 0 '9.7.10
                End If
            Next i
            For i = 0 To 11 '24.7.10
                l = DaysPerMonth(i)
                ' Only months with more than 2 and a clear-sky ratio below 0.98 use the stochastic
                ' generator. Months with 2 or less become zero days, and clearer months are scaled
                ' from clear-sky days further below.
                If ghi(i) > 2 And kdm(i) < 0.98 Then '25.10.10 factor beteiligt
                    ' A very low ratio is raised, and ghi is rewritten to match, so the target
                    ' stays reachable. The floor is 0.1 rather than 0.02 when ghex exceeds 400.
                    If kdm(i) < 0.02 Then '25.10.10 und *
                        kdm(i) = 0.02 '25.10.10 und *
                        ghi(i) = 0.02 * gcsi(i) '25.10.10
                        If ghex(i) > 400 And kdm(i) < 0.1 Then
                            kdm(i) = 0.1 '11.7.11
                            ghi(i) = 0.1 * gcsi(i)
                        End If
                        ktm(i) = ghi(i) / ghex(i) '25.10.10
                    End If
                    If kdm(i) > 1.1 Then

                        kdm(i) = 1.1 '25.10.10 und *
                        ghi(i) = 1.1 * gcsi(i) '.9.8.13

                        If ghex(i) < 100 And kdm(i) > 0.9 Then  '.9.8.13
                            kdm(i) = 0.9  '.9.8.13
                            ghi(i) = 0.9 * gcsi(i)  '.9.8.13
                        End If
                        ktm(i) = ghi(i) / ghex(i) '25.10.10
                    End If

                    ' Row index from the monthly clear-sky ratio. For example, kdm 0.45 gives
                    ' Int(4.5)+1 = 5. Lines below keep it within 1..10.
                    ijnb = Int(10 * kdm(i)) + 1 '25.10.10
                    If kdm(i) <= 0 Then ijnb = 1 '25.10.10
                    If kdm(i) >= 1 Then ijnb = 10 '25.10.10
                    ' The daily clearness states are bins 0.1 wide starting at 0. The first day of
                    ' a month starts from December's ratio for January, and otherwise from the
                    ' last generated day of the previous month.
                    ktdst = 0.1
                    ktdmin = 0
                    If i = 0 Then '18.1.12
                        ktdmax_i = kdm(11) '18.1.12
                        '26.10.10
                        If ktdmax_i < 0.05 Then ktdmax_i = 0.05 '.9.8.13
                        If ktdmax_i > 1.1 Then ktdmax_i = 1.1 '.9.8.13
                        '26.10.10
                    Else
                        ktdmax_i = ktdmd '18.1.12
                    End If
                    ktdind = 0 '18.1.12
                    kds = 0
                    ML = 1
                    tkz = 0.01
                    ' Repeats whole months until the mean daily value kds/l is within ML of ghi,
                    ' or within the fraction tkz of it. For example, with ghi 300, l 30 and kds
                    ' 9150, the gap of 5 fails with ML 1 and tkz 0.01 but is accepted once ML is
                    ' 6.
                    While Not ((Math.Abs(kds / l - ghi(i)) <= ML) Or (Math.Abs(1.0 - kds / l / ghi(i)) <= tkz))
                        z = 0 '18.1.12
                        kds = 0 '18.1.12
                        For dofm = 0 To l - 1 '24.1.12
                            '*
                            dofy = dofm + tnr(i + 1, sy(i + 1))
                            ' aktueller Tag im Jahr
                            ktdmax(dofy) = 1.02
                            ' Each day's state m comes from the previous day's clamped clearness.
                            ' For example, ktd 0.47 gives Int(1+4.7) = 5, and m is capped at 10.
                            If dofm > 0 Then '18.1.12
                                If ktd(dofm - 1) > ktdmax(dofy) Then ktd(dofm - 1) = ktdmax(dofy)
                                If ktd(dofm - 1) < ktdmin Then ktd(dofm - 1) = ktdmin
                                m = Int(1 + (ktd(dofm - 1) - ktdmin) / ktdst)
                            Else '18.1.12
                                If ktdmax_i > ktdmax(dofy) Then ktdmax_i = ktdmax(dofy)
                                If ktdmax_i < ktdmin Then ktdmax_i = ktdmin
                                m = Int(1 + (ktdmax_i - ktdmin) / ktdst)
                            End If '18.1.12
                            If m > 10 Then m = 10
                            FileGet(Fr, dz, (ijnb - 1) * 10 + m) '26.5.09
                            ' In rows 1, 2 and 10, a row whose probabilities sum to less than 0.98
                            ' gets three adjacent states set to 0.333. The window is shifted so
                            ' that it stays within indices 0..9.
                            If ijnb < 3 Or ijnb = 10 Then
                                ktdsum = 0
                                For n = 0 To 9
                                    ktdsum = dz(n) + ktdsum
                                Next n
                                If ktdsum < 0.98 Then '7.8.11
                                    ktdstart_i = m - 2 '4.8.11
                                    ktdend_i = m - 1
                                    ktdmax_ide = m
                                    If ktdstart_i < 0 Then
                                        ktdstart_i = 0
                                        ktdend_i = 1
                                        ktdmax_ide = 2
                                    End If
                                    If ktdmax_ide > 9 Then
                                        ktdstart_i = 7
                                        ktdend_i = 8
                                        ktdmax_ide = 9
                                    End If
                                    dz(ktdstart_i) = 0.333
                                    dz(ktdend_i) = 0.333 '29.7.10 0.45  4.8.11 0.333
                                    dz(ktdmax_ide) = 0.333 '29.7.10 0.45  4.8.11 0.333
                                End If
                            End If
                            Ran = Rnd
                            n = -1
                            ktdsum = 0
                            ' Walks the cumulative probabilities until they reach the random
                            ' number. n ends at 9 at most, even if the row sums to less than Ran.
                            While Not (ktdsum >= Ran Or n >= 9)
                                n = n + 1
                                ktdsum = dz(n) + ktdsum
                            End While
                            If dz(n) > 0 Then
                                km2 = (ktdsum - Ran) / dz(n)
                            Else
                                km2 = 0
                            End If
                            ' Interpolates inside the chosen bin. For example, with n 3,
                            ' cumulative 0.6, Ran 0.5 and dz(3) 0.2, km2 is 0.5 and ktd is
                            ' 0.1*(4-0.5) = 0.35.
                            ktd(dofm) = ktdmin + ktdst * (n + 1 - km2)
                            If ktd(dofm) > ktdmax(dofy) Then ktd(dofm) = ktdmax(dofy)
                            ' A floor of 0.05 applies, and it also applies to any day whose
                            ' irradiance ktd*GHmaxDy would fall below 2.
                            If ktd(dofm) < 0.05 Or ktd(dofm) * GHmaxDy(dofy) < 2 Then ktd(dofm) = 0.05 ' 31.10.09 GHMax Dy und 19.9.08 Einheit 1/100 kcal
                            z = z + ktd(dofm) '30.7.10
                            kds = kds + ktd(dofm) * GHmaxDy(dofy) '6.10.09
                            '* '30.7.10
                        Next dofm
                        ' After the For loop dofm equals l, so this keeps the month's last day as
                        ' the starting state for the next month.
                        ktdmd = ktd(dofm - 1)
                        ' Every 250 passes the tolerances widen, ML through 1, 3, 6, 12 and 18,
                        ' and tkz through 0.01 up to 0.15. At pass 500 the row is moved one step
                        ' toward the target.
                        If ktdind > 1250 Then GoTo L4 '8.8.11 Ersatzlösung, kein Eintrag
                        If ktdind = 250 Then
                            ML = 3
                            tkz = 0.03 '8.8.11
                        End If
                        If ktdind = 500 Then '
                            ' Aufgrund der Zustandsverteilung wird ijnb vergrößert oder verkleinert
                            ' entsprechend soll die monatliche Summe erreicht werden
                            If kds / l - ghi(i) > 5 Then
                                ijnb = ijnb - 1 '5.8.11
                                If ijnb < 1 Then ijnb = 1
                            Else
                                ijnb = ijnb + 1 '5.8.11
                                If ijnb > 10 Then ijnb = 10
                            End If
                            ML = 6
                            tkz = 0.06
                        End If '.
                        If ktdind = 750 Then
                            ML = 12
                            tkz = 0.1 '
                        End If
                        If ktdind = 1000 Then
                            ML = 18 '8.8.11
                            tkz = 0.15 '6.10.11
                        End If
                        ktdind = ktdind + 1
                    End While

                    ' A widened tolerance means the result can differ from the request, so the
                    ' achieved mean replaces ghi and the annual mean is corrected. For example,
                    ' ghi(12) 200, old 300 and new 290 give (2400-300+290)/12 = 199.17.
                    If ML > 2 Then
                        ghkwh = ghi(12) * 12 - ghi(i) ' als Zwischenspeicher '.9.8.13
                        ghi(i) = kds / l '.9.8.13
                        ghi(12) = (ghkwh + ghi(i)) / 12 '.9.8.13
                    End If


                    For dofm = 0 To l - 1 '19.3.10 Reihenfolge der Tage vertauscht

                        '*
                        dofy = tnr(i + 1, sy(i + 1)) + dofm
                        ' ktdy is the day's value over extraterrestrial irradiance, so ghdm works
                        ' out to ktd*GHmaxDy.
                        If ghexdy(dofy) > 0 Then '8.8.11
                            ktdy(dofy) = ktd(dofm) * GHmaxDy(dofy) / ghexdy(dofy) '29.10.10
                            ghdm(dofy) = ktdy(dofy) * ghexdy(dofy)
                        Else
                            ktdy(dofy) = 0 '8.8.11
                            ghdm(dofy) = 0 '8.8.11
                        End If
                        '*
                    Next dofm
                ElseIf ghi(i) <= 2 Then '5.8.10
                    For dofm = 0 To l - 1 '17.11.08
                        dofy = tnr(i + 1, sy(i + 1)) + dofm
                        ktdy(dofy) = 0 '5.8.10
                        ghdm(dofy) = 0 '5.8.10
                    Next dofm
                Else
                    ' Clear months start from clear-sky days, which are then scaled toward ghi if
                    ' they miss it by more than 1 and more than 1%.
                    kds = 0 '16.2.11
                    For dofm = 0 To l - 1 '17.11.08
                        dofy = tnr(i + 1, sy(i + 1)) + dofm
                        If ghexdy(dofy) > 0 Then '27.10.10
                            ktdy(dofy) = GHmaxDy(dofy) / ghexdy(dofy) '27.10.10
                        Else
                            ktdy(dofy) = 0 '7.11.11
                        End If
                        ghdm(dofy) = ktdy(dofy) * ghexdy(dofy) ' '29.10.10
                        kds = kds + ghdm(dofy) '15.2.11
                    Next
                    '15.2.11
                    If (Math.Abs(kds / l - ghi(i)) > 1) And (Math.Abs(1.0 - kds / l / ghi(i)) > 0.01) Then '6.10.09 '18.8.13 auch .1
                        ghmsum = 0
                        For dofm = 0 To l - 1 '1.5.09 '17.11.08
                            dofy = tnr(i + 1, sy(i + 1)) + dofm
                            ' Dividing by the ratio of achieved to target mean rescales each day.
                            ' Days are capped at 1.1 times clear-sky, so the final ghi is
                            ' recomputed from the sum.
                            ktdy(dofy) = ktdy(dofy) / (kds / l / ghi(i)) '25.10.10
                            If ktdy(dofy) > GHmaxDy(dofy) / ghexdy(dofy) * 1.1 Then ktdy(dofy) = GHmaxDy(dofy) / ghexdy(dofy) * 1.1 '27.10.10 
                            ghdm(dofy) = ktdy(dofy) * ghexdy(dofy) '25.10.10 29.10.10
                            ghmsum = ghmsum + ghdm(dofy) '15.2.11
                        Next
                        ghkwh = ghi(12) * 12 - ghi(i) ' als Zwischenspeicher
                        ghi(i) = ghmsum / l '15.2.11
                        ghi(12) = (ghkwh + ghi(i)) / 12
                    End If
                    '15.2.11
                End If
            Next i
            FileClose(Fr)
            NotPossFlag = 0
        Catch e As Exception
            Dim errmsg = e.Message
            FileClose(Fr)
            Throw New Exception(errmsg)
        End Try
        Exit Sub '14.6.11
' Reached only from the non-convergence exit. Months already processed keep their written values.
L4:
        NotPossFlag = -1
        FileClose(Fr)
    End Sub

    ''' <summary>
    ''' For each day, scales the clear-sky hourly curve by the day's clear-sky ratio and applies
    ''' clamps. If the 24-hour mean then differs from ghdm by more than 2%, it rescales once and
    ''' stores the reachable mean back in ghdm. ghmpi collects monthly and annual mean hourly
    ''' values.
    ''' </summary>
    Sub KThGenSODA_mp_v2()
        Dim i, l, ez, ez2 As Short
        Dim I0look, ktdy_ghex, ghmsb, helpmp As Single
        ez = 0
        ez2 = 0

        For i = 0 To 11
            l = DaysPerMonth(i)
            If ghi(i) > 0 Then
                For dofm = 0 To l - 1 '17.11.08
                    dofy = dofm + tnr(i + 1, sy(i + 1)) ' own m !!!
                    I0look = I0(dofy)
                    If ghdm(dofy) > 0 Then
                        Declination(dofy) 'calculate delta i
                        ktdy_ghex = 0 '15.2.11
                        ' This is the unadjusted hour-11 value, used below to reshape the
                        ' afternoon or morning of selected days.
                        ghmsb = ghdm(dofy) * (Gcs(dofy, 11) / GHmaxDy(dofy)) '24.1.12 '18.8.13 auch .1
                        For hi = 0 To 23
                            ' Sonnenwinkel sets hs, sinhs and sunpart for this hour, after
                            ' Declination has prepared the day. Hours with hs at or below 0.01 are
                            ' zero.
                            Sonnenwinkel(hi, True) 'calculate sin hs --> hs
                            If hs > 0.01 Then '16.4.13
                                If GHmaxDy(dofy) > 0 Then
                                    ghmp(dofy, hi) = ghdm(dofy) * (Gcs(dofy, hi) / GHmaxDy(dofy))
                                Else
                                    ghmp(dofy, hi) = 0 '7.11.11
                                End If
                                '***************
                                If Math.Abs(IZZone - Fix(longitude / 15 + 0.5)) <= 3 Then '28.1.14
                                    If (dofy Mod 10) < 5 And ghdm(dofy) > 200 And ghdm(dofy) / GHmaxDy(dofy) > 0.6 And ghdm(dofy) / GHmaxDy(dofy) < 0.75 Then
                                        If hi < 11 Then
                                            ghmp(dofy, hi) = Gcs(dofy, hi)
                                        Else
                                            ' The factor reduces to 1.1 times ghdm/GHmaxDy. For
                                            ' example, a ratio of 0.7 sets the hours from 11
                                            ' onward to 0.77 of their proportional value, while
                                            ' earlier hours are full clear-sky.
                                            ghmp(dofy, hi) = 1.1 * (ghmsb / Gcs(dofy, 11)) * ghdm(dofy) * (Gcs(dofy, hi) / GHmaxDy(dofy)) '19.11.10  28.9.10
                                        End If
                                        If hi = 14 Then ez = ez + 1
                                    End If
                                    If (dofy Mod 10) > 4 And ghdm(dofy) < 80 And ghdm(dofy) / GHmaxDy(dofy) > 0.3 And ghdm(dofy) / GHmaxDy(dofy) < 0.45 Then
                                        If hi > 12 Then
                                            ghmp(dofy, hi) = Gcs(dofy, hi) * 0.9
                                        Else
                                            ' On dull days the hours before 13 are scaled by
                                            ' 1.1*ratio*Gcs(11)/Gcs(12), and the later hours
                                            ' become 0.9 of clear-sky.
                                            ghmp(dofy, hi) = 1.1 * (ghmsb / Gcs(dofy, 12)) * ghdm(dofy) * (Gcs(dofy, hi) / GHmaxDy(dofy)) '19.11.10  28.9.10
                                        End If
                                        If hi = 14 Then ez2 = ez2 + 1
                                    End If
                                End If
                                '***************
                                If (ghmp(dofy, hi)) < 0.02 * I0look * sinhs * sunpart Then ghmp(dofy, hi) = 0.02 * I0look * sinhs * sunpart '19.11.10
                                If ghmp(dofy, hi) < 0.08 * Gcs(dofy, hi) Then ghmp(dofy, hi) = 0.08 * Gcs(dofy, hi)
                                If ghmp(dofy, hi) > Gcs(dofy, hi) * 1.04 Then ghmp(dofy, hi) = Gcs(dofy, hi) * 1.04
                                If ghmp(dofy, hi) > I0look * sinhs * sunpart * 0.8 And hs < 0.1745 Then ghmp(dofy, hi) = I0look * sinhs * sunpart * 0.8 '18.8.13
                                ' g0h keeps the hour's extraterrestrial horizontal value, so the
                                ' rescale pass can reapply the 2% floor.
                                g0h(dofy, hi) = I0(dofy) * sinhs * sunpart
                            Else
                                ghmp(dofy, hi) = 0 '25.10.10
                                g0h(dofy, hi) = 0 '25.10.10
                            End If
                            ' ghmpi(i) is a running sum here. It is divided by l*24 at the month's
                            ' end.
                            ghmpi(i) = ghmpi(i) + ghmp(dofy, hi)
                            ktdy_ghex = ktdy_ghex + ghmp(dofy, hi)
                        Next hi
                        ktdy_ghex = ktdy_ghex / 24
                        ' A relative mismatch above 2% triggers one proportional rescale. The
                        ' month sum is corrected by removing each old hour and adding its new
                        ' value.
                        If Math.Abs((ktdy_ghex - ghdm(dofy)) / ghdm(dofy)) > 0.02 Then '18.8.13 4.1.10
                            helpmp = 0
                            For hi = 0 To 23
                                ghmpi(i) = ghmpi(i) - ghmp(dofy, hi)
                                ghmp(dofy, hi) = ghmp(dofy, hi) * (ghdm(dofy) / ktdy_ghex)
                                If (ghmp(dofy, hi)) < 0.02 * g0h(dofy, hi) Then ghmp(dofy, hi) = 0.02 * g0h(dofy, hi) '19.11.10
                                If ghmp(dofy, hi) > Gcs(dofy, hi) * 1.04 Then ghmp(dofy, hi) = Gcs(dofy, hi) * 1.04
                                If ghmp(dofy, hi) < 0.08 * Gcs(dofy, hi) Then ghmp(dofy, hi) = 0.08 * Gcs(dofy, hi)
                                ghmpi(i) = ghmpi(i) + ghmp(dofy, hi) '15.2.11
                                helpmp = helpmp + ghmp(dofy, hi)
                            Next hi
                            helpmp = helpmp / 24
                            ' The clamps can keep the rescaled hours from reaching the target
                            ' exactly, so ghdm takes the mean actually achieved.
                            ghdm(dofy) = helpmp
                        End If
                    Else
                        For hi = 0 To 23
                            ghmp(dofy, hi) = 0
                        Next hi
                    End If
                Next dofm
            Else
                For dofm = 0 To l - 1 '17.11.08
                    dofy = dofm + tnr(i + 1, sy(i + 1))
                    For hi = 0 To 23
                        ghmp(dofy, hi) = 0
                    Next hi
                Next dofm
                ghmpi(i) = 0
            End If
            ' Converts the month sum to a mean per hour. ghmpi(12) then averages the 12 monthly
            ' means with equal weight.
            ghmpi(i) = ghmpi(i) / (l * 24)
            ghmpi(12) += ghmpi(i)
        Next i
        ghmpi(12) /= 12
    End Sub


End Module
