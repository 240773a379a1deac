Imports System.IO

Partial Public Module mnd_module1
    ''' <summary>
    ''' Builds a year of hourly weather for one site into a 12 x 8761 array. Rows 0-9 hold hourly
    ''' values, rows 1-10 of column 8760 hold totals, row 0 of column 8760 holds a status code, and
    ''' row 10 columns 0-32 hold site-quality data. The work runs through module-level state, which
    ''' this function overwrites on every call: settings are set first, then calculate_x fills the
    ''' hourly arrays, then they are copied out.
    ''' </summary>
    Public Function get_meteo_canadian(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata4, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String) As mnd_class1.f8761_12s

        Const subname = "get_meteo_canadian"

        ' Every cell starts at -999, so any cell that a failed or skipped step leaves unwritten
        ' reads as missing.
        Dim outfd As New mnd_class1.f8761_12s
        Dim cred As New mnd_class1.f4_6s

        'globaldefinitions
        SIndex = 0
        SName = "tnl"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005                    'nur für Simulation benötigt
        IZRMProv = -30                  'das ist die Einstellung für Meteonorm

        'Ertrag
        gen_variante = 1
        ' datadir still holds the previous call's value here, so outputdir is set again once
        ' datapath has been copied in.
        outputdir = datadir
        horiname = ""

        Period_Adaption = 1 : Period_AdaptionR = 1
        FlAziDeg = 0 : FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)

        Try
            outfd.Initialize()
            For i1 As Long = 0 To 11
                For i3 As Long = 0 To 8760 ' Stunden von max. 365 Tagen
                    outfd.fd(i1, i3) = -999
                Next
            Next

            cred.Initialize()
            For i1 As Long = 0 To 3 ' Bis jetzt keine interpolation vorhanden
                For i3 As Long = 0 To 5 ' Bis jetzt keine interpolation vorhanden
                    cred.fd(i1, i3) = -999
                Next
            Next


            datadir = datapath
            outputdir = datadir
            ' userdir is filled only when it is empty, so a value left by an earlier call or set
            ' elsewhere wins over datapath.
            If userdir = "" Then userdir = datapath
            ' Status 12 means the database file is not in userdir; the array goes back with only
            ' this code set.
            If File.Exists(userdir & "meteonorm8_small.sqlite") <> True Then
                outfd.fd(0, 8760) = 12
                Return outfd
            End If

            ' Status 13 means codex does not match the expected access string, and nothing is
            ' computed.
            If codex <> "ACCESS-CODE-PLACEHOLDER" Then
                outfd.fd(0, 8760) = 13
                Return outfd
            End If

            latitude = lat
            longitude = lon
            altitude = alt

            'Konstanten und Konstanten Arrays der Zeit-Berechnungen setzen

            If altitude <= -999 Then altitude = get_Altitude(latitude, longitude, datadir)

            ' Any zone of -12 or above is taken as given; a smaller value, such as -99, makes the
            ' zone be looked up from the coordinates.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage

            'import Validation
            check_importmon_variables_short(Impdata)

            RandomSeed = randomseedx

            'Standardeinstellung
            Period_Adaption = 1 : Period_AdaptionR = 1
            STyp = 5
            'Stationstyp =3 means specify number
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5 ' prevent error in Meteonorm 7.3.2
            End If

            SIndexProv = SIndex : STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            ' The turbidity value itself is not used here; the call runs for the state it leaves
            ' behind before set_location_params_dll.
            Dim turb_file As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)              'ruft die Turbidity (gem. Angström) aus Datei turbldx.par
            scenX = 0

            set_location_params_dll()

            ' Status 0 is written before the calculation so that a success leaves it at 0. A
            ' calculation exception swaps in the mapped code, but the copy loop still runs on
            ' whatever the arrays then hold.
            outfd.fd(0, 8760) = 0
            Try

                calculate_x()

            Catch ex As Exception
                outfd.fd(0, 8760) = StatusFromException(ex)
            End Try


            Dim tav As Single = 0, tmax As Single = 0
            Dim idx_hour As Long = -1
            For m As Short = 0 To 11
                'Stunden
                dpm = DaysPerMonth(m)
                Dim dillm As Short = dpm - 1
                For dofm = 0 To dillm
                    ' tnr, indexed by month m+1 and the year entry that sy gives for it, supplies
                    ' that month's starting offset, so adding dofm gives the day index into the
                    ' hourly arrays.
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For hi = 0 To 23

                        ' idx_hour starts at -1 and is raised before each write, so the first hour
                        ' lands at 0. If the months add up to 365 days, the last hour lands at
                        ' 365*24-1 = 8759, which keeps slot 8760 free for the status.
                        idx_hour += 1
                        ' Rows 0-2 are global, beam and diffuse irradiance. Rows 3-9 are
                        ' temperature, humidity, pressure, dew point, precipitation, snow and
                        ' wind, all read for the same day and hour.
                        outfd.fd(0, idx_hour) = Gh(dofy, hi)
                        outfd.fd(1, idx_hour) = Bm(dofy, hi)
                        outfd.fd(2, idx_hour) = Dh(dofy, hi)

                        outfd.fd(3, idx_hour) = ta(dofy, hi)
                        outfd.fd(4, idx_hour) = rh(dofy, hi)
                        outfd.fd(5, idx_hour) = prs(dofy, hi)
                        outfd.fd(6, idx_hour) = td(dofy, hi)
                        outfd.fd(7, idx_hour) = ppt(dofy, hi)
                        outfd.fd(8, idx_hour) = snta(dofy, hi)
                        outfd.fd(9, idx_hour) = ff(dofy, hi)


                    Next
                Next
            Next

            ' Index 12 comes after the twelve month entries 0-11. Column 8760 of rows 1-10 takes
            ' these values, while row 0 keeps the status.
            outfd.fd(1, 8760) = ghi(12)         '2  Kwh/m2
            outfd.fd(2, 8760) = BmMonth(12)
            outfd.fd(3, 8760) = DhMonth(12)

            outfd.fd(4, 8760) = tti(12)     '5 Celsius, 
            outfd.fd(5, 8760) = rhi(12)
            outfd.fd(6, 8760) = ppi(12)
            outfd.fd(7, 8760) = tdi(12)     '8 °Celsius
            outfd.fd(8, 8760) = rri(12)
            outfd.fd(9, 8760) = snowmon(12)     '10 cm 
            outfd.fd(10, 8760) = ffi(12)        '11 m/s

            ' Row 10 is never written by the hourly loop, so its leading columns are reused for
            ' the quality figures filled in by Interpolation_quality_mnd.
            Interpolation_quality_mnd()
            outfd.fd(10, 0) = nearestGh_y1
            outfd.fd(10, 1) = nearestGh_y2
            outfd.fd(10, 2) = Gh_share_satellite
            outfd.fd(10, 3) = gh_quality_Ip
            outfd.fd(10, 4) = gh_variability
            outfd.fd(10, 5) = bn_quality

            outfd.fd(10, 6) = tt_quality_Ip
            ' The starting values of 100 and -100 make the first month's minimum and maximum
            ' replace them.
            Dim ttmin As Single = 100, ttmax As Single = -100
            For ms As Long = 0 To 11
                If thmini(ms) < ttmin Then ttmin = thmini(ms)
                If thmaxi(ms) > ttmax Then ttmax = thmaxi(ms)
            Next

            outfd.fd(10, 7) = ttmin
            outfd.fd(10, 8) = ttmax

            'Distance to  Satellite 1 - 6
            'WMO-Nummer,Distance in km,Ghannual, GC
            Dim lnth As Short = 0
            For i As Long = 0 To 5
                ' Only station entries longer than one character are counted, and that count tells
                ' dist_coord_wmo_site how many stations to report.
                If NearestStationGh(i).Length > 1 Then lnth = lnth + 1
            Next
            cred = dist_coord_wmo_site(lnth)
            ' Each station s puts its four fields at column 9 + 4*s + field; for example, station
            ' 2, field 3 lands at 9 + 8 + 3 = 20. Stations beyond the count keep the -999 they
            ' started with.
            outfd.fd(10, 9) = cred.fd(0, 0)
            outfd.fd(10, 10) = cred.fd(1, 0)
            outfd.fd(10, 11) = cred.fd(2, 0)
            outfd.fd(10, 12) = cred.fd(3, 0)

            outfd.fd(10, 13) = cred.fd(0, 1)
            outfd.fd(10, 14) = cred.fd(1, 1)
            outfd.fd(10, 15) = cred.fd(2, 1)
            outfd.fd(10, 16) = cred.fd(3, 1)

            outfd.fd(10, 17) = cred.fd(0, 2)
            outfd.fd(10, 18) = cred.fd(1, 2)
            outfd.fd(10, 19) = cred.fd(2, 2)
            outfd.fd(10, 20) = cred.fd(3, 2)

            outfd.fd(10, 21) = cred.fd(0, 3)
            outfd.fd(10, 22) = cred.fd(1, 3)
            outfd.fd(10, 23) = cred.fd(2, 3)
            outfd.fd(10, 24) = cred.fd(3, 3)

            outfd.fd(10, 25) = cred.fd(0, 4)
            outfd.fd(10, 26) = cred.fd(1, 4)
            outfd.fd(10, 27) = cred.fd(2, 4)
            outfd.fd(10, 28) = cred.fd(3, 4)

            outfd.fd(10, 29) = cred.fd(0, 5)
            outfd.fd(10, 30) = cred.fd(1, 5)
            outfd.fd(10, 31) = cred.fd(2, 5)
            outfd.fd(10, 32) = cred.fd(3, 5)
            Return outfd

        Catch ex As Exception
            ' An exception here returns the array as filled so far, and the status cell keeps
            ' whatever it last held.
            Return outfd

        End Try

    End Function
    ''' <summary>
    ''' Does the same as the hourly function but at one-minute resolution. Row 0 is global and row 1
    ''' is diffuse irradiance, across 525600 minutes, with column 525600 used for status and the
    ''' total. Optional imported hourly data can be fed in before the calculation.
    ''' </summary>
    Public Function get_meteo_canadian_min(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata4, ByVal imp_gh_ta As mnd_class1.impdataH, ByVal imp_year As Short, ByVal minutemodel As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String) As mnd_class1.f525601_2s

        Const subname = "get_meteo_canadian_min"

        Dim outfd As New mnd_class1.f525601_2s
        Dim cred As New mnd_class1.f4_6s

        'globaldefinitions
        SIndex = 0
        SName = "tnl"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0

        IZRMProv = -30                  'das ist die Einstellung für Meteonorm

        'Ertrag
        gen_variante = minutemodel
        outputdir = datadir
        horiname = ""

        Period_Adaption = 1 : Period_AdaptionR = 1
        FlAziDeg = 0 : FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)
        ' Years before 1950 fall back to 2005; yearx here does not change the day table built
        ' below.
        If imp_year < 1950 Then
            yearx = 2005                    'nur für Simulation benötigt
        Else
            yearx = imp_year
        End If


        Try
            outfd.Initialize()
            For i1 As Long = 0 To 1
                ' 525601 columns: 365 days x 1440 minutes = 525600 value cells, plus the one
                ' status column.
                For i3 As Long = 0 To 525600
                    outfd.fd(i1, i3) = -999
                Next
            Next

            cred.Initialize()
            For i1 As Long = 0 To 3 ' Bis jetzt keine interpolation vorhanden
                For i3 As Long = 0 To 5 ' Bis jetzt keine interpolation vorhanden
                    cred.fd(i1, i3) = -999
                Next
            Next


            datadir = datapath
            outputdir = datadir
            If userdir = "" Then userdir = datapath
            If File.Exists(userdir & "meteonorm8_small.sqlite") <> True Then
                outfd.fd(0, 525600) = 12
                Return outfd
            End If

            If codex <> "ACCESS-CODE-PLACEHOLDER" Then
                outfd.fd(0, 525600) = 13
                Return outfd
            End If

            latitude = lat
            longitude = lon
            altitude = alt

            'Konstanten und Konstanten Arrays der Zeit-Berechnungen setzen

            If altitude <= -999 Then altitude = get_Altitude(latitude, longitude, datadir)

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage

            'import Validation
            check_importmon_variables_short(Impdata)

            RandomSeed = randomseedx

            'Standardeinstellung
            Period_Adaption = 1 : Period_AdaptionR = 1
            STyp = 5
            'Stationstyp =3 means specify number
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5 ' prevent error in Meteonorm 7.3.2
            End If

            SIndexProv = SIndex : STypProv = STyp

            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, 2005) ' 525600 minutes hold a common year: its day table, not the one an earlier call left

            Dim turb_file As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)              'ruft die Turbidity (gem. Angström) aus Datei turbldx.par
            scenX = 0

            set_location_params_dll()
            ' A -999 in the first cell marks the import as empty, so hourly values are imported
            ' only when real data is present. The import comes after the location parameters are
            ' set and before calculate_x reads them.
            If imp_gh_ta.fd(0, 0) > -999 Then
                Import_hourly_values_dll(imp_gh_ta)
            End If

            outfd.fd(0, 525600) = 0
            Try

                calculate_x()

            Catch ex As Exception
                outfd.fd(0, 525600) = StatusFromException(ex)
            End Try


            Try
                ' The minute series is generated from the hourly results, so this must follow
                ' calculate_x, and diffuse_dirint then splits the minute global values.
                If gen_variante = 7 Then
                    ktmin_gen3()        'alte Methode
                ElseIf gen_variante = 11 Then
                    ktmin_gen5()        'alte Methode
                Else
                    ktmin_gen6()
                End If
                diffuse_dirint()
            Catch ex As Exception
                ' Status 4 replaces any earlier calculation code, and Exit Try leaves the block so
                ' the copy loop still runs.
                outfd.fd(0, 525600) = 4
                Exit Try
            End Try
            Dim idx_min As Long = -1
            For m As Short = 0 To 11
                'Stunden
                dpm = DaysPerMonth(m)
                Dim dillm As Short = dpm - 1
                For dofm = 0 To dillm
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For hi = 0 To 23
                        For mini As Short = 0 To 59
                            ' VB's / gives a fractional hour; for example, hour 13 and minute 30
                            ' give 13.5.
                            SetHour(hi + mini / 60, False)
                            idx_min += 1
                            ' The minute column within a day is hi*60+mini; for example, 13:30
                            ' reads column 810. With 365 days, idx_min ends at 525599.
                            outfd.fd(0, idx_min) = ghmi(dofy, hi * 60 + mini)
                            outfd.fd(1, idx_min) = dhmi(dofy, hi * 60 + mini)
                        Next


                    Next
                Next
            Next

            outfd.fd(1, 525600) = ghi(12)         '2  Kwh/m2

            Return outfd

        Catch ex As Exception
            Return outfd

        End Try

    End Function
    ''' <summary>
    ''' Returns a year of hourly air temperature (row 0) and irradiance (row 1) for a plane tilted
    ''' by inclin and turned by azim. Column 8760 holds the status in row 0 and the caller's
    ''' altitude in row 1. A license check on key and the coordinates must pass before anything is
    ''' computed.
    ''' </summary>
    Public Function get_meteo_galnelio_hour(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal inclin As Short, ByVal azim As Short, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, ByVal key As String) As mnd_class1.f8761_2s

        Const subname = "get_meteo_galnelio_hour"

        Dim outfd As New mnd_class1.f8761_2s

        'globaldefinitions
        SIndex = 0
        SName = "galnelio hour"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005                    'nur für Simulation benötigt
        IZRMProv = -30                  'das ist die Einstellung für Meteonorm

        'Ertrag
        gen_variante = 1
        outputdir = datadir
        horiname = ""

        Period_Adaption = 1 : Period_AdaptionR = 1
        FlAziDeg = azim : FlNeigDeg = inclin

        Try
            ' The plane is set inside the Try so that bad angles end in the catch, which returns
            ' the array with its -999 cells.
            SetPlane(FlNeigDeg, FlAziDeg)
            outfd.Initialize()
            For i1 As Long = 0 To 1
                For i3 As Long = 0 To 8760 ' Stunden von max. 365 Tagen
                    outfd.fd(i1, i3) = -999
                Next
            Next


            datadir = datapath
            outputdir = datadir
            If userdir = "" Then userdir = datapath
            If File.Exists(userdir & "meteonorm8_small.sqlite") <> True Then
                outfd.fd(0, 8760) = 12
                Return outfd
            End If

            ' This function expects its own access string; a mismatch gives status 13.
            If codex <> "HOURLY-ACCESS-CODE-PLACEHOLDER" Then
                outfd.fd(0, 8760) = 13
                Return outfd
            End If

            latitude = lat
            longitude = lon
            altitude = alt

            'Konstanten und Konstanten Arrays der Zeit-Berechnungen setzen

            If altitude <= -999 Then altitude = get_Altitude(latitude, longitude, datadir)

            ' Status 199 means the key failed the check for the given lat and lon. The check runs
            ' after any altitude lookup.
            If Not IsLicenseValid(key, lat, lon) Then
                outfd.fd(0, 8760) = 199
                Return outfd
            End If
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            lokalProv = lage

            'Initialisation Interpolation
            RandomSeed = randomseedx

            'Standardeinstellung
            Period_Adaption = 1 : Period_AdaptionR = 1
            STyp = 5
            'Stationstyp =3 means specify number
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5 ' prevent error in Meteonorm 7.3.2
            End If

            SIndexProv = SIndex : STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()

            Dim turb_file As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)      'ruft die Turbidity (gem. Angström) aus Datei turbldx.par
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            scenX = 0


            set_location_params_dll()

            outfd.fd(0, 8760) = 0

            Try

                calculate_x()

            Catch ex As Exception
                outfd.fd(0, 8760) = StatusFromException(ex)
            End Try
            Dim accu_Gh As Single = 0, toll_ppt As Single = 0
            Dim idx_hour As Long = -1
            For m As Short = 0 To 11
                'Stunden
                dpm = DaysPerMonth(m)
                Dim dillm As Short = dpm - 1
                For dofm = 0 To dillm
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For hi = 0 To 23
                        ' ganz normal Stundenwerte ausgeben
                        idx_hour += 1
                        outfd.fd(0, CInt(idx_hour)) = ta(dofy, hi)
                        ' Tilted irradiance is used whenever SHF is set or the plane is tilted,
                        ' with negative values clamped to 0. A flat plane without SHF gets
                        ' horizontal global irradiance instead.
                        If SHF = True Or inclin > 0 Then
                            If Gkh(dofy, hi) > 0 Then
                                outfd.fd(1, CInt(idx_hour)) = Gkh(dofy, hi)
                            Else
                                outfd.fd(1, CInt(idx_hour)) = 0
                            End If
                        Else
                            outfd.fd(1, CInt(idx_hour)) = Gh(dofy, hi)
                        End If
                    Next
                Next
            Next
            ' This is the alt argument as passed, not the altitude looked up when alt was -999 or
            ' below, so such a call returns that value here.
            outfd.fd(1, 8760) = alt
            Return outfd

        Catch ex As Exception
            Return outfd

        End Try

    End Function

End Module
