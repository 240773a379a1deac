' Builds synthetic meteorological series for one location and returns them as fixed-size numeric
' tables in four resolutions: 12 rows of hourly data, 5 rows of hourly data, 5 rows of daily
' means, or 5 rows of monthly values. Each function first writes a common set of generator
' settings into module-level state, then runs the same gate of checks (database file present, code
' string, license). It then runs the shared setup routines and calculate_x, and copies the
' resulting module-level arrays into its table. Because all inputs and results travel through
' shared module state, each call resets that state itself before computing. The last column of
' every table carries a status code in row 0 and annual summary values in some other rows.
Imports System.Data.SQLite
Imports System.IO
Imports mnd_70.chain_algorithms
Imports mnd_70.globaldefinitions
Imports mnd_70.mnd_class1
Imports PVModelling.MinuteSplitter
Imports System.Security.Cryptography
Imports System.Numerics
Imports MN8.Shared

Partial Public Module mnd_module1
#Region "FUNCTIONS"
    ''' <summary>
    ''' Returns 12 rows by 8761 columns: columns 0 to 8759 are hours of the year, and column 8760
    ''' holds the status in row 0 and location or annual values in rows 1 to 11.
    ''' </summary>
    Public Function get_meteo_tortarex(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, ByVal key As String) As f8761_12s
        ' These generator settings are written before any check, so they stay in module state even
        ' when the function returns early with an error status.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "tortarex"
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
        outputdir = datapath
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        RandomSeed = randomseedx
        FlAziDeg = 0
        FlNeigDeg = 0
        ' Zero tilt and zero azimuth set a horizontal plane for the computation.
        SetPlane(FlNeigDeg, FlAziDeg)

        Dim mnd_f8761_12s As New f8761_12s

        Try
            mnd_f8761_12s.Initialize()


            ' Every cell starts at -999 so any slot not reached because of an early return or an
            ' exception reads as missing rather than as zero.
            For k As Long = 0 To 11
                For kx As Long = 0 To 8760
                    mnd_f8761_12s.fd(k, kx) = -999.0
                Next kx
            Next k

            datadir = datapath
            If userdir = "" Then userdir = datapath
            Dim mnd8_small As String = userdir & "meteonorm8_small.sqlite"
            ' Status 12 means the small SQLite database file is missing from userdir; userdir
            ' falls back to datapath only when it is empty.
            If Not File.Exists(mnd8_small) Then
                mnd_f8761_12s.fd(0, 8760) = 12
                Return mnd_f8761_12s
            End If
            ' Status 13 is returned when the caller's code string differs from the one this
            ' function expects.
            If codex <> "CODEX_PLACEHOLDER_A" Then
                mnd_f8761_12s.fd(0, 8760) = 13
                Return mnd_f8761_12s
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower is treated as unknown and replaced by a lookup from the
            ' data directory.
            If altitude <= -999.0 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            End If

            ' The license is checked against the original lat and lon arguments; a failure gives
            ' status 199.
            If Not IsLicenseValid(key, lat, lon) Then
                mnd_f8761_12s.fd(0, 8760) = 199
                Return mnd_f8761_12s
            End If
            ' A zone below -12 requests automatic calculation; only that branch assigns IZZone, so
            ' with a given zone the summary row 9 reports whatever IZZone already holds.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            ' A negative lage falls back to 0.
            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0

            End If


            SIndexProv = SIndex
            STypProv = STyp


            Monatsname_dll()

            DayNrofMonth_dll()

            Dim f As Single = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)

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

            ' With the fixed year set above, 2005 Mod 4 is 1, so every sy entry is 0 and the
            ' months total 365 days, exactly filling hour columns 0 to 8759.
            If (yearx Mod 4 = 0 And yearx <> 2100) Then
                For i = 0 To 13 : sy(i) = 1 : Next
            Else
                For i = 0 To 13 : sy(i) = 0 : Next
            End If

            set_location_params_dll()

            ' The status is set to 0 just before calculate_x, so a run without an exception
            ' reports 0.
            mnd_f8761_12s.fd(0, 8760) = 0
            Try
                calculate_x()
            Catch ex As Exception
                ' A failure in calculate_x is reported through its message text, which is
                ' converted to a number and truncated to become the status. The hourly loop below
                ' still runs afterwards. A message that is not numeric leaves -999 as the status.
                mnd_f8761_12s.fd(0, 8760) = StatusFromException(ex)
            End Try

            ' ii starts at -1 and is incremented before each write, so the first hour lands in
            ' column 0 and the last in 8759.
            Dim ii As Long = -1
            For mn As Short = 0 To 11
                dpm = DaysPerMonth(mn)
                For dofm = 0 To dpm - 1
                    ' The day of year is the day within the month plus that month's starting
                    ' offset from tnr, whose second index selects the leap or non-leap table via
                    ' sy.
                    dofy = dofm + tnr(mn + 1, sy(mn + 1))
                    ' SetDay is called for each day before that day's hourly values are read.
                    SetDay(dofy)
                    For hi = 0 To 23
                        ii = ii + 1
                        mnd_f8761_12s.fd(0, ii) = Gh(dofy, hi)
                        mnd_f8761_12s.fd(1, ii) = ta(dofy, hi)
                        mnd_f8761_12s.fd(2, ii) = ff(dofy, hi)
                        mnd_f8761_12s.fd(3, ii) = ppt(dofy, hi)
                        mnd_f8761_12s.fd(4, ii) = Bm(dofy, hi)
                        mnd_f8761_12s.fd(5, ii) = td(dofy, hi)
                        mnd_f8761_12s.fd(6, ii) = snta(dofy, hi)
                        mnd_f8761_12s.fd(7, ii) = dd(dofy, hi)
                        mnd_f8761_12s.fd(8, ii) = dh(dofy, hi)
                        mnd_f8761_12s.fd(9, ii) = rh(dofy, hi)
                        mnd_f8761_12s.fd(10, ii) = tl_daily(dofy)
                        mnd_f8761_12s.fd(11, ii) = Gcs(dofy, hi)
                    Next
                Next
            Next

            ' Index 12 of the monthly arrays is used here as the annual value, while row 0 of this
            ' column keeps the status.
            mnd_f8761_12s.fd(1, 8760) = altitude
            mnd_f8761_12s.fd(2, 8760) = ghi(12)
            mnd_f8761_12s.fd(3, 8760) = tti(12)
            mnd_f8761_12s.fd(4, 8760) = ffi(12)
            mnd_f8761_12s.fd(5, 8760) = rri(12)
            mnd_f8761_12s.fd(6, 8760) = BmMonth(12)
            mnd_f8761_12s.fd(7, 8760) = tdi(12)
            mnd_f8761_12s.fd(8, 8760) = snowmon(12)
            mnd_f8761_12s.fd(9, 8760) = IZZone
            mnd_f8761_12s.fd(10, 8760) = DhMonth(12)
            mnd_f8761_12s.fd(11, 8760) = tldbi(12)

            Return mnd_f8761_12s

        Catch ex As Exception
            ' Any exception outside calculate_x returns the table as filled so far; the status
            ' cell then holds whatever was last written to it, 0 if the failure came after the
            ' reset.
            Return mnd_f8761_12s

        End Try


    End Function

    ''' <summary>
    ''' Same pipeline as get_meteo_tortarex but returns 5 hourly rows, in the order ta, rh, ff, Gh,
    ''' dh, with status and two annual values in column 8760.
    ''' </summary>
    Public Function get_meteo_norvario_h(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String,
                                      ByVal key As String) As f8761_5s
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "tortarex"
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
        outputdir = datapath
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        RandomSeed = randomseedx
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)

        Dim mnd_f8761_5s As New f8761_5s

        Try
            mnd_f8761_5s.Initialize()


            For k As Long = 0 To 4
                For kx As Long = 0 To 8760
                    mnd_f8761_5s.fd(k, kx) = -999.0
                Next kx
            Next k

            datadir = datapath
            If userdir = "" Then userdir = datapath
            Dim mnd8_small As String = userdir & "meteonorm8_small.sqlite"
            If Not File.Exists(mnd8_small) Then
                mnd_f8761_5s.fd(0, 8760) = 12
                Return mnd_f8761_5s
            End If
            ' This function expects a different code string than the 12-row version; a mismatch
            ' again gives status 13.
            If codex <> "CODEX_PLACEHOLDER_B" Then
                mnd_f8761_5s.fd(0, 8760) = 13
                Return mnd_f8761_5s
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999.0 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            End If

            If Not IsLicenseValid(key, lat, lon) Then
                mnd_f8761_5s.fd(0, 8760) = 199
                Return mnd_f8761_5s
            End If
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


            SIndexProv = SIndex
            STypProv = STyp


            Monatsname_dll()

            DayNrofMonth_dll()

            Dim f As Single = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)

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

            If (yearx Mod 4 = 0 And yearx <> 2100) Then
                For i = 0 To 13 : sy(i) = 1 : Next
            Else
                For i = 0 To 13 : sy(i) = 0 : Next
            End If

            set_location_params_dll()
            mnd_f8761_5s.fd(0, 8760) = 0
            Try
                calculate_x()
            Catch ex As Exception
                mnd_f8761_5s.fd(0, 8760) = StatusFromException(ex)
            End Try

            Dim ii As Long = -1
            For mn As Short = 0 To 11
                dpm = DaysPerMonth(mn)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mn + 1, sy(mn + 1))
                    SetDay(dofy)
                    For hi = 0 To 23
                        ii = ii + 1
                        ' Row order differs from the 12-row table: temperature is row 0 here and
                        ' Gh moves to row 3.
                        mnd_f8761_5s.fd(0, ii) = ta(dofy, hi)
                        mnd_f8761_5s.fd(1, ii) = rh(dofy, hi)
                        mnd_f8761_5s.fd(2, ii) = ff(dofy, hi)
                        mnd_f8761_5s.fd(3, ii) = Gh(dofy, hi)
                        mnd_f8761_5s.fd(4, ii) = dh(dofy, hi)
                    Next
                Next
            Next
            ' Only rows 1 and 2 of the last column receive annual values; rows 3 and 4 stay at
            ' -999.
            mnd_f8761_5s.fd(1, 8760) = ghi(12)
            mnd_f8761_5s.fd(2, 8760) = tti(12)

            Return mnd_f8761_5s

        Catch ex As Exception
            Return mnd_f8761_5s

        End Try


    End Function

    ''' <summary>
    ''' Returns 5 rows by 366 columns of daily means: columns 0 to 364 are days, column 365 holds
    ''' the status in row 0 and annual values in rows 1 and 2.
    ''' </summary>
    Public Function get_meteo_norvario_d(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, ByVal key As String) As f366_5s
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "tortarex"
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
        outputdir = datapath
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        RandomSeed = randomseedx
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)

        Dim mnd_f366_5s As New f366_5s
        ' These sums are reset at the start of each day and turned into daily means after its 24
        ' hours.
        Dim tdsum As Single, tsum, ffsum, ghsum, dhsum As Single
        Dim lcx As Long
        Try
            mnd_f366_5s.Initialize()

            For k As Long = 0 To 4
                For kx As Long = 0 To 365
                    mnd_f366_5s.fd(k, kx) = -999.0
                Next kx
            Next k

            datadir = datapath
            If userdir = "" Then userdir = datapath
            Dim mnd8_small As String = userdir & "meteonorm8_small.sqlite"
            If Not File.Exists(mnd8_small) Then
                mnd_f366_5s.fd(0, 365) = 12
                Return mnd_f366_5s
            End If
            If codex <> "CODEX_PLACEHOLDER_B" Then
                mnd_f366_5s.fd(0, 365) = 13
                Return mnd_f366_5s
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999.0 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            End If

            If Not IsLicenseValid(key, lat, lon) Then
                mnd_f366_5s.fd(0, 365) = 199
                Return mnd_f366_5s
            End If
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


            SIndexProv = SIndex
            STypProv = STyp


            Monatsname_dll()

            DayNrofMonth_dll()

            Dim f As Single = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)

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

            If (yearx Mod 4 = 0 And yearx <> 2100) Then
                For i = 0 To 13 : sy(i) = 1 : Next
            Else
                For i = 0 To 13 : sy(i) = 0 : Next
            End If

            set_location_params_dll()
            mnd_f366_5s.fd(0, 365) = 0
            Try
                calculate_x()
            Catch ex As Exception
                mnd_f366_5s.fd(0, 365) = StatusFromException(ex)
            End Try

            ' lcx counts days from 0, so with 365 days the last daily column is 364 and column 365
            ' stays free for the status.
            lcx = -1
            For mn As Short = 0 To 11
                dpm = DaysPerMonth(mn)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mn + 1, sy(mn + 1))
                    tdsum = 0
                    tsum = 0
                    ghsum = 0
                    dhsum = 0
                    ffsum = 0
                    lcx = lcx + 1
                    For hi = 0 To 23
                        ' Unlike the hourly functions, no SetDay call is made here; the hourly
                        ' arrays are read directly by day of year.
                        tsum = tsum + ta(dofy, hi)
                        tdsum = tdsum + td(dofy, hi)
                        ffsum = ffsum + ff(dofy, hi)
                        ghsum = ghsum + Gh(dofy, hi)
                        dhsum = dhsum + dh(dofy, hi)
                    Next
                    ' Each mean is the 24-hour sum divided by 24; for example hourly temperatures
                    ' summing to 240 give 10.
                    mnd_f366_5s.fd(0, lcx) = tsum / 24.0
                    tdsum = tdsum / 24.0
                    ' The mean dew point is capped at the mean temperature, so rhcalc never
                    ' receives a dew point above the air temperature.
                    If tdsum > mnd_f366_5s.fd(0, lcx) Then tdsum = mnd_f366_5s.fd(0, lcx)
                    ' Row 1 is relative humidity recomputed from the daily mean dew point and
                    ' temperature, not an average of the hourly rh values.
                    mnd_f366_5s.fd(1, lcx) = rhcalc(tdsum, mnd_f366_5s.fd(0, lcx))
                    mnd_f366_5s.fd(2, lcx) = ffsum / 24.0
                    mnd_f366_5s.fd(3, lcx) = ghsum / 24.0
                    mnd_f366_5s.fd(4, lcx) = dhsum / 24.0
                Next
            Next

            mnd_f366_5s.fd(1, 365) = ghi(12)
            mnd_f366_5s.fd(2, 365) = tti(12)

            Return mnd_f366_5s

        Catch ex As Exception
            Return mnd_f366_5s

        End Try


    End Function

    ''' <summary>
    ''' Returns 5 rows by 14 columns: columns 0 to 11 are months, column 12 is never written and
    ''' stays -999, and column 13 holds the status in row 0 and annual values in rows 1 and 2.
    ''' </summary>
    Public Function get_meteo_norvario_m(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String,
                                      ByVal key As String) As f14_5s
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "tortarex"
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
        outputdir = datapath
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        RandomSeed = randomseedx
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)

        Dim mnd_f14_5s As New f14_5s

        Try
            mnd_f14_5s.Initialize()


            For k As Long = 0 To 4
                For kx As Long = 0 To 13
                    mnd_f14_5s.fd(k, kx) = -999.0
                Next kx
            Next k

            datadir = datapath
            If userdir = "" Then userdir = datapath
            Dim mnd8_small As String = userdir & "meteonorm8_small.sqlite"
            If Not File.Exists(mnd8_small) Then
                mnd_f14_5s.fd(0, 13) = 12
                Return mnd_f14_5s
            End If
            If codex <> "CODEX_PLACEHOLDER_B" Then
                mnd_f14_5s.fd(0, 13) = 13
                Return mnd_f14_5s
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999.0 Then
                altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            End If

            If Not IsLicenseValid(key, lat, lon) Then
                mnd_f14_5s.fd(0, 13) = 199
                Return mnd_f14_5s
            End If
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


            SIndexProv = SIndex
            STypProv = STyp


            Monatsname_dll()

            DayNrofMonth_dll()

            Dim f As Single = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)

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

            If (yearx Mod 4 = 0 And yearx <> 2100) Then
                For i = 0 To 13 : sy(i) = 1 : Next
            Else
                For i = 0 To 13 : sy(i) = 0 : Next
            End If

            set_location_params_dll()

            mnd_f14_5s.fd(0, 13) = 0
            Try
                calculate_x()
            Catch ex As Exception
                mnd_f14_5s.fd(0, 13) = StatusFromException(ex)
            End Try

            Dim ii As Long = -1
            For mn As Short = 0 To 11
                ' ii equals mn on every pass, so month January lands in column 0 and December in
                ' column 11.
                ii = ii + 1
                mnd_f14_5s.fd(0, ii) = tti(mn)
                ' Relative humidity here comes directly from the monthly rhi array rather than
                ' being derived from dew point as in the daily function.
                mnd_f14_5s.fd(1, ii) = rhi(mn)
                mnd_f14_5s.fd(2, ii) = ffi(mn)
                mnd_f14_5s.fd(3, ii) = ghi(mn)
                mnd_f14_5s.fd(4, ii) = DhMonth(mn)
            Next
            ' Index 12 of ghi and tti supplies the annual radiation and temperature values,
            ' written beside the status in column 13.
            mnd_f14_5s.fd(1, 13) = ghi(12)
            mnd_f14_5s.fd(2, 13) = tti(12)

            Return mnd_f14_5s

        Catch ex As Exception
            Return mnd_f14_5s

        End Try


    End Function

#End Region
End Module
