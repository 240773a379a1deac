' Three entry points produce weather data for one location: a minute series built from ghmi, dhmi,
' sinhs and ta; thirteen ghi values; and an hourly table of four quantities with period and
' quality figures. Each one resets many module-level globals, fills its result with -999, checks
' that the database file exists under userdir and that codex matches, then sets location globals
' and calls routines that read them. The order matters: location and day tables are set, then
' set_location_params_dll runs, then the generation routine, and only then are arrays such as ta,
' Gh or ghi read. Status codes share the result array with the data.
Imports mnd_70.mnd_class1
Imports MN8.Shared
Imports RdmTools.Lib

Partial Public Module mnd_module1

    ''' <summary>
    ''' Returns two rows of minute values: row 0 holds ghmi minus dhmi divided by sinhs, row 1 holds
    ''' temperature interpolated from hourly ta. Column 525600 holds the status in row 0 (-999 if
    ''' setup failed early, 12 for no database file, 13 for a wrong code, 0 for success, or the
    ''' value from StatusFromException) and ghi(12) in row 1.
    ''' </summary>
    Public Function get_meteo_fentarel(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal codex As String) As f525601_2s
        Dim qr As New f525601_2s
        Dim RT As New f525601_2s
        Dim ii As Long
        Dim jj As Long
        Dim a1 As Single
        Dim a2 As Single
        Dim qk As Single
        Dim ta1 As Single


        ' The generation routines read these globals rather than parameters, so each call resets
        ' values a previous call may have changed.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "fentarel"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1

        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 7
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        RandomSeed = 0
        FlAziDeg = 0
        FlNeigDeg = 0

        SetPlane(FlNeigDeg, FlAziDeg)

        Try
            RT.Initialize()
            ' Columns 0 to 525600 inclusive, the minutes plus the status column.
            For ii = 0 To 1
                For jj = 0 To 525600
                    RT.fd(ii, jj) = -999
                Next
            Next


            datadir = datapath
            If userdir = "" Then userdir = datapath
            ' The file is looked up under userdir, which keeps any earlier value and falls back to
            ' datapath only when empty.
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                RT.fd(0, 525600) = 12 'kein Zugriff auf die Datenbank. Meteonorm-Data Empty
                qr = RT
                Return qr
            End If
            If codex <> "ACCESS_CODE_PLACEHOLDER_1" Then
                RT.fd(0, 525600) = 13 'kein Zugriff auf die Datenbank. Meteonorm-Data Empty
                qr = RT
                Return qr
            End If

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or below asks for a lookup from the data directory.
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            ' Time zones below -12, such as -99, trigger a computed zone; otherwise the given
            ' value is used.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If

            ' A negative lage becomes 0.
            If lage >= 0 Then
                lokalProv = lage
            Else
                lokalProv = 0
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Monatsname_dll()
            DayNrofMonth_dll()

            Dim i4 As Short
            Dim IT5 As Long
            Dim IT7 As Long

            Dim Tl As Single
            Tl = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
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
            Gh_extr = 0
            Ta_year = 0
            Gh_year = 0
            ' With yearx fixed at 2005 just above, the Mod test fails, so every sy entry is 0 and
            ' the non-leap day table is used.
            If yearx Mod 4 = 0 And yearx = 2100 = False Then
                For ii = 0 To 13
                    sy(ii) = 1
                Next ii
            Else
                For ii = 0 To 13
                    sy(ii) = 0
                Next ii
            End If
            set_location_params_dll()

            ' The status is set to 0 just before generation, so a later exception can overwrite it
            ' while an earlier one leaves -999.
            RT.fd(0, 525600) = 0
            ' A failure here is recorded, but the minute loop still runs on whatever the arrays
            ' hold.
            Try
                calculate_x() '########## Vorbereitung für die Generierung der Messjahre ##########################################################################
                ktmin_gen3() ' von Summe kt
                diffuse_dirint()

            Catch ex As Exception
                RT.fd(0, 525600) = StatusFromException(ex)
            End Try

            ' Starts at -1 so the first increment writes column 0; a 365-day year gives 365 × 24 ×
            ' 60 = 525600 minutes, columns 0 to 525599.
            IT5 = -1


            For i4 = 0 To 11
                dpm = DaysPerMonth(i4)
                For dofm = 0 To dpm - 1
                    ' The day of year is the day within the month plus tnr's entry for that month,
                    ' picked by the month's sy flag.
                    dofy = dofm + tnr(i4 + 1, sy(i4 + 1))
                    SetDay(dofy)
                    For hi = 0 To 23
                        ' a2 is the next hour's temperature, crossing into the next day at hour
                        ' 23; on the last day of the year (dofy 364 with sy 0) the current hour is
                        ' reused.
                        If hi < 23 Then
                            a2 = ta(dofy, hi + 1)
                        Else
                            If dofy < 364 + sy(i4 + 1) Then
                                a2 = ta(dofy + 1, 0)
                            Else
                                a2 = ta(dofy, hi)
                            End If
                        End If
                        ' a1 is the previous hour's temperature, taken from hour 23 of the
                        ' previous day at midnight; on day 0 the current hour is reused, so the
                        ' curve is flat at both ends of the year.
                        If hi > 0 Then
                            a1 = ta(dofy, hi - 1)
                        Else
                            If dofy > 0 Then
                                a1 = ta(dofy - 1, 23)
                            Else
                                a1 = ta(dofy, hi)
                            End If
                        End If
                        For IT7 = 0 To 59
                            ' Solar geometry is set for the exact minute, so sinhs below matches
                            ' the minute being written.
                            SetHour(hi + IT7 / 60, 0)

                            ' When sinhs is zero or below the value is 0, which also avoids
                            ' dividing by zero or by a negative number at night.
                            If sinhs > 0 Then
                                qk = (ghmi(dofy, hi * 60 + IT7) - dhmi(dofy, hi * 60 + IT7)) / sinhs

                            Else
                                qk = 0
                            End If

                            ' The hourly value is treated as belonging to minute 30; e.g. ta 10,
                            ' a1 8, a2 12: minute 0 gives -0.5 × 2 + 10 = 9, minute 45 gives 0.25
                            ' × 2 + 10 = 10.5.
                            If IT7 >= 30 Then
                                ta1 = (IT7 - 30) / 60 * (a2 - ta(dofy, hi)) + ta(dofy, hi)
                            Else
                                ta1 = (IT7 - 30) / 60 * (ta(dofy, hi) - a1) + ta(dofy, hi)
                            End If
                            IT5 = IT5 + 1
                            RT.fd(0, IT5) = qk
                            RT.fd(1, IT5) = ta1
                        Next
                    Next
                Next

            Next


            RT.fd(1, 525600) = ghi(12)

            qr = RT
        Catch ex As Exception
            qr = RT
        End Try
        Return qr
    End Function
    ''' <summary>
    ''' Returns fourteen values: fd(0) is the status (-999, 12, 13, 0 or a value from
    ''' StatusFromException) and fd(1) to fd(13) are ghi(0) to ghi(12) after calculate_xsg_mon.
    ''' </summary>
    Public Function get_meteo_talnero(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal datapath As String, ByVal codex As String) As f14s
        Dim RT As New f14s
        Dim qr As New f14s
        Dim ii As Long
        Dim iii, lage As Short
        option_tmy3 = False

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
            RT.Initialize()
            For ii = 0 To 13
                RT.fd(ii) = -999
            Next
            datadir = datapath
            If userdir = "" Then userdir = datapath
            outputdir = datadir
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                RT.fd(0) = 12  'kein Zugriff auf die Datenbank. Meteonorm-Data Empty
                qr = RT
                Return qr
            End If
            If codex <> "ACCESS_CODE_PLACEHOLDER_2" Then
                RT.fd(0) = 13 'kein Zugriff auf die Datenbank. Meteonorm-Data Empty
                qr = RT
                Return qr
            End If


            Monatsname_dll()
            DayNrofMonth_dll()

            latitude = lat
            longitude = lon
            altitude = alt
            ' lage is local and always 0, so lokalProv is 0 for every call.
            lage = 0
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            SHHIF = False
            timesys = 0
            FlAziDeg = 0
            FlNeigDeg = 0
            SetPlane(FlNeigDeg, FlAziDeg)
            tempvariante = 0
            Fix_Albedo = -999
            TL_varied = True
            Dim Tl As Single
            Tl = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            Gh_extr = 0
            Ta_year = 0
            Gh_year = 0
            RandomSeed = 0
            SIndexProv = SIndex
            STypProv = STyp
            ' yearx is 2005 here, so all sy entries are 0.
            If yearx Mod 4 = 0 And yearx = 2100 = False Then
                For ii = 0 To 13
                    sy(ii) = 1
                Next ii
            Else
                For ii = 0 To 13
                    sy(ii) = 0
                Next ii
            End If

            Period_AdaptionR = 1
            Period_Adaption = 1

            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010
            set_location_params_dll()
            ' The status becomes 0 only after setup; an exception before this point leaves -999.
            RT.fd(0) = 0 '######## Vorbereitung für die Generierung der Messjahre ##########################################################################
            Try
                calculate_xsg_mon()
            Catch ex As Exception
                RT.fd(0) = StatusFromException(ex)
            End Try

            ' The ghi values are copied even when calculate_xsg_mon failed, so fd(0) must be
            ' checked before using them.
            For iii = 0 To 12
                RT.fd(iii + 1) = ghi(iii)
            Next
            qr = RT
        Catch ex As Exception
            qr = RT
        End Try
        Return qr
    End Function

    ''' <summary>
    ''' Returns four rows of hourly values, Gh, ta, ff and rh, in columns 0 to 8759. Column 8760
    ''' holds two period pairs, column 8761 the status and ghi(12), tti(12), ffi(12), column 8762
    ''' the minimum percentage, time zone, altitude and maximum percentage, and columns 8763 and
    ''' 8764 interpolation quality figures. ID, name, randomseedx and Impdata set station globals
    ''' before generation.
    ''' </summary>
    Public Function get_meteo_gardazo_h(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal beginnP As Short, ByVal endP As Short, ByVal Impdata As impdata, ByVal datapath As String, ByVal randomseedx As Short, ByVal codex As String, ByVal key As String) As f8765_4s
        Dim qr As New f8765_4s
        Dim RT As New f8765_4s
        Dim ii As Long
        Dim iii As Long
        Dim jjj As Long
        Dim i4 As Short
        timesys = 0
        SHHIF = False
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
        Period_Adaption = 1 '1 = neue Station/1 = Standardperiode
        Period_AdaptionR = 1 'Nur als Prefix zu verstehen!!!!
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)

        Try
            RT.Initialize()

            ' Columns 0 to 8764 cover the 8760 hours plus five metadata columns.
            For ii = 0 To 3
                For iii = 0 To 8764
                    RT.fd(ii, iii) = -999
                Next
            Next


            datadir = datapath
            outputdir = datadir
            If userdir = "" Then userdir = datapath

            ' Status codes go to row 0 of column 8761; 12 means no database file, 13 a code
            ' mismatch.
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                RT.fd(0, 8761) = 12 'kein Zugriff auf die Datenbank. Meteonorm-Data Empty
                qr = RT
                Return qr
            End If
            If codex <> "ACCESS_CODE_PLACEHOLDER_3" Then
                RT.fd(0, 8761) = 13 'kein Zugriff auf die Datenbank. Meteonorm-Data Empty
                qr = RT
                Return qr
            End If

            SIndex = ID
            SName = name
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
            ' Impdata is handed over before the period and station type are decided.
            check_importmon_variables(Impdata) ' Höhenangabe der Station aus Messdatenfile
            ' A start year after 1980 selects Period_Adaption 1, otherwise 0; the STyp 5 and 10
            ' branches below read it.
            If beginnP > 1980 Then
                Period_Adaption = 1
                Period_AdaptionR = 1
            Else
                Period_Adaption = 0 ' Hier wird unten (bei sgen) überprüft, ob dies eine Standardstation ist.
                Period_AdaptionR = 0
            End If

            ' STyp is 5 by default; an SIndex above 100 switches it to 3 and reads station data.
            STyp = 5
            If SIndex > 100 Then
                ' relocationstation
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex
            STypProv = STyp

            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            Dim Tl As Single
            Tl = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

            set_location_params_dll()

            RT.fd(0, 8761) = 0 '######## Vorbereitung für die Generierung der Messjahre ##########################################################################
            Try
                calculate_x() '######################################

            Catch ex As Exception
                RT.fd(0, 8761) = StatusFromException(ex)
            End Try
            ' Starts at -1 so hour 0 of the first day lands in column 0; 365 days × 24 = 8760
            ' columns.
            jjj = -1
            For i4 = 0 To 11
                dpm = DaysPerMonth(i4)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(i4 + 1, sy(i4 + 1))
                    For hi = 0 To 23
                        jjj = jjj + 1
                        RT.fd(0, jjj) = Gh(dofy, hi)
                        RT.fd(1, jjj) = ta(dofy, hi)
                        RT.fd(2, jjj) = ff(dofy, hi)
                        RT.fd(3, jjj) = rh(dofy, hi)
                    Next
                Next
            Next


            ' Rows 0–1 and 2–3 of column 8760 hold two start and end year pairs. STyp 3 takes both
            ' from the beginnPT, endPT, beginnPG and endPG globals, and STyp 10 takes the first
            ' pair from them and a fixed second pair. STyp 5 uses fixed years picked by
            ' Period_Adaption, and any other type repeats beginnP and endP.
            If STyp = 3 Then
                RT.fd(0, 8760) = beginnPT
                RT.fd(1, 8760) = endPT
                RT.fd(2, 8760) = beginnPG
                RT.fd(3, 8760) = endPG
            ElseIf STyp = 10 Then
                RT.fd(0, 8760) = beginnPT
                RT.fd(1, 8760) = endPT
                If Period_Adaption = 0 Then
                    RT.fd(2, 8760) = 1981
                    RT.fd(3, 8760) = 1990
                Else
                    RT.fd(2, 8760) = 1991
                    RT.fd(3, 8760) = 2010
                End If
            ElseIf STyp = 5 Then
                If Period_Adaption = 0 Then
                    RT.fd(0, 8760) = 1961
                    RT.fd(1, 8760) = 1990
                    RT.fd(2, 8760) = 1981
                    RT.fd(3, 8760) = 1990
                Else
                    RT.fd(0, 8760) = 2000
                    RT.fd(1, 8760) = 2009
                    RT.fd(2, 8760) = 1991
                    RT.fd(3, 8760) = 2010
                End If
            Else
                RT.fd(0, 8760) = beginnP
                RT.fd(1, 8760) = endP
                RT.fd(2, 8760) = beginnP
                RT.fd(3, 8760) = endP
            End If


            RT.fd(1, 8761) = ghi(12)
            RT.fd(2, 8761) = tti(12)
            RT.fd(3, 8761) = ffi(12)
            RT.fd(1, 8762) = IZZone
            RT.fd(2, 8762) = altitude
            ' The quality globals read below are read only after this call has run.
            Interpolation_quality_mnd()
            ' The extremes are stored as percentages of ghi(12); e.g. gh_10ymax 1100 with ghi(12)
            ' 1000 gives 110.
            RT.fd(3, 8762) = 100 * gh_10ymax / ghi(12)
            RT.fd(0, 8762) = 100 * gh_10ymin / ghi(12)
            RT.fd(0, 8763) = nearestGh_y1
            RT.fd(1, 8763) = nearestGh_y2
            RT.fd(2, 8763) = gh_quality_Ip
            RT.fd(3, 8763) = Gh_share_satellite
            RT.fd(0, 8764) = gh_variability
            qr = RT
        Catch ex As Exception
            qr = RT
        End Try
        Return qr
    End Function
End Module
