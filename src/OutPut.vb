' Turns hourly results held in module-level arrays into output files, and rates how far the site's
' values can be trusted. Three distance functions read station coordinates through one shared
' database helper and measure great-circle kilometres from the site position held in latrad and
' lonrad. Interpolation_quality_mnd turns the nearest-station distances into quality values stored
' in module-level fields. Four writers walk month by month, day by day and hour by hour, derive
' each day index dofy from tnr and sy, and write comma, tab or semicolon separated lines from the
' arrays as they stand.
Imports System.IO
Imports MN8.Shared.DataLayer

Module OutPut
    ' Solar radiation model of METEONORM
    Private ReadOnly stationDbHelper As DbHelper = New DbHelper(New ConnectionFactory(globaldefinitions.datadir).GetConnection(), True)
    ''' <summary>
    ''' Returns the great-circle distance in kilometres between the site and the station whose wmonr
    ''' matches nearestStation. Any exception on the way returns 9999, which
    ''' Interpolation_quality_mnd places in its farthest band.
    ''' </summary>
    Public Function dist_wmo_site(ByVal nearestStation As String) As Single
        Dim distee As Single
        Try

            Dim sql As String
            Dim wmoxi, wmoyi, sinlon1, coslon1, sinlon0, coslon0, sinlat1, coslat1, coslat0 As Single
            ' Single quotes in the station number are doubled so the value stays inside the SQL
            ' string literal.
            sql = "SELECT * FROM mn80xt_stations WHERE wmonr = '" & Replace(nearestStation, "'", "''") & "'"
            Dim dr = stationDbHelper.GetReader(sql)
            ' With several matching rows the last one wins; with none, both coordinates stay at 0
            ' and the distance is measured to latitude 0, longitude 0.
            While dr.Read()
                wmoxi = dr("lat")
                wmoyi = dr("lon")
            End While
            ' DGTORD turns the degrees stored in the station table into radians.
            sinlon1 = System.Math.Sin((wmoyi) * DGTORD)
            coslon1 = System.Math.Cos((wmoyi) * DGTORD)
            ' The site position is already in radians, so only the station values go through
            ' DGTORD.
            sinlon0 = System.Math.Sin(lonrad)
            coslon0 = System.Math.Cos(lonrad)
            sinlat1 = System.Math.Sin((wmoxi) * DGTORD)
            coslat1 = System.Math.Cos((wmoxi) * DGTORD)
            Dim sinlat0 As Single = System.Math.Sin(latrad)
            coslat0 = System.Math.Cos(latrad)


            Dim dist As Single
            Dim dran As Single
            ' Each point becomes a unit vector (cos lat·sin lon, cos lat·cos lon, sin lat), and
            ' the Euclidean length of their difference is the chord through the unit sphere.
            dist = System.Math.Sqrt((coslat1 * sinlon1 - coslat0 * sinlon0) ^ 2 + (coslat1 * coslon1 - coslat0 * coslon0) ^ 2 + (sinlat1 - sinlat0) ^ 2)  'dist./2s
            ' The chord c gives the central angle as 2·asin(c/2); for two equator points one
            ' degree apart, c ≈ 0.017453 and the angle ≈ 0.017453 rad.
            dran = 2 * System.Math.Asin(dist / 2)
            If dran < 0 Then dran = -dran
            If dran > System.Math.PI / 2 Then dran = dran - System.Math.PI / 2
            ' Radians times 6378, the Earth's radius in kilometres, give the surface distance, and
            ' the square root of the square keeps it non-negative; the one-degree example gives
            ' about 111.3 km.
            distee = System.Math.Sqrt((dran * 6378) ^ 2)
            Return distee
        Catch ex As Exception
            ' An exception leaves the distance unknown, which counts as far from any station.
            Return 9999
        End Try
    End Function

    ''' <summary>
    ''' Fills a 4×6 table with one column per station from NearestStationGh: row 0 the station
    ''' number, row 1 the distance in km, row 2 latitude, row 3 longitude. It repeats the distance
    ''' formula of dist_wmo_site inline.
    ''' </summary>
    Public Function dist_coord_wmo_site(ByVal nearestStation_n As Int16) As mnd_class1.f4_6s
        Dim singledataf4_6 As mnd_class1.f4_6s

        Dim sql As String
        Dim wmoxi, wmoyi, sinlon1, coslon1, sinlon0, coslon0, sinlat1, coslat1, coslat0 As Single
        Dim dist As Single
        Dim dran As Single
        Dim distee As Single
        Dim ir, ic, i As Int16
        ' Every cell starts at -999, so columns beyond the requested station count, or all of them
        ' when nearestStation_n is zero or negative, read as -999.
        singledataf4_6 = New mnd_class1.f4_6s
        singledataf4_6.Initialize()
        For ir = 0 To 3
            For ic = 0 To 5
                singledataf4_6.fd(ir, ic) = -999
            Next
        Next

        Try

            ' The table has six columns, so larger counts are cut to 6.
            If nearestStation_n > 6 Then nearestStation_n = 6
            For i = 0 To nearestStation_n - 1
                sql = "SELECT * FROM mn80xt_stations WHERE wmonr = '" & Replace(NearestStationGh(i), "'", "''") & "'"
                Dim dr = stationDbHelper.GetReader(sql)
                ' When a station has no row, wmoxi and wmoyi keep the previous station's
                ' coordinates, since they are declared outside the loop.
                While dr.Read()
                    wmoxi = dr("lat")
                    wmoyi = dr("lon")
                End While
                sinlon1 = System.Math.Sin((wmoyi) * DGTORD)
                coslon1 = System.Math.Cos((wmoyi) * DGTORD)
                sinlon0 = System.Math.Sin(lonrad)
                coslon0 = System.Math.Cos(lonrad)
                sinlat1 = System.Math.Sin((wmoxi) * DGTORD)
                coslat1 = System.Math.Cos((wmoxi) * DGTORD)
                Dim sinlat0 As Single = System.Math.Sin(latrad)
                coslat0 = System.Math.Cos(latrad)
                dist = System.Math.Sqrt((coslat1 * sinlon1 - coslat0 * sinlon0) ^ 2 + (coslat1 * coslon1 - coslat0 * coslon0) ^ 2 + (sinlat1 - sinlat0) ^ 2)  'dist./2s
                dran = 2 * System.Math.Asin(dist / 2)
                If dran < 0 Then dran = -dran
                If dran > System.Math.PI / 2 Then dran = dran - System.Math.PI / 2
                distee = System.Math.Sqrt((dran * 6378) ^ 2)

                ' Column i holds station i, in the order of NearestStationGh.
                singledataf4_6.fd(0, i) = NearestStationGh(i)
                singledataf4_6.fd(1, i) = distee
                singledataf4_6.fd(2, i) = wmoxi
                singledataf4_6.fd(3, i) = wmoyi
            Next

            Return singledataf4_6
        Catch ex As Exception
            ' fd(0,0) = -999 flags the failure; columns filled before the exception keep their
            ' values.
            singledataf4_6.fd(0, 0) = -999
            Return singledataf4_6
        End Try
    End Function

    ''' <summary>
    ''' Same table as dist_coord_wmo_site, but for the stations in NearestStationTa and with the
    ''' count fixed at six.
    ''' </summary>
    Public Function dist_coord_wmo_site_ta() As mnd_class1.f4_6s

        Dim singledataf4_6 As mnd_class1.f4_6s

        Dim sql As String
        Dim wmoxi, wmoyi, sinlon1, coslon1, sinlon0, coslon0, sinlat1, coslat1, coslat0 As Single
        Dim dist As Single
        Dim dran As Single
        Dim distee As Single
        Dim ir, ic, i As Int16
        singledataf4_6 = New mnd_class1.f4_6s
        singledataf4_6.Initialize()
        For ir = 0 To 3
            For ic = 0 To 5
                singledataf4_6.fd(ir, ic) = -999
            Next
        Next

        Try


            ' Six stations are read in every call; if NearestStationTa holds fewer, the index
            ' error lands in the Catch and sets the -999 flag.
            For i = 0 To 5
                sql = "SELECT * FROM mn80xt_stations WHERE wmonr = '" & Replace(NearestStationTa(i), "'", "''") & "'"
                Dim dr = stationDbHelper.GetReader(sql)
                While dr.Read()
                    wmoxi = dr("lat")
                    wmoyi = dr("lon")
                End While
                sinlon1 = System.Math.Sin((wmoyi) * DGTORD)
                coslon1 = System.Math.Cos((wmoyi) * DGTORD)
                sinlon0 = System.Math.Sin(lonrad)
                coslon0 = System.Math.Cos(lonrad)
                sinlat1 = System.Math.Sin((wmoxi) * DGTORD)
                coslat1 = System.Math.Cos((wmoxi) * DGTORD)
                Dim sinlat0 As Single = System.Math.Sin(latrad)
                coslat0 = System.Math.Cos(latrad)
                dist = System.Math.Sqrt((coslat1 * sinlon1 - coslat0 * sinlon0) ^ 2 + (coslat1 * coslon1 - coslat0 * coslon0) ^ 2 + (sinlat1 - sinlat0) ^ 2)  'dist./2s
                dran = 2 * System.Math.Asin(dist / 2)
                If dran < 0 Then dran = -dran
                If dran > System.Math.PI / 2 Then dran = dran - System.Math.PI / 2
                distee = System.Math.Sqrt((dran * 6378) ^ 2)

                singledataf4_6.fd(0, i) = NearestStationTa(i)
                singledataf4_6.fd(1, i) = distee
                singledataf4_6.fd(2, i) = wmoxi
                singledataf4_6.fd(3, i) = wmoyi
            Next

            Return singledataf4_6
        Catch ex As Exception
            singledataf4_6.fd(0, 0) = -999
            Return singledataf4_6
        End Try
    End Function
    ''' <summary>
    ''' Derives the quality values gh_quality_Ip, tt_quality_Ip, bn_quality and gk_quality from the
    ''' distance to the nearest station. For sites within 62° of the equator, it may blend in an
    ''' estimate built from a world albedo map and the latitude. The results are written only to
    ''' module-level fields.
    ''' </summary>
    Sub Interpolation_quality_mnd()
        Dim gh_ipol_wt, baseUncert, dist1, latUncert As Single
        Dim es As Short
        Dim mr2 As Short
        Dim eh As Short
        ' 1080 longitude columns and 372 latitude rows, three cells per degree, spanning 360° of
        ' longitude and latitudes -62° to +62°.
        Dim albedoGrid(1079, 371) As Single
        Dim sol1, albw1 As Single
        Dim cr As Short
        ' Only STyp above 3 looks up a station; lower types count as distance 0 and so fall in the
        ' best band.
        If STyp > 3 Then
            dist1 = dist_wmo_site(NearestStationGh(0))
        Else
            dist1 = 0
        End If

        ' Each band includes its lower bound and excludes its upper one; 45 km gives 0.4·13.5 =
        ' 5.4, and the 9999 from a failed lookup gives 0.4·20 = 8.
        If dist1 < 2 Then gh_quality_Ip = 1
        If dist1 >= 2 And dist1 < 20 Then gh_quality_Ip = 0.4 * 8
        If dist1 >= 20 And dist1 < 60 Then gh_quality_Ip = 0.4 * 13.5
        If dist1 >= 60 And dist1 < 100 Then gh_quality_Ip = 0.4 * 16
        If dist1 >= 100 And dist1 < 200 Then gh_quality_Ip = 0.4 * 17.25
        If dist1 >= 200 And dist1 < 400 Then gh_quality_Ip = 0.4 * 18.75
        If dist1 >= 400 And dist1 < 800 Then gh_quality_Ip = 0.4 * 19.5
        If dist1 >= 800 Then gh_quality_Ip = 0.4 * 20

        ' At |latitude| of 62° or more the albedo grid has no rows, so the band value is kept as
        ' it is.
        If System.Math.Abs(latitude) < 62 Then
            Dim dist3, dist4 As Single
            ' Three nested regions set where the distance weight starts to fall (dist3) and where
            ' it reaches zero (dist4); the first matching region wins.
            If latitude > 27 And latitude < 63 And longitude > -19 And longitude < 30 Then
                dist3 = 10 : dist4 = 50
            Else
                If latitude > -62 And latitude < 62 And longitude > -50 And longitude < 50 Then
                    dist3 = 20 : dist4 = 100
                Else
                    dist3 = 30 : dist4 = 200
                End If

            End If

            ' Weight 1 keeps the band value alone and weight 0 keeps the albedo estimate alone; in
            ' the first region, 45 km gives 1 - (45 - 10)/(50 - 10) = 0.125.
            If dist1 <= dist3 Then
                gh_ipol_wt = 1
            Else
                If dist1 > dist3 And dist1 < dist4 Then
                    gh_ipol_wt = 1 - (dist1 - dist3) / (dist4 - dist3)
                Else
                    gh_ipol_wt = 0
                End If
            End If

            ' The grid file is read on every call whose weight is below 1, latitude row by
            ' latitude row, with 1080 values per row.
            If gh_ipol_wt < 1 Then 'albedo aus World albedo map
                Try
                    es = FreeFile()
                    FileOpen(es, datadir & "albedo_world.txt", OpenMode.Input, OpenAccess.Read)
                    For mr2 = 0 To 371
                        For eh = 0 To 1079
                            Input(es, albedoGrid(eh, mr2))
                        Next eh
                    Next mr2
                    FileClose(es)
                Catch ex As Exception
                    FileClose(es)
                End Try
                ' Three cells per degree, rounded: longitude 8 gives Fix(188·3 + 0.5) = 564 and
                ' latitude 47 gives Fix(109·3 + 0.5) = 327. Columns wrap around the date line, and
                ' rows are clamped to 0–371.
                cr = CShort(Fix((longitude + 180) * 3 + 0.5))
                Dim cp As Short = CShort(Fix((latitude + 62) * 3 + 0.5))
                If cr < 0 Then cr = cr + 1080
                If cr > 1079 Then cr = cr - 1080
                If cp < 0 Then cp = 0
                If cp > 371 Then cp = 371
                albw1 = albedoGrid(cr, cp)

                If (longitude > -55 And longitude < 55) Then baseUncert = 0.03 Else baseUncert = 0.034

                ' Beyond 30° either way the value grows by 1/1800 per degree; latitude 50 at
                ' longitude 8 gives 0.03 + 20/1800 ≈ 0.0411.
                If System.Math.Abs(latitude) <= 30 Then latUncert = baseUncert
                If latitude < -30 Then latUncert = -(30 + latitude) / 1800 + baseUncert
                If latitude > 30 Then latUncert = (latitude - 30) / 1800 + baseUncert

                ' Piecewise in albedo: 0 below 0.2, rising linearly to 0.08 at 0.8, flat above;
                ' albedo 0.5 gives 0.04.
                If albw1 < 0.2 Then sol1 = 0
                If albw1 >= 0.2 And albw1 <= 0.8 Then sol1 = (albw1 - 0.2) / 7.5
                If albw1 > 0.8 Then sol1 = 0.08

                ' Blends the albedo-based estimate, in percent, with the band value by weight,
                ' e.g. sol1 0.04, latUncert 0.0383, weight 0.5, band 5.4 gives 0.5·7.83 + 0.5·5.4 ≈
                ' 6.6.
                gh_quality_Ip = (sol1 + latUncert) * 100 * (1 - gh_ipol_wt) + gh_quality_Ip * (gh_ipol_wt)
            End If
        End If
        ' A negative gh_qualityM is replaced by 3, and the band value is capped at 15 before both
        ' are joined as sqrt((M/2)² + Ip²), floored at M; M = 4 and Ip = 5.4 give sqrt(4 + 29.16)
        ' ≈ 5.76.
        If gh_qualityM < 0 Then gh_qualityM = 3
        If gh_quality_Ip > 15 Then gh_quality_Ip = 15
        gh_quality_Ip = System.Math.Sqrt((gh_qualityM / 2.0) ^ 2 + (gh_quality_Ip) ^ 2)
        If gh_quality_Ip < gh_qualityM Then gh_quality_Ip = gh_qualityM

        ' Temperature uses NearestStationTa, and STyp 10 is treated like the low types as distance
        ' 0.
        If STyp > 3 And STyp <> 10 Then
            dist1 = dist_wmo_site(NearestStationTa(0))
        Else
            dist1 = 0
        End If

        ' Same band limits as for radiation but with their own values; each is then joined with a
        ' fixed 0.2 by root-sum-square, so 45 km gives sqrt(0.04 + 0.64) ≈ 0.82.
        If dist1 < 2 Then tt_quality_Ip = 0.2
        If dist1 >= 2 And dist1 < 20 Then tt_quality_Ip = 0.5
        If dist1 >= 20 And dist1 < 60 Then tt_quality_Ip = 0.8
        If dist1 >= 60 And dist1 < 100 Then tt_quality_Ip = 1.1
        If dist1 >= 100 And dist1 < 200 Then tt_quality_Ip = 1.5
        If dist1 >= 200 And dist1 < 400 Then tt_quality_Ip = 2.3
        If dist1 >= 400 And dist1 < 800 Then tt_quality_Ip = 2.4
        If dist1 >= 800 Then tt_quality_Ip = 2.4
        tt_quality_Ip = System.Math.Sqrt((0.2) ^ 2 + (tt_quality_Ip) ^ 2)

        ' Quality indicators for global radiation 
        If gh_quality_Ip < 2 Then
            ' In this branch gh_quality_Ip is raised to 2 before gk_quality is derived, so
            ' gk_quality becomes 2 plus the sine of FlNeigDeg.
            bn_quality = 4
            gh_quality_Ip = 2
            gk_quality = gh_quality_Ip + System.Math.Sin(FlNeigDeg * DGTORD)
        Else
            ' With gh_quality_Ip = 5.76 and FlNeigDeg = 30, bn_quality = 4 + 3.76·2 = 11.52 and
            ' gk_quality = 5.76 + 4.76·0.6·0.5 ≈ 7.19.
            bn_quality = 4 + (gh_quality_Ip - 2) * 2
            gk_quality = gh_quality_Ip + (gh_quality_Ip - 1) * 0.6 * System.Math.Sin(FlNeigDeg * DGTORD)
        End If
        ' Both caps are applied after the branch, so they also hold for large gh_quality_Ip.
        If bn_quality > 25 Then bn_quality = 25
        If gk_quality > 20 Then gk_quality = 20
    End Sub
    ''' <summary>
    ''' Writes the hourly year as an EPW-style text file to hoursavename. First come the LOCATION
    ''' line, fixed header lines and a ground temperature line derived from tti. Then one line per
    ''' hour follows, joined from fixed flags, radiation, illuminance, wind, cloud, weather-code,
    ''' precw and turbidity fields. Any failure closes the writer and is rethrown as a new
    ''' exception.
    ''' </summary>
    Sub Write_epw_output(ByVal hoursavename As String)
        Dim month_of_year, phaseMonth As Short
        Dim groundTemp(12) As Single
        Dim mz, ms, mh, line1, line2, stationCode As String
        ' Station types 1 and 4–7 use the first six characters of SKuerzel only when STyp is 1 and
        ' SIndex exceeds 270, otherwise "999"; every other type uses the first seven characters of
        ' SIndex.
        If STyp = 1 Or STyp = 4 Or STyp = 5 Or STyp = 6 Or STyp = 7 Then
            If STyp = 1 And SIndex > 270 Then
                stationCode = Left(SKuerzel, 6)
            Else
                stationCode = "999"
            End If
            'NetCDF-Grid
        Else
            stationCode = Left(SIndex, 7)
        End If

        Dim ac, dnIllum, illumFields, ttx, weatherFields, precwField As String
        Dim opaqueCover As Single
        Dim commaPos As Short
        Dim jR As Short
        Dim cloudFields As String
        Dim id As Integer
        Dim Writer2 As StreamWriter = Nothing
        Try

            Dim d2H As New FileStream(hoursavename, FileMode.Create, FileAccess.Write, FileShare.Write)
            Writer2 = New StreamWriter(d2H)

            ' phaseMonth shifts the sine by five months: months 0–4 map to 7–11 and 5–11 map to
            ' 0–6, so month 8 (phase 3) sits at the peak and month 2 (phase 9) at the trough.
            For month_of_year = 0 To 11
                If month_of_year < 5 Then
                    phaseMonth = month_of_year + 7
                Else
                    phaseMonth = month_of_year - 5
                End If
                ' The centre is tti(12) and the amplitude is 0.6 times half of tti(7) - tti(1);
                ' with 10, 20 and 0, month 0 (phase 7, sine -0.5) gives 10 - 3 = 7 and month 8
                ' gives 16.
                groundTemp(month_of_year) = tti(12) + (tti(7) - tti(1)) / 2 * 0.6 * System.Math.Sin(System.Math.PI * phaseMonth / 6)
            Next
            ' When the third-last character of SName is a space, the last two characters become a
            ' separate field and are cut from the name; "Alpha ZZ" gives "Alpha" and "ZZ".
            ' Otherwise the field is "-".
            ms = Right(SName, 3)
            If Left(ms, 1) = " " Then
                ms = Right(ms, 2)
                mz = Left(SName, Len(SName) - 3)
            Else
                mz = SName
                ms = "-"
            End If
            ' The name is cut to 21 characters before commas are removed, so a name with commas
            ' can end up shorter than 21.
            If Len(mz) > 21 Then mz = Left(mz, 21)

            ' Each pass removes the first comma left, until InStr finds none.
            commaPos = InStr(mz, ",") 'delete commas in stationname
            While commaPos > 0
                ttx = Left(mz, commaPos - 1) & Right(mz, Len(mz) - commaPos)
                commaPos = InStr(ttx, ",")
                mz = ttx
            End While
            ' The LOCATION line is completed with latitude and longitude to three decimals, IZZone
            ' and altitude.
            mz = "LOCATION," & mz & "," & ms & ",-" & ",MN7," & stationCode & ","
            ms = KoTrm(latitude, 3) & "," & KoTrm(longitude, 3) & "," & CStr(IZZone) & "," & CStr(altitude)

            line1 = mz & ms
            Writer2.WriteLine(line1)
            line1 = "DESIGN CONDITIONS,0"
            Writer2.WriteLine(line1) 'new for 1.9
            line1 = "TYPICAL/EXTREME PERIODS,0"
            Writer2.WriteLine(line1) 'new for 1.9
            ' Twelve monthly values follow the fixed prefix, one decimal each, comma-separated
            ' with no trailing comma.
            line1 = "GROUND TEMPERATURES,1,1.0,,,,"
            For month_of_year = 0 To 11
                line1 = line1 & KoTrm(groundTemp(month_of_year), 1)
                If month_of_year < 11 Then line1 = line1 & ","
            Next
            Writer2.WriteLine(line1)
            line1 = "HOLIDAYS/DAYLIGHT SAVINGS,No,0,0,0"
            Writer2.WriteLine(line1)
            line1 = "COMMENTS 1,  METEONORM Version 7.x"
            Writer2.WriteLine(line1)
            line1 = "COMMENTS 2,"
            Writer2.WriteLine(line1)
            line1 = "DATA PERIODS,1,1,Data,Sunday,1/1,12/31"
            Writer2.WriteLine(line1)

            ' The same fixed flag string is placed after the date and time fields of every hourly
            ' line.
            Dim sourceFlags As String = "*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?*?,"

            ' dpm, dofy and hs are module-level, so after this loop they hold the values of the
            ' last hour written.
            For month_of_year = 0 To 11
                Dim aodMonth As Single = Turbidity.aot_scs(datadir, month_of_year, latitude, longitude, altitude)
                Dim tlMonth As Single = Turbidity.TLxx_scs(datadir, month_of_year, latitude, longitude, altitude)
                dpm = Sonne.DaysPerMonth(month_of_year)
                For jR = 0 To dpm - 1

                    ' dofy is the day offset within the month plus the starting index from tnr for
                    ' that month and its sy entry.
                    dofy = jR + tnr(month_of_year + 1, sy(month_of_year + 1))
                    ' The monthly aerosol value is scaled by that day's ratio of tl_daily to the
                    ' monthly value from TLxx_scs; 0.2 with 4.4 over 4 gives 0.22.
                    Dim aodDay As Single = aodMonth * (tl_daily(dofy) / tlMonth)
                    For id = 0 To 23
                        hs = Sonne.get_hs(latitude, longitude, altitude, IZZone, IZRM, yearx, dofy, id, True)
                        ' Month, day and hour are zero-padded to two digits, and hours are written
                        ' 1–24.
                        mz = CStr(month_of_year + 1)
                        If Len(Trim(mz)) < 2 Then mz = "0" & mz
                        ms = CStr(jR + 1)
                        If Len(Trim(ms)) < 2 Then ms = "0" & ms
                        mh = CStr(id + 1)
                        If Len(Trim(mh)) < 2 Then mh = "0" & mh
                        line1 = CStr(yearx) & "," & mz & "," & ms & "," & mh & ",60,"
                        ms = KoTrm(ta(dofy, id), 1) & "," & KoTrm(td(dofy, id), 1) & "," & Format(rh(dofy, id), "0") & ","

                        ' Both of these fields are written as 0 whenever hs is not positive.
                        If hs > 0 Then
                            mz = Format(g0h(dofy, id), "0")
                            line2 = Format(Sonne.I0(dofy), "0")
                        Else
                            mz = "0"
                            line2 = "0"
                        End If

                        ' prs is written multiplied by 100 here, while Write_tmy3_output writes it
                        ' unscaled.
                        ms = ms & Format(prs(dofy, id) * 100, "0") & "," & mz & "," & line2 & "," & Format(ird(dofy, id), "0") & ","
                        ' SHF selects the Gkh/BMh/Dkh set over Gh/Bm/dh for the three radiation
                        ' columns.
                        If SHF Then
                            mz = Format(Gkh(dofy, id), "0")
                            line2 = Format(BMh(dofy, id), "0")
                            ac = Format(Dkh(dofy, id), "0")
                        Else
                            mz = Format(Gh(dofy, id), "0")
                            line2 = Format(Bm(dofy, id), "0")
                            ac = Format(dh(dofy, id), "0")
                        End If
                        ms = ms & mz & "," & line2 & "," & ac & ","
                        If hs > 0 Then
                            ' The direct value is the difference over Sin(hs); 50000 and 20000 at
                            ' hs = 30° give 30000/0.5 = 60000, padded by LnTrm0 to four
                            ' characters.
                            If ghlum(dofy, id) > dhlum(dofy, id) Then
                                dnIllum = LnTrm0(Format((ghlum(dofy, id) - dhlum(dofy, id)) / System.Math.Sin(hs), "0"), 4)
                            Else

                                dnIllum = "0"
                            End If
                        Else
                            dnIllum = "0"
                        End If

                        ' If either illuminance is negative, all three fields and the following
                        ' one are written with their fixed fill values.
                        If ghlum(dofy, id) >= 0 And dhlum(dofy, id) >= 0 Then
                            illumFields = Format(ghlum(dofy, id), "0") & "," & dnIllum & "," & Format(dhlum(dofy, id), "0") & ",9999,"
                        Else
                            illumFields = "999999,999999,999999,9999,"

                        End If

                        mz = Format(dd(dofy, id), "0") & "," & KoTrm(ff(dofy, id), 1) & ","
                        ' Opaque cover is a linear function of bew, with coefficients picked by rh
                        ' above 80, above 5, or otherwise; bew 6 at rh 90 gives 5.603, which
                        ' becomes 7 after the 1.25 factor below.
                        If rh(dofy, id) > 80 Then
                            opaqueCover = bew(dofy, id) * 0.965 - 0.187
                        Else
                            If rh(dofy, id) > 5 Then
                                opaqueCover = bew(dofy, id) * 0.858 + 0.012
                            Else
                                opaqueCover = bew(dofy, id) * 0.8995 - 0.061
                            End If
                        End If
                        ' Both cloud values are multiplied by 1.25 and rounded, so bew 6 gives
                        ' 7.5, written as 8.
                        cloudFields = Format(bew(dofy, id) * 1.25, "0") & "," & Format(opaqueCover * 1.25, "0") & ",9999,99999,"
                        ' The sign of td chooses which digit position of the code string carries
                        ' the precipitation class, and ppt picks the class: 0, below 0.27, below
                        ' 0.76, or more. td 2 with ppt 0.5 gives "9,919999999,".
                        If td(dofy, id) > 0 Then
                            If ppt(dofy, id) = 0 Then
                                weatherFields = "9,999999999,"
                            Else
                                If ppt(dofy, id) < 0.27 Then
                                    weatherFields = "9,909999999,"
                                Else
                                    If ppt(dofy, id) < 0.76 Then
                                        weatherFields = "9,919999999,"
                                    Else
                                        weatherFields = "9,929999999,"
                                    End If
                                End If
                            End If
                        Else
                            If ppt(dofy, id) = 0 Then
                                weatherFields = "9,999999999,"
                            Else
                                If ppt(dofy, id) < 0.27 Then
                                    weatherFields = "9,999099999,"
                                Else
                                    If ppt(dofy, id) < 0.76 Then
                                        weatherFields = "9,999199999,"
                                    Else
                                        weatherFields = "9,999299999,"
                                    End If
                                End If
                            End If
                        End If
                        precwField = Format(precw(dofy, id), "0") & ","
                        ' The last fields are the daily aerosol value to three decimals, snta
                        ' divided by 10, and dsls.
                        line2 = KoTrm(aodDay, 3) & "," & Format(snta(dofy, id) / 10, "0") & "," & Format(dsls(dofy, id), "0")

                        ' Field order is date, flags, temperature through radiation, illuminance,
                        ' wind, cloud, weather codes, precw, and the closing fields.
                        line1 = line1 & sourceFlags & ms & illumFields & mz & cloudFields & weatherFields & precwField & line2
                        Writer2.WriteLine(line1)

                    Next id
                Next jR
            Next month_of_year

            Writer2.Flush()
            Writer2.Close()

        Catch ex As Exception
            ' The original exception is replaced by one whose message is "131"; callers see only
            ' that text.
            If Writer2 IsNot Nothing Then Writer2.Close()
            Throw New Exception("131")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the hourly year as a TMY3-style comma-separated file: a station line, a fixed column
    ''' header, then one line per hour. Every value is followed by source and uncertainty fields,
    ''' and fields that have no value get the "-9990,0,0" triplet.
    ''' </summary>
    Sub Write_tmy3_output(ByVal hoursavename As String)
        Dim month_of_year As Short
        Dim datasource As String = "3"
        Dim uncertaintyBH As String = "E"
        Dim uncertaintyN As String = "8"
        Dim ms As String
        Dim ts2 As String
        Dim zuord As String
        Dim Station, stationName, HEIGHT, Hoi, Hour, sm1, sm2, BIrr, IGlobal, DIrr, DifImm, BIIl, DIIl, IGLuminH, HRsource, hrsourceglob, line0, sm, fieldBlock, line3, stationCode As String

        Dim delimte As String = ","
        Dim lauf As Integer
        Dim opaqueCover As String

        ' Same station code rule as Write_epw_output, except the SIndex case keeps eight
        ' characters.
        If STyp = 1 Or STyp = 4 Or STyp = 5 Or STyp = 6 Or STyp = 7 Then
            If STyp = 1 And SIndex > 270 Then
                stationCode = Left(SKuerzel, 6)
            Else
                stationCode = "999"
            End If
            'NetCDF-Grid
        Else
            stationCode = Left(SIndex, 8)
        End If

        ' The file is opened before the Try, so an error while creating it reaches the caller
        ' directly.
        Dim d2H As New FileStream(hoursavename, FileMode.Create, FileAccess.Write, FileShare.Write)
        Dim Writer2 As New StreamWriter(d2H)

        Try
            Dim zs As Single
            Dim aodMonth As Single
            Dim tlMonth As Single
            Dim liquidPrecip As Single

            ' Same name split as Write_epw_output, but a name without the two-character suffix
            ' gets an empty field instead of "-".
            ms = Right(SName, 3)

            If Left(ms, 1) = " " Then
                ms = Right(ms, 2)
                stationName = Left(SName, Len(SName) - 3)
            Else
                stationName = SName
                ms = ""
            End If
            ' Here the special-character and comma cleanup runs before the 21-character cut, so
            ' the cut applies to the cleaned name.
            stationName = clear_commas(clear_specialsigns(stationName))
            If Len(stationName) > 21 Then stationName = Left(stationName, 21)
            ' The altitude is truncated to whole units and padded by LnTrm to four characters.
            zs = Fix(altitude)
            HEIGHT = CStr(zs)
            HEIGHT = LnTrm(HEIGHT, 4)

            sm = Format(IZZone, "0")
            Station = stationCode & delimte & stationName & delimte & ms & delimte & sm & delimte & KoTrm(latitude, 3) & delimte & KoTrm(longitude, 3) & delimte & HEIGHT
            Writer2.WriteLine(Station)


            Station = "Date (MM/DD/YYYY),Time (HH:MM),ETR (W/m^2),ETRN (W/m^2),GHI (W/m^2),GHI source,GHI uncert (%),DNI (W/m^2),DNI source,DNI uncert (%),DHI (W/m^2),DHI source,DHI uncert (%),GH illum (lx),GH illum source,Global illum uncert (%),DN illum (lx),DN illum source,DN illum uncert (%),DH illum (lx),DH illum source,DH illum uncert (%),Zenith lum (cd/m^2),Zenith lum source,Zenith lum uncert (%),TotCld (tenths),TotCld source,TotCld uncert (code),OpqCld (tenths),OpqCld source,OpqCld uncert (code),Dry-bulb (C),Dry-bulb source,Dry-bulb uncert (code),Dew-point (C),Dew-point source,Dew-point uncert (code),RHum (%),RHum source,RHum uncert (code),Pressure (mbar),Pressure source,Pressure uncert (code),Wdir (degrees),Wdir source,Wdir uncert (code),Wspd (m/s),Wspd source,Wspd uncert (code),Hvis (m),Hvis source,Hvis uncert (code),CeilHgt (m),CeilHgt source,CeilHgt uncert (code),Pwat (cm),Pwat source,Pwat uncert (code),AOD (unitless),AOD source,AOD uncert (code),Alb (unitless),Alb source,Alb uncert (code),Lprecip depth (mm),Lprecip quantity (hr),Lprecip source,Lprecip uncert (code)"
            Writer2.WriteLine(Station)

            For month_of_year = 0 To 11
                aodMonth = Turbidity.aot_scs(datadir, month_of_year, latitude, longitude, altitude)
                tlMonth = Turbidity.TLxx_scs(datadir, month_of_year, latitude, longitude, altitude)
                dpm = Sonne.DaysPerMonth(month_of_year)
                For dofm = 0 To dpm - 1

                    dofy = dofm + tnr(month_of_year + 1, sy(month_of_year + 1))
                    For lauf = 0 To 23
                        hs = Sonne.get_hs(latitude, longitude, altitude, IZZone, IZRM, yearx, dofy, lauf, True)
                        sinhs = System.Math.Sin(hs)
                        ' Dates use MM/DD/YYYY and times run 01:00 to 24:00.
                        Hoi = LnTrm0(month_of_year + 1, 2) & "/" & LnTrm0(dofm + 1, 2) & "/" & Format(yearx, "0") & delimte & LnTrm0(lauf + 1, 2) & ":00" & delimte

                        ' With hs positive the source codes become "20" and "10"; otherwise they
                        ' are "0" and every dependent value is written as 0.
                        If hs > 0 Then
                            zuord = "20"
                            hrsourceglob = "10"
                            ' The second field is g0h divided by the sine of hs; 500 at hs = 30°
                            ' gives 1000.
                            Hour = Format(g0h(dofy, lauf), "0") & delimte & Format(g0h(dofy, lauf) / sinhs, "0") & delimte
                            If ghlum(dofy, lauf) > dhlum(dofy, lauf) Then
                                sm = Format((ghlum(dofy, lauf) - dhlum(dofy, lauf)) / sinhs, "0") & delimte & datasource & delimte & zuord & delimte
                            Else
                                sm = "0" & delimte & datasource & delimte & zuord & delimte
                            End If
                        Else
                            zuord = "0"
                            hrsourceglob = "0"
                            Hour = "0,0" & delimte
                            sm = "0" & delimte & datasource & delimte & zuord & delimte
                        End If

                        If SHF Then
                            IGlobal = Format(Gkh(dofy, lauf), "0")
                            HRsource = Format(BMh(dofy, lauf), "0")
                            DifImm = Format(Dkh(dofy, lauf), "0")
                        Else
                            IGlobal = Format(Gh(dofy, lauf), "0")
                            HRsource = Format(Bm(dofy, lauf), "0")
                            DifImm = Format(dh(dofy, lauf), "0")

                        End If
                        IGlobal = IGlobal & delimte & datasource & delimte & hrsourceglob & delimte
                        HRsource = HRsource & delimte & datasource & delimte & zuord & delimte
                        DifImm = DifImm & delimte & datasource & delimte & hrsourceglob & delimte

                        BIrr = IGlobal + HRsource + DifImm

                        IGLuminH = Format(ghlum(dofy, lauf), "0") & delimte & datasource & delimte & hrsourceglob & delimte
                        DIIl = Format(dhlum(dofy, lauf), "0") & delimte & datasource & delimte & hrsourceglob & delimte

                        ' The zenith luminance triplet is always the missing-value filler.
                        line3 = "-9990,0,0,"

                        BIIl = IGLuminH & sm & DIIl & line3

                        ' A bew below -990 marks the cloud value as missing, and both cloud
                        ' triplets are filled with "-9990,0,0".
                        If (bew(dofy, lauf) < -990) Then
                            fieldBlock = "-9990,0,0,"
                            DIrr = "-9990,0,0,"
                        Else
                            fieldBlock = Format(bew(dofy, lauf) * 1.25, "0") & delimte & uncertaintyBH & delimte & uncertaintyN & delimte
                            If rh(dofy, lauf) > 80 Then
                                opaqueCover = bew(dofy, lauf) * 0.965 - 0.187
                            Else
                                If rh(dofy, lauf) > 5 Then
                                    opaqueCover = bew(dofy, lauf) * 0.858 + 0.012
                                Else
                                    opaqueCover = bew(dofy, lauf) * 0.8995 - 0.061
                                End If
                            End If
                            ' Negative results of the linear opaque-cover formula, possible for
                            ' small bew, are clamped at 0 before scaling by 1.25.
                            If opaqueCover < 0 Then opaqueCover = 0

                            DIrr = Format(opaqueCover * 1.25, "0") & delimte & uncertaintyBH & delimte & uncertaintyN & delimte

                        End If
                        ms = fieldBlock + DIrr

                        fieldBlock = KoTrm(ta(dofy, lauf), 1) & delimte & uncertaintyBH & delimte & uncertaintyN & delimte
                        ts2 = KoTrm(td(dofy, lauf), 1) & delimte & uncertaintyBH & delimte & uncertaintyN & delimte
                        sm2 = Format(rh(dofy, lauf), "0") & delimte & uncertaintyBH & delimte & uncertaintyN & delimte
                        sm = fieldBlock + ts2 + sm2
                        DIIl = Format(prs(dofy, lauf), "0") & delimte & uncertaintyBH & delimte & uncertaintyN & delimte
                        HRsource = Format(dd(dofy, lauf), "0") & delimte & uncertaintyBH & delimte & uncertaintyN & delimte
                        sm1 = KoTrm(ff(dofy, lauf), 1) & delimte & uncertaintyBH & delimte & uncertaintyN & delimte
                        ts2 = DIIl + HRsource + sm1
                        ' Visibility and ceiling are always written as missing; precw is divided
                        ' by 10, and aot_daily, albedo and precipitation follow.
                        fieldBlock = "-9990,0,0,-9990,0,0,"
                        fieldBlock = fieldBlock + KoTrm(precw(dofy, lauf) / 10, 3) + delimte + uncertaintyBH + delimte + uncertaintyN + delimte
                        fieldBlock = fieldBlock + KoTrm(aot_daily(dofy), 3) + delimte + uncertaintyBH + delimte + uncertaintyN + delimte
                        fieldBlock = fieldBlock + KoTrm(albedo(dofy, lauf), 2) + delimte + uncertaintyBH + delimte + uncertaintyN + delimte

                        liquidPrecip = ppt(dofy, lauf)
                        ' Precipitation is written as liquid only when ta is above 0, so hours at
                        ' or below freezing get 0.
                        If ta(dofy, lauf) <= 0 Then liquidPrecip = 0
                        fieldBlock = fieldBlock + KoTrm(liquidPrecip, 0) + ",-9990,0,0"

                        ' The pieces are joined in the order of the column header written above.
                        line0 = Hoi + Hour + BIrr + BIIl + ms + sm + ts2 + fieldBlock
                        Writer2.WriteLine(line0)
                    Next lauf
                Next
            Next month_of_year

            Writer2.Flush()
            Writer2.Close()

        Catch ex As Exception
            Writer2.Close()
            Throw New Exception(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes a tab-separated hourly file with month, day, hour, a running hour count, radiation
    ''' values and ta. VB names are case-insensitive, so the flneigdeg and shf parameters hide the
    ''' module's FlNeigDeg and SHF inside this method.
    ''' </summary>
    Sub Write_Standardoutput(ByVal hoursavename As String, ByVal flneigdeg As Single, ByVal shf As Boolean)
        Dim O8 As StreamWriter = Nothing

        Try

            Dim moy, Mo As Short
            Dim fullstring, hourline, sepa As String
            Dim O7 As New FileStream(hoursavename, FileMode.Create, FileAccess.Write, FileShare.Write)
            O8 = New StreamWriter(O7)
            ' Mo counts hours from 1 across the whole year, so February 1 at hour 1 is 31·24 + 1 =
            ' 745.
            Mo = 0
            sepa = vbTab
            For moy = 0 To 11
                For dom As Integer = 0 To Sonne.DaysPerMonth(moy) - 1
                    dofy = dom + tnr(moy + 1, sy(moy + 1))
                    fullstring = moy + 1 & sepa & dom + 1 & sepa
                    For St As Integer = 0 To 23
                        Mo = Mo + 1
                        ' The condition reduces to shf Or flneigdeg > 0; otherwise Gh and dh are
                        ' written again in the Gkh and Dkh columns, and Bm replaces BMh.
                        If shf Or (Not shf And flneigdeg > 0) Then
                            hourline = fullstring & St + 1 & sepa & Mo & sepa & Format(Gh(dofy, St), "0") & sepa & Format(dh(dofy, St), "0") & sepa & Format(Gkh(dofy, St), "0") & sepa & Format(Dkh(dofy, St), "0") & sepa & Format(BMh(dofy, St), "0") & sepa & KoTrm(ta(dofy, St), 1)
                        Else
                            hourline = fullstring & St + 1 & sepa & Mo & sepa & Format(Gh(dofy, St), "0") & sepa & Format(dh(dofy, St), "0") & sepa & Format(Gh(dofy, St), "0") & sepa & Format(dh(dofy, St), "0") & sepa & Format(Bm(dofy, St), "0") & sepa & KoTrm(ta(dofy, St), 1)
                        End If
                        O8.WriteLine(hourline)
                    Next St
                Next dom
            Next moy
            O8.Flush()
            O8.Close()
        Catch ex As Exception
            If O8 IsNot Nothing Then O8.Close()
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a semicolon-separated hourly file with the legacy FileOpen/PrintLine calls: station
    ''' name, a position line, a blank line, a column header, then one line per hour.
    ''' </summary>
    Sub Write_Belvivo_output(ByVal HourSaveName As String)
        Dim MOY, ST As Short
        Dim StringX As String
        Dim SPer As Short
        Try
            SPer = FreeFile()
            FileOpen(SPer, HourSaveName, OpenMode.Output)

            ' Trennz is module-level, and this assignment leaves it set to ";" after the call.
            Trennz = ";"
            Dim iz As Short
            iz = 0
            ' **** Format = (Jahr), Monat, Tag, Stunde, 
            StringX = SName
            PrintLine(SPer, StringX)
            ' Position line: latitude and longitude rounded to three decimals, altitude, IZZone to
            ' two decimals, IZRM, then FlAziDeg and FlNeigDeg with their labels.
            StringX = System.Math.Round(latitude, 3) & Trennz _
                    & System.Math.Round(longitude, 3) & Trennz _
                    & altitude & Trennz _
                & System.Math.Round(IZZone, 2) & Trennz _
                    & IZRM & Trennz _
                    & "Azimut = " & FlAziDeg & Trennz _
                    & "Neigung = " & FlNeigDeg
            PrintLine(SPer, StringX)
            StringX = ""
            PrintLine(SPer, StringX)
            StringX = "y" & Trennz _
            & "m" & Trennz _
            & "dm" & Trennz _
            & "h" & Trennz _
            & "RR" & Trennz _
            & "D-RR" & Trennz _
            & "Snd" & Trennz _
            & "FF" & Trennz _
            & "DD" & Trennz _
            & "p" & Trennz _
            & "hs" & Trennz _
            & "Az" & Trennz _
            & "G_Lin" & Trennz _
            & "G_Lv" & Trennz _
            & "G_Lup" & Trennz _
            & "G_Gref" & Trennz _
            & "G_G_Gex" & Trennz _
            & "Lg" & Trennz _
            & "Ld" & Trennz _
            & "G_Bh" & Trennz _
            & "UVA" & Trennz _
            & "UVB" & Trennz _
            & "PAR" & Trennz _
            & "Sd" & Trennz _
            & "PV" & Trennz _
            & "G_Gh" & Trennz _
            & "G_Dh" & Trennz _
            & "G_Gk" & Trennz _
            & "G_Dk" & Trennz _
            & "G_Bn" & Trennz _
            & "Td" & Trennz _
            & "Tp" & Trennz _
            & "RH" & Trennz _
            & "N" & Trennz _
            & "Ts" & Trennz _
            & "mx" & Trennz _
            & "Ta"
            PrintLine(SPer, StringX)
            For MOY = 0 To 11
                For dom As Integer = 0 To Sonne.DaysPerMonth(MOY) - 1
                    dofy = dom + tnr(MOY + 1, sy(MOY + 1))
                    For ST = 0 To 23
                        ' hs is recomputed for each hour and written in degrees through RDTODG.
                        hs = Sonne.get_hs(latitude, longitude, altitude, IZZone, IZRM, yearx, dofy, ST, True)
                        iz = iz + 1
                        ' When FlNeigDeg is below 1, Gkh and Dkh are overwritten with Gh and dh in
                        ' the shared arrays, and that change stays after this method returns.
                        If (FlNeigDeg < 1) Then
                            Gkh(dofy, ST) = Gh(dofy, ST)
                            Dkh(dofy, ST) = dh(dofy, ST)
                        End If
                        StringX = yearx & Trennz _
                                & MOY + 1 & Trennz _
                                & dom + 1 & Trennz _
                                & ST + 1 & Trennz _
                                & Format(ppt(dofy, ST), "0.0") & Trennz _
                                & Format(drr(dofy, ST), "0.0") & Trennz _
                                & Format(snta(dofy, ST), "0.0") & Trennz _
                                & Format(ff(dofy, ST), "0.0") & Trennz _
                                & Format(dd(dofy, ST), "0") & Trennz _
                                & Format(prs(dofy, ST), "0") & Trennz _
                                & Format(hs * RDTODG, "0.0") & Trennz _
                                & Format(Azs * RDTODG, "0.0") & Trennz _
                                & Format(ird(dofy, ST), "0") & Trennz _
                                & Format(irv(dofy, ST), "0") & Trennz _
                                & Format(iru(dofy, ST), "0") & Trennz _
                                & Format(rhody(dofy) * Gh(dofy, ST), "0")
                        StringX = StringX & Trennz _
                                & Format(g0h(dofy, ST), "0") & Trennz _
                                & Format(ghlum(dofy, ST), "0") & Trennz _
                                & Format(dhlum(dofy, ST), "0") & Trennz _
                                & Format(BMh(dofy, ST), "0") & Trennz _
                                & Format(guva(dofy, ST) * 1000, "0") & Trennz _
                                & Format(guvb(dofy, ST) * 1000, "0") & Trennz _
                                & Format(ghpar(dofy, ST), "0") & Trennz _
                                & Format(sd(dofy, ST), "0") & Trennz _
                                & Format(pv(dofy, ST), "0") & Trennz _
                                & Format(Gh(dofy, ST), "0") & Trennz _
                                & Format(dh(dofy, ST), "0") & Trennz _
                                & Format(Gkh(dofy, ST), "0") & Trennz _
                                & Format(Dkh(dofy, ST), "0") & Trennz _
                                & Format(Bm(dofy, ST), "0")

                        StringX = StringX & Trennz _
                                & Format(td(dofy, ST), "0.0") & Trennz _
                                & Format(td(dofy, ST), "0.0") & Trennz _
                                & Format(rh(dofy, ST), "0.0") & Trennz _
                                & Format(bew(dofy, ST), "0") & Trennz _
                                & Format(tsurf(dofy, ST), "0.0") & Trennz _
                                & Format(mx(dofy, ST), "0.0") & Trennz _
                                & Format(ta(dofy, ST), "0.0")
                        PrintLine(SPer, StringX)

                    Next
                Next
            Next
            ' The file is closed after the last hour; the Catch closes it too and rethrows with
            ' the original message.
            FileClose(SPer)
        Catch ex As Exception
            FileClose(SPer)
            Throw New Exception(ex.Message)
        End Try
    End Sub
End Module
