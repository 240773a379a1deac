' Turns hourly global horizontal irradiance into minute values for every day of the year and
' accumulates monthly and annual minute means. For each sunlit hour, a clear-sky-index level and a
' variability are derived from the hour and its neighbours. The level and variability shape a
' two-component beta mixture, and 60 quantiles of that mixture are drawn from it. The quantiles
' are ordered by an autocorrelated noise series plus an in-hour trend, scaled by clear-sky
' irradiance, and rescaled toward the hourly value. The work runs through shared module state:
' Sonnenwinkel must be called before sinhs is read, and ghmi collects the minute results.
Imports System.Math
Imports MN8.Shared
Partial Module mngen
    Public Sub ktmin_gen3()
        Dim i As Short, j As Short, jh As Short
        Dim zdx As Single
        Dim ktl As Single
        Dim zms2 As Single
        Dim rnv As Single
        Dim zid As Single
        Dim zim As Single
        Dim adiff As Single
        Dim zio As Single
        Dim zinv As Single
        Dim trd As Single
        Dim smp As Single
        Dim df As Single, dg As Single
        ' The 60-element arrays hold one value per minute of the current hour, indexed 0 to 59.
        Dim zms(59) As Single
        Dim zkt(59) As Single
        Dim zms1(59) As Single
        Dim ztx(59) As Single
        Dim ztms(59) As Single
        Dim ztm(59) As Single
        Dim ws As Long
        Dim wgm As Single, wsh As Single, sn As Single, v1 As Single, v2 As Single
        Dim mu As Single, mu1 As Single, mu2 As Single, wt As Single
        Dim a1 As Single, b1 As Single, c1 As Single, a2 As Single, b2 As Single, c2 As Single
        Dim dstep As Single, cdf As Single, zie As Single
        Dim py(59) As Short, pz(59) As Short
        ' Four 8 by 8 tables read from the data file; only delta is read further down, where it
        ' sets the per-hour upper bound gax.
        Dim dfaus(8, 8) As Single, dffs(8, 8) As Single, dgfs(8, 8) As Single, delta(8, 8) As Single
        Dim kmax As Single, kmin As Single, dp As Single, zta As Single, rq As Single, ksd As Single, sdg As Single, bsas As Single, ux As Single, kv As Single, qtl As Single
        Dim ix As Short, iy As Short
        Dim ksc As Single, fcor As Single, pdf As Single, pdf1 As Single, pdf2 As Single, norm As Single
        ' x is a 300-point grid of clear-sky index values and y1 the mixture's cumulative
        ' distribution on that grid.
        Dim x(299) As Single, y1(299) As Single
        Dim hi0 As Single, kto As Single, kvprev As Single
        Dim fnr As Short
        Dim i1 As Short, ie As Short
        Dim gax As Single, gin As Single
        Dim kds As Single
        fnr = FreeFile()
        Try
            ' The file holds 32 rows of 8 values. Each group of 8 rows fills one table, and the
            ' first index is the position within a row. A read or open failure is swallowed after
            ' closing the file, leaving the tables at zero; delta then clamps gax to 0.4 in every
            ' hour.
            FileOpen(fnr, datadir & "acsd_all4_mes_c.txt", OpenMode.Input, OpenAccess.Read)
            For i = 0 To 31
                If i >= 0 And i <= 7 Then
                    For i1 = 0 To 7
                        Input(fnr, dfaus(i1, i))
                    Next i1
                End If
                If i >= 8 And i <= 15 Then
                    For i1 = 0 To 7
                        Input(fnr, dffs(i1, i - 8))
                    Next i1
                End If
                If i >= 16 And i <= 23 Then
                    For i1 = 0 To 7
                        Input(fnr, dgfs(i1, i - 16))
                    Next i1
                End If
                If i >= 24 And i <= 31 Then
                    For i1 = 0 To 7
                        Input(fnr, delta(i1, i - 24))
                    Next i1
                End If
            Next i
            FileClose(fnr)
        Catch
            FileClose(fnr)
        End Try
        Try
            Call SetAlbedoN()
            zid = 0 : zta = 0
            ' Index 12 of the month arrays holds the yearly figure, and zie carries the last
            ' minute index of one hour into the next.
            gkmonth(12) = 0 : ghmonth(12) = 0 : DhMonth(12) = 0 : BmMonth(12) = 0 : zie = 0
            For j = 0 To 11
                gkmonth(j) = 0 : ghmonth(j) = 0 : DhMonth(j) = 0 : BmMonth(j) = 0
                dpm = DaysPerMonth(j)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(j + 1, sy(j + 1))
                    Call SetDay(dofy)
                    zim = I0(dofy)
                    ' adiff carries the end of the noise series from one hour to the next and
                    ' restarts at 0 each day.
                    adiff = 0
                    For hi = 0 To 23
                        Call Sonnenwinkel(hi, True)
                        Taup = td(dofy, hi)
                        ws = 0
                        If Gh(dofy, hi) > 0 And hs > 0 Then
                            ' kds is the hour's irradiance relative to extraterrestrial horizontal
                            ' irradiance, using the sinhs and sunpart just set by Sonnenwinkel.
                            kds = Gh(dofy, hi) / (zim * sinhs * sunpart)
                            ' Maps an index to a class 0 to 7: 0.43 gives Int(4.8) - 1 = 3, values
                            ' below 0.15 give 0, and 0.85 or more clamp to 7. ie comes from the
                            ' daily value and picks the position in a delta row; i1 comes from kds
                            ' and picks the row.
                            ie = (Int((ktdy(dofy) + 0.05) * 10) - 1)
                            If ie < 0 Then ie = 0
                            If ie > 7 Then ie = 7
                            i1 = (Int((kds + 0.05) * 10) - 1)
                            If i1 < 0 Then i1 = 0
                            If i1 > 7 Then i1 = 7
                            gax = delta(ie, i1)
                            gax = Min(gax, 1.0F)
                            gax = Max(gax, 0.4)
                            gin = 0.01

                            ' df, dg and dp are clear-sky ratios Gh/Gcs of the previous, next and
                            ' current hour. Only hours 1 to 22 update them, so at other hours each
                            ' keeps its earlier value.
                            jh = hi - 1
                            If jh > 0 And jh < 23 Then
                                If Gcs(dofy, jh) <> 0 Then
                                    df = Gh(dofy, jh) / (Gcs(dofy, jh) * 1)
                                Else
                                    df = 0
                                End If
                            End If
                            jh = hi + 1
                            If jh > 0 And jh < 23 Then
                                If Gcs(dofy, jh) > 0 Then
                                    dg = Gh(dofy, jh) / (Gcs(dofy, jh) * 1)
                                Else
                                    dg = 0
                                End If
                            End If
                            jh = hi
                            If jh > 0 And jh < 23 Then
                                If Gcs(dofy, jh) > 0 Then
                                    dp = Gh(dofy, jh) / (Gcs(dofy, jh) * 1)
                                Else
                                    dp = 0
                                End If
                            End If
                            ' A missing neighbour ratio is replaced by the current one, so its
                            ' difference adds nothing to sdg.
                            If dg = 0 Then dg = dp
                            If df = 0 Then df = dp
                            ' sdg is the root-mean-square difference between the current hour's
                            ' ratio and its two neighbours.
                            sdg = Sqrt((Pow(dp - df, 2) + Pow(dp - dg, 2)) / 2)
                            ' bsas, the mean variability, is largest at middling dp and grows with
                            ' sdg; the floor keeps the Weibull shape and the scaling of ksd away
                            ' from zero.
                            bsas = 0.87 * dp ^ 2 * (1 - dp) + 0.39 * dp ^ 0.5 * sdg
                            If bsas < 0.001 Then bsas = 0.001
                            wsh = 0.88 + 42 * bsas ^ 2
                            wgm = gamma_k(1 + 1 / wsh)
                            rq = Rnd()
                            ux = 0
                            cdf = 0
                            ' Inverse-CDF sampling of a Weibull law with shape wsh and scale 1/wgm
                            ' by linear search in steps of 0.01. ux is advanced after each test,
                            ' so it ends one step past the first point where cdf reached rq.
                            Do While cdf < rq
                                cdf = 1 - Exp(-Pow(wgm * ux, wsh))
                                ux += 0.01
                            Loop
                            ' ksd is the sampled in-hour standard deviation; it is corrected by
                            ' fcor, which depends on both ksd and dp.
                            ksd = ux * bsas
                            fcor = (0.6 - 1.3 * ksd) * (dp - 0.2)
                            ksc = ksd * (1 + 0.7155 * fcor)
                            ksc *= 1
                            ksd = ksc
                            v1 = 0.014
                            v2 = 0.006
                            ' kmin and kmax bound the minute clear-sky index. For dp = 0.8 and ksd
                            ' = 0.1 they give about 0.41 and 1.05. At ksd = 0 they give dp - 0.12
                            ' and dp.
                            kmin = (dp - 0.03) * Exp(-11 * Pow(ksd, 1.4)) - 0.09
                            kmax = (dp - 1.5) * Exp(-9 * Pow(ksd, 1.3)) + 1.5
                            ' A low kmin is raised to 0.03 unless kmax is also tiny, in which case
                            ' the range starts at 0.
                            If kmin < 0.03 Then
                                If kmax > 0.05 Then
                                    kmin = 0.03
                                Else
                                    kmin = 0
                                End If
                            End If
                            ' sn and mu are the variability and the mean rescaled to the [kmin,
                            ' kmax] range.
                            sn = ksd / (kmax - kmin)
                            mu = (dp - kmin) / (kmax - kmin)
                            mu1 = mu * (0.01 + 0.98 * Exp(-60 * Pow(sn, 3.3)))
                            mu2 = (mu - 1) * (0.01 + 0.98 * Exp(-11 * Pow(sn, 2))) + 1
                            ' mu1 and mu2 split the mean into a low and a high component that
                            ' drift apart as sn grows. The weight wt makes wt*mu1 + (1 - wt)*mu2
                            ' equal mu exactly.
                            wt = (mu2 - mu) / (mu2 - mu1)
                            ' Method-of-moments beta parameters for each component, with fixed
                            ' variances v1 and v2, floored at 0.03.
                            a1 = Pow(mu1, 2) * (1 - mu1) / v1 - mu1
                            a1 = Max(a1, 0.03)
                            a2 = Pow(mu2, 2) * (1 - mu2) / v2 - mu2
                            a2 = Max(a2, 0.03)
                            b1 = (mu1 * (1 - mu1) - v1) * (1 - mu1) / v1
                            b1 = Max(b1, 0.03)
                            b2 = (mu2 * (1 - mu2) - v2) * (1 - mu2) / v2
                            b2 = Max(b2, 0.03)
                            ' The normalising constants take the beta-function form and are capped
                            ' at 10. The cumulative sum is normalised afterwards, so the cap only
                            ' shifts the weight between the two components.
                            c1 = gamma_k(a1 + b1) / (gamma_k(a1) * gamma_k(b1))
                            c1 = Min(c1, 10.0)
                            c2 = gamma_k(a2 + b2) / (gamma_k(a2) * gamma_k(b2))
                            c2 = Min(c2, 10.0)
                            dstep = 1 / 300
                            kvprev = 0
                            For ix = 0 To 299
                                y1(ix) = 0
                                ' The grid runs from 0.0025 to 1.4975 in steps of 0.005, so kv
                                ' stays outside 0 to 1 wherever the grid leaves [kmin, kmax].
                                x(ix) = (1 / 600 + ix * dstep) * 1.5
                                kv = (x(ix) - kmin) / (kmax - kmin)
                                If kv < 0 Or kv > 1 Then
                                    pdf1 = 0
                                    pdf2 = 0
                                    pdf = 0
                                Else
                                    pdf1 = wt * c1 * Pow(kv, a1 - 1) * Pow(1 - kv, b1 - 1)
                                    pdf2 = (1 - wt) * c2 * Pow(kv, a2 - 1) * Pow(1 - kv, b2 - 1)
                                    pdf = pdf1 + pdf2
                                End If
                                If ix > 0 Then
                                    ' The integral is a running sum of the density times the step
                                    ' in kv. kvprev is only advanced once kv is positive, so
                                    ' points below kmin add nothing.
                                    y1(ix) += y1(ix - 1) + pdf * (kv - kvprev)
                                Else
                                    y1(ix) += pdf * (kv - kvprev)
                                End If
                                If kv > 0 Then kvprev = kv
                            Next ix
                            ' Normalising makes y1(299) equal 1; if the mixture put no mass on the
                            ' grid, y1 stays all zero.
                            If y1(299) > 0 Then
                                norm = 1 / y1(299)
                                For ix = 0 To 299
                                    y1(ix) = y1(ix) * norm
                                Next ix
                            End If
                            iy = 0
                            ' Takes the 60 mid-interval quantiles 1/120, 3/120 up to 119/120. ztx
                            ' comes out in ascending order.
                            For ix = 0 To 59
                                qtl = 1 / 120 + ix / 60
                                Do While y1(iy) < qtl And iy < 298
                                    iy += 1
                                Loop
                                ztx(ix) = x(iy)
                                ' Since the quantile levels increase, each search restarts three
                                ' grid points back instead of at 0. iy is capped at 298.
                                If iy < 3 Then
                                    iy = 0
                                Else
                                    iy -= 3
                                End If
                            Next ix
                            ktl = ksc
                            zdx = 0.9713
                            zinv = 1 / sinhs
                            i = 0
                            Do
                                rnv = Rnd()
                                ' The Tukey-lambda formula approximates a standard normal quantile
                                ' of the uniform draw. Feeding it into an AR(1) recursion with
                                ' coefficient 0.9713 gives strongly persistent minute noise.
                                zms2 = (Pow(rnv, 0.135) - Pow(1 - rnv, 0.135)) / 0.1975
                                If i > 0 Then
                                    zms(i) = zdx * zms(i - 1) + zms2
                                Else
                                    zms(i) = zdx * adiff + zms2
                                End If
                                py(i) = i
                                i += 1
                            Loop Until i > 59
                            ' Keeps the last noise value so the next hour's series continues from
                            ' it.
                            adiff = zms(i - 1)
                            Array.Copy(zms, zms1, 60)
                            ' Sorting a copy with py as keys leaves py(k) holding the minute whose
                            ' noise has rank k.
                            Array.Sort(zms1, py)
                            ' pz(i) takes the noise rank of minute i; the loop below reads it
                            ' before resetting it.
                            For i = 0 To 59
                                pz(py(i)) = i
                            Next i
                            For i = 0 To 59
                                ' Each minute receives the quantile with the same rank as its
                                ' noise value, so the 60 values keep the mixture's distribution.
                                smp = ztx(pz(i))
                                ' The trend runs linearly from (df + dp)/2 at minute 0 through dp
                                ' at minute 30 to dp + 29/60*(dg - dp) at minute 59.
                                If i >= 30 Then
                                    trd = (i - 30) / 60 * (dg - dp) + dp
                                Else
                                    trd = (i - 30) / 60 * (dp - df) + dp
                                End If
                                ztms(i) = trd + smp
                                pz(i) = i
                            Next i
                            Array.Copy(ztms, ztm, 60)
                            ' Ranking the trended series a second time and mapping ranks back onto
                            ' the sorted ztx keeps the same set of values, now ordered to follow
                            ' the trend and noise.
                            Array.Sort(ztm, pz)
                            For i = 0 To 59
                                py(pz(i)) = i
                            Next i
                            zid = 0
                            Call Sonnenwinkel(hi, True)
                            hi0 = sinhs
                            For i = 0 To 59
                                Call Sonnenwinkel(hi + i / 60, False)
                                zkt(i) = ztx(py(i))
                                If zkt(i) > kmax Then zkt(i) = kmax
                                ' Each minute is capped at kmax and at the extraterrestrial
                                ' horizontal value for that minute.
                                If zkt(i) > zim * sinhs * sunpart Then zkt(i) = zim * sinhs * sunpart
                                If i = 0 Then
                                    If Abs(zkt(0) - zie) > 0.05 And df > 0.85 And dp > 0.85 Then zkt(0) = zkt(0)
                                End If
                                If sinhs > 0 And hi0 > 0 Then
                                    ' Clear-sky irradiance for the minute is the hourly Gcs scaled
                                    ' by the ratio of the minute's sine of solar elevation to the
                                    ' hour's.
                                    kto = Gcs(dofy, hi) * (sinhs / hi0) * sunpart * 1
                                    ghmi(dofy, hi * 60 + i) = zkt(i) * kto
                                Else
                                    If sinhs > 0 Then
                                        kto = Gcs(dofy, hi) * sunpart * 1
                                        ghmi(dofy, hi * 60 + i) = zkt(i) * kto
                                    Else
                                        ghmi(dofy, hi * 60 + i) = 0 : dhmi(dofy, hi * 60 + i) = 0 : gkmi(dofy, hi * 60 + i) = 0
                                    End If
                                End If
                                zid += ghmi(dofy, hi * 60 + i)
                            Next i
                            ' zid becomes the mean of the 60 minute values, comparable with the
                            ' hourly Gh.
                            zid = zid / 60
                            zie = zkt(59)
                        Else
                            ' Hours without sun or without measured irradiance get zero minute
                            ' values and zid = 0, which also skips the rescaling below.
                            zid = 0
                            For i = 0 To 59
                                ghmi(dofy, hi * 60 + i) = 0
                                dhmi(dofy, hi * 60 + i) = 0
                                gkmi(dofy, hi * 60 + i) = 0
                            Next i
                        End If
                        If Gh(dofy, hi) > 0 And zid > 0 Then
                            ' When the minute mean differs from Gh by more than 2 percent, every
                            ' sunlit minute is scaled by Gh/zid. Minutes are then clamped between
                            ' gin and gax times the extraterrestrial horizontal value, so the mean
                            ' may still differ slightly from Gh.
                            If Abs((zid - Gh(dofy, hi)) / Gh(dofy, hi)) > 0.02 Then
                                zio = 0
                                For i = 0 To 59
                                    Call Sonnenwinkel(hi + i / 60, False)
                                    If sinhs > 0 Then
                                        ghmi(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i) * (Gh(dofy, hi) / zid)
                                        If ghmi(dofy, hi * 60 + i) < zim * sinhs * sunpart * gin Then ghmi(dofy, hi * 60 + i) = zim * sinhs * sunpart * gin
                                        If ghmi(dofy, hi * 60 + i) > zim * sinhs * sunpart * gax Then ghmi(dofy, hi * 60 + i) = zim * sinhs * sunpart * gax
                                        zio += ghmi(dofy, hi * 60 + i)
                                        ghmonth(j) += ghmi(dofy, hi * 60 + i)
                                    Else
                                        ghmi(dofy, hi * 60 + i) = 0
                                    End If
                                Next i
                                zio = zio / 60
                            Else
                                For i = 0 To 59
                                    ghmonth(j) += ghmi(dofy, hi * 60 + i)
                                Next i
                            End If
                        End If
                    Next hi
                Next dofm
                ' The monthly value is the mean over every minute of the month, including night
                ' minutes, which add zero.
                ghmonth(j) = ghmonth(j) / (dpm * 24 * 60)
                ghmonth(12) += ghmonth(j)
            Next j
            ' The yearly value is the plain average of the 12 monthly means, not weighted by the
            ' days in each month.
            ghmonth(12) = ghmonth(12) / 12
        Catch ex As Exception
            ' Any failure during generation closes all open files and is rethrown as an exception
            ' whose message is the code 4; the caught message is not passed on.
            Dim errmsg As String = ex.Message
            Call FileClose()
            Throw New Exception("4")
        End Try

    End Sub
End Module
