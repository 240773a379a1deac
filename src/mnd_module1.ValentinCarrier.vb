' Builds synthetic weather series for one location. get_meteo_valentin_min returns a minute series
' of global irradiance, temperature, wind and relative humidity, and get_meteo_carrier returns an
' hourly series of beam, diffuse, temperature, pressure and mx. Both reset module-level settings,
' check for the small SQLite database under userdir and for a fixed access code, and set the
' location globals. They then call calculate_x, plus a ktmin generator for minutes, and copy the
' shared arrays those fill into the output. read_wmonr_module1 loads station metadata into the
' same globals for station IDs above 100.
Imports System.Data.SQLite
Imports MN8.Shared.DataLayer

Partial Public Module mnd_module1

#Region "Variablendefinition"
#End Region 'Variablendefinition
    ''' <summary>
    ''' Generation of minuteseries (525602)
    ''' </summary>
    Function get_meteo_valentin_min(ByVal ID As String, ByVal name As String, lat As Single, lon As Single,
    alt As Single, tzone As Single, lage As Short, beginnP As Short, endP As Short, Impdata As mnd_class1.impdata, ByVal datapath As String, randomseedx As Short, Minutemodel As Short, codex As String, key As String) As mnd_class1.f525605_4s
        ' The result holds 4 rows; columns 0 to 525599 are the minutes of the year. Columns 525600
        ' to 525604 carry metadata, and row 0 of column 525601 is the status code.
        Dim ventout As mnd_class1.f525605_4s = Nothing
        Dim dm As Single
        Dim tm As Single
        Dim fm As Single
        timesys = 0
        SHHIF = False
        Fix_Albedo = -999
        Formattyp = 98
        TL_varied = True
        Tilt_model = 0 'Linke
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1
        ' This overrides the line above: Minutemodel 0 selects variant 11 (ktmin_gen5), and any
        ' other value selects variant 2, which falls through to ktmin_gen6.
        If Minutemodel = 0 Then gen_variante = 11 Else gen_variante = 2
        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)
        Try
            ventout.Initialize()
            ' Every cell starts at -999, so anything the run does not reach stays at -999.
            For ii As Int64 = 0 To 3
                For min As Int64 = 0 To 525604
                    ventout.fd(ii, min) = -999
                Next
            Next
            datadir = datapath
            If userdir = "" Then userdir = datapath
            ' The file name is appended directly, so userdir must already end with a path
            ' separator. Status 12 means the database is missing.
            If System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                ventout.fd(0, 525601) = 12
                Return ventout
            End If

            ' Status 13 means the access code did not match. No location globals have been touched
            ' yet when either early return happens.
            If codex <> "<MINUTE-ACCESS-CODE>" Then
                ventout.fd(0, 525601) = 13
                Return ventout
            End If

            ' A non-numeric ID throws here. The outer handler then returns the series with status
            ' -999, because the status has not yet been set to 0.
            SIndex = CLng(ID)
            SName = name
            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or less is a sentinel meaning "look it up from the data
            ' directory".
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, datadir)
            ' A time zone below -12 is a sentinel meaning "derive it from latitude and longitude".
            If tzone >= -12 Then
                IZzoneProv = tzone 'zone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            lokalProv = lage
            RandomSeed = randomseedx
            Call check_importmon_variables(Impdata)
            ' Start years after 1980 select the newer reference periods (Period_Adaption 1). These
            ' flags decide which years read_wmonr_module1 loads and which years go into the period
            ' header below.
            If beginnP > 1980 Then
                Period_Adaption = 1
                Period_AdaptionR = 1
            Else
                Period_Adaption = 0
                Period_AdaptionR = 0
            End If
            STyp = 5
            ' IDs above 100 are treated as type-3 stations. The lookup can overwrite the name,
            ' coordinates, altitude, zone and lokalProv passed in. A database error there surfaces
            ' as status -999.
            If SIndex > 100 Then
                STyp = 3
                read_wmonr_module1()
            ElseIf STyp = 0 Then
                STyp = 5
            End If
            SIndexProv = SIndex
            STypProv = STyp
            '   šberprŸfung auf Schalttag
            Monatsname_dll()
            DayNrofMonth_dll()
            sy = FillSYTable(0, yearx) ' the day table of yearx, not the one an earlier call left
            Dim tl As Single
            tl = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0

            set_location_params_dll()

            ' Status is set to 0 before calculation so the outer handler can tell a run that
            ' failed mid-way (still 0, turned into -999) from one already given a code.
            ventout.fd(0, 525601) = 0
            Try
                calculate_x()
            Catch ex As Exception
                ' The exception message is read as a number and becomes the status. A non-numeric
                ' message makes this line throw; the outer handler then returns the series at -999
                ' with status -999.
                ventout.fd(0, 525601) = Fix(ex.Message)
            End Try
            Try
                ' A failure here sets status 4 but processing continues, so the minute irradiance
                ' taken from ghmi may be incomplete.
                If gen_variante = 7 Then ktmin_gen3() Else If gen_variante = 11 Then ktmin_gen5() Else ktmin_gen6()
            Catch ex As Exception
                ventout.fd(0, 525601) = 4 'kein Verzeichnis gefunden in ktmin_gen...
            End Try
            ' With 365 days of 1440 minutes, outIdx runs from 0 to 525599, ending just before the
            ' metadata columns.
            Dim outIdx As Int64
            outIdx = -1
            For iMon As Int16 = 0 To 11
                dpm = DaysPerMonth(iMon)
                For dofm = 0 To dpm - 1
                    ' Day of year comes from the month's start offset in tnr, picked by the leap
                    ' flag in sy for that month.
                    dofy = CInt(dofm + tnr(iMon + 1, sy(iMon + 1)))
                    For hi = 0 To 23
                        ' tm, fm and dm are the next hour's values. Hour 23 takes hour 0 of the
                        ' following day. On the last day (dofy 364) it reuses the current hour, so
                        ' the ramp there is flat.
                        If hi < 23 Then
                            tm = ta(dofy, hi + 1)
                            fm = ff(dofy, hi + 1)
                            dm = td(dofy, hi + 1)
                        Else
                            If dofy < 364 Then
                                tm = ta(dofy + 1, 0)
                                fm = ff(dofy + 1, 0)
                                dm = td(dofy + 1, 0)
                            Else
                                tm = ta(dofy, hi)
                                fm = ff(dofy, hi)
                                dm = td(dofy, hi)
                            End If
                        End If

                        Dim tmi As Single
                        Dim tei As Single
                        Dim fmi As Single
                        Dim fei As Single
                        Dim dai, dai0 As Single
                        ' The previous hour's values. Hour 0 takes hour 23 of the day before, and
                        ' the very first hour of the year reuses itself.
                        If hi > 0 Then
                            tmi = ta(dofy, hi - 1)
                            fmi = ff(dofy, hi - 1)
                            dai0 = td(dofy, hi - 1)
                        Else
                            If dofy > 0 Then
                                tmi = ta(dofy - 1, 23)
                                fmi = ff(dofy - 1, 23)
                                dai0 = td(dofy - 1, 23)
                            Else
                                tmi = ta(dofy, hi)
                                fmi = ff(dofy, hi)
                                dai0 = td(dofy, hi)
                            End If
                        End If

                        ' Each hourly value is treated as the value at minute 30, with linear
                        ' ramps toward the neighbouring hours. Example: ta = 10, next hour 12,
                        ' previous 8. Minute 45 gives 15/60*2+10 = 10.5, and minute 0 gives
                        ' -30/60*(10-8)+10 = 9.
                        For m As Int16 = 0 To 59
                            outIdx += 1
                            ' Irradiance needs no interpolation; ghmi already holds a value per
                            ' minute, indexed hi*60+m.
                            ventout.fd(0, outIdx) = ghmi(dofy, hi * 60 + m)
                            If m >= 30 Then
                                tei = (m - 30) / 60 * (tm - ta(dofy, hi)) + ta(dofy, hi)
                                fei = (m - 30) / 60 * (fm - ff(dofy, hi)) + ff(dofy, hi)
                                dai = (m - 30) / 60 * (dm - td(dofy, hi)) + td(dofy, hi)
                            Else
                                tei = (m - 30) / 60 * (ta(dofy, hi) - tmi) + ta(dofy, hi)
                                fei = (m - 30) / 60 * (ff(dofy, hi) - fmi) + ff(dofy, hi)
                                dai = (m - 30) / 60 * (td(dofy, hi) - dai0) + td(dofy, hi)
                            End If
                            ventout.fd(1, outIdx) = tei
                            ventout.fd(2, outIdx) = fei
                            ' Relative humidity is computed from the interpolated dew point and
                            ' temperature, so it follows both ramps.
                            ventout.fd(3, outIdx) = rhcalc(dai, tei)
                        Next
                    Next
                Next
            Next
            ' Column 525600 records the periods used: rows 0 and 1 are the temperature years, and
            ' rows 2 and 3 are the irradiance years. Type 3 takes them from the station record,
            ' type 5 takes fixed pairs chosen by Period_Adaption, and any other type echoes
            ' beginnP and endP.
            If STyp = 3 Then
                ventout.fd(0, 525600) = beginnPT
                ventout.fd(1, 525600) = endPT
                ventout.fd(2, 525600) = beginnPG
                ventout.fd(3, 525600) = endPG
            ElseIf STyp = 10 Then
                ventout.fd(0, 525600) = beginnPT
                ventout.fd(1, 525600) = endPT
                If Period_Adaption = 0 Then
                    ventout.fd(2, 525600) = 1981
                    ventout.fd(3, 525600) = 1990
                Else
                    ventout.fd(2, 525600) = 1991
                    ventout.fd(3, 525600) = 2010
                End If
            ElseIf STyp = 5 Then
                If Period_Adaption = 0 Then
                    ventout.fd(0, 525600) = 1961
                    ventout.fd(1, 525600) = 1990
                    ventout.fd(2, 525600) = 1981
                    ventout.fd(3, 525600) = 1990
                Else
                    ventout.fd(0, 525600) = 2000
                    ventout.fd(1, 525600) = 2009
                    ventout.fd(2, 525600) = 1991
                    ventout.fd(3, 525600) = 2010
                End If
            Else
                ventout.fd(0, 525600) = beginnP
                ventout.fd(1, 525600) = endP
                ventout.fd(2, 525600) = beginnP
                ventout.fd(3, 525600) = endP
            End If
            ' Index 12 of these monthly arrays holds the annual value.
            ventout.fd(1, 525601) = ghi(12)
            ventout.fd(2, 525601) = tti(12)
            ventout.fd(3, 525601) = ffi(12)
            ventout.fd(1, 525602) = IZZone
            ventout.fd(2, 525602) = altitude
            Call Interpolation_quality_mnd()
            ' The ten-year extremes are stored as percent of the annual irradiance; for example,
            ' 1100 against 1000 gives 110. A zero annual value yields infinity or NaN, not an
            ' exception, because Single division does not throw.
            ventout.fd(3, 525602) = 100 * gh_10ymax / ghi(12)
            ventout.fd(0, 525602) = 100 * gh_10ymin / ghi(12)

            ventout.fd(0, 525603) = nearestGh_y1
            ventout.fd(1, 525603) = nearestGh_y2
            ventout.fd(2, 525603) = gh_quality_Ip
            ventout.fd(3, 525603) = Gh_share_satellite

            ventout.fd(0, 525604) = gh_variability

            get_meteo_valentin_min = ventout
        Catch ex As Exception
            ' A status already set (12, 13, 4 or a code from calculate_x) is kept. Only a run that
            ' had reached status 0 is marked -999.
            If ventout.fd IsNot Nothing AndAlso ventout.fd(0, 525601) = 0 Then ventout.fd(0, 525601) = -999
            get_meteo_valentin_min = ventout
        End Try
    End Function
    ''' <summary>
    ''' Loads station metadata for SIndex from the table that matches STyp into the shared location
    ''' and period globals. If the query returns no row, the globals keep their previous values; if
    ''' it returns several rows, the last one wins. Any error is replaced by an exception whose
    ''' message is "101".
    ''' </summary>
    Friend Sub read_wmonr_module1()
        If userdir = "" Then userdir = datadir
        Dim db As DbHelper
        db = New DbHelper(New ConnectionFactory(datadir).GetConnection, True)
        Try

            Dim SQLString As String
            Dim ladebefehl As SQLite.SQLiteDataReader
            If STyp = 3 Or STyp = 10 Then
                SQLString = "SELECT * FROM mn80xt_stations WHERE wmonr = " & SIndex & " and (STypdb = 3 or STypdb = 10)"
                ladebefehl = db.GetReader(SQLString)
                While ladebefehl.Read
                    '--------------------  Station(1)-Daten -------------------
                    SName = CStr(ladebefehl.Item("snamedb"))
                    latitude = CSng(ladebefehl.Item("lat"))
                    longitude = CSng(ladebefehl.Item("lon"))
                    altitude = CSng(ladebefehl.Item("alt"))
                    lokalProv = CShort(ladebefehl.Item("lokaldb"))
                    ' The zone from this table is stored negated, unlike the DRY_Stations branch
                    ' below, which stores it as read.
                    IZzoneProv = CSng(-ladebefehl.Item("izzonedb"))
                    ' Period_Adaption 0 takes the station's own temperature years; otherwise the
                    ' fixed pair 2000 to 2009 is used.
                    If Period_Adaption = 0 Then
                        beginnPT = CShort(ladebefehl.Item("tyearbeg"))
                        endPT = CShort(ladebefehl.Item("tyearend"))
                    Else
                        beginnPT = 2000
                        endPT = 2009
                    End If
                    If Period_AdaptionR = 0 Then
                        beginnPG = CShort(ladebefehl.Item("g1yearbeg"))
                        endPG = CShort(ladebefehl.Item("g1yearend"))
                    Else
                        beginnPG = CShort(ladebefehl.Item("g2yearbeg"))
                        endPG = CShort(ladebefehl.Item("g2yearend"))
                    End If
                    ' The 13 Param flags are copied from the station's yn_ columns in a fixed
                    ' order that the code after this depends on.
                    Param(0) = CShort(ladebefehl.Item("yn_ta1"))
                    Param(1) = CShort(ladebefehl.Item("yn_gh1"))
                    Param(2) = CShort(ladebefehl.Item("yn_ff1"))
                    Param(3) = CShort(ladebefehl.Item("yn_dd"))
                    Param(4) = CShort(ladebefehl.Item("yn_rr1"))
                    Param(5) = CShort(ladebefehl.Item("yn_sd"))
                    Param(6) = CShort(ladebefehl.Item("yn_td1"))
                    Param(7) = CShort(ladebefehl.Item("yn_rd"))
                    Param(8) = CShort(ladebefehl.Item("yn_ta2"))
                    Param(9) = CShort(ladebefehl.Item("yn_gh2"))
                    Param(10) = CShort(ladebefehl.Item("yn_ff2"))
                    Param(11) = CShort(ladebefehl.Item("yn_rr2"))
                    Param(12) = CShort(ladebefehl.Item("yn_td2"))
                End While
            ElseIf STyp = 1 Then
                SQLString = "SELECT * FROM DRY_Stations WHERE SIndexdb = " & SIndex
                ladebefehl = db.GetReader(SQLString)
                While ladebefehl.Read
                    '--------------------  Station(1)-Daten -------------------
                    SName = CStr(ladebefehl.Item("snamedb"))
                    latitude = CSng(ladebefehl.Item("lat"))
                    longitude = CSng(ladebefehl.Item("lon"))
                    altitude = CSng(ladebefehl.Item("alt"))
                    lokalProv = CShort(ladebefehl.Item("lokaldb"))
                    IZzoneProv = CSng(ladebefehl.Item("izzonedb"))
                    SKuerzel = CStr(ladebefehl.Item("Skuerzeldb"))
                    ' The first and last four characters of MetBasdb become the start and end
                    ' years. For a value such as "1961-1990" this gives 1961 and 1990, used for
                    ' both temperature and irradiance.
                    beginnPT = CShort(Left(CStr(ladebefehl.Item("MetBasdb")), 4))
                    endPT = CShort(Right(CStr(ladebefehl.Item("MetBasdb")), 4))
                    beginnPG = CShort(Left(CStr(ladebefehl.Item("MetBasdb")), 4))
                    endPG = CShort(Right(CStr(ladebefehl.Item("MetBasdb")), 4))
                    ' Stations whose period ends before 1995 set the first-period flags (indices
                    ' 0, 1, 2, 6). Later stations set the second-period flags (8, 9, 10, 12)
                    ' instead.
                    If endPT < 1995 Then
                        Param(0) = 1
                        Param(1) = 1
                        Param(2) = 1
                        Param(4) = 0
                        Param(6) = 1
                        Param(8) = 0
                        Param(9) = 0
                        Param(10) = 0
                        Param(11) = 0
                        Param(12) = 0
                    Else
                        Param(0) = 0
                        Param(1) = 0
                        Param(2) = 0
                        Param(4) = 0
                        Param(6) = 0
                        Param(8) = 1
                        Param(9) = 1
                        Param(10) = 1
                        Param(11) = 0
                        Param(12) = 1
                    End If
                    Param(3) = 1
                    Param(5) = 0
                    Param(7) = 0
                End While
            ElseIf STyp = 8 Then
                ' Rows from this table get fixed periods and fixed flags; only name, coordinates,
                ' altitude and zone are taken from the record.
                SQLString = "SELECT * FROM mn70_tmy3 WHERE wmonr = " & SIndex & ""
                ladebefehl = db.GetReader(SQLString)
                While ladebefehl.Read
                    '--------------------  Station(1)-Daten -------------------
                    SName = CStr(ladebefehl.Item("snamedb"))
                    latitude = CSng(ladebefehl.Item("lat"))
                    longitude = CSng(ladebefehl.Item("lon"))
                    altitude = CSng(ladebefehl.Item("alt"))
                    lokalProv = 0
                    IZzoneProv = CSng(ladebefehl.Item("izzonedb"))
                    beginnPT = 2000
                    endPT = 2009
                    beginnPG = 1991
                    endPG = 2010
                    Param(0) = 0
                    Param(1) = 0
                    Param(2) = 0
                    Param(3) = 1
                    Param(4) = 0
                    Param(5) = 0
                    Param(6) = 0
                    Param(7) = 0
                    Param(8) = 1
                    Param(9) = 1
                    Param(10) = 1
                    Param(11) = 0
                    Param(12) = 1
                End While
            End If


        Catch ex As Exception
            Dim myStringX As String = ex.Message
            ' The original message is kept only in a local and then discarded, so callers see just
            ' "101".
            Throw New Exception("101")

        End Try
    End Sub

    ''' <summary>
    ''' Carrier (8760,6)
    ''' </summary>
    Function get_meteo_carrier(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, tzone As Single, lage As Short, randomseedx As Short, datapath As String, codex As String) As mnd_class1.f8760_6s
        ' Same setup as the minute function, but the station type is always 5 and no station
        ' lookup is done.
        timesys = 0
        SHHIF = False
        SIndex = 0
        SName = "carrier"
        Fix_Albedo = -999
        STyp = 5
        Formattyp = 1
        TL_varied = True
        Tilt_model = 0 'Linke
        diffuse_model = 0
        tempvariante = 0
        yearx = 2005
        IZRMProv = -30
        gen_variante = 1

        outputdir = datadir
        horiname = ""
        Period_Adaption = 1
        Period_AdaptionR = 1
        RandomSeed = randomseedx
        FlAziDeg = 0
        FlNeigDeg = 0
        SetPlane(FlNeigDeg, FlAziDeg)
        Dim ventout As mnd_class1.f8760_6s = Nothing
        Try
            ventout.Initialize()
            ' Rows 0 to 4 receive hourly data. In row 5, only cells 0 to 7 are written (status and
            ' annual values); the rest stay -999.
            For ii As Int64 = 0 To 5
                For stunde As Int64 = 0 To 8759
                    ventout.fd(ii, stunde) = -999
                Next
            Next
            datadir = datapath
            If userdir = "" Then userdir = datapath
            If System.IO.File.Exists(userdir & "meteonorm8_small.sqlite") = False Then
                ventout.fd(5, 0) = 12
                Return ventout
            End If
            If Not codex = "<CARRIER-ACCESS-CODE>" Then
                ventout.fd(5, 0) = 13
                Return ventout
            End If
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, datadir)
            If tzone >= -12 Then
                IZzoneProv = tzone 'zone
            Else
                IZZone = calc_timezone(datadir, latitude, longitude)
                IZzoneProv = IZZone
            End If
            ' A negative lage is clamped to 0.
            If lage >= 0 Then lokalProv = lage Else lokalProv = 0
            SIndexProv = SIndex
            STypProv = STyp
            '   šberprŸfung auf Schalttag
            Monatsname_dll()
            DayNrofMonth_dll()
            Dim tl As Single
            tl = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            scenX = 0
            beginnPT = 2000
            endPT = 2009
            beginnPG = 1991
            endPG = 2010

            ' These monthly, extreme and annual accumulators are cleared so values from an earlier
            ' call cannot leak into this one.
            Ta_WiMo = 0
            Ta_SoMo = 0
            Gh_WiMo = 0
            Gh_SoMo = 0
            Ta_extr = 0
            gh_extr = 0
            Ta_year = 0
            Gh_year = 0

            ' Leap flags are set here instead of through FillSYTable. With yearx fixed at 2005,
            ' all 14 entries become 0.
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For I As Int64 = 0 To 13
                    sy(CInt(I)) = 1
                Next
            Else
                For I As Int64 = 0 To 13
                    sy(CInt(I)) = 0
                Next
            End If

            set_location_params_dll()

            ventout.fd(5, 0) = 0
            ' As in the minute function, a numeric exception message becomes the status in cell
            ' (5, 0); a non-numeric one ends in the outer handler. No ktmin generator runs for the
            ' hourly series.
            Try
                calculate_x()
            Catch ex As Exception
                ventout.fd(5, 0) = Fix(ex.Message)
            End Try

            Dim outIdx As Int64
            outIdx = -1
            ' With the non-leap flags, 365 days of 24 hours fill indices 0 to 8759 exactly.
            For iMon As Int16 = 0 To 11
                dpm = DaysPerMonth(iMon)
                For dofm = 0 To dpm - 1
                    dofy = CInt(dofm + tnr(iMon + 1, sy(iMon + 1)))
                    For hi = 0 To 23
                        outIdx += 1
                        ventout.fd(0, outIdx) = Bm(dofy, hi)
                        ventout.fd(1, outIdx) = dh(dofy, hi)
                        ventout.fd(2, outIdx) = ta(dofy, hi)
                        ventout.fd(3, outIdx) = prs(dofy, hi)
                        ventout.fd(4, outIdx) = mx(dofy, hi)
                    Next
                Next
            Next
            ' Row 5 gathers altitude and the annual (index 12) values of beam, diffuse,
            ' temperature, pressure, mx and global irradiance.
            ventout.fd(5, 1) = altitude
            ventout.fd(5, 2) = BmMonth(12)
            ventout.fd(5, 3) = DhMonth(12)
            ventout.fd(5, 4) = tti(12)
            ventout.fd(5, 5) = ppi(12)
            ventout.fd(5, 6) = mxmon(12)
            ventout.fd(5, 7) = ghi(12)

            get_meteo_carrier = ventout

        Catch ex As Exception
            ' Only a run that had reached status 0 is turned into -999; codes 12, 13 and
            ' calculation codes are kept.
            If ventout.fd IsNot Nothing AndAlso ventout.fd(5, 0) = 0 Then ventout.fd(5, 0) = -999
            get_meteo_carrier = ventout
        End Try
    End Function

End Module
