' Each public function produces a year of climate data for one site. It resets shared module-level
' settings, checks that the database file exists under userdir and that codex matches a fixed
' code, then sets location, altitude and time zone, runs calculate_x and copies the module-level
' results into the returned structure. get_meteo_google returns monthly values; the other three
' return 8760 hourly columns plus a final column for status and annual figures. Every cell starts
' at -999, and one fixed cell holds the status. All inputs pass through shared module variables,
' so concurrent calls would overwrite each other.
Imports System.Data.SQLite

Imports Microsoft.VisualBasic.VBMath


Imports System.IO
Imports System.Math
Imports System.Security



Imports PVModelling.MinuteSplitter

Partial Public Module mnd_module1

    ''' <summary>
    ''' Returns a 5 by 14 grid: columns 0–12 of row 0 hold tti(0..12) and the same columns of row 1
    ''' hold ghi(0..12). fd(0,13) is the status, and fd(1,13) and fd(2,13) repeat tti(12) and
    ''' ghi(12). Only this entry point can also write a CSV file named after the name argument.
    ''' </summary>
    Public Function get_meteo_google(name As String, lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, outpath As String, randomseedx As Short, codex As String) As mnd_class1.f14_5s


        Dim ausgabePV As New mnd_class1.f14_5s
        Dim i As Long
        Dim j As Long

        ' These assignments reset settings an earlier call may have changed, so one call's result
        ' does not depend on the previous one; here the plane is fixed horizontal with tilt 0 and
        ' azimuth 0.
        SIndex = 0
        SName = name
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005 ' Year  -> only Typyear
        IZRMProv = -30
        gen_variante = 1
        ' This takes the datadir left by a previous call; it is set to datapath inside the Try.
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        ' outputdir is overwritten with datapath a few lines down, so outpath only reaches the CSV
        ' path built below.
        outputdir = outpath
        FlAziDeg = 0
        FlNeigDeg = 0
        ' SetPlane runs outside the Try, so an exception from it reaches the caller instead of
        ' becoming a status.
        SetPlane(FlNeigDeg, FlAziDeg)

        Try

            ausgabePV.Initialize()
            ' Filling all 70 cells with -999 marks every cell the code does not write later, such
            ' as columns 0–12 of row 2 and all of rows 3 and 4.
            For i = 0 To 4
                For j = 0 To 13
                    ausgabePV.fd(i, j) = -999
                Next j
            Next i


            datadir = datapath
            outputdir = datadir

            ' A non-empty userdir from before wins over datapath. It is joined to the file name
            ' with no separator, so it must end with one.
            If userdir = "" Then userdir = datapath
            ' A missing database returns status 12 at once, before the location is set.
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                ausgabePV.fd(0, 13) = 12
                Return ausgabePV
            End If
            ' A codex that differs from the expected code returns status 13, and nothing is
            ' computed.
            If codex <> "<ACCESS_CODE_1>" Then
                ausgabePV.fd(0, 13) = 13
                Return ausgabePV
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or below counts as unknown and is looked up from the
            ' coordinates, which needs datadir already set above.
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, datadir)
            ' Any tzone of -12 or more is used as the offset. A lower value, for example -99,
            ' makes calc_timezone derive the offset from latitude and longitude.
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
            ' SIndex was reset to 0 at the start, so unless a call since then changed it, STyp
            ' stays 5 and no station record is read.
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()


            Dim TLxx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            set_location_params_dll()
            ' Status turns 0 only here, so an early return keeps 12 or 13.
            ausgabePV.fd(0, 13) = 0
            ' An exception from calculate_x becomes the status: its message is converted to a
            ' number and truncated, so "7" gives 7, and the copying below still runs. If the
            ' message is not numeric, the conversion itself throws, and the outer Catch turns the
            ' status 0 into -999 without copying.
            Try
                calculate_x()
            Catch ex As Exception

                ausgabePV.fd(0, 13) = Fix(ex.Message)
            End Try

            ' The CSV path is outpath, SName and ".csv" joined directly, so outpath needs a
            ' trailing separator; a length of 2 or less skips the file.
            If outpath.Length > 2 Then
                write_tmy3_output(outpath & SName & ".csv")
            End If


            Dim BhMonthSum As Single = 0
            Dim GhMonthSum As Single = 0
            Dim count As Long = -1


            ' Index 12 of tti and ghi is copied along with months 0–11, and the lines after the
            ' loop copy it again into column 13.
            For mon As Short = 0 To 12
                ausgabePV.fd(0, mon) = tti(mon)

                ausgabePV.fd(1, mon) = ghi(mon)
            Next mon


            ausgabePV.fd(1, 13) = tti(12)
            ausgabePV.fd(2, 13) = ghi(12)
            Return ausgabePV
        Catch
            ' Only a status still at 0 becomes -999, so a code already set by the inner Catch is
            ' kept; the early returns with 12 or 13 never reach here.
            If ausgabePV.fd(0, 13) = 0 Then ausgabePV.fd(0, 13) = -999

            Return ausgabePV

        End Try


    End Function
    ''' <summary>
    ''' Hourly rows 1–4 hold ta, rh, ff and dd. Row 0 is not hourly: fd(0,0) is the status and
    ''' fd(0,1) to fd(0,4) hold tti(12), rhi(12), ffi(12) and ghi(12), so the rest of row 0 stays
    ''' -999.
    ''' </summary>
    Public Function get_meteo_valdero(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, randomseedx As Short, codex As String) As mnd_class1.f8761_5s


        Dim ausgabePV As New mnd_class1.f8761_5s
        Dim i As Long
        Dim j As Long

        SIndex = 0
        SName = "Valdero"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005 ' Year  -> only Typyear
        IZRMProv = -30
        gen_variante = 1
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)

        Try

            ausgabePV.Initialize()
            For i = 0 To 4
                For j = 0 To 8760
                    ausgabePV.fd(i, j) = -999
                Next j
            Next i

            ' datadir must be set before Get_Altitude, calc_timezone and TLxx_scs, which all
            ' receive it.
            datadir = datapath
            outputdir = datadir

            If userdir = "" Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                ' Here the status lives in fd(0,0), not in column 13 or 8760 as in the other
                ' functions.
                ausgabePV.fd(0, 0) = 12
                Return ausgabePV
            End If
            If codex <> "<ACCESS_CODE_2>" Then
                ausgabePV.fd(0, 0) = 13
                Return ausgabePV
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, datadir)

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
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left


            Dim TLxx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            set_location_params_dll()
            ausgabePV.fd(0, 0) = 0
            Try
                calculate_x()
            Catch ex As Exception

                ausgabePV.fd(0, 0) = Fix(ex.Message)
            End Try



            Dim BhMonthSum As Single = 0
            Dim GhMonthSum As Single = 0
            Dim count As Long = -1

            ' Hours are written in month order. count starts at -1 and is raised before each
            ' write, so the first hour lands at 0. January's 31 days fill 0–743, February starts
            ' at 744, and a 365-day year ends at 8759.
            For mon As Short = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    ' dofy is the row in the daily arrays: the day within the month plus the
                    ' offset tnr gives for month mon + 1 under the sy entry. This is why sy is
                    ' filled before this loop.
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    For hi = 0 To 23
                        count = count + 1
                        ausgabePV.fd(1, count) = ta(dofy, hi)
                        ausgabePV.fd(2, count) = rh(dofy, hi)
                        ausgabePV.fd(3, count) = ff(dofy, hi)
                        ausgabePV.fd(4, count) = dd(dofy, hi)
                    Next hi
                Next dofm
            Next mon


            ' The annual figures go into row 0 beside the status, since row 0 carries no hourly
            ' values in this function.
            ausgabePV.fd(0, 1) = tti(12)
            ausgabePV.fd(0, 2) = rhi(12)
            ausgabePV.fd(0, 3) = ffi(12)
            ausgabePV.fd(0, 4) = ghi(12)
            Return ausgabePV
        Catch
            If ausgabePV.fd(0, 0) = 0 Then ausgabePV.fd(0, 0) = -999

            Return ausgabePV

        End Try


    End Function


    ''' <summary>
    ''' Returns 11 hourly rows, and the plane built from azimuth and inclination decides what row 2
    ''' holds. Column 8760 holds the status in row 0 and annual figures in rows 1–10.
    ''' </summary>
    Public Function get_meteo_solvatix(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, azimuth As Single, inclination As Single, datapath As String, randomseedx As Short, codex As String, key As String) As mnd_class1.f8761_11s


        Dim ausgabePV As New mnd_class1.f8761_11s
        Dim i As Long
        Dim j As Long


        SIndex = 0
        SName = "solvatix_site"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005 ' Year  -> only Typyear
        IZRMProv = -30
        gen_variante = 1
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = azimuth
        FlNeigDeg = inclination
        ' As in the other functions, SetPlane is outside the Try, so its failure reaches the
        ' caller.
        SetPlane(FlNeigDeg, FlAziDeg)

        Try

            ausgabePV.Initialize()
            For i = 0 To 10
                For j = 0 To 8760
                    ausgabePV.fd(i, j) = -999
                Next j
            Next i


            datadir = datapath
            outputdir = datadir


            If userdir = "" Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                ' The status sits in fd(0,8760), the extra column after the hourly ones.
                ausgabePV.fd(0, 8760) = 12
                Return ausgabePV
            End If
            If codex <> "<ACCESS_CODE_3>" Then
                ausgabePV.fd(0, 8760) = 13
                Return ausgabePV
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, datadir)
            ' The key is checked against lat and lon only after the database and codex checks and
            ' the altitude lookup; a failure returns 199 before the time zone or any computation
            ' is set up.
            If Not IsLicenseValid(key, lat, lon) Then
                ausgabePV.fd(0, 8760) = 199
                Return ausgabePV
            End If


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
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()


            Dim TLxx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            scenX = 0
            set_location_params_dll()
            ausgabePV.fd(0, 8760) = 0


            Try
                calculate_x()
            Catch ex As Exception

                ausgabePV.fd(0, 8760) = Fix(ex.Message)
            End Try


            ' The same month-by-day-by-hour walk as in get_meteo_valdero fills columns 0 to 8759
            ' for a 365-day year.
            Dim count As Long = -1

            For mon As Short = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    For hi = 0 To 23
                        count = count + 1

                        ausgabePV.fd(0, count) = Gh(dofy, hi)
                        ausgabePV.fd(1, count) = Bm(dofy, hi)

                        ' A tilted plane, with inclination above 0, reports the plane irradiance
                        ' Gkh. An inclination of 0 or below falls back to Gh, so rows 0 and 2 then
                        ' hold the same values.
                        If inclination > 0 Then
                            ausgabePV.fd(2, count) = Gkh(dofy, hi)
                        Else
                            ausgabePV.fd(2, count) = Gh(dofy, hi)
                        End If
                        ausgabePV.fd(3, count) = td(dofy, hi)
                        ausgabePV.fd(4, count) = ta(dofy, hi)
                        ausgabePV.fd(5, count) = ppt(dofy, hi)
                        ausgabePV.fd(6, count) = snta(dofy, hi)
                        ausgabePV.fd(7, count) = dh(dofy, hi)
                        ausgabePV.fd(8, count) = dd(dofy, hi)
                        ausgabePV.fd(9, count) = ff(dofy, hi)
                        ' rhody is indexed by day only, so all 24 hours of a day receive the same
                        ' value.
                        ausgabePV.fd(10, count) = rhody(dofy)

                    Next hi
                Next dofm
            Next mon


            ' Column 8760 collects one annual figure per row below the status cell.
            ausgabePV.fd(1, 8760) = ghi(12)
            ausgabePV.fd(2, 8760) = BmMonth(12)
            ' This uses the same inclination test as the hourly plane values, so a flat plane
            ' reports ghi(12) here.
            If inclination > 0 Then ausgabePV.fd(3, 8760) = gkmonth(12) Else ausgabePV.fd(3, 8760) = ghi(12)
            ausgabePV.fd(4, 8760) = tdi(12)
            ausgabePV.fd(5, 8760) = tti(12)
            ausgabePV.fd(6, 8760) = rri(12)
            ausgabePV.fd(7, 8760) = DhMonth(12)
            ausgabePV.fd(8, 8760) = ddi(12)
            ausgabePV.fd(9, 8760) = ffi(12)
            ausgabePV.fd(10, 8760) = rho(12)
            Return ausgabePV
        Catch
            If ausgabePV.fd(0, 8760) = 0 Then ausgabePV.fd(0, 8760) = -999

            Return ausgabePV

        End Try


    End Function

    ''' <summary>
    ''' Returns five hourly rows: ta, ppt, snta, rh and albedo. Column 8760 holds the status in row
    ''' 0, then the alt argument, then tti, rri and ghi at index 12.
    ''' </summary>
    Public Function get_meteo_garrivio_hour(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, randomseedx As Short, codex As String, key As String) As mnd_class1.f8761_5s


        Dim ausgabePV As New mnd_class1.f8761_5s
        Dim i As Long
        Dim j As Long

        SIndex = 0
        SName = "saturn power hour"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005 ' Year  -> only Typyear
        IZRMProv = -30
        gen_variante = 1
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        ' SetPlane sits inside the Try here, so its failure is caught and turned into a returned
        ' structure rather than reaching the caller.
        Try
            SetPlane(FlNeigDeg, FlAziDeg)
            ausgabePV.Initialize()
            For i = 0 To 4
                For j = 0 To 8760
                    ausgabePV.fd(i, j) = -999
                Next j
            Next i

            datadir = datapath
            outputdir = datadir

            If userdir = "" Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                ausgabePV.fd(0, 8760) = 12
                Return ausgabePV
            End If
            If codex <> "<ACCESS_CODE_4>" Then
                ausgabePV.fd(0, 8760) = 13
                Return ausgabePV
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, datadir)
            ' A failed key check returns 199, after the altitude lookup but before any time zone
            ' or computation work.
            If Not IsLicenseValid(key, lat, lon) Then
                ausgabePV.fd(0, 8760) = 199
                Return ausgabePV
            End If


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
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left


            Dim TLxx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            set_location_params_dll()
            ausgabePV.fd(0, 8760) = 0
            ' A numeric exception message becomes the status as in the other functions, and the
            ' hourly copy below still runs.
            Try
                calculate_x()
            Catch ex As Exception

                ausgabePV.fd(0, 8760) = Fix(ex.Message)
            End Try

            Dim BhMonthSum As Single = 0
            Dim GhMonthSum As Single = 0
            Dim count As Long = -1

            For mon As Short = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    ' The day offset comes from tnr and the sy table filled just above, as in the
                    ' other hourly functions.
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    For hi = 0 To 23
                        count = count + 1

                        ausgabePV.fd(0, count) = ta(dofy, hi)
                        ausgabePV.fd(1, count) = ppt(dofy, hi)
                        ausgabePV.fd(2, count) = snta(dofy, hi)
                        ausgabePV.fd(3, count) = rh(dofy, hi)
                        ' albedo is read per day and hour like the other hourly arrays, unlike the
                        ' per-day rhody used by get_meteo_solvatix.
                        ausgabePV.fd(4, count) = albedo(dofy, hi)
                    Next hi
                Next dofm
            Next mon

            ' This stores alt as passed, so an input of -999 stays -999 here even though altitude
            ' was looked up.
            ausgabePV.fd(1, 8760) = alt
            ausgabePV.fd(2, 8760) = tti(12)
            ausgabePV.fd(3, 8760) = rri(12)
            ausgabePV.fd(4, 8760) = ghi(12)
            Return ausgabePV
        Catch
            ' The IsNot Nothing test lets this Catch handle a failure in SetPlane or Initialize
            ' without reading fd when it is Nothing.
            If ausgabePV.fd IsNot Nothing AndAlso ausgabePV.fd(0, 8760) = 0 Then ausgabePV.fd(0, 8760) = -999

            Return ausgabePV

        End Try


    End Function

End Module
