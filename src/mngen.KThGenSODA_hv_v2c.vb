' Builds a year of synthetic hourly global horizontal irradiance in the shared Gh array from
' monthly means ghi and daily means ghdm, one month at a time. Each day is a mean hourly clearness
' profile plus a first-order autoregressive random deviation, pushed into clear-sky-based bounds
' and rescaled toward its daily mean. Whole months are regenerated until their total matches the
' monthly target. The code reads the shared hs, sinhs and sunpart right after calling Sonnenwinkel
' for an hour, and calls Declination for a day before visiting its hours, so those calls must stay
' ahead of the reads. If a month cannot converge or an exception occurs, Gh is zeroed for the
' processed days and NotPossFlag is set to -1.
Imports System.Math
Imports MN8.Shared

Partial Module mngen

    ' Maximum repetitions of generation steps until convergence criterion
    Private Const MAXREP As Integer = 10

    Public Sub KThGenSODA_hv_v2c()

        Dim Etm, Landsa, SummeGh, cfa, cfez, sngFakt As Single
        Dim sngTauz, sngDev, sngInaequ As Single
        Dim i, ds, Ds3, Ds4, bc, Sumfakt, ktz, sunHours, di As Short
        ' Per-day arrays are indexed by day of month (0 to 30) and hour (0 to 23); sngADiff and
        ' sngCloudNess hold the hours of one day only.
        Dim sngADiff(24), GCorr(30, 23), GCorrNew(31, 23), sngVK(30), GhiTmp(30, 23) As Single
        Dim sngVZB(13), sngVZC(13) As Single
        Dim hl As Single

        Dim SummGh, g2, gz, GesMonKt As Single

        Dim etatd, etahd As Single

        Dim minGH, maxGH As Single
        Dim codVK As Single
        Dim codtmax As Single
        Dim codhmax, codhmin As Single
        Dim limRel, limAbs As Object

        Dim sngCloudNess(23) As Single
        Dim sumCloudiness As Single
        Dim dtemp As Single

        ' A negative argument reseeds Rnd, so each run replays the same random sequence and the
        ' output is reproducible.
        hl = Rnd(-0.153)
        NotPossFlag = 0
        GesMonKt = 0

        Try
            For ktz = 0 To 11

                Ds3 = DaysPerMonth(ktz)

                If ghi(ktz) > 2 Then
                    SummeGh = 0

                    ' Monthly clearness index: the mean over its extraterrestrial counterpart.
                    ktm(ktz) = ghi(ktz) / ghex(ktz)
                    ds = CShort(Int((20 * ktm(ktz)) - 4.001))
                    If ktm(ktz) <= 0.3 Then ds = 1
                    If ktm(ktz) > 0.7 Then ds = 10

                    gz = 0
                    bc = 0
                    limRel = 0.05
                    limAbs = 3
                    sngInaequ = 0

                    ' The bc > 0 term forces at least one full pass. Each pass redraws every day
                    ' with fresh random numbers until the generated monthly mean is within limRel
                    ' relative or limAbs absolute of ghi(ktz).
                    Do Until (Abs(1 - gz) < limRel Or Abs(SummeGh / Ds3 - ghi(ktz)) < limAbs) And bc > 0
                        SummeGh = 0
                        For dofm = 0 To Ds3 - 1
                            ' dofy is the year-wide day index used by all per-day arrays: the day
                            ' of month plus an offset looked up in tnr.
                            dofy = dofm + tnr(ktz + 1, sy(ktz + 1))
                            If ktdy(dofy) > 0 Then
                                Etm = I0(dofy)

                                Declination(dofy)

                                ' Lag-one autocorrelation as a cubic in daily clearness, capped
                                ' below 1 so etahd = sqrt(1 - etatd^2) stays real. This pairing
                                ' keeps the AR(1) series near unit variance. For kt = 0.5: 0.148 +
                                ' 1.178 - 1.299 + 0.470 = 0.497, and etahd is about 0.868.
                                etatd = 0.148 + (2.356 * ktdy(dofy)) - (5.195 * Pow(ktdy(dofy), 2)) + (3.758 * Pow(ktdy(dofy), 3))
                                If etatd > 0.999 Then etatd = 0.999
                                etahd = Sqrt(1 - Pow(etatd, 2))

                                ' Amplitude of the random part. It peaks at 0.322 for kt = 0.4 and
                                ' falls off on both sides, to about 0.045 at kt = 0.6.
                                sngVK(dofm) = CSng(0.32 * Exp(-50 * Pow(ktdy(dofy) - 0.4, 2)) + 0.002)

                                hi = 0

                                Do While hi <= 23
                                    Sonnenwinkel(hi, True)
                                    If hs > 0.01 Then
                                        ' GCorr is the mean hourly clearness and GCorrNew the
                                        ' clear-sky clearness that bounds it. Hours with the sun
                                        ' at or below 0.01 get zero in both, which marks them as
                                        ' dark later.
                                        GCorr(dofm, hi) = ghmp(dofy, hi) / (Etm * sinhs)
                                        GCorrNew(dofm, hi) = Gcs(dofy, hi) / (Etm * sinhs * sunpart)
                                    Else
                                        GCorr(dofm, hi) = 0
                                        GCorrNew(dofm, hi) = 0
                                    End If
                                    hi += 1
                                Loop

                                Ds4 = 0
                                Sumfakt = 1
                                Do
                                    sumCloudiness = 0
                                    Sumfakt = 0
                                    cfa = 0
                                    sunHours = 0
                                    ' Start values of 2 and -1 let the first sunlit hour set both.
                                    ' On a day with no sunlit hour they never trigger the
                                    ' rescaling below.
                                    minGH = 2
                                    maxGH = -1

                                    For di = 0 To 23
                                        'generating cloudness factors
                                        Sonnenwinkel(di, True)
                                        ' Only hours with the sun up and a positive clear-sky
                                        ' bound get a random value. Other hours are zeroed,
                                        ' including their Gcs and gdif entries.
                                        If hs > 0.01 And GCorrNew(dofm, di) > 0 Then
                                            sunHours = sunHours + 1
                                            sngCloudNess(di) = -0.11
                                            dtemp = Rnd()

                                            ' (u^0.135 - (1-u)^0.135)/0.1975 is a common
                                            ' approximation of the inverse normal, turning the
                                            ' uniform draw into a roughly standard normal deviate;
                                            ' u = 0.5 gives 0.
                                            sngDev = etahd * (Pow(dtemp, 0.135) - Pow((1 - dtemp), 0.135)) / 0.1975
                                            ' The first sunlit hour starts the series. Later hours
                                            ' carry etatd times the previous hour's deviation
                                            ' forward, so consecutive hours stay correlated.
                                            If sunHours > 1 Then
                                                sngADiff(di) = etatd * sngADiff(di - 1) + sngDev
                                            Else
                                                sngADiff(di) = sngDev
                                            End If

                                            sngCloudNess(di) = sngVK(dofm) * sngADiff(di) + GCorr(dofm, di)
                                            Sumfakt = Sumfakt + 1
                                            sumCloudiness = sumCloudiness + sngCloudNess(di)
                                            ' minGH ends as the smallest hourly value, with its
                                            ' random part codVK and hour codhmin; maxGH as the
                                            ' largest, with codtmax and codhmax.
                                            If sngCloudNess(di) < minGH Then minGH = sngCloudNess(di) : codVK = sngADiff(di) : codhmin = di
                                            If sngCloudNess(di) > maxGH Then maxGH = sngCloudNess(di) : codtmax = sngADiff(di) : codhmax = di

                                            ' cfa sums hourly irradiance: clearness times
                                            ' extraterrestrial horizontal times sunpart. It is
                                            ' divided by 24 after the hours, giving a daily mean
                                            ' comparable with ghdm.
                                            cfa = cfa + sngCloudNess(di) * Etm * sinhs * sunpart
                                        Else
                                            sngCloudNess(di) = 0
                                            sngADiff(di) = 0
                                            Gcs(dofy, di) = 0
                                            gdif(dofy, di) = 0
                                        End If

                                        'Writing cloudness
                                        GhiTmp(dofm, di) = sngCloudNess(di)
                                    Next di

                                    ' If any hour falls below 0.05 or above 0.8 clearness, all
                                    ' deviations are rescaled by one factor cfez, and the hours
                                    ' are recomputed and clamped.
                                    If minGH < 0.05 Or maxGH > 0.8 Then

                                        'loop cloudness integral is enforced
                                        cfa = 0
                                        cfez = 1

                                        ' Chooses cfez so the lowest hour lands exactly on 0.08
                                        ' times its clear-sky clearness. This applies only when
                                        ' that hour's deviation is negative and its mean lies
                                        ' above that floor.
                                        If minGH < 0.05 And codVK < 0 Then
                                            If 0.08 * GCorrNew(dofm, CInt(codhmin)) - GCorr(dofm, CInt(codhmin)) < 0 Then
                                                cfez = CSng(Abs(0.08 * GCorrNew(dofm, CInt(codhmin)) - GCorr(dofm, CInt(codhmin))) / Abs(codVK))
                                            End If
                                        End If

                                        ' Likewise pulls the highest hour onto 1.1 times its
                                        ' clear-sky clearness; if both cases apply, this factor
                                        ' overwrites the floor one. Example: GCorr 0.6, GCorrNew
                                        ' 0.7 and codtmax 0.5 give cfez = (0.77 - 0.6) / 0.5 =
                                        ' 0.34.
                                        If maxGH > 0.8 And codtmax > 0 Then
                                            If 1.1 * GCorrNew(dofm, CInt(codhmax)) - GCorr(dofm, CInt(codhmax)) > 0 Then
                                                cfez = CSng(Abs(1.1 * GCorrNew(dofm, CInt(codhmax)) - GCorr(dofm, CInt(codhmax))) / codtmax)
                                            End If
                                        End If

                                        ' The floor keeps at least a tenth of the random
                                        ' variation.
                                        If cfez < 0.1 Then cfez = 0.1

                                        For di = 0 To 23
                                            Sonnenwinkel(di, True)
                                            If hs > 0 Then
                                                ' This pass tests hs > 0 rather than 0.01. Hours in
                                                ' between have zero deviation and zero bounds, so
                                                ' they come out 0. The clamp keeps every hour within
                                                ' 8% to 110% of its clear-sky clearness.
                                                sngCloudNess(di) = sngADiff(di) * cfez + GCorr(dofm, di)
                                                If sngCloudNess(di) < (0.08 * GCorrNew(dofm, di)) Then sngCloudNess(di) = CSng(0.08 * GCorrNew(dofm, di))
                                                If sngCloudNess(di) > (GCorrNew(dofm, di) * 1.1) Then sngCloudNess(di) = CSng(GCorrNew(dofm, di) * 1.1)
                                                GhiTmp(dofm, di) = sngCloudNess(di)
                                                cfa = cfa + sngCloudNess(di) * Etm * sinhs * sunpart
                                            End If
                                        Next di
                                    End If

                                    Ds4 = Ds4 + 1
                                    ' And binds tighter than Or, so the day loop ends in any of
                                    ' four cases. At any pass, the mean is within 5% or within 3
                                    ' of ghdm. After 10 passes, it is within 10% or 2, with cfa
                                    ' between 2% and 105% of GHmaxDy. After 100 passes, it is
                                    ' within 20% with that ratio. After 1200 passes, the loop ends
                                    ' unconditionally.
                                    cfa = cfa / 24
                                Loop Until Abs(cfa / ghdm(dofy) - 1) < 0.05 Or Abs(cfa - ghdm(dofy)) < 1 Or Ds4 > MAXREP And cfa / GHmaxDy(dofy) <= 1.05 And cfa / GHmaxDy(dofy) > 0.02 And (Abs(cfa / ghdm(dofy) - 1) < 0.1 Or Abs(cfa - ghdm(dofy)) < 2) Or (Ds4 > 100 And cfa / GHmaxDy(dofy) <= 1.05 And cfa / GHmaxDy(dofy) >= 0.02 And Abs(cfa / ghdm(dofy) - 1) < 0.2 Or Abs(cfa - ghdm(dofy)) < 3 Or Ds4 > 1200)

                                ' A day still more than 2% off has all 24 hours scaled by
                                ' ghdm/cfa, and cfa is recomputed from the scaled hours. For
                                ' example, ghdm 200 and cfa 180 scale by about 1.11.
                                If Abs((cfa - ghdm(dofy)) / ghdm(dofy)) > 0.02 Then
                                    sngFakt = 0
                                    hi = 0
                                    Do While hi <= 23
                                        Sonnenwinkel(hi, True)
                                        GhiTmp(dofm, hi) = GhiTmp(dofm, hi) * (ghdm(dofy) / cfa)
                                        If hs > 0 Then sngFakt = sngFakt + GhiTmp(dofm, hi) * Etm * sinhs * sunpart
                                        hi = hi + 1
                                    Loop
                                    sngFakt = sngFakt / 24
                                    cfa = sngFakt
                                End If

                                sngInaequ = sngTauz
                                SummeGh = SummeGh + cfa
                            Else
                                hi = 0
                                Do While hi <= 23
                                    Gh(dofy, hi) = 0
                                    GhiTmp(dofm, hi) = 0
                                    hi = hi + 1
                                Loop
                            End If
                        Next dofm 'days in month
                        ' Ratio of generated to target monthly total. For example, 30 days summing
                        ' to 4650 against ghi 150 give gz = 1.033, inside the 0.05 limit.
                        gz = SummeGh / (Ds3 * ghi(ktz))

                        ' After 100 passes the tolerances widen to 10% and 5. After more than 200
                        ' passes the month is abandoned through leave.
                        If bc > 100 Then
                            limRel = 0.1
                            limAbs = 5
                            If bc > 200 Then GoTo leave
                        End If

                        bc += 1
                    Loop

                    GesMonKt = GesMonKt + gz
                    SummGh = 0
                    For dofm = 0 To Ds3 - 1
                        dofy = dofm + tnr(ktz + 1, sy(ktz + 1))
                        If ktdy(dofy) > 0 Then
                            Declination(dofy)
                            Landsa = 0
                            If gz > 0 Then
                                ' Dividing by gz removes the remaining monthly bias; gz = 1.033
                                ' lowers every hour by about 3.2%. A non-positive gz leaves I0
                                ' unscaled.
                                g2 = I0(dofy) / gz
                            Else
                                g2 = I0(dofy)
                            End If
                            For di = 0 To 23
                                Sonnenwinkel(di, True)
                                If sinhs > 0 Then
                                    Gh(dofy, di) = g2 * sinhs * GhiTmp(dofm, di) * sunpart
                                    ' How far an hour may exceed Gcs depends on the day's
                                    ' clearness relative to its maximum: above 0.9 allows 4%,
                                    ' above 0.75 allows 7%, otherwise 10%.
                                    If ktdy(dofy) * ghexdy(dofy) / GHmaxDy(dofy) > 0.9 Then
                                        If Gh(dofy, di) > Gcs(dofy, di) * 1.04 Then Gh(dofy, di) = CSng(Gcs(dofy, di) * 1.04)
                                    ElseIf ktdy(dofy) * ghexdy(dofy) / GHmaxDy(dofy) > 0.75 Then
                                        If Gh(dofy, di) > Gcs(dofy, di) * 1.07 Then Gh(dofy, di) = CSng(Gcs(dofy, di) * 1.07)
                                    Else
                                        If Gh(dofy, di) > Gcs(dofy, di) * 1.1 Then Gh(dofy, di) = CSng(Gcs(dofy, di) * 1.1)
                                    End If
                                    ' This final cap, applied after the clear-sky cap, keeps each
                                    ' hour below 99% of the extraterrestrial horizontal value.
                                    If Gh(dofy, di) > I0(dofy) * sinhs * 0.99 Then Gh(dofy, di) = I0(dofy) * sinhs * 0.99
                                Else
                                    Gh(dofy, di) = 0
                                End If
                                Landsa = Landsa + Gh(dofy, di)
                                ' Unless td was imported, entries above -100 are reset to the -999
                                ' marker; every dh entry is reset too.
                                If imp_td = False And td(dofy, di) > -100 Then td(dofy, di) = -999
                                dh(dofy, di) = -999
                            Next di
                            ' ghdm is overwritten with the day's final mean, so after the call it
                            ' matches Gh rather than the input target.
                            ghdm(dofy) = Landsa / 24
                            SummGh = Landsa / 24 + SummGh

                        Else
                            For di = 0 To 23
                                Gh(dofy, di) = 0
                            Next di

                        End If
                    Next dofm
                Else
                    ' Months with ghi at or below 2 get no irradiance, and their ghdm and ktdy are
                    ' set to 0.
                    SummGh = 0
                    For dofm = 0 To Ds3 - 1
                        dofy = dofm + tnr(ktz + 1, sy(ktz + 1))
                        For di = 0 To 23
                            Gh(dofy, di) = 0
                            If imp_td = False And td(dofy, di) > -100 Then td(dofy, di) = -999
                            dh(dofy, di) = -999
                        Next di
                        ghdm(dofy) = 0
                        ktdy(dofy) = 0
                    Next dofm
                End If

            Next ktz
            NotPossFlag = 0
            Exit Sub

leave:
            ' dofy still holds the day last reached, and Gh is cleared for every day index below
            ' it.
            For i = 0 To dofy - 1
                For hi = 0 To 23
                    Gh(i, hi) = 0
                Next hi
            Next i
            NotPossFlag = -1

        Catch ex As Exception
            Dim exMes As String = ex.Message
            For i = 0 To dofy - 1
                For hi = 0 To 23
                    Gh(i, hi) = 0
                Next hi
            Next i
            NotPossFlag = -1

            ' Rethrows as a plain Exception carrying only the original message, after Gh and
            ' NotPossFlag are reset as in leave.
            Throw New Exception(exMes)

        End Try

    End Sub


End Module
