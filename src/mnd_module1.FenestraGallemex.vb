Imports System.IO
Imports System.Math
Imports mn8.shared

Partial Public Module mnd_module1

    ''' <summary>
    ''' Returns seven hourly channels for a tilted plane. Rows 0 to 8759 hold month, day, hour,
    ''' solar azimuth, solar altitude, plane or horizontal irradiance, and horizontal irradiance.
    ''' Row 8760 holds the status in channel 0 and annual values in channels 1 to 3. Status 12 means
    ''' the data file is missing, 13 a wrong access code, 199 a failed licence check, and 0 a
    ''' completed run.
    ''' </summary>
    Public Function get_meteo_fenestra(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short,
                                   azimuth As Single, inclination As Single, datapath As String, randomseedx As Short, codex As String, key As String) As mnd_class1.f8761_7s

        ' These are shared settings, so every call sets them again; a value left by an earlier
        ' call would otherwise carry over.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "tortarex"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1
        TL_varied = True
        'Diff types m3
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005 'Ignored if 13 Baseline years are set
        IZRMProv = -30
        gen_variante = 1
        outputdir = datapath
        horiname = ""
        'Adaption variante m-4 auf 1 festsetzen. Ist 1 Jahr der gleiche Datensatz, und Ist 13 Jahre die Periodenangepassten Daten.
        Period_Adaption = 1        'Wert 0 setzen wenn ich keine Jahressumme vorgegeben habe, das Jahr hat sich der datensatz selber periodenangepasst. Files werden ohne zwischenspeicher direkt erzeugt (*_Hist.dat)
        Period_AdaptionR = 1
        Formattyp = 1
        RandomSeed = randomseedx
        Dim rd As New mnd_class1.f8761_7s
        Dim sd As New mnd_class1.f8761_7s
        Dim i, ih As Long
        Dim mjx As Short
        Dim Tl As Single

        Try

            sd.Initialize()
            For ih = 0 To 6
                ' The -999 prefill includes footer row 8760, so cells left unset and early returns
                ' can be told apart from computed values.
                For i = 0 To 8760
                    sd.fd(ih, i) = -999
                Next i
            Next ih
            datadir = datapath
            If userdir = "" Then userdir = datapath

            ' The file name is appended directly, so userdir must end with a path separator.
            If Not File.Exists(userdir & "meteonorm8_small.sqlite") Then
                sd.fd(0, 8760) = 12
                rd = sd
                ' The label is still inside the Try, so the array is returned holding only the
                ' status and the prefill.
                GoTo lfound
            End If

            If codex <> "<ACCESS_CODE_1>" Then
                sd.fd(0, 8760) = 13
                rd = sd
                GoTo lfound
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or less means unknown and is looked up from the coordinates.
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            ' A time zone below -12 asks for the zone to be derived from the coordinates.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            ' A negative lage is clamped to 0.
            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If

            If Not IsLicenseValid(key, lat, lon) Then
                sd.fd(0, 8760) = 199
                rd = sd
                GoTo lfound
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()

            FlAziDeg = azimuth
            FlNeigDeg = inclination
            Sonne.SetPlane((FlNeigDeg), (FlAziDeg))
            Tl = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010
            Ta_WiMo = 0 : Ta_SoMo = 0
            Gh_WiMo = 0 : Gh_SoMo = 0
            Ta_extr = 0 : gh_extr = 0
            Ta_year = 0 : Gh_year = 0

            ' With yearx fixed at 2005, 2005 Mod 4 = 1, so sy stays 0 for every month and the
            ' non-leap day offsets are used.
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For i = 0 To 13
                    sy(i) = 1
                Next

            Else
                For i = 0 To 13
                    sy(i) = 0
                Next
            End If
            InterPolation.set_location_params_dll()
            ' The status is reset to 0 before the chain runs, so a thrown message replaces it.
            ' StatusFromException reads that message as a numeric status, or -999 if it is not one.
            sd.fd(0, 8760) = 0
            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                sd.fd(0, 8760) = StatusFromException(ex)
            End Try
            ' i starts at -1, so the first increment gives row 0. 365 days × 24 = 8760 rows end at
            ' 8759, leaving row 8760 for the footer.
            i = -1

            For mjx = 0 To 11
                dpm = Sonne.DaysPerMonth(mjx)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mjx + 1, sy(mjx + 1))
                    Sonne.SetDay((dofy))
                    '              'Berechnen der stündlichen Werte ursprünglich gehinweitern.f, subroutine derived values


                    For hi = 0 To 23
                        i = i + 1
                        Sonne.SetHour(hi, True)
                        'solarazimuth solaraltitude (SET DAY) 'Berechnen der stündlichen Werte Beschattungsfaktor td, Globalstrahlung th0
                        sd.fd(0, i) = mjx + 1
                        sd.fd(1, i) = dofm + 1
                        sd.fd(2, i) = hi + 1
                        ' RDTODG is 180/π, converting radians to degrees; for example, 0.5
                        ' rad gives 28.65°.
                        sd.fd(3, i) = Azs * RDTODG
                        sd.fd(4, i) = hs * RDTODG

                        ' Only a positive inclination uses the tilted plane; otherwise channel 5
                        ' repeats the horizontal value of channel 6.
                        If inclination > 0 Then sd.fd(5, i) = globaldefinitions.Gkh(dofy, hi) Else sd.fd(5, i) = globaldefinitions.Gh(dofy, hi)

                        sd.fd(6, i) = globaldefinitions.Gh(dofy, hi)
                    Next hi
                Next dofm

            Next mjx
            ' Index 12 follows the twelve monthly entries and holds the annual value.
            sd.fd(1, 8760) = ghi(12)
            sd.fd(2, 8760) = tti(12)
            If inclination > 0 Then sd.fd(3, 8760) = gkmonth(12) Else sd.fd(3, 8760) = ghi(12)
            rd = sd
lfound:


        Catch ex As Exception
            ' Any later exception returns the rows filled so far, and the status may still read 0.
            rd = sd
        End Try

        Return rd
    End Function

    ''' <summary>
    ''' Returns six channels. Rows 0 to 8759 hold hourly Gh, Dh, Ta, FF and RH. Channel 5 rows 0 to
    ''' 12 hold monthly and annual tli. Row 8760 holds interpolation quality values. Row 8761 holds
    ''' the status and annual Gh, Ta, FF and RH. Row 8762 holds the time zone, altitude and annual
    ''' Dh. Status 12 and 13 mean the same as in get_meteo_fenestra.
    ''' </summary>
    Public Function get_meteo_gallemex(ID As String, lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, Impdata As mnd_class1.impdata4, datapath As String, randomseedx As Short, codex As String, key As String) As mnd_class1.f8763_6s
        Dim rd, sd As New mnd_class1.f8763_6s
        Dim i, ih As Long
        Dim mjx As Short
        Dim Tl As Single

        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        'Diff types m3
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005 'Ignored if 13 Baseline years are set
        IZRMProv = -30
        gen_variante = 1
        horiname = ""
        'Adaption variante m-4 auf 1 festsetzen. Ist 1 Jahr der gleiche Datensatz, und Ist 13 Jahre die Periodenangepassten Daten.
        Period_Adaption = 1        'Wert 0 setzen wenn ich keine Jahressumme vorgegeben habe, das Jahr hat sich der datensatz selber periodenangepasst. Files werden ohne zwischenspeicher direkt erzeugt (*_Hist.dat)
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        ' The plane is fixed at 0 inclination and 0 azimuth, so only horizontal values are
        ' produced.
        Sonne.SetPlane((FlNeigDeg), (FlAziDeg))

        Try

            sd.Initialize()
            For ih = 0 To 5
                ' The prefill covers the three footer rows 8760 to 8762.
                For i = 0 To 8762
                    sd.fd(ih, i) = -999
                Next i
            Next ih
            datadir = datapath
            outputdir = datadir
            If userdir = "" Then userdir = datapath

            If Not File.Exists(userdir & "meteonorm8_small.sqlite") Then
                sd.fd(0, 8761) = 12
                rd = sd

                GoTo lfound
            End If

            If codex <> "<ACCESS_CODE_2>" Then
                sd.fd(0, 8761) = 13
                rd = sd

                GoTo lfound
            End If
            SIndex = ID
            SName = "gallemex"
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
            ' Unlike get_meteo_fenestra, lage is passed on without clamping.
            lokalProv = lage
            RandomSeed = randomseedx
            check_importmon_variables_short(Impdata)
            'Adaption variante m-4 auf 1 festsetzen. Ist 1 Jahr der gleiche Datensatz, und Ist 13 Jahre die Periodenangepassten Daten.
            Period_Adaption = 1        'Wert 0 setzen wenn ich keine Jahressumme vorgegeben habe, das Jahr hat sich der datensatz selber periodenangepasst. Files werden ohne zwischenspeicher direkt erzeugt (*_Hist.dat)
            Period_AdaptionR = 1

            STyp = 5
            If SIndex > 100 Then
                STyp = 3    'new hourly formatt with 4 sources in mnd 7 structure, Standard 5, was the 13 years mixed cause having the new linked
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            Tl = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

            InterPolation.set_location_params_dll()
            ' This works the same as the fenestra status. A completed run leaves 0 here; an
            ' exception message replaces it.
            sd.fd(0, 8761) = 0

            Try
                Chain_algorithms.calculate_x()
            Catch ex As Exception
                sd.fd(0, 8761) = StatusFromException(ex)
            End Try
            i = -1


            For mjx = 0 To 11
                dpm = Sonne.DaysPerMonth(mjx)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mjx + 1, sy(mjx + 1))
                    '             'Berechnen der stündlichen Werte ursprünglich gehinweitern.f, subroutine derived values
                    For hi = 0 To 23

                        i = i + 1
                        'solarazimuth solaraltitude (SET DAY) 'Berechnen der stündlichen Werte Beschattungsfaktor td, Globalstrahlung th0

                        sd.fd(0, i) = globaldefinitions.Gh(dofy, hi)
                        sd.fd(1, i) = globaldefinitions.dh(dofy, hi)
                        sd.fd(2, i) = globaldefinitions.ta(dofy, hi)
                        sd.fd(3, i) = globaldefinitions.ff(dofy, hi)
                        sd.fd(4, i) = globaldefinitions.rh(dofy, hi)
                    Next hi


                Next dofm
                sd.fd(5, mjx) = globaldefinitions.tli(mjx)

            Next mjx
            sd.fd(5, 12) = globaldefinitions.tli(12)

            OutPut.Interpolation_quality_mnd()

            sd.fd(0, 8760) = globaldefinitions.nearestGh_y1
            sd.fd(1, 8760) = globaldefinitions.nearestGh_y2
            sd.fd(2, 8760) = globaldefinitions.Gh_share_satellite
            sd.fd(3, 8760) = globaldefinitions.gh_quality_Ip
            sd.fd(4, 8760) = globaldefinitions.gh_variability


            sd.fd(1, 8761) = ghi(12)
            sd.fd(2, 8761) = tti(12)
            sd.fd(3, 8761) = ffi(12)
            sd.fd(4, 8761) = rhi(12)

            sd.fd(1, 8762) = IZZone
            sd.fd(2, 8762) = altitude
            sd.fd(3, 8762) = DhMonth(12)

            rd = sd

lfound:


        Catch ex As Exception
            rd = sd
        End Try

        Return rd
    End Function


    ''' <summary>
    ''' Generates values for one month, day and hour from given Gh, Td, FF and Tl. It returns 61
    ''' values, with the status in fd(0).
    ''' </summary>
    Public Function get_meteo_gallemex_min(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, randomseedx As Short, monX As Short, dayX As Short, hourX As Short, GhX As Single, TdX As Single, FFx As Single, TlX As Single, codex As String, key As String) As mnd_class1.f61s
        Dim rd, sd As New mnd_class1.f61s
        Dim i As Long
        Dim Tl As Single

        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        'Diff types m3
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005 'Ignored if 13 Baseline years are set
        IZRMProv = -30
        gen_variante = 1
        outputdir = datadir
        horiname = ""
        'Adaption variante m-4 auf 1 festsetzen. Ist 1 Jahr der gleiche Datensatz, und Ist 13 Jahre die Periodenangepassten Daten.
        Period_Adaption = 1        'Wert 0 setzen wenn ich keine Jahressumme vorgegeben habe, das Jahr hat sich der datensatz selber periodenangepasst. Files werden ohne zwischenspeicher direkt erzeugt (*_Hist.dat)
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        Sonne.SetPlane((FlNeigDeg), (FlAziDeg))

        Try

            sd.Initialize()
            ' Indexes 0 to 60 give the 61 entries.
            For i = 0 To 60
                sd.fd(i) = -999
            Next i
            datadir = datapath
            outputdir = datadir
            If userdir = "" Then userdir = datapath


            If Not File.Exists(userdir & "meteonorm8_small.sqlite") Then
                sd.fd(0) = 12
                rd = sd
                GoTo generr
            End If

            If codex <> "<ACCESS_CODE_3>" Then
                sd.fd(0) = 13
                rd = sd
                GoTo generr
            End If
            SIndex = 1
            SName = "gallemex"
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
            'Adaption variante m-4 auf 1 festsetzen. Ist 1 Jahr der gleiche Datensatz, und Ist 13 Jahre die Periodenangepassten Daten.
            Period_Adaption = 1        'Wert 0 setzen wenn ich keine Jahressumme vorgegeben habe, das Jahr hat sich der datensatz selber periodenangepasst. Files werden ohne zwischenspeicher direkt erzeugt (*_Hist.dat)
            Period_AdaptionR = 1

            STyp = 5
            If SIndex > 100 Then
                STyp = 3    'new hourly formatt with 4 sources in mnd 7 structure, Standard 5, was the 13 years mixed cause having the new linked
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            ' On this single line both statements run only when TlX < 1. TLxx_scs is called before
            ' tldbi(monX) is read.
            If TlX < 1 Then Tl = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude) : TlX = tldbi(monX)
            ' Negative wind speed is replaced by 3.
            If FFx < 0 Then FFx = 3
            ' A dew point below -50 is replaced by 5.
            If TdX < -50 Then TdX = 5
            scenX = 0

            InterPolation.set_location_params_dll()
            sd.fd(0) = 0

            Try
                ' The call replaces the whole array. If it throws, sd keeps the prefill, and fd(0)
                ' gets the message read as a number.
                sd = mngen.ktmin_gen6_selhours(monX, dayX, hourX, GhX, TdX, FFx, TlX)
            Catch ex As Exception
                sd.fd(0) = StatusFromException(ex)
            End Try

            rd = sd


generr:
        Catch ex As Exception
            rd = sd
        End Try

        Return rd
    End Function
End Module
