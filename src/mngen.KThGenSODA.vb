

' Builds hourly global horizontal irradiance for each day of the year from daily and monthly
' means. KThGenSODA_mp spreads each day's mean ghdm over the hours in proportion to the clear-sky
' values Gcs, clamps the result, and rescales it toward the daily mean. It writes the hourly
' profile to ghmp and the monthly and annual means to ghmpi. KThGenSODA_hv_v2 treats ghmp as the
' expected hourly clearness, adds an autocorrelated random deviation, and repeats until the daily
' and monthly means match ghdm and ghi, writing Gh. Both rely on shared state: dofy, dofm and hi,
' plus hs, sinhs and sunpart, which are read after each Declination and Sonnenwinkel call.
' KThGenSODA_hv_v2 reads ghmp, so KThGenSODA_mp must run first.
Partial Module mngen

    'Version wie CSTG
    Sub KThGenSODA_mp()
        Dim m As Short, md As Short
        Dim M1 As Single, sumA As Single, _EG As Single
        ' Months run 0 to 11, and ghmpi(12) collects the annual figure.
        For m = 0 To 11
            md = DaysPerMonth(m) 'days per month

            ' Months with ghi(m) <= 0 take the Else branch, which sets every hour of the month and
            ' ghmpi(m) to zero.
            If ghi(m) > 0 Then 'there should be measurements or values 

                For dofm = 0 To md - 1 'Loop über tage im Monat

                    ' tnr(m + 1, sy(m + 1)) supplies the day-of-year offset of the month's first
                    ' day, so dofy indexes the yearly arrays.
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    'Add to Year
                    _EG = I0(dofy)
                    ' Days without a positive daily mean keep all 24 hours at zero.
                    If ghdm(dofy) > 0 Then
                        ' Called once per day, before the hourly Sonnenwinkel calls that read the
                        ' day's values.
                        Call Declination(dofy)

                        sumA = 0
                        For hi = 0 To 23
                            Call Sonnenwinkel(hi, True)
                            ' hs is compared with radians (0.1745 rad is about 10 degrees), so
                            ' only hours with the sun above the horizon get irradiance.
                            If hs > 0.01 Then
                                ' Shapes the hour like the clear-sky curve. Example: ghdm 200, Gcs
                                ' 600 and GHmaxDy 300 give 200 * 600 / 300 = 400.
                                ghmp(dofy, hi) = ghdm(dofy) * (Gcs(dofy, hi) / GHmaxDy(dofy))

                                ' Floor at 2 % of the extraterrestrial horizontal value.
                                If ghmp(dofy, hi) < 0.02 * _EG * sinhs * sunpart Then
                                    ghmp(dofy, hi) = 0.02 * _EG * sinhs * sunpart
                                End If

                                ' Ceiling at 104 % of clear sky.
                                If ghmp(dofy, hi) > Gcs(dofy, hi) * 1.04 Then
                                    ghmp(dofy, hi) = Gcs(dofy, hi) * 1.04
                                End If

                                ' Below about 10 degrees of elevation, the value is also capped at
                                ' 80 % of extraterrestrial.
                                If ghmp(dofy, hi) > _EG * sinhs * sunpart * 0.8 And hs < 0.1745 Then
                                    ghmp(dofy, hi) = _EG * sinhs * sunpart * 0.8
                                End If

                                ' g0h keeps the extraterrestrial horizontal irradiance for the
                                ' same hour.
                                g0h(dofy, hi) = I0(dofy) * sinhs * sunpart

                            Else
                                ghmp(dofy, hi) = 0
                                g0h(dofy, hi) = 0
                            End If

                            ' Summed here and divided by md * 24 after the day loop.
                            ghmpi(m) = ghmpi(m) + ghmp(dofy, hi)
                            sumA = sumA + ghmp(dofy, hi)
                        Next hi
                        ' The mean is taken over all 24 hours, so night zeros count.
                        sumA = sumA / 24

                        ' The clamps can shift the daily mean, so a single rescale is done when it
                        ' is more than 2 % off. Example: sumA 210 against ghdm 200 is 5 % off, so
                        ' each hour is multiplied by 200 / 210, about 0.952.
                        If Math.Abs((sumA - ghdm(dofy)) / ghdm(dofy)) > 0.02 Then
                            M1 = 0
                            For hi = 0 To 23
                                ' Recomputed because sinhs and sunpart still hold the values of
                                ' hour 23 from the first pass.
                                Call Sonnenwinkel(hi, True)
                                ' Removes the old hourly value from the monthly sum before the
                                ' rescaled one is added back.
                                ghmpi(m) = ghmpi(m) - ghmp(dofy, hi)
                                ghmp(dofy, hi) = ghmp(dofy, hi) * (ghdm(dofy) / sumA)
                                If ghmp(dofy, hi) < 0.02 * _EG * sinhs * sunpart Then ghmp(dofy, hi) = 0.02 * _EG * sinhs * sunpart
                                If ghmp(dofy, hi) > Gcs(dofy, hi) * 1.04 Then ghmp(dofy, hi) = Gcs(dofy, hi) * 1.04
                                ' This pass also applies a floor of 8 % of clear sky, which the
                                ' first pass does not.
                                If ghmp(dofy, hi) < 0.08 * Gcs(dofy, hi) Then ghmp(dofy, hi) = 0.08 * Gcs(dofy, hi)

                                ghmpi(m) = ghmpi(m) + ghmp(dofy, hi)
                                M1 = M1 + ghmp(dofy, hi)
                            Next hi
                            M1 = M1 / 24
                            ' After the clamps the mean can still differ from the input, so ghdm
                            ' is replaced by the mean actually reached.
                            ghdm(dofy) = M1
                        End If
                    Else
                        For hi = 0 To 23
                            ghmp(dofy, hi) = 0
                        Next hi
                    End If
                Next dofm
            Else
                For dofm = 0 To md - 1
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For hi = 0 To 23
                        ghmp(dofy, hi) = 0 'nur zur Sicherheit
                    Next hi
                Next dofm
                ghmpi(m) = 0
            End If 'within the meassured data times

            'Mittelung
            ghmpi(m) = ghmpi(m) / (md * 24)
            ' The annual value is the plain mean of the twelve monthly means, not weighted by the
            ' number of days.
            ghmpi(12) = ghmpi(12) + ghmpi(m)
        Next m
        ghmpi(12) = ghmpi(12) / 12
    End Sub


    'Normierte threshold values from NLP model with estimated data of EPW --------------
    '                                       phi2 = 0.32*EXP (-50*(kt-0.4) ** 2) + 0.002
    '                                       phi1 as usual for different clearness-indexclass
    'stetige Verteilung
    '--------------------------------------------------------------------------------
    Sub KThGenSODA_hv_v2()


        Dim GHIDc As Single, d As Single, h As Short, hg As Short, mguess As Single
        Dim GhsumTag As Single, GhmeanTag As Single, md As Short, Gcorr As Single
        Dim m As Short, dm As Short, rn As Single
        Dim sumA As Single, sumAKT As Single, myAn As Single, I0corr As Single, _EG As Single
        Dim a As Single, c As Single
        Dim kti As Short, u As Short, nhours As Short, hsun As Short
        Dim limit As Object, limG As Object


        '---Effective hours---
        Dim mean1 As Single       ' mean value of the hourly indices

        ' deltath holds the random deviation of each hour, and the value at h - 1 feeds the next
        ' hour.
        Dim deltath(24) As Single

        '---Greatest deviation---
        Dim auxGh As Single       ' auxiliary variable
        Dim minGh As Single       ' minimum hourly index
        Dim maxGh As Single       ' maximum hourly index
        Dim minGhtest As Single   ' deviation at the minimum
        Dim maxGhtest As Single   ' deviation at the maximum
        Dim minGht As Single      ' time minimum
        Dim maxGht As Single      ' time maximum

        ' kth ends up holding the final hourly clearness indices of each day of the current month.
        Dim kth(30, 23) As Single 'b values       day of month, hour
        Dim v(30, 23) As Single   'a values       day of month, hour
        Dim phistar(30) As Single 'day value of phi
        Dim auxGhp(23) As Single
        Dim deltahrand(13) As Single 'deltahrand(Index von phi1) 
        Dim deltathin(13) As Single
        Dim auxGht(31, 23) As Single
        Dim auxghpdm As Single


        ' A negative argument reseeds Rnd, so every run produces the same random sequence.
        auxGh = Rnd(-0.153)
        ' NotPossFlag is 0 on success and -1 when generation fails or throws.
        NotPossFlag = 0

        Dim MBE As Single
        MBE = 0
        Try

            For m = 0 To 11

                md = DaysPerMonth(m) 'days per month

                If ghi(m) > 2 Then 'there should be measurements or values 
                    sumA = 0
                    'loop for considering the lower part of unit square with changed transmission in the vicinity of zentith
                    'Höhere Sonne ---> Faktor Gh0/Gc0 über Gh0/gIg muss größer werden
                    'flache Sonne ---> Gh0/Gc0 soll über Gh0/gIg gleichbleibend sein, da sicher wolkig 

                    ktm(m) = ghi(m) / ghex(m)
                    ' Sorts ktm into classes. Example: ktm 0.5 gives Int(10 - 4.001) = 5, values
                    ' at or below 0.3 give 1, and values above 0.7 give 10.
                    kti = Int((20 * ktm(m)) - 4.001)
                    If ktm(m) <= 0.3 Then kti = 1
                    If ktm(m) > 0.7 Then kti = 10

                    myAn = 0 : u = 0
                    limit = 0.05
                    limG = 3
                    mguess = 0

                    ' Checked before each pass, so with u = 0 at least one pass runs. The loop
                    ' stops when the monthly ratio myAn is within limit of 1 or the monthly mean
                    ' is within limG of ghi.
                    Do Until (Math.Abs(1 - myAn) < limit Or Math.Abs(sumA / md - ghi(m)) < limG) And u > 0


                        sumA = 0
                        For dofm = 0 To md - 1 'Loop for over days of month

                            dofy = dofm + tnr(m + 1, sy(m + 1))

                            If ktdy(dofy) > 0 Then

                                _EG = I0(dofy) 'Extraterrestrisch
                                Call Declination(dofy)
                                ' a is the hour-to-hour autocorrelation derived from the daily
                                ' clearness. Example: ktdy 0.5 gives 0.148 + 1.178 - 1.299 + 0.470
                                ' = 0.497.
                                a = 0.148 + (2.356 * ktdy(dofy)) - (5.195 * ktdy(dofy) ^ 2) + (3.758 * ktdy(dofy) ^ 3)
                                If a > 0.999 Then a = 0.999
                                ' Scaling the innovation by c = sqrt(1 - a²) keeps the spread of
                                ' the AR(1) series equal to phistar whatever a is. For a = 0.497,
                                ' c is about 0.868.
                                c = Math.Sqrt(1 - a ^ 2)
                                ' phistar peaks at 0.322 for ktdy 0.4 and falls to about 0.0056 at
                                ' ktdy 0.7, so clear days get little noise.
                                phistar(dofm) = 0.32 * Math.Exp(-50 * (ktdy(dofy) - 0.4) ^ 2) + 0.002

                                For hi = 0 To 23
                                    Call Sonnenwinkel(hi, True)
                                    If hs > 0.01 Then
                                        ' v is the expected clearness index, derived from the ghmp
                                        ' profile.
                                        v(dofm, hi) = ghmp(dofy, hi) / (_EG * sinhs)
                                        'Atmosphäre
                                        auxGht(dofm, hi) = Gcs(dofy, hi) / (_EG * sinhs * sunpart)
                                    Else
                                        v(dofm, hi) = 0
                                        auxGht(dofm, hi) = 0
                                    End If
                                Next hi

                                hg = 0
                                nhours = 1
                                ' Regenerates the random hours of the day until its mean matches
                                ' ghdm closely enough.
                                Do
                                    mean1 = 0
                                    nhours = 0
                                    auxghpdm = 0
                                    hsun = 0
                                    minGh = 2
                                    maxGh = -1
                                    For h = 0 To 23
                                        Call Sonnenwinkel(h, True)
                                        If hs > 0.01 And auxGht(dofm, h) > 0 Then
                                            hsun = hsun + 1
                                            auxGhp(h) = -0.11
                                            rn = Rnd()
                                            ' (rn^0.135 - (1 - rn)^0.135) / 0.1975 approximates a
                                            ' standard normal quantile of rn, so d has zero
                                            ' median. Example: rn = 0.5 gives d = 0.
                                            d = phistar(dofm) * c * (rn ^ 0.135 - (1 - rn) ^ 0.135) / 0.1975
                                            ' The first sunlit hour has no predecessor, so it
                                            ' takes d alone. Later hours add a times the previous
                                            ' deviation.
                                            If hsun > 1 Then
                                                deltath(h) = a * deltath(h - 1) + d
                                            Else
                                                deltath(h) = d
                                            End If
                                            auxGhp(h) = deltath(h) + v(dofm, h)
                                            nhours = nhours + 1
                                            mean1 = mean1 + auxGhp(h)
                                            ' Keeps the hour and the deviation of the lowest and
                                            ' highest index, which the correction below needs.
                                            If auxGhp(h) < minGh Then
                                                minGh = auxGhp(h)
                                                minGhtest = deltath(h)
                                                minGht = h
                                            End If
                                            If auxGhp(h) > maxGh Then
                                                maxGh = auxGhp(h)
                                                maxGhtest = deltath(h)
                                                maxGht = h
                                            End If
                                            auxghpdm = auxghpdm + auxGhp(h) * _EG * sinhs * sunpart
                                        Else
                                            auxGhp(h) = 0
                                            deltath(h) = 0
                                            ' Night hours also clear Gcs and gdif in the shared
                                            ' arrays.
                                            Gcs(dofy, h) = 0
                                            gdif(dofy, h) = 0
                                        End If
                                        kth(dofm, h) = auxGhp(h)
                                    Next h

                                    ' When an index leaves the range 0.05 to 0.8, all deviations
                                    ' are scaled by Gcorr. Gcorr is chosen so the extreme hour
                                    ' lands on 0.08 or 1.1 times clear sky, and the maximum case
                                    ' overrides the minimum. Example: auxGht 0.75, v 0.6 and
                                    ' maxGhtest 0.4 give (0.825 - 0.6) / 0.4 = 0.5625.
                                    If minGh < 0.05 Or maxGh > 0.8 Then
                                        auxghpdm = 0
                                        Gcorr = 1
                                        If minGh < 0.05 And minGhtest < 0 Then
                                            If 0.08 * auxGht(dofm, minGht) - v(dofm, minGht) < 0 Then Gcorr = Math.Abs((0.08 * auxGht(dofm, minGht) - v(dofm, minGht)) / minGhtest)
                                        End If
                                        If maxGh > 0.8 And maxGhtest > 0 Then
                                            If 1.1 * auxGht(dofm, maxGht) - v(dofm, maxGht) > 0 Then Gcorr = Math.Abs((1.1 * auxGht(dofm, maxGht) - v(dofm, maxGht)) / maxGhtest)
                                        End If
                                        ' Gcorr is not allowed to fall below 0.1.
                                        If Gcorr < 0.1 Then Gcorr = 0.1
                                        For h = 0 To 23
                                            Call Sonnenwinkel(h, True)
                                            If hs > 0 Then
                                                auxGhp(h) = deltath(h) * Gcorr + v(dofm, h)
                                                ' Each index is then clamped to 8 % to 110 % of the
                                                ' clear-sky index.
                                                If auxGhp(h) < 0.08 * auxGht(dofm, h) Then auxGhp(h) = 0.08 * auxGht(dofm, h)
                                                If auxGhp(h) > auxGht(dofm, h) * 1.1 Then auxGhp(h) = auxGht(dofm, h) * 1.1
                                                kth(dofm, h) = auxGhp(h)
                                                auxghpdm = auxghpdm + auxGhp(h) * _EG * sinhs * sunpart
                                            End If
                                        Next h
                                    End If
                                    hg = hg + 1
                                    ' The daily sum becomes a 24-hour mean, comparable with ghdm.
                                    auxghpdm = auxghpdm / 24
                                Loop Until Math.Abs(auxghpdm / ghdm(dofy) - 1) < 0.05 Or Math.Abs(auxghpdm - ghdm(dofy)) < 1 Or _
                                    hg > MAXREP And auxghpdm / GHmaxDy(dofy) <= 1.05 And auxghpdm / GHmaxDy(dofy) > 0.02 And (Math.Abs(auxghpdm / ghdm(dofy) - 1) < 0.1 Or Math.Abs(auxghpdm - ghdm(dofy)) < 2) Or _
                                    (hg > 100 And auxghpdm / GHmaxDy(dofy) <= 1.05 And auxghpdm / GHmaxDy(dofy) >= 0.02 And (Math.Abs(auxghpdm / ghdm(dofy) - 1) < 0.2 Or Math.Abs(auxghpdm - ghdm(dofy)) < 3)) Or hg > 1200

                                ' A remaining gap of more than 2 % is closed by scaling every kth
                                ' in proportion, and the daily mean is recomputed from the scaled
                                ' values.
                                If Math.Abs((auxghpdm - ghdm(dofy)) / ghdm(dofy)) > 0.02 Then
                                    GhmeanTag = 0
                                    For hi = 0 To 23
                                        Call Sonnenwinkel(hi, True)
                                        kth(dofm, hi) = kth(dofm, hi) * (ghdm(dofy) / auxghpdm)
                                        If hs > 0 Then GhmeanTag = GhmeanTag + kth(dofm, hi) * _EG * sinhs * sunpart
                                    Next hi
                                    GhmeanTag = GhmeanTag / 24
                                    auxghpdm = GhmeanTag
                                End If
                                mguess = GHIDc
                                ' sumA accumulates the daily means of the month for the check
                                ' against ghi.
                                sumA = sumA + auxghpdm
                            Else
                                For hi = 0 To 23
                                    Gh(dofy, hi) = 0
                                    kth(dofm, hi) = 0
                                Next hi
                            End If
                        Next dofm
                        ' Example: sumA 6200 over 31 days with ghi 210 gives 6200 / 6510, about
                        ' 0.952.
                        myAn = sumA / (md * ghi(m))

                        ' After 100 passes the tolerances are loosened. After 200 passes the month
                        ' is given up through ResetToZero.
                        If u > 100 Then
                            limit = 0.1
                            limG = 5
                            If u > 200 Then
                                GoTo ResetToZero
                            End If
                        End If

                        u = u + 1
                    Loop

                    MBE = MBE + myAn


                    'monthly mean
                    sumAKT = 0
                    For dofm = 0 To md - 1
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        If ktdy(dofy) > 0 Then
                            Call Declination(dofy)
                            GhsumTag = 0
                            If myAn > 0 Then
                                ' Dividing by myAn scales every hour by 1 / myAn, pulling the
                                ' monthly mean toward ghi. Example: myAn 0.952 raises the values
                                ' by about 5 %.
                                I0corr = I0(dofy) / myAn
                            Else
                                I0corr = I0(dofy)
                            End If
                            For h = 0 To 23
                                Call Sonnenwinkel(h, True)
                                If sinhs > 0 Then

                                    Gh(dofy, h) = I0corr * sinhs * kth(dofm, h) * sunpart


                                    ' The clear-sky cap depends on how close the day is to clear
                                    ' sky. A ratio above 0.9 caps at 104 %, above 0.75 at 107 %,
                                    ' and otherwise at 110 %.
                                    If ktdy(dofy) * ghexdy(dofy) / GHmaxDy(dofy) > 0.9 Then
                                        If Gh(dofy, h) > 1.04 * Gcs(dofy, h) Then
                                            Gh(dofy, h) = 1.04 * Gcs(dofy, h)
                                        End If
                                    ElseIf ktdy(dofy) * ghexdy(dofy) / GHmaxDy(dofy) > 0.75 Then
                                        If Gh(dofy, h) > 1.07 * Gcs(dofy, h) Then
                                            Gh(dofy, h) = 1.07 * Gcs(dofy, h)
                                        End If
                                    Else
                                        If Gh(dofy, h) > 1.1 * Gcs(dofy, h) Then
                                            Gh(dofy, h) = 1.1 * Gcs(dofy, h)
                                        End If
                                    End If

                                    ' No hour may exceed 99 % of the extraterrestrial horizontal
                                    ' value.
                                    If Gh(dofy, h) > I0(dofy) * sinhs * 0.99 Then
                                        Gh(dofy, h) = I0(dofy) * sinhs * 0.99
                                    End If
                                Else
                                    Gh(dofy, h) = 0
                                End If


                                GhsumTag = GhsumTag + Gh(dofy, h)

                                ' td is overwritten only when imp_td is False and the value is
                                ' above -100, so other values are kept. dh is always reset.
                                If Not imp_td And td(dofy, h) > -100 Then td(dofy, h) = -999

                                dh(dofy, h) = -999

                            Next h
                            ' ghdm takes the daily mean after the caps, so it can differ from the
                            ' input.
                            ghdm(dofy) = GhsumTag / 24
                            sumAKT = (GhsumTag / 24) + sumAKT
                        Else
                            For h = 0 To 23
                            Next h
                        End If
                    Next dofm
                Else
                    ' Months with ghi(m) <= 2 get zero Gh, ghdm and ktdy for every day.
                    sumAKT = 0
                    For dofm = 0 To md - 1
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        For h = 0 To 23
                            Gh(dofy, h) = 0
                            If Not imp_td And td(dofy, h) > -100 Then td(dofy, h) = -999

                            dh(dofy, h) = -999
                        Next h
                        ghdm(dofy) = 0
                        ktdy(dofy) = 0
                    Next dofm
                End If
            Next m
            NotPossFlag = 0
            Exit Sub

' Reached after 200 monthly passes. It clears Gh for days 0 to dofy - 1 and marks failure.
ResetToZero:
            For dm = 0 To dofy - 1
                For hi = 0 To 23
                    Gh(dm, hi) = 0
                Next hi
            Next

            NotPossFlag = -1
        Catch ex As Exception
            ' Applies the same clearing and flag as ResetToZero, then rethrows a new Exception
            ' that carries only the original message text.
            Dim msg = ex.Message
            For dm = 0 To dofy - 1
                For hi = 0 To 23
                    Gh(dm, hi) = 0
                Next hi
            Next
            NotPossFlag = -1
            Throw New Exception(msg)
        End Try

    End Sub
End Module
