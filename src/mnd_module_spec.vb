' Builds test series of global horizontal irradiance and air temperature for one site, either
' hourly or monthly, by filling shared calculation state and running calculate_xs. Both functions
' keep the same order: reset the shared globals to fixed test settings, set the data directory,
' confirm the SQLite database exists, set location, altitude and time zone, call
' set_location_params_dll, run calculate_xs, then copy its result arrays into a two-row array. Row
' 0 holds irradiance and row 1 temperature, and column 0 of row 0 carries a status code instead of
' data. All settings live in shared state, so concurrent calls would overwrite each other, and
' values such as userdir carry over between calls.
Imports MN8.Shared

Public Module mnd_module_spec

    Private beginnPT, beginnPG, endPT, endPG As Short

    ''' <summary>
    ''' calculate hourly values Gh [W/m2] and Ta for applications
    ''' </summary>
    ''' <param name="lat">latitude [deg]</param>
    ''' <param name="lon">longitude [deg]</param>
    ''' <param name="alt">ecel [m]</param>
    ''' <param name="tzone">timezone shift of local time to utc [hrs]</param>
    ''' <returns>8761_2s Gh, Ta</returns>
    ''' <remarks>local time!</remarks>
    Public Function get_meteo_test_h(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal datapath As String) As mnd_class1.f8761_2s

        ' The result is created first so that every return path, including the early one for a
        ' missing database, hands back an allocated array.
        get_meteo_test_h = Nothing
        get_meteo_test_h = New mnd_class1.f8761_2s
        Dim i As Long, l As Long

        option_tmy3 = False
        Dim model_ptz As Short = 0

        Dim j As Short ' month
        'alle Global values are from previous calculationx
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "test"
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
        Period_Adaption = 1
        Period_AdaptionR = 1
        Try
            'initialize ohne waermespeicher
            get_meteo_test_h.Initialize()
            ' Columns 0 to 8760 give 8761 slots: slot 0 for status and slots 1 to 8760 for the
            ' hours of a 365-day year. Every slot starts at -999 so unfilled hours stay marked as
            ' missing.
            For i = 0 To 1
                For l = 0 To 8760
                    get_meteo_test_h.fd(i, l) = -999
                Next
            Next
            datadir = datapath
            ' userdir is replaced only when it is empty, so a value from an earlier call wins. The
            ' file name is appended directly, so the directory must end with a path separator.
            If userdir = "" Then userdir = datadir
            outputdir = datadir

            ' Status 12 in fd(0,0) reports a missing database, and nothing else is computed.
            If IO.File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                get_meteo_test_h.fd(0, 0) = 12
                Return get_meteo_test_h
            End If
            Monatsname_dll()
            DayNrofMonth_dll()

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or below asks for a lookup from latitude and longitude.
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            ' Any offset of -12 hours or more is taken as given. A lower value makes the time zone
            ' be derived from the coordinates.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = model_ptz
            SHHIF = False
            timesys = 0
            FlAziDeg = 0
            FlNeigDeg = 0
            ' The orientation is set to 0 azimuth and 0 tilt just before this check, so the series
            ' describes a horizontal surface.
            check_orientation()
            gen_variante = 1
            tempvariante = 0
            Fix_Albedo = -999

            TL_varied = True
            Dim tltest As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0
            RandomSeed = 0
            SIndexProv = SIndex
            STypProv = STyp

            ' With yearx fixed at 2005, 2005 Mod 4 = 1, so every sy entry becomes 0. This selects
            ' the non-leap column of tnr for the day-number lookup below.
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For j = 0 To 13
                    sy(j) = 1
                Next
            Else
                For j = 0 To 13
                    sy(j) = 0
                Next
            End If
            Period_AdaptionR = 1
            Period_Adaption = 1
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2005

            ' This is called only after location, altitude, time zone and year flags are set,
            ' since it works from those globals.
            set_location_params_dll()

            ' False stores 0, which marks success unless calculate_xs throws. A failure replaces
            ' it with the code from StatusFromException, and copying still goes ahead.
            get_meteo_test_h.fd(0, 0) = False

            Try
                calculate_xs()
            Catch ex As Exception
                get_meteo_test_h.fd(0, 0) = StatusFromException(ex)
            End Try

            ' ci is incremented before each write, so the first hour of 1 January lands in slot 1
            ' and the last hour of 31 December in slot 8760.
            Dim ci As Long = 0
            For j = 0 To 11
                dpm = DaysPerMonth(j)
                For dofm = 0 To dpm - 1
                    ' The day of year comes from the month's starting offset in tnr plus the day
                    ' within the month.
                    dofy = dofm + tnr(j + 1, sy(j + 1))
                    For hi = 0 To 23
                        ci = ci + 1
                        get_meteo_test_h.fd(0, ci) = Gh(dofy, hi)
                        get_meteo_test_h.fd(1, ci) = ta(dofy, hi)
                    Next
                    ' Each day whose dofy is divisible by 9 (0, 9, 18, …) has its 24 hours
                    ' rewritten as -999. ci is moved back 24 slots, so the same slots are
                    ' overwritten.
                    If (dofy Mod 9 = 0) Then
                        ci = ci - 24
                        For hi = 0 To 23
                            ci = ci + 1
                            get_meteo_test_h.fd(0, ci) = -999
                            get_meteo_test_h.fd(1, ci) = -999
                        Next
                    End If
                Next
            Next
        Catch ex As Exception
            ' Only a status still at 0 becomes -999, so a code set earlier, such as one from
            ' StatusFromException, is kept.
            If get_meteo_test_h.fd(0, 0) = 0 Then get_meteo_test_h.fd(0, 0) = -999
        End Try
    End Function
    ''' <summary>
    ''' calculate monthly values Gh [W/m2] and Ta for applications
    ''' </summary>
    ''' <param name="lat">latitude [deg]</param>
    ''' <param name="lon">longitude [deg]</param>
    ''' <param name="alt">ecel [m]</param>
    ''' <param name="tzone">timezone shift of local time to utc [hrs]</param>
    ''' <returns>14_2s Gh, Ta</returns>
    ''' <remarks>local time!</remarks>
    Public Function get_meteo_test_mon(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal datapath As String) As mnd_class1.f14_2s
        get_meteo_test_mon = Nothing
        get_meteo_test_mon = New mnd_class1.f14_2s
        Dim i As Long, l As Long

        option_tmy3 = False
        Dim model_ptz As Short = 0

        Dim j As Short ' month
        'alle Global values are from previous calculationx
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "test"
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
        Period_Adaption = 1
        Period_AdaptionR = 1
        Try
            'initialize ohne waermespeicher
            get_meteo_test_mon.Initialize()
            ' Columns 0 to 13 give slot 0 for status and slots 1 to 13 for the values copied
            ' below.
            For i = 0 To 1
                For l = 0 To 13
                    get_meteo_test_mon.fd(i, l) = -999
                Next
            Next
            ' monatswerte
            datadir = datapath
            If userdir = "" Then userdir = datadir
            outputdir = datadir


            If IO.File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                get_meteo_test_mon.fd(0, 0) = 12
                Return get_meteo_test_mon
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = model_ptz
            SHHIF = False
            timesys = 0
            FlAziDeg = 0
            FlNeigDeg = 0


            check_orientation()
            gen_variante = 1
            tempvariante = 0
            Fix_Albedo = -999

            TL_varied = True
            Dim tltest As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0
            RandomSeed = 0
            SIndexProv = SIndex
            STypProv = STyp


            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For j = 0 To 13
                    sy(j) = 1
                Next
            Else
                For j = 0 To 13
                    sy(j) = 0
                Next
            End If
            Period_AdaptionR = 1
            Period_Adaption = 1
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2005

            set_location_params_dll()

            ' As in the hourly version, 0 means success, and a calculate_xs exception replaces it
            ' with its status code.
            get_meteo_test_mon.fd(0, 0) = False

            Try
                calculate_xs()
            Catch ex As Exception
                get_meteo_test_mon.fd(0, 0) = StatusFromException(ex)
            End Try

            ' Index j of ghi and tti goes to slot j+1. For example, ghi(0) fills fd(0,1) and
            ' ghi(12) fills fd(0,13).
            For j = 0 To 12
                get_meteo_test_mon.fd(0, j + 1) = ghi(j)
                get_meteo_test_mon.fd(1, j + 1) = tti(j)
            Next
            ' Slots 3 and 6 in both rows are set to -999 after copying, replacing the values of
            ' ghi(2), ghi(5), tti(2) and tti(5).
            get_meteo_test_mon.fd(0, 6) = -999
            get_meteo_test_mon.fd(0, 3) = -999
            get_meteo_test_mon.fd(1, 6) = -999
            get_meteo_test_mon.fd(1, 3) = -999


        Catch ex As Exception
        End Try
    End Function
End Module
