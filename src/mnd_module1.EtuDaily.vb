' Builds a daily climate table for one location and returns it in a 16-row by 367-column
' structure. It writes fixed settings and the caller's parameters into shared module state, then
' checks the data file, the codex string and the licence. It then calls calculate_x, calc_normtemp
' and calc_hs_mean in that order. Their hourly arrays are reduced to one column per day, mostly as
' 24-hour means. Column 365 holds the period years. Column 366 holds a status code in row 0 and
' index-12 monthly-array values in other rows.
Partial Public Module mnd_module1

    Public Function get_meteo_etu_d(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, outpath As String, horname As String, period_TTX As Short, period_GHX As Short, Ta_WiMoX As Short, Ta_SoMoX As Short, Gh_WiMoX As Short, Gh_SoMoX As Short, Ta_extrX As Short, gh_extrX As Short, Ta_yearX As Short, Gh_yearX As Short, randomseedX As Short, codex As String, key As String) As mnd_class1.f367_16s
        ' These fixed settings overwrite shared module state on every call, so a call never keeps
        ' settings from an earlier call.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "hott"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 13
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        option_tmy3 = False
        Dim result As mnd_class1.f367_16s
        Try
            result.Initialize()
            Dim row As Long = 0
            Dim col As Long
            For row = 0 To 15
                For col = 0 To 366
                    ' Every cell starts at -999, so any cell not written later stays -999, for
                    ' example row 4 of the daily columns and row 13 of column 366.
                    result.fd(row, col) = -999
                Next
            Next
            datadir = datapath
            outputdir = outpath
            ' userdir is filled only when empty, so a value already in shared state takes
            ' precedence over datapath.
            If userdir = "" Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                ' Status codes in fd(0,366): 12 means the database file is absent, 13 means the
                ' codex check failed, 199 means the licence check failed, 0 means success, and
                ' -999 means an unexpected error.
                result.fd(0, 366) = 12
                Return result
            End If
            If codex <> "00000000-0000-0000-0000-000000000000" Then
                result.fd(0, 366) = 13
                Return result
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or below acts as a request to look the altitude up from the data
            ' directory.
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            ' A time zone below -12 is treated as unset and is calculated from the coordinates
            ' instead.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            If Not IsLicenseValid(key, lat, lon) Then
                result.fd(0, 366) = 199
                Return result
            End If
            SIndexProv = SIndex
            STypProv = STyp
            RandomSeed = randomseedX
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            FlAziDeg = 0
            FlNeigDeg = 0
            Sonne.SetPlane(FlNeigDeg, FlAziDeg)
            Dim field As Long
            Dim month As Short
            Dim turbidityValue As Single = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            ' Each period flag outside 0..1 falls back to 1.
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
            ' With flag 0 the temperature period is 1961–1990; any other value gives 2000–2009.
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
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            ' yearx is fixed at 2005 above. 2005 Mod 4 = 1, so every sy entry becomes 0.
            If yearx Mod 4 = 0 And Not yearx = 2100 Then
                For row = 0 To 13
                    sy(row) = 1
                Next
            Else
                For row = 0 To 13
                    sy(row) = 0
                Next
            End If
            InterPolation.set_location_params_dll()
            Dim dewSum, windSin, windCos As Single
            Dim hourIndex As Short
            ' An empty name or "-999" leaves the horizon untouched, "auto" computes one, and any
            ' other name is read as a file under the output directory.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    horizont.calc_horizonline()
                ElseIf horname <> "-999" Then
                    horizont.HoriChoose(outputdir & horname)
                End If
            End If
            ' The status is set to 0 before the main calculation, so the outer handler can tell
            ' whether a code was already recorded.
            result.fd(0, 366) = 0
            Try
                Chain_algorithms.calculate_x()
            Catch calcEx As Exception
                ' The exception message text is converted to a number and kept as the status;
                ' daily aggregation still runs afterwards.
                result.fd(0, 366) = Fix(calcEx.Message)
            End Try
            Chain_algorithms.calc_normtemp()
            Chain_algorithms.calc_hs_mean()
            col = -1
            hourIndex = -1
            For month = 0 To 11
                dpm = Sonne.DaysPerMonth(month)
                For dofm = 0 To dpm - 1
                    ' The day index is the day within the month plus an offset looked up by month
                    ' and the sy flag.
                    dofy = dofm + tnr(month + 1, sy(month + 1))
                    dewSum = 0
                    windCos = 0
                    windSin = 0
                    col += 1
                    For hi = 0 To 23
                        For field = 0 To 14
                            ' Rows 0–14 are cleared before summing; row 15 is assigned directly
                            ' after the hour loop.
                            result.fd(field, col) = 0
                        Next
                    Next
                    For hi = 0 To 23
                        ' hourIndex runs on across the whole year without resetting. The first
                        ' hour of the first day is 0, and with 365 days the last hour is 8759.
                        hourIndex += 1
                        result.fd(0, col) += bew(dofy, hi)
                        ' Wind direction is averaged as a speed-weighted vector; DGTORD
                        ' converts degrees to radians.
                        windSin = windSin + ff(dofy, hi) * System.Math.Sin(dd(dofy, hi) * DGTORD)
                        windCos = windCos + ff(dofy, hi) * System.Math.Cos(dd(dofy, hi) * DGTORD)
                        result.fd(2, col) += ff(dofy, hi)
                        result.fd(3, col) += ff(dofy, hi) * 0.97
                        result.fd(5, col) += ppt(dofy, hi)
                        result.fd(6, col) += prs(dofy, hi)
                        result.fd(7, col) += ta(dofy, hi)
                        dewSum += td(dofy, hi)
                        result.fd(9, col) += bkz(dofy, hi)
                        If SHF Then
                            result.fd(10, col) += Dkh(dofy, hi)
                        Else
                            result.fd(10, col) += dh(dofy, hi)
                        End If
                        result.fd(11, col) += ghlum(dofy, hi)
                        result.fd(12, col) += iru(dofy, hi)
                        result.fd(13, col) += ird(dofy, hi)
                        result.fd(14, col) += snt(hourIndex)
                    Next
                    result.fd(0, col) /= 24
                    result.fd(2, col) /= 24
                    ' RDTODG converts radians to degrees. For example, wind only from 90°
                    ' gives windCos = 0 and a result of 90. North is reported as 360, leaving 0
                    ' for calm.
                    If windSin > 0 Then
                        result.fd(1, col) = 90 - RDTODG * System.Math.Atan(windCos / windSin)
                    ElseIf windSin < 0 Then
                        result.fd(1, col) = 270 - RDTODG * System.Math.Atan(windCos / windSin)
                    ElseIf windCos > 0 Then
                        result.fd(1, col) = 360
                    ElseIf windCos < 0 Then
                        result.fd(1, col) = 180
                    ElseIf result.fd(2, col) = 0 Then
                        result.fd(1, col) = 0
                    End If
                    ' Rows 3 and 6–14 also become 24-hour means. Row 5 is divided by 1, so it
                    ' stays the day's sum.
                    result.fd(3, col) /= 24
                    result.fd(4, col) = -999
                    result.fd(5, col) /= 1
                    result.fd(6, col) /= 24
                    result.fd(7, col) /= 24
                    dewSum /= 24
                    ' Row 8 is derived from the day's mean of the td values and the already
                    ' averaged row 7.
                    result.fd(8, col) = rhcalc(dewSum, result.fd(7, col))
                    result.fd(9, col) /= 24
                    result.fd(10, col) /= 24
                    result.fd(11, col) /= 24
                    result.fd(12, col) /= 24
                    result.fd(13, col) /= 24
                    result.fd(14, col) /= 24
                    result.fd(15, col) = hs_meanD(dofy)
                Next
            Next
            ' The temperature years follow the temperature period flag; the radiation years are
            ' the radiation period actually used.
            If Period_Adaption = 0 Then
                ' Both branches write the same radiation years, so only rows 0 and 1 depend on the
                ' flag.
                result.fd(0, 365) = 1961
                result.fd(1, 365) = 1990
                result.fd(2, 365) = beginnPG
                result.fd(3, 365) = endPG
            Else
                result.fd(0, 365) = 2000
                result.fd(1, 365) = 2009
                result.fd(2, 365) = beginnPG
                result.fd(3, 365) = endPG
            End If
            ' Rows 1–12 of column 366 take element 12 of the monthly arrays; row 13 stays -999.
            result.fd(1, 366) = bgi(12)
            result.fd(2, 366) = ddi(12)
            result.fd(3, 366) = ffi(12)
            result.fd(4, 366) = ppi(12)
            result.fd(5, 366) = rri(12)
            result.fd(6, 366) = tti(12)
            result.fd(7, 366) = rhi(12)
            result.fd(8, 366) = bkmonth(12)
            If SHF Then
                result.fd(9, 366) = dhhmonth(12)
            Else
                result.fd(9, 366) = DhMonth(12)
            End If
            result.fd(10, 366) = ghlumm(12)
            result.fd(11, 366) = irumon(12)
            result.fd(12, 366) = irdmon(12)
            ' Visual Basic converts True to -1 and False to 0 when storing the flag numerically.
            result.fd(14, 366) = SHF
            result.fd(15, 366) = tt_din
            Return result
        Catch ex As Exception
            ' A status code already recorded, such as one set from the calculation error, is kept;
            ' only a status still at 0 becomes -999.
            If result.fd(0, 366) = 0 Then result.fd(0, 366) = -999
            Return result
        End Try
    End Function

End Module
