' Three public entry points compute weather data for one coordinate and return it in fixed-size
' arrays whose extra column carries a status code. Each resets the module-level settings, checks
' that the SQLite file exists in userdir and that the supplied code matches, sets the location
' globals, runs calculate_x, then copies module arrays into the result. The hourly variant fills 8
' rows by 8761 columns. The monthly and batch variants fill 8 rows by 14 columns: months 0–11, the
' year in 12 and status in 13. Because all work passes through shared module variables, calls must
' not overlap.
Imports System.IO

Partial Public Module mnd_module1

#Region "MND API-Calls"

#Region "Sellarel"
#Region "Sellarel Hourly"
    ''' <summary>
    ''' Returns rows 0–7 for ta, rh, Gh, dh, g0h, ff, dd and ppt over hourly columns, with column
    ''' 8760 holding the status in row 0 and yearly values in rows 1–7.
    ''' </summary>
    Public Function get_meteo_sellarel(lat As Single,
                                         lon As Single,
                                         alt As Single,
                                         tzone As Single,
                                         lage As Int16,
                                         datapath As String,
                                         randomseedx As Int16,
                                         scenario As Int16,
                                         future_year As Int16,
                                         period_6190 As Int16,
                                         codex As String,
                                         key As String) As mnd_class1.f8761_8s
        get_meteo_sellarel = New mnd_class1.f8761_8s
        ' Every setting is reassigned here because module variables keep whatever the previous
        ' call left in them.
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
        ' period_6190 = 1 clears Period_Adaption, but a positive scenario sets it back to 1
        ' further down.
        If period_6190 = 1 Then Period_Adaption = 0
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)
        Try
            get_meteo_sellarel.Initialize()
            Dim i, j As Long
            ' Prefilling with -999 lets callers tell unfilled cells from computed ones when the
            ' function exits early.
            For i = 0 To 7
                For j = 0 To 8760
                    get_meteo_sellarel.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            outputdir = datadir
            ' userdir is only filled when empty, so a value from an earlier call or caller stays
            ' in effect. The file name is appended without a separator, so the directory string
            ' must end with one.
            If userdir = "" Then
                userdir = datapath
            End If
            Dim Path2Sqlitefiles = userdir
            If File.Exists(Path2Sqlitefiles & "meteonorm8_small.sqlite") = False Then
                ' Status 12 means the database file was not found, and all data cells stay -999.
                get_meteo_sellarel.fd(0, 8760) = 12
                Exit Function
            End If

            Dim good_Sellarel_code As String = "<HOURLY_MONTHLY_ACCESS_CODE>"
            ' A code mismatch exits with status 13 before any location state is changed.
            If codex <> good_Sellarel_code Then
                get_meteo_sellarel.fd(0, 8760) = 13
                Exit Function
            End If

            SIndex = 999
            SName = "sellarel"
            latitude = lat
            longitude = lon
            altitude = alt

            ' An altitude of -999 or lower counts as unknown and is replaced by a lookup from the
            ' data directory.
            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            ' The licence check runs after the altitude lookup; a rejected key gives status 199.
            Dim res = IsLicenseValid(key, lat, lon)
            If res = False Then
                get_meteo_sellarel.fd(0, 8760) = 199
                Exit Function
            End If

            ' A time zone below -12 counts as not given. For example, -99 triggers calc_timezone,
            ' while -5 is used as passed.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            RandomSeed = randomseedx
            STyp = 5
            ' With SIndex set to 999 above, STyp becomes 3 and read_wmonr_module1 runs.
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If (STyp = 0) Then
                    STyp = 5
                End If
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            Dim mon As Short
            Dim TLZ As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = scenario
            ' A positive scenario replaces yearx with future_year and forces Period_Adaption to 1,
            ' overriding period_6190.
            If (scenX > 0) Then
                yearx = future_year
                Period_Adaption = 1
            End If

            set_location_params_dll()
            ' Status is set to 0 before the computation, so the outer handler can tell a later
            ' failure from an earlier code.
            get_meteo_sellarel.fd(0, 8760) = 0
            Try
                Call calculate_x()
            Catch ex As Exception
                ' The exception text is turned into a numeric status. If the text is not numeric,
                ' Fix throws, and the outer handler turns the still-zero status into -999 and
                ' skips the copy.
                get_meteo_sellarel.fd(0, 8760) = Fix(ex.Message)
            End Try

            ' ci starts at -1 so the first increment yields column 0. If the month lengths sum to
            ' 365 days, the last hour written is 8759, just before the status column.
            Dim ci As Integer = -1
            For mon = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    ' tnr, indexed by the 1-based month and its entry in sy, supplies the day
                    ' offset at which that month starts.
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    For hi = 0 To 23
                        ci = ci + 1
                        get_meteo_sellarel.fd(0, ci) = ta(dofy, hi)
                        get_meteo_sellarel.fd(1, ci) = rh(dofy, hi)
                        get_meteo_sellarel.fd(2, ci) = Gh(dofy, hi)
                        get_meteo_sellarel.fd(3, ci) = dh(dofy, hi)
                        get_meteo_sellarel.fd(4, ci) = g0h(dofy, hi)
                        get_meteo_sellarel.fd(5, ci) = ff(dofy, hi)
                        get_meteo_sellarel.fd(6, ci) = dd(dofy, hi)
                        get_meteo_sellarel.fd(7, ci) = ppt(dofy, hi)
                    Next
                Next
            Next
            ' Runs after the hourly copy but before the yearly values for column 8760 are read.
            Call Interpolation_quality_mnd()

            get_meteo_sellarel.fd(1, 8760) = tti(12)
            get_meteo_sellarel.fd(2, 8760) = rhi(12)
            get_meteo_sellarel.fd(3, 8760) = ghi(12)
            get_meteo_sellarel.fd(4, 8760) = DhMonth(12)
            get_meteo_sellarel.fd(5, 8760) = ffi(12)
            get_meteo_sellarel.fd(6, 8760) = ddi(12)
            get_meteo_sellarel.fd(7, 8760) = rri(12)
        Catch ex As Exception
            ' Only a status still at 0 is replaced, so a numeric code set by the inner handler
            ' survives a later exception.
            If get_meteo_sellarel.fd(0, 8760) = 0 Then get_meteo_sellarel.fd(0, 8760) = -999
        End Try
    End Function
#End Region

#Region "Sellarel monthly"
    ''' <summary>
    ''' Follows the same steps as the hourly function but returns monthly means in columns 0–11, the
    ''' year in column 12 and the status in column 13.
    ''' </summary>
    Public Function get_meteo_sellarel_m(lat As Single,
                                           lon As Single,
                                           alt As Single,
                                           tzone As Single,
                                           lage As Int16,
                                           datapath As String,
                                           randomseedx As Int16,
                                           scenario As Int16,
                                           future_year As Int16,
                                           period_6190 As Int16,
                                           codex As String,
                                           key As String) As mnd_class1.f14_8s
        get_meteo_sellarel_m = New mnd_class1.f14_8s
        Dim i, j As Long
        ' Index 12 accumulates the yearly value of g0h, which this function averages itself.
        Dim G0Month(12) As Single
        For m = 0 To 11
            G0Month(m) = 0
        Next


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
        If period_6190 = 1 Then Period_Adaption = 0
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0

        SetPlane(FlNeigDeg, FlAziDeg)
        Try
            get_meteo_sellarel_m.Initialize()
            For i = 0 To 7
                For j = 0 To 13
                    get_meteo_sellarel_m.fd(i, j) = -999.0
                Next
            Next
            datadir = datapath
            outputdir = datadir
            If userdir = "" Then
                userdir = datapath
            End If
            Dim Path2Sqlitefiles = userdir
            If File.Exists(Path2Sqlitefiles & "meteonorm8_small.sqlite") = False Then
                get_meteo_sellarel_m.fd(0, 13) = 12
                Exit Function
            End If

            Dim good_Sellarel_code As String = "<HOURLY_MONTHLY_ACCESS_CODE>"
            If codex <> good_Sellarel_code Then
                get_meteo_sellarel_m.fd(0, 13) = 13
                Exit Function
            End If


            SIndex = 999
            SName = "sellarel"
            latitude = lat
            longitude = lon
            altitude = alt

            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            Dim res = IsLicenseValid(key, lat, lon)
            If res = False Then
                get_meteo_sellarel_m.fd(0, 13) = 199
                Exit Function
            End If

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            RandomSeed = randomseedx

            STyp = 5
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If (STyp = 0) Then
                    STyp = 5
                End If
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left

            Dim mon As Short
            Dim TLZ As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = scenario
            If (scenX > 0) Then
                yearx = future_year
                Period_Adaption = 1
            End If

            set_location_params_dll()
            get_meteo_sellarel_m.fd(0, 13) = 0
            Try
                Call calculate_x()
            Catch ex As Exception
                get_meteo_sellarel_m.fd(0, 13) = Fix(ex.Message)
            End Try


            For mon = 0 To 11
                ' j counts the hours in the month. For example, a 31-day January gives j = 744,
                ' and the sum of its g0h values is divided by 744.
                j = 0
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    For hi = 0 To 23
                        G0Month(mon) += g0h(dofy, hi)
                        j = j + 1

                    Next
                Next
                G0Month(mon) /= j
                ' The yearly value is the plain mean of the twelve monthly means, so each month
                ' counts equally whatever its length.
                G0Month(12) += G0Month(mon)
            Next
            G0Month(12) /= 12
            ' Index 12 is included to fill the yearly column, and column 13 keeps the status.
            For mon = 0 To 12
                ' Row 4 takes the locally averaged g0h, while the other rows come straight from
                ' the module's monthly arrays.
                get_meteo_sellarel_m.fd(0, mon) = tti(mon)        '0
                get_meteo_sellarel_m.fd(1, mon) = rhi(mon)        '1    
                get_meteo_sellarel_m.fd(2, mon) = ghi(mon)        '2
                get_meteo_sellarel_m.fd(3, mon) = DhMonth(mon)    '3
                get_meteo_sellarel_m.fd(4, mon) = G0Month(mon)    '4
                get_meteo_sellarel_m.fd(5, mon) = ffi(mon)        '5
                get_meteo_sellarel_m.fd(6, mon) = ddi(mon)        '6
                get_meteo_sellarel_m.fd(7, mon) = rri(mon)        '7
            Next

            Call Interpolation_quality_mnd()


        Catch ex As Exception
            If get_meteo_sellarel_m.fd(0, 13) = 0 Then get_meteo_sellarel_m.fd(0, 13) = -999
        End Try
    End Function
#End Region
#End Region

#Region "Batchs"
    ''' <summary>
    ''' Works like the monthly function, but takes a station name, has no licence check and no
    ''' period_6190 argument, uses its own access code, and can write a file to outpath.
    ''' </summary>
    Public Function get_meteo_batchs(name As String,
                                     lat As Single,
                                     lon As Single,
                                     alt As Single,
                                     tzone As Single,
                                     lage As Int16,
                                     datapath As String,
                                     randomseedx As Int16,
                                     scenario As Int16,
                                     future_year As Int16,
                                     outpath As String,
                                     FormatType As Int16,
                                     codex As String) As mnd_class1.f14_8s
        get_meteo_batchs = New mnd_class1.f14_8s
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        ' The caller's format number selects the writer below. Values other than 1, 33 and 115
        ' write no file.
        Formattyp = FormatType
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
            get_meteo_batchs.Initialize()
            Dim i, j As Long
            For i = 0 To 7
                For j = 0 To 13
                    get_meteo_batchs.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            ' Unlike the other entry points, output goes to outpath rather than the data
            ' directory.
            outputdir = outpath
            If userdir = "" Then
                userdir = datapath
            End If
            Dim Path2Sqlitefiles = userdir
            If File.Exists(Path2Sqlitefiles & "meteonorm8_small.sqlite") = False Then
                get_meteo_batchs.fd(0, 13) = 12
                Exit Function
            End If

            Dim good_batchs_code As String = "<BATCH_ACCESS_CODE>"
            If codex <> good_batchs_code Then
                get_meteo_batchs.fd(0, 13) = 13
                Exit Function
            End If


            SIndex = 999
            SName = name
            latitude = lat
            longitude = lon
            altitude = alt

            If altitude <= -999 Then
                altitude = Get_Altitude(latitude, longitude, datadir)
            End If
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            RandomSeed = randomseedx
            ' Period settings are set to 1 again, so a scenario run needs no extra override.
            Period_Adaption = 1
            Period_AdaptionR = 1
            STyp = 5
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If (STyp = 0) Then
                    STyp = 5
                End If
            End If

            SIndexProv = SIndex
            STypProv = STyp
            Monatsname_dll()
            DayNrofMonth_dll()

            Dim mon As Short
            Dim TLZ As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = scenario
            If (scenX > 0) Then
                yearx = future_year
            End If

            set_location_params_dll()

            get_meteo_batchs.fd(0, 13) = 0
            Try
                Call calculate_x()
            Catch ex As Exception
                get_meteo_batchs.fd(0, 13) = Fix(ex.Message)
            End Try
            ' Files are only written when outpath has more than two characters. The file name is
            ' outpath followed by SName, so outpath must end with a separator; format 33, for
            ' example, writes SName plus ".csv".
            If outpath.Length > 2 Then
                Select Case Formattyp
                    Case 1
                        Call Write_Standardoutput(outpath & SName & ".txt", FlNeigDeg, SHF)
                    Case 33
                        Call Write_tmy3_output(outpath & SName & ".csv")
                    Case 115
                        Call Write_Belvivo_output(outpath & SName & ".csv")
                End Select
            End If

            ' The row layout differs from the monthly function: row 4 holds BmMonth, row 6 rri and
            ' row 7 tdi.
            For mon = 0 To 12
                get_meteo_batchs.fd(0, mon) = tti(mon)  '0
                get_meteo_batchs.fd(1, mon) = rhi(mon)  '1
                get_meteo_batchs.fd(2, mon) = ghi(mon)  '2
                get_meteo_batchs.fd(3, mon) = DhMonth(mon) '3
                get_meteo_batchs.fd(4, mon) = BmMonth(mon)  '4
                get_meteo_batchs.fd(5, mon) = ffi(mon)  '5
                get_meteo_batchs.fd(6, mon) = rri(mon)  '6
                get_meteo_batchs.fd(7, mon) = tdi(mon)  '7

            Next

            Call Interpolation_quality_mnd()

        Catch ex As Exception
            ' As in the other entry points, a status already set to a nonzero code is kept.
            If get_meteo_batchs.fd(0, 13) = 0 Then get_meteo_batchs.fd(0, 13) = -999
        End Try

    End Function

#End Region

#End Region

#Region "Further Functions"
    ''' <summary>
    ''' The lat and lon parameters are not used; the check reads the module's latitude and
    ''' longitude, which the callers set from the same values. Only the string "error" from
    ''' active_key rejects the key.
    ''' </summary>
    Private Function IsLicenseValid(key As Object, lat As Object, lon As Object) As Boolean
        If Turbidity.active_key(key, latitude, longitude) = "error" Then
            Return False
        End If

        Return True
    End Function

#End Region

End Module
