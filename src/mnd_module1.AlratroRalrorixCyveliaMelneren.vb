' Four entry points turn a site (latitude, longitude, altitude, time zone) into a year of hourly
' weather values, packed into rows that have 8761 columns. Each one resets the module-level
' settings it shares with the calculation code. It then checks the data path and a fixed call
' code, and three of them also check a key. Next it prepares sun, day-table, turbidity and
' location state and runs calculate_x. The hourly arrays that calculate_x fills are copied, one
' hour per column, into rows from 0 upward, while column 8760 holds a status code in row 0 and
' summaries below it. All inputs travel through shared module variables, so each call overwrites
' the state the previous call left.
Imports System.Data.SQLite
Imports mnd_70.globaldefinitions
Imports mnd_70.Chain_algorithms
Imports System.IO



Partial Public Module mnd_module1

    ''' <summary>
    ''' Returns the hourly series Gh, Bm, dh, ta, dd, ff and the daily rhody for a horizontal plane,
    ''' plus yearly and monthly summaries. The status in fd(0, 8760) is 12 when the database file is
    ''' absent, 13 for a wrong codex and 199 when IsLicenseValid rejects the key. It is 0 on
    ''' success, or the value StatusFromException derives when calculate_x throws.
    ''' </summary>
    Public Function get_meteo_alratro(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, key As String) As mnd_class1.f8761_7s

        Dim istunde, ivar, monat As Short
        Dim result As mnd_class1.f8761_7s
        Dim turbidity_dum As Single
        result = New mnd_class1.f8761_7s


        ' Every setting is reset on entry because these variables are module-level and keep
        ' whatever the last call of any entry point left; yearx fixes the day table to 2005.
        SIndex = 0
        SName = "alratro"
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
        FlAziDeg = 0.0
        FlNeigDeg = 0.0
        ' SetPlane runs before the Try, so an exception it raises reaches the caller instead of
        ' becoming a status code; zero tilt and azimuth give a horizontal plane.
        Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        Try

            ' Rows 7 to 91 hold the summaries of column 8760 (see below), so the array is made
            ' 92 rows deep.
            ReDim result.fd(91, 8760)

            ' Every cell starts at -999, so any row or hour the code below never writes, or that
            ' an early exit skips, reads as missing.
            For ivar = 0 To 91
                For istunde = 0 To 8760
                    result.fd(ivar, istunde) = -999.0
                Next
            Next

            datadir = datapath
            outputdir = datadir

            ' userdir is only filled when empty, so the first datapath seen keeps being used for
            ' the database check on later calls, even when datapath changes.
            If userdir = "" Then
                userdir = datapath
            End If


            ' Plain concatenation adds no separator, so userdir must end with one for the file to
            ' be found; on failure the all -999 data is returned with status 12.
            If Not File.Exists(userdir + "meteonorm8_small.sqlite") Then
                result.fd(0, 8760) = 12.0
                get_meteo_alratro = result
                GoTo Endofsub
            End If

            ' Each entry point compares codex with its own fixed string; any difference gives
            ' status 13 before any location work is done.
            If codex <> "18A953E3-67FF-48D9-BCAB-0F69692B78B2" Then
                result.fd(0, 8760) = 13.0
                get_meteo_alratro = result
                GoTo Endofsub
            End If

            ' An altitude of -999 or below makes the code look up the altitude for the coordinates
            ' from the data in datadir.
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            ' The key is checked against the requested coordinates after the altitude lookup; on
            ' rejection the -999 data goes back with status 199.
            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 8760) = 199.0
                get_meteo_alratro = result
                GoTo Endofsub
            End If

            ' Any zone from -12 upward is used as given; a value below that, such as -99, has the
            ' zone worked out from the coordinates, which is also stored in IZZone.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1

            ' STyp is forced to 5 here, so the nested check below leaves it unchanged; the Prov
            ' copies carry the chosen values on to the calculation.
            STyp = 5


            ' Station input
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            ' Month names and day counts are loaded before FillSYTable and the hour loop, both of
            ' which rely on the month tables such as DaysPerMonth.
            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            turbidity_dum = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

            Call InterPolation.set_location_params_dll()


            ' Status becomes 0 only at this point, so any earlier exit keeps 12, 13 or 199.
            result.fd(0, 8760) = 0.0

            Try

                ' The inner Try keeps a calculation failure from skipping the copy below: the
                ' status records the failure and the hourly arrays are still copied as they stand.
                Call calculate_x()

            Catch ex As Exception
                ' Only a numeric exception message becomes the status code. Any other message
                ' gives -999.
                result.fd(0, 8760) = StatusFromException(ex)

            End Try


            'tnr(1,m)+dofm -> internal line counting
            'dofm: day of moonth

            ivar = -1
            ' ivar counts through the hours of the year in order. With 31 days in January, hour 5
            ' of 1 February goes to column 31*24+5 = 749. A 365-day year ends at 8759, leaving
            ' column 8760 free for status and summaries.
            For monat = 0 To 11
                dpm = Sonne.DaysPerMonth(monat)
                For dofm = 0 To dpm - 1
                    ' tnr, indexed by the 1-based month and that month's sy entry, gives the row
                    ' where the month starts in the daily arrays, so dofy is the row of day dofm.
                    dofy = dofm + tnr(monat + 1, sy(monat + 1))
                    For hi = 0 To 23
                        ivar = ivar + 1
                        result.fd(0, ivar) = Gh(dofy, hi)
                        result.fd(1, ivar) = Bm(dofy, hi)
                        result.fd(2, ivar) = dh(dofy, hi)
                        result.fd(3, ivar) = ta(dofy, hi)
                        result.fd(4, ivar) = dd(dofy, hi)
                        result.fd(5, ivar) = ff(dofy, hi)
                        ' rhody is indexed by day only, so all 24 hours of a day get the same
                        ' value.
                        result.fd(6, ivar) = rhody(dofy)
                    Next hi
                Next dofm
            Next monat

            'record the annual values (index 12) in column 8760
            result.fd(1, 8760) = ghi(12)
            ' Each yearly value sits one row below its hourly series, because row 0 of this column
            ' is the status; Bm, for example, is hourly in row 1 and its yearly value is in row 2.
            result.fd(2, 8760) = BmMonth(12)
            result.fd(3, 8760) = DhMonth(12)
            result.fd(4, 8760) = tti(12)
            result.fd(5, 8760) = ddi(12)
            result.fd(6, 8760) = ffi(12)
            result.fd(7, 8760) = rho(12)

            ' Monthly values go in blocks of twelve rows per variable, starting at row 8 for ghi.
            ' tti for March (monat 2) lands in row 44+2 = 46, and rho for December in row 80+11 =
            ' 91, the last row the ReDim allows.
            For monat = 0 To 11
                result.fd(8 + monat, 8760) = ghi(monat)
                result.fd(20 + monat, 8760) = BmMonth(monat)
                result.fd(32 + monat, 8760) = DhMonth(monat)
                result.fd(44 + monat, 8760) = tti(monat)
                result.fd(56 + monat, 8760) = ddi(monat)
                result.fd(68 + monat, 8760) = ffi(monat)
                result.fd(80 + monat, 8760) = rho(monat)
            Next

            ' This is reached both on success and after a calculation failure caught above; the
            ' status in row 0 tells the two apart.
            get_meteo_alratro = result

        Catch ex As Exception

            ' Any other exception, for example in a setup call, returns the array as filled so
            ' far. Row 0 keeps whatever status it held, which is -999 if the exception came before
            ' the status was set to 0.
            get_meteo_alratro = result

        End Try

' Early exits jump here after assigning the result, skipping the rest of the Try.
Endofsub:

    End Function

    ''' <summary>
    ''' Returns four hourly series (Gkh or Gh, then ta, ff and ppt) for a plane of the given azimuth
    ''' and inclination, optionally shaded by a horizon. It takes no key and makes no IsLicenseValid
    ''' check, so the status is 12, 13, 0 or the StatusFromException value.
    ''' </summary>
    Public Function get_meteo_ralrorix(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal horname As String, ByVal azimuth As Single, ByVal inclination As Single, ByVal randomseedx As Short, ByVal codex As String) As mnd_class1.f8761_4s

        Dim istunde, ivar, monat As Short
        Dim result As mnd_class1.f8761_4s
        Dim turbidity_dum As Single
        result = New mnd_class1.f8761_4s


        SIndex = 0
        SName = "alratro"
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
        horiname = horname
        Period_Adaption = 1
        Period_AdaptionR = 1

        FlAziDeg = azimuth
        FlNeigDeg = inclination
        ' The inclination set here also decides below whether row 0 takes Gkh: any inclination
        ' above 0 does.
        Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        Try

            ' Only rows 0 to 3 of fd are prefilled and written by this function.
            result.Initialize()

            For ivar = 0 To 3
                For istunde = 0 To 8760
                    result.fd(ivar, istunde) = -999.0
                Next
            Next

            datadir = datapath
            outputdir = datadir

            If userdir = "" Then
                userdir = datapath
            End If


            If Not File.Exists(userdir + "meteonorm8_small.sqlite") Then
                result.fd(0, 8760) = 12.0
                get_meteo_ralrorix = result
                GoTo Endofsub
            End If

            If codex <> "5EE16664-14FC-4791-973F-D66D209714FB" Then
                result.fd(0, 8760) = 13.0
                get_meteo_ralrorix = result
                GoTo Endofsub
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)


            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1

            STyp = 5


            ' Station input
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            turbidity_dum = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

            Call InterPolation.set_location_params_dll()


            ' An empty string or "-999" means no horizon, and "auto" computes a horizon line. Any
            ' other value is read as a file name relative to outputdir, which here equals
            ' datapath.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    horizont.calc_horizonline()
                Else
                    If horname <> "-999" Then
                        horizont.HoriChoose(outputdir + horname)
                    End If
                End If
            End If

            result.fd(0, 8760) = 0.0

            Try

                Call calculate_x()

            Catch ex As Exception
                result.fd(0, 8760) = StatusFromException(ex)

            End Try


            'tnr(1,m)+dofm -> internal line counting
            'dofm: day of moonth

            ivar = -1
            For monat = 0 To 11
                dpm = Sonne.DaysPerMonth(monat)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monat + 1, sy(monat + 1))
                    For hi = 0 To 23
                        ivar = ivar + 1

                        ' Gkh is used when SHF is set or the plane is tilted; a flat plane without
                        ' SHF gets Gh.
                        If SHF Or FlNeigDeg > 0 Then
                            result.fd(0, ivar) = Gkh(dofy, hi)
                        Else
                            result.fd(0, ivar) = Gh(dofy, hi)
                        End If
                        result.fd(1, ivar) = ta(dofy, hi)
                        result.fd(2, ivar) = ff(dofy, hi)
                        result.fd(3, ivar) = ppt(dofy, hi)

                    Next hi
                Next dofm
            Next monat

            'record the annual values (index 12) in column 8760
            If SHF Then
                ' For the yearly value, SHF set gives gkmonth on a tilted plane and ghhmonth on a
                ' flat one; without SHF, ghi is stored whatever the tilt.
                If FlNeigDeg > 0 Then
                    result.fd(1, 8760) = gkmonth(12)
                Else
                    result.fd(1, 8760) = ghhmonth(12)
                End If

            Else
                result.fd(1, 8760) = ghi(12)
            End If

            result.fd(2, 8760) = tti(12)
            ' rri(12) is stored in row 3, whose hourly series is ppt.
            result.fd(3, 8760) = rri(12)


            get_meteo_ralrorix = result

        Catch ex As Exception

            get_meteo_ralrorix = result
        End Try

Endofsub:

    End Function

    ''' <summary>
    ''' Returns bkz, dh, ta, ppt and ff hourly for a horizontal plane and can also write the
    ''' calculated year to an EPW file. It uses the same status codes as get_meteo_alratro, plus 131
    ''' when an exception with that message reaches the outer handler.
    ''' </summary>
    Public Function get_meteo_cyvelia(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal epwfile As String, ByVal codex As String, key As String) As mnd_class1.f8761_5s

        Dim istunde, ivar, monat As Short
        Dim result As mnd_class1.f8761_5s
        Dim turbidity_dum As Single
        result = New mnd_class1.f8761_5s


        SIndex = 0
        SName = "alratro"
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

        FlAziDeg = 0.0
        FlNeigDeg = 0.0
        Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        Try

            result.Initialize()

            For ivar = 0 To 4
                For istunde = 0 To 8760
                    result.fd(ivar, istunde) = -999.0
                Next
            Next

            datadir = datapath
            outputdir = datadir

            If userdir = "" Then
                userdir = datapath
            End If


            If Not File.Exists(userdir + "meteonorm8_small.sqlite") Then
                result.fd(0, 8760) = 12.0
                get_meteo_cyvelia = result
                GoTo Endofsub
            End If

            If codex <> "5EE17664-14AC-4791-973F-D67D209717FB" Then
                result.fd(0, 8760) = 13.0
                get_meteo_cyvelia = result
                GoTo Endofsub
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 8760) = 199.0
                get_meteo_cyvelia = result
                GoTo Endofsub
            End If

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1

            STyp = 5

            ' Station input
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            turbidity_dum = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

            Call InterPolation.set_location_params_dll()


            result.fd(0, 8760) = 0.0

            Try

                Call calculate_x()

            Catch ex As Exception
                result.fd(0, 8760) = StatusFromException(ex)

            End Try

            ' Only names longer than two characters trigger the write, which happens even when
            ' calculate_x failed. An exception from the write goes to the outer handler and skips
            ' the hourly copy, so the data rows stay at -999.
            If epwfile.Length > 2 Then
                OutPut.Write_epw_output(epwfile)
            End If


            'tnr(1,m)+dofm -> internal line counting
            'dofm: day of moonth

            ivar = -1
            For monat = 0 To 11
                dpm = Sonne.DaysPerMonth(monat)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monat + 1, sy(monat + 1))
                    For hi = 0 To 23
                        ivar = ivar + 1
                        result.fd(0, ivar) = bkz(dofy, hi)
                        result.fd(1, ivar) = dh(dofy, hi)
                        result.fd(2, ivar) = ta(dofy, hi)
                        result.fd(3, ivar) = ppt(dofy, hi)
                        result.fd(4, ivar) = ff(dofy, hi)

                    Next hi
                Next dofm
            Next monat

            'record the annual values (index 12) in column 8760
            result.fd(1, 8760) = bkmonth(12)
            ' bkz, dh and ta have their yearly values one row below their hourly series; ff's
            ' yearly value shares row 4 with its hourly series, and ppt has none.
            result.fd(2, 8760) = DhMonth(12)
            result.fd(3, 8760) = tti(12)
            result.fd(4, 8760) = ffi(12)

            get_meteo_cyvelia = result

        Catch ex As Exception
            ' Only an exception whose message is exactly "131" changes the status; any other
            ' leaves whatever row 0 held.
            If ex.Message = "131" Then
                result.fd(0, 8760) = 131.0
            End If

            get_meteo_cyvelia = result

        End Try

Endofsub:

    End Function
    ''' <summary>
    ''' Returns Gh, dh, ta and rh hourly with yearly summaries for the first three, after passing
    ''' the caller's Impdata to mnd_module2.check_importmon_variables_short_rh. It uses the same
    ''' status codes as get_meteo_alratro.
    ''' </summary>
    Public Function get_meteo_melneren(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata4, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, key As String) As mnd_class1.f8761_4s

        Dim istunde, ivar, monat As Short
        Dim result As mnd_class1.f8761_4s
        Dim turbidity_dum As Single
        result = New mnd_class1.f8761_4s


        SIndex = 0
        SName = "ralmerel"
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


        FlAziDeg = 0.0
        FlNeigDeg = 0.0
        Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        Try

            result.Initialize()

            For ivar = 0 To 3
                For istunde = 0 To 8760
                    result.fd(ivar, istunde) = -999.0
                Next
            Next

            datadir = datapath
            outputdir = datadir

            If userdir = "" Then
                userdir = datapath
            End If


            If Not File.Exists(userdir + "meteonorm8_small.sqlite") Then
                result.fd(0, 8760) = 12.0
                get_meteo_melneren = result
                GoTo Endofsub
            End If

            If codex <> "1EE17664-14AC-4781-903F-D67E201717FB" Then
                result.fd(0, 8760) = 13.0
                get_meteo_melneren = result
                GoTo Endofsub
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)


            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage
            ' Here the key check follows the time-zone step, so a missing zone is looked up even
            ' for a key that is then rejected.
            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 8760) = 199.0
                get_meteo_melneren = result
                GoTo Endofsub
            End If
            RandomSeed = randomseedx

            ' Impdata is handled after the key check and before calculate_x, so a rejected key
            ' never reaches it and the calculation sees whatever this call sets.
            mnd_module2.check_importmon_variables_short_rh(Impdata)
            Period_Adaption = 1
            Period_AdaptionR = 1

            STyp = 5

            ' Station input
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Call Sonne.Monatsname_dll()
            Call Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            turbidity_dum = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

            Call InterPolation.set_location_params_dll()


            result.fd(0, 8760) = 0.0

            Try

                Call calculate_x()

            Catch ex As Exception
                result.fd(0, 8760) = StatusFromException(ex)

            End Try


            'tnr(1,m)+dofm -> internal line counting
            'dofm: day of moonth

            ivar = -1
            For monat = 0 To 11
                dpm = Sonne.DaysPerMonth(monat)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monat + 1, sy(monat + 1))
                    For hi = 0 To 23
                        ivar = ivar + 1
                        ' rh gets no yearly value; column 8760 rows 1 to 3 hold ghi, DhMonth and
                        ' tti, one row below their hourly series.
                        result.fd(0, ivar) = Gh(dofy, hi)
                        result.fd(1, ivar) = dh(dofy, hi)
                        result.fd(2, ivar) = ta(dofy, hi)
                        result.fd(3, ivar) = rh(dofy, hi)

                    Next hi
                Next dofm
            Next monat

            'record the annual values (index 12) in column 8760
            result.fd(1, 8760) = ghi(12)
            result.fd(2, 8760) = DhMonth(12)
            result.fd(3, 8760) = tti(12)


            get_meteo_melneren = result

        Catch ex As Exception

            ' Any exception outside the inner Try returns the array as filled so far, with row 0
            ' still -999 if it came before the status was set to 0.
            get_meteo_melneren = result
        End Try

Endofsub:

    End Function

End Module
