' Builds one year of minute-resolution weather data for a location and returns it as a 17-row
' table, with one column per minute plus two header columns. The function first sets module-wide
' state such as location, time zone, adaptation periods and horizon. It then checks the database
' file, the codex and the license key. Next it runs the generators that fill the module's hourly
' and minute arrays. Finally it walks every day and hour, interpolates each hourly value linearly
' to the minute, and copies minute irradiance where it exists. Outcome is reported through a
' status cell rather than by exceptions.
Imports System.IO

Partial Module mnd_module1


    ''' <summary>
    ''' The status is row 0 of column 525601: 0 on success, 12 if the database file is missing, 13
    ''' on a codex mismatch, 199 on a rejected license, the numeric value of an exception message if
    ''' generation fails, or -999 for a later unexpected exception. Callers must check that cell
    ''' before using the data.
    ''' </summary>
    Public Function get_meteo_etu_min(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Int16,
                                      ByVal datapath As String, ByVal outpath As String, ByVal horname As String,
                                      ByVal period_TTX As Int16, ByVal period_GHX As Int16, ByVal Ta_WiMoX As Int16, ByVal Ta_SoMoX As Int16, ByVal Gh_WiMoX As Int16, ByVal Gh_SoMoX As Int16,
                                      ByVal Ta_extrX As Int16, ByVal gh_extrX As Int16, ByVal Ta_yearX As Int16, ByVal Gh_yearX As Int16, ByVal randomseedX As Int16,
                                      ByVal Minutemodel As Int16, ByVal codex As String, ByVal key As String) As mnd_class1.f525602_17s

        ' These module-level settings are fixed on every call, so values left from a previous call
        ' or set elsewhere are overwritten before generation.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0

        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1

        ' Minutemodel 0 selects generator variant 7, which later runs ktmin_gen3; any other value
        ' selects variant 1, which runs ktmin_gen2.
        If Minutemodel = 0 Then gen_variante = 7 Else gen_variante = 1
        option_tmy3 = False

        Dim i As Int16
        Dim n As Long

        Dim result As mnd_class1.f525602_17s

        Try

            ' Every cell, including both header columns, starts as -999, so rows the loop never
            ' writes and unfilled columns read as missing.
            result.Initialize()
            For i = 0 To 16
                For n = 0 To 525601
                    result.fd(i, n) = -999
                Next
            Next

            datadir = datapath
            outputdir = outpath
            ' userdir is only defaulted when empty; the file name is appended directly, so the
            ' directory string must end with a path separator.
            If userdir = "" Then userdir = datapath
            If File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                result.fd(0, 525601) = 12
                Return result
            End If

            ' Any codex other than this fixed string returns status 13 before any location or
            ' license work happens.
            If codex <> "0e47be01-2345-4fd0-bc5e-57ccd4c40546" Then
                result.fd(0, 525601) = 13
                Return result
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or below means unknown and is looked up from the coordinates;
            ' likewise a time zone below -12 is treated as not supplied and computed from the
            ' location.
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage

            ' The license check takes the coordinates, so it runs only after the location is set;
            ' a rejected key returns status 199.
            Dim valid As Boolean = IsLicenseValid(key, lat, lon)

            If valid = False Then
                result.fd(0, 525601) = 199
                Return result
            End If

            SIndexProv = SIndex
            STypProv = STyp
            RandomSeed = randomseedX

            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            FlAziDeg = 0
            FlNeigDeg = 0
            ' Both plane angles are zero before the plane is set.
            Sonne.SetPlane(FlNeigDeg, FlAziDeg)
            Dim mon, mi As Short
            Dim i_h As Long
            Dim min_counter As Long
            Dim snt_s1, snt_d1 As Single

            Dim TLxx As Single
            ' read TLxx-file
            TLxx = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)


            scenX = 0

            ' Only 0 and 1 are accepted for each period switch; anything else falls back to 1. For
            ' temperature, 0 gives 1961 to 1990 and 1 gives 2000 to 2009; for irradiance, 0 gives
            ' 1981 to 1990 and 1 gives 1991 to 2010.
            If period_GHX >= 0 And period_GHX <= 1 Then
                Period_AdaptionR = period_GHX
            Else
                Period_AdaptionR = 1
            End If

            If period_TTX >= 0 And period_TTX <= 1 Then
                Period_Adaption = period_TTX
            Else
                Period_Adaption = 1
            End If

            If Period_Adaption = 0 Then
                beginnPT = 1961
                endPT = 1990
            Else
                beginnPT = 2000
                endPT = 2009
            End If

            If Period_AdaptionR = 0 Then
                beginnPG = 1981
                endPG = 1990
            Else
                beginnPG = 1991
                endPG = 2010
            End If
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX

            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX

            ' With yearx fixed at 2005 above, 2005 Mod 4 is 1, so every sy entry is 0 and tnr's
            ' day offsets are looked up with flag 0.
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For i = 0 To 13
                    sy(i) = 1
                Next
            Else
                For i = 0 To 13
                    sy(i) = 0
                Next
            End If

            InterPolation.set_location_params_dll()
            Dim ta_h, td_h As Single
            Dim ff_h As Single
            Dim iru_h As Single
            Dim ird_h, prs_h As Single
            Dim ppt_h, bew_h As Single
            Dim dholumm_h, dd_h, snt_h As Single


            ' An empty name or "-999" leaves the horizon untouched, "auto" computes a horizon
            ' line, and any other name is read as a file under outputdir.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    horizont.calc_horizonline()
                Else
                    If horname <> "-999" Then
                        Dim pahp = outputdir & horname
                        horizont.HoriChoose(pahp)
                    End If
                End If
            End If
            ' Status is set to 0 before generation so the outer catch can tell a generation error
            ' code apart from a later failure.
            result.fd(0, 525601) = 0
            ' The generators fill the hourly arrays (ta, ff, td and the rest) and the minute
            ' arrays bemi, ghmi and dhmi read below. A failure is recorded through Fix(ex.Message)
            ' but does not stop the rest of the function.
            Try

                ' calculation of Meteonorm 8 irradiance and temp
                calculate_x()
                If gen_variante = 7 Then
                    ktmin_gen3()
                ElseIf gen_variante = 11 Then
                    ktmin_gen5()
                Else
                    ktmin_gen2()
                End If
                diffuse_dirint()
            Catch ex As Exception
                result.fd(0, 525601) = Fix(ex.Message)
            End Try
            ' These run even if generation failed, so the table is still filled from whatever the
            ' arrays hold.
            calc_normtemp()
            calc_hs_mean()

            Dim dholumm_h1, dholumm_d1 As Single
            Dim ta_s1, ta_d1 As Single
            Dim iru_s1, iru_d1 As Single
            Dim ird_s1, ird_d1 As Single
            Dim prs_s1, prs_d1 As Single
            Dim ppt_s1, ppt_d1 As Single
            Dim bew_s1, bew_d1, dd_s1, dd_d1 As Single
            Dim ff_s1, ff_d1 As Single
            Dim td_s1, td_d1 As Single
            ' Both counters start at -1 and are incremented before use, so the first hour is 0 and
            ' the first minute lands in column 0. i_h counts hours across the whole year and
            ' indexes snt, while the other hourly arrays are indexed by day and hour.
            min_counter = -1
            i_h = -1
            For mon = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    ' dofy is the zero-based day of the year: the day within the month plus that
                    ' month's starting offset from tnr for the flag in sy.
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    SetDay(dofy)
                    ' read data from meteonorm
                    For hi = 0 To 23
                        i_h = i_h + 1

                        ' For hours 0 to 22 the next value is the following hour of the same day.
                        ' At hour 23 it is hour 0 of the next day, except on the final day, where
                        ' the current hour is reused so the last half hour of the year stays flat.
                        If hi < 23 Then
                            ta_s1 = ta(dofy, hi + 1)
                            ff_s1 = ff(dofy, hi + 1)
                            td_s1 = td(dofy, hi + 1)
                            iru_s1 = iru(dofy, hi + 1)
                            ird_s1 = ird(dofy, hi + 1)
                            prs_s1 = prs(dofy, hi + 1)
                            ppt_s1 = ppt(dofy, hi + 1)
                            bew_s1 = bew(dofy, hi + 1)
                            dd_s1 = dd(dofy, hi + 1)
                            dholumm_h1 = ghlum(dofy, hi + 1)
                            snt_s1 = snt(i_h + 1)
                        Else
                            'test for final day
                            If sy(1) = -1 Then
                                ' The last-day threshold is 365 when sy(1) is -1 and 364
                                ' otherwise, so with the sy values set above, day 364 is treated
                                ' as the final day.
                                If dofy < 365 Then
                                    ta_s1 = ta(dofy + 1, 0)
                                    ff_s1 = ff(dofy + 1, 0)
                                    td_s1 = td(dofy + 1, 0)
                                    iru_s1 = iru(dofy + 1, 0)
                                    ird_s1 = ird(dofy + 1, 0)
                                    prs_s1 = prs(dofy + 1, 0)
                                    ppt_s1 = ppt(dofy + 1, 0)
                                    bew_s1 = bew(dofy + 1, 0)
                                    dd_s1 = dd(dofy + 1, 0)
                                    dholumm_h1 = ghlum(dofy + 1, 0)
                                    snt_s1 = snt(i_h + 1)
                                Else
                                    ta_s1 = ta(dofy, hi)
                                    ff_s1 = ff(dofy, hi)
                                    td_s1 = td(dofy, hi)
                                    iru_s1 = iru(dofy, hi)
                                    ird_s1 = ird(dofy, hi)
                                    prs_s1 = prs(dofy, hi)
                                    ppt_s1 = ppt(dofy, hi)
                                    bew_s1 = bew(dofy, hi)
                                    dd_s1 = dd(dofy, hi)
                                    dholumm_h1 = ghlum(dofy, hi)
                                    snt_s1 = snt(i_h)
                                End If
                            Else
                                If dofy < 364 Then
                                    ta_s1 = ta(dofy + 1, 0)
                                    ff_s1 = ff(dofy + 1, 0)
                                    td_s1 = td(dofy + 1, 0)
                                    iru_s1 = iru(dofy + 1, 0)
                                    ird_s1 = ird(dofy + 1, 0)
                                    prs_s1 = prs(dofy + 1, 0)
                                    ppt_s1 = ppt(dofy + 1, 0)
                                    bew_s1 = bew(dofy + 1, 0)
                                    dd_s1 = dd(dofy + 1, 0)
                                    dholumm_h1 = ghlum(dofy + 1, 0)
                                    snt_s1 = snt(i_h + 1)
                                Else
                                    ta_s1 = ta(dofy, hi)
                                    ff_s1 = ff(dofy, hi)
                                    td_s1 = td(dofy, hi)
                                    iru_s1 = iru(dofy, hi)
                                    ird_s1 = ird(dofy, hi)
                                    prs_s1 = prs(dofy, hi)
                                    ppt_s1 = ppt(dofy, hi)
                                    bew_s1 = bew(dofy, hi)
                                    dd_s1 = dd(dofy, hi)
                                    dholumm_h1 = ghlum(dofy, hi)
                                    snt_s1 = snt(i_h)
                                End If
                            End If

                        End If
                        ' The previous value is the preceding hour, or hour 23 of the previous day
                        ' at hour 0; on day 0 at hour 0 the current hour is reused, so the first
                        ' half hour of the year is flat.
                        If hi > 0 Then
                            ta_d1 = ta(dofy, hi - 1)
                            ff_d1 = ff(dofy, hi - 1)
                            td_d1 = td(dofy, hi - 1)
                            iru_d1 = iru(dofy, hi - 1)
                            ird_d1 = ird(dofy, hi - 1)
                            prs_d1 = prs(dofy, hi - 1)
                            ppt_d1 = ppt(dofy, hi - 1)
                            bew_d1 = bew(dofy, hi - 1)
                            dd_d1 = dd(dofy, hi - 1)

                            dholumm_d1 = ghlum(dofy, hi - 1)
                            snt_d1 = snt(i_h - 1)
                        Else
                            'test for first day
                            If dofy > 0 Then
                                ta_d1 = ta(dofy - 1, 23)
                                ff_d1 = ff(dofy - 1, 23)
                                td_d1 = td(dofy - 1, 23)
                                iru_d1 = iru(dofy - 1, 23)
                                ird_d1 = ird(dofy - 1, 23)
                                prs_d1 = prs(dofy - 1, 23)
                                ppt_d1 = ppt(dofy - 1, 23)
                                bew_d1 = bew(dofy - 1, 23)
                                dd_d1 = dd(dofy - 1, 23)
                                dholumm_d1 = ghlum(dofy - 1, 23)
                                snt_d1 = snt(i_h - 1)
                            Else
                                ta_d1 = ta(dofy, hi)
                                ff_d1 = ff(dofy, hi)
                                td_d1 = td(dofy, hi)
                                iru_d1 = iru(dofy, hi)
                                ird_d1 = ird(dofy, hi)
                                prs_d1 = prs(dofy, hi)
                                ppt_d1 = ppt(dofy, hi)
                                bew_d1 = bew(dofy, hi)
                                dd_d1 = dd(dofy, hi)
                                dholumm_d1 = ghlum(dofy, hi)
                                snt_d1 = snt(i_h)
                            End If
                        End If
                        ' Each hourly value is treated as the value at minute 30 of its hour. VB's
                        ' / gives a fractional result, so the weight (mi - 30) / 60 runs from -0.5
                        ' at minute 0 to about 0.48 at minute 59. For example, with previous 10,
                        ' current 12 and next 15, minute 0 gives 12 - 0.5 * 2 = 11, minute 30
                        ' gives 12 and minute 45 gives 12 + 0.25 * 3 = 12.75.
                        For mi = 0 To 59
                            min_counter = min_counter + 1
                            ' hs and Azs are read at the end of this minute, after this call, so
                            ' the solar-angle rows use the minute's fractional hour.
                            SetHour(hi + (mi / 60), False)
                            If mi >= 30 Then
                                ta_h = ((mi - 30) / 60) * (ta_s1 - ta(dofy, hi)) + ta(dofy, hi)
                                ff_h = ((mi - 30) / 60) * (ff_s1 - ff(dofy, hi)) + ff(dofy, hi)
                                td_h = ((mi - 30) / 60) * (td_s1 - td(dofy, hi)) + td(dofy, hi)
                                iru_h = ((mi - 30) / 60) * (iru_s1 - iru(dofy, hi)) + iru(dofy, hi)
                                ird_h = ((mi - 30) / 60) * (ird_s1 - ird(dofy, hi)) + ird(dofy, hi)
                                prs_h = ((mi - 30) / 60) * (prs_s1 - prs(dofy, hi)) + prs(dofy, hi)
                                ppt_h = ((mi - 30) / 60) * (ppt_s1 - ppt(dofy, hi)) + ppt(dofy, hi)
                                bew_h = ((mi - 30) / 60) * (bew_s1 - bew(dofy, hi)) + bew(dofy, hi)
                                dholumm_h = ((mi - 30) / 60) * (dholumm_h1 - ghlum(dofy, hi)) + ghlum(dofy, hi)
                                ' Wind direction is not interpolated. The second half of the hour
                                ' takes the next hour's direction and the first half takes the
                                ' previous hour's.
                                dd_h = dd_s1
                                snt_h = ((mi - 30) / 60) * (snt_s1 - snt(i_h)) + snt(i_h)
                            Else
                                ta_h = ((mi - 30) / 60) * (ta(dofy, hi) - ta_d1) + ta(dofy, hi)
                                ff_h = ((mi - 30) / 60) * (ff(dofy, hi) - ff_d1) + ff(dofy, hi)
                                td_h = ((mi - 30) / 60) * (td(dofy, hi) - td_d1) + td(dofy, hi)
                                iru_h = ((mi - 30) / 60) * (iru(dofy, hi) - iru_d1) + iru(dofy, hi)
                                ird_h = ((mi - 30) / 60) * (ird(dofy, hi) - ird_d1) + ird(dofy, hi)
                                prs_h = ((mi - 30) / 60) * (prs(dofy, hi) - prs_d1) + prs(dofy, hi)
                                ppt_h = ((mi - 30) / 60) * (ppt(dofy, hi) - ppt_d1) + ppt(dofy, hi)
                                bew_h = ((mi - 30) / 60) * (bew(dofy, hi) - bew_d1) + bew(dofy, hi)
                                dholumm_h = ((mi - 30) / 60) * (ghlum(dofy, hi) - dholumm_d1) + ghlum(dofy, hi)
                                dd_h = dd_d1
                                snt_h = ((mi - 30) / 60) * (snt(i_h) - snt_d1) + snt(i_h)
                            End If
                            ' The minute value in bemi is used only when it is above the -999
                            ' missing mark and minute global irradiance is positive; otherwise the
                            ' interpolated hourly value is used.
                            If bemi(dofy, hi * 60 + mi) > -999 And ghmi(dofy, hi * 60 + mi) > 0 Then
                                result.fd(0, min_counter) = bemi(dofy, hi * 60 + mi)
                            Else
                                result.fd(0, min_counter) = bew_h
                            End If

                            result.fd(1, min_counter) = dd_h
                            result.fd(2, min_counter) = ff_h
                            ' Row 3 is the interpolated wind speed scaled by 0.97, and row 4 is
                            ' always -999.
                            result.fd(3, min_counter) = ff_h * 0.97
                            result.fd(4, min_counter) = -999
                            result.fd(5, min_counter) = ppt_h
                            result.fd(6, min_counter) = prs_h
                            result.fd(7, min_counter) = ta_h
                            ' Relative humidity is derived from the interpolated dew point and air
                            ' temperature of the same minute.
                            result.fd(8, min_counter) = rhcalc(td_h, ta_h)

                            ' Row 9 is global minus diffuse minute irradiance passed through
                            ' CShort, which rounds it to a whole number, while row 10 keeps the
                            ' diffuse value unrounded.
                            result.fd(9, min_counter) = CShort(ghmi(dofy, hi * 60 + mi) - dhmi(dofy, hi * 60 + mi))
                            result.fd(10, min_counter) = dhmi(dofy, hi * 60 + mi)
                            result.fd(11, min_counter) = dholumm_h
                            result.fd(12, min_counter) = iru_h
                            result.fd(13, min_counter) = ird_h
                            result.fd(14, min_counter) = snt_h
                            ' RDTODG is 180/pi and converts radians to degrees.
                            result.fd(15, min_counter) = hs * RDTODG
                            result.fd(16, min_counter) = Azs * RDTODG
                        Next
                    Next hi

                Next dofm
            Next mon


            'Konsistenz Dateikopf ergaenzen

            If Period_Adaption = 0 Then
                ' Column 525600 records the adaptation periods. Rows 0 and 1 repeat the
                ' temperature period chosen above, and rows 2 and 3 hold the irradiance period.
                result.fd(0, 525600) = 1961
                result.fd(1, 525600) = 1990
            Else
                result.fd(0, 525600) = 2000
                result.fd(1, 525600) = 2009
            End If
            result.fd(2, 525600) = beginnPG
            result.fd(3, 525600) = endPG

            ' Rows 1 to 15 of column 525601 take entry 12 of each summary array. Row 9 reads
            ' dhhmonth when SHF is set and DhMonth otherwise, and row 14 stores SHF itself.
            result.fd(1, 525601) = bgi(12)
            result.fd(2, 525601) = ddi(12)
            result.fd(3, 525601) = ffi(12)
            result.fd(4, 525601) = ppi(12)
            result.fd(5, 525601) = rri(12)
            result.fd(6, 525601) = tti(12)
            result.fd(7, 525601) = rhi(12)
            result.fd(8, 525601) = bkmonth(12)
            If SHF = True Then
                result.fd(9, 525601) = dhhmonth(12)
            Else
                result.fd(9, 525601) = DhMonth(12)
            End If
            result.fd(10, 525601) = ghlumm(12)
            result.fd(11, 525601) = irumon(12)
            result.fd(12, 525601) = irdmon(12)
            result.fd(14, 525601) = SHF
            result.fd(15, 525601) = tt_din

            Return result
        Catch ex As Exception
            ' A status still at 0 becomes -999, while an earlier error code is kept. The partly
            ' filled table is returned either way.
            If result.fd IsNot Nothing AndAlso result.fd(0, 525601) = 0 Then result.fd(0, 525601) = -999
            Return result
        End Try
    End Function

End Module
