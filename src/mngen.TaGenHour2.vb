' Builds an hourly air-temperature series ta(day, hour) for each day of the year from daily means,
' monthly temperature limits and hourly radiation. It then derives daily and monthly statistics
' and re-centres the year. TaGenHour2 works in passes: it sets each day's minimum and maximum,
' shapes the night hours as straight lines and the daylight hours from the running ratio of
' measured to extraterrestrial radiation, and finally pulls the year's extremes and mean toward
' yearly targets. Days must be processed in calendar order because each day starts from the
' previous day's hour 23. TdfRH is a separate dew-point helper.
Imports System.DateTime
Imports System.Data.SQLite
Imports MnD = mnd_70.globaldefinitions
Imports System.Math
Imports System.Globalization

Partial Module mngen

    Sub TaGenHour2()
        Dim ahC1, ddt, diff, slopDt, slopPeak, jp As Single
        Dim tmin, tmax, tmin2, tmax2 As Single
        Dim dtx, ti1, ti2, ddtM, b2btemp, DTbetween, tmh, dt1st As Single
        ' RTmin and TiM hold each day's target minimum and maximum, indexed by day of year. The
        ' first month loop fills them before the second loop reads them, including the next day's
        ' RTmin(dofy + 1).
        Dim rTa(31, 24), RTmin(365), TiM(365) As Single
        Dim ttini(13), Ti(24), Tiz(24) As Single
        Dim hi As Short
        Dim FirstHourTask, LastHourTask As Short
        Dim Fidx, dfdh, dfdh1 As Single
        Dim m, nodx As Short
        Dim TmaxM, TminM As Single
        Dim dofyx, dofyn As Short
        Dim tamind, tamaxd, tmini, tmaxti, Tisum, sum1, sum2 As Single
        Dim hihs, Gcs1, tmini4, TmaxNacht, Tbi, tmaxtent As Single
        Dim Gh1new, Gh2new As Single
        Dim TaminHour(23) As Single
        Dim iBin, smXhi, ismax, ipsumi, tatt As Short
        Dim TempBin(23) As Single
        Dim sum As Single
        Dim Hrisew, Hrisec As Single
        Dim tilim2g, difmin, difmax, tminx, tmaxx, yearTi, yearTcheck, yearTi2 As Single


        jp = 0
        For hi = 0 To 24
            Ti(hi) = 0
            Tiz(hi) = 0
        Next

        For m = 0 To 11
            ttini(m) = MnD.tti(m)
        Next m
        ttini(0) = MnD.tti(12)
        ttini(12) = MnD.tti(1)
        ahC1 = ttini(1)

        ddt = ttini(1) - 0.5
        ' Index 12 of thmaxi and thmini collects the year's extremes; the -50 and 50 seeds are
        ' replaced by real monthly values.
        MnD.thmaxi(12) = -50.0
        MnD.thmini(12) = 50.0
        tmax = -50.0
        tmin = 50.0
        yearTi = 0.0
        yearTcheck = 0.0
        yearTi2 = 0.0
        tmax2 = -50.0
        tmin2 = 50.0

        For m = 0 To 11
            nodx = Sonne.DaysPerMonth(m)
            If MnD.ghi(m) > 0 Then
                ' ddtM turns a day's radiation into a daily range: tddmax 12, tddmin 4 and ghi 4
                ' give 2 per unit, so a day with ghdm 5 gets a 10-degree spread. Without radiation
                ' the spread falls back to 1.
                ddtM = (tddmax(m) - tddmin(m)) / MnD.ghi(m)
            Else
                ddtM = 0.0
            End If
            TmaxM = -100.0
            TminM = 100.0

            For dofm = 0 To nodx - 1
                dofy = dofm + MnD.tnr(m + 1, MnD.sy(m + 1))
                ' ----- day limited between tdayMin and tdayMax
                If (MnD.ghdm(dofy) > 0 And ddtM > 0) Then
                    dtx = MnD.ghdm(dofy) * ddtM
                Else
                    dtx = 1
                End If
                ' The range is centred on the day mean and each side is clipped to the month's
                ' limits, so taday 15 with dtx 10 gives 10 and 20 unless thmini or thmaxi cut in.
                ti1 = MnD.taday(dofy) - dtx / 2
                ti2 = MnD.taday(dofy) + dtx / 2
                If (ti1 < MnD.thmini(m)) Then ti1 = MnD.thmini(m)
                If (ti2 > MnD.thmaxi(m)) Then ti2 = MnD.thmaxi(m)
                '----- No White Surges
                If lokal = 4 And MnD.ktdy(dofy) > 0.4 Then
                    If rdt(332) <= 0.0 Then ti1 = ti1 + 1
                End If

                '---- daily maximum and minimum limited between timax and timin of month
                RTmin(dofy) = ti1
                TiM(dofy) = ti2
                If TiM(dofy) > TmaxM Then
                    TmaxM = TiM(dofy)
                    dofyx = dofy
                End If
                If RTmin(dofy) < TminM Then
                    TminM = RTmin(dofy)
                    dofyn = dofy
                End If
            Next

            ' If no day reached within half a degree of the monthly maximum, only the warmest day
            ' is lifted to thmaxi minus 0.5. The next line does the same for the coldest day, so
            ' each month gets at least one day near each limit.
            If TmaxM < MnD.thmaxi(m) - 0.5 Then TiM(dofyx) = MnD.thmaxi(m) - 0.5
            If TminM > MnD.thmini(m) + 0.5 Then RTmin(dofyn) = MnD.thmini(m) + 0.5

            '----- temp limits for the year
            If MnD.thmaxi(m) > MnD.thmaxi(12) Then MnD.thmaxi(12) = MnD.thmaxi(m)
            If MnD.thmini(m) < MnD.thmini(12) Then MnD.thmini(12) = MnD.thmini(m)
        Next  'month

        '=========================================================

        For m = 0 To 11   'month

            DTbetween = 0

            nodx = Sonne.DaysPerMonth(m)
            For dofm = 0 To nodx - 1
                dofy = dofm + MnD.tnr(m + 1, MnD.sy(m + 1))

                ' -- get sunrise and sunset
                Sonne.Declination(dofy)
                Hrisew = Sonne.Wss
                Hrisec = Sonne.I0(dofy)
                hihs = 0.0
                Gh1new = 0.0
                Gh2new = 0.0
                Gcs1 = 0.0

                iBin = 0
                Fidx = 0.0
                FirstHourTask = 11
                LastHourTask = 14
                dfdh1 = 0.5
                dfdh = 0.5
                ' First pass over the hours. For sunlit hours, TempBin is the running sum of Gh
                ' divided by the running sum of I0, with the same I0 added once per sunlit hour,
                ' and hihs keeps its peak. FirstHourTask and LastHourTask end as the first and
                ' last sunlit hour, or stay 11 and 14 on a day without sun.
                For hi = 0 To 23
                    Sonne.Sonnenwinkel(hi, True)
                    If MnD.sinhs > 0 Then
                        iBin = iBin + 1
                        If iBin = 1 Then FirstHourTask = hi

                        ' collect some sums of hours until sunset: Gall, Gcall
                        Gh1new = Gh1new + MnD.Gh(dofy, hi)
                        Gh2new = Gh2new + Hrisec
                        Gcs1 = Gcs1 + MnD.Gcs(dofy, hi)

                        If Gh2new > 0 Then
                            TempBin(hi) = Gh1new / Gh2new
                        Else
                            TempBin(hi) = 0
                        End If
                        If Gcs1 > 0 Then
                            TaminHour(hi) = Gh1new / Gcs1
                        Else
                            TaminHour(hi) = 0
                        End If
                        If TempBin(hi) > hihs Then
                            hihs = TempBin(hi)
                        End If
                        LastHourTask = hi
                    End If

                    ' dif/dh: during hours with a solar elevation above 5 degrees
                    If MnD.hs * RDTODG > 5 Then
                        Fidx = Fidx + 1
                        If MnD.Gh(dofy, hi) > 0 Then
                            dfdh = (1.0 - MnD.dh(dofy, hi) / MnD.Gh(dofy, hi)) / (1.0 - MnD.gdif(dofy, hi) / MnD.Gcs(dofy, hi))
                            If Fidx = 1 Then
                                dfdh1 = (1.0 - MnD.dh(dofy, hi) / MnD.Gh(dofy, hi)) / (1.0 - MnD.gdif(dofy, hi) / MnD.Gcs(dofy, hi))
                            End If
                        End If
                    End If

                    Tiz(hi) = 0.0

                Next hi


                ' Keeps FirstHourTask at least 3, so the division by it below is never by zero,
                ' and leaves hour 23 for the night branch.
                If LastHourTask > 22 Then LastHourTask = 22
                If FirstHourTask < 3 Then FirstHourTask = 3

                sum = 0.0
                iBin = 0
                dtx = TiM(dofy) - RTmin(dofy)
                ti1 = RTmin(dofy)
                ti2 = TiM(dofy)
                tmaxtent = -100
                smXhi = 0
                ismax = 0
                ipsumi = 0

                For hi = 0 To 23
                    Sonne.Sonnenwinkel(hi, True)
                    ' At midnight the line starts from the previous day's hour 23, which the
                    ' previous iteration already wrote into ta. diff is the hourly step needed to
                    ' reach today's minimum ti1 by FirstHourTask.
                    If hi = 0 Then
                        If dofy > 0 Then
                            TmaxNacht = MnD.ta(dofy - 1, 23)
                        Else
                            ' Day 0 has no previous day, so the start is placed FirstHourTask
                            ' steps of 0.231 + 0.458 * dfdh1 above the minimum.
                            TmaxNacht = RTmin(0) + FirstHourTask * (0.231 + 0.458 * dfdh1)
                        End If
                        diff = (ti1 - TmaxNacht) / FirstHourTask
                    End If

                    If MnD.hs < 0 Or hi < FirstHourTask Or hi > LastHourTask Then
                        If hi <= 12 Then
                            Tiz(hi) = TmaxNacht + diff * (hi + 1)

                            ' When sunrise is after hour 3, the morning is split into thirds: full
                            ' steps up to FirstHourTask/3, half steps up to 2/3, then third steps,
                            ' so the approach flattens. With FirstHourTask 6, hours 0 to 2 take
                            ' full steps, hours 3 and 4 half steps, and hour 5 a third.
                            If FirstHourTask > 3 Then
                                If (hi <= Fix(FirstHourTask / 3)) Then
                                    Tiz(hi) = TmaxNacht + diff * (hi + 1)
                                ElseIf (hi <= Fix(2 * FirstHourTask / 3)) Then
                                    Tiz(hi) = Tiz(hi - 1) + diff * 0.5
                                Else
                                    Tiz(hi) = Tiz(hi - 1) + diff * 0.333
                                End If
                            End If

                        End If
                        If (hi <= 13) Then
                            ' Tbi ends as the last value before daylight and is the base the
                            ' daylight curve rises from.
                            Tbi = Tiz(hi)
                        End If

                        '------ falling temp at night
                        If hi > 12 Then
                            ismax = ismax + 1
                            ' The evening slope is fixed once, at the first non-daylight hour
                            ' after 12. It aims from the previous hour toward the next day's
                            ' minimum over the hours left until tomorrow's sunrise. If that would
                            ' put hour 23 below the larger of today's and tomorrow's minimum, the
                            ' slope is reset to end exactly there. On the last day a fixed cooling
                            ' rate is used, limited by today's minimum.
                            If (ismax = 1) Then
                                slopDt = 0.231 + 0.458 * dfdh
                                If (dofy < MnD.tnr(13, MnD.sy(13)) - 1) Then
                                    tmini4 = Max(RTmin(dofy), RTmin(dofy + 1))
                                Else
                                    tmini4 = ti1
                                End If
                                If (dofy < MnD.tnr(13, MnD.sy(13)) - 1) Then
                                    b2btemp = -(Tiz(hi - 1) - RTmin(dofy + 1)) / (24 - hi + FirstHourTask)
                                    tmh = Tiz(hi - 1) + b2btemp * (23 - hi + 1)
                                    If (tmh < tmini4) Then b2btemp = -(Tiz(hi - 1) - tmini4) / (23 - hi + 1)
                                Else
                                    b2btemp = -(0.231 + 0.458 * dfdh)
                                    tmh = Tiz(hi - 1) + b2btemp * (23 - hi + 1)
                                    If (tmh < ti1) Then b2btemp = -(Tiz(hi - 1) - ti1) / (23 - hi + 1)
                                End If
                            End If
                            Tiz(hi) = Tiz(hi - 1) + b2btemp
                        End If

                    Else                                    ' during day hours
                        smXhi = smXhi + 1
                        If (smXhi = 1) Then
                            If (hihs > 0) Then
                                ' slopDt makes the curve reach ti2 when TempBin hits hihs: with
                                ' Tbi 10, ti2 20 and hihs 0.8, slopDt is 12.5, so TempBin 0.4
                                ' gives 15. After the peak the fall is 1.7 times steeper, so a
                                ' later TempBin of 0.7 gives 20 - 21.25 * 0.1 = 17.875.
                                slopDt = (ti2 - Tbi) / hihs
                                slopPeak = 1.7F * slopDt
                            Else
                                slopDt = 0
                                slopPeak = 0
                            End If
                        End If
                        ' ipsumi is a Short used as a flag, and Not 0 is -1. The rising branch
                        ' therefore runs until TempBin equals hihs sets the flag to -1, and that
                        ' peak hour itself still uses the rising formula.
                        If Not ipsumi Then
                            Tiz(hi) = Tbi + slopDt * TempBin(hi)
                            If (Tiz(hi) > tmaxtent) Then
                                tmaxtent = Tiz(hi)
                            End If
                        Else
                            Tiz(hi) = tmaxtent + slopPeak * (TempBin(hi) - hihs)
                            If (Tiz(hi) > tmaxtent) Then
                                tmaxtent = Tiz(hi)
                            End If
                        End If
                        If TempBin(hi) = hihs Then ipsumi = -1
                        iBin = iBin + 1

                    End If

                    sum = sum + Tiz(hi)

                Next hi 'hour

                sum = sum / 24
                ' Subtracting dt1st per hour lowers the day mean by 11.5 * dt1st, which brings it
                ' close to taday but not exactly onto it. A curve mean of 16 against taday 15
                ' gives dt1st 1/12 and a new mean of about 15.04.
                dt1st = (sum - MnD.taday(dofy)) / 12
                DTbetween = DTbetween + (sum - MnD.taday(dofy))


                For hi = 0 To 23
                    MnD.ta(dofy, hi) = Tiz(hi) - dt1st * hi

                    ' A value more than a degree outside the month's limits is reset to the limit
                    ' itself, not to the limit plus one.
                    If MnD.ta(dofy, hi) < MnD.thmini(m) - 1 Then MnD.ta(dofy, hi) = MnD.thmini(m)
                    If MnD.ta(dofy, hi) > MnD.thmaxi(m) + 1 Then MnD.ta(dofy, hi) = MnD.thmaxi(m)
                Next hi

                '------
            Next dofm   'nextd

            tmaxti = -50
            tmini = 40
            Tisum = 0.0
            sum1 = 0
            sum2 = 0

            For dofm = 0 To nodx - 1
                dofy = MnD.tnr(m + 1, MnD.sy(m + 1)) + dofm

                tamind = 60
                tamaxd = -80
                ' tatt defaults to hour 5. It changes only when an hour before noon sets a new
                ' minimum for the month so far, because tmini is not reset per day.
                tatt = 5

                For hi = 0 To 23
                    If MnD.ta(dofy, hi) > tmaxti Then tmaxti = MnD.ta(dofy, hi)
                    If MnD.ta(dofy, hi) < tmini Then
                        tmini = MnD.ta(dofy, hi)
                        If (hi < 12) Then tatt = hi
                    End If
                    If MnD.ta(dofy, hi) > tamaxd Then tamaxd = MnD.ta(dofy, hi)
                    If MnD.ta(dofy, hi) < tamind Then tamind = MnD.ta(dofy, hi)
                    Tisum = Tisum + MnD.ta(dofy, hi)
                    yearTi = yearTi + MnD.ta(dofy, hi)
                Next
                MnD.taminday(dofy) = tamind
                MnD.tat(dofy) = tatt
                MnD.tamaxday(dofy) = tamaxd
                sum1 = sum1 + tamind
                sum2 = sum2 + tamaxd

            Next

            MnD.tamindm(m) = sum1 / nodx
            MnD.tamaxdm(m) = sum2 / nodx

            '----- Interpolation 2200-2300 (and going back to midnight if too hot) before switching to calendar hours
            If m > 0 Then
                ' A jump of 2 degrees or more between the previous month's last hour 23 and this
                ' month's first hour 1 is replaced by a straight line in fifths, from that day's
                ' hour 21 to this day's hour 2. Hours 22 and 23 get 1/5 and 2/5 of the drop, and
                ' hours 0 and 1 get 3/5 and 4/5. The daily extremes already stored and the
                ' previous month's taday are not recomputed afterwards.
                If Abs(MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) - 1, 23) - MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) + 1 - 1, 1)) >= 2 Then
                    tilim2g = MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) - 1, 21) - MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) + 1 - 1, 2)
                    For hi = 22 To 23
                        MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) - 1, hi) = MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) - 1, 21) - tilim2g * ((hi - 21) / 5)
                    Next
                    For hi = 0 To 1
                        MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) + 1 - 1, hi) = MnD.ta(MnD.tnr(m + 1, MnD.sy(m + 1)) - 1, 21) - tilim2g * ((hi + 3) / 5)
                    Next
                End If
            End If
            ' calculate average temp of each day
            nodx = Sonne.DaysPerMonth(m)

            For dofm = 0 To nodx - 1
                dofy = MnD.tnr(m + 1, MnD.sy(m + 1)) + dofm
                ' taday is overwritten with the mean of the generated hours. Both earlier passes
                ' read it as input for this month, so this step must stay after them. The loop
                ' counter is the shared field MnD.hi.
                MnD.taday(dofy) = 0.0

                For MnD.hi = 0 To 23
                    MnD.taday(dofy) = MnD.taday(dofy) + MnD.ta(dofy, MnD.hi)
                Next
                MnD.taday(dofy) = MnD.taday(dofy) / 24
            Next dofm

            '----
            MnD.minti(m) = tmini
            MnD.maxti(m) = tmaxti

            If tmax < MnD.maxti(m) Then tmax = MnD.maxti(m)
            If tmin > MnD.minti(m) Then tmin = MnD.minti(m)
        Next m 'month

        '=========================================================

        Try
            '----- New section: to reduce the weather variability from year to year
            difmin = tmin - MnD.thmini(12)
            ' difmin and difmax measure how far the generated year's extremes miss the yearly
            ' limits in thmini(12) and thmaxi(12). Any exception in this section is swallowed,
            ' leaving ta as adjusted so far. Single division by zero yields infinity or NaN rather
            ' than throwing.
            difmax = tmax - MnD.thmaxi(12)

            ' Leap years are taken as every fourth year except 2100, so yearTi becomes the mean
            ' over all hours of the year.
            If (MnD.yearx Mod 4) = 0 And MnD.yearx <> 2100 Then
                yearTi = yearTi / (366 * 24)
            Else
                yearTi = yearTi / (365 * 24)
            End If

            If (Math.Abs(difmax) >= 0.5 Or Math.Abs(difmin) >= 0.5) Then
                For m = 0 To 11  'month
                    nodx = Sonne.DaysPerMonth(m)
                    For dofm = 0 To nodx - 1
                        dofy = dofm + MnD.tnr(m + 1, MnD.sy(m + 1))
                        For hi = 0 To 23
                            If (MnD.ta(dofy, hi) > yearTi + 4) Then
                                ' Hours more than 4 degrees above the annual mean are rescaled so
                                ' the hottest hour moves by exactly -difmax and an hour at yearTi
                                ' + 5 stays put. With yearTi 10, tmax 35 and thmaxi(12) 33, 35
                                ' becomes 33 and 25 becomes 24. The cold side mirrors this with
                                ' tmin.
                                MnD.ta(dofy, hi) += -difmax * ((MnD.ta(dofy, hi) - yearTi - 5) / (tmax - yearTi - 5))
                            ElseIf (MnD.ta(dofy, hi) < yearTi - 4) Then
                                MnD.ta(dofy, hi) += -difmin * ((MnD.ta(dofy, hi) - yearTi + 5) / (tmin - yearTi + 5))
                            End If
                            yearTcheck += MnD.ta(dofy, hi)
                            If (tmax2 < MnD.ta(dofy, hi)) Then tmax2 = MnD.ta(dofy, hi)
                            If (tmin2 > MnD.ta(dofy, hi)) Then tmin2 = MnD.ta(dofy, hi)
                        Next
                    Next
                Next
                tminx = tmin2 - MnD.thmini(12)
                tmaxx = tmax2 - MnD.thmaxi(12)

                If (MnD.yearx Mod 4) = 0 And MnD.yearx <> 2100 Then
                    yearTcheck = yearTcheck / (366 * 24)
                Else
                    yearTcheck = yearTcheck / (365 * 24)
                End If

                ' If the reshaping moved the annual mean more than 0.1 from tti(12), every hour is
                ' shifted by the same offset. Daily means and extremes computed earlier are not
                ' updated.
                If (Math.Abs(yearTcheck - MnD.tti(12)) > 0.1) Then
                    yearTi2 = 0
                    For m = 0 To 11  'month
                        nodx = Sonne.DaysPerMonth(m)
                        For dofm = 0 To nodx - 1
                            dofy = dofm + MnD.tnr(m + 1, MnD.sy(m + 1))
                            For hi = 0 To 23
                                MnD.ta(dofy, hi) += MnD.tti(12) - yearTcheck
                                yearTi2 += MnD.ta(dofy, hi)
                            Next
                        Next
                    Next
                End If

                If (MnD.yearx Mod 4) = 0 And MnD.yearx <> 2100 Then
                    yearTi2 = yearTi2 / (366 * 24)
                Else
                    yearTi2 = yearTi2 / (365 * 24)
                End If

            End If
        Catch ex1 As Exception

        End Try
        '======================================================

    End Sub

    ''' <summary>
    ''' Returns the dew point in degrees from temperature TTx and relative humidity RHx in percent,
    ''' using 1/Td = 1/T - 0.000185 ln(RH/100) in kelvin. For 20 degrees, 100 percent gives 20 and
    ''' 50 percent about 9.4. An RHx of 0 is treated as 70. Inputs outside 0 to 100 percent or -80
    ''' to 80 degrees return -999. The untyped parameters are passed ByVal, so the caller's RHx is
    ''' unchanged.
    ''' </summary>
    Function TdfRH(TTx, RHx) As Single
        If (RHx = 0) Then RHx = 70
        If (RHx > 0 And RHx < 101 And TTx > -80 And TTx < 80) Then
            Return ((1 / (273.15 + TTx)) - 0.00018500000000000002 * Log(RHx / 100)) ^ -1 - 273.15
        Else
            Return -999
        End If
    End Function

End Module
