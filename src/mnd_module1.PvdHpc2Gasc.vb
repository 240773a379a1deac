' Builds one year of hourly weather for a single location and hands it back as a fixed-size
' two-dimensional Single array, in one of three layouts. Each entry point follows the same path.
' It resets the module-level settings and fills the array with -999. It then checks for the SQLite
' database and a fixed code string, and for the two longer layouts also a license. Next it sets
' the location globals, runs set_location_params_dll and calculate_x, and copies the hourly module
' arrays into the result in calendar order, adding annual values and a status code. All three
' share the module's global state, so calls must not overlap, and each setup step has to run
' before calculate_x.
Imports System.IO

Partial Public Module mnd_module1

    ''' <summary>
    ''' Returns an f8762_6s as Object: rows 0 to 5 hold hourly Gh, Bm, dh, ta, ff and albedo in
    ''' columns 0 to 8759. Column 8760 carries the period years. Column 8761 carries the status in
    ''' row 0 and annual values in rows 1 to 5.
    ''' </summary>
    Public Function get_meteo_pvd(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal option_tmy3x As Boolean, ByVal randomseedx As Short, ByVal codex As String) As Object

        'stellt die Schnittstelle für ein externes PV-Programm dar

        'in:     lat     - Breite in Grad
        '        lon     - Länge (lambda) in Grad
        '        alt     - Höhe
        '        tzone   - Zeitzone
        '        lage    - Stationslage
        '        datapath - Laufwerk für die SQLite Datenbank

        'Rückgabewerte: fd - 2 Dimmensionales Feld , fd (*, 6)

        'Prozedur: get_meteo_pvd
        timesys = 0
        ' These settings are reassigned on every call because they are module-level and keep
        ' whatever the previous call of any entry point left in them.
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1

        Dim daten_pvd As mnd_class1.f8762_6s

        daten_pvd = New mnd_class1.f8762_6s
        Try
            ' fd (*)
            daten_pvd.Initialize()

            ' Every cell starts at -999, the no-value marker, so anything not written later, after
            ' an early return or a failure, reads as -999.
            For i As Long = 0 To 5
                For j As Long = 0 To 8761
                    daten_pvd.fd(i, j) = -999
                Next
            Next

            option_tmy3 = option_tmy3x
            datadir = datapath
            ' userdir is filled only while empty, so once set it keeps the first path, and later
            ' calls look for the database there even when datapath differs.
            If userdir = "" Then
                userdir = datapath
            End If

            RandomSeed = randomseedx
            ' Status 12 is written into the status cell and the array returns at once, with all
            ' other cells still -999.
            If Not IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                daten_pvd.fd(0, 8761) = 12 'meteonorm.sqlite was not  found!
                Return daten_pvd
            End If
            ' The code string must match exactly; each entry point compares against its own fixed
            ' value, and a mismatch returns status 13.
            If codex <> "ef86aa4b-6bad-48ce-a9c3-bef2484e1481" Then
                daten_pvd.fd(0, 8761) = 13 'File Lookup failed
                Return daten_pvd
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower counts as unknown and is replaced by a lookup from the
            ' data directory.
            If altitude <= -999 Then
                altitude = GET_Altitude(latitude, longitude, datadir)
            End If

            'If the time-zone is >= -12 the values is taken from the SQLite-Database
            '      else it will be calculated in "minimal mode"
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                ' A tzone below -12 means no zone was given; the computed zone is stored in both
                ' IZZone and IZzoneProv.
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            FlAziDeg = 0
            FlNeigDeg = 0

            ' Zero inclination and zero azimuth describe a horizontal plane, so only horizontal
            ' quantities are exported by this function.
            SetPlane(FlNeigDeg, FlAziDeg)
            Dim Turbxx As Single

            Turbxx = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010
            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0
            'für Schaltjahre
            If (yearx Mod 4 = 0) And (yearx <> 2100) Then
                For i As Long = 0 To 13
                    sy(i) = 1
                Next
            Else
                For i As Long = 0 To 13
                    sy(i) = 0
                Next
            End If
            'set_location_params
            set_location_params_dll()

            Dim i0 As Long
            Dim l As Short

            ' The status is set to 0 before the calculation, so a run without an exception leaves
            ' 0 as the success code.
            daten_pvd.fd(0, 8761) = 0
            ' Errormessage initialisieren
            Try
                ' Even when calculate_x throws, the copy loop below still runs and exports
                ' whatever the hourly arrays hold.
                calculate_x()
            Catch ex As Exception
                ' The exception message is read as the error number when it is numeric text.
                ' A non-numeric message leaves the status at -999, the marker for no value.
                daten_pvd.fd(0, 8761) = StatusFromException(ex)
            End Try
            ' i0 starts at -1 and is incremented before each write, so the first hour lands in
            ' column 0. If the month lengths sum to 365, the 365 × 24 = 8760 writes fill columns 0
            ' to 8759. With a 31-day January, for example, February 1 at hour 0 lands in column
            ' 744.
            i0 = -1
            For l = 0 To 11
                dpm = DaysPerMonth(l)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(l + 1, sy(l + 1))
                    For hi = 0 To 23
                        i0 = i0 + 1
                        daten_pvd.fd(0, i0) = Gh(dofy, hi)
                        daten_pvd.fd(1, i0) = Bm(dofy, hi)
                        daten_pvd.fd(2, i0) = dh(dofy, hi)
                        daten_pvd.fd(3, i0) = ta(dofy, hi)
                        daten_pvd.fd(4, i0) = ff(dofy, hi)
                        daten_pvd.fd(5, i0) = albedo(dofy, hi)
                    Next hi
                Next dofm
            Next l

            ' Period_Adaption is set to 1 at the top of this function, so the second branch
            ' supplies the years 2000, 2009, 1991 and 2010 written here.
            If Period_Adaption = 0 Then
                daten_pvd.fd(0, 8760) = 1961
                daten_pvd.fd(1, 8760) = 1990
                daten_pvd.fd(2, 8760) = 1961
                daten_pvd.fd(3, 8760) = 1990
            Else
                daten_pvd.fd(0, 8760) = 2000
                daten_pvd.fd(1, 8760) = 2009
                daten_pvd.fd(2, 8760) = 1991
                daten_pvd.fd(3, 8760) = 2010
            End If
            ' la.xls
            daten_pvd.fd(1, 8761) = ghi(12)
            ' Index 12 of the monthly arrays is read as the annual value. Row 0 of this column is
            ' skipped because it holds the status.
            daten_pvd.fd(2, 8761) = BmMonth(12)
            daten_pvd.fd(3, 8761) = DhMonth(12)
            daten_pvd.fd(4, 8761) = tti(12)
            daten_pvd.fd(5, 8761) = ffi(12)

            get_meteo_pvd = daten_pvd
        Catch ex As Exception
            ' Any exception in setup or copying returns the array as far as it was filled, with
            ' the status cell at its last written value.
            get_meteo_pvd = daten_pvd
        End Try

    End Function

    ''' <summary>
    ''' Returns an f8761_12s. Rows 0 to 10 hold hourly ta, Gh, dh, tilted global and diffuse, solar
    ''' azimuth and elevation in degrees, td, ppt, ff and snt. Row 11 holds the status in column 0
    ''' and annual values in columns 1 to 9.
    ''' </summary>
    Public Function get_meteo_hpc2(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal randomseedx As Short, ByVal azimuth As Single, ByVal inclination As Single, ByVal datapath As String, ByVal timeperiod As Short, ByVal codex As String, ByVal key As String) As mnd_class1.f8761_12s
        'in:     lat     - Breite in Grad
        '        lon     - Länge (lambda) in Grad
        '        alt     - Aufstellungshöhe
        '        tzone   - Zeitzone
        '        lage    - Stationslage
        '        randomseedx - Zufallsfaktor
        '        azimuth - Tilt Plane Azimuth
        '        inclination - Tilt Plane Inclination
        '        datapath - Laufwerk für die SQLite Datenbank

        'Rückgabewerte: fdr - 2 Dimmensionales Feld , fdr (11, *) , alle Monatswerte
        'Prozedur: get_meteo_hpc2
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hpc2"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        outputdir = datadir
        horiname = ""
        ' timeperiod 0 selects the 1961–1990 temperature period further down; any other value
        ' selects 2000–2009.
        If timeperiod = 0 Then
            Period_Adaption = 0
        Else
            Period_Adaption = 1
        End If
        Period_AdaptionR = 1

        Dim fdr As mnd_class1.f8761_12s

        fdr = New mnd_class1.f8761_12s
        Try
            fdr.Initialize()

            ' Only rows 0 to 10 get the -999 marker; row 11 keeps what Initialize left, apart from
            ' the cells written later.
            For i As Long = 0 To 10
                For j As Long = 0 To 8760
                    fdr.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            If userdir = "" Then
                userdir = datapath
            End If

            ' A negative seed is replaced by 0 rather than passed on.
            If randomseedx >= 0 Then
                RandomSeed = randomseedx
            Else
                RandomSeed = 0
            End If
            If Not IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                fdr.fd(11, 0) = 12 'meteonorm.sqlite was not  found!
                Return fdr
            End If
            If codex <> "b5d3f7f9-de7f-443b-a450-f111753ce568" Then
                fdr.fd(11, 0) = 13 'File Lookup failed
                Return fdr
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = GET_Altitude(latitude, longitude, datadir)
            End If


            ' The license is checked against the raw lat and lon after the altitude is settled; a
            ' failure returns status 199 without running the calculation.
            If IsLicenseValid(key, lat, lon) = False Then
                fdr.fd(11, 0) = 199 'License is not valid
                Return fdr
            End If

            'If the time-zone is >= -12 the values is taken from the SQLite-Databases
            '      else it will be calculated in "minimal mode"
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            ' A negative station position is treated as 0.
            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()

            ' The given azimuth and inclination define the tilted plane, and Gkh and Dkh are read
            ' from it below when the inclination is positive.
            FlAziDeg = azimuth
            FlNeigDeg = inclination
            SetPlane(FlNeigDeg, FlAziDeg)
            Dim Turbxx As Single

            Turbxx = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            ' The temperature period follows Period_Adaption set above, while the global radiation
            ' period stays at 1991–2010 in both cases.
            If Period_Adaption = 0 Then
                beginnPT = 1961
                endPT = 1990
            Else
                beginnPT = 2000
                endPT = 2009
            End If
            beginnPG = 1991
            endPG = 2010
            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0
            'für Schaltjahre
            If (yearx Mod 4 = 0) And (yearx <> 2100) Then
                For i As Long = 0 To 13
                    sy(i) = 1
                Next
            Else
                For i As Long = 0 To 13
                    sy(i) = 0
                Next
            End If
            'set_location_params
            set_location_params_dll()

            Dim i0 As Long
            Dim l As Short

            'la.xls

            fdr.fd(11, 0) = 0
            ' Errormessage initialisieren
            Try
                calculate_x()
            Catch ex As Exception
                fdr.fd(11, 0) = StatusFromException(ex)
            End Try

            i0 = -1
            For l = 0 To 11
                dpm = DaysPerMonth(l)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(l + 1, sy(l + 1))
                    ' SetDay and then SetHour must run before Azs and hs are read, because those
                    ' globals hold the sun position for the current day and hour.
                    SetDay(dofy)
                    For hi = 0 To 23
                        'globale Einstrahlung pro Stunde auf horizontale Fläche in Wh/m2
                        Call SetHour(hi, True)
                        i0 = i0 + 1
                        fdr.fd(0, i0) = ta(dofy, hi)
                        fdr.fd(1, i0) = Gh(dofy, hi)
                        fdr.fd(2, i0) = dh(dofy, hi)
                        ' An inclination of 0 or below copies the horizontal values into the
                        ' tilted columns, so rows 3 and 4 are always filled.
                        If FlNeigDeg > 0 Then
                            fdr.fd(3, i0) = Gkh(dofy, hi)
                            fdr.fd(4, i0) = Dkh(dofy, hi)
                        Else
                            fdr.fd(3, i0) = Gh(dofy, hi)
                            fdr.fd(4, i0) = dh(dofy, hi)
                        End If
                        ' RDTODG is 180/π and converts radians to degrees; for example, 0.5
                        ' rad becomes 28.65°.
                        fdr.fd(5, i0) = CSng(Azs * RDTODG)
                        fdr.fd(6, i0) = CSng(hs * RDTODG)
                        fdr.fd(7, i0) = td(dofy, hi)
                        fdr.fd(8, i0) = ppt(dofy, hi)
                        fdr.fd(9, i0) = ff(dofy, hi)
                        ' snt is indexed by the running hour counter i0, not by day and hour like
                        ' the other arrays.
                        fdr.fd(10, i0) = snt(i0)
                    Next hi
                Next dofm
            Next l

            ' Row 11 holds altitude in column 1, then annual ta, Gh and dh, tilted global and
            ' diffuse (horizontal when not tilted), td, rain and wind in columns 2 to 9, all taken
            ' from index 12.
            fdr.fd(11, 1) = altitude
            fdr.fd(11, 2) = tti(12)
            fdr.fd(11, 3) = ghi(12)
            fdr.fd(11, 4) = DhMonth(12)
            If FlNeigDeg > 0 Then
                fdr.fd(11, 5) = gkmonth(12)
                fdr.fd(11, 6) = DkMonth(12)
            Else
                fdr.fd(11, 5) = ghi(12)
                fdr.fd(11, 6) = DhMonth(12)
            End If
            fdr.fd(11, 7) = tdi(12)
            fdr.fd(11, 8) = rri(12)
            fdr.fd(11, 9) = ffi(12)

            get_meteo_hpc2 = fdr

        Catch ex As Exception
            ' On an exception the partly filled array is returned, and row 11 column 0 keeps its
            ' last written status.
            get_meteo_hpc2 = fdr
        End Try
    End Function

    ''' <summary>
    ''' Returns an f8760_11s. Rows 0 to 5 hold hourly Gh, dh, tilted global and diffuse, ff and ta.
    ''' Rows 6 to 9 hold a timestamp. Row 10 holds the status in column 0 and annual values in
    ''' columns 1 to 7.
    ''' </summary>
    Public Function get_meteo_gasc_h(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal randomseedx As Short, ByVal azimuth As Single, ByVal inclination As Single, ByVal datapath As String, ByVal codex As String, ByVal key As String) As mnd_class1.f8760_11s

        'in:     lat     - Breite in Grad
        '        lon     - Länge (lambda) in Grad
        '        alt     - Aufstellungshöhe
        '        tzone   - Zeitzone
        '        lage    - Stationslage
        '        randomseedx - Zufallsfaktor
        '        azimuth - Tilt Plane Azimuth
        '        inclination - Tilt Plane Inclination
        '        datapath - Laufwerk für die SQLite Datenbank

        'Rückgabewerte: fd9 - 2 Dimmensionales Feld , fd9 (10, *) , alle Monatswerte

        'Prozedur: get_meteo_gasc_h
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "gascad"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1

        Dim daten_ga_h As mnd_class1.f8760_11s

        daten_ga_h = New mnd_class1.f8760_11s
        Try
            daten_ga_h.Initialize()

            ' The -999 fill covers only columns 0 to 8759, the full width of this layout.
            For i As Long = 0 To 10
                For j As Long = 0 To 8759
                    daten_ga_h.fd(i, j) = -999
                Next
            Next

            datadir = datapath
            If userdir = "" Then
                userdir = datapath
            End If

            If randomseedx >= 0 Then
                RandomSeed = randomseedx
            Else
                RandomSeed = 0
            End If
            If Not IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                daten_ga_h.fd(10, 0) = 12 'meteonorm.sqlite was not  found!
                Return daten_ga_h
            End If
            ' A mismatch here returns status 13 in row 10, column 0, before any location data is
            ' set.
            If codex <> "4c9c28a0-3f99-47fe-a8fa-a1b13de4b1bc" Then
                daten_ga_h.fd(10, 0) = 13 'File Lookup failed
                Return daten_ga_h
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = GET_Altitude(latitude, longitude, datadir)
            End If

            'If the time-zone is >= -12 the values is taken from the SQLite-Databases
            '      else it will be calculated in "minimal mode"
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If

            ' Unlike in get_meteo_hpc2, the license is checked after the time zone and station
            ' position are set, but still before the plane and the calculation.
            If IsLicenseValid(key, lat, lon) = False Then
                daten_ga_h.fd(10, 0) = 199 'License is not valid
                Return daten_ga_h
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            FlAziDeg = azimuth
            FlNeigDeg = inclination

            SetPlane(FlNeigDeg, FlAziDeg)
            Dim Turbxx As Single

            Turbxx = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010
            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0
            'für Schaltjahre
            If (yearx Mod 4 = 0) And (yearx <> 2100) Then
                For i As Long = 0 To 13
                    sy(i) = 1
                Next
            Else
                For i As Long = 0 To 13
                    sy(i) = 0
                Next
            End If
            'set_location_params
            set_location_params_dll()

            Dim i0 As Long
            Dim l As Short

            'la.xls

            daten_ga_h.fd(10, 0) = 0
            ' Errormessage initialisieren
            Try
                calculate_x()
            Catch ex As Exception
                daten_ga_h.fd(10, 0) = StatusFromException(ex)
            End Try

            i0 = -1
            For l = 0 To 11
                dpm = DaysPerMonth(l)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(l + 1, sy(l + 1))
                    For hi = 0 To 23
                        'globale Einstrahlung pro Stunde auf horizontale Fläche in Wh/m2
                        i0 = i0 + 1
                        daten_ga_h.fd(0, i0) = Gh(dofy, hi)
                        daten_ga_h.fd(1, i0) = dh(dofy, hi)
                        If FlNeigDeg > 0 Then
                            daten_ga_h.fd(2, i0) = Gkh(dofy, hi)
                            daten_ga_h.fd(3, i0) = Dkh(dofy, hi)
                        Else
                            daten_ga_h.fd(2, i0) = Gh(dofy, hi)
                            daten_ga_h.fd(3, i0) = dh(dofy, hi)
                        End If
                        daten_ga_h.fd(4, i0) = ff(dofy, hi)
                        daten_ga_h.fd(5, i0) = ta(dofy, hi)
                        ' Rows 6 to 9 give a 1-based timestamp for each hour. Column 744, for
                        ' example, after a 31-day January, gets year 2005, month 2, day 1 and hour
                        ' 1, so hours run from 1 to 24.
                        daten_ga_h.fd(6, i0) = yearx
                        daten_ga_h.fd(7, i0) = l + 1
                        daten_ga_h.fd(8, i0) = dofm + 1
                        daten_ga_h.fd(9, i0) = hi + 1
                    Next hi
                Next dofm
            Next l

            ' Row 10 holds altitude in column 1, then annual ta, Gh and dh, tilted global and
            ' diffuse (horizontal when not tilted), and wind in columns 2 to 7.
            daten_ga_h.fd(10, 1) = altitude
            daten_ga_h.fd(10, 2) = tti(12)
            daten_ga_h.fd(10, 3) = ghi(12)
            daten_ga_h.fd(10, 4) = DhMonth(12)
            If FlNeigDeg > 0 Then
                daten_ga_h.fd(10, 5) = gkmonth(12)
                daten_ga_h.fd(10, 6) = DkMonth(12)
            Else
                daten_ga_h.fd(10, 5) = ghi(12)
                daten_ga_h.fd(10, 6) = DhMonth(12)
            End If
            daten_ga_h.fd(10, 7) = ffi(12)

            get_meteo_gasc_h = daten_ga_h
        Catch ex As Exception
            ' On an exception the partly filled array is returned, and the status cell keeps its
            ' last written value.
            get_meteo_gasc_h = daten_ga_h
        End Try

    End Function

End Module
