' Builds a synthetic hourly weather year for one location and packs it into a fixed-size Single
' table. Each public function first sets many module-level variables, such as paths, location,
' time zone, period choices, leap-year flags and horizon. It then runs calculate_x, which reads
' those variables. Finally it copies the resulting hourly and summary arrays into the table.
' Status codes go into the last row, so callers must check that cell before trusting the data.
' Because all settings live in module state shared by both functions, one call's settings stay in
' place for the next call.
Imports System.Data.SQLite
Imports System.IO
Imports System.Math
Imports System.Security.Cryptography
Imports MN8.Shared
Imports RdmTools

Partial Module mnd_module1

    ''' <summary>
    ''' Returns a 17 by 8762 table: rows 0 to 8759 hold one hour each, row 8760 holds the period
    ''' years and row 8761 holds the status in column 0 plus summary values. A nonzero status in
    ''' fd(0, 8761) marks an early exit or a failure inside the calculation.
    ''' </summary>
    Public Function get_meteo_etu(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Int16, ByVal datapath As String, ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Int16, ByVal period_GHX As Int16, ByVal Ta_WiMoX As Int16, ByVal Ta_SoMoX As Int16, ByVal Gh_WiMoX As Int16, ByVal Gh_SoMoX As Int16, ByVal Ta_extrX As Int16, ByVal gh_extrX As Int16, ByVal Ta_yearX As Int16, ByVal Gh_yearX As Int16, ByVal randomseedX As Int16, codex As String, key As String) As mnd_class1.f8762_17s
        ' Fixed settings are written again on every call, so values left by an earlier call to
        ' either function do not carry over here.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999.0
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        ' 2005 Mod 4 is 1, so the leap-year test below sets every sy entry to 0.
        yearx = 2005

        IZRMProv = -30
        gen_variante = 1
        option_tmy3 = False
        Dim retval As New mnd_class1.f8762_17s
        Dim retvalx As New mnd_class1.f8762_17s

        Try
            retvalx.Initialize()
            ' Every cell starts at -999 so that columns never written, and exits before the hourly
            ' fill, leave that marker.
            For i = 0 To 16
                For j = 0 To 8761
                    retvalx.fd(i, j) = -999.0
                Next
            Next
            datadir = datapath
            outputdir = outpath
            ' userdir is only set when it is empty, so a value left from an earlier call stays in
            ' use.
            If userdir = "" Then
                userdir = datapath
            End If
            ' Status 12 means the database file was not found under userdir; the rest of the table
            ' stays -999.
            If File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                retvalx.fd(0, 8761) = 12.0
                retval = retvalx
                Return retval
            End If
            ' Status 13 is returned when codex does not match the expected access string exactly.
            If codex <> "YOUR-ACCESS-CODE" Then
                retvalx.fd(0, 8761) = 13.0
                retval = retvalx
                Return retval
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower is replaced by a lookup from the data directory.
            If altitude <= -999.0 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            End If
            ' Any tzone of -12 or more is used as given; a lower value makes the zone be computed
            ' from the coordinates.
            If tzone >= -12.0 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            ' Status 199 is returned when the key fails the license check for these coordinates.
            If Not IsLicenseValid(key, lat, lon) Then
                retvalx.fd(0, 8761) = 199.0
                retval = retvalx
                Return retval
            End If

            SIndexProv = SIndex
            STypProv = STyp
            RandomSeed = randomseedX
            Monatsname_dll()
            DayNrofMonth_dll()
            FlAziDeg = 0.0
            FlNeigDeg = 0.0
            ' Sets a horizontal plane, with tilt and azimuth both 0.
            SetPlane(FlNeigDeg, FlAziDeg)
            Dim TLxx0 As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            ' Only 0 and 1 are accepted; any other value falls back to 1. For example, period_GHX
            ' = 5 selects 1991 to 2010.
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
            'calculate climatic situation
            Ta_WiMo = Ta_WiMoX : Ta_SoMo = Ta_SoMoX : Gh_WiMo = Gh_WiMoX : Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX : gh_extr = gh_extrX : Ta_year = Ta_yearX : Gh_year = Gh_yearX
            'Schaltjahre werden in sy erfasst
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For i = 0 To 13
                    sy(i) = 1
                Next i
            Else
                For i = 0 To 13
                    sy(i) = 0
                Next i
            End If
            set_location_params_dll()

            ' "auto" computes a horizon line, and "-999" or an empty name skips it. Any other name
            ' is a file path joined to outputdir.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    Call calc_horizonline()
                ElseIf horname <> "-999" Then
                    Dim Horizdatei As String = outputdir & horname
                    HoriChoose(Horizdatei)
                End If
            End If

            ' Status 0 is set before the calculation, so it stays 0 unless calculate_x throws or
            ' the outer handler ends the call.
            retvalx.fd(0, 8761) = 0.0

            Try
                calculate_x()
            Catch exx As Exception
                ' The status code is parsed from the exception message as a number. A non-numeric
                ' message gives -999. After a recorded failure, the hourly rows below are still
                ' filled.
                retvalx.fd(0, 8761) = StatusFromException(exx)
            End Try


            calc_normtemp()
            calc_hs_mean()
            Dim iox As Long = -1
            Dim monatx As Int16
            ' iox runs from 0 to 8759 over the year. dofy is the day of the year taken from the
            ' month offset in tnr. SetDay and SetHour must run before hs and Azs are read for that
            ' hour.
            For monatx = 0 To 11
                dpm = DaysPerMonth(monatx)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monatx + 1, sy(monatx + 1))
                    SetDay(dofy)
                    For hi = 0 To 23
                        SetHour(hi, True)
                        iox = iox + 1
                        'standart
                        retvalx.fd(0, iox) = bew(dofy, hi)
                        retvalx.fd(1, iox) = dd(dofy, hi)
                        retvalx.fd(2, iox) = ff(dofy, hi)
                        ' Column 3 is column 2 scaled by 0.97, so 10.0 gives 9.7.
                        retvalx.fd(3, iox) = CSng(ff(dofy, hi) * 0.97)
                        retvalx.fd(4, iox) = -999
                        retvalx.fd(5, iox) = ppt(dofy, hi)
                        retvalx.fd(6, iox) = prs(dofy, hi)
                        retvalx.fd(7, iox) = ta(dofy, hi)
                        retvalx.fd(8, iox) = rh(dofy, hi)
                        retvalx.fd(9, iox) = bkz(dofy, hi)
                        ' SHF selects which of two diffuse arrays goes into column 10; the monthly
                        ' summary below follows the same choice.
                        If SHF Then
                            retvalx.fd(10, iox) = Dkh(dofy, hi)
                        Else
                            retvalx.fd(10, iox) = dh(dofy, hi)
                        End If
                        retvalx.fd(11, iox) = ghlum(dofy, hi)
                        retvalx.fd(12, iox) = iru(dofy, hi)
                        retvalx.fd(13, iox) = ird(dofy, hi)
                        ' snt is indexed by the running hour, not by day and hour like the other
                        ' arrays.
                        retvalx.fd(14, iox) = snt(iox)
                        ' RDTODG is 180/π, which turns radians into degrees. For example, π/2
                        ' gives 90.0.
                        retvalx.fd(15, iox) = hs * RDTODG
                        retvalx.fd(16, iox) = Azs * RDTODG
                    Next hi
                Next dofm
            Next monatx
            ' The temperature years in row 8760 follow Period_Adaption and the radiation years
            ' follow the radiation period.
            If Period_Adaption = 0 Then
                ' Columns 0 and 1 repeat beginnPT and endPT as literals. Columns 2 and 3 copy the
                ' radiation period.
                retvalx.fd(0, 8761 - 1) = 1961.0
                retvalx.fd(1, 8761 - 1) = 1990.0
                retvalx.fd(2, 8761 - 1) = beginnPG
                retvalx.fd(3, 8761 - 1) = endPG
            Else
                retvalx.fd(0, 8761 - 1) = 2000.0
                retvalx.fd(1, 8761 - 1) = 2009.0
                retvalx.fd(2, 8761 - 1) = beginnPG
                retvalx.fd(3, 8761 - 1) = endPG
            End If
            ' Entry 12 of each summary array goes to row 8761, starting at column 1 because column
            ' 0 holds the status.
            retvalx.fd(1, 8761) = bgi(12)
            retvalx.fd(2, 8761) = ddi(12)
            retvalx.fd(3, 8761) = ffi(12)
            retvalx.fd(4, 8761) = ppi(12)
            retvalx.fd(5, 8761) = rri(12)
            retvalx.fd(6, 8761) = tti(12)
            retvalx.fd(7, 8761) = rhi(12)
            retvalx.fd(8, 8761) = bkmonth(12)
            If SHF Then
                retvalx.fd(9, 8761) = dhhmonth(12)
            Else
                retvalx.fd(9, 8761) = DhMonth(12)
            End If
            retvalx.fd(10, 8761) = ghlumm(12)
            retvalx.fd(11, 8761) = irumon(12)
            retvalx.fd(12, 8761) = irdmon(12)
            ' SHF is a Boolean stored as Single, so True becomes -1 and False becomes 0.
            retvalx.fd(14, 8761) = SHF
            retvalx.fd(15, 8761) = tt_din
            retval = retvalx

        Catch exx As Exception
            ' Any exception outside the inner handler returns the table as filled so far, with
            ' whatever status was last written.
            retval = retvalx
        End Try
        Return retval
    End Function


    ''' <summary>
    ''' Works like get_meteo_etu, but runs the calculation three times with seeds 1, 2 and 3 and
    ''' stacks the results. Rows 0 to 26279 are three years of 8760 hours each, row 26280 holds the
    ''' period years and row 26281 holds the status and summaries. There is no seed parameter here.
    ''' </summary>
    Public Function get_meteo_etu3(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Int16, ByVal datapath As String, ByVal outpath As String, ByVal horname As String, ByVal period_TTX As Int16, ByVal period_GHX As Int16, ByVal Ta_WiMoX As Int16, ByVal Ta_SoMoX As Int16, ByVal Gh_WiMoX As Int16, ByVal Gh_SoMoX As Int16, ByVal Ta_extrX As Int16, ByVal gh_extrX As Int16, ByVal Ta_yearX As Int16, ByVal Gh_yearX As Int16, codex As String, key As String) As mnd_class1.f26282_17s
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999.0
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        RandomSeed = 0
        yearx = 2005 '... Standardjahr, welches bei Adaption der Klimadaten entfernt wird
        IZRMProv = -30
        ' gen_variante is 9 here, against 1 in get_meteo_etu.
        gen_variante = 9
        option_tmy3 = False

        Dim retval As New mnd_class1.f26282_17s
        Dim retvalx As New mnd_class1.f26282_17s

        Try
            retvalx.Initialize()
            ' The table is 17 by 26282, so the last index 26281 matches the status row.
            For i = 0 To 16
                For j = 0 To 26281
                    retvalx.fd(i, j) = -999.0
                Next
            Next
            datadir = datapath
            outputdir = outpath
            If userdir = "" Then
                userdir = datapath
            End If
            If File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                retvalx.fd(0, 26281) = 12.0
                retval = retvalx
                Return retval
            End If
            If codex <> "YOUR-ACCESS-CODE" Then
                retvalx.fd(0, 26281) = 13.0
                retval = retvalx
                Return retval
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999.0 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            End If

            If tzone >= -12.0 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            If Not IsLicenseValid(key, lat, lon) Then
                retvalx.fd(0, 26281) = 199.0
                retval = retvalx
                Return retval
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Monatsname_dll()
            DayNrofMonth_dll()

            FlAziDeg = 0.0
            FlNeigDeg = 0.0
            SetPlane(FlNeigDeg, FlAziDeg)
            Dim TLxx0 As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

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
            'calculate climatic situation
            Ta_WiMo = Ta_WiMoX : Ta_SoMo = Ta_SoMoX : Gh_WiMo = Gh_WiMoX : Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX : gh_extr = gh_extrX : Ta_year = Ta_yearX : Gh_year = Gh_yearX
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For i = 0 To 13
                    sy(i) = 1
                Next i
            Else
                For i = 0 To 13
                    sy(i) = 0
                Next i
            End If
            set_location_params_dll()

            If horname.Length > 0 Then
                If horname = "auto" Then
                    Call calc_horizonline()
                ElseIf horname <> "-999" Then
                    Dim Horizdatei As String = outputdir & horname
                    HoriChoose(Horizdatei)
                End If
            End If


            retvalx.fd(0, 26281) = 0.0
            Try
                ' iox keeps counting across all three runs, so run 2 writes rows 8760 to 17519 and
                ' run 3 writes rows 17520 to 26279.
                Dim iox As Long = -1
                For ss As Long = 0 To 2
                    ' Each run sets its own seed before calculate_x, so the three stacked years
                    ' come from seeds 1, 2 and 3.
                    RandomSeed = ss + 1
                    calculate_x()
                    ' calc_normtemp and calc_hs_mean run only after the first calculation and are
                    ' not repeated for seeds 2 and 3.
                    If ss = 0 Then
                        calc_normtemp()
                        calc_hs_mean()
                    End If
                    ' iox3 restarts at -1 for each run so that snt is read from 0 to 8759 within
                    ' that run.
                    Dim iox3 As Long = -1
                    For monatx = 0 To 11
                        dpm = DaysPerMonth(monatx)
                        For dofm = 0 To dpm - 1
                            dofy = dofm + tnr(monatx + 1, sy(monatx + 1))
                            SetDay(dofy)
                            For hi = 0 To 23
                                SetHour(hi, True)
                                iox = iox + 1
                                iox3 = iox3 + 1
                                'standart
                                retvalx.fd(0, iox) = bew(dofy, hi)
                                retvalx.fd(1, iox) = dd(dofy, hi)
                                retvalx.fd(2, iox) = ff(dofy, hi)
                                retvalx.fd(3, iox) = CSng(ff(dofy, hi) * 0.97)
                                retvalx.fd(4, iox) = -999
                                retvalx.fd(5, iox) = ppt(dofy, hi)
                                retvalx.fd(6, iox) = prs(dofy, hi)
                                retvalx.fd(7, iox) = ta(dofy, hi)
                                retvalx.fd(8, iox) = rh(dofy, hi)
                                retvalx.fd(9, iox) = bkz(dofy, hi)
                                If SHF Then
                                    retvalx.fd(10, iox) = Dkh(dofy, hi)
                                Else
                                    retvalx.fd(10, iox) = dh(dofy, hi)
                                End If
                                retvalx.fd(11, iox) = ghlum(dofy, hi)
                                retvalx.fd(12, iox) = iru(dofy, hi)
                                retvalx.fd(13, iox) = ird(dofy, hi)
                                retvalx.fd(14, iox) = snt(iox3)
                                retvalx.fd(15, iox) = hs * RDTODG
                                retvalx.fd(16, iox) = Azs * RDTODG
                            Next hi
                        Next dofm
                    Next monatx
                Next

            Catch exx As Exception
                ' The three runs share one handler, so unlike get_meteo_etu a failure stops the
                ' hourly fill. Later rows keep -999.
                retvalx.fd(0, 26281) = StatusFromException(exx)
            End Try

            ' Rows 26280 and 26281 are written once after all runs, so their radiation summaries
            ' come from the last completed calculation.
            If Period_Adaption = 0 Then
                retvalx.fd(0, 26281 - 1) = 1961.0
                retvalx.fd(1, 26281 - 1) = 1990.0
                retvalx.fd(2, 26281 - 1) = beginnPG
                retvalx.fd(3, 26281 - 1) = endPG
            Else
                retvalx.fd(0, 26281 - 1) = 2000.0
                retvalx.fd(1, 26281 - 1) = 2009.0
                retvalx.fd(2, 26281 - 1) = beginnPG
                retvalx.fd(3, 26281 - 1) = endPG
            End If
            retvalx.fd(1, 26281) = bgi(12)
            retvalx.fd(2, 26281) = ddi(12)
            retvalx.fd(3, 26281) = ffi(12)
            retvalx.fd(4, 26281) = ppi(12)
            retvalx.fd(5, 26281) = rri(12)
            retvalx.fd(6, 26281) = tti(12)
            retvalx.fd(7, 26281) = rhi(12)
            retvalx.fd(8, 26281) = bkmonth(12)
            If SHF Then
                retvalx.fd(9, 26281) = dhhmonth(12)
            Else
                retvalx.fd(9, 26281) = DhMonth(12)
            End If
            retvalx.fd(10, 26281) = ghlumm(12)
            retvalx.fd(11, 26281) = irumon(12)
            retvalx.fd(12, 26281) = irdmon(12)
            ' As in get_meteo_etu, True is stored as -1.
            retvalx.fd(14, 26281) = SHF
            retvalx.fd(15, 26281) = tt_din
            retval = retvalx
        Catch ex As Exception
            ' Any other exception returns the partly filled table, with the status last written.
            retval = retvalx
        End Try
        Return retval
    End Function

End Module
