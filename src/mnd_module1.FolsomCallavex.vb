' Generates a one-year synthetic weather series for a location: at minute resolution in
' get_meteo_folsom_min, and hourly in get_meteo_callavex. Each function sets module-wide settings,
' checks for a database file, an access code and a license, then runs the shared calculate_x
' pipeline and copies its arrays into a fixed-size result. Both work through module-level state,
' so location, time zone, seed and model flags must be assigned before set_location_params_dll and
' calculate_x run, and a later call overwrites an earlier call's settings. The last column of each
' result holds a status code in row 0 and annual summaries, and every other slot starts at -999.
Imports System.Math
Imports System.IO
Imports mnd_70.mnd_class1
Imports MN8.Shared
#Disable Warning BC42015 ' Functions without 'Return' statements return nothing
#Disable Warning BC42105 ' Functions without 'Return' statements return nothing
#Disable Warning BC42016 ' Potential derefence of Null value
Partial Public Module mnd_module1


    ''' <summary>
    ''' Returns 8 rows by 525600 minutes (365 × 1440): global and diffuse irradiance from minute
    ''' arrays, temperature, humidity and wind speed interpolated between hours, rain redistributed
    ''' within the hour, and per-hour and per-day values repeated across minutes. Columns 525601 and
    ''' 525602 hold the status, the index-12 summaries, the time zone and the altitude. Minutemodel
    ''' 0 selects gen_variante 7; any other value selects 1.
    ''' </summary>
    Public Function get_meteo_folsom_min(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, Impdata As impdata4, datapath As String, randomseedx As Short, Minutemodel As Short, codex As String, key As String) As f525603_8s
        Dim h1s, h2s, h1i, h2i, h1a, h2a, h1t, h2t, h1f, h2f, h1d, h2d, h1r, h2r, ff1, ff2, p1g, p2g, p1i, p2i As Single
        Dim ri, ri1, at1, at2 As Single
        Dim td1, td2 As Single
        Dim c1, c2, pcl As Single
        Dim k As Long
        Dim m As Long
        Dim mk As Short
        Dim sctot As Single
        Dim i, ii As Integer
        Dim rix1i, rix2i, taix1i, taix2i, ttix1i, ttix2i, ffix1i, ffix2i, ddix1i, ddix2i, rrix1i, rrix2i, ghiprov As Single
        Dim tai, tdi, ffm As Single

        ' Set before the Try, so the function returns Nothing if it fails before Initialize runs.
        get_meteo_folsom_min = Nothing

        ''' folsom specials

        SIndex = 0
        SName = "folsom"
        STyp = 5
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 98
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30

        gen_variante = 7
        If Minutemodel <> 0 Then
            gen_variante = 1
        Else
            gen_variante = 7
        End If

        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)


        Try

            ' Initialize must run before fd is written. The loops then set all 8 × 525602 slots to
            ' -999, so any slot the function never reaches reads as -999.
            get_meteo_folsom_min.Initialize()

            For k = 0 To 7
                For m = 0 To 525601
                    get_meteo_folsom_min.fd(k, m) = -999.0
                Next m
            Next k

            datadir = datapath

            'folsom end


            If userdir = "" Then
                userdir = datapath
            End If
            ' Status 12: the database file is missing. userdir falls back to datapath when empty,
            ' and the path is joined by plain concatenation, so the directory string must end with
            ' a separator.
            If IO.File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                get_meteo_folsom_min.fd(0, 525601) = 12
                Exit Function
            End If
            ' Status 13: codex differs from the expected access code. The function exits before
            ' any location global is assigned.
            If codex <> "<FOLSOM_ACCESS_CODE>" Then
                get_meteo_folsom_min.fd(0, 525601) = 13
                Exit Function
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower counts as unknown and is looked up from the
            ' coordinates.
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            ' A time zone below -12 counts as unknown and is computed from the coordinates. Only
            ' in that branch is IZZone assigned; otherwise it keeps its earlier value, which is
            ' still written to fd(1, 525602) at the end.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage

            ' Status 199: the license check uses the key and the requested coordinates. It runs
            ' after latitude, longitude, altitude and the time zone globals have already been
            ' overwritten.
            If Not IsLicenseValid(key, lat, lon) Then
                get_meteo_folsom_min.fd(0, 525601) = 199
                Exit Function
            End If

            RandomSeed = randomseedx
            check_importmon_variables_short(Impdata)

            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            set_location_params_dll()
            ' The status is set to 0 before calculate_x, so an exception there can replace it. A
            ' failure in the minute generator or in diffuse_dirint then overwrites it with 4.
            get_meteo_folsom_min.fd(0, 525601) = 0
            Try
                calculate_x()
            Catch ex As Exception
                ' The exception message is read as the numeric status, and generation still runs
                ' afterwards. A non-numeric message gives -999.
                get_meteo_folsom_min.fd(0, 525601) = StatusFromException(ex)
            End Try
            Try
                ' gen_variante is only ever 7 or 1 here, so this picks ktmin_gen3 for Minutemodel
                ' 0 and ktmin_gen2 otherwise. diffuse_dirint shares the same Try, so an error in
                ' any of these calls gives status 4.
                If gen_variante = 7 Then
                    ktmin_gen3()
                Else
                    If gen_variante = 11 Then
                        ktmin_gen5()
                    Else
                        ktmin_gen2()
                    End If
                End If
                diffuse_dirint()
            Catch ex As Exception
                get_meteo_folsom_min.fd(0, 525601) = 4
            End Try

            ' k counts the minutes of the year across the nested loops. Starting at -1 makes the
            ' first written index 0 and the last 525599.
            k = -1
            Dim ppti, ppti1, ppts, ppt1, pptr As Single
            ppti1 = 0
            pptr = 0
            ' Calibration pass: starting pcl at 1.2 × rri(12) forces the first pass whenever
            ' rri(12) is positive. If rri(12) is 0, the condition is false from the start and the
            ' threshold stays at 0.09.
            pcl = rri(12) * 1.2
            Dim pptw1 As Single = 0.09
            ' Repeats a full-year rain pass until the emitted total is no more than 2 % above
            ' rri(12), or until the threshold reaches 0.112. For example, with rri(12) = 500 the
            ' loop stops once pcl ≤ 510.
            While (pcl > rri(12) * 1.02 And pptw1 < 0.112)
                pcl = 0
                For mk = 0 To 11
                    dpm = DaysPerMonth(mk)
                    For dofm = 0 To dpm - 1
                        dofy = dofm + tnr(mk + 1, sy(mk + 1))
                        For hi = 0 To 23
                            ' Finds the previous and next hour's rain for the split below, using
                            ' the same year-edge substitutions as the output loop.
                            If hi < 23 Then
                                ppt1 = ppt(dofy, hi + 1)
                            Else
                                If dofy < 364 Then
                                    ppt1 = ppt(dofy + 1, 0)
                                Else
                                    ppt1 = ppt(dofy, hi)
                                End If
                            End If
                            If hi > 0 Then
                                ppts = ppt(dofy, hi - 1)
                            Else
                                If dofy > 0 Then
                                    ppts = ppt(dofy - 1, 23)
                                Else
                                    ppts = ppt(dofy, hi)
                                End If
                            End If

                            For i = 0 To 59

                                ' The hour's rain is split by its wet neighbours. Both neighbours
                                ' wet spreads it evenly over 60 minutes. One wet side concentrates
                                ' it into the 30 minutes on that side. Both neighbours dry puts it
                                ' into the mid-hour minutes 20 to 39 (20 minutes, each ppt / 20).
                                If i >= 30 Then
                                    If ppt1 > 0 And ppts > 0 Then
                                        ppti = ppt(dofy, hi) / 60
                                    Else
                                        If ppt1 > 0 And ppts = 0 Then
                                            ppti = ppt(dofy, hi) / 30
                                        Else
                                            If ppt1 = 0 And ppts = 0 Then
                                                If i >= 20 And i <= 39 Then
                                                    ppti = ppt(dofy, hi) / 20
                                                Else
                                                    ppti = 0
                                                End If
                                            Else
                                                ppti = 0 ' wet hour, dry next hour: its rain fell in minutes 0..29
                                            End If

                                        End If
                                    End If
                                Else
                                    If ppt1 > 0 And ppts > 0 Then
                                        ppti = ppt(dofy, hi) / 60
                                    Else
                                        If ppt1 = 0 And ppts > 0 Then
                                            ppti = ppt(dofy, hi) / 30
                                        Else
                                            If ppt1 = 0 And ppts = 0 Then
                                                If i >= 20 And i <= 39 Then
                                                    ppti = ppt(dofy, hi) / 20
                                                Else
                                                    ppti = 0
                                                End If
                                            End If

                                        End If
                                    End If
                                End If

                                ' Minute rain builds up in ppti1 across minutes, hours and days,
                                ' and is emitted only when it reaches the threshold. For example,
                                ' with pptw1 = 0.09 and ppti1 = 0.094, Round(0.94) / 10 gives 0.1
                                ' and the accumulator resets; below the threshold the minute gets
                                ' 0.
                                ppti1 = ppti1 + ppti

                                If ppti1 >= pptw1 Then
                                    ' Math.Round rounds halves to even, so emitted amounts are
                                    ' multiples of 0.1 and can differ slightly from the
                                    ' accumulated sum.
                                    pptr = System.Math.Round(ppti1 * 10) / 10
                                    ppti1 = 0
                                Else
                                    pptr = 0
                                End If

                                pcl = pcl + pptr

                            Next i
                        Next hi
                    Next dofm
                Next mk

                ' Each pass raises the threshold by 0.001, so about 22 passes at most run between
                ' 0.09 and 0.112. A higher threshold emits rain less often, which changes the
                ' rounded total.
                pptw1 = pptw1 + 0.001

            End While

            ' Output pass: uses the calibrated pptw1 and the ppti1 left over from calibration, and
            ' writes one column per minute in calendar order.
            For mk = 0 To 11 'month

                dpm = DaysPerMonth(mk)
                For dofm = 0 To dpm - 1         'Loop for days
                    ' The day of year is the day in the month plus that month's offset from tnr,
                    ' chosen by the sy table of yearx.
                    dofy = dofm + tnr(mk + 1, sy(mk + 1))

                    For hi = 0 To 23

                        ' On dofy 364, the last day, the current hour stands in for the missing next
                        ' hour. At dofy 0 hour 0, it likewise stands in for the previous hour.
                        If hi < 23 Then
                            at2 = ta(dofy, hi + 1)
                            ' ff1 and ff2 hold the wind speed of the previous and next hour for ffm.
                            ff2 = ff(dofy, hi + 1)
                            td2 = td(dofy, hi + 1)
                            ppt1 = ppt(dofy, hi + 1)
                        Else
                            If dofy < 364 Then
                                at2 = ta(dofy + 1, 0)
                                ff2 = ff(dofy + 1, 0)
                                td2 = td(dofy + 1, 0)
                                ppt1 = ppt(dofy + 1, 0)
                            Else
                                at2 = ta(dofy, hi)
                                ff2 = ff(dofy, hi)
                                td2 = td(dofy, hi)
                                ppt1 = ppt(dofy, hi)
                            End If
                        End If

                        If hi > 0 Then
                            at1 = ta(dofy, hi - 1)
                            ff1 = ff(dofy, hi - 1)
                            td1 = td(dofy, hi - 1)
                            ppts = ppt(dofy, hi - 1)
                        Else
                            If dofy > 0 Then
                                at1 = ta(dofy - 1, 23)
                                ff1 = ff(dofy - 1, 23)
                                td1 = td(dofy - 1, 23)
                                ppts = ppt(dofy - 1, 23)
                            Else
                                at1 = ta(dofy, hi)
                                ff1 = ff(dofy, hi)
                                td1 = td(dofy, hi)
                                ppts = ppt(dofy, hi)
                            End If
                        End If

                        For i = 0 To 59

                            k = k + 1

                            If i < 30 Then
                                ' First half-hour: linear interpolation from the midpoint with the
                                ' previous hour to the current hourly value at minute 30. For
                                ' example, with ta = 10 and at1 = 8, minute 0 gives −0.5 × 2 + 10
                                ' = 9.
                                tai = (i - 30) / 60 * (ta(dofy, hi) - at1) + ta(dofy, hi)
                                ffm = (i - 30) / 60 * (ff(dofy, hi) - ff1) + ff(dofy, hi)
                                tdi = (i - 30) / 60 * (td(dofy, hi) - td1) + td(dofy, hi)
                                If ppt1 > 0 And ppts > 0 Then
                                    ppti = ppt(dofy, hi) / 60
                                Else
                                    If ppt1 = 0 And ppts > 0 Then
                                        ppti = ppt(dofy, hi) / 30
                                    Else
                                        If ppt1 = 0 And ppts = 0 Then
                                            If i >= 20 And i <= 39 Then
                                                ppti = ppt(dofy, hi) / 20
                                            Else
                                                ppti = 0
                                            End If
                                        End If

                                    End If
                                End If
                            Else
                                ' Second half-hour: runs from the current value at minute 30
                                ' towards the next hour. For example, with ta = 10 and at2 = 14,
                                ' minute 59 gives 29/60 × 4 + 10 ≈ 11.93, which meets the next
                                ' hour's starting midpoint of 12.
                                tai = (i - 30) / 60 * (at2 - ta(dofy, hi)) + ta(dofy, hi)
                                ffm = (i - 30) / 60 * (ff2 - ff(dofy, hi)) + ff(dofy, hi)
                                tdi = (i - 30) / 60 * (td2 - td(dofy, hi)) + td(dofy, hi)
                                If ppt1 > 0 And ppts > 0 Then
                                    ppti = ppt(dofy, hi) / 60
                                Else
                                    If ppt1 > 0 And ppts = 0 Then
                                        ppti = ppt(dofy, hi) / 30
                                    Else
                                        If ppt1 = 0 And ppts = 0 Then
                                            If i >= 20 And i <= 39 Then
                                                ppti = ppt(dofy, hi) / 20
                                            Else
                                                ppti = 0
                                            End If
                                        Else
                                            ppti = 0 ' wet hour, dry next hour: its rain fell in minutes 0..29
                                        End If
                                    End If
                                End If

                            End If

                            '' aufaddifferung auf minutenebene beenden

                            ppti1 = ppti1 + ppti

                            ' Same threshold-and-round rule as the calibration pass, so the
                            ' monthly and annual rain totals follow what the calibration reached.
                            If ppti1 >= pptw1 Then
                                pptr = System.Math.Round(ppti1 * 10) / 10
                                ppti1 = 0
                            Else
                                pptr = 0
                            End If

                            ' Minute arrays are indexed by minute of the day, hi * 60 + i; for
                            ' example, 13:45 reads column 825.
                            get_meteo_folsom_min.fd(0, k) = ghmi(dofy, hi * 60 + i)
                            get_meteo_folsom_min.fd(1, k) = dhmi(dofy, hi * 60 + i)
                            get_meteo_folsom_min.fd(2, k) = tai
                            ' Relative humidity comes from rhcalc, applied to the interpolated td
                            ' and ta values of this minute.
                            get_meteo_folsom_min.fd(3, k) = rhcalc(tdi, tai)
                            get_meteo_folsom_min.fd(4, k) = ffm
                            ' dd is copied from the hour without interpolation, so it steps at
                            ' each full hour.
                            get_meteo_folsom_min.fd(5, k) = dd(dofy, hi)
                            get_meteo_folsom_min.fd(6, k) = pptr
                            ' rhody has one value per day, and it fills all 1440 minutes of that
                            ' day.
                            get_meteo_folsom_min.fd(7, k) = rhody(dofy)

                        Next i
                    Next hi
                Next dofm

            Next mk

            ' Index 12 of these arrays follows the twelve monthly entries 0 to 11 and is stored
            ' alongside the status in column 525601.
            get_meteo_folsom_min.fd(1, 525601) = ghi(12)
            get_meteo_folsom_min.fd(2, 525601) = DhMonth(12)
            get_meteo_folsom_min.fd(3, 525601) = tti(12)
            get_meteo_folsom_min.fd(4, 525601) = rhi(12)
            get_meteo_folsom_min.fd(5, 525601) = ffi(12)
            get_meteo_folsom_min.fd(6, 525601) = ddi(12)
            get_meteo_folsom_min.fd(7, 525601) = rri(12)

            get_meteo_folsom_min.fd(1, 525602) = IZZone
            get_meteo_folsom_min.fd(2, 525602) = altitude


        Catch ex As Exception
            ' Any exception returns the partly filled result. The status slot then keeps whatever
            ' was last written to it, which may be 0.
            Return get_meteo_folsom_min
        End Try
    End Function


    ''' <summary>
    ''' Hourly counterpart: returns 4 rows by 8760 hours (365 × 24) of Gh, dh, ta and ff read
    ''' directly from the hourly arrays. The status goes to fd(0, 8760) and ghi(12) to fd(1, 8760).
    ''' It always uses gen_variante 1 and runs only calculate_x, with no minute generator and no
    ''' rain redistribution.
    ''' </summary>
    Public Function get_meteo_callavex(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, randomseedx As Short, codex As String, key As String) As f8761_4s
        Dim h1s, h2s, h1i, h2i, h1a, h2a, h1t, h2t, h1f, h2f, h1d, h2d, h1r, h2r, rh1g, rh2g, p1g, p2g, p1i, p2i As Single
        Dim ri, ri1, at1, at2, rhw As Single
        Dim c1, c2 As Single
        Dim k As Short
        Dim m As Short
        Dim sctot As Single
        Dim i, ii As Integer

        get_meteo_callavex = Nothing

        ''' callavex specials

        SIndex = 0
        SName = "callavex"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30

        gen_variante = 1
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)


        Try

            get_meteo_callavex.Initialize()

            ' Sets all 4 × 8761 slots to -999. k and m are Short, which is large enough for the
            ' index 8760.
            For k = 0 To 3
                For m = 0 To 8760
                    get_meteo_callavex.fd(k, m) = -999.0
                Next m
            Next k

            datadir = datapath
            outputdir = datadir

            If userdir = "" Then
                userdir = datapath
            End If
            ' Same status codes as the minute function: 12 for a missing database file, 13 for a
            ' wrong code, and 199 for a failed license check.
            If IO.File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                get_meteo_callavex.fd(0, 8760) = 12
                Exit Function
            End If
            If codex <> "<CALLAVEX_ACCESS_CODE>" Then
                get_meteo_callavex.fd(0, 8760) = 13
                Exit Function
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            ' Here the license check runs before the time zone and seed are set, while in the
            ' minute function it runs after them.
            If Not IsLicenseValid(key, lat, lon) Then
                get_meteo_callavex.fd(0, 8760) = 199
                Exit Function
            End If
            'end callavex

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage

            RandomSeed = randomseedx

            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            If SIndex > 100 Then 'WMO
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then
                    STyp = 5 'meteonorm
                End If
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            Dim sc As Single

            sc = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            set_location_params_dll()
            ' A numeric exception message from calculate_x replaces this 0; the hourly copy below
            ' still runs afterwards.
            get_meteo_callavex.fd(0, 8760) = 0
            Try
                calculate_x()
            Catch ex As Exception
                get_meteo_callavex.fd(0, 8760) = StatusFromException(ex)
            End Try

            ' k advances once per hour and reaches 8759 at hour 23 of day 364, so column 8760
            ' stays reserved for the status and the annual value.
            k = -1

            For m = 0 To 11 'month

                dpm = DaysPerMonth(m)
                For dofm = 0 To dpm - 1         'Loop for days
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For hi = 0 To 23
                        k = k + 1

                        get_meteo_callavex.fd(0, k) = Gh(dofy, hi)
                        get_meteo_callavex.fd(1, k) = dh(dofy, hi)
                        get_meteo_callavex.fd(2, k) = ta(dofy, hi)
                        get_meteo_callavex.fd(3, k) = ff(dofy, hi)
                    Next hi
                Next dofm

            Next m


            get_meteo_callavex.fd(1, 8760) = ghi(12)


        Catch ex As Exception
            ' On any exception, returns the hours copied so far, with -999 in every slot not yet
            ' written.
            Return get_meteo_callavex
        End Try
    End Function

End Module
