' Derives hourly and monthly-mean ghlum, dhlum and ghpar values from hourly input arrays, and
' rebuilds daily taday values and monthly tti, minti and maxti from per-month blocks of rdt.
' SkyLuminance walks every hour of the year and sorts each modelled hour into one of eight bins by
' zeta2. It then applies that bin's linear coefficients and stores monthly means in slots 0 to 11
' and their mean in slot 12. TaGenDayCs7 and TaGenDayCs share one preparation pass: each month's
' rdt block is shifted by the offset between its stored level and tti, tdm is clamped against
' thmini and thmaxi, and dpmm, dpmi, dpmx, dpmmi and dpmmx are filled. Both then interpolate daily
' values linearly between mid-month anchors and overwrite tti with each month's mean, so tti is
' read as input and left changed.
Imports System.Math

Imports MN8.Shared

Partial Module mngen

    Public Sub SkyLuminance()
        ' Modified:
        ' 01.02.05    implemeted Perez-Range indicator
        Dim d, zeta2, Zs2, dx As Single
        Dim l2, mo, lm As Short
        ' The cf sets are used for ghlum and the cfg sets for dhlum; index 0 to 7 is the bin l2
        ' chosen from zeta2 below.
        Dim cf1(7), cf2(7), cf3(7), cf4(7) As Single
        Dim cfg1(7), cfg2(7), cfg3(7), cfg4(7) As Single

        'coeficients for 0+
        cf1(0) = 96.63
        cf2(0) = -0.47
        cf3(0) = 11.5
        cf4(0) = -9.16
        'coeficients for 0-
        cfg1(0) = 97.24
        cfg2(0) = -0.46
        cfg3(0) = 12
        cfg4(0) = -8.91
        ' coeficients for 1+
        cf1(1) = 107.54
        cf2(1) = 0.79
        cf3(1) = 1.79
        cf4(1) = -1.19
        '  coeficients for 1-
        cfg1(1) = 107.22
        cfg2(1) = 1.15
        cfg3(1) = 0.59
        cfg4(1) = -3.95
        '  coeficients for 2+
        cf1(2) = 98.73
        cf2(2) = 0.7
        cf3(2) = 4.4
        cf4(2) = -6.95
        '   coeficients for 2-
        cfg1(2) = 104.97
        cfg2(2) = 2.96
        cfg3(2) = -5.53
        cfg4(2) = -8.77
        '   coeficients for 3+
        cf1(3) = 92.72
        cf2(3) = 0.56
        cf3(3) = 8.36
        cf4(3) = -8.31
        '  coeficients for 3-
        cfg1(3) = 102.39
        cfg2(3) = 5.59
        cfg3(3) = -13.95
        cfg4(3) = -13.9
        '  coeficients for 4+
        cf1(4) = 86.73
        cf2(4) = 0.98
        cf3(4) = 7.1
        cf4(4) = -10.94
        'coeficients for 4-
        cfg1(4) = 100.71
        cfg2(4) = 5.94
        cfg3(4) = -22.75
        cfg4(4) = -23.74
        '  coeficients for 5+
        cf1(5) = 88.34
        cf2(5) = 1.39
        cf3(5) = 6.06
        cf4(5) = -7.6
        '  coeficients for 5-
        cfg1(5) = 106.42
        cfg2(5) = 3.83
        cfg3(5) = -36.15
        cfg4(5) = -28.83
        '  coeficients for 6+
        cf1(6) = 78.63
        cf2(6) = 1.47
        cf3(6) = 4.93
        cf4(6) = -11.37
        '  coeficients for 6-
        cfg1(6) = 141.88
        cfg2(6) = 1.9
        cfg3(6) = -53.24
        cfg4(6) = -14.03
        '   coeficients for 7+
        cf1(7) = 99.65
        cf2(7) = 1.86
        cf3(7) = -4.46
        cf4(7) = -3.15
        '  coeficients for 7-
        cfg1(7) = 152.23
        cfg2(7) = 0.35
        cfg3(7) = -45.27
        cfg4(7) = -7.98

        ' Slot 12 collects the year figure, so it must start at zero before the month loop adds
        ' each monthly mean into it.
        ghlumm(12) = 0
        dhlumm(12) = 0
        ghparm(12) = 0

        For mo = 0 To 11
            dpm = DaysPerMonth(mo)
            ghlumm(mo) = 0
            dhlumm(mo) = 0
            ghparm(mo) = 0
            ' lm counts the hours of this month that pass the test below; it only decides whether
            ' ghparm is kept.
            lm = 0
            For dofm = 0 To dpm - 1
                ' dofy is built as dofm plus tnr(mo + 1, sy(mo + 1)), so that term acts as the
                ' day-of-year index of the month's first day.
                dofy = dofm + tnr(mo + 1, sy(mo + 1))
                Call SetDay(dofy)
                For hi = 0 To 23
                    ' hs, Zs and am are read only after SetDay and SetHour have run for this day
                    ' and hour.
                    Call SetHour(hi, True)
                    ' Only hours with hs above 0.017 and a positive dh(dofy, hi) are modelled; all
                    ' other hours get zero for both outputs and skip par_model.
                    If hs > 0.017 And dh(dofy, hi) > 0 Then
                        ' Worked example: td of 10 gives Exp(0.7 - 0.075) = Exp(0.625), about
                        ' 1.87.
                        d = Exp(0.07 * td(dofy, hi) - 0.075)
                        Zs2 = ktp * Zs ^ 3
                        If SHF Then
                            ' zeta2 is the ratio term pulled toward 1 as Zs2 grows; with a ratio
                            ' of 0.5 and Zs2 of 0 it is 1.5.
                            zeta2 = (1 + Bmh(dofy, hi) / Dkh(dofy, hi) + Zs2) / (1 + Zs2)
                        Else
                            zeta2 = (1 + Bm(dofy, hi) / dh(dofy, hi) + Zs2) / (1 + Zs2)
                        End If
                        ' Upper bin edges are inclusive: 1.5 gives bin 2, 1.51 gives bin 3, and
                        ' anything above 6.2 falls into bin 7.
                        If zeta2 <= 1.065 Then
                            l2 = 0
                        ElseIf (zeta2 > 1.065) And (zeta2 <= 1.23) Then
                            l2 = 1
                        ElseIf (zeta2 > 1.23) And (zeta2 <= 1.5) Then
                            l2 = 2
                        ElseIf (zeta2 > 1.5) And (zeta2 <= 1.95) Then
                            l2 = 3
                        ElseIf (zeta2 > 1.95) And (zeta2 <= 2.8) Then
                            l2 = 4
                        ElseIf (zeta2 > 2.8) And (zeta2 <= 4.5) Then
                            l2 = 5
                        ElseIf (zeta2 > 4.5) And (zeta2 <= 6.2) Then
                            l2 = 6
                        Else
                            l2 = 7
                        End If
                        If SHF Then
                            ' dx is passed to Log below, so the result is only finite while dx is
                            ' positive.
                            dx = Dkh(dofy, hi) * am / I0(dofy)
                        Else
                            dx = dh(dofy, hi) * am / I0(dofy)
                        End If
                        If SHF Then
                            ' Each output is its input value times c1 + c2*d + c3*Cos(Zs) +
                            ' c4*Log(dx), with the four coefficients taken from bin l2.
                            ghlum(dofy, hi) = Gkh(dofy, hi) * (cf1(l2) + cf2(l2) * d + cf3(l2) * Cos(Zs) + cf4(l2) * Log(dx))
                            dhlum(dofy, hi) = Dkh(dofy, hi) * (cfg1(l2) + cfg2(l2) * d + cfg3(l2) * Cos(Zs) + cfg4(l2) * Log(dx))
                        Else
                            ghlum(dofy, hi) = Gh(dofy, hi) * (cf1(l2) + cf2(l2) * d + cf3(l2) * Cos(Zs) + cf4(l2) * Log(dx))
                            dhlum(dofy, hi) = dh(dofy, hi) * (cfg1(l2) + cfg2(l2) * d + cfg3(l2) * Cos(Zs) + cfg4(l2) * Log(dx))

                        End If
                        ' Caps dhlum at ghlum so the hourly dhlum value never exceeds ghlum.
                        If ghlum(dofy, hi) < dhlum(dofy, hi) Then dhlum(dofy, hi) = ghlum(dofy, hi)
                        ' par_model runs after both hourly values are stored, and only for
                        ' modelled hours.
                        Call par_model()
                        lm = lm + 1
                    Else
                        ghlum(dofy, hi) = 0
                        dhlum(dofy, hi) = 0
                    End If
                    ' Every hour adds into the monthly sums, including zeroed hours, and ghpar is
                    ' added for all hours whether or not par_model ran.
                    ghlumm(mo) = ghlumm(mo) + ghlum(dofy, hi)
                    dhlumm(mo) = dhlumm(mo) + dhlum(dofy, hi)
                    ghparm(mo) = ghparm(mo) + ghpar(dofy, hi)
                Next hi
            Next dofm
            ' The divisor counts all hours of the month, e.g. 31 days give 744, so dark hours pull
            ' the mean down.
            ghlumm(mo) = ghlumm(mo) / (dpm * 24)
            dhlumm(mo) = dhlumm(mo) / (dpm * 24)
            ' With no modelled hour in the month, ghparm is forced to 0 instead of the averaged
            ' sum.
            If lm > 0 Then
                ghparm(mo) = ghparm(mo) / (dpm * 24)
            Else
                ghparm(mo) = 0
            End If
            ' A slot holding -999 is left unchanged; otherwise the monthly mean is added to the
            ' year total.
            If ghlumm(12) <> -999 Then ghlumm(12) = ghlumm(12) + ghlumm(mo)
            If dhlumm(12) <> -999 Then dhlumm(12) = dhlumm(12) + dhlumm(mo)
            If ghparm(12) <> -999 Then ghparm(12) = ghparm(12) + ghparm(mo)
        Next mo
        ' The year value is the unweighted mean of the twelve monthly means, so short and long
        ' months count equally.
        If ghlumm(12) <> -999 Then ghlumm(12) = ghlumm(12) / 12
        If dhlumm(12) <> -999 Then dhlumm(12) = dhlumm(12) / 12
        If ghparm(12) <> -999 Then ghparm(12) = ghparm(12) / 12
    End Sub

    ''' <summary>
    ''' Differs from TaGenDayCs in that tddmin and tddmax are shifted and widened by 4 and tdm(0)
    ''' and tdm(6) are overwritten from block offsets 21 and 22. Daily values are anchored on tti at
    ''' day index 15.
    ''' </summary>
    Public Sub TaGenDayCs7()
        Static imo(36) As Short

        Dim monm(), avamin(), avamax() As Single
        Dim anf, dif, dm, summe, tmin, tmax As Single
        Dim dpm As Short
        Dim recl, m As Short
        Dim mom, mo, im As Short
        Dim filenr As Short
        Dim monat As String
        Dim ab, I As Short
        Dim dt2 As Single
        Dim pt() As Single

        ReDim monm(12), avamin(12), pt(743)

        filenr = FreeFile()
        ReDim avamax(12)
        Dim ra As Single
        ' Rnd with a negative argument reseeds the generator, so later Rnd calls repeat the same
        ' sequence from run to run.
        ra = Rnd(-0.153)
        monat = CStr(CLng(rdt(0)))
        ' ti to tti
        For mom = 0 To 11
            ' Month mom's block starts at rdt(mom * 26); offset 11 holds the level compared with
            ' tti. E.g. 10 against tti of 8 gives dtti of 2, and every value read from the block
            ' is lowered by 2.
            avamin(mom) = rdt(12 + mom * 26 - 1)
            dtti = avamin(mom) - tti(mom)
            ' Only when imp_tdist is off are the bounds taken from the file, shifted by dtti and
            ' widened by 4 on each side.
            If Not imp_tdist Then tddmin(mom) = rdt(13 + mom * 26 - 1) - dtti - 4
            If Not imp_tdist Then tddmax(mom) = rdt(14 + mom * 26 - 1) - dtti + 4
            For m = 0 To 6
                tdm(m, mom) = rdt(4 + m + mom * 26) - dtti
            Next m
            ' Offsets 21 and 22 replace the first and last of the seven tdm values just read from
            ' offsets 4 to 10.
            tdm(0, mom) = rdt(22 + mom * 26 - 1) - dtti
            tdm(6, mom) = rdt(23 + mom * 26 - 1) - dtti
            ' A thmini below -990 is treated as unset and filled from offset 23.
            If thmini(mom) < -990 Then thmini(mom) = rdt(24 + mom * 26 - 1) - dtti
            'correction if thmini > tdm
            If thmini(mom) > tdm(0, mom) - 0.5 Then
                tdm(0, mom) = tdm(1, mom) - (tdm(2, mom) - tdm(1, mom))
                If tdm(0, mom) < thmini(mom) Then tdm(0, mom) = thmini(mom)
                If tdm(1, mom) < thmini(mom) Then tdm(1, mom) = thmini(mom) + 0.1
            End If
            ' An unset thmaxi is filled from offset 24, with 0.5 added for month 6 above latitude
            ' 30 or month 0 below -30.
            If thmaxi(mom) < -990 Then
                thmaxi(mom) = rdt(25 + mom * 26 - 1) - dtti
                If (latitude > 30) Then
                    '  If thmaxi is lower than  tmax it will be corrected
                    If mom = 6 Then thmaxi(mom) = thmaxi(mom) + 0.5
                End If
                If (latitude < -30) Then
                    '  If thmaxi is lower than  tmax for Jannuary it will be corrected
                    If mom = 0 Then thmaxi(mom) = thmaxi(mom) + 0.5
                End If
            End If
            'correction if thmaxi > tdm
            If thmaxi(mom) < tdm(6, mom) + 0.5 Then
                tdm(6, mom) = tdm(5, mom) + (tdm(5, mom) - tdm(4, mom))
                If tdm(6, mom) > thmaxi(mom) Then tdm(6, mom) = thmaxi(mom)
                If tdm(5, mom) > thmaxi(mom) Then tdm(5, mom) = thmaxi(mom) - 0.1
            End If
            ' This block adds 0.5 to the same month's thmaxi whether or not the value was just
            ' filled from the file.
            If latitude > 30 Then
                '  If thmaxi is lower than  tmax it will be corrected
                If mom = 6 Then thmaxi(mom) = thmaxi(mom) + 0.5
                '  If thmini is lower than  tmin for June, it  will be corrected to 0
                If mom = 0 Then thmini(mom) = thmini(mom) - 0
            End If
            If latitude < -30 Then
                '  If thmaxi is lower than  tmax for June it  will be corrected
                If mom = 0 Then thmaxi(mom) = thmaxi(mom) + 0.5
                '  If thmini is lower than  tmin for Jannuary it will be corrected to 0
                If mom = 6 Then thmini(mom) = thmini(mom) - 0
            End If
        Next mom
        ' The sign of latrad picks which month's tdm gets the low end from rdt(317) or rdt(318)
        ' (month 0 or 6) and which gets the high end; each value only widens the range.
        If latrad > 0 Then
            dtti = avamin(0) - tti(0)
            If rdt(317) - dtti < tdm(0, 0) Then tdm(0, 0) = rdt(317) - dtti
            anf = rdt(316) - dtti
            dtti = avamin(6) - tti(6)
            If rdt(318) - dtti > tdm(6, 6) Then tdm(6, 6) = rdt(318) - dtti
        Else
            dtti = avamin(6) - tti(6)
            If rdt(318) - dtti < tdm(0, 6) Then tdm(0, 6) = rdt(318) - dtti
            anf = rdt(316) - dtti
            dtti = avamin(0) - tti(0)
            If rdt(317) - dtti > tdm(6, 0) Then tdm(6, 0) = rdt(317) - dtti
        End If

        ' take dpmm and dpmmi from file and coorect for thermal mass
        For mom = 0 To 11
            ' dpmm(mom) ends equal to tdi(mom), because the offset computed from it is subtracted
            ' back out. The other four values are shifted by that offset, which itself depends on
            ' the dtti left over from the step before.
            dpmm(mom) = rdt(25 + mom * 26) - dtti
            dtti = dpmm(mom) - tdi(mom)
            dpmm(mom) = dpmm(mom) - dtti
            dpmi(mom) = rdt(26 + mom * 26) - dtti
            dpmx(mom) = rdt(27 + mom * 26) - dtti
            dpmmi(mom) = rdt(28 + mom * 26) - dtti
            dpmmx(mom) = rdt(29 + mom * 26) - dtti
        Next mom

        For im = 0 To 11
            ' monm keeps the original tti values, because tti(mo) is overwritten with the month
            ' mean at the end of each month pass.
            monm(im) = tti(im)
        Next im
        monm(12) = monm(0)

        For mo = 0 To 11
            dpm = DaysPerMonth(mo)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(mo + 1, sy(mo + 1))
                ' The day with index 15 lands exactly on tti(mo); later days slope toward the next
                ' month. E.g. dofm 20 with a 31-day spacing and values 10 and 13 gives 5/31*3 +
                ' 10, about 10.48.
                If dofm >= 15 Then
                    If mo < 11 Then
                        'Interpolate linear between months
                        taday(dofy) = (dofm - 15) / (tnr(mo + 1, sy(mo + 1)) - tnr(mo, sy(mo))) * (tti(mo + 1) - tti(mo)) + tti(mo)
                    Else
                        'Interpolate linear between months
                        taday(dofy) = (dofm - 15) / 31 * (tti(0) - tti(mo)) + tti(mo)
                    End If
                Else
                    If mo > 0 Then
                        'Interpolate linear between months
                        taday(dofy) = (dofm - 15) / (tnr(mo, sy(mo)) - tnr(mo - 1, sy(mo - 1))) * (tti(mo) - monm(mo - 1)) + tti(mo)
                    Else
                        'Interpolate linear between months
                        taday(dofy) = (dofm - 15) / 31 * (tti(mo) - tti(11)) + tti(mo)
                    End If
                End If
            Next dofm

            ' The starting bounds are only replaced by days that pass them; a month lying wholly
            ' below -50 keeps -50 as its maximum.
            tmax = -50
            tmin = 40
            summe = 0
            dm = 0
            dif = 0
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(mo + 1, sy(mo + 1))
                If taday(dofy) > tmax Then tmax = taday(dofy)
                If taday(dofy) < tmin Then tmin = taday(dofy)
                summe = summe + taday(dofy)
            Next dofm
            summe = summe / dpm
            minti(mo) = tmin
            maxti(mo) = tmax
            ' tti now holds the mean of the interpolated days, not the input value.
            tti(mo) = summe
        Next mo

    End Sub

    ''' <summary>
    ''' Uses the file's tddmin and tddmax unshifted and anchors the daily values on tmitto at day
    ''' index 14.
    ''' </summary>
    Public Sub TaGenDayCs()
        Static imo(36) As Short

        Dim monm(), avamin(), avamax() As Single
        Dim anf, dif, dm, summe, dt, tmin, tmax As Single
        Dim dpm As Short
        Dim recl, m As Short
        Dim mom, mo, im As Short
        Dim peakday As Single
        Dim filenr As Short
        Dim monat As String
        Dim ab, I As Short
        Dim dt2, t0last As Single
        Dim pt() As Single

        ReDim monm(12), avamin(12), pt(743)

        filenr = FreeFile()
        Dim ra As Single
        Dim tmitto(12) As Single
        ra = Rnd(-0.153)
        monat = CStr(CLng(rdt(0)))
        ' ti to tti
        For mom = 0 To 11
            avamin(mom) = rdt(12 + mom * 26 - 1)
            dtti = avamin(mom) - tti(mom)
            ' Here the bounds are copied as read, without the dtti shift or widening.
            If Not imp_tdist Then tddmin(mom) = rdt(13 + mom * 26 - 1)
            If Not imp_tdist Then tddmax(mom) = rdt(14 + mom * 26 - 1)
            For m = 0 To 6
                tdm(m, mom) = rdt(4 + m + mom * 26) - dtti
            Next m
            If thmini(mom) < -990 Then thmini(mom) = rdt(24 + mom * 26 - 1) - dtti
            'correction if thmini > tdm
            If thmini(mom) > tdm(0, mom) - 0.5 Then
                tdm(0, mom) = tdm(1, mom) - (tdm(2, mom) - tdm(1, mom))
                If tdm(0, mom) < thmini(mom) Then tdm(0, mom) = thmini(mom)
                If tdm(1, mom) < thmini(mom) Then tdm(1, mom) = thmini(mom) + 0.1
            End If
            If thmaxi(mom) < -990 Then
                thmaxi(mom) = rdt(25 + mom * 26 - 1) - dtti
                If (latitude > 30) Then
                    '  If thmaxi is lower than  tmax it will be corrected
                    If mom = 6 Then thmaxi(mom) = thmaxi(mom) + 0.5
                End If
                If (latitude < -30) Then
                    '  If thmaxi is lower than  tmax for Jannuary it will be corrected
                    If mom = 0 Then thmaxi(mom) = thmaxi(mom) + 0.5
                End If
            End If
            'correction if thmaxi > tdm
            If thmaxi(mom) < tdm(6, mom) + 0.5 Then
                tdm(6, mom) = tdm(5, mom) + (tdm(5, mom) - tdm(4, mom))
                If tdm(6, mom) > thmaxi(mom) Then tdm(6, mom) = thmaxi(mom)
                If tdm(5, mom) > thmaxi(mom) Then tdm(5, mom) = thmaxi(mom) - 0.1
            End If

            If latitude > 30 Then
                '  If thmaxi is lower than  tmax it will be corrected
                If mom = 6 Then thmaxi(mom) = thmaxi(mom) + 0.5
                '  If thmini is lower than  tmin for June, it  will be corrected to 0
                If mom = 0 Then thmini(mom) = thmini(mom) - 0
            End If
            If latitude < -30 Then
                '  If thmaxi is lower than  tmax for June it  will be corrected
                If mom = 0 Then thmaxi(mom) = thmaxi(mom) + 0.5
                '  If thmini is lower than  tmin for Jannuary it will be corrected to 0
                If mom = 6 Then thmini(mom) = thmini(mom) - 0
            End If
        Next mom
        If latrad > 0 Then
            dtti = avamin(0) - tti(0)
            If rdt(317) - dtti < tdm(0, 0) Then tdm(0, 0) = rdt(317) - dtti
            anf = rdt(316) - dtti
            dtti = avamin(6) - tti(6)
            If rdt(318) - dtti > tdm(6, 6) Then tdm(6, 6) = rdt(318) - dtti
        Else
            dtti = avamin(6) - tti(6)
            If rdt(318) - dtti < tdm(0, 6) Then tdm(0, 6) = rdt(318) - dtti
            anf = rdt(316) - dtti
            dtti = avamin(0) - tti(0)
            If rdt(317) - dtti > tdm(6, 0) Then tdm(6, 0) = rdt(317) - dtti
        End If

        ' take dpmm and dpmmi from file and coorect for thermal mass
        For mom = 0 To 11
            dpmm(mom) = rdt(25 + mom * 26) - dtti
            dtti = dpmm(mom) - tdi(mom)
            dpmm(mom) = dpmm(mom) - dtti
            dpmi(mom) = rdt(26 + mom * 26) - dtti
            dpmx(mom) = rdt(27 + mom * 26) - dtti
            dpmmi(mom) = rdt(28 + mom * 26) - dtti
            dpmmx(mom) = rdt(29 + mom * 26) - dtti
        Next mom
        'interpolate tmax and tmin for every day from tti - coorection with  thermal mass (tm)

        For im = 0 To 11
            monm(im) = tti(im)
        Next im
        monm(12) = monm(0)

        For im = 0 To 11
            ' The anchor is chosen by ghi: above 180 it takes tdm(4), above 90 tdm(3), otherwise
            ' tdm(2). E.g. ghi of 120 uses tdm(3).
            If ghi(im) > 180 Then
                tmitto(im) = tdm(4, im)
            ElseIf ghi(im) > 90 Then
                tmitto(im) = tdm(3, im)
            Else
                tmitto(im) = tdm(2, im)
            End If
        Next im
        ' Slot 12 repeats month 0 so the last month can interpolate toward the next January
        ' through tmitto(mo + 1).
        tmitto(12) = tmitto(0)

        For mo = 0 To 11

            dpm = DaysPerMonth(mo)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(mo + 1, sy(mo + 1))

                ' The day with index 14 lands exactly on tmitto(mo); earlier days slope from the
                ' previous month, with month 0 wrapping to tmitto(11).
                If dofm < 14 Then
                    If mo > 0 Then
                        taday(dofy) = (dofm - 14) / (tnr(mo + 1, sy(mo + 1)) - tnr(mo, sy(mo))) * (tmitto(mo) - tmitto(mo - 1)) + tmitto(mo)
                    Else
                        taday(dofy) = (dofm - 14) / (tnr(mo + 1, sy(mo + 1)) - tnr(mo, sy(mo))) * (tmitto(mo) - tmitto(11)) + tmitto(mo)
                    End If
                Else
                    ' Later days slope toward tmitto(mo + 1) over the spacing between the next two
                    ' month starts from tnr.
                    taday(dofy) = (dofm - 14) / (tnr(mo + 2, sy(mo + 2)) - tnr(mo + 1, sy(mo + 1))) * (tmitto(mo + 1) - tmitto(mo)) + tmitto(mo)
                End If
            Next dofm
            tmax = -50
            tmin = 40
            summe = 0
            dm = 0
            dif = 0
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(mo + 1, sy(mo + 1))
                If taday(dofy) > tmax Then tmax = taday(dofy)
                If taday(dofy) < tmin Then tmin = taday(dofy)
                summe = summe + taday(dofy)
            Next dofm
            summe = summe / dpm
            minti(mo) = tmin
            maxti(mo) = tmax
            ' As in TaGenDayCs7, tti is replaced by the month's mean interpolated value, and minti
            ' and maxti get its extremes.
            tti(mo) = summe
        Next mo

    End Sub
End Module
