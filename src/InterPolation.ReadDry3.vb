' Reads a year of hourly weather data from a random-access file of fixed 324-byte records and
' loads it into the module's shared hourly, daily and monthly arrays. Each record holds six hours
' of 27 short values, and four records make one day, so 1460 records give 365 days of 24 hours.
' While reading, values are scaled and missing ones are marked -999, beam and diffuse radiation
' are made consistent, and daily and monthly sums are built. After the file is closed, those sums
' become daily and monthly means, an annual entry at index 12 and monthly wind directions, and
' then winddir_proportion runs on the results. Any failure inside the read is reported to the
' caller as an exception with the message "104".
Imports System.IO
Imports System.Math
Imports MN8.Shared

Partial Public Module InterPolation
    'neu für OBRIZA Messwerte 8.2.0.26611
    Friend Sub ReadDry3(Filenamein As String)

        '=====================================================================================================================================
        'opens full year METEONORM file, stores infos in global variables
        'MN8 does this BEFORE local stations!
        '=====================================================================================================================================

        Dim bod1 As Short               ' Tag; index
        ' Static, so the buffer is kept between calls; its 162 Shorts (indices 0 to 161) fill
        ' exactly the 324-byte record length passed to FileOpen.
        Static td2(161) As Short        ' Datensatz: 6 Stunden zu je 27 Werten
        Dim ty As Short                 ' Datensatz-Nr. (4 pro Tag)
        Dim by As Short                 ' Loop-index über Stunde
        Dim cg As Short                 ' FileNr. in VB
        Dim cm As Short                 ' loop-index Stunde innerhalb Datensatz
        Dim im As Short                 ' loop-index Monat
        ' Counts only the hours with a non-negative precipitation value, and a month's
        ' precipitation total is kept only if this count exceeds 300.
        Dim Tiefe(13) As Short          ' Anzahl gültiger Niederschlagswerte pro Monat
        Dim Tiefefl(13) As Short        ' Anzahl Stundenwerte pro Monat
        ' Declared as Object, so the Enthalpy call further down is resolved at run time.
        Dim myObjectR As Object = New Helper.Thermodynamics
        Dim niederschlag As Single

        ' The annual slot 12 is cleared here, and the loop inside the Try clears slots 0 to 12
        ' again once the file has opened.
        ffei(12) = 0
        ffni(12) = 0
        tti(12) = 0
        rhi(12) = 0
        ppi(12) = 0
        ghi(12) = 0
        ffi(12) = 0
        tdi(12) = 0
        tpsi(12) = 0
        bgi(12) = 0
        rri(12) = 0
        sdi(12) = 0
        Tiefe(12) = 0

        ' file operationen
        cg = FreeFile()
        Try
            FileOpen(cg, Filenamein, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 324)
            For im = 0 To 12
                rdi(im) = 0
                ' The minimum starts high and the maximum starts low, so the first real daily
                ' value replaces each of them.
                minti(im) = 50
                maxti(im) = -80
                tamindm(im) = 0
                tamaxdm(im) = 0
                ffei(im) = 0
                ffni(im) = 0
                tti(im) = 0
                rhi(im) = 0
                ppi(im) = 0
                ghi(im) = 0
                ffi(im) = 0
                tdi(im) = 0
                tpsi(im) = 0
                bgi(im) = 0
                rri(im) = 0
                sdi(im) = 0
                Tiefe(im) = 0
                mxmon(im) = 0
                Tiefefl(im) = 0
            Next im
            For bod1 = 0 To 365
                rhody(bod1) = 0
            Next
            ty = 0
            ' Starts at -1 so that the first increment on record 1 gives day index 0.
            bod1 = -1
            ' 1460 records = 365 days × 4 records per day, and each record holds 6 hours, so every
            ' day gets hours 0 to 23 in by.
            Do While ty < 1460
                ty = ty + 1
                ' Records 1, 5, 9 and so on start a new day, because ty Mod 4 = 1.
                If ty Mod 4 = 1 Then
                    'Tag Tagesminimum und Maximum setzen
                    bod1 = bod1 + 1 '1
                    SetDay(bod1)
                    by = 0
                    taday(bod1) = 0
                    tdday(bod1) = 0
                    ghdm(bod1) = 0
                    ' The previous day's rain day is counted while im still holds that day's month.
                    If bod1 > 0 And niederschlag > 10 Then rdi(im) = rdi(im) + 1 'mm
                    im = 0
                    ' Maps the 1-based day of year to a month index on a 28-day February; for
                    ' example bod1 = 59 gives day 60, which falls under <= 90, so im = 2.
                    Select Case bod1 + 1
                        Case Is <= 31
                            im = 0
                        Case Is <= 59
                            im = 1
                        Case Is <= 90
                            im = 2
                        Case Is <= 120
                            im = 3
                        Case Is <= 151
                            im = 4
                        Case Is <= 181
                            im = 5
                        Case Is <= 212
                            im = 6
                        Case Is <= 243
                            im = 7
                        Case Is <= 273
                            im = 8
                        Case Is <= 304
                            im = 9
                        Case Is <= 334
                            im = 10
                        Case Is <= 366
                            im = 11
                    End Select
                    ' A day's precipitation total is only complete once the next day starts, so
                    ' it is counted above, before im changes, from the second day on.
                    If bod1 > 0 Then ' d.h. ab 2. Januar
                        ' These monthly minima, maxima and sums are thrown away: after the Try
                        ' block they are reset and rebuilt from the complete daily values.
                        If taminday(bod1) < minti(im) Then minti(im) = taminday(bod1)
                        If tamaxday(bod1) > maxti(im) Then maxti(im) = tamaxday(bod1)
                        tamindm(im) = tamindm(im) + taminday(bod1)
                        tamaxdm(im) = tamaxdm(im) + tamaxday(bod1)
                    End If
                    niederschlag = 0
                    ' Reset to sentinels so the hourly comparisons below set the real daily
                    ' minimum and maximum.
                    taminday(bod1) = 60
                    tamaxday(bod1) = -80
                End If
                ' Reads record number ty (1-based) into td2; the 162 values are six blocks of 27,
                ' one block per hour.
                FileGet(cg, td2, ty, , )
                For cm = 0 To 5 '  Zeit*3 index
                    SetHour(by, True)
                    ' Field k of hour block cm is at td2(k + cm * 27 - 1); for example cm = 2 and
                    ' field 3 gives td2(56). Most fields are stored as tenths and are divided by
                    ' 10 here.
                    FFE(bod1, by) = td2(1 + cm * 27 - 1) / 10
                    FFN(bod1, by) = td2(2 + cm * 27 - 1) / 10
                    ta(bod1, by) = td2(3 + cm * 27 - 1) / 10
                    rh(bod1, by) = td2(4 + cm * 27 - 1) / 10
                    prs(bod1, by) = td2(5 + cm * 27 - 1) / 10
                    ' Raw values of -990 or below mark missing data and are stored as -999; the
                    ' same test is used for several fields below.
                    If td2(6 + cm * 27 - 1) > -990 Then
                        ppt(bod1, by) = td2(6 + cm * 27 - 1) / 10
                    Else
                        ppt(bod1, by) = -999
                    End If
                    Gh(bod1, by) = td2(7 + cm * 27 - 1)
                    ' Negative global radiation is clamped to 0, so the Gh > -990 test further
                    ' down always passes.
                    If Gh(bod1, by) < 0 Then Gh(bod1, by) = 0
                    ird(bod1, by) = td2(8 + cm * 27 - 1)
                    sd(bod1, by) = -999
                    ff(bod1, by) = td2(9 + cm * 27 - 1) / 10
                    td(bod1, by) = td2(10 + cm * 27 - 1) / 10
                    irv(bod1, by) = td2(11 + cm * 27 - 1)
                    ' hi is the same as by, so the arrays indexed with hi below refer to the
                    ' current hour.
                    hi = by
                    bew(bod1, by) = td2(12 + cm * 27 - 1)

                    GkHel(0, bod1, by) = td2(7 + cm * 27 - 1)
                    GkHel(1, bod1, by) = td2(13 + cm * 27 - 1)
                    GkHel(2, bod1, by) = td2(14 + cm * 27 - 1)
                    GkHel(3, bod1, by) = td2(15 + cm * 27 - 1)
                    GkHel(4, bod1, by) = td2(16 + cm * 27 - 1)

                    dh(bod1, by) = td2(17 + cm * 27 - 1)
                    If td2(18 + cm * 27 - 1) > -990 Then
                        Bm(bod1, by) = td2(18 + cm * 27 - 1)
                    Else
                        If dh(bod1, by) > -990 And Gh(bod1, by) > -990 Then
                            ' When beam is missing it is derived as (Gh - dh) / sinhs, then capped
                            ' by Sonne.Beam_max2, and dh is lowered so that Gh = dh + Bm * sinhs
                            ' still holds. Example: Gh = 500, dh = 200 and sinhs = 0.5 give Bm =
                            ' 600; with bmax = 500, Bm becomes 500 and dh becomes 500 - 250 = 250.
                            If sinhs > 0.001 And Gh(bod1, by) - dh(bod1, by) >= 1 Then
                                Bm(bod1, by) = (Gh(bod1, by) - dh(bod1, by)) / sinhs
                                Dim bmax As Single = Sonne.Beam_max2(Gh(bod1, by), sinhs, Gcs(bod1, by), gdif(bod1, by))
                                If Bm(bod1, by) > bmax Then
                                    Bm(bod1, by) = bmax
                                    dh(bod1, by) = Gh(bod1, by) - bmax * sinhs
                                End If
                            Else
                                ' With the sun barely above the horizon, or with diffuse within 1
                                ' of global, beam is set to 0 instead of being divided out.
                                Bm(bod1, by) = 0
                            End If
                        Else
                            Bm(bod1, by) = -999
                        End If
                    End If
                    DkHel(bod1, by) = dh(bod1, by)
                    BnHel(bod1, by) = Bm(bod1, by)

                    If td2(19 + cm * 27 - 1) >= 0 Then ffx(bod1, by) = td2(19 + cm * 27 - 1) / 10 Else ffx(bod1, by) = -999
                    If td2(20 + cm * 27 - 1) > -990 Then tgrd(bod1, by) = td2(20 + cm * 27 - 1) / 10 Else tgrd(bod1, by) = -999
                    ' Values above 1 are taken as hundredths and divided by 100; values of 1 or
                    ' less, including negatives, are stored unchanged.
                    If td2(21 + cm * 27 - 1) > 1 Then albedo(bod1, hi) = td2(21 + cm * 27 - 1) / 100 Else albedo(bod1, hi) = td2(21 + cm * 27 - 1)
                    If td2(22 + cm * 27 - 1) > -990 Then
                        ehx(bod1, by) = td2(22 + cm * 27 - 1) / 100
                    Else
                        ehx(bod1, by) = -999
                    End If
                    If td2(23 + cm * 27 - 1) > -990 Then
                        epy(bod1, by) = td2(23 + cm * 27 - 1) / 10
                    Else
                        epy(bod1, by) = -999
                    End If
                    mx(bod1, by) = td2(24 + cm * 27 - 1) / 100
                    ' If the stored value is not positive but td and prs are present, it is
                    ' recomputed as 622 * ep(td) / (prs - ep(td)).
                    If td(bod1, by) > -990 And mx(bod1, by) <= 0 And prs(bod1, by) > -990 Then
                        mx(bod1, hi) = 622 * ep(td(bod1, hi)) / (prs(bod1, hi) - ep(td(bod1, hi)))
                    End If
                    If td2(25 + cm * 27 - 1) > -990 Then
                        tatf(bod1, by) = td2(25 + cm * 27 - 1) / 10
                    Else
                        ' A missing value here is computed from ta, td and prs with Tpsychro.
                        tatf(bod1, by) = Tpsychro(ta(bod1, by), td(bod1, by), prs(bod1, by))
                    End If

                    'calculate Enthalpy
                    If epy(bod1, by) < -990 Then
                        ' Enthalpy is computed only when both inputs are present; otherwise epy
                        ' stays at -999.
                        If ta(bod1, hi) > -900 And mx(bod1, hi) > -900 Then
                            'should be -999 but while messtp points to grid the calc returns others 
                            epy(bod1, by) = myObjectR.Enthalpy(ta(bod1, hi), mx(bod1, hi))
                        End If
                    End If
                    ' ydry(im) is taken from field 26 of hour 12, and only on the day whose index
                    ' is one more than tnr(im + 1, sy(im + 1)).
                    If by = 12 And bod1 - tnr(im + 1, sy(im + 1)) = 1 Then ydry(im) = td2(26 + cm * 27 - 1)  '    Bodentemperatur am Tagesende !!!
                    dd(bod1, hi) = td2(27 + cm * 27 - 1)
                    ' Daily and monthly sums collect every hour, including any -999 values, and
                    ' are divided into means after the file is closed.
                    taday(bod1) = taday(bod1) + ta(bod1, by)
                    tdday(bod1) = tdday(bod1) + td(bod1, by)
                    ghdm(bod1) = ghdm(bod1) + Gh(bod1, by)
                    If ta(bod1, by) < taminday(bod1) Then taminday(bod1) = ta(bod1, by)
                    If ta(bod1, by) > tamaxday(bod1) Then tamaxday(bod1) = ta(bod1, by)
                    rhody(bod1) = rhody(bod1) + albedo(bod1, hi)
                    If ppt(bod1, by) >= 0 Then niederschlag = niederschlag + ppt(bod1, by)
                    ffei(im) = ffei(im) + FFE(bod1, by)
                    ffni(im) = ffni(im) + FFN(bod1, by)
                    tti(im) = tti(im) + ta(bod1, by)
                    rhi(im) = rhi(im) + rh(bod1, by)
                    ppi(im) = ppi(im) + prs(bod1, by)
                    ghi(im) = ghi(im) + Gh(bod1, by)
                    ffi(im) = ffi(im) + ff(bod1, by)
                    tdi(im) = tdi(im) + td(bod1, by)
                    tpsi(im) = tpsi(im) + tatf(bod1, by)
                    bgi(im) = bgi(im) + bew(bod1, by)
                    mxmon(im) = mxmon(im) + mx(bod1, by)
                    irdmon(im) = irdmon(im) + ird(bod1, by)
                    irvmon(im) = irvmon(im) + irv(bod1, by)
                    ' In a single-line If, the statement after the colon is also conditional, so
                    ' Tiefe counts only the hours with precipitation data.
                    If ppt(bod1, by) >= 0 Then rri(im) = rri(im) + ppt(bod1, by) : Tiefe(im) = Tiefe(im) + 1
                    sdi(im) = -999  'Sonnenscheindauer
                    Tiefefl(im) = Tiefefl(im) + 1
                    by = by + 1
                Next cm
            Loop
            ' The last day has no following day to trigger the count at day start, so its rain day
            ' is counted here.
            If niederschlag > 10 Then  'mm
                rdi(im) = rdi(im) + 1
            End If
            FileClose(cg)
            ' If February, July and October all sum to zero for both radiation and temperature,
            ' the file is taken to hold no data; this exception is caught below and turned into
            ' "104".
            If ghi(1) = 0 And ghi(6) = 0 And ghi(9) = 0 And tti(1) = 0 And tti(6) = 0 And tti(9) = 0 Then
                Throw New Exception("No TMY3 dataset found. " &
                                "Please download file from www.weatherportal.example; " &
                                "filename: " & SKuerzel & "dry3.rdm")
            End If
        Catch ex As Exception
            ' Every exception in the block, whatever its cause, is replaced by one with the
            ' message "104" after the file is closed.
            FileClose(cg)
            Throw New Exception("104") 'Not TMY3 dataset found. 
        End Try
        For im = 0 To 11
            tamindm(im) = 0
            tamaxdm(im) = 0
            minti(im) = 50
            maxti(im) = -50
            For dofm = 0 To DaysPerMonth(im) - 1
                ' Turns day-of-month into day-of-year through tnr and sy, so the monthly mean
                ' minimum and maximum are rebuilt from the complete daily values.
                bod1 = dofm + tnr(im + 1, sy(im + 1))
                If taminday(bod1) < minti(im) Then minti(im) = taminday(bod1)
                If tamaxday(bod1) > maxti(im) Then maxti(im) = tamaxday(bod1)
                tamindm(im) = tamindm(im) + taminday(bod1)
                tamaxdm(im) = tamaxdm(im) + tamaxday(bod1)
            Next
            tamindm(im) = tamindm(im) / DaysPerMonth(im)
            tamaxdm(im) = tamaxdm(im) / DaysPerMonth(im)
        Next

        ' Momentanwerte in Tageswerte umrechnen, negative albedo gegen 0 setzen

        For bod1 = 0 To 365
            ' Hourly sums become daily means; ktdy is the daily mean global radiation divided by
            ' GHmaxDy, and 0 when GHmaxDy is not positive.
            taday(bod1) = taday(bod1) / 24
            tdday(bod1) = tdday(bod1) / 24
            ghdm(bod1) = ghdm(bod1) / 24
            If GHmaxDy(bod1) > 0 Then
                ktdy(bod1) = ghdm(bod1) / GHmaxDy(bod1)
            Else
                ktdy(bod1) = 0
            End If
            ' A day whose albedo sum is not positive gets -999, which the inline comment marks as
            ' no snow.
            If rhody(bod1) > 0 Then
                rhody(bod1) = rhody(bod1) / 24
            Else
                rhody(bod1) = -999 'kein Schnee
            End If
        Next
        ' Monatswerte berechnen
        rdi(12) = 0
        For im = 0 To 11
            rdi(12) = rdi(12) + rdi(im)
            ' Monthly sums become hourly means; for January this divides by 31 * 24 = 744.
            ffei(im) = ffei(im) / (DaysPerMonth(im) * 24)
            ffni(im) = ffni(im) / (DaysPerMonth(im) * 24)
            tti(im) = tti(im) / (DaysPerMonth(im) * 24)
            rhi(im) = rhi(im) / (DaysPerMonth(im) * 24)
            ppi(im) = ppi(im) / (DaysPerMonth(im) * 24)
            ghi(im) = ghi(im) / (DaysPerMonth(im) * 24)
            ffi(im) = ffi(im) / (DaysPerMonth(im) * 24)
            tdi(im) = tdi(im) / (DaysPerMonth(im) * 24)
            tpsi(im) = tpsi(im) / (DaysPerMonth(im) * 24)
            mxmon(im) = mxmon(im) / (DaysPerMonth(im) * 24)
            irdmon(im) = irdmon(im) / (DaysPerMonth(im) * 24)
            irvmon(im) = irvmon(im) / (DaysPerMonth(im) * 24)
            ' The precipitation total stays a monthly sum, not a mean, and it is kept only if more
            ' than 300 hours had data.
            If Tiefe(im) > 300 Then
                rri(im) = rri(im)
            Else
                rri(im) = -999
            End If
            If bgi(im) < 0 Then
                bgi(im) = -999
            Else : bgi(im) = bgi(im) / (DaysPerMonth(im) * 24)
            End If
            sdi(im) = -999
            ' The annual slot adds up monthly means and is divided by 12 after the loop, so every
            ' month carries equal weight whatever its length.
            ffei(12) = ffei(12) + ffei(im)
            ffni(12) = ffni(12) + ffni(im)
            tti(12) = tti(12) + tti(im)
            rhi(12) = rhi(12) + rhi(im)
            ppi(12) = ppi(12) + ppi(im)
            ghi(12) = ghi(12) + ghi(im)
            ffi(12) = ffi(12) + ffi(im)
            tdi(12) = tdi(12) + tdi(im)
            tpsi(12) = tpsi(12) + tpsi(im)
            mxmon(12) = mxmon(12) + mxmon(im)
            irdmon(12) = irdmon(12) + irdmon(im)
            irvmon(12) = irvmon(12) + irvmon(im)
            bgi(12) = -999
            ' Once any month is -999, the annual precipitation stays -999; otherwise it is the sum
            ' of the monthly totals.
            If rri(im) < 0 Or rri(12) < 0 Then rri(12) = -999 Else rri(12) = rri(12) + rri(im)
            sdi(12) = -999 'muss zu Beginn der Clear-Sky-Simulation auf 0 gesetzt werden
            ' Direction comes from the mean east and north components, with an offset of 90 for
            ' positive ffei and 270 for negative ffei. If ffei is 0, the result is 360 for
            ' positive ffni and 180 for negative ffni. If both are 0, ddi keeps its earlier value.
            If ffei(im) > 0 Then
                ddi(im) = 90 - RDTODG * Atan(ffni(im) / ffei(im))
            ElseIf ffei(im) < 0 Then
                ddi(im) = 270 - RDTODG * Atan(ffni(im) / ffei(im))
            ElseIf ffni(im) > 0 Then
                ddi(im) = 360
            ElseIf ffni(im) < 0 Then
                ddi(im) = 180
            End If
        Next im

        ffei(12) = ffei(12) / 12
        ffni(12) = ffni(12) / 12
        tti(12) = tti(12) / 12
        rhi(12) = rhi(12) / 12
        ppi(12) = ppi(12) / 12
        ghi(12) = ghi(12) / 12
        ffi(12) = ffi(12) / 12
        tdi(12) = tdi(12) / 12
        tpsi(12) = tpsi(12) / 12
        mxmon(12) = mxmon(12) / 12
        irdmon(12) = irdmon(12) / 12
        irvmon(12) = irvmon(12) / 12
        bgi(12) = -999
        sdi(12) = -999
        If ffi(12) <= 0 Then
            ddi(12) = -(ddi(12) = ddi(12) / 12) ' k-Kennung für Variable Richtung oder Höhenlage
        ElseIf ffei(12) > 0 Then
            ddi(12) = 90 - RDTODG * Atan(ffni(12) / ffei(12))
        ElseIf ffei(12) < 0 Then
            ddi(12) = 270 - RDTODG * Atan(ffni(12) / ffei(12))
        ElseIf ffni(12) > 0 Then
            ddi(12) = 360
        ElseIf ffni(12) < 0 Then
            ddi(12) = 180
        End If

        ' LoS Table
        winddir_proportion()


        ' These flags are set only after a complete read, so a failed read throws before reaching
        ' them and leaves them unchanged.
        SIF = -1 'G_transm_monate'nötig ???
        SGF = True 'wird in ReadLtp auf false gesetzt

    End Sub

End Module
