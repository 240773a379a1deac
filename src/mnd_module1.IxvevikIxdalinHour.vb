' Two entry points each produce one year of values for a single location, in a fixed-size array
' whose first index selects a quantity and whose second selects the time step:
' get_meteo_ixvevik_min uses 10-minute steps and get_meteo_ixdalin_h uses hourly steps. Each
' writes module-level settings and location values, checks for the SQLite file, the client code
' and the key, then runs Chain_algorithms.calculate_x. It then copies results out of shared
' arrays, so the order of setting, calculating and copying must hold. Cell 0 of the last row
' carries a status code, and every other cell starts at -999 until it is written.
Imports MN8.Shared

Partial Public Module mnd_module1
    ''' <summary>
    ''' Sentinel inputs are replaced inside: an alt of -999 or less is looked up, a tzone below -12
    ''' is computed, and a negative lage or randomseedx becomes 0. The result uses rows 0 to 10 per
    ''' 10-minute step and row 11 for status and summary values.
    ''' </summary>
    Public Function get_meteo_ixvevik_min(ByVal lat As Single,
                                       ByVal lon As Single,
                                       ByVal alt As Single,
                                       ByVal tzone As Single,
                                       ByVal lage As Int16,
                                       ByVal randomseedx As Int16,
                                       ByVal azimuth As Single,
                                       ByVal inclination As Single,
                                       ByVal datapath As String,
                                       ByVal Minutemodel As Int16,
                                       ByVal codex As String,
                                       ByVal key As String) As f52560_12s

        ' These are shared module-level values, and every call rewrites them before the
        ' calculation reads them, so no setting carries over from an earlier call.
        timesys = 0
        SHHIF = False
        Sindex = 0
        sname = "renvinia"
        fix_Albedo = -999
        stYp = 5
        Formattyp = 98
        TL_varied = True
        Tilt_Model = 0
        Diffuse_Model = 0
        tempvariante = 0
        Yearx = 2005
        IZRMProv = -30
        Gen_Variante = 1

        ' A Minutemodel of 0 sets Gen_Variante to 7, which later selects mngen.ktmin_gen3. Any
        ' other value sets it to 1, which selects mngen.ktmin_gen2.
        If Minutemodel = 0 Then
            Gen_Variante = 7
        Else
            Gen_Variante = 1
        End If

        outputdir = Datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1

        Dim outpar, x As f52560_12s
        x = New f52560_12s

        Try

            x.Initialize()

            Dim i, j As Int64
            ' Prefilling every cell with -999 means an early return leaves all data cells at -999
            ' and the status cell reads -999 unless a code is written over it.
            For i = 0 To 11
                For j = 0 To 52559
                    x.fd(i, j) = -999
                Next
            Next

            Datadir = datapath
            ' userdir is only filled while it is empty, so the first non-empty datapath stays as
            ' userdir for later calls.
            If userdir = "" Then userdir = datapath

            If randomseedx >= 0 Then
                RandomSeed = randomseedx
            Else
                RandomSeed = 0
            End If

            ' Status 12 is returned before any location value is set.
            If Not System.IO.File.Exists(userdir + "meteonorm8_small.sqlite") Then
                x.fd(11, 0) = 12
                outpar = x
                Return outpar
            End If

            ' Status 13 is returned when the client code does not match the expected text.
            If Not codex = "CLIENT-CODE-PLACEHOLDER-1" Then
                x.fd(11, 0) = 13
                outpar = x
                Return outpar
            End If

            Latitude = lat
            Longitude = lon
            Altitude = alt

            If (Altitude <= -999) Then Altitude = Turbidity.Get_Altitude(Latitude, Longitude, Datadir)

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(Datadir, Latitude, Longitude)
                IZzoneProv = IZZone
            End If

            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If

            ' The key is checked against the raw lat and lon only after the location globals and
            ' time zone are already set. A failed check returns status 199.
            If Not IsLicenseValid(key, lat, lon) Then
                x.fd(11, 0) = 199
                outpar = x
                Return outpar
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()

            FlAziDeg = azimuth
            FlNeigDeg = inclination

            ' The plane must be set before the calculation runs, because rows 2 and 3 below depend
            ' on FlNeigDeg.
            Sonne.SetPlane(FlNeigDeg, FlAziDeg)

            Dim mi As Int64
            Dim m As Int16

            Dim tlxs As Single

            tlxs = Turbidity.TLxx_scs(Datadir, 12, Latitude, Longitude, Altitude)

            'statistics:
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
            ' For Yearx 2005, 2005 Mod 4 is 1, so every sy entry is 0. That value picks the tnr
            ' column used to turn a day of the month into a day of the year.
            If ((Yearx Mod 4 = 0) And Not (Yearx = 2100)) Then
                For j = 0 To 13
                    sy(j) = 1
                Next
            Else
                For j = 0 To 13
                    sy(j) = 0
                Next
            End If

            InterPolation.set_location_params_dll()

            ' Setting the status to 0 just before the calculation lets the outer handler tell a
            ' failure from a result that was already reported.
            x.fd(11, 0) = 0

            Try
                Chain_algorithms.calculate_x()
                If Gen_Variante = 7 Then
                    mngen.ktmin_gen3()
                ElseIf Gen_Variante = 11 Then
                    mngen.ktmin_gen5()
                Else
                    mngen.ktmin_gen2()
                End If
                mngen.diffuse_dirint()

            Catch ex As Exception
                ' The exception message is converted to a number with Fix and stored as the
                ' status. A message that is not numeric makes the conversion throw, and the outer
                ' handler then returns x with the status -999.
                x.fd(11, 0) = Fix(ex.Message)
            End Try

            Dim Ghm, Dkm, Gkm, Dhm As Single
            Dim ta_prev, ff_prev, ta_next, ff_next, tam, ffm As Single
            Ghm = 0 : Dkm = 0 : Gkm = 0 : Dhm = 0
            Dim ii As Int64 = -1
            Dim mind, monp, stdp, dom, doy As Int16
            For m = 0 To 11
                dpm = Sonne.DaysPerMonth(m)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For hi = 0 To 23
                        ' The hours before and after the current one are fetched across day
                        ' boundaries. On the first and last day of the year the current hour
                        ' stands in for the missing neighbour.
                        If hi < 23 Then
                            ta_next = ta(dofy, hi + 1)
                            ff_next = ff(dofy, hi + 1)
                        Else
                            If dofy < 364 Then
                                ta_next = ta(dofy + 1, 0)
                                ff_next = ff(dofy + 1, 0)
                            Else
                                ta_next = ta(dofy, hi)
                                ff_next = ff(dofy, hi)
                            End If
                        End If
                        If hi > 0 Then
                            ta_prev = ta(dofy, hi - 1)
                            ff_prev = ff(dofy, hi - 1)
                        Else
                            If dofy > 0 Then
                                ta_prev = ta(dofy - 1, 23)
                                ff_prev = ff(dofy - 1, 23)
                            Else
                                ta_prev = ta(dofy, hi)
                                ff_prev = ff(dofy, hi)
                            End If
                        End If

                        ' Four running sums collect one minute at a time. Every tenth minute (mi =
                        ' 9, 19, ..., 59) each sum is divided by 10 to give the block mean,
                        ' written out, then reset.
                        For mi = 0 To 59
                            Ghm += ghmi(dofy, hi * 60 + mi)
                            Dhm += dhmi(dofy, hi * 60 + mi)
                            Gkm += gkmi(dofy, hi * 60 + mi)
                            Dkm += dkmi(dofy, hi * 60 + mi)

                            If (mi + 1) Mod 10 = 0 Then
                                Ghm /= 10
                                Dhm /= 10
                                Gkm /= 10
                                Dkm /= 10
                                ' The stamp marks the end of the block. At mi = 9 with hi = 5 it
                                ' writes hour 6 and minute 10. At mi = 59 it rolls to the next
                                ' hour with minute -1, so hi = 5 writes hour 7 and minute 0. Hour
                                ' 24 rolls to the next day, and the end of a month rolls to the
                                ' next month.
                                If mi = 59 Then
                                    mind = -1
                                    stdp = hi + 1
                                    If stdp = 24 Then
                                        doy = dofy + 1
                                        dom = dofm + 1
                                        stdp = 0
                                        If dom > dpm - 1 Then
                                            dom = 0
                                            monp = m + 1
                                            ' At the end of the last month no roll to a following
                                            ' year happens. The stamp stays on the last day with
                                            ' mind 59, so it is written as hour 24 and minute 60.
                                            If monp > 11 Then
                                                mind = 59
                                                monp = m
                                                stdp = hi
                                                dom = dofm
                                                doy = dofy
                                            End If
                                        End If
                                    End If
                                Else
                                    mind = mi
                                    monp = m
                                    stdp = hi
                                    dom = dofm
                                    doy = dofy
                                End If

                                ' ta and ff are interpolated linearly, with each hourly value
                                ' treated as sitting at minute 30. For example, mi = 9 gives a
                                ' factor of (9-30)/60 = -0.35 towards the previous hour, and mi =
                                ' 59 gives 29/60, about 0.48, towards the next hour.
                                If (mi >= 30) Then
                                    tam = ((mi - 30) / 60) * (ta_next - ta(dofy, hi)) + ta(dofy, hi)
                                    ffm = ((mi - 30) / 60) * (ff_next - ff(dofy, hi)) + ff(dofy, hi)
                                Else
                                    tam = ((mi - 30) / 60) * (ta(dofy, hi) - ta_prev) + ta(dofy, hi)
                                    ffm = ((mi - 30) / 60) * (ff(dofy, hi) - ff_prev) + ff(dofy, hi)
                                End If

                                ii += 1
                                x.fd(0, ii) = Ghm
                                x.fd(1, ii) = Dhm
                                ' With no positive tilt, rows 2 and 3 repeat the horizontal values
                                ' instead of the gkmi and dkmi sums.
                                If (FlNeigDeg > 0) Then
                                    x.fd(2, ii) = Gkm
                                    x.fd(3, ii) = Dkm
                                Else
                                    x.fd(2, ii) = Ghm
                                    x.fd(3, ii) = Dhm
                                End If
                                x.fd(4, ii) = ffm
                                x.fd(5, ii) = tam
                                ' The month, day, hour and minute columns are stored 1-based by
                                ' adding 1 to the 0-based counters.
                                x.fd(6, ii) = Yearx
                                x.fd(7, ii) = monp + 1
                                x.fd(8, ii) = dom + 1
                                x.fd(9, ii) = stdp + 1
                                x.fd(10, ii) = mind + 1

                                Ghm = 0
                                Dhm = 0
                                Gkm = 0
                                Dkm = 0
                            End If
                        Next
                    Next
                Next
            Next

            ' Row 11 columns 1 to 7 hold the altitude actually used and element 12 of several
            ' shared arrays. Columns 5 and 6 follow the same tilt rule as rows 2 and 3.
            x.fd(11, 1) = Altitude
            x.fd(11, 2) = tti(12)
            x.fd(11, 3) = ghi(12)
            x.fd(11, 4) = Dhmonth(12)

            If (FlNeigDeg > 0) Then
                x.fd(11, 5) = gkmonth(12)
                x.fd(11, 6) = Dkmonth(12)
            Else
                x.fd(11, 5) = ghi(12)
                x.fd(11, 6) = Dhmonth(12)
            End If
            x.fd(11, 7) = ffi(12)

            outpar = x
            Return outpar

        Catch ex As Exception
            ' A status that is already non-zero is kept. Only a failure after the calculation
            ' stage, while the status is still 0, is turned into -999.
            If x.fd IsNot Nothing AndAlso x.fd(11, 0) = 0 Then x.fd(11, 0) = -999
            outpar = x
            Return outpar
        End Try

    End Function
    ''' <summary>
    ''' The hourly variant always works on a horizontal plane with seed 0. Rows 0 to 12 hold one
    ''' value per hour, and row 13 holds the status, altitude, summary and quality values.
    ''' </summary>
    Public Function get_meteo_ixdalin_h(ByVal lat As Single,
                                       ByVal lon As Single,
                                       ByVal alt As Single,
                                       ByVal tzone As Single,
                                       ByVal lage As Int16,
                                       ByVal datapath As String,
                                       ByVal codex As String,
                                       ByVal key As String) As f8760_14s


        timesys = 0
        SHHIF = False
        Sindex = 0
        sname = "ixdalin"
        fix_Albedo = -999
        stYp = 5
        Formattyp = 1
        TL_varied = True
        Tilt_Model = 0
        Diffuse_Model = 0
        tempvariante = 0
        Yearx = 2005
        IZRMProv = -30
        Gen_Variante = 1

        outputdir = Datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1

        RandomSeed = 0
        FlAziDeg = 0
        FlNeigDeg = 0

        ' This runs outside the Try block, so an exception here reaches the caller instead of
        ' being turned into a status.
        Sonne.SetPlane(FlNeigDeg, FlAziDeg)

        Dim outpar, x As f8760_14s
        x = New f8760_14s

        Try

            x.Initialize()

            Dim i, j As Int64
            For i = 0 To 13
                For j = 0 To 8759
                    ' 14 rows by 8760 hours are prefilled with -999, so unwritten cells and the
                    ' status default to that value.
                    x.fd(i, j) = -999
                Next
            Next

            Datadir = datapath
            If userdir = "" Then userdir = datapath

            If Not System.IO.File.Exists(userdir + "meteonorm8_small.sqlite") Then
                x.fd(13, 0) = 12
                outpar = x
                Return outpar
            End If

            If Not codex = "CLIENT-CODE-PLACEHOLDER-2" Then
                x.fd(13, 0) = 13
                outpar = x
                Return outpar
            End If

            Latitude = lat
            Longitude = lon
            Altitude = alt

            If (Altitude <= -999) Then Altitude = Turbidity.Get_Altitude(Latitude, Longitude, Datadir)

            ' Here the key is checked before the time zone is set, which is the reverse of the
            ' order in the 10-minute variant.
            If Not IsLicenseValid(key, lat, lon) Then
                x.fd(13, 0) = 199
                outpar = x
                Return outpar
            End If

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(Datadir, Latitude, Longitude)
                IZzoneProv = IZZone
            End If

            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()

            Dim m As Int16
            Dim tlxs As Single

            tlxs = Turbidity.TLxx_scs(Datadir, 12, Latitude, Longitude, Altitude)

            'statistics:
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
            If ((Yearx Mod 4 = 0) And Not (Yearx = 2100)) Then
                For j = 0 To 13
                    sy(j) = 1
                Next
            Else
                For j = 0 To 13
                    sy(j) = 0
                Next
            End If

            InterPolation.set_location_params_dll()

            x.fd(13, 0) = 0
            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                ' The existing rule applies here as well: a non-numeric message makes Fix throw,
                ' and the outer handler then gives -999.
                x.fd(13, 0) = Fix(ex.Message)
            End Try

            Dim ii As Int64 = -1

            ' ii starts at -1 and rises once per hour, so the first hour lands in column 0.
            For m = 0 To 11
                dpm = Sonne.DaysPerMonth(m)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    ' SetDay must come before the SetHour calls for that day, because Azs and hs
                    ' are read right after SetHour for the same hour.
                    Sonne.SetDay(dofy)
                    For hi = 0 To 23
                        ii += 1
                        Sonne.SetHour(hi, True)
                        x.fd(0, ii) = Gh(dofy, hi)
                        x.fd(1, ii) = dh(dofy, hi)
                        x.fd(2, ii) = ta(dofy, hi)
                        ' RDTODG is 180 / pi, which converts radians to degrees.
                        x.fd(3, ii) = Azs * RDTODG
                        x.fd(4, ii) = hs * RDTODG
                        x.fd(5, ii) = ff(dofy, hi)
                        x.fd(6, ii) = bew(dofy, hi)
                        x.fd(7, ii) = snta(dofy, hi)
                        x.fd(8, ii) = tsurf(dofy, hi)
                        x.fd(9, ii) = albedo(dofy, hi)
                        x.fd(10, ii) = m + 1
                        x.fd(11, ii) = dofm + 1
                        x.fd(12, ii) = hi + 1
                    Next
                Next
            Next

            ' Columns 1 to 5 of row 13 take the altitude and element 12 of the shared arrays, in a
            ' different column order from the 10-minute variant.
            x.fd(13, 1) = Altitude
            x.fd(13, 2) = ghi(12)
            x.fd(13, 3) = Dhmonth(12)
            x.fd(13, 4) = ffi(12)
            x.fd(13, 5) = tti(12)

            ' Columns 6 to 13 are copied only after OutPut.Interpolation_quality_mnd has run.
            OutPut.Interpolation_quality_mnd()

            x.fd(13, 6) = gh_variability
            x.fd(13, 7) = gh_quality_Ip
            x.fd(13, 8) = gh_10ymin
            x.fd(13, 9) = gh_10ymax

            x.fd(13, 10) = tt_sdx
            x.fd(13, 11) = tt_quality_Ip
            x.fd(13, 12) = tt_10ymin
            x.fd(13, 13) = tt_10ymax

            outpar = x
            Return outpar

        Catch ex As Exception
            ' As in the 10-minute variant, an earlier non-zero status survives. Only a status of 0
            ' is overwritten with -999.
            If x.fd IsNot Nothing AndAlso x.fd(13, 0) = 0 Then x.fd(13, 0) = -999
            outpar = x
            Return outpar
        End Try

    End Function
End Module
