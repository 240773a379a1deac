' Builds synthetic weather series for one site from the module's shared state.
' get_meteo_ixdalin_min produces a year of ten-minute values. get_meteo_ixdalin_thermo produces a
' year of hourly values plus a small XML summary. Both reset many module-level settings, check
' that the SQLite database file exists, the access code and the license, then resolve altitude and
' time zone before calling the location setup and generation routines. Results come back in a
' fixed-size array of the returned class, with one row or column reserved for a status code and
' summary values. Because all state lives in shared module fields, every setting the generation
' reads must be assigned before set_location_params_dll and calculate_x run.
Imports System.Text
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.IO

Partial Public Module mnd_module1
    ''' <summary>
    ''' Returns a status in fd(14,0): 12 when the database file is missing, 13 when codex does not
    ''' match, 199 when the license check fails, 0 after normal generation, a number taken from a
    ''' generation error, or -999 for any other failure. On the early exits every data cell stays
    ''' -999.
    ''' </summary>
    Public Function get_meteo_ixdalin_min(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single,
                                        ByVal lage As Int16,
                                         ByVal datapath As String,
                                         ByVal Minutemodel As Int16,
                                         ByVal codex As String,
                                          ByVal key As String
                                        ) As mnd_class1.f525600_15s
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "ixdalin"
        Fix_Albedo = -999.0
        STyp = 5
        Formattyp = 98
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        Dim Minut As Long
        IZRMProv = -30
        gen_variante = 1

        ' Minutemodel 0 selects generator variant 7, which runs ktmin_gen3 below; any other value
        ' selects variant 1, which runs ktmin_gen2.
        If Minutemodel = 0 Then
            gen_variante = 7
        Else
            gen_variante = 1
        End If

        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        RandomSeed = 0
        FlAziDeg = 0.0
        FlNeigDeg = 0.0
        Call SetPlane(FlNeigDeg, FlAziDeg)
        get_meteo_ixdalin_min = New mnd_class1.f525600_15s
        Try
            get_meteo_ixdalin_min.Initialize()

            ' 15 rows by 52560 columns, since 365 days × 24 hours × 6 ten-minute blocks = 52560;
            ' -999 marks cells that were never filled.
            For row As Long = 0 To 14
                For col As Long = 0 To 52559
                    get_meteo_ixdalin_min.fd(row, col) = -999
                Next
            Next

            datadir = datapath
            If userdir = "" Then userdir = datapath
            ' userdir is concatenated directly with the file name, so it must end with a path
            ' separator.
            Dim FFILE As String = userdir & "meteonorm8_small.sqlite"
            If File.Exists(FFILE) = False Then
                get_meteo_ixdalin_min.fd(14, 0) = 12
                Exit Function
            Else
                If codex = "MIN-ACCESS-CODE-PLACEHOLDER" Then
                Else
                    get_meteo_ixdalin_min.fd(14, 0) = 13
                    Exit Function
                End If
            End If

            latitude = lat
            longitude = lon
            altitude = alt

            ' An altitude of -999 or lower requests a lookup from the data directory.
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If

            If Not IsLicenseValid(key, lat, lon) Then
                get_meteo_ixdalin_min.fd(14, 0) = 199
                Exit Function

            End If
            ' A time zone below -12 hours is treated as unknown and derived from the coordinates;
            ' otherwise the given value is used and IZZone keeps its previous value.
            If tzone < -12.0 Then
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone

            Else
                IZzoneProv = tzone
            End If

            ' A negative lage is clamped to 0.
            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If
            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            Dim TLxx As Single
            TLxx = TLxx_scs(datadir, 12, latitude, longitude, altitude)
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
            ' yearx is fixed at 2005, so 2005 Mod 4 = 1 and every sy entry is 0, which selects
            ' column 0 of tnr for the day offsets below.
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For k As Long = 0 To 13
                    sy(k) = 1
                Next
            Else
                For k As Long = 0 To 13
                    sy(k) = 0
                Next
            End If
            set_location_params_dll()

            ' Status is set to 0 before generation so the outer handler can tell an uncoded
            ' failure (still 0, turned into -999) from one that already has a code.
            get_meteo_ixdalin_min.fd(14, 0) = 0
            Try
                calculate_x()
                If gen_variante = 7 Then
                    ktmin_gen3()
                ElseIf gen_variante = 11 Then
                    ktmin_gen5()
                Else
                    ktmin_gen2()
                End If
                diffuse_dirint()
            Catch ex As Exception
                ' The exception message is read as a numeric status. A non-numeric message makes
                ' Fix throw, and the outer handler then records -999. A numeric message lets the
                ' loop below still run on whatever the arrays hold.
                get_meteo_ixdalin_min.fd(14, 0) = Fix(ex.Message)
            End Try
            Dim ghm, ff_prev, dhm, ff_next, gkm, dkm, tam, ffm, ta_prev, ta_next As Single
            Dim mo As Int16, irec As Long
            ghm = 0.0 'mean hourly values first
            dhm = 0.0
            gkm = 0.0
            dkm = 0.0
            ' irec counts written ten-minute records and reaches 52559 after the last block of the
            ' year.
            irec = -1
            For mo = 0 To 11
                dpm = DaysPerMonth(mo)
                For dofm = 0 To dpm - 1
                    ' dofy is the zero-based day of year: the day of month plus the month's start
                    ' offset from tnr.
                    dofy = (dofm + tnr(mo + 1, sy(mo + 1)))
                    SetDay(dofy)
                    For hi = 0 To 23

                        ' These are the neighbouring hourly values used for interpolation. At the
                        ' first and last hour of the year the current hour stands in for the
                        ' missing neighbour, which makes the slope zero there.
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

                        For Minut = 0 To 59
                            SetHour(hi + Minut / 60, False)
                            ' Minute values are summed over ten minutes and divided by 10 at each
                            ' block end, which gives block means.
                            ghm += ghmi(dofy, hi * 60 + Minut)
                            dhm += dhmi(dofy, hi * 60 + Minut)
                            gkm += gkmi(dofy, hi * 60 + Minut)
                            dkm += dkmi(dofy, hi * 60 + Minut)

                            ' Blocks end at minutes 9, 19, 29, 39, 49 and 59.
                            If (Minut + 1) Mod 10 = 0 Then
                                ghm /= 10
                                dhm /= 10
                                gkm /= 10
                                dkm /= 10

                                Dim an, so, dy, dm, mn As Int16
                                ' The timestamp marks the block end. For example, hi=0 and Minut=9
                                ' give an=9, stored as hour 1, minute 10. Minut=59 rolls over to
                                ' the next hour with an=-1, stored as minute 0. At midnight the
                                ' day advances, and at month end the month advances. The last
                                ' block of the year keeps its own date and hour instead of rolling
                                ' over. Variables that are not reassigned keep their values from
                                ' the previous block of the same hour.
                                If Minut = 59 Then
                                    an = -1
                                    so = hi + 1
                                    If so = 24 Then
                                        dy = dofy + 1
                                        dm = dofm + 1
                                        so = 0
                                        If dm > dpm - 1 Then
                                            dm = 0
                                            mn = mo + 1
                                            If mn > 11 Then
                                                an = 59
                                                mn = mo
                                                so = hi
                                                dm = dofm
                                                dy = dofy
                                            End If
                                        End If
                                    End If
                                Else
                                    an = Minut
                                    mn = mo
                                    so = hi
                                    dm = dofm
                                    dy = dofy
                                End If
                                ' Hourly values are treated as valid at half past the hour and
                                ' interpolated linearly. Minut=39 lies 9/60 = 0.15 of the way
                                ' toward the next hour; Minut=9 lies (9-30)/60 = -0.35, that is,
                                ' back toward the previous hour.
                                If Minut >= 30 Then 'Test dieser Kurve
                                    tam = (Minut - 30) / 60 * (ta_next - ta(dofy, hi)) + ta(dofy, hi)
                                    ffm = (Minut - 30) / 60 * (ff_next - ff(dofy, hi)) + ff(dofy, hi)
                                Else 'Test dieser Kurve
                                    tam = (Minut - 30) / 60 * (ta(dofy, hi) - ta_prev) + ta(dofy, hi)
                                    ffm = (Minut - 30) / 60 * (ff(dofy, hi) - ff_prev) + ff(dofy, hi)
                                End If

                                irec += 1
                                get_meteo_ixdalin_min.fd(0, irec) = ghm


                                get_meteo_ixdalin_min.fd(1, irec) = dhm
                                get_meteo_ixdalin_min.fd(2, irec) = tam
                                ' RDTODG is 180/pi, which converts the angle from radians to
                                ' degrees.
                                get_meteo_ixdalin_min.fd(3, irec) = Azs * RDTODG
                                ' Azs and hs are read after SetHour has been called for the
                                ' block's last minute.
                                get_meteo_ixdalin_min.fd(4, irec) = hs * RDTODG

                                get_meteo_ixdalin_min.fd(5, irec) = ffm
                                ' These fields copy the hourly value unchanged into all six blocks
                                ' of the hour.
                                get_meteo_ixdalin_min.fd(6, irec) = bew(dofy, hi)
                                get_meteo_ixdalin_min.fd(7, irec) = snta(dofy, hi)
                                get_meteo_ixdalin_min.fd(8, irec) = tsurf(dofy, hi)
                                get_meteo_ixdalin_min.fd(9, irec) = albedo(dofy, hi)
                                ' Month, day, hour and minute are stored one-based from the
                                ' zero-based counters chosen above.
                                get_meteo_ixdalin_min.fd(10, irec) = mn + 1
                                get_meteo_ixdalin_min.fd(11, irec) = dm + 1
                                get_meteo_ixdalin_min.fd(12, irec) = so + 1
                                get_meteo_ixdalin_min.fd(13, irec) = an + 1
                                ghm = 0.0 'MeanHourly
                                dhm = 0.0
                                gkm = 0.0
                                dkm = 0.0

                            End If
                        Next
                    Next
                Next
            Next

            ' Columns 1 to 13 of row 14 carry site and summary values, next to the status kept in
            ' column 0.
            get_meteo_ixdalin_min.fd(14, 1) = altitude
            get_meteo_ixdalin_min.fd(14, 2) = ghi(12)
            get_meteo_ixdalin_min.fd(14, 3) = DhMonth(12)
            get_meteo_ixdalin_min.fd(14, 4) = ffi(12)

            get_meteo_ixdalin_min.fd(14, 5) = tti(12)
            Interpolation_quality_mnd()
            get_meteo_ixdalin_min.fd(14, 6) = gh_variability
            get_meteo_ixdalin_min.fd(14, 7) = gh_quality_Ip
            get_meteo_ixdalin_min.fd(14, 8) = gh_10ymin
            get_meteo_ixdalin_min.fd(14, 9) = gh_10ymax
            get_meteo_ixdalin_min.fd(14, 10) = tt_sdx
            get_meteo_ixdalin_min.fd(14, 11) = tt_quality_Ip
            get_meteo_ixdalin_min.fd(14, 12) = tt_10ymin
            get_meteo_ixdalin_min.fd(14, 13) = tt_10ymax

        Catch ex As Exception
            ' Only an uncoded failure is overwritten here; a status that is already set, such as
            ' one from a generation error, is kept.
            If get_meteo_ixdalin_min.fd(14, 0) = 0 Then get_meteo_ixdalin_min.fd(14, 0) = -999
        End Try
    End Function

    ''' <summary>
    ''' Returns 5 rows by 8761 columns: hourly values in columns 0 to 8759, and in column 8760 the
    ''' status in row 0 (12, 13 and 199 as in the minute function, 0, or a value from
    ''' StatusFromException), with degree hours, minimum temperature and tti(12) in rows 1 to 3.
    ''' Exceptions outside calculate_x and the XML writing reach the caller.
    ''' </summary>
    Public Function get_meteo_ixdalin_thermo(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single,
                                        ByVal lage As Int16,
                                        ByVal inclination As Int16, ByVal azimuth As Int16,
                                         ByVal val_8763 As Int16, ByVal val_8765 As Int16, ByVal sessionID As Int16,
                                         ByVal datapath As String, ByVal outputpath As String,
                                         ByVal randomseedx As Int16, ByVal codex As String,
                                          ByVal key As String
                                          ) As mnd_class1.f8761_5s
        get_meteo_ixdalin_thermo = New mnd_class1.f8761_5s
        SIndex = 0
        SName = "ixdalin_sweden"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999.0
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
        ' The caller's tilt and azimuth go to SetPlane before generation, and they decide what row
        ' 0 holds below.
        FlAziDeg = azimuth
        FlNeigDeg = inclination
        Call SetPlane(FlNeigDeg, FlAziDeg)
        get_meteo_ixdalin_thermo.Initialize()
        Dim TLxx As Single
        For row As Int16 = 0 To 4
            For col As Int16 = 0 To 8760
                get_meteo_ixdalin_thermo.fd(row, col) = -999
            Next
        Next

        datadir = datapath
        outputdir = datadir
        If userdir = "" Then userdir = datapath
        Dim FFILE As String = userdir & "meteonorm8_small.sqlite"
        If File.Exists(FFILE) = False Then
            get_meteo_ixdalin_thermo.fd(0, 8760) = 12
            Exit Function
        Else
            If codex = "THERMO-ACCESS-CODE-PLACEHOLDER" Then
            Else
                get_meteo_ixdalin_thermo.fd(0, 8760) = 13
                Exit Function
            End If
        End If

        latitude = lat
        longitude = lon
        altitude = alt

        If altitude <= -999 Then
            altitude = Get_Altitude(latitude, longitude, datadir)
        End If

        If Not IsLicenseValid(key, lat, lon) Then
            get_meteo_ixdalin_thermo.fd(0, 8760) = 199
            Exit Function

        End If

        If tzone < -12.0 Then
            IZZone = calc_timezone(datadir, latitude, longitude)
            IZzoneProv = IZZone
        Else
            IZzoneProv = tzone
        End If

        ' Unlike the minute function, a negative lage is passed on unchanged.
        lokalProv = lage
        RandomSeed = randomseedx
        Period_Adaption = 1
        Period_AdaptionR = 1
        STyp = 5

        If SIndex > 100 Then
            STyp = 3
            Call read_wmonr_module1()
        Else
            If STyp = 0 Then STyp = 5
        End If
        SIndexProv = SIndex
        STypProv = STyp
        Monatsname_dll()
        DayNrofMonth_dll()
        sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
        TLxx = TLxx_scs(datadir, 12, latitude, longitude, altitude)
        scenX = 0
        set_location_params_dll()
        get_meteo_ixdalin_thermo.fd(0, 8760) = 0
        ' A failure here is recorded in the status but does not stop the copy loop or the XML
        ' output.
        Try
            calculate_x()
        Catch ex As Exception
            get_meteo_ixdalin_thermo.fd(0, 8760) = StatusFromException(ex)
        End Try

        Dim mo As Int16
        Dim ihour As Int16
        ihour = -1
        For mo = 0 To 11
            dpm = DaysPerMonth(mo)
            For dofm = 0 To dpm - 1
                dofy = (dofm + tnr(mo + 1, sy(mo + 1)))
                For hi = 0 To 23
                    ihour += 1
                    ' A horizontal plane stores Gh in row 0 and any tilt stores Gkh there, while
                    ' row 1 always keeps Gh.
                    If FlNeigDeg = 0 Then
                        get_meteo_ixdalin_thermo.fd(0, ihour) = Gh(dofy, hi)
                    Else
                        get_meteo_ixdalin_thermo.fd(0, ihour) = Gkh(dofy, hi)
                    End If
                    get_meteo_ixdalin_thermo.fd(1, ihour) = Gh(dofy, hi)
                    get_meteo_ixdalin_thermo.fd(2, ihour) = ta(dofy, hi)
                    get_meteo_ixdalin_thermo.fd(3, ihour) = ff(dofy, hi)
                    get_meteo_ixdalin_thermo.fd(4, ihour) = ppt(dofy, hi)
                Next
            Next
        Next
        'Degree hours and minimum temperature
        Dim MinTemp, DH17 As Single
        ' Degree hours sum 17 - ta over all hours below 17 °C, so an hour at 12 °C adds 5. MinTemp
        ' starts at 100, so any realistic first hour replaces it.
        DH17 = 0.0
        MinTemp = 100
        For mo = 0 To 11
            dpm = DaysPerMonth(mo)
            For dofm = 0 To dpm - 1
                dofy = (dofm + tnr(mo + 1, sy(mo + 1)))
                For hi = 0 To 23
                    If ta(dofy, hi) < MinTemp Then MinTemp = ta(dofy, hi)
                    If ta(dofy, hi) < 17.0 Then DH17 += 17.0 - ta(dofy, hi)
                Next
            Next
        Next
        ' When NotPossFlag is set, the three summaries become -999 before they are written.
        If NotPossFlag Then
            DH17 = -999
            MinTemp = -999
            tti(12) = -999
        End If
        Dim FF1 As Int16
        Try
            FF1 = FreeFile()
            ' The file name is outputpath followed directly by the session number: sessionID 42
            ' gives outputpath & "42.xml", so outputpath needs a trailing separator.
            FileOpen(FF1, outputpath & sessionID & ".xml", OpenMode.Output)
            PrintLine(FF1, "<?xml version='1.0' encoding='UTF-8'?>")
            PrintLine(FF1, "<info>")
            PrintLine(FF1, "<name>Temperature interpolation and generation</name>")
            PrintLine(FF1, "<producer>Selrator</producer>")
            PrintLine(FF1, "<altitude>" & "Altitude = " & Format(altitude, "0") & " m" & "</altitude>")
            PrintLine(FF1, "<latitude>" & "Latitude = " & Format(latitude, "0.000") & "</latitude>")
            PrintLine(FF1, "<longitude>" & "Longitude = " & Format(longitude, "0.000") & "</longitude>")
            PrintLine(FF1, "<timezone> Time zone = " & Format(IZZone, "0") & " [h]</timezone>")
            PrintLine(FF1, "<radiation> Radiation = " & Format(ghi(12), "0") & " [W/m2]</radiation>")
            PrintLine(FF1, "<temperature>" & "Temperature = " & Format(tti(12), "0.0") & " [C]</temperature>")
            PrintLine(FF1, "<minimumtemperature>" & "Min. Temperature = " & Format(MinTemp, "0.0") & " [C]</minimumtemperature>")
            PrintLine(FF1, "<degreehours>" & "Degree hours (17 C) = " & Format(DH17, "0") & " [C]</degreehours>")
            ' The status from column 8760 of row 0 is written as the error message, so a reader of
            ' the XML alone still sees it.
            PrintLine(FF1, "<errormessage>" & get_meteo_ixdalin_thermo.fd(0, 8760) & "</errormessage>")

            PrintLine(FF1, "</info>")
            FileClose(FF1)
        Catch ex As Exception
            ' A write failure sets NotPossFlag and replaces the summaries with -999, and these
            ' values are then stored in column 8760.
            NotPossFlag = -1
            DH17 = -999
            MinTemp = -999
            tti(12) = -999
        End Try

        get_meteo_ixdalin_thermo.fd(1, 8760) = DH17
        get_meteo_ixdalin_thermo.fd(2, 8760) = MinTemp
        get_meteo_ixdalin_thermo.fd(3, 8760) = tti(12)
    End Function

End Module
