' Loads one station's daily climate values from a tab-separated text file into the module's shared
' day-of-year arrays, then condenses them into monthly and annual statistics. The first two lines
' decide which quantities are present, each setting a flag that steers both the parsing and the
' later aggregation. Results go into module-level arrays, with days indexed 0..365 and months
' 0..11 plus slot 12 for the year, and missing values are marked -999. CM_read, DiffuseBeam2 and
' CloudFactor are then called in that order. Failures reset import parameters and surface as
' exceptions whose message is a numeric code.
Partial Public Module InterPolation

    ''' <summary>
    ''' Runs in two guarded phases: parsing, which fails with code 105, and aggregation, which fails
    ''' with code 106; both first call reset_params_Import_Hour. If the first line lacks either
    ''' marker, the sub returns quietly after clearing the arrays, with every imp_*d flag False. The
    ''' loop variables dofy, dofm and hi are not declared here, so their last values persist in
    ''' shared state.
    ''' </summary>
    Friend Sub Import_daily_values(importhourname As String)
        Dim month As Short
        Dim dummy As String
        Dim I, J, K As Short   'loop indizes
        Dim l1 As Short  'length of month
        Dim swictest As Short  'storage variable
        Dim minimum As Short  'here the data set (longname - shortname) starts

        'temporary variables
        Dim cnt_temp(0 To 12, 0 To 9) As Short
        Dim cnt_check As Short
        Dim tagdaily As Single
        Dim rrdaily As Single
        Dim split1(0 To 8) As String
        Dim split2(0 To 14) As String
        Dim mn(0 To 8800) As String
        Dim datenzeile As String
        Dim datenspalten As Short
        Dim inrh As Short
        Dim coef As Single
        Dim i_gh, i_ta, i_ff, i_rr, i_td, i_pp As Short

        minimum = 2
        ' Factor applied to every parsed pressure value, computed from altitude in metres with a
        ' 6.5 K/km lapse and a 303.15 K base. Example: altitude 0 gives 1; altitude 1000 gives (1
        ' - 6.5/303.15)^5.264, about 0.892, so a file value of 1000 is stored as about 892.
        coef = (1 - 6.5 * (altitude / 1000.0F) / (273.15 + 30.0F)) ^ 5.264
        dummy = ""


        ' Cleared up front so that an early return or an exception leaves no quantity marked as
        ' imported from a previous station.
        imp_ghd = False : imp_tad = False : imp_ffd = False : imp_rrd = False : imp_tdd = False : imp_ppd = False

        ' The i_* flags hold 0 or -1, the VB True value, so they are tested directly in If
        ' statements and combined with a bitwise Or below.
        i_gh = 0 '37 'import of global horizontal irradiation
        i_td = 0 '39 'import of dewpoint temperature
        i_ta = 0 '38 'import of air temperature
        i_ff = 0 '40 'import of wind speed
        i_rr = 0 '43 'import of precipitation
        i_pp = 0 '86 'import of air pressure
        inrh = 0


        'delete data from previous station
        For Month = 0 To 11
            l1 = DaysPerMonth(Month)
            For dofm = 0 To l1 - 1
                ' tnr supplies the day-of-year index at which each month starts, so dofm plus that
                ' offset gives dofy.
                dofy = dofm + tnr(Month + 1, sy(Month + 1))
                For hi = 0 To 23
                    ' -999 is the missing-value sentinel; later tests treat anything above -100,
                    ' or above -5 for irradiation, as valid.
                    Gh(dofy, hi) = -999
                    dh(dofy, hi) = -999
                    Bm(dofy, hi) = -999
                    ta(dofy, hi) = -999
                    td(dofy, hi) = -999
                    ppt(dofy, hi) = -999
                    ff(dofy, hi) = -999
                Next hi
                ghdm(dofy) = -999
                ffday(dofy) = -999
                taday(dofy) = -999
                rrday(dofy) = -999
                prsday(dofy) = -999
                tdday(dofy) = -999
                rhday(dofy) = -999
            Next dofm
        Next Month


        'read meta data
        Try
            'fileopen for text file name as imphourfile as actual station
            Dim s As String = Microsoft.VisualBasic.FileIO.FileSystem.ReadAllText(importhourname, System.Text.Encoding.UTF8)

            swictest = 0
            ' Lines are split on LF only, so a CR may remain at each line end; Val stops at the
            ' first non-numeric character, so a trailing CR does not change the values.
            mn = s.Split(Chr(10))
            datenzeile = mn(0)

            ' Both markers are matched case-sensitively anywhere in the first line; if either is
            ' missing, the file is rejected without an error.
            I = InStr(datenzeile, "mn", CompareMethod.Binary)
            J = InStr(datenzeile, "daily", CompareMethod.Binary)

            If I > 0 And J > 0 Then

                swictest = 1
                minimum = 2
                datenzeile = mn(1)
                ' The header row fixes datenspalten, the number of fields read from every data
                ' row.
                split1 = datenzeile.Split(Chr(9)) 'split line at TAB
                datenspalten = split1.Length
                For K = 0 To datenspalten - 1
                    ' Columns are recognised by the first two characters of the header,
                    ' lowercased, so headers such as TA_mean or tt2m both select air temperature;
                    ' unrecognised headers are ignored.
                    Select Case LCase(Left(split1(K), 2))
                        Case "gh"
                            i_gh = -1 'import of global horizontal irradiation
                        Case "ta"
                            i_ta = -1 'import of air temperature
                        Case "tt"
                            i_ta = -1 'import of air temperature
                        Case "td"
                            i_td = -1 'import of dewpoint temperature
                        Case "ff"
                            i_ff = -1 'import of wind speed
                        Case "rr"
                            i_rr = -1 'import of precipitation
                        Case "rh"
                            inrh = -1
                        Case "pp"
                            i_pp = -1 'import of air pressure

                    End Select

                Next K


            End If

            ' swictest is still 0 here when the markers are absent: the arrays stay at -999 and no
            ' exception is raised.
            If swictest = 0 Then
                Exit Sub
            End If

            For I = minimum To mn.Length - 1
                datenzeile = mn(I)
                ' Blank lines are skipped, including the empty string after a trailing newline.
                If String.IsNullOrWhiteSpace(datenzeile) Then Continue For
                ' A row with fewer fields than the header throws at split2(K), and the Catch turns
                ' this into error 105; non-numeric fields read as 0 through Val.
                split2 = datenzeile.Split(Chr(9)) 'split line at TAB
                For K = 0 To datenspalten - 1
                    ' The same two-character key drives the parse. A one-character header m sets
                    ' the month, dy gives a 1-based day of year directly, and dm gives a 1-based
                    ' day of month converted with the month already read from this row, so the m
                    ' column must come before dm.
                    Select Case LCase(Left(split1(K), 2))
                        Case "m"
                            month = CShort(Val(split2(K))) - 1
                        Case "dy"
                            dofy = CShort(Val(split2(K))) - 1
                        Case "dm"
                            dofm = CShort(Val(split2(K))) - 1
                            dofy = dofm + tnr(month + 1, sy(month + 1))
                        Case "gh"
                            ' Values are stored only when dofy lies in 0..365; rows with day
                            ' numbers outside that range are dropped silently.
                            If dofy >= 0 And dofy <= 365 Then
                                ghdm(dofy) = Val(split2(K))
                            End If
                        Case "ta"

                            If dofy >= 0 And dofy <= 365 Then
                                taday(dofy) = Val(split2(K))
                            End If
                        Case "tt"

                            If dofy >= 0 And dofy <= 365 Then
                                taday(dofy) = Val(split2(K))
                            End If
                        Case "td"

                            If dofy >= 0 And dofy <= 365 Then
                                tdday(dofy) = Val(split2(K))
                            End If

                        Case "rr"
                            If dofy >= 0 And dofy <= 365 Then
                                rrday(dofy) = Val(split2(K))
                            End If
                        Case "ff"
                            If dofy >= 0 And dofy <= 365 Then
                                ffday(dofy) = Val(split2(K))
                            End If
                        Case "pp"
                            If dofy >= 0 And dofy <= 365 Then
                                ' Pressure is scaled by coef as it is read, so prsday holds the
                                ' adjusted value rather than the file value.
                                prsday(dofy) = CSng(Val(split2(K))) * coef
                            End If
                        Case "rh"
                            If dofy >= 0 And dofy <= 365 Then
                                rhday(dofy) = Val(split2(K))
                            End If
                    End Select

                Next K
            Next I
        Catch ex As Exception
            ' Any failure in reading or parsing, including a missing file, is reported as code 105
            ' after the import parameters are reset.
            Call reset_params_Import_Hour()
            Throw New Exception("105")
        End Try


        'START import daily data
        Try

            'Initialisation
            ghi(12) = 0
            ' Slot 12 of each monthly array accumulates the annual value; it starts at 0 and stays
            ' at -999 once any month fails the completeness test.
            dhi(12) = 0
            bni(12) = 0
            tdi(12) = 0
            tti(12) = 0
            ffi(12) = 0
            rri(12) = 0
            rdi(12) = 0
            ddi(12) = 0
            irdmon(12) = 0


            ppi(12) = 0


            For Month = 0 To 11
                l1 = DaysPerMonth(Month)
                cnt_temp(Month, 0) = 0
                ghi(Month) = 0
                For dofm = 0 To l1 - 1
                    dofy = dofm + tnr(Month + 1, sy(Month + 1))

                    'count hours to verify rates of availability
                    cnt_check = 0
                    tagdaily = 0

                    ' Called for each day before ghexdy(dofy) is read in the same iteration.
                    Declination(dofy)
                    'count valid data days of month
                    If ghdm(dofy) > -5.0 Then
                        ' Irradiation counts as valid above -5, a looser bound than the -100 used
                        ' for the other quantities.
                        ghi(Month) = ghi(Month) + ghdm(dofy) ' count sum of hourly irradiation to compute monthly average
                        cnt_temp(Month, 0) = cnt_temp(Month, 0) + 1
                    End If
                    'day kt of from monthly means
                    If ghexdy(dofy) > 0 Then
                        ' Daily clearness index is irradiation divided by ghexdy. Days with ghexdy
                        ' not above 0 get 0, while days with ghexdy above 0 but no positive
                        ' irradiation get -999.
                        If ghdm(dofy) > 0 Then
                            ktdy(dofy) = ghdm(dofy) / ghexdy(dofy)
                        Else
                            ktdy(dofy) = -999.0
                        End If
                    Else
                        ktdy(dofy) = 0.0
                    End If


                Next dofm
                'GHI monthly average
                If cnt_temp(Month, 0) > l1 * 0.8 Then
                    ' A month qualifies only with more than 80% valid days: a 31-day month needs
                    ' 25 (more than 24.8), a 30-day month needs 25 (more than 24), and a 28-day
                    ' month needs 23 (more than 22.4). The annual slot sums the monthly means and
                    ' is divided by 12 after the loop.
                    ghi(Month) = ghi(Month) / cnt_temp(Month, 0)
                    If ghi(12) <> -999 Then ghi(12) = ghi(12) + ghi(Month)
                Else
                    ghi(Month) = -999
                    ghi(12) = -999
                End If


                ' The flags are -1 or 0, so the bitwise Or is nonzero if any is set.
                If (i_td Or i_ta Or i_rr Or i_ff Or inrh Or i_pp) <> 0 Then

                    'AT: reset of layercounters
                    cnt_temp(Month, 3) = 0
                    ' The accumulators are zeroed only inside this block. In cnt_temp, column 3
                    ' holds dewpoint counts, 4 temperature, 5 rain, 6 wind and 8 pressure, while
                    ' column 0 holds irradiation.
                    tdi(Month) = 0.0
                    cnt_temp(Month, 4) = 0
                    tti(Month) = 0.0
                    cnt_temp(Month, 5) = 0
                    rri(Month) = 0
                    rdi(Month) = 0
                    cnt_temp(Month, 6) = 0
                    ffi(Month) = 0

                    cnt_temp(Month, 8) = 0
                    ppi(Month) = 0


                    'AT: Loop through: testing the completeness of the station by calculating monthly means of relative humidity
                    For dofm = 0 To l1 - 1
                        dofy = dofm + tnr(Month + 1, sy(Month + 1))
                        rrdaily = 0
                        If inrh <> 0 Then

                            ' With a humidity column, dewpoint is derived from temperature and rh
                            ' for every day, replacing any td column, and i_td is forced to -1 so
                            ' that dewpoint is treated as imported from here on.
                            tdday(dofy) = TdfRH(taday(dofy), rhday(dofy))
                            If tdday(dofy) > -100 Then
                                tdi(Month) = tdi(Month) + tdday(dofy)
                                cnt_temp(Month, 3) = cnt_temp(Month, 3) + 1
                            End If
                            i_td = -1
                        Else
                            'AT: Temperature auto-input regardless td measurement
                            If i_td Then

                                ' swictest is always 1 once this point is reached, so with a td
                                ' column the daily rh is derived from dewpoint and temperature.
                                If swictest = 1 Then
                                    rhday(dofy) = rhcalc(tdday(dofy), taday(dofy))
                                Else
                                    tdday(dofy) = TdfRH(taday(dofy), rhday(dofy))
                                End If
                                If tdday(dofy) > -100 Then
                                    tdi(Month) = tdi(Month) + tdday(dofy)
                                    cnt_temp(Month, 3) = cnt_temp(Month, 3) + 1
                                End If
                            End If
                        End If

                        'temperature
                        If i_ta Then
                            If taday(dofy) > -100 Then
                                tti(Month) = tti(Month) + taday(dofy)
                                cnt_temp(Month, 4) = cnt_temp(Month, 4) + 1
                            End If
                            'not defined yet TnUnix and TxUnix
                            taminday(dofy) = -999
                            tamaxday(dofy) = -999
                        End If

                        'rain
                        If i_rr Then
                            ' Valid rain days are counted for the 80% test, but the monthly rain
                            ' value stays a sum rather than a mean.
                            If rrday(dofy) > -100 Then
                                rri(Month) = rri(Month) + rrday(dofy)
                                cnt_temp(Month, 5) = cnt_temp(Month, 5) + 1
                            End If
                            rrdaily = rrdaily + rrday(dofy)
                        End If

                        'windspeed
                        If i_ff Then
                            If ffday(dofy) > -100 Then
                                ffi(Month) = ffi(Month) + ffday(dofy)
                                cnt_temp(Month, 6) = cnt_temp(Month, 6) + 1
                            End If
                        End If

                        'pressure
                        If i_pp Then
                            If prsday(dofy) > -100 Then
                                ppi(Month) = ppi(Month) + prsday(dofy)
                                cnt_temp(Month, 8) = cnt_temp(Month, 8) + 1
                            End If
                        End If
                        'count wet days with rain > 1mm
                        If i_rr Then
                            ' rrdaily holds only this day's rain, so a day counts as wet at 1 mm
                            ' or more; a missing day at -999 never counts.
                            If rrdaily >= 1 Then
                                rdi(Month) = rdi(Month) + 1
                            End If
                        End If

                    Next dofm
                End If

                'AT: Calculating of monthly sums or mean values only if at least 80% of monthly data are available
                'same procedure for ta through i_ta, ff through i_ff, rain through i_rr

                'tdi want -999 if temperature handled as i_ta
                If i_td <> 0 Then
                    ' Dewpoint follows the same 80% rule; without any dewpoint or humidity source,
                    ' both the month and the year are marked -999.
                    If cnt_temp(Month, 3) > l1 * 0.8 Then
                        tdi(Month) = tdi(Month) / cnt_temp(Month, 3)
                        If tdi(12) <> -999 Then
                            tdi(12) = tdi(12) + tdi(Month)
                        End If
                    Else
                        tdi(Month) = -999
                        tdi(12) = -999
                    End If
                Else
                    tdi(Month) = -999
                    tdi(12) = -999
                End If
                If i_ta Then
                    If cnt_temp(Month, 4) > l1 * 0.8 Then
                        tti(Month) = tti(Month) / cnt_temp(Month, 4)
                        If tti(12) <> -999 Then
                            tti(12) = tti(12) + tti(Month)
                        End If
                    Else
                        tti(Month) = -999
                        tti(12) = -999
                    End If
                Else
                    tti(Month) = -999
                    tti(12) = -999
                End If
                If i_rr Then
                    If cnt_temp(Month, 5) > l1 * 0.8 Then
                        ' Dividing by 1 keeps rain and wet days as monthly totals. Their slot 12
                        ' values become yearly totals, because they are not divided by 12 after
                        ' the loop.
                        rri(Month) = rri(Month) / 1
                        rdi(Month) = rdi(Month) / 1
                        If rri(12) <> -999 Then
                            rri(12) = rri(12) + rri(Month)
                        End If
                        If rdi(12) <> -999 Then
                            rdi(12) = rdi(12) + rdi(Month)
                        End If
                    Else
                        rri(Month) = -999
                        rri(12) = -999
                        rdi(Month) = -999
                        rdi(12) = -999
                    End If
                Else
                    rri(Month) = -999
                    rri(12) = -999
                    rdi(Month) = -999
                    rdi(12) = -999
                End If
                If i_ff Then
                    If cnt_temp(Month, 6) > l1 * 0.8 Then
                        ffi(Month) = ffi(Month) / cnt_temp(Month, 6)
                        If ffi(12) <> -999 Then
                            ffi(12) = ffi(12) + ffi(Month)
                        End If
                    Else
                        ffi(Month) = -999
                        ffi(12) = -999
                    End If
                Else
                    ffi(Month) = -999
                    ffi(12) = -999
                End If
                ' Pressure gets the 80% rule only when a pressure column was found.
                If i_pp Then
                    If cnt_temp(Month, 8) > l1 * 0.8 Then
                        ppi(Month) = ppi(Month) / cnt_temp(Month, 8)
                        If ppi(12) <> -999 Then
                            ppi(12) = ppi(12) + ppi(Month)
                        End If
                    Else
                        ppi(Month) = -999
                        ppi(12) = -999
                    End If
                End If

            Next Month
            ' Annual means are the average of the 12 monthly means, not of the days; -999 carries
            ' through when any month failed.
            If ghi(12) <> -999 Then
                ghi(12) = ghi(12) / 12
            Else
                ghi(12) = -999
            End If
            If tdi(12) <> -999 Then
                tdi(12) = tdi(12) / 12
            Else
                tdi(12) = -999
            End If
            If tti(12) <> -999 Then
                tti(12) = tti(12) / 12
            Else
                tti(12) = -999
            End If
            If ffi(12) <> -999 Then
                ffi(12) = ffi(12) / 12
            Else
                ffi(12) = -999
            End If
            If ppi(12) <> -999 Then
                ppi(12) = ppi(12) / 12
            Else
                ppi(12) = -999
            End If


            'Calculation of:
            'air temperature
            'minimum and maximum temperature is only possible if temperature is available as hourly data
            If i_ta <> 0 Then
                For Month = 0 To 11
                    l1 = DaysPerMonth(Month)
                    'daily/monthly temperature is read before so deleting is unnecessary
                    minti(Month) = -999
                    maxti(Month) = -999
                    tamindm(Month) = -999
                    tamaxdm(Month) = -999
                    For dofm = 0 To l1 - 1
                        dofy = dofm + tnr(Month + 1, sy(Month + 1))
                        taminday(dofy) = -999
                        tamaxday(dofy) = -999
                    Next dofm
                Next Month

                ' CM_read, DiffuseBeam2 and CloudFactor run in this order in both branches; here
                ' they run after the extremes are cleared and before rh is recomputed.
                CM_read()
                DiffuseBeam2()
                CloudFactor()

                'AT: Calculating monthly and yearly rh aus tdi and tw
                If i_td Then

                    'CRH calculation rhmon
                    For Month = 0 To 11
                        l1 = DaysPerMonth(Month)
                        dofy = dofm + tnr(Month + 1, sy(Month + 1))
                        For dofm = 0 To l1 - 1
                            dofy = tnr(Month + 1, sy(Month + 1)) + dofm
                            If tdday(dofy) > -100 And taday(dofy) > -100 Then
                                ' Relative humidity is the ratio of ep at dewpoint to ep at air
                                ' temperature, times 100; equal temperatures give 100, and a
                                ' missing input gives -999. This overwrites any rh read from the
                                ' file.
                                rhday(dofy) = ep(tdday(dofy)) / ep(taday(dofy)) * 100
                            Else
                                rhday(dofy) = -999
                            End If
                        Next dofm
                    Next Month
                Else
                    'no rh available
                    For Month = 0 To 11
                        l1 = DaysPerMonth(Month)
                        dofy = dofm + tnr(Month + 1, sy(Month + 1))
                        For dofm = 0 To l1 - 1
                            dofy = tnr(Month + 1, sy(Month + 1)) + dofm
                            rhday(dofy) = -999
                        Next dofm
                    Next Month
                End If

                ' Records that temperature came from the file; the other branch sets it True.
                generate_temperature_for_hourlyimportdata = False

            Else
                CM_read()
                'aus Sinusverlauf groblich interpolierte Daten auf tadaily(365) loeschen
                For dofy = 0 To 365
                    ' This clearing happens after CM_read, so whatever taday held while CM_read
                    ' ran is discarded; taday is cleared again in the month loop below.
                    taday(dofy) = -999
                Next dofy

                'Calculation of minimum and maximum temperature from monthly temperature datasets
                DiffuseBeam2()
                CloudFactor()
                For Month = 0 To 11
                    minti(Month) = -999
                    maxti(Month) = -999
                    tamindm(Month) = -999
                    tamaxdm(Month) = -999
                    l1 = DaysPerMonth(Month)
                    dofy = dofm + tnr(Month + 1, sy(Month + 1))
                    For dofm = 0 To l1 - 1
                        dofy = tnr(Month + 1, sy(Month + 1)) + dofm

                        taday(dofy) = -999
                        taminday(dofy) = -999
                        tamaxday(dofy) = -999
                    Next dofm
                Next Month

                generate_temperature_for_hourlyimportdata = True

                For Month = 0 To 11
                    l1 = DaysPerMonth(Month)
                    dofy = dofm + tnr(Month + 1, sy(Month + 1))
                    For dofm = 0 To l1 - 1
                        dofy = tnr(Month + 1, sy(Month + 1)) + dofm
                        rhday(dofy) = -999
                    Next dofm
                Next Month

            End If

            ' imp_td follows i_td, which a humidity column may have forced on, so it can be True
            ' without a td column.
            imp_ghd = (Not i_gh = 0)
            imp_tad = (Not i_ta = 0)
            imp_tdd = (Not i_td = 0)
            imp_ffd = (Not i_ff = 0)
            imp_ppd = (Not i_pp = 0)
            imp_rrd = (Not i_rr = 0)



            'common irradiation data
            imp_gh = (Not i_gh = 0)
            imp_ta = (Not i_ta = 0)
            imp_ff = (Not i_ff = 0)
            imp_rr = (Not i_rr = 0)
            imp_td = (Not i_td = 0)
            imp_pp = (Not i_pp = 0)


            'copy processed monthly data
            If imp_gh Then
                ' Each copy includes slot 12, so the annual value travels with the monthly ones;
                ' pressure results are not copied to an _imp array.
                For Month = 0 To 12
                    ghi_imp(Month) = ghi(Month)
                Next
            End If

            If imp_ta Then
                For Month = 0 To 12
                    tti_imp(Month) = tti(Month)
                Next
            End If

            If imp_ff Then
                For Month = 0 To 12
                    ffi_imp(Month) = ffi(Month)
                Next
            End If
            If imp_rr Then
                For Month = 0 To 12
                    rri_imp(Month) = rri(Month)
                    rdi_imp(Month) = rdi(Month)
                Next
            End If
            If imp_td Then
                For Month = 0 To 12
                    tdi_imp(Month) = tdi(Month)
                Next
            End If


        Catch ex As Exception
            ' Failures during aggregation, including errors raised by the called routines, are
            ' reported as code 106.
            Call reset_params_Import_Hour()
            Throw New Exception("106")
        End Try

    End Sub


End Module
