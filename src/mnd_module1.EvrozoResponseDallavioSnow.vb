' Four entry points build meteorological results for one location from a local database. Each sets
' module-level settings, checks that a database file exists and that a fixed code string matches,
' runs the shared generator calculate_x, then copies its hourly and annual results into a
' fixed-size array. The status sits in one slot of that array: 12 for a missing database file, 13
' for a wrong code string, 199 for a failed license check (get_meteo_response only), 0 on success,
' or a number parsed from an exception message. All state is module-level and shared with
' calculate_x, OutPut and InterPolation, so each call overwrites what the previous call left.
' Location, time zone and seed must be set before set_location_params_dll and calculate_x, and
' results are read only after them.
Imports MN8.Shared

Partial Public Module mnd_module1

    ''' <summary>
    ''' Returns 15 rows by 8761 columns. In rows 0 to 13, columns 0 to 8759 hold hourly values.
    ''' Column 8760 holds the status in row 0 and annual summaries in the other rows. Row 14 holds
    ''' interpolation quality values and station distance and coordinate data.
    ''' </summary>
    Function get_meteo_evrozo(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, randomseedx As Short, Ta_WiMoX As Short,
                           Ta_SoMoX As Short, Gh_WiMoX As Short, Gh_SoMoX As Short, Ta_extrX As Short, gh_extrX As Short, Ta_yearX As Short, Gh_yearX As Short,
                           temp_varianteX As Short, scenario As Short, future_year As Short, codex As String) As mnd_class1.f8761_15s

        ' Code zur Generierung eines Typischen Meteorologischen Tages
        Dim pa376 As mnd_class1.f8761_15s = New mnd_class1.f8761_15s
        Dim pa42 As mnd_class1.f4_6s = New mnd_class1.f4_6s


        ' These assignments reset module-level settings left by any earlier call. The rest of the
        ' run reads them through shared state, not through parameters.
        SIndex = 0
        SName = "tnl"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True

        Tilt_model = 0 'rdm model
        diffuse_model = 0 'hofmann

        tempvariante = temp_varianteX
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1 ' Tnl-Entscheid wie Rm
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1 ' true=Adaption of solar position
        Period_AdaptionR = 1 ' true=Adaption of solar position Remember
        FlAziDeg = 0
        FlNeigDeg = 0
        Sonne.SetPlane(FlNeigDeg, FlAziDeg) ' Flächennormale festlegen

        Dim j As Long, k As Long
        Try
            pa376.Initialize()
            ' Both bounds are inclusive, so 15 rows by 8761 columns are set to -999. Any slot that
            ' is never written later, for example after an early return, reads as missing.
            For j = 0 To 14
                For k = 0 To 8760
                    pa376.fd(j, k) = -999
                Next k
            Next j

            pa42.Initialize()
            For j = 0 To 3
                For k = 0 To 5
                    pa42.fd(j, k) = -999
                Next k
            Next j

            ' userdir is only filled when empty. A userdir left by an earlier call stays in force
            ' even when datapath differs.
            datadir = datapath
            outputdir = datadir
            If userdir = "" Then userdir = datapath

            ' The file name is appended with no separator, so userdir must already end with a path
            ' separator for the check to find the file.
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                pa376.fd(0, 8760) = 12 'databasepath wrong
                get_meteo_evrozo = pa376
                Exit Function
            End If

            ' On either early return, every other slot keeps -999, so a caller only needs row 0 of
            ' column 8760 to see why.
            If codex <> "CODEX_PLACEHOLDER_1" Then
                pa376.fd(0, 8760) = 13 'codex wrong
                get_meteo_evrozo = pa376
                Exit Function
            End If


            latitude = lat
            longitude = lon
            altitude = alt

            ' An altitude of -999 or less means unknown, and the value is looked up from the
            ' coordinates instead.
            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            ' A tzone below -12 means "not given", and the zone is derived from the coordinates.
            ' For example, tzone = -99 triggers the lookup, while tzone = 1 is used directly.
            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If


            lokalProv = lage ' Lokal Standartzeitmeridian im Uhrzeigersinn positiv

            RandomSeed = randomseedx

            Period_Adaption = 1 ' true=Adaption der Sonnenstands w„hrend der Integrationsperiode
            '                       false/0=keine Adaption des Sonnenstands w„hrend der 
            '                               Integrationsperiode
            Period_AdaptionR = 1 ' true=Adaption der Sonnenstands w„hrend der Integrationsperiode
            '                       false/0=keine Adaption des Sonnenstands w„hrend der 
            '                               Integrationsperiode

            STyp = 5
            ' SIndex was set to 0 at the start of the call. Unless it changes in between, the else
            ' branch runs and STyp stays 5.
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Call Monatsname_dll()

            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            ' TLxx is only held locally here and is not written into the result.
            Dim TLxx As Single = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)

            ' sy was already built from yearx = 2005 above. A positive scenario therefore only
            ' changes yearx for later code and for the value reported in row 13, not the day
            ' table.
            scenX = scenario
            If scenX > 0 Then
                yearx = future_year
            End If


            ' The eight adjustment parameters are copied into module-level fields before
            ' calculate_x runs. They are not passed to it directly.
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX


            InterPolation.set_location_params_dll()

            ' Status starts at 0. If calculate_x throws, the parsed status replaces it, but the
            ' hourly copy below still runs on whatever the arrays hold.
            pa376.fd(0, 8760) = 0

            Try
                calculate_x()
            Catch exc As Exception
                pa376.fd(0, 8760) = StatusFromException(exc)
            End Try

            ' g sums absolute humidity over all hours for the annual mean written at column 8760.
            Dim i As Long, mon As Short, g As Single

            g = 0
            i = -1
            ' i rises by one per hour. With 365 days it ends at 8759, leaving column 8760 free for
            ' the summary values. The day index is the day within the month plus tnr's entry for
            ' the month and that month's sy value.
            For mon = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    ' hs and Azs are not indexed by day or hour. SetDay and SetHour must come
                    ' first so that rows 12 and 13 reflect the current hour.
                    SetDay(dofy)
                    For hi = 0 To 23
                        SetHour(hi, True)
                        i += 1
                        pa376.fd(0, i) = Gh(dofy, hi) 'Global Radiation            
                        ' Adding 273.15 turns degrees Celsius into kelvin. Rows 4 and 8 use the
                        ' same step.
                        pa376.fd(1, i) = ta(dofy, hi) + 273.15 'Ambient Temperature         
                        pa376.fd(2, i) = rh(dofy, hi) 'Relative Humidity      
                        ' 461.52 is the gas constant of water vapour in J/(kg·K), so this is the
                        ' ideal-gas vapour density. For example, ep = 10 and ta = 15 gives 1000 /
                        ' (461.52 × 288.15) ≈ 0.0075.
                        pa376.fd(3, i) = 100 * ep(td(dofy, hi)) / (461.52 * (ta(dofy, hi) + 273.15)) 'absolute humidity        
                        pa376.fd(4, i) = tsky(dofy, hi) + 273.15 'Sky Temperatur              
                        pa376.fd(5, i) = ppt(dofy, hi) 'Precipitation            
                        pa376.fd(6, i) = dd(dofy, hi) 'Wind Direction            
                        pa376.fd(7, i) = ff(dofy, hi) 'Wind Speed                
                        pa376.fd(8, i) = tsurf(dofy, hi) + 273.15 'Surface Temperatur            
                        pa376.fd(9, i) = prs(dofy, hi) 'atmospheric Pressure        
                        pa376.fd(10, i) = dh(dofy, hi) 'diff radiation        
                        pa376.fd(11, i) = Bm(dofy, hi) 'Direct beam radiation (normal)        
                        ' RDTODG is 180/π, turning radians into degrees.
                        pa376.fd(12, i) = hs * RDTODG 'Sun height            
                        pa376.fd(13, i) = Azs * RDTODG 'Sun azimuth          

                        g = g + pa376.fd(3, i)
                    Next hi
                Next dofm
            Next mon

            ' Monthly arrays use indices 0 to 11 for months, and index 12 holds the annual value.
            pa376.fd(1, 8760) = ghi(12)
            pa376.fd(2, 8760) = (tti(12))
            pa376.fd(3, 8760) = (rhi(12))
            ' Dividing by 8760 assumes one value per hour of a 365-day year, matching the loop
            ' above.
            pa376.fd(4, 8760) = (g / 8760) 'mean absolute humidity
            pa376.fd(5, 8760) = (tskymon(12) + 273.15) 'mean sky temperature
            pa376.fd(6, 8760) = rri(12) 'sums of precip
            pa376.fd(7, 8760) = ffi(12) 'mean windspeed
            pa376.fd(8, 8760) = tsi(12) 'yearly sunhours
            pa376.fd(9, 8760) = ppi(12) 'mean air pressure
            pa376.fd(10, 8760) = DhMonth(12) 'annual diff radiation
            pa376.fd(11, 8760) = BmMonth(12) 'annual direct radiation        
            pa376.fd(12, 8760) = scenX
            pa376.fd(13, 8760) = yearx

            ' interpolation quality check
            Call OutPut.Interpolation_quality_mnd()

            ' These fields are read only after the interpolation quality call above, so the order
            ' of that call and these reads must stay.
            pa376.fd(14, 0) = nearestGh_y1 'gh interpolation quality 1
            pa376.fd(14, 1) = nearestGh_y2 'gh interpolation quality 2
            pa376.fd(14, 2) = Gh_share_satellite
            pa376.fd(14, 3) = gh_quality_Ip
            pa376.fd(14, 4) = tt_quality_Ip

            ' anzstat counts the station name entries among the six that are longer than one
            ' character. That count is passed to the distance and coordinate lookup.
            Dim anzstat As Short
            anzstat = 0
            For j = 0 To 5
                If NearestStationGh(j).Length > 1 Then anzstat += 1
            Next j
            ' pa42 is 4 by 6. Station column c is copied to row 14 slots 5 + 4c to 8 + 4c. For
            ' example, station 2 fills slots 13 to 16.
            pa42 = OutPut.dist_coord_wmo_site(anzstat)
            pa376.fd(14, 5) = pa42.fd(0, 0)
            pa376.fd(14, 6) = pa42.fd(1, 0)
            pa376.fd(14, 7) = pa42.fd(2, 0)
            pa376.fd(14, 8) = pa42.fd(3, 0)
            pa376.fd(14, 9) = pa42.fd(0, 1)
            pa376.fd(14, 10) = pa42.fd(1, 1)
            pa376.fd(14, 11) = pa42.fd(2, 1)
            pa376.fd(14, 12) = pa42.fd(3, 1)
            pa376.fd(14, 13) = pa42.fd(0, 2)
            pa376.fd(14, 14) = pa42.fd(1, 2)
            pa376.fd(14, 15) = pa42.fd(2, 2)
            pa376.fd(14, 16) = pa42.fd(3, 2)
            pa376.fd(14, 17) = pa42.fd(0, 3)
            pa376.fd(14, 18) = pa42.fd(1, 3)
            pa376.fd(14, 19) = pa42.fd(2, 3)
            pa376.fd(14, 20) = pa42.fd(3, 3)
            pa376.fd(14, 21) = pa42.fd(0, 4)
            pa376.fd(14, 22) = pa42.fd(1, 4)
            pa376.fd(14, 23) = pa42.fd(2, 4)
            pa376.fd(14, 24) = pa42.fd(3, 4)
            pa376.fd(14, 25) = pa42.fd(0, 5)
            pa376.fd(14, 26) = pa42.fd(1, 5)
            pa376.fd(14, 27) = pa42.fd(2, 5)
            pa376.fd(14, 28) = pa42.fd(3, 5)

            ' The second block uses the same layout from slot 29. Station column c goes to slots
            ' 29 + 4c to 32 + 4c, ending at slot 52.
            pa42 = OutPut.dist_coord_wmo_site_ta()
            pa376.fd(14, 29) = pa42.fd(0, 0)
            pa376.fd(14, 30) = pa42.fd(1, 0)
            pa376.fd(14, 31) = pa42.fd(2, 0)
            pa376.fd(14, 32) = pa42.fd(3, 0)
            pa376.fd(14, 33) = pa42.fd(0, 1)
            pa376.fd(14, 34) = pa42.fd(1, 1)
            pa376.fd(14, 35) = pa42.fd(2, 1)
            pa376.fd(14, 36) = pa42.fd(3, 1)
            pa376.fd(14, 37) = pa42.fd(0, 2)
            pa376.fd(14, 38) = pa42.fd(1, 2)
            pa376.fd(14, 39) = pa42.fd(2, 2)
            pa376.fd(14, 40) = pa42.fd(3, 2)
            pa376.fd(14, 41) = pa42.fd(0, 3)
            pa376.fd(14, 42) = pa42.fd(1, 3)
            pa376.fd(14, 43) = pa42.fd(2, 3)
            pa376.fd(14, 44) = pa42.fd(3, 3)
            pa376.fd(14, 45) = pa42.fd(0, 4)
            pa376.fd(14, 46) = pa42.fd(1, 4)
            pa376.fd(14, 47) = pa42.fd(2, 4)
            pa376.fd(14, 48) = pa42.fd(3, 4)
            pa376.fd(14, 49) = pa42.fd(0, 5)
            pa376.fd(14, 50) = pa42.fd(1, 5)
            pa376.fd(14, 51) = pa42.fd(2, 5)
            pa376.fd(14, 52) = pa42.fd(3, 5)

            Return pa376

        Catch ex As Exception
            ' An exception here returns the array as far as it was filled. If it happens before
            ' status is set to 0, the status slot still reads -999.
            Return pa376
        End Try
    End Function

    ''' <summary>
    ''' Returns 4 rows by 8761 columns: ambient temperature, tatf, global radiation and wind speed
    ''' per hour. Column 8760 holds the status in row 0 and the annual global radiation in row 1.
    ''' When outpath is longer than two characters, an EPW file is also written.
    ''' </summary>
    Function get_meteo_response(name As String, lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, outpath As String, randomseedx As Short, codex As String, key As String) As mnd_class1.f8761_4s
        ' Code zur Generierung eines Typischen Meteorologischen Tages
        Dim pa37 As mnd_class1.f8761_4s = New mnd_class1.f8761_4s
        Dim TLxx As Single

        SIndex = 0
        SName = name
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True

        Tilt_model = 0 'rdm model
        diffuse_model = 0 'hofmann

        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1 ' Tnl-Entscheid wie Rm
        horiname = ""
        Period_Adaption = 1 ' true=Adaption of solar position
        Period_AdaptionR = 1 ' true=Adaption of solar position Remember
        FlAziDeg = 0
        FlNeigDeg = 0
        Sonne.SetPlane(FlNeigDeg, FlAziDeg) ' Flächennormale festlegen

        ' In this declaration both j and k are Short, which holds the largest index 8760.
        Dim j, k As Short
        Try
            pa37.Initialize()
            For j = 0 To 3
                For k = 0 To 8760
                    pa37.fd(j, k) = -999
                Next k
            Next j


            datadir = datapath
            ' Unlike the other entry points, outputdir is taken from the separate outpath
            ' parameter.
            outputdir = outpath
            If userdir = "" Then userdir = datapath
            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                pa37.fd(0, 8760) = 12 'databasepath wrong
                get_meteo_response = pa37
                Exit Function
            End If

            If codex <> "CODEX_PLACEHOLDER_2" Then
                pa37.fd(0, 8760) = 13 'codex wrong
                get_meteo_response = pa37
                Exit Function
            End If

            latitude = lat
            longitude = lon
            altitude = alt

            If altitude <= -999 Then altitude = Turbidity.Get_Altitude(latitude, longitude, datadir)

            ' CHECK licence
            If Not IsLicenseValid(key, lat, lon) Then
                ' The license check runs after the altitude lookup and before any generation. A
                ' failure returns with only this status slot filled.
                pa37.fd(0, 8760) = 199 'license key not valid
                Return pa37
            End If

            If tzone >= -12 Then
                IZzoneProv = tzone
            Else
                IZZone = InterPolation.calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If


            lokalProv = lage ' Lokal Standartzeitmeridian im Uhrzeigersinn positiv

            RandomSeed = randomseedx

            Period_Adaption = 1 ' true=Adaption der Sonnenstands w„hrend der Integrationsperiode
            '                       false/0=keine Adaption des Sonnenstands w„hrend der 
            '                               Integrationsperiode
            Period_AdaptionR = 1 ' true=Adaption der Sonnenstands w„hrend der Integrationsperiode
            '                       false/0=keine Adaption des Sonnenstands w„hrend der 
            '                               Integrationsperiode

            STyp = 5
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Call Monatsname_dll()


            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            TLxx = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)

            ' scenX = 0 means no scenario, so yearx stays 2005 for this call.
            scenX = 0
            InterPolation.set_location_params_dll()
            pa37.fd(0, 8760) = 0

            Try
                calculate_x()
            Catch exc As Exception
                pa37.fd(0, 8760) = StatusFromException(exc)
            End Try

            ' The file name is outpath, SName (the name parameter) and ".epw" joined with no
            ' separator. The file is written even when calculate_x has set an error status.
            If outpath.Length > 2 Then OutPut.Write_epw_output(outpath & SName & ".epw")
            Dim i As Short, mon As Short


            ' Sun position is not copied here, so the loop reads the arrays directly without
            ' SetDay or SetHour.
            i = -1
            For mon = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    For hi = 0 To 23

                        i += 1
                        pa37.fd(0, i) = ta(dofy, hi) 'Ambient Temperature       
                        pa37.fd(1, i) = tatf(dofy, hi) 'tatf temperature
                        pa37.fd(2, i) = Gh(dofy, hi) 'Global Radiation            
                        pa37.fd(3, i) = ff(dofy, hi) 'Wind Speed                
                    Next hi
                Next dofm
            Next mon

            ' Only row 1 of column 8760 gets an annual value, and it is global radiation, not
            ' tatf. Rows 2 and 3 of that column keep -999.
            pa37.fd(1, 8760) = ghi(12)

            Return pa37
        Catch ex As Exception
            Return pa37
        End Try
    End Function

    ''' <summary>
    ''' Returns 4 rows by 8761 columns: ambient temperature, relative humidity, wind speed and wind
    ''' direction per hour. Column 8760 holds the status in row 0 and the annual global radiation in
    ''' row 1.
    ''' </summary>
    Function get_meteo_dallavio(lat As Single, lon As Single, alt As Single, tzone As Single, lage As Short, datapath As String, randomseedx As Short, codex As String) As mnd_class1.f8761_4s
        ' Code zur Generierung eines Typischen Meteorologischen Tages
        Dim pa37 As mnd_class1.f8761_4s = New mnd_class1.f8761_4s
        Dim TLxx As Single

        SIndex = 0
        SName = "dallavio"
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 1
        TL_varied = True

        Tilt_model = 0 'rdm model
        diffuse_model = 0 'hofmann

        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1 ' Tnl-Entscheid wie Rm
        horiname = ""
        Period_Adaption = 1 ' true=Adaption of solar position
        Period_AdaptionR = 1 ' true=Adaption of solar position Remember
        FlAziDeg = 0
        FlNeigDeg = 0
        Sonne.SetPlane(FlNeigDeg, FlAziDeg) ' Flächennormale festlegen

        Dim j, k As Short
        Try
            pa37.Initialize()
            For j = 0 To 3
                For k = 0 To 8760
                    pa37.fd(j, k) = -999
                Next k
            Next j


            datadir = datapath
            outputdir = datadir
            If userdir = "" Then userdir = datapath

            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                pa37.fd(0, 8760) = 12 'databasepath wrong
                get_meteo_dallavio = pa37
                Exit Function
            End If

            If codex <> "CODEX_PLACEHOLDER_3" Then
                pa37.fd(0, 8760) = 13 'codex wrong
                get_meteo_dallavio = pa37
                Exit Function
            End If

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


            lokalProv = lage ' Lokal Standartzeitmeridian im Uhrzeigersinn positiv

            RandomSeed = randomseedx

            Period_Adaption = 1 ' true=Adaption of solar position
            '                       false/0=keine Adaption des Sonnenstands w„hrend der 
            '                               Integrationsperiode
            Period_AdaptionR = 1 ' true=Adaption of solar position
            '                       false/0=keine Adaption des Sonnenstands w„hrend der 
            '                               Integrationsperiode

            STyp = 5
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            Else
                If STyp = 0 Then STyp = 5
            End If

            SIndexProv = SIndex
            STypProv = STyp

            Call Monatsname_dll()


            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            TLxx = Turbidity.TLxx_scs(datadir, 12, latitude, longitude, altitude)

            scenX = 0
            InterPolation.set_location_params_dll()
            pa37.fd(0, 8760) = 0

            Try
                calculate_x()
            Catch exc As Exception
                pa37.fd(0, 8760) = StatusFromException(exc)
            End Try

            ' Both i and mon are Short here. That is enough for i, whose largest value is 8759.
            Dim i, mon As Short


            i = -1
            For mon = 0 To 11
                dpm = DaysPerMonth(mon)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(mon + 1, sy(mon + 1))
                    For hi = 0 To 23

                        i += 1
                        pa37.fd(0, i) = ta(dofy, hi) 'Ambient Temperature  
                        pa37.fd(1, i) = rh(dofy, hi) 'Relative Humidity
                        pa37.fd(2, i) = ff(dofy, hi) 'Wind Speed                
                        pa37.fd(3, i) = dd(dofy, hi) 'Wind Direction            
                    Next hi
                Next dofm
            Next mon

            ' Row 1 holds relative humidity per hour, but its column 8760 slot receives annual
            ' global radiation.
            pa37.fd(1, 8760) = ghi(12)

            Return pa37
        Catch ex As Exception
            Return pa37
        End Try
    End Function

    ''' <summary>
    ''' Returns four values: status, snow load, station altitude and wind load. The inputs are
    ''' divided by 1000 before use. chkoord2 runs before the Try, so an exception it raises reaches
    ''' the caller instead of becoming a status.
    ''' </summary>
    Function get_snowcoverage(lakoxt As Single, lakoyt As Single, alt As Single, datapath As String, codex As String) As mnd_class1.pa3
        ' Code zur Angabe der Schneelast und Windlast eines Standorts
        Dim pa3 As New mnd_class1.pa3, i As Short

        outputdir = datapath
        LaKoY = lakoyt / 1000
        LaKoX = lakoxt / 1000
        altitude = alt
        chkoord2()

        Try

            pa3.Initialize()
            For i = 0 To 3
                pa3.fd(i) = -999
            Next i

            ' The status slot starts at 0 after the -999 fill, so only slots 1 to 3 read as
            ' missing until filled.
            pa3.fd(0) = 0

            datadir = datapath
            If userdir = "" Then userdir = datapath

            If Not System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                pa3.fd(0) = 12 'databasepath wrong
                get_snowcoverage = pa3
                Exit Function
            End If

            If codex <> "CODEX_PLACEHOLDER_4" Then
                pa3.fd(0) = 13 'codex wrong
                get_snowcoverage = pa3
                Exit Function
            End If


            pa3.fd(0) = 0
            Dim altstation As Single

            Try
                ' The interpolation calls pass the module-level latitude and longitude, which this
                ' function does not assign itself. The station altitude inverts snowlast = 0.4 ×
                ' (1 + ((h + altitude) / 350)²). For example, snowlast 0.8 gives 350 − altitude. A
                ' snowlast below 0.4 gives a negative base, and ^0.5 then yields NaN.
                snowlast = InterPolation.snowlast_ch(datadir, latitude, longitude, altitude)
                ' altstation Höhe der Station für snowlast
                altstation = ((snowlast / 0.4 - 1) ^ 0.5 * 350 - altitude)
                Dim windlast As Single = InterPolation.windlast_ch(datadir, latitude, longitude, altitude)
                pa3.fd(1) = snowlast
                pa3.fd(2) = altstation
                pa3.fd(3) = windlast

            Catch exc As Exception
                ' A failure in either interpolation call leaves the slots not yet written at -999
                ' and puts the parsed code in slot 0.
                pa3.fd(0) = StatusFromException(exc)
            End Try


            get_snowcoverage = pa3


        Catch ex As Exception
            get_snowcoverage = pa3
            Exit Function
        End Try

    End Function

    ' Reads the exception message as a numeric status code, truncated. A message that is not a
    ' number gives -999, the value that marks an unfilled slot.
    Friend Function StatusFromException(exc As Exception) As Double
        ' Fix truncates toward zero. For example, a message "12.7" gives 12 and "-3.5" gives -3.
        If IsNumeric(exc.Message) Then Return Fix(exc.Message)
        Return -999
    End Function

End Module
