' Builds weather result grids for one location through four public functions: two return monthly
' values (garrivio, lorverel) and two return hourly values for one year (lordatra, lanletix). Each
' function resets a fixed set of settings and fills its grid with -999. It then checks three
' things in order: the small SQLite file under userdir, the codex string and IsLicenseValid. After
' that it sets location, time zone and seed, and runs calculate_x. Because calculate_x takes no
' arguments, it works only from the values assigned before it, and its results are read back from
' arrays afterwards. The status code sits in row 0 of the last column: 12, 13 or 199 for a failed
' check, 0 on success, or the value StatusFromException gives.
Imports System.Reflection
Imports MN8.Shared
Imports RdmTools
Imports System.IO

Partial Public Module mnd_module1
    ''' <summary>
    ''' Fill value for every result cell, and also the altitude threshold: any alt of -999 or lower
    ''' makes the code look up the altitude by position instead.
    ''' </summary>
    Private Const fehlwert As Short = -999
    ''' <summary>
    ''' Returns 5 rows by 14 columns. Columns 0 to 12 come from tti, rri, snowmon, rhi and rho,
    ''' indices 0 to 12. In column 13, row 0 holds the status, row 1 the alt argument as passed and
    ''' row 4 ghi(12); rows 2 and 3 keep -999.
    ''' </summary>
    Public Function get_meteo_garrivio_month(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, ByVal key As String) As mnd_class1.f14_5s
        Dim result As New mnd_class1.f14_5s
        Dim j As Long, k As Long
        Dim i6 As Short
        ' SIndex is set to 0 here, so the SIndex > 100 branch further down is never taken in this
        ' function.
        SIndex = 0
        SName = "saturn power hour"
        timesys = 0
        SHHIF = 0
        Fix_Albedo = -999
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
        FlAziDeg = 0
        FlNeigDeg = 0
        Try
            SetPlane(FlNeigDeg, FlAziDeg)
            result.Initialize
            ' Prefilling means that on any early return every cell except the status reads -999.
            For j = 0 To 4
                For k = 0 To 13
                    result.fd(j, k) = -999
                Next
            Next
            datadir = datapath
            outputdir = datadir
            ' A userdir that is already set is kept. The file path is built by plain
            ' concatenation, so the directory needs its trailing separator: "C:\data" would look
            ' for "C:\datameteonorm8_small.sqlite".
            If (userdir = "") Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                result.fd(0, 13) = 12
                Return result
            End If
            ' Any codex other than the exact expected string returns status 13 before any location
            ' value is stored.
            If (Not codex = "CODEX-PLACEHOLDER-1") Then
                result.fd(0, 13) = 13
                Return result
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            ' For example, alt = -999 turns into the altitude that Turbidity.Get_Altitude reports
            ' for lat/lon; alt = 0 is kept as sea level.
            If (altitude <= fehlwert) Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            ' The key is checked against the raw lat/lon arguments; if it is refused, status 199
            ' is returned with all data cells still at -999.
            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 13) = 199
                Return result
            End If
            ' Any tzone of -12 or more is taken as given. A lower value such as -99 derives the
            ' zone from the location and stores it in both IZZone and IZzoneProv.
            If (tzone >= -12) Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage 'lokal
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            ' SIndex is 0 here, so STyp stays 5 and read_wmonr_module1 is not called.
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If (STyp = 0) Then
                    STyp = 5
                End If
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            Dim turbidity_dum As Single
            turbidity_dum = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            set_location_params_dll()
            ' Status is set to 0 before the calculation, so a run without exceptions keeps 0.
            result.fd(0, 13) = 0
            Dim massum, bmsum As Single
            Try
                calculate_x()
            Catch ex As Exception
                ' A numeric exception message has its fraction dropped, so "14.7" gives 14; any
                ' other message gives -999. The arrays are still copied below after a failure.
                result.fd(0, 13) = StatusFromException(ex)
            End Try

            bmsum = 0
            massum = 0
            k = -1
            ' Copies 13 entries per array, with index 12 going into column 12.
            For i6 = 0 To 12
                result.fd(0, i6) = tti(i6)
                result.fd(1, i6) = rri(i6)
                result.fd(2, i6) = snowmon(i6)
                result.fd(3, i6) = rhi(i6)
                result.fd(4, i6) = rho(i6)
            Next i6
            ' This is the alt argument, not the looked-up altitude, so an input of -999 is
            ' returned as -999.
            result.fd(1, 13) = alt
            result.fd(4, 13) = ghi(12)
            Return result
        Catch ex As Exception
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Returns 35 rows of monthly values for a plane with the given azimuth and inclination.
    ''' Columns 0 to 12 hold indices 0 to 12, and column 13 uses the same status codes as
    ''' get_meteo_garrivio_month.
    ''' </summary>
    Public Function get_meteo_lorverel_month(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal azimuth As Single, ByVal inclination As Single, ByVal codex As String, ByVal key As String) As mnd_class1.f14_35s
        ' The grid is 35 rows by 14 columns, and every cell starts at fehlwert.
        Dim result As New mnd_class1.f14_35s
        Dim j As Long, k As Long
        Dim i6 As Short
        SIndex = 0
        SName = "saturn power hour"
        timesys = 0
        SHHIF = 0
        Fix_Albedo = -999
        ' Formattyp is 5 here; the other three functions use 1.
        Formattyp = 5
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
        ' Only this function sets these three ParamX entries before the calculation.
        ParamX(32) = 1
        ParamX(34) = 1
        ParamX(38) = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        Try
            ' The plane starts flat; it is set to the requested azimuth and inclination only after
            ' the month tables are prepared.
            SetPlane(FlNeigDeg, FlAziDeg)
            result.Initialize
            For j = 0 To 34
                For k = 0 To 13
                    result.fd(j, k) = fehlwert
                Next
            Next
            datadir = datapath
            outputdir = datadir
            If (userdir = "") Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                result.fd(0, 13) = 12
                Return result
            End If
            If (Not codex = "CODEX-PLACEHOLDER-2") Then
                result.fd(0, 13) = 13
                Return result
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If (altitude <= fehlwert) Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 13) = 199
                Return result
            End If
            If (tzone >= -12) Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage 'lokal
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            ' SIndex was set to 0, so as in the first function STyp stays 5.
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If (STyp = 0) Then
                    STyp = 5
                End If
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            ' The requested plane has to be in place before calculate_x, because the calculation
            ' runs only once and the tilted rows 3 and 4 are read from its results.
            FlAziDeg = azimuth
            FlNeigDeg = inclination
            Sonne.SetPlane(FlNeigDeg, FlAziDeg)
            Dim turbidity_dum As Single
            turbidity_dum = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            set_location_params_dll()
            result.fd(0, 13) = 0
            Dim massum, bmsum As Single
            Try
                calculate_x()
            Catch ex As Exception
                result.fd(0, 13) = StatusFromException(ex)
            End Try

            bmsum = 0
            massum = 0
            k = -1
            For i6 = 0 To 12
                result.fd(0, i6) = ghi(i6)
                result.fd(1, i6) = DhMonth(i6)
                result.fd(2, i6) = BmMonth(i6)
                ' For an inclination of 0 or less, rows 3 and 4 repeat rows 0 and 1 (ghi and
                ' DhMonth). Above 0 they take gkmonth and DkMonth.
                result.fd(3, i6) = If(inclination > 0, gkmonth(i6), ghi(i6))
                result.fd(4, i6) = If(inclination > 0, DkMonth(i6), DhMonth(i6))
                result.fd(5, i6) = tti(i6)
                result.fd(6, i6) = tdi(i6)
                result.fd(7, i6) = rhi(i6)
                result.fd(8, i6) = tsi(i6)
                result.fd(9, i6) = tpsi(i6)
                result.fd(10, i6) = ffi(i6)
                result.fd(11, i6) = ddi(i6)
                result.fd(12, i6) = rri(i6)
                result.fd(13, i6) = rdi(i6)
                result.fd(14, i6) = bgi(i6)
                result.fd(15, i6) = mxmon(i6)
                result.fd(16, i6) = ghlumm(i6)
                result.fd(17, i6) = dhlumm(i6)
                result.fd(18, i6) = sdic(i6)
                result.fd(19, i6) = enthmon(i6)
                result.fd(20, i6) = irdmon(i6)
                result.fd(21, i6) = irumon(i6)
                result.fd(22, i6) = rbilmon(i6)
                result.fd(23, i6) = drrmon(i6)
                result.fd(24, i6) = snowmon(i6)
                result.fd(25, i6) = tldbi(i6)
                result.fd(26, i6) = gcsi(i6)
                result.fd(27, i6) = Gn1Month(i6)
                result.fd(28, i6) = Gn2Month(i6)
                result.fd(29, i6) = pvm(i6)
                result.fd(30, i6) = rho(i6)
                result.fd(31, i6) = ppi(i6)
                result.fd(32, i6) = Guvam(i6)
                result.fd(33, i6) = duvam(i6)
                result.fd(34, i6) = guvem(i6)
            Next i6
            ' Unlike the first function, this reports the altitude actually used, so a looked-up
            ' value replaces -999.
            result.fd(1, 13) = altitude
            ' Column 13 rows 2 to 6 carry single values kept after calculate_x; rows 7 to 34 of
            ' column 13 stay at fehlwert.
            result.fd(2, 13) = nearestGh_y1
            result.fd(3, 13) = nearestGh_y2
            result.fd(4, 13) = Gh_share_satellite


            result.fd(5, 13) = gh_quality_Ip
            result.fd(6, 13) = gh_variability
            Return result
        Catch ex As Exception
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Returns 6 rows by 8761 columns. Columns 0 to 8759 are hours of the year and column 8760
    ''' holds the status and summary values. Only rows 0 to 4 get hourly data, so the hourly cells
    ''' of row 5 stay at fehlwert.
    ''' </summary>
    Public Function get_meteo_lordatra(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, ByVal key As String) As mnd_class1.f8761_6s
        Dim result As New mnd_class1.f8761_6s
        Dim j As Long, k As Long
        Dim i6 As Short
        timesys = 0
        SHHIF = 0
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
        ' This call sits outside the Try, so an exception from it reaches the caller instead of
        ' producing a result.
        SetPlane(FlNeigDeg, FlAziDeg)

        Try
            result.Initialize
            For j = 0 To 5
                For k = 0 To 8760
                    result.fd(j, k) = fehlwert
                Next
            Next
            datadir = datapath
            outputdir = datadir
            If (userdir = "") Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                result.fd(0, 8760) = 12
                Return result
            End If
            If (Not codex = "CODEX-PLACEHOLDER-3") Then
                result.fd(0, 8760) = 13
                Return result
            End If
            ' Setting SIndex to 999 makes the SIndex > 100 test true, so STyp becomes 3 and
            ' read_wmonr_module1 runs.
            SIndex = 999
            SName = "lordatra"

            latitude = lat
            longitude = lon
            altitude = alt
            If (altitude <= fehlwert) Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 8760) = 199
                Return result
            End If
            If (tzone >= -12) Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage 'lokal
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If (STyp = 0) Then
                    STyp = 5
                End If
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            Dim turbidity_dum As Single
            turbidity_dum = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            set_location_params_dll()
            result.fd(0, 8760) = 0
            Try
                calculate_x()
            Catch ex As Exception
                result.fd(0, 8760) = StatusFromException(ex)
            End Try
            ' k starts at -1 and is increased before each write. Month 0, day 0, hour 0 therefore
            ' lands in column 0, hour 23 in column 23, and day 1, hour 0 in column 24.
            k = -1
            For i6 = 0 To 11
                dpm = DaysPerMonth(i6)
                For dofm = 0 To dpm - 1 'day of month
                    ' Months are looked up 1-based in tnr and sy, so month index i6 uses entry i6
                    ' + 1. The row tnr gives is added to the day of the month to select the row of
                    ' ta and the other tables.
                    dofy = dofm + tnr(i6 + 1, sy(i6 + 1)) 'day of year
                    For hi = 0 To 23 'hour of day
                        k = k + 1
                        result.fd(0, k) = ta(dofy, hi)
                        result.fd(1, k) = rh(dofy, hi)
                        result.fd(2, k) = tatf(dofy, hi)
                        result.fd(3, k) = mx(dofy, hi)
                        result.fd(4, k) = td(dofy, hi)
                    Next hi
                Next dofm
            Next i6
            interpolation_quality_mnd()
            ' Summary cells take index 12 of the monthly arrays: rows 1 to 5 get tti, rhi, tpsi,
            ' mxmon and tdi.
            result.fd(1, 8760) = tti(12)
            result.fd(2, 8760) = rhi(12)
            result.fd(3, 8760) = tpsi(12)
            result.fd(4, 8760) = mxmon(12)
            result.fd(5, 8760) = tdi(12)
            Return result
        Catch ex As Exception
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Same inputs and status codes as get_meteo_lordatra, but it returns only two hourly rows,
    ''' from ta and tatf.
    ''' </summary>
    Public Function get_meteo_lanletix(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, ByVal key As String) As mnd_class1.f8761_2s
        ' Returns 2 rows by 8761 columns, set up the same way as get_meteo_lordatra.
        Dim result As New mnd_class1.f8761_2s
        Dim j As Long, k As Long
        Dim i6 As Short
        timesys = 0
        SHHIF = 0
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
            result.Initialize
            For j = 0 To 1
                For k = 0 To 8760
                    result.fd(j, k) = fehlwert
                Next
            Next
            datadir = datapath
            outputdir = datadir
            If (userdir = "") Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                result.fd(0, 8760) = 12
                Return result
            End If
            If (Not codex = "CODEX-PLACEHOLDER-4") Then
                result.fd(0, 8760) = 13
                Return result
            End If
            ' As in get_meteo_lordatra, SIndex 999 leads to STyp 3 and the read_wmonr_module1
            ' call.
            SIndex = 999
            SName = "lordatra"

            latitude = lat
            longitude = lon
            altitude = alt
            If (altitude <= fehlwert) Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 8760) = 199
                Return result
            End If
            If (tzone >= -12) Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage 'lokal
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If (STyp = 0) Then
                    STyp = 5
                End If
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            Dim turbidity_dum As Single
            turbidity_dum = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            set_location_params_dll()
            result.fd(0, 8760) = 0
            Try
                calculate_x()
            Catch ex As Exception
                result.fd(0, 8760) = StatusFromException(ex)
            End Try
            ' Hour columns are counted exactly as in get_meteo_lordatra, so both hourly functions
            ' put the same hour in the same column.
            k = -1
            For i6 = 0 To 11
                dpm = DaysPerMonth(i6)
                For dofm = 0 To dpm - 1 'day of month
                    dofy = dofm + tnr(i6 + 1, sy(i6 + 1)) 'day of year
                    For hi = 0 To 23 'hour of day
                        k = k + 1
                        result.fd(0, k) = ta(dofy, hi)
                        result.fd(1, k) = tatf(dofy, hi)
                    Next hi
                Next dofm
            Next i6
            interpolation_quality_mnd()
            ' The only summary value besides the status is tti(12) in row 1; row 0 of column 8760
            ' keeps the status.
            result.fd(1, 8760) = tti(12)
            Return result
        Catch ex As Exception
            Return result
        End Try
    End Function
End Module
