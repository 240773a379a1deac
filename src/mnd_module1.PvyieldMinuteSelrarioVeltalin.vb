' Builds one year of synthetic weather data for a single location through three entry points, each
' returning a fixed-size Single array in which -999 marks a cell with no value. Each entry point
' writes its defaults into the shared globaldefinitions fields and fills the array with -999. It
' then checks for the database file under userdir, a client code and a license key before running
' the location setup and Chain_algorithms.calculate_x. After that it copies the per-day arrays
' that those calls leave in globaldefinitions into its output. get_meteo_pvyield_min also runs a
' minute generator and spreads hourly values across minutes, while the other two copy hourly
' values as they stand. Since all working state lives in globaldefinitions, each call overwrites
' what the previous call left.
Imports System.IO
Partial Public Module mnd_module1
    ''' <summary>
    ''' Returns nine rows of per-minute values plus a status column at index 527040, which is 366
    ''' times 1440. Covering 366 days of 1440 minutes fills columns 0 to 527039, while 365 days
    ''' leave the last 1440 data columns at -999. Rows 0 to 8 hold dhmi, ghmi, the derived beam
    ''' value, albedo, the rhcalc result, ppt per minute, interpolated ta, dd and interpolated ff.
    ''' </summary>
    Public Function get_meteo_pvyield_min(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single,
                                     ByVal tzone As Single, ByVal lage As Short,
                                     ByVal minutemodel As Short,
                                     ByVal imp_gh_ta As mnd_class1.impdataH,
                                     ByVal imp_year As Short,
                                     ByVal datapath As String, ByVal randomseedx As Short,
                                     ByVal codex As String, ByVal key As String) As mnd_class1.f527041_9s


        Dim i As Long

        Dim mn As Short
        Dim mt As Short
        Dim tas As Single
        Dim tds As Single

        Dim mn_fd As mnd_class1.f527041_9s = New mnd_class1.f527041_9s

        ' Every function in this module shares these fields, so each call resets them rather than
        ' relying on what an earlier call left behind.
        globaldefinitions.SIndex = 0
        globaldefinitions.SName = "pvyield"
        globaldefinitions.timesys = 0
        globaldefinitions.SHHIF = False
        globaldefinitions.Fix_Albedo = -999
        globaldefinitions.Formattyp = 98
        globaldefinitions.TL_varied = True
        globaldefinitions.Tilt_model = 0
        globaldefinitions.diffuse_model = 0
        globaldefinitions.tempvariante = 0
        globaldefinitions.yearx = 2005
        globaldefinitions.IZRMProv = -30

        ' A minutemodel of 0 gives gen_variante 11, which the generator switch below maps to
        ' ktmin_gen5. Any other value gives 2, which falls through to ktmin_gen6.
        If minutemodel = 0 Then
            globaldefinitions.gen_variante = 11
        Else
            globaldefinitions.gen_variante = 2
        End If

        ' Any year before 1950, including 0 or a negative value, falls back to 2005. The chosen
        ' year decides the leap flags built below.
        If imp_year < 1950 Then
            globaldefinitions.yearx = 2005
        Else
            globaldefinitions.yearx = imp_year

        End If

        globaldefinitions.outputdir = globaldefinitions.datadir
        globaldefinitions.horiname = ""

        globaldefinitions.Period_Adaption = 1
        globaldefinitions.Period_AdaptionR = 1
        globaldefinitions.FlAziDeg = 0
        globaldefinitions.FlNeigDeg = 0
        ' This call runs before the Try with 0 for both FlNeigDeg and FlAziDeg, so an exception
        ' here leaves the function without returning an array or a status code.
        Sonne.SetPlane(globaldefinitions.FlNeigDeg, globaldefinitions.FlAziDeg)


        Try

            ' The whole array, including the status column, starts at -999, so any cell the loops
            ' never reach keeps the no-data marker.
            mn_fd.Initialize()
            For irow As Long = 0 To 8
                For icol As Long = 0 To 527040
                    mn_fd.fd(irow, icol) = -999
                Next
            Next

            globaldefinitions.datadir = datapath
            globaldefinitions.outputdir = globaldefinitions.datadir

            ' userdir is set only when it is empty, so the first datapath given stays in use
            ' across later calls that pass a different path.
            If globaldefinitions.userdir = "" Then
                globaldefinitions.userdir = datapath
            End If

            ' The file name is appended with no separator, so userdir must end with a path
            ' separator. A missing file returns status 12 with every data cell still at -999.
            If Not System.IO.File.Exists(globaldefinitions.userdir & "meteonorm8_small.sqlite") Then
                mn_fd.fd(0, 527040) = 12
                Return mn_fd
            End If

            ' Any client code other than the one this entry point expects returns status 13 before
            ' any location data is read.
            If codex <> "<PVYIELD_CLIENT_CODE>" Then
                mn_fd.fd(0, 527040) = 13
                Return mn_fd
            End If

            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            globaldefinitions.altitude = alt
            ' An altitude of -999 or lower is treated as unknown and replaced with
            ' Turbidity.Get_Altitude for the given coordinates.
            If globaldefinitions.altitude <= -999 Then globaldefinitions.altitude =
        Turbidity.Get_Altitude(globaldefinitions.latitude, globaldefinitions.longitude, globaldefinitions.datadir)

            'Check License
            '------------------------------------------
            If Not mnd_module1.IsLicenseValid(key, lat, lon) Then
                ' On this return, latitude, longitude and altitude have already been written to
                ' globaldefinitions.
                mn_fd.fd(0, 527040) = 199
                Return mn_fd
            End If
            '------------------------------------------


            If tzone >= -12 Then
                ' A time zone of -12 or more is used as given. Anything lower, such as -99, has
                ' calc_timezone derive the zone from the coordinates instead.
                globaldefinitions.IZzoneProv = tzone
            Else
                globaldefinitions.IZZone = InterPolation.calc_timezone(globaldefinitions.datadir, globaldefinitions.latitude, globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If
            globaldefinitions.lokalProv = lage
            globaldefinitions.RandomSeed = randomseedx

            globaldefinitions.Period_Adaption = 1
            globaldefinitions.Period_AdaptionR = 1
            globaldefinitions.STyp = 5
            If globaldefinitions.SIndex > 100 Then
                globaldefinitions.STyp = 3
                read_wmonr_module1()
            Else
                If globaldefinitions.STyp = 0 Then globaldefinitions.STyp = 5
            End If
            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            Dim tlk As Single
            tlk = Turbidity.TLxx_scs(globaldefinitions.datadir, 12, globaldefinitions.latitude, globaldefinitions.longitude, globaldefinitions.altitude)
            globaldefinitions.scenX = 0

            ' Sets the leap flag in all 14 entries of sy: 2004 gives 1 and 2005 gives 0, and 2100
            ' is excluded explicitly although it divides by 4. The loops below index sy by mt + 1
            ' both to pick the tnr column and to find the last day of the year.
            If ((globaldefinitions.yearx Mod 4) = 0) And (globaldefinitions.yearx <> 2100) Then
                For i = 0 To 13
                    globaldefinitions.sy(i) = 1
                Next i
            Else
                For i = 0 To 13
                    globaldefinitions.sy(i) = 0
                Next i
            End If

            InterPolation.set_location_params_dll()

            ' The import is used only when its first cell holds a value above -999, so a caller
            ' skips it by passing an array left at -999.
            If imp_gh_ta.fd(0, 0) > -999 Then
                InterPolation.Import_hourly_values_dll(imp_gh_ta)
            End If
            ' The status becomes 0 only after every check has passed. calculate_x or the generator
            ' may replace it below, and the outer Catch turns a remaining 0 into -999.
            mn_fd.fd(0, 527040) = 0


            Dim minv As Single
            Dim maxv As Single

            Dim tad As Single
            Dim ffa As Single
            Dim tda As Single

            Dim ffs As Single

            Dim tar As Single
            Dim ffr As Single
            Dim tdr As Single

            Dim beamNormal As Single


            ' A failure here records a status but does not stop the run, so the generator and copy
            ' loops still work on whatever the shared arrays hold.
            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                ' The exception message is read as a numeric status code, and Fix drops any
                ' fraction, e.g. "7.9" gives 7. A message that is not a number throws again here
                ' and ends in the outer Catch.
                mn_fd.fd(0, 527040) = CSng(Fix(ex.Message))
            End Try


            ' An exception from the generator or from diffuse_dirint sets status 4, and the copy
            ' still goes ahead. diffuse_dirint runs only after the generator returns normally.
            Try
                If globaldefinitions.gen_variante = 7 Then
                    mngen.ktmin_gen3()      ' Monthly Kt --> hourly I(t)
                ElseIf globaldefinitions.gen_variante = 11 Then
                    mngen.ktmin_gen5()      'daily Kt --> minutely I(t)
                Else
                    mngen.ktmin_gen6()
                End If
                mngen.diffuse_dirint()
            Catch ex As Exception
                mn_fd.fd(0, 527040) = 4
            End Try

            maxv = 0
            minv = 0
            ' i is the running output column and is raised before each write, so the first minute
            ' lands in column 0. Because it counts minutes in loop order, day 1, hour 2, minute 5
            ' lands in column 1440 + 120 + 5 = 1565.
            i = -1
            For mt = 0 To 11
                globaldefinitions.dpm = Sonne.DaysPerMonth(mt)
                For globaldefinitions.dofm = 0 To globaldefinitions.dpm - 1

                    ' The day of the year is the day within the month plus the tnr offset for that
                    ' month and its leap flag, so days are visited in calendar order.
                    globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(mt + 1, globaldefinitions.sy(mt + 1))
                    Sonne.SetDay(globaldefinitions.dofy)

                    For globaldefinitions.hi = 0 To 23
                        ' The neighbour values for interpolation cross midnight, so after hour 23
                        ' comes hour 0 of the next day. Only on the last day of the year does the
                        ' current hour stand in, which makes the last half hour flat.
                        If globaldefinitions.hi < 23 Then
                            tad = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi + 1)
                            ffa = globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi + 1)
                            tda = globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi + 1)
                        Else
                            If globaldefinitions.dofy < 364 + globaldefinitions.sy(mt + 1) Then
                                tad = globaldefinitions.ta(globaldefinitions.dofy + 1, 0)
                                ffa = globaldefinitions.ff(globaldefinitions.dofy + 1, 0)
                                tda = globaldefinitions.td(globaldefinitions.dofy + 1, 0)
                            Else
                                tad = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)
                                ffa = globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)
                                tda = globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi)
                            End If
                        End If
                        ' At hour 0 the previous value comes from hour 23 of the day before. Only
                        ' on the first day of the year does the current hour stand in, which makes
                        ' the first half hour flat.
                        If globaldefinitions.hi > 0 Then
                            tas = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi - 1)
                            ffs = globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi - 1)
                            tds = globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi - 1)
                        Else
                            If globaldefinitions.dofy > 0 Then
                                tas = globaldefinitions.ta(globaldefinitions.dofy - 1, 23)
                                ffs = globaldefinitions.ff(globaldefinitions.dofy - 1, 23)
                                tds = globaldefinitions.td(globaldefinitions.dofy - 1, 23)
                            Else
                                tas = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)
                                ffs = globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)
                                tds = globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi)
                            End If
                        End If

                        For mn = 0 To 59
                            ' mn / 60 is floating-point division, so hour 5, minute 30 passes 5.5.
                            Sonne.SetHour(CSng(globaldefinitions.hi + mn / 60), False)
                            i = i + 1
                            ' Minute series are indexed by hi * 60 + mn, which runs from 0 to 1439
                            ' within a day.
                            mn_fd.fd(0, i) = globaldefinitions.dhmi(globaldefinitions.dofy, globaldefinitions.hi * 60 + mn)
                            mn_fd.fd(1, i) = globaldefinitions.ghmi(globaldefinitions.dofy, globaldefinitions.hi * 60 + mn)

                            ' The beam value is ghmi minus dhmi divided by sinhs, so 500 and 200
                            ' with sinhs 0.5 give 600. When sinhs is 0 or below, 0 is used instead
                            ' of dividing.
                            If globaldefinitions.sinhs > 0 Then
                                beamNormal = (globaldefinitions.ghmi(globaldefinitions.dofy, globaldefinitions.hi * 60 + mn) -
                                         globaldefinitions.dhmi(globaldefinitions.dofy, globaldefinitions.hi * 60 + mn)) / globaldefinitions.sinhs
                            Else
                                beamNormal = 0
                            End If

                            mn_fd.fd(2, i) = beamNormal

                            ' albedo, ppt and dd are hourly and are held for all 60 minutes of
                            ' their hour.
                            mn_fd.fd(3, i) = globaldefinitions.albedo(globaldefinitions.dofy, globaldefinitions.hi)
                            ' Each hourly value is placed at minute 30. From minute 30 onward the
                            ' line runs toward the next hour, and before that it comes from the
                            ' previous hour. With ta at 10 this hour and 12 the next, minute 45
                            ' gives 15/60 * 2 + 10 = 10.5. With 8 the hour before, minute 0 gives
                            ' -30/60 * 2 + 10 = 9.
                            If mn >= 30 Then
                                tar = (mn - 30) / 60 * (tad - globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)) + _
                                  globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)
                                ffr = (mn - 30) / 60 * (ffa - globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)) + _
                                globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)
                                tdr = (mn - 30) / 60 * (tda - globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi)) + _
                                globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi)
                            Else

                                tar = (mn - 30) / 60 * (globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi) - tas) + _
                                    globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)

                                ffr = (mn - 30) / 60 * (globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi) - ffs) + _
                                globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)

                                tdr = (mn - 30) / 60 * (globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi) - tds) + _
                            globaldefinitions.td(globaldefinitions.dofy, globaldefinitions.hi)

                            End If

                            ' Row 4 is computed from this minute's interpolated td and ta, not
                            ' from an hourly array.
                            mn_fd.fd(4, i) = rhcalc(tdr, tar)

                            ' Dividing by 60 keeps the hourly total, so a ppt of 6 becomes 0.1 in
                            ' each of the 60 minutes.
                            mn_fd.fd(5, i) = globaldefinitions.ppt(globaldefinitions.dofy, globaldefinitions.hi) / 60

                            mn_fd.fd(6, i) = tar

                            mn_fd.fd(7, i) = globaldefinitions.dd(globaldefinitions.dofy, globaldefinitions.hi)

                            mn_fd.fd(8, i) = ffr
                        Next mn
                    Next globaldefinitions.hi

                Next globaldefinitions.dofm
            Next mt

            ' Row 0 of the last column keeps the status. Rows 1 to 8 take entry 12 of the
            ' per-month arrays, one past the month indices 0 to 11 that the loops walk.
            mn_fd.fd(1, 527040) = globaldefinitions.DhMonth(12)
            mn_fd.fd(2, 527040) = globaldefinitions.ghi(12)
            mn_fd.fd(3, 527040) = globaldefinitions.BmMonth(12)
            mn_fd.fd(4, 527040) = globaldefinitions.rho(12)
            mn_fd.fd(5, 527040) = globaldefinitions.rhi(12)
            mn_fd.fd(6, 527040) = globaldefinitions.rri(12)
            mn_fd.fd(7, 527040) = globaldefinitions.tti(12)
            mn_fd.fd(8, 527040) = globaldefinitions.ffi(12)


            Return mn_fd

        Catch ex As Exception

            ' Any other exception returns the array as filled so far. A status still at 0 is
            ' set to -999, so it does not read as success.
            If mn_fd.fd IsNot Nothing AndAlso mn_fd.fd(0, 527040) = 0 Then mn_fd.fd(0, 527040) = -999
            Return mn_fd
        End Try

    End Function
    ''' <summary>
    ''' Returns hourly values in rows 0 to 9 and uses row 10 for the status at column 0 and entry 12
    ''' of eight per-month arrays at columns 1 to 8. Only this function takes a site name, which
    ''' also names the optional output file, and a scenario with a future year.
    ''' </summary>
    Function get_meteo_selrario(ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single,
                                   ByVal tzone As Single, ByVal lage As Short,
                                   ByVal datapath As String, ByVal outpath As String, ByVal randomseedx As Short,
                                   ByVal scenario As Short, ByVal future_year As Short,
                                   ByVal codex As String, ByVal key As String) As mnd_class1.f8760_11s

        Dim j As Long
        Dim mt As Short
        Dim mn_fd As mnd_class1.f8760_11s = New mnd_class1.f8760_11s
        globaldefinitions.SIndex = 0
        globaldefinitions.SName = name
        globaldefinitions.timesys = 0
        globaldefinitions.SHHIF = False
        globaldefinitions.Fix_Albedo = -999
        globaldefinitions.Formattyp = 1
        globaldefinitions.TL_varied = True
        globaldefinitions.Tilt_model = 0
        globaldefinitions.diffuse_model = 0
        globaldefinitions.tempvariante = 0
        globaldefinitions.yearx = 2005
        globaldefinitions.IZRMProv = -30
        globaldefinitions.gen_variante = 1
        globaldefinitions.outputdir = globaldefinitions.datadir
        globaldefinitions.horiname = ""

        globaldefinitions.Period_Adaption = 1
        globaldefinitions.Period_AdaptionR = 1

        ' outpath is replaced by datadir further down, so the output file path is passed to
        ' Write_epw_output directly instead.
        globaldefinitions.outputdir = outpath

        globaldefinitions.FlAziDeg = 0
        globaldefinitions.FlNeigDeg = 0
        Try
            ' Here SetPlane runs inside the Try and before Initialize, so its exception reaches
            ' the Catch, where the IsNot Nothing test guards the array access.
            Sonne.SetPlane(globaldefinitions.FlNeigDeg, globaldefinitions.FlAziDeg)
            mn_fd.Initialize()
            ' The array is 11 rows by 8760 columns: rows 0 to 9 receive hourly data, and row 10
            ' receives the status and summary cells.
            For irow As Long = 0 To 10
                For icol As Long = 0 To 8759
                    mn_fd.fd(irow, icol) = -999
                Next
            Next

            globaldefinitions.datadir = datapath
            globaldefinitions.outputdir = globaldefinitions.datadir

            If globaldefinitions.userdir = "" Then
                globaldefinitions.userdir = datapath
            End If

            ' Status codes sit in fd(10, 0) here, with 12, 13 and 199 meaning the same as in the
            ' minute function.
            If Not System.IO.File.Exists(globaldefinitions.userdir & "meteonorm8_small.sqlite") Then
                mn_fd.fd(10, 0) = 12
                Return mn_fd
            End If

            If codex <> "<SELRARIO_CLIENT_CODE>" Then
                mn_fd.fd(10, 0) = 13
                Return mn_fd
            End If

            'Check License
            '------------------------------------------
            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            ' Unlike the minute function, the license is checked before altitude is set, although
            ' latitude and longitude are already written.
            If Not mnd_module1.IsLicenseValid(key, lat, lon) Then
                mn_fd.fd(10, 0) = 199
                Return mn_fd
            End If
            '------------------------------------------

            globaldefinitions.altitude = alt
            If globaldefinitions.altitude <= -999 Then globaldefinitions.altitude =
        Turbidity.Get_Altitude(globaldefinitions.latitude, globaldefinitions.longitude, globaldefinitions.datadir)

            If tzone >= -12 Then
                globaldefinitions.IZzoneProv = tzone
            Else
                globaldefinitions.IZZone = InterPolation.calc_timezone(globaldefinitions.datadir, globaldefinitions.latitude, globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If
            globaldefinitions.lokalProv = lage
            globaldefinitions.RandomSeed = randomseedx

            globaldefinitions.Period_Adaption = 1
            globaldefinitions.Period_AdaptionR = 1
            globaldefinitions.STyp = 5
            If globaldefinitions.SIndex > 100 Then
                globaldefinitions.STyp = 3
                read_wmonr_module1()
            Else
                If globaldefinitions.STyp = 0 Then globaldefinitions.STyp = 5
            End If
            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            globaldefinitions.sy = FillSYTable(0, globaldefinitions.yearx) ' the day table of yearx, not the one an earlier call left
            Dim tlk As Single
            tlk = Turbidity.TLxx_scs(globaldefinitions.datadir, 12, globaldefinitions.latitude, globaldefinitions.longitude, globaldefinitions.altitude)
            globaldefinitions.scenX = scenario
            ' A scenario above 0 replaces yearx only after sy and tlk have used the earlier yearx,
            ' so the day layout below still follows that year.
            If globaldefinitions.scenX > 0 Then
                globaldefinitions.yearx = future_year
            End If
            InterPolation.set_location_params_dll()

            mn_fd.fd(10, 0) = 0

            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                mn_fd.fd(10, 0) = CSng(Fix(ex.Message))
            End Try

            ' An outpath of two characters or fewer skips the file. Otherwise the file name is
            ' outpath joined directly to SName and .epw, so outpath needs its own trailing
            ' separator. The write runs before the array is filled and outside any inner Try, so a
            ' failure ends in the outer Catch.
            If outpath.Length > 2 Then
                OutPut.Write_epw_output(outpath & globaldefinitions.SName & ".epw")
            End If


            Dim maxv As Single
            Dim minv As Single

            maxv = 0
            minv = 0

            ' j counts hourly columns from 0 in calendar order, and a run of 365 days fills
            ' columns 0 to 8759.
            j = -1
            For mt = 0 To 11
                globaldefinitions.dpm = Sonne.DaysPerMonth(mt)
                For globaldefinitions.dofm = 0 To globaldefinitions.dpm - 1

                    globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(mt + 1, globaldefinitions.sy(mt + 1))

                    For globaldefinitions.hi = 0 To 23
                        j = j + 1

                        ' Rows 0 to 9 copy the hourly arrays as they stand, with no interpolation.
                        mn_fd.fd(0, j) = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(1, j) = globaldefinitions.rh(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(2, j) = globaldefinitions.Gh(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(3, j) = globaldefinitions.dh(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(4, j) = globaldefinitions.Bm(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(5, j) = globaldefinitions.dd(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(6, j) = globaldefinitions.ff(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(7, j) = globaldefinitions.bew(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(8, j) = globaldefinitions.tsky(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(9, j) = globaldefinitions.ghpar(globaldefinitions.dofy, globaldefinitions.hi)


                    Next globaldefinitions.hi
                Next globaldefinitions.dofm
            Next mt

            ' Columns 1 to 8 of row 10 take entry 12 of the per-month arrays. Column 0 keeps the
            ' status, and columns 9 onward stay at -999.
            mn_fd.fd(10, 1) = globaldefinitions.tti(12)
            mn_fd.fd(10, 2) = globaldefinitions.rhi(12)
            mn_fd.fd(10, 3) = globaldefinitions.ghi(12)
            mn_fd.fd(10, 4) = globaldefinitions.DhMonth(12)
            mn_fd.fd(10, 5) = globaldefinitions.BmMonth(12)
            mn_fd.fd(10, 6) = globaldefinitions.ffi(12)
            mn_fd.fd(10, 7) = globaldefinitions.tskymon(12)
            mn_fd.fd(10, 8) = globaldefinitions.ghparm(12)

            Return mn_fd

        Catch ex As Exception

            If mn_fd.fd IsNot Nothing AndAlso mn_fd.fd(10, 0) = 0 Then mn_fd.fd(10, 0) = -999
            Return mn_fd
        End Try

    End Function
    ''' <summary>
    ''' Returns hourly values in seven rows plus column 8760, which holds the status in row 0 and
    ''' entry 12 of six per-month arrays in rows 1 to 6. Its setup matches the minute function apart
    ''' from gen_variante 1, the FillSYTable day table, no import and no generator step.
    ''' </summary>
    Public Function get_meteo_veltalin(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single,
                                     ByVal tzone As Single, ByVal lage As Short,
                                     ByVal datapath As String, ByVal randomseedx As Short,
                                     ByVal codex As String, ByVal key As String) As mnd_class1.f8761_7s

        Dim i As Long

        Dim mt As Short

        Dim mn_fd As mnd_class1.f8761_7s = New mnd_class1.f8761_7s

        globaldefinitions.SIndex = 0
        globaldefinitions.SName = "veltalinsite"
        globaldefinitions.timesys = 0
        globaldefinitions.SHHIF = False
        globaldefinitions.Fix_Albedo = -999
        globaldefinitions.Formattyp = 1
        globaldefinitions.TL_varied = True
        globaldefinitions.Tilt_model = 0
        globaldefinitions.diffuse_model = 0
        globaldefinitions.tempvariante = 0
        globaldefinitions.yearx = 2005
        globaldefinitions.IZRMProv = -30

        globaldefinitions.gen_variante = 1

        globaldefinitions.outputdir = globaldefinitions.datadir
        globaldefinitions.horiname = ""

        globaldefinitions.Period_Adaption = 1
        globaldefinitions.Period_AdaptionR = 1
        globaldefinitions.FlAziDeg = 0
        globaldefinitions.FlNeigDeg = 0
        Sonne.SetPlane(globaldefinitions.FlNeigDeg, globaldefinitions.FlAziDeg)

        Try

            mn_fd.Initialize()
            ' The array is 7 rows by 8761 columns. The hourly loop writes from column 0, and
            ' column 8760 is kept for the status and summary values.
            For irow As Long = 0 To 6
                For icol As Long = 0 To 8760
                    mn_fd.fd(irow, icol) = -999
                Next
            Next

            globaldefinitions.datadir = datapath
            globaldefinitions.outputdir = globaldefinitions.datadir

            If globaldefinitions.userdir = "" Then
                globaldefinitions.userdir = datapath
            End If

            ' Status codes sit in fd(0, 8760), with 12, 13 and 199 meaning the same as in the
            ' minute function.
            If Not System.IO.File.Exists(globaldefinitions.userdir & "meteonorm8_small.sqlite") Then
                mn_fd.fd(0, 8760) = 12
                Return mn_fd
            End If

            If codex <> "<VELTALIN_CLIENT_CODE>" Then
                mn_fd.fd(0, 8760) = 13
                Return mn_fd
            End If

            globaldefinitions.latitude = lat
            globaldefinitions.longitude = lon
            globaldefinitions.altitude = alt
            If globaldefinitions.altitude <= -999 Then globaldefinitions.altitude =
Turbidity.Get_Altitude(globaldefinitions.latitude, globaldefinitions.longitude, globaldefinitions.datadir)

            'Check License
            '------------------------------------------
            If Not mnd_module1.IsLicenseValid(key, lat, lon) Then
                mn_fd.fd(0, 8760) = 199
                Return mn_fd
            End If
            '------------------------------------------

            If tzone >= -12 Then
                globaldefinitions.IZzoneProv = tzone
            Else
                globaldefinitions.IZZone = InterPolation.calc_timezone(globaldefinitions.datadir, globaldefinitions.latitude, globaldefinitions.longitude)
                globaldefinitions.IZzoneProv = globaldefinitions.IZZone
            End If
            globaldefinitions.lokalProv = lage
            globaldefinitions.RandomSeed = randomseedx

            globaldefinitions.Period_Adaption = 1
            globaldefinitions.Period_AdaptionR = 1
            globaldefinitions.STyp = 5
            If globaldefinitions.SIndex > 100 Then
                globaldefinitions.STyp = 3
                read_wmonr_module1()
            Else
                If globaldefinitions.STyp = 0 Then globaldefinitions.STyp = 5
            End If
            globaldefinitions.SIndexProv = globaldefinitions.SIndex
            globaldefinitions.STypProv = globaldefinitions.STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            globaldefinitions.sy = FillSYTable(0, globaldefinitions.yearx) ' the day table of yearx, not the one an earlier call left
            Dim tlk As Single
            tlk = Turbidity.TLxx_scs(globaldefinitions.datadir, 12, globaldefinitions.latitude, globaldefinitions.longitude, globaldefinitions.altitude)
            globaldefinitions.scenX = 0

            InterPolation.set_location_params_dll()
            ' From here the status is 0 unless calculate_x fails, in which case its message
            ' becomes the code, as in the minute function.
            mn_fd.fd(0, 8760) = 0
            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                mn_fd.fd(0, 8760) = CSng(Fix(ex.Message))
            End Try

            ' i counts hourly columns from 0 in calendar order, so hour h of day n counted from 0
            ' lands in column n * 24 + h. For example, 2 January at 06:00 is column 30.
            i = -1
            For mt = 0 To 11
                globaldefinitions.dpm = Sonne.DaysPerMonth(mt)
                For globaldefinitions.dofm = 0 To globaldefinitions.dpm - 1
                    globaldefinitions.dofy = globaldefinitions.dofm + globaldefinitions.tnr(mt + 1, globaldefinitions.sy(mt + 1))
                    For globaldefinitions.hi = 0 To 23
                        i = i + 1
                        ' The row order differs from get_meteo_selrario: Bm comes before dh and
                        ' Gh, and rows 5 and 6 take ird and prs.
                        mn_fd.fd(0, i) = globaldefinitions.ta(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(1, i) = globaldefinitions.rh(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(2, i) = globaldefinitions.Bm(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(3, i) = globaldefinitions.dh(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(4, i) = globaldefinitions.Gh(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(5, i) = globaldefinitions.ird(globaldefinitions.dofy, globaldefinitions.hi)
                        mn_fd.fd(6, i) = globaldefinitions.prs(globaldefinitions.dofy, globaldefinitions.hi)
                    Next globaldefinitions.hi
                Next globaldefinitions.dofm
            Next mt

            ' These rows take entry 12 of the per-month arrays, one past the month indices 0 to 11
            ' that the loops walk, while row 0 keeps the status.
            mn_fd.fd(1, 8760) = globaldefinitions.tti(12)
            mn_fd.fd(2, 8760) = globaldefinitions.rhi(12)
            mn_fd.fd(3, 8760) = globaldefinitions.BmMonth(12)
            mn_fd.fd(4, 8760) = globaldefinitions.DhMonth(12)
            mn_fd.fd(5, 8760) = globaldefinitions.ghi(12)
            mn_fd.fd(6, 8760) = globaldefinitions.irdmon(12)

            Return mn_fd

        Catch ex As Exception

            If mn_fd.fd IsNot Nothing AndAlso mn_fd.fd(0, 8760) = 0 Then mn_fd.fd(0, 8760) = -999
            Return mn_fd
        End Try

    End Function

End Module
