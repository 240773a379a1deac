' Builds meteorological series for one location through a shared chain of module-level state, and
' returns them in fixed-size arrays: minute data, annual totals, or hourly data. Each public
' function first resets the same globals, then checks for the database file, the codex string and
' the license. It then resolves altitude and time zone, prepares the sun and day tables, runs a
' generator, and copies the resulting global arrays into its return object. Failures show up as
' status codes in a reserved slot rather than as exceptions. Calls share globals, so two of them
' must not run at the same time.
Imports System.IO
Imports System.Data.SQLite
Imports mnd_70.mnd_class1
Imports PVModelling.MinuteSplitter

Partial Module mnd_module1

    ''' <summary>
    ''' Returns two rows of 525,601 values: row 0 holds air temperature and row 1 holds irradiance
    ''' for each minute of a 365-day year (365 × 1440 = 525,600). The extra index 525600 is
    ''' reserved: in row 0 it carries the status and in row 1 the altitude.
    ''' </summary>
    Public Function get_meteo_galnelio_min(lat As Single, lon As Single, alt As Single, inclin As Int16, azim As Int16, tzone As Single, lage As Int16, minutemodel As Int16, datapath As String, randomseedx As Int16, codex As String, key As String) As f525601_2s
        Dim syscooren As New f525601_2s

        ' These settings are globals left over from any earlier call, so each one is reassigned
        ' before use. gen_variante takes the caller's minutemodel, which picks the minute
        ' generator later on.
        SIndex = 0
        SName = "tnl"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0
        diffuse_model = 0
        tempvariante = 0
        IZRMProv = -30
        gen_variante = minutemodel
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = azim
        FlNeigDeg = inclin
        yearx = 2005
        Try
            Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
            syscooren.Initialize()


            ' Every slot starts at -999, so data that is never filled because of an early return
            ' or an exception stays recognisable.
            For i As Int64 = 0 To 1
                For j As Int64 = 0 To 525600
                    syscooren.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            outputdir = datadir

            If userdir = "" Then userdir = datapath

            ' Each early exit leaves the data at -999 and puts a code only in the status slot: 12
            ' for a missing database file, 13 for a codex mismatch and 199 for a license the key
            ' does not cover.
            If Not File.Exists(userdir & "meteonorm8_small.sqlite") Then
                syscooren.fd(0, 525600) = 12
                Return syscooren
            End If
            If Not (codex = "ACCESS-CODE-PLACEHOLDER-A") Then
                syscooren.fd(0, 525600) = 13
                Return syscooren
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower means "unknown", and it is then looked up from the
            ' coordinates.
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            If IsLicenseValid(key, lat, lon) = False Then
                syscooren.fd(0, 525600) = 199
                Return syscooren
            End If

            ' Any tzone of -12 or more is taken as given. A smaller value such as -99 makes the
            ' zone be computed from latitude and longitude instead.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If


            lokalProv = lage
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            ' A station index above 100 switches to station type 3 and reads its station data;
            ' otherwise the type stays 5.
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            Dim tl7bis As Single
            tl7bis = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            Call set_location_params_dll()

            Dim ta_prev, ta_next, TaMitt As Single
            Dim nrvalue As Int64
            Dim nrmonth, minu As Int16


            ' The status is cleared just before the generator chain, so any nonzero value after it
            ' comes from calculate_x or the minute generator.
            syscooren.fd(0, 525600) = 0
            Try
                Call calculate_x()
            Catch ex As Exception
                syscooren.fd(0, 525600) = StatusFromException(ex)
            End Try
            Try
                ' A minutemodel of 7 selects ktmin_gen3 and 11 selects ktmin_gen5; any other value
                ' uses ktmin_gen6. If any of these or diffuse_dirint throws, status 4 replaces
                ' whatever calculate_x stored.
                If gen_variante = 7 Then
                    Call ktmin_gen3()
                ElseIf gen_variante = 11 Then
                    Call ktmin_gen5()
                Else
                    Call ktmin_gen6()
                End If
                Call diffuse_dirint()
            Catch ex As Exception
                syscooren.fd(0, 525600) = 4
            End Try

            ' nrvalue starts at -1 and is raised before each write, so the first minute lands at
            ' index 0. It counts up through months, days, hours and minutes.
            nrvalue = -1
            For nrmonth = 0 To 11
                dpm = DaysPerMonth(nrmonth)
                For dofm = 0 To dpm - 1
                    ' The day of year is the day within the month plus an offset from tnr, with
                    ' the column chosen by the month's entry in the sy table.
                    dofy = dofm + tnr(nrmonth + 1, sy(nrmonth + 1))
                    hi = 0
                    Do
                        ' At the ends of the year there is no neighbouring hour, so the hour's own
                        ' value is reused. That keeps the second half of the last hour and the
                        ' first half of the first hour flat.
                        If hi < 23 Then
                            ta_next = ta(dofy, hi + 1)
                        ElseIf dofy < 364 Then
                            ta_next = ta(dofy + 1, 0)
                        Else
                            ta_next = ta(dofy, hi)
                        End If
                        If hi > 0 Then
                            ta_prev = ta(dofy, hi - 1)
                        ElseIf dofy > 0 Then
                            ta_prev = ta(dofy - 1, 23)
                        Else
                            ta_prev = ta(dofy, hi)
                        End If
                        For minu = 0 To 59
                            nrvalue = nrvalue + 1
                            ' Each hourly value is treated as the reading at half past the hour.
                            ' With ta_prev=8, ta=10 and ta_next=14, minute 0 gives 9 (the midpoint)
                            ' and minute 45 gives 11.
                            If minu >= 30 Then
                                TaMitt = (minu - 30) / 60 * (ta_next - ta(dofy, hi)) + ta(dofy, hi)
                            Else
                                TaMitt = (minu - 30) / 60 * (ta(dofy, hi) - ta_prev) + ta(dofy, hi)
                            End If
                            syscooren.fd(0, nrvalue) = TaMitt
                            ' When SHF is set or the plane is inclined, the tilted minute
                            ' irradiance is used; otherwise the horizontal one. The column is the
                            ' minute of the day, so 13:05 reads column 13 × 60 + 5 = 785.
                            If SHF Or inclin > 0 Then
                                syscooren.fd(1, nrvalue) = gkmi(dofy, hi * 60 + minu)
                            Else
                                syscooren.fd(1, nrvalue) = ghmi(dofy, hi * 60 + minu)
                            End If
                        Next minu
                        hi = hi + 1
                    Loop While hi <= 23

                Next dofm
            Next nrmonth
            ' This stores the caller's alt argument, not the resolved altitude, so an input of
            ' -999 comes back as -999.
            syscooren.fd(1, 525600) = alt

            Return syscooren

        Catch ex As Exception
            Return syscooren
        End Try

    End Function

    ''' <summary>
    ''' Returns two values: fd(0) is the annual horizontal total or a status code, and fd(1) is the
    ''' resolved altitude. The plane is forced flat (tilt 0, azimuth 0), and monthly values come
    ''' from calculate_xsg_mon.
    ''' </summary>
    Public Function get_meteo_galnelio_year(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Int16, datapath As String, randomseedx As Int16, codex As String, key As String) As pa1
        Dim syscooren As New pa1

        SIndex = 0
        SName = "galnelio year"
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
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        Try
            Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
            syscooren.Initialize()


            ' Both slots start at -999 so that an early exit or an exception leaves a recognisable
            ' value.
            For i As Int16 = 0 To 1
                syscooren.fd(i) = -999
            Next
            datadir = datapath
            outputdir = datadir

            If userdir = "" Then userdir = datapath

            ' The early-exit codes match the minute function: 12 for a missing file, 13 for a
            ' codex mismatch and 199 for the license.
            If Not File.Exists(userdir & "meteonorm8_small.sqlite") Then
                syscooren.fd(0) = 12
                Return syscooren
            End If
            If Not (codex = "ACCESS-CODE-PLACEHOLDER-A") Then
                syscooren.fd(0) = 13
                Return syscooren
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            If IsLicenseValid(key, lat, lon) = False Then
                syscooren.fd(0) = 199
                Return syscooren
            End If
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else

                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone

            End If

            lokalProv = lage
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()

            Dim tl7bis As Single
            tl7bis = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            Call set_location_params_dll()
            ' fd(0) is zeroed first, so a nonzero value afterwards can only be an error code from
            ' the chain.
            syscooren.fd(0) = 0
            Try
                Call calculate_xsg_mon()
            Catch ex As Exception
                ' A numeric exception message becomes a negative status, so a message of "5" gives
                ' -5; any other message gives -999.
                If IsNumeric(ex.Message) Then syscooren.fd(0) = -Fix(ex.Message) Else syscooren.fd(0) = -999
            End Try
            ' Index 12 follows the twelve months. The factor 8.76 is 8760 h / 1000, so 150 gives
            ' 1314. A failed chain keeps its (negative) code.
            If syscooren.fd(0) = 0 Then syscooren.fd(0) = ghi(12) * 8.76

            syscooren.fd(1) = altitude


            Return syscooren

        Catch ex As Exception
            Return syscooren
        End Try

    End Function
    ''' <summary>
    ''' Works like the annual horizontal function, but sets the plane from inclin and azim and runs
    ''' calculate_xsg, so fd(0) can carry the annual total on the tilted plane.
    ''' </summary>
    Public Function get_meteo_galnelio_gkyear(lat As Single, lon As Single, alt As Single, inclin As Int16, azim As Int16, tzone As Single, lage As Int16, datapath As String, randomseedx As Int16, codex As String, key As String) As pa1
        Dim syscooren As New pa1

        SIndex = 0
        SName = "galnelio year"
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
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = azim
        FlNeigDeg = inclin
        Try
            Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
            syscooren.Initialize()


            For i As Int16 = 0 To 1
                syscooren.fd(i) = -999
            Next
            datadir = datapath
            outputdir = datadir

            If userdir = "" Then userdir = datapath

            If Not File.Exists(userdir & "meteonorm8_small.sqlite") Then
                syscooren.fd(0) = 12
                Return syscooren
            End If
            If Not (codex = "ACCESS-CODE-PLACEHOLDER-A") Then
                syscooren.fd(0) = 13
                Return syscooren
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                ' Unlike the other functions, this altitude lookup passes Nothing instead of
                ' datadir.
                altitude = Get_Altitude(latitude, longitude, Nothing)
            End If
            If IsLicenseValid(key, lat, lon) = False Then
                syscooren.fd(0) = 199
                Return syscooren
            End If
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else

                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone

            End If


            lokalProv = lage
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()

            Dim tl7bis As Single
            tl7bis = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            Call set_location_params_dll()
            ' The status is zeroed before the chain, so a nonzero value afterwards is the negative
            ' code derived from the exception message.
            syscooren.fd(0) = 0
            Try
                Call calculate_xsg()
            Catch ex As Exception
                If IsNumeric(ex.Message) Then syscooren.fd(0) = -Fix(ex.Message) Else syscooren.fd(0) = -999
            End Try
            ' Annual tilted value from index 12, scaled by 8760 h / 1000 like the horizontal
            ' total; a horizontal plane has no tilted value and takes ghi(12), as in fenestra. A
            ' negative error code from the chain stays in place.
            If syscooren.fd(0) = 0 Then syscooren.fd(0) = If(FlNeigDeg > 0, gkmonth(12), ghi(12)) * 8.76

            ' The altitude here is the resolved value, including one looked up from the
            ' coordinates.
            syscooren.fd(1) = altitude


            Return syscooren

        Catch ex As Exception
            Return syscooren
        End Try

    End Function

    ''' <summary>
    ''' Returns nine rows of 8,761 values. Indices 0–8759 are the hours of a 365-day year; index
    ''' 8760 holds the status in row 0 and the index-12 entries of the monthly arrays in rows 1–8.
    ''' The plane is flat and the codex must match a different fixed string from the other
    ''' functions.
    ''' </summary>
    Public Function get_meteo_pvyield_h(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Int16, datapath As String, randomseedx As Int16, codex As String, key As String) As f8761_9s
        Dim syscooren As New f8761_9s

        SIndex = 0
        SName = "tnl"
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
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0

        ' SetPlane runs before the Try, so an exception there reaches the caller instead of being
        ' turned into a returned object.
        Call Sonne.SetPlane(FlNeigDeg, FlAziDeg)
        Try

            syscooren.Initialize()


            ' All nine rows are pre-filled with -999, including the slots at index 8760.
            For i As Int64 = 0 To 8
                For j As Int64 = 0 To 8760
                    syscooren.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            outputdir = datadir

            If userdir = "" Then userdir = datapath

            If Not File.Exists(userdir & "meteonorm8_small.sqlite") Then
                syscooren.fd(0, 8760) = 12
                Return syscooren
            End If
            ' The codes are the same as elsewhere: 12 for a missing file, 13 for a codex mismatch
            ' and 199 for the license.
            If Not (codex = "ACCESS-CODE-PLACEHOLDER-B") Then
                syscooren.fd(0, 8760) = 13
                Return syscooren
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            If IsLicenseValid(key, lat, lon) = False Then
                syscooren.fd(0, 8760) = 199
                Return syscooren
            End If
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else

                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone

            End If


            lokalProv = lage
            RandomSeed = randomseedx
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            If (SIndex > 100) Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Sonne.Monatsname_dll()
            Sonne.DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            Dim tl7bis As Single
            tl7bis = TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            Call set_location_params_dll()
            ' Only calculate_x runs here, with no minute generator, so the status is either 0 or
            ' the value StatusFromException derives.
            syscooren.fd(0, 8760) = 0
            Try
                Call calculate_x()
            Catch ex As Exception
                syscooren.fd(0, 8760) = StatusFromException(ex)
            End Try


            ' für stundenwerte 
            Dim nrvalue As Int64

            Dim ggs, gks As Single
            gks = 0
            ggs = 0
            ' The hourly loop mirrors the minute one without the inner minute loop. nrvalue runs
            ' from 0 up to 8759 for a 365-day year, and each hour writes the same index in all
            ' nine rows.
            nrvalue = -1
            For nrmonth As Int16 = 0 To 11
                dpm = DaysPerMonth(nrmonth)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(nrmonth + 1, sy(nrmonth + 1))
                    hi = 0
                    Do
                        nrvalue = nrvalue + 1
                        ' Row order is diffuse, global horizontal, beam, albedo, relative
                        ' humidity, precipitation, air temperature, wind direction and wind speed.
                        syscooren.fd(0, nrvalue) = dh(dofy, hi)
                        syscooren.fd(1, nrvalue) = Gh(dofy, hi)
                        syscooren.fd(2, nrvalue) = Bm(dofy, hi)
                        syscooren.fd(3, nrvalue) = albedo(dofy, hi)
                        syscooren.fd(4, nrvalue) = rh(dofy, hi)
                        syscooren.fd(5, nrvalue) = ppt(dofy, hi)
                        syscooren.fd(6, nrvalue) = ta(dofy, hi)
                        syscooren.fd(7, nrvalue) = dd(dofy, hi)
                        syscooren.fd(8, nrvalue) = ff(dofy, hi)

                        hi = hi + 1
                    Loop While hi <= 23

                Next dofm
            Next nrmonth
            ' Index 12 of each monthly array follows the twelve months and is stored in the
            ' reserved slot of rows 1–8; row 0 keeps the status there.
            syscooren.fd(1, 8760) = DhMonth(12)
            syscooren.fd(2, 8760) = ghi(12)
            syscooren.fd(3, 8760) = BmMonth(12)
            syscooren.fd(4, 8760) = rho(12)
            syscooren.fd(5, 8760) = rhi(12)
            syscooren.fd(6, 8760) = rri(12)
            syscooren.fd(7, 8760) = tti(12)
            syscooren.fd(8, 8760) = ffi(12)

            Return syscooren

        Catch ex As Exception
            Return syscooren
        End Try

    End Function


End Module
