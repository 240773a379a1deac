' Generates hourly dew point and relative humidity for every day of each month from hourly air
' temperature, cloudiness, rain, radiation and wet flags, then builds hourly pressure and the
' quantities derived from it. All of these are module-level arrays shared with the rest of mngen.
' Each month runs in two phases. First, daily dew-point anchors are chained from one day to the
' next and interpolated across the hours; the whole month is regenerated with a higher base
' humidity while its mean misses tdi(mon). The hours are then shifted toward that mean. Monthly
' means are accumulated into index 12 and divided into annual means after the last month.
Imports System.Math
Imports MN8.[Shared].Helper

Partial Module mngen

    Public Sub HumidGen()
        Dim d, d2, dc, dd As Single       'temporary variables
        Dim i, j, k As Single                           'rh estimates
        Dim NODY, o, nobs, ntd As Short
        Dim astr As Single               'temporary variables
        ' Declared As Object, so the Enthalpy call further down is late-bound and resolved at run
        ' time.
        Dim Tpsyt As Object = New Thermodynamics 'enthalpy
        Dim pn As Single 'pressure
        Dim depr, deprr As Single            'correction of the linear depression
        Dim erri, err1, errp As Single, noviters As Short
        Dim argauss, arerr As Single       'autoregressive process
        Dim lastgauss, rhWet, TDSML As Single
        Dim TMAY As Boolean
        Dim ARPROC As Boolean
        Dim Cnt_nTj As Boolean
        Dim max_del_TMB, min_del_TMB As Single
        Dim delta_TBmax, delta_TBmin As Single
        Dim dmm As Single
        Dim mon, mmn As Short                   'monthly loop variable
        Dim Tn, Tx, TnMon, TxMon As Single 'daily min and max dew point, monthly sums
        Dim avtd As Single         'aver. of td
        Dim nhr As Short           'hours with temperature
        Dim y2, z1, z2 As Single

        '***********************************************
        'first we need approximations for Tdew
        '***********************************************

        lastgauss = 0

        ' -999 marks that no hourly dew point has been generated yet, which disables the 4 K step
        ' limit. The variable then keeps the last generated value across hours, days, months and
        ' reruns.
        TDSML = -999

        TMAY = True
        ARPROC = True

        ' Bounds for the uniform random shift of the daily humidity targets j and k. The shift is
        ' drawn from -12 up to, but not including, +12 percentage points.
        max_del_TMB = 12
        min_del_TMB = -12
        Cnt_nTj = True
        ' These bounds only scale the Gaussian noise: 0.3 * (1 - (-1)) gives a factor of 0.6 on
        ' each Gauss() draw.
        delta_TBmax = 1
        delta_TBmin = -1
        ' Rnd with a negative argument reseeds the VB generator, so the later Rnd() draws give the
        ' same sequence on every run.
        dmm = Rnd(-0.153)

        '************
        'data from previous Years
        '************

        For mon = 0 To 12

            ' Index 12 is included here, but it is overwritten with 0 just below so that it can
            ' serve as the accumulator for the annual means.
            rhi(mon) = rhcalc(tdi(mon), tti(mon))

        Next mon
        ' Zeroing index 12 is required because the monthly results are added into it and it is
        ' divided by 12 after the loop. Any failing month later replaces it with -999.
        mmn = 1
        tdi(12) = 0
        rhi(12) = 0
        mxmon(12) = 0
        tsi(12) = 0
        ppi(12) = 0
        tpsi(12) = 0
        enthmon(12) = 0
        precwmon(12) = 0

        ' Standard-atmosphere barometric height formula using the annual temperature tti(12). For
        ' example, altitude 0 gives 1013 hPa.
        pn = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (tti(12) + 288.15), 5.264)

        '///////////////////////////////////////////////////////////////
        '      FILL UP MONTHLY MAX AND MIN TEMPS FROM YEAR TO YEAR
        '///////////////////////////////////////////////////////////////
        For mon = 0 To 11

            ' Copy of the month index that is used when adding tpsi into the annual sum.
            Dim emm As Short = mon

            NODY = DaysPerMonth(mon)

            '///////////////////////////////////////////////////////////////
            '      IF NO OBSERVED DEW TEMPERATURE IS AVAILABLE (ONLE ONE STATION IS ALLOWED TO OBSERVE TD)
            '      EXEC HIS INNER PART OF CYCLE OVER P-STATIONS, ELSE SKIP THIS PART
            '///////////////////////////////////////////////////////////////

            If Not (STyp = 6 And imp_td = True And imp_tdd = False) Or (rh(0, 12) < 0 And rh(100, 12) < 0 And rh(200, 12) < 0 And rh(300, 12) < 0) Then

                ' A monthly dew point outside -80..50 is treated as invalid and rebuilt from the
                ' monthly temperature and humidity.
                If tdi(mon) < -80 Or tdi(mon) > 50 Then tdi(mon) = TdfRH(tti(mon), rhi(mon))
                '      USE SECOND ITERATION IS FACILITATE THE MONTH TO DAY RH RATIO .... TRANSFER OF CHARACTERISTICS

                depr = 0
                ' Counts the reruns of the month. The GoTo at the end jumps back to label 10 with
                ' a larger depr.
                noviters = 0
10:


                ' Base humidity for the month, raised by depr on reruns. For example, rhi = 60
                ' gives 0.79*60 + 23 = 70.4, which is then clamped to 30..95.
                i = 0.79 * rhi(mon) + 23 + depr
                If i > 95 Then i = 95
                If i < 30 Then i = 30

                ' A missing monthly clearness index for type-6 stations is filled from the ratio
                ' ghi/ghex, or set to 0 when ghex is not positive.
                If STyp = 6 And ktm(mon) < 0.01 Then
                    If ghex(mon) > 0 Then
                        ktm(mon) = ghi(mon) / ghex(mon)
                    Else
                        ktm(mon) = 0
                    End If
                End If

                dofm = 1
                'aver temp for month

                dd = 0
                o = 0
                nobs = 0

                For dofm = 0 To NODY - 1
                    ' tnr supplies the day-of-year offset of the month's first day. dofy therefore
                    ' runs through the month in day-of-year terms.
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))

                    ' Days without usable radiation get a fixed 90 % target. Only days with
                    ' radiation get the cloud, rain and random adjustments.
                    If ktdy(dofy) < 0.01 Or ktm(mon) < 0.01 Then
                        j = 90
                    Else
                        j = i


                        'rh modification of the diurnal range (bew = cloudiness)
                        If (bew(dofy, 0) + bew(dofy, 1) + bew(dofy, 2) + bew(dofy, 3) + bew(dofy, 4)) / 5 > 5 Then
                            j -= 5
                            If j < 25 Then j = 25
                            If j > 90 Then j = 90
                        Else
                            j += 5
                            If j > 95 Then j = 95
                            If j < 25 Then j = 25
                        End If


                        'last 24h rainfall

                        If dofy > 1 Then

                            ' Rain above 5 after a dry day adds 6, and rain above 5 after a day
                            ' with at least 5 adds 12. A previous day with rain between 0 and 5
                            ' adds nothing.
                            If rrday(dofy) > 5 And rrday(dofy - 1) = 0 Then
                                j += 6
                                If j > 95 Then j = 95
                            End If
                            If rrday(dofy) > 5 And rrday(dofy - 1) >= 5 Then
                                j += 12
                                If j > 95 Then j = 95
                            End If

                            If dofy > 2 Then
                                ' Three dry days in a row, the earlier two with daily radiation
                                ' (ktdy*ghexdy) above 100, lower the target by 4, floored at 20.
                                ' On day 2 only two days can be checked, so the drop is 3.
                                If rrday(dofy) = 0 And rrday(dofy - 1) = 0 And ktdy(dofy - 1) * ghexdy(dofy - 1) > 100 And rrday(dofy - 2) = 0 And ktdy(dofy - 2) * ghexdy(dofy - 2) > 100 Then
                                    j -= 4
                                    If j < 20 Then j = 20
                                End If
                            Else
                                If rrday(dofy) = 0 And rrday(dofy - 1) = 0 And ktdy(dofy - 1) * ghexdy(dofy - 1) > 100 Then
                                    j -= 3
                                    If j < 20 Then j = 20
                                End If
                            End If
                        Else
                            ' On the first two days of the year only today's rain can be checked,
                            ' and a dry day lowers the target by 2.
                            If rrday(dofy) = 0 Then
                                j -= 2
                                If j < 20 Then j = 20
                            End If
                        End If
                        If ARPROC Then
                            ' Uniform jitter in [-12, 12). It is applied before the final clamp,
                            ' so the result always ends up in 25..97.
                            dmm = Rnd() * (max_del_TMB - min_del_TMB) + min_del_TMB
                            j = j + dmm
                        End If
                    End If


                    If j > 97 Then j = 97
                    If j < 25 Then j = 25

                    ' Only day 0 builds its anchor from temperatures. It uses the observed dew
                    ' point at the hour tat when valid, otherwise the temperature at tat, tat-1 or
                    ' tat+1 converted at humidity j, and finally a monthly or annual temperature
                    ' minus 5.
                    If dofy = 0 Then
                        If ta(dofy, tat(dofy)) <> -999 Then
                            If td(dofy, tat(dofy)) > -50 And td(dofy, tat(dofy)) < 50 Then
                                d = td(dofy, tat(dofy))
                            Else
                                d = TdfRH(ta(dofy, tat(dofy)), j)
                            End If
                        ElseIf ta(dofy, tat(dofy) - 1) <> -999 Then
                            d = TdfRH(ta(dofy, tat(dofy) - 1), j)
                        ElseIf ta(dofy, tat(dofy) + 1) <> -999 Then
                            d = TdfRH(ta(dofy, tat(dofy) + 1), j)
                        Else
                            If dofy > 1 Then
                                If ta(dofy - 1, tat(dofy)) <> -999 Then
                                    d = TdfRH(ta(dofy - 1, tat(dofy)), j)
                                Else
                                    d = TdfRH(tti(mon) - 5, j)
                                End If
                            Else
                                d = TdfRH(tti(0) - 5, j)
                            End If
                        End If
                        d2 = d
                    Else
                        ' Every later day reuses the previous day's next-day anchor dc as its own
                        ' anchor d and keeps the old d as d2. This chain carries across month
                        ' boundaries because d and dc are never reset.
                        d2 = d
                        d = dc
                    End If

                    ' The next-day anchor needs day dofy+1. On day 364 it falls back to the
                    ' current anchor, so the interpolation after tat becomes flat.
                    If dofy < 364 Then

                        If ktdy(dofy + 1) < 0.01 Or ktm(mon) < 0.01 Then
                            k = 90
                        Else
                            k = i

                            ' Mirrors the j rules for the next day, but the rain increments stack.
                            ' For dofy > 1, rain above 5 after a dry day adds 5 + 6, and after a
                            ' wet day adds 10 + 12, each capped at 95.
                            If (bew(dofy + 1, 0) + bew(dofy + 1, 1) + bew(dofy + 1, 2) + bew(dofy + 1, 3) + bew(dofy + 1, 4)) / 5 > 5 Then
                                k -= 5
                                If k < 25 Then k = 25
                                If k > 90 Then k = 90
                            Else
                                k += 5
                                If k > 95 Then k = 95
                                If k < 25 Then k = 25
                            End If
                            If rrday(dofy + 1) = 0 Then
                                k -= 2
                                If k < 20 Then k = 20
                            End If

                            If rrday(dofy + 1) > 5 And rrday(dofy) = 0 Then
                                k += 5
                                If k > 95 Then k = 95
                            End If
                            If rrday(dofy + 1) > 5 And rrday(dofy) >= 5 Then
                                k += 10
                                If k > 95 Then k = 95
                            End If

                            If dofy > 1 Then
                                If rrday(dofy + 1) > 5 And rrday(dofy) = 0 Then
                                    k += 6
                                    If k > 95 Then k = 95
                                End If
                                If rrday(dofy + 1) > 5 And rrday(dofy) >= 5 Then
                                    k += 12
                                    If k > 95 Then k = 95
                                End If

                                If dofy < 363 Then
                                    If rrday(dofy + 1) = 0 And rrday(dofy) = 0 And ktdy(dofy) * ghexdy(dofy) > 100 And rrday(dofy - 1) = 0 And ktdy(dofy - 1) * ghexdy(dofy - 1) > 100 Then
                                        k -= 4
                                        If k < 20 Then k = 20
                                    End If
                                Else
                                    If rrday(dofy + 1) = 0 And rrday(dofy) = 0 And ktdy(dofy) * ghexdy(dofy) > 100 Then
                                        k -= 3
                                        If k < 20 Then k = 20
                                    End If
                                End If
                            Else
                                ' For the first two days of the year, a dry next day lowers k by 2
                                ' here on top of the 2 already taken above.
                                If rrday(dofy + 1) = 0 Then
                                    k -= 2
                                    If k < 20 Then k = 20
                                End If
                            End If


                            If ARPROC Then
                                dmm = Rnd() * (max_del_TMB - min_del_TMB) + min_del_TMB
                                k = k + dmm
                            End If
                        End If


                        If k > 97 Then k = 97
                        If k < 25 Then k = 25
                        ' The next-day anchor follows the same source order as day 0: the observed
                        ' dew point at tat, then the temperature at tat and its neighbours
                        ' converted at humidity k, then the monthly or annual fallback.
                        If ta(dofy + 1, tat(dofy + 1)) <> -999 Then
                            If td(dofy + 1, tat(dofy + 1)) > -50 And td(dofy + 1, tat(dofy + 1)) < 50 Then
                                dc = td(dofy + 1, tat(dofy + 1))
                            Else
                                dc = TdfRH(ta(dofy + 1, tat(dofy + 1)), k)
                            End If
                        ElseIf ta(dofy + 1, tat(dofy + 1) - 1) <> -999 Then
                            dc = TdfRH(ta(dofy + 1, tat(dofy + 1) - 1), k)
                        ElseIf ta(dofy + 1, tat(dofy + 1) + 1) <> -999 Then
                            dc = TdfRH(ta(dofy + 1, tat(dofy + 1) + 1), k)
                        Else
                            If dofy > 1 Then
                                If ta(dofy, tat(dofy + 1)) <> -999 Then
                                    dc = TdfRH(ta(dofy, tat(dofy + 1)), k)
                                Else
                                    dc = TdfRH(tti(mon) - 5, k)
                                End If
                            Else
                                dc = TdfRH(tti(0) - 5, k)
                            End If
                        End If
                    Else
                        dc = d
                    End If


                    ' Anchors are limited to the monthly dew-point range, with the lower limit
                    ' widened by 6 K.
                    If d > dpmx(mon) Then d = dpmx(mon)
                    If dc > dpmx(mon) Then dc = dpmx(mon)
                    If d < (dpmi(mon) - 6) Then d = (dpmi(mon) - 6)
                    If dc < (dpmi(mon) - 6) Then dc = (dpmi(mon) - 6)


                    'TD Impact from Temp.xls_____________________________________________
                    If imp_tdd Then
                        ' With imported daily dew points, all three anchors come from tdday,
                        ' lowered by 1 K. The hourly mean is re-aligned to tdday after the hour
                        ' loop.
                        d = tdday(dofy) - 1
                        If dofy < 364 Then
                            dc = tdday(dofy + 1) - 1
                        Else
                            dc = tdday(dofy)
                        End If
                        If dofy > 0 Then
                            d2 = tdday(dofy - 1) - 1
                        Else
                            d2 = tdday(dofy)
                        End If
                    End If
                    '____________________________________________________________________

                    For hi = 0 To 23
                        ' Hours without air temperature get -999 for dew point and humidity. The
                        ' GoTo skips the month sums, so these hours do not count in dd or o.
                        If ta(dofy, hi) = -999 Then
                            td(dofy, hi) = -999
                            rh(dofy, hi) = -999
                            GoTo 60
                        End If
                        ' The observed branch counts toward nobs, which decides below whether the
                        ' month is treated as fully observed. The observed dew point is capped at
                        ' air temperature.
                        If tdi(mon) > -900 And td(dofy, hi) > -50 And td(dofy, hi) < 50 Then
                            'observed values

                            nobs = nobs + 1

                            If td(dofy, hi) > ta(dofy, hi) Then td(dofy, hi) = ta(dofy, hi)

                            rh(dofy, hi) = rhcalc(td(dofy, hi), ta(dofy, hi))
                        Else

                            'discard impossible data
                            If rh(dofy, hi) > 0 And rh(dofy, hi) <= 100 Then
                                'daily TgiCURVE is available and correkt
                                td(dofy, hi) = TdfRH(ta(dofy, hi), rh(dofy, hi))

                            Else
                                ' Only hours with no valid dew point and no valid preset humidity
                                ' are generated. Hours that already have a dew point in range but
                                ' no monthly value are kept, capped and counted as observed.
                                If td(dofy, hi) < -50 Or td(dofy, hi) > 50 Then
                                    '////////////////////////////////////////////
                                    'assumption: very smooth td change during day
                                    'we want always freez to the "9 o'clock"
                                    '////////////////////////////////////////////

                                    Select Case hi
                                        ' Hours before tat blend from the previous anchor d2
                                        ' toward d. For example, with tat = 9 and hi = 3 the
                                        ' weight is (3+12-2+9)/24 = 22/24.
                                        Case Is < tat(dofy)
                                            'dofy-1
                                            astr = d2 + (d - d2) * (hi + 12 - 2 + tat(dofy)) / 24
                                        Case Is = tat(dofy)
                                            astr = d
                                        ' Hours after tat move from d toward dc. For example, with
                                        ' hi = 15 and a next-day tat of 9 the weight is 6/24.
                                        Case Is > tat(dofy)
                                            If (dofy < 364) Then
                                                'dofy+1
                                                astr = d + (dc - d) * (hi - tat(dofy + 1)) / 24
                                            Else
                                                astr = d + (dc - d) * (hi - tat(dofy)) / 24
                                            End If
                                    End Select

                                    ' The cloud correction applies only on days with daily
                                    ' radiation above 100. A humid day (j > 75) adds 0.5 K for the
                                    ' first hours after tat when it is above 0 °C.
                                    If TMAY Then
                                        'CLOUDINESS CORR OF TG.....Cloudiness is more difficult to obseve during niht time,
                                        'but it is valid that with less cloudiness the Tg increseas (r=-0.3)
                                        If ktdy(dofy) * ghexdy(dofy) > 100 Then

                                            '#############
                                            'High cloudiness
                                            '#############

                                            If j > 75 Then
                                                If hi >= tat(dofy) And hi <= tat(dofy) + 3 And ta(dofy, hi) > 0 Then

                                                    err1 = 0.5
                                                    astr = astr + err1

                                                End If
                                            End If

                                            If hi > tat(dofy) + 3 Then
                                                ' Later sunlit hours that have warmed since tat lose
                                                ' 0.2 K of dew point per K of warming. For example,
                                                ' 5 K warmer gives -1 K.
                                                If Gh(dofy, hi) > 0 And (ta(dofy, hi) - ta(dofy, tat(dofy))) > 0 And ta(dofy, hi) > 0 Then

                                                    '#############################
                                                    '       ->hi -> cloudiness is
                                                    '              more important
                                                    '#############################
                                                    err1 = -0.2 * (ta(dofy, hi) - ta(dofy, tat(dofy)))
                                                    astr = astr + err1

                                                End If
                                            End If

                                        End If
                                    End If


                                    'autoregressive process
                                    If ARPROC Then

                                        ' First-order autoregressive noise: the new error is 0.9
                                        ' times the previous one plus 0.6 * Gauss(). lastgauss
                                        ' persists across hours, days and months.
                                        argauss = 0.3 * Gauss() * (delta_TBmax - delta_TBmin)
                                        arerr = 0.9 * lastgauss + argauss

                                        astr = astr + arerr
                                        lastgauss = arerr
                                    End If


                                    ' Wet flags 1, 2 and 3 raise the hour's humidity by 5, 10 or
                                    ' 15 points within 75..95, 80..97 or 85..98. For example, 60 %
                                    ' with flag 2 becomes 70 % and is then floored to 80 %.
                                    If wet(dofy, hi) = 1 Then
                                        rhWet = rhcalc(astr, ta(dofy, hi))
                                        rhWet = rhWet + 5
                                        If rhWet < 75 Then rhWet = 75
                                        If rhWet > 95 Then rhWet = 95
                                        astr = TdfRH(ta(dofy, hi), rhWet)
                                    End If

                                    If wet(dofy, hi) = 2 Then
                                        rhWet = rhcalc(astr, ta(dofy, hi))
                                        rhWet = rhWet + 10
                                        If rhWet < 80 Then rhWet = 80
                                        If rhWet > 97 Then rhWet = 97
                                        astr = TdfRH(ta(dofy, hi), rhWet)
                                    End If

                                    If wet(dofy, hi) = 3 Then
                                        rhWet = rhcalc(astr, ta(dofy, hi))
                                        rhWet = rhWet + 15
                                        If rhWet < 85 Then rhWet = 85
                                        If rhWet > 98 Then rhWet = 98
                                        astr = TdfRH(ta(dofy, hi), rhWet)
                                    End If

                                    ' Generated hours get a slightly wider band than the anchors:
                                    ' 2 K above the monthly maximum and 4 K below the monthly
                                    ' minimum.
                                    If astr > dpmx(mon) + 2 Then astr = dpmx(mon) + 2
                                    If astr < (dpmi(mon) - 4) Then astr = (dpmi(mon) - 4)


                                    'KORREKTUR UBERGANGSJAHR
                                    If dofy > 0 Or hi > 0 Then


                                        'nicht mehr so sicher - zeitliche korrelation dOBS !
                                        If TDSML > -999 Then
                                            If Abs(astr - TDSML) > 4 Then
                                                If astr - TDSML > 4 Then astr = TDSML + 4
                                                If astr - TDSML < -4 Then astr = TDSML - 4


                                            End If

                                        End If
                                    End If

                                    ' The dew point stored for the hour is capped at air
                                    ' temperature, but TDSML keeps the uncapped value for the next
                                    ' step check.
                                    If astr > ta(dofy, hi) Then

                                        td(dofy, hi) = ta(dofy, hi)

                                    Else
                                        td(dofy, hi) = astr
                                    End If

                                    TDSML = astr
                                Else
                                    nobs = nobs + 1
                                    If td(dofy, hi) > ta(dofy, hi) Then td(dofy, hi) = ta(dofy, hi)
                                End If


                                ' Humidity is recomputed from the final dew point. Dew points at
                                ' or below -50 fall back to a fixed 80 %.
                                If td(dofy, hi) > -50 Then

                                    rh(dofy, hi) = rhcalc(td(dofy, hi), ta(dofy, hi))
                                Else
                                    rh(dofy, hi) = 80

                                End If
                            End If


                        End If

                        ' Month sums over every hour with a temperature, observed or generated.
                        ' They feed the mean used in errp.
                        dd = dd + td(dofy, hi)
                        o = o + 1
60:
                    Next hi

                    ' With imported daily dew points, the hours with a temperature are shifted
                    ' together when their mean is off by more than 0.2 K. They are then capped at
                    ' air temperature again.
                    If imp_tdd Then
                        avtd = 0
                        nhr = 0
                        For hi = 0 To 23
                            If ta(dofy, hi) <> -999 Then
                                avtd = avtd + td(dofy, hi)
                                nhr = nhr + 1
                            End If
                        Next hi
                        If nhr > 0 Then avtd = avtd / nhr
                        ' For example, an hourly mean of 5.5 against tdday = 5.0 lowers every hour
                        ' with a temperature by 0.5 K.
                        If nhr > 0 And Abs(avtd - tdday(dofy)) > 0.2 Then
                            For hi = 0 To 23
                                If ta(dofy, hi) = -999 Then Continue For
                                td(dofy, hi) = td(dofy, hi) - (avtd - tdday(dofy))
                                If td(dofy, hi) > ta(dofy, hi) Then td(dofy, hi) = ta(dofy, hi)
                                rh(dofy, hi) = rhcalc(td(dofy, hi), ta(dofy, hi))
                            Next hi
                        End If
                    End If

                Next dofm

                '///////////////////////////////////////////////////////////////
                '      RELATIVE ERROR IDEAL= AVER DEPRESSION in AV TmaX TMIN - GIVEN AVER DEPRESSION
                '      EVALUATION USING MONTHLY MAX AND MIN TEMPS
                '      ERRP= RELATIVE ERROR IN LINEAR DEPRESSION
                '///////////////////////////////////////////////////////////////

                If STyp = 6 And nobs > NODY * 18 Then
                    erri = 0
                    errp = 0
                Else
                    If o > 0 Then
                        errp = tdi(mon) - dd / o
                    Else
                        errp = tdi(mon) - dd
                    End If
                End If

                If imp_tdd Then errp = 0

                ' When the generated mean misses by more than 2 K, the month is regenerated. From
                ' the fourth rerun on, depr = errp * 0.5 * noviters; for example, errp = 3 on
                ' rerun 4 raises the base humidity by 6. Reruns stop after 20, or once the base
                ' humidity i reaches 85.
                If Abs(errp) > 2 And noviters < 20 And i < 85 Then
                    noviters = noviters + 1
                    If noviters > 3 Then depr = errp * 0.5 * noviters


                    For dofm = 0 To NODY - 1
                        dofy = dofm + tnr(mon + 1, sy(mon + 1))
                        '//////////////////////////////////////////////
                        'we want to calculate the relative humidity from the new dew temp.
                        'therefore it is necessary to remove the wrong entries
                        '//////////////////////////////////////////////

                        For hi = 0 To 23
                            ' Every hour of the month is cleared before the rerun. Otherwise the
                            ' generated values would fall into the observed or preset-humidity
                            ' branches and be kept unchanged.
                            td(dofy, hi) = -999
                            rh(dofy, hi) = -999
                        Next hi

                    Next dofm
                    GoTo 10
                End If '2 < Abs(errp)  And noviters < 20 And i<85

                '///////////////////////////////////////////////////////////////
                '      SHIFT THE DEW TEMPERATURES TOWARDS THE MONTHLY MEAN
                '///////////////////////////////////////////////////////////////
                dd = 0
                noviters = 0
                TnMon = 0
                TxMon = 0
                ' Fine correction: each hour is shifted by errp * 0.025 * (100 - rh), so drier
                ' hours move more. For example, rh = 60 and errp = 2 shift the hour up by 2 K. rh
                ' is not updated inside the loop, so the weights stay the same on each pass.
                Do While Abs(errp) > 0.1 And noviters < 20
                    dd = 0
                    ntd = 0
                    noviters = noviters + 1

                    For dofm = 0 To NODY - 1
                        dofy = dofm + tnr(mon + 1, sy(mon + 1))
                        Tn = 100
                        Tx = -100

                        For hi = 0 To 23
                            If ta(dofy, hi) <> -999 Then
                                deprr = 0.025 * (100 - rh(dofy, hi))
                                td(dofy, hi) = td(dofy, hi) + errp * deprr
                                If td(dofy, hi) > ta(dofy, hi) Then td(dofy, hi) = ta(dofy, hi)
                                ' After the shift, the dew point is held inside the monthly band
                                ' and below air temperature. The air-temperature cap is applied
                                ' again after the band clamp, which can raise the value above air
                                ' temperature.
                                If td(dofy, hi) > dpmx(mon) + 2 Then td(dofy, hi) = dpmx(mon) + 2
                                If td(dofy, hi) < dpmi(mon) - 4 Then td(dofy, hi) = dpmi(mon) - 4
                                If td(dofy, hi) > ta(dofy, hi) Then td(dofy, hi) = ta(dofy, hi)
                                dd = dd + td(dofy, hi)
                                ntd = ntd + 1
                                If td(dofy, hi) > Tx Then Tx = td(dofy, hi)
                                If td(dofy, hi) < Tn Then Tn = td(dofy, hi)
                            End If
                        Next hi

                        TxMon = TxMon + Tx
                        TnMon = TnMon + Tn
                    Next dofm

                    ' The error is only recomputed when more than 18 hours per day carry a
                    ' temperature. Otherwise errp = 0 ends the loop.
                    If ntd > NODY * 18 Then
                        errp = tdi(mon) - dd / ntd
                        TxMon = TxMon / NODY
                        TnMon = TnMon / NODY
                    Else
                        errp = 0
                    End If
                Loop

            Else
                ' Skipped months still get their monthly clearness index, which the pressure
                ' formulas below use.
                If ghex(mon) > 0 Then
                    ktm(mon) = ghi(mon) / ghex(mon)
                Else
                    ktm(mon) = 0
                End If
            End If

            '///////////////////////////////////////////////////////////////
            '      AVERAGE MONTHLY EXTREME HUMIDITY AND AVERAGE PRESSURE
            '///////////////////////////////////////////////////////////////
            dd = 0
            mxmon(mon) = 0
            ntd = 0
            ppi(mon) = 0
            enthmon(mon) = 0
            precwmon(mon) = 0

            ' Three pressures are built per day: z2 from the previous day, z1 from the current day
            ' and y2 from the next day. Each uses the barometric formula plus 20 hPa per unit of
            ' daily clearness above the monthly value.
            For dofm = 0 To NODY - 1
                dofy = dofm + tnr(mon + 1, sy(mon + 1))
                If dofy > 0 Then
                    If taday(dofy - 1) > -999 And ktdy(dofy - 1) > 0 Then
                        z2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (taday(dofy - 1) + 288.15), 5.264) + (ktdy(dofy - 1) - ktm(mon)) * 20
                    Else
                        ' Without a daily temperature, 303.15 = 288.15 + 15 is used, which is the
                        ' same as assuming 15 °C. For example, altitude 500 gives about 957 hPa.
                        z2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / 303.15, 5.264)
                    End If
                Else
                    If taday(dofy) > -999 And ktdy(dofy) > 0 Then
                        z2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (taday(dofy) + 288.15), 5.264) + (ktdy(dofy) - ktm(mon)) * 20
                    Else
                        z2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (303.15), 5.264)
                    End If
                End If
                If taday(dofy) > -999 And ktdy(dofy) > 0 Then
                    z1 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (taday(dofy) + 288.15), 5.264) + (ktdy(dofy) - ktm(mon)) * 20
                Else
                    z1 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (303.15), 5.264)
                End If
                If dofy < 364 Then
                    If taday(dofy + 1) > -999 And ktdy(dofy + 1) > 0 Then

                        y2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (taday(dofy + 1) + 288.15), 5.264) + (ktdy(dofy + 1) - ktm(mon)) * 20

                    Else
                        y2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (303.15), 5.264)

                    End If

                Else
                    If taday(dofy) > -999 And ktdy(dofy) > 0 Then
                        y2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (taday(dofy) + 288.15), 5.264) + (ktdy(dofy) - ktm(mon)) * 20
                    Else
                        y2 = 1013 * Pow(1 - 6.5 * (altitude / 1000) / (303.15), 5.264)
                    End If

                End If
                ' Daily means are rebuilt below unless tdday was imported.
                If imp_tdd = False Then tdday(dofy) = 0
                precwday(dofy) = 0

                For hi = 0 To 23
                    If hi >= 12 Then
                        ' Imported positive pressures at type-6 stations are kept. All other hours
                        ' are linearly interpolated.
                        If STyp = 6 And imp_pp = True And prs(dofy, hi) > 0 Then

                        Else
                            ' Afternoon hours run from z1 toward y2. For example, hi = 18 lies
                            ' 6/24 of the way.
                            prs(dofy, hi) = (hi - 12) / (24) * (y2 - z1) + z1

                        End If
                    Else
                        If STyp = 6 And imp_pp = True And prs(dofy, hi) > 0 Then
                        Else
                            ' Morning hours run from z1 toward z2. For example, hi = 6 gives z1 -
                            ' 0.25*(z1 - z2).
                            prs(dofy, hi) = (hi - 12) / (24) * (z1 - z2) + z1
                        End If
                    End If
                    ' Every hour is added to ppi whether or not it has temperature data, which
                    ' matches the NODY*24 divisor used below.
                    ppi(mon) = ppi(mon) + prs(dofy, hi)

                    If td(dofy, hi) > -900 And ta(dofy, hi) > -900 Then

                        rh(dofy, hi) = rhcalc(td(dofy, hi), ta(dofy, hi))

                        ' Humidity is floored at 10 % for the stored hourly value.
                        If rh(dofy, hi) < 10 Then rh(dofy, hi) = 10

                        ' Mixing ratio in g/kg, computed from the vapour pressure ep of the dew
                        ' point and the hour's pressure.
                        mx(dofy, hi) = 622 * ep(td(dofy, hi)) / (prs(dofy, hi) - ep(td(dofy, hi)))

                        mxmon(mon) = mxmon(mon) + mx(dofy, hi)

                        'precipitable water
                        precw(dofy, hi) = 10 * Exp(-0.075 + 0.07 * td(dofy, hi))
                        precwday(dofy) = precwday(dofy) + precw(dofy, hi)
                        precwmon(mon) = precwmon(mon) + precw(dofy, hi)

                        ' The psychrometric temperature and the enthalpy both use the pressure and
                        ' mixing ratio of the same hour, so the pressure must be filled before
                        ' these lines.
                        tatf(dofy, hi) = Tpsychro(ta(dofy, hi), td(dofy, hi), prs(dofy, hi))
                        tpsi(mon) = tpsi(mon) + tatf(dofy, hi)

                        epy(dofy, hi) = Tpsyt.Enthalpy(ta(dofy, hi), mx(dofy, hi))

                        dd = dd + td(dofy, hi)

                        enthmon(mon) = enthmon(mon) + epy(dofy, hi)
                        ntd = ntd + 1

                        If Not imp_tdd Then tdday(dofy) = tdday(dofy) + td(dofy, hi)
                    End If
                Next hi
                ' The daily sums are divided by 24 whatever the number of hours that were added.
                If Not imp_tdd Then tdday(dofy) = tdday(dofy) / 24
                precwday(dofy) = precwday(dofy) / 24

            Next dofm


            ' A month counts only with more than 18 valid hours per day on average; a 31-day month
            ' needs over 558. Pressure and enthalpy are averaged over all NODY*24 hours.
            If ntd > NODY * 18 Then
                tpsi(mon) = tpsi(mon) / ntd
                tdi(mon) = dd / ntd
                rhi(mon) = rhcalc(tdi(mon), tti(mon))
                mxmon(mon) = mxmon(mon) / ntd
                precwmon(mon) = precwmon(mon) / ntd
                ppi(mon) = ppi(mon) / (NODY * 24)
                enthmon(mon) = enthmon(mon) / (NODY * 24)

                If tpsi(12) <> -999 Then tpsi(12) = tpsi(12) + tpsi(emm)
                ' The annual sums are only added to while they have not been marked -999.
                If tdi(12) <> -999 Then tdi(12) = tdi(12) + tdi(mon)
                If rhi(12) <> -999 Then rhi(12) = rhi(12) + rhi(mon)
                If mxmon(12) <> -999 Then mxmon(12) = mxmon(12) + mxmon(mon)
                If precwmon(12) <> -999 Then precwmon(12) = precwmon(12) + precwmon(mon)
                If ppi(12) <> -999 Then ppi(12) = ppi(12) + ppi(mon)
                If enthmon(12) <> -999 Then enthmon(12) = enthmon(12) + enthmon(mon)
            Else
                ' A failing month marks both its own values and the annual values as -999. Its ppi
                ' and enthmon keep their sums.
                tpsi(mon) = -999
                tdi(mon) = -999
                rhi(mon) = -999
                mxmon(mon) = -999
                precwmon(mon) = -999
                tpsi(12) = -999
                tdi(12) = -999
                rhi(12) = -999
                mxmon(12) = -999
                precwmon(12) = -999
                ppi(12) = -999
                enthmon(12) = -999
            End If
        Next mon

        ' The annual means divide by 12, so they only exist when every month passed the coverage
        ' test.
        If tpsi(12) <> -999 Then tpsi(12) = tpsi(12) / 12

        If tdi(12) <> -999 Then tdi(12) = tdi(12) / 12

        If rhi(12) <> -999 Then rhi(12) = rhi(12) / 12
        If mxmon(12) <> -999 Then mxmon(12) = mxmon(12) / 12
        If precwmon(12) <> -999 Then precwmon(12) = precwmon(12) / 12
        If ppi(12) <> -999 Then ppi(12) = ppi(12) / 12
        If enthmon(12) <> -999 Then enthmon(12) = enthmon(12) / 12


    End Sub


End Module
