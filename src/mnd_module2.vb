' Entry points that load caller settings into shared module fields for a weather and
' solar-radiation generator, run one of the calculate_x family, and copy the resulting module
' arrays into fixed-size result tables of the mnd_class1 types. The table-returning functions
' mostly follow one order: preset the table to -999, set the directories, check the access code,
' store or clamp the location, plane and model options, read monthly imports and station data,
' settle the period years, read or compute the horizon, then calculate and copy out. A status
' travels inside each result table at a slot that function reserves, with 0 for success. The
' status-only variants return the same status as a Short and leave their results in the module
' fields. Because every call writes the same module fields, settings from one call can carry into
' the next; userdir, for example, is only set while it is still empty.
Imports PVModelling.MinuteSplitter

Public Module mnd_module2
    ''' <summary>
    ''' Period years shared by every entry point and read_wmonr: the PT pair is written to result
    ''' slots 0 and 1 and the PG pair to slots 2 and 3. Visual Basic ignores case, so endpg, endPg
    ''' and endPG further down all name this same endPG field, and endpt names endPT.
    ''' </summary>
    Dim beginnPT As Short, beginnPG As Short, endPT As Short, endPG As Short '990709
    ''' <summary>
    ''' Minimum number of present months (values above -999) an import row needs before the
    ''' check_importmon_variables routines take it. With 3, a row with values in only two months is
    ''' dropped and all twelve of its entries are set to -999. The field is declared As Object, so
    ''' each comparison against it is late-bound.
    ''' </summary>
    Dim imp_min As Object = 3
    'last change PT/PG 1981-1990 29.5.02


    '''' <summary>
    '''' Compute hourly time series
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>yearly, 12 monthly values and tables over day and time</returns>
    Public Function get_meteo_pvscout(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
                               ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short,
                               ByVal albedoF As Single,
                               ByVal stypt As Short, ByVal format As Short,
                               ByVal tlvar As Boolean, ByVal tlmo() As Single,
                               ByVal horname As String, ByVal scenario As Short,
                               ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                               ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                               ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal codex As String) As mnd_class1.f1232_168s
        ' Runs the hourly model once for the chosen plane, then sweeps 11 azimuths by 15 tilts and
        ' accumulates each plane's results into hist_schmiede through addup_solarschmiede. The
        ' result table has 168 rows by 1232 columns: rows 0..166 copy hist_schmiede, column 1230
        ' holds the period years, column 1231 holds the status in row 0 and twelve monthly blocks
        ' of 13 below it, and row 167 holds daily series and station settings.
        Dim fget1 As New mnd_class1.f1232_168s, ftrans As mnd_class1.f1232_168s

        ' option_tmy3 is cleared at the start of every entry point in this module, so a value left
        ' by another caller does not reach this run.
        option_tmy3 = False
        Try
            fget1.Initialize()

            ' Every cell starts at -999, so any slot the run never reaches, including the status
            ' cell, reads as missing when an exception cuts the run short.
            For i As Long = 0 To 167 '990901
                For j As Long = 0 To 1231
                    fget1.fd(i, j) = -999
                Next
            Next

            ' outpath is taken only when it is longer than three characters; an empty or very
            ' short value such as "C:" falls back to datapath. userdir is set only while empty, so
            ' the datapath of the first call that found it empty stays in use for later calls.
            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath       '130517

            ' A mismatched codex writes status 13 into the status cell and throws; the outer
            ' handler then returns the table as it is, with every other cell still -999.
            If codex <> "YOUR-ACCESS-CODE" Then
                fget1.fd(0, 1231) = 13 '130517 codex
                Throw New System.Exception("13")
            End If    '1130920
            ' stypt outside 1..199 leaves STyp at whatever value an earlier call left. The value 2
            ' is folded into 3, so stypt 2 and 3 behave the same in every branch below.
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            ' CLng throws on an ID that is not numeric; this happens before the status is set to
            ' 0, so the caller gets -999 at fd(0,1231). The number decides further down whether a
            ' station record is read, which happens for values above 100.
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            ' An altitude of -999 or lower asks Get_Altitude for the value at the position; any
            ' larger value is taken as given, even outside the documented range.
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            ' In a single-line If, every statement after Else belongs to the Else branch. For
            ' tzone -99, calc_timezone fills IZZone and IZzoneProv copies it; for tzone 1 only
            ' IZzoneProv is set and IZZone keeps the value from an earlier call.
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            ' CShort rounds izrmX to a whole number with halves going to the even neighbour, so
            ' -30.4 becomes -30 and -30.5 also becomes -30.
            IZRMProv = CShort(izrmX)
            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            ' Like azim above, an out-of-range inclination is not clamped but replaced by 0:
            ' inclin 95 gives a plane angle of 0, and azim 200 gives azimuth 0. check_orientation
            ' then works on the stored pair.
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1 '960409
            ' gen_varianteX outside 0..7 becomes 1, so a request for 9 quietly runs variant 1;
            ' temp_varianteX outside 0..5 becomes 0.
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0 '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                ' A value inside 0..1 is clamped to 0.05..0.9, so 0.02 is stored as 0.05 and 0.95
                ' as 0.9. A value outside 0..1, such as -1, stores -999 instead of a clamped
                ' value.
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            ' tlmo must have at least 13 elements because index 12 is read; a shorter array throws
            ' into the outer handler while the status is still -999. When tlmo(12) is 0.5 or less,
            ' TLxx_scs is called for the location and its return is kept only in the local tlx;
            ' otherwise tli takes the caller's array.
            TL_varied = tlvar : If tlmo(12) <= 0.5 Then Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude) Else tli = tlmo

            ' The winter, summer, extreme and yearly adjustment options and the random seed are
            ' copied as given, without any range check.
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX
            ''********************************
            check_importmon_variables(Impdata)
            ' Order matters here. check_importmon_variables, called just before, may already have
            ' set STyp to 7 for a complete monthly dh import; for an ID above 100 a non-positive
            ' stypt then resets STyp to 3 before read_wmonr loads the station record. For an ID of
            ' 100 or less, STyp 5 is used only when no type was set at all.
            If SIndex > 100 Then
                If stypt <= 0 Then STyp = 3
                read_wmonr()
            Else
                If STyp = 0 Then STyp = 5
            End If
            ' The provisional copies are taken after the import check and the station lookup, so
            ' STypProv holds the type as adjusted there rather than the raw stypt.
            SIndexProv = SIndex : STypProv = STyp

            ' FillSYTable fills sy from ImportDataStartMonth and yearx. Every later day loop
            ' indexes tnr with an entry of sy, so yearx has to be stored before this call.
            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)

            ' A positive scenario forces both period flags to 1 and pins all four period years to
            ' yearx, so yearx 2050 gives 2050..2050 for both pairs. Otherwise each period flag
            ' accepts only 0 or 1, and any other value becomes 1.
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            ' For non-scenario runs with STyp above 3 and not 10, the years come from the flags
            ' alone: 1961..1990 or 2000..2009 for the first pair, 1981..1990 or 1991..2010 for the
            ' second. STyp 3, 10 and 1 keep the years already in the fields, as read_wmonr left
            ' them when a station was read, while STyp 8 has its station years replaced here.
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            ' Negative model choices leave diffuse_model and Tilt_model at the values of the
            ' previous call. set_location_params_dll is called only after every location, plane
            ' and model field above has been stored.
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                ' An import failure returns at once with Fix(ex.Message) as the status, which
                ' expects the exception message to be a number. A message that is not numeric
                ' makes Fix throw in turn; the outer handler then returns the table with the
                ' status still -999.
                Try
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    fget1.fd(0, 1231) = Fix(ex.Message)
                    Return fget1 '180514
                End Try
            End If

            ' HorPt is cleared before the horizon is chosen. The name "auto" computes a horizon
            ' line, an empty name or "-999" skips the step, and any other text is handed to
            ' HoriChoose as a path.
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()

                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            ' tasasu_num runs when SHFGT5 is False or when HorPt is still 0 after the horizon
            ' step, for example when horname is empty.
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            ' The status becomes 0 only here, once all setup has passed; a throw earlier leaves
            ' -999 or 13 in this cell.
            fget1.fd(0, 1231) = 0
            Try
                ' calculate_x runs once for the plane given by the caller. The sweep below then
                ' works on the state it leaves, changing only the plane at each step, and its
                ' first action is to clear hist_schmiede.
                calculate_x()  '180607
                '=================================================================================================================================
                Dim iaz As Long, iaz1 As Short : iaz1 = 0

                ' All 167 rows of the sweep table (the plane rows, the temperature sums in 165 and the
                ' minute counts in 166) are zeroed, so nothing from an earlier call remains.
                For iaz1 = 0 To 166
                    For ih As Short = 0 To 1229
                        hist_schmiede(iaz1, ih) = 0
                    Next
                Next
                ' ktmin_gen2 runs once before the sweep, so all 165 planes of the sweep start from
                ' the same state it leaves.
                ktmin_gen2()

                ' iaz 0..10 maps to the azimuths 180, 150, 120, 90, then 75, 60, 45, 30, then 20,
                ' 10, 0. For iaz 5 the middle rule gives 180 - (5 * 15 + 45) = 60. The three index
                ' ranges do not overlap, so exactly one assignment fires for each step.
                For iaz = 0 To 10
                    If iaz >= 0 And iaz <= 3 Then FlAziDeg = 180 - iaz * 30
                    If iaz >= 4 And iaz <= 7 Then FlAziDeg = 180 - (iaz * 15 + 45)
                    If iaz >= 8 And iaz <= 10 Then FlAziDeg = 180 - (iaz * 10 + 80)
                    ' iy 0..12 gives tilts 0 to 60 in steps of 5, and iy 13 and 14 give 13 * 15 -
                    ' 120 = 75 and 90. Together with the azimuth loop this makes 11 * 15 = 165
                    ' planes.
                    For iy As Short = 0 To 14

                        If iy <= 12 Then FlNeigDeg = iy * 5
                        If iy >= 13 Then FlNeigDeg = iy * 15 - 120
                        ' SetPlane must take the new angles before diffuse_dirint works on them.
                        ' addup_solarschmiede then adds into row 15 * iaz + iy, which runs from 0
                        ' to 164; iaz 2 with iy 4 goes to row 34.
                        SetPlane(FlNeigDeg, FlAziDeg)
                        diffuse_dirint()
                        iaz1 = 15 * iaz + iy : addup_solarschmiede(iaz1)
                    Next

                Next

            Catch ex As Exception
                ' A failure in the calculation or in the sweep records its status but does not
                ' stop the copy below, which then takes whatever hist_schmiede and the monthly
                ' arrays hold at that moment.
                fget1.fd(0, 1231) = StatusFromException(ex) '140225
            End Try

            ' Rows 0..166 and columns 0..1229 mirror hist_schmiede one to one. Columns 1230 and
            ' 1231 of these rows are not part of the copy and are filled separately below.
            For monx As Long = 0 To 166
                For iyx As Long = 0 To 1229
                    fget1.fd(monx, iyx) = hist_schmiede(monx, iyx)
                Next
            Next

            ' Column 1230, rows 0..3: temperature begin and end, then radiation begin and end. For
            ' STyp 5 the temperature years follow Period_Adaption and the radiation years the
            ' radiation period.
            If STyp = 3 Or STyp = 10 Then
                fget1.fd(0, 1230) = beginnPT : fget1.fd(1, 1230) = endPT : fget1.fd(2, 1230) = beginnPG : fget1.fd(3, 1230) = endPG
            ElseIf STyp = 5 Then
                ' Both branches of this single-line If write all four slots; only the first pair
                ' differs, 1961..1990 for flag 0 and 2000..2009 otherwise, while slots 2 and 3
                ' always take beginnPG and endPG.
                If Period_Adaption = 0 Then fget1.fd(0, 1230) = 1961 : fget1.fd(1, 1230) = 1990 : fget1.fd(2, 1230) = beginnPG : fget1.fd(3, 1230) = endPG Else fget1.fd(0, 1230) = 2000 : fget1.fd(1, 1230) = 2009 : fget1.fd(2, 1230) = beginnPG : fget1.fd(3, 1230) = endPG '130810/130729    
            Else
                ' Any other station type, such as 1 or 7, reports the four fields exactly as they
                ' stand after the period block and the station lookup.
                fget1.fd(0, 1230) = beginnPT : fget1.fd(1, 1230) = endPT : fget1.fd(2, 1230) = beginnPG : fget1.fd(3, 1230) = endPG '130729
            End If

            ' Column 1231 holds twelve blocks of 13 entries each, indices 0..11 plus index 12,
            ' starting at rows 1, 14, 27 and so on up to 144; row 0 stays the status. For example
            ' tti(5) lands at row 92 + 5 = 97 and maxti(12) at row 156.
            For i As Short = 0 To 12
                fget1.fd(1 + i, 1231) = ddi(i)
                fget1.fd(14 + i, 1231) = rdi(i)
                fget1.fd(27 + i, 1231) = ghmonth(i)
                fget1.fd(40 + i, 1231) = DhMonth(i)
                fget1.fd(53 + i, 1231) = rri(i)
                fget1.fd(66 + i, 1231) = sdi(i)
                fget1.fd(79 + i, 1231) = ffi(i)
                fget1.fd(92 + i, 1231) = tti(i)
                fget1.fd(105 + i, 1231) = tamindm(i)
                fget1.fd(118 + i, 1231) = tamaxdm(i)
                fget1.fd(131 + i, 1231) = minti(i)
                fget1.fd(144 + i, 1231) = maxti(i)

            Next

            ' Row 167 lies outside the hist_schmiede copy. i runs to 365, so ghdm fills columns
            ' 0..365 and taday columns 370..735, leaving 366..369 at -999.
            For i As Long = 0 To 365
                fget1.fd(167, i) = ghdm(i) '090827 Could be replaced by tableFd 
                fget1.fd(167, i + 370) = taday(i)  '090827
            Next

            ' Val turns each NearestStation entry into a number and gives 0 for text that does not
            ' begin with a digit. The six entries of each list take columns 900..905 and 906..911,
            ' and the single settings follow in columns 912 to 925.
            For i As Short = 0 To 5
                fget1.fd(167, 900 + i) = Val(NearestStationGh(i))
                fget1.fd(167, 906 + i) = Val(NearestStationTa(i))
            Next
            fget1.fd(167, 912) = NStatGhFlag
            fget1.fd(167, 913) = NStatTaFlag
            fget1.fd(167, 914) = snowdaysMorning
            fget1.fd(167, 915) = snmax
            fget1.fd(167, 916) = IZRM
            fget1.fd(167, 917) = IZZone
            fget1.fd(167, 918) = gh_trend
            fget1.fd(167, 919) = gh_variability
            fget1.fd(167, 920) = gh_quality
            fget1.fd(167, 921) = gh_endperiod
            fget1.fd(167, 922) = gh_duration
            fget1.fd(167, 923) = gh_dist_nearest_stats
            fget1.fd(167, 924) = tt_dist_nearest_stats
            fget1.fd(167, 925) = SHF
            '************************************************************************
            ftrans = fget1

        Catch ex As Exception
            ' On any failure not caught earlier, the partly filled table is returned; its status
            ' cell shows whatever value was last written there, -999, 13, 0 or a calculation code.
            ftrans = fget1
            Exit Try
        End Try
        Return ftrans
    End Function


    '''' <summary>
    '''' Compute minute time series
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>minute data ghmi,hs,Gh,dhmi,gkmi,dkmi,pvmi,ta,ff,ghmp,tami; periods in 0..3,527040 and monthly values in 8,j</returns>
    Public Function get_meteo_min(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
   ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short,
   ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short,
   ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short,
    ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
   ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
   ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal codex As String) As mnd_class1.f527043_11s
        ' Minute version of the hourly entry points: the same setup, then a minute generator
        ' chosen by gen_variante, the diffuse split and calc_pv_min. The 11 by 527043 table keeps
        ' one column per minute of a 366-day year, 366 * 1440 = 527040, then the period years in
        ' column 527040 and the status at fd(0,527041). Monthly values and settings are written
        ' into row 8 from column 10000.
        Dim fget1 As New mnd_class1.f527043_11s, ftrans As mnd_class1.f527043_11s
        option_tmy3 = False

        Try
            fget1.Initialize()

            ' All 11 rows are preset to -999, including the two trailing columns, so in a year
            ' shorter than 366 days the last 1440 minute columns stay at -999.
            For i As Long = 0 To 10
                For j As Long = 0 To 527042
                    fget1.fd(i, j) = -999
                Next

            Next

            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath        '130517

            ' This function checks the codex against its own code, separate from the hourly
            ' functions; a mismatch writes 13 at fd(0,527041) and throws into the outer handler.
            If codex <> "YOUR-MINUTE-ACCESS-CODE" Then
                fget1.fd(0, 527041) = 13 '130517  codex 
                Throw New System.Exception("13")
            End If    '1130920
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            IZRMProv = CShort(izrmX)
            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 11 Then gen_variante = gen_varianteX Else gen_variante = 1 '130522
            ' Unlike the hourly entry points, gen_varianteX is accepted up to 11 here, which is
            ' what allows the generator choice below to reach its branch for 11.
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0  '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            ' As elsewhere, tlmo(12) at or below 0.5 asks TLxx_scs for the location instead of
            ' taking the caller's array, and tlmo needs at least 13 elements.
            TL_varied = tlvar : If tlmo(12) <= 0.5 Then Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude) Else tli = tlmo

            ' '''''''''''''''''''''''
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX
            ''********************************
            check_importmon_variables(Impdata)
            ' The station type settles in the same order as in get_meteo_pvscout: an import may
            ' set 7, a station ID above 100 with non-positive stypt resets to 3 and reads the
            ' station, a small ID with no type gets 5.
            If SIndex > 100 Then
                If stypt <= 0 Then STyp = 3
                read_wmonr()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex : STypProv = STyp

            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            ' The fixed period years apply only to non-scenario runs with STyp above 3 and not 10,
            ' as in the other entry points.
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                Try
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    ' Import failures report through Fix(ex.Message) at fd(0,527041), the status
                    ' cell of this table, instead of fd(0,1231).
                    fget1.fd(0, 527041) = Fix(ex.Message)
                    Return fget1 '180514
                End Try

            End If
            '**********************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If

            ' tasasu_num runs when SHFGT5 is False or HorPt stayed 0 after the horizon step, the
            ' same rule as in the hourly functions.
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(0, 527041) = 0
            Try

                calculate_x()
                ' After calculate_x, gen_variante 7 uses ktmin_gen3, 11 uses ktmin_gen5, and every
                ' other accepted value, including the fallback 1, uses ktmin_gen6. HorizonMode
                ' then chooses the horizon-aware diffuse split before calc_pv_min runs.
                If gen_variante = 7 Then
                    ktmin_gen3()
                ElseIf gen_variante = 11 Then
                    ktmin_gen5()
                Else
                    ktmin_gen6()
                End If
                If HorizonMode Then
                    diffuse_dirint_horizon_mode()
                Else
                    diffuse_dirint()
                End If
                calc_pv_min()

            Catch ex As Exception
                fget1.fd(0, 527041) = StatusFromException(ex) '140225
            End Try

            Dim idmin, imin As Long
            Dim monx As Short

            ' idmin starts at -1 and is raised before each write, so the first minute of the first
            ' day lands in column 0 and the last minute of a 366-day year in column 527039.
            idmin = -1
            For monx = 0 To 11
                ' dofy is built from dofm plus the tnr entry for month monx + 1 and its sy entry.
                ' SetDay must run for each day before SetHour and Sonnenwinkel are called for its
                ' hours.
                dpm = CShort(DaysPerMonth(monx))

                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monx + 1, sy(monx + 1))
                    SetDay(dofy)
                    For hi = 0 To 23
                        SetHour(hi, True)
                        ' Sonnenwinkel receives the fractional hour, so hi 13 and imin 25 give 13
                        ' + 25 / 60 = 13.4167, and the minute arrays for that minute are read at
                        ' hi * 60 + imin = 805.
                        For imin = 0 To 59  '130729 <60
                            Sonnenwinkel(hi + imin / 60, False)
                            ' The minute index advances before any value is written. hs is stored
                            ' only while sinhs is positive; every other minute reports 0 in row 1.
                            idmin = idmin + 1
                            'Änderung 20130929
                            If sinhs > 0 Then
                                fget1.fd(1, idmin) = hs
                            Else
                                fget1.fd(1, idmin) = 0
                            End If

                            ' Rows 2, 7, 8 and 9 read arrays indexed by dofy and hi alone, so each
                            ' of those values repeats across all 60 minutes of its hour; rows 0,
                            ' 3, 4, 5, 6 and 10 read per-minute arrays.
                            fget1.fd(0, idmin) = ghmi(dofy, hi * 60 + imin)
                            fget1.fd(2, idmin) = Gh(dofy, hi)
                            fget1.fd(3, idmin) = dhmi(dofy, hi * 60 + imin)
                            fget1.fd(4, idmin) = gkmi(dofy, hi * 60 + imin)
                            fget1.fd(5, idmin) = dkmi(dofy, hi * 60 + imin)
                            fget1.fd(6, idmin) = pvmi(dofy, hi * 60 + imin)
                            fget1.fd(7, idmin) = ta(dofy, hi)
                            fget1.fd(8, idmin) = ff(dofy, hi)
                            fget1.fd(9, idmin) = ghmp(dofy, hi)
                            fget1.fd(10, idmin) = tami(dofy, hi * 60 + imin)
                        Next
                    Next
                Next

            Next

            ' The period years go to rows 0..3 of column 527040, using the same station-type rules
            ' as the hourly tables.
            If STyp = 3 Or STyp = 10 Then
                fget1.fd(0, 527040) = beginnPT : fget1.fd(1, 527040) = endPT : fget1.fd(2, 527040) = beginnPG : fget1.fd(3, 527040) = endPG
            ElseIf STyp = 5 Then
                If Period_Adaption = 0 Then fget1.fd(0, 527040) = 1961 : fget1.fd(1, 527040) = 1990 : fget1.fd(2, 527040) = beginnPG : fget1.fd(3, 527040) = endPG Else fget1.fd(0, 527040) = 2000 : fget1.fd(1, 527040) = 2009 : fget1.fd(2, 527040) = beginnPG : fget1.fd(3, 527040) = endPG '130810/130729    
            Else
                fget1.fd(0, 527040) = beginnPT : fget1.fd(1, 527040) = endPT : fget1.fd(2, 527040) = beginnPG : fget1.fd(3, 527040) = endPG '130729
            End If

            ' Monthly blocks of 13 go into row 8 from column 10000: ddi at 10000..10012, rdi from
            ' 10013, ghhmonth from 10026, dhhmonth from 10039, rri from 10052 and sdi from 10065.
            ' These columns lie inside the minute range and are written after the minute loop, so
            ' they replace the row 8 values stored there.
            For i As Short = 0 To 12
                fget1.fd(8, i + 10000) = ddi(i)
                fget1.fd(8, i + 13 + 10000) = rdi(i)
            Next

            For i As Short = 0 To 12
                fget1.fd(8, i + 26 + 10000) = ghhmonth(i)
                fget1.fd(8, i + 39 + 10000) = dhhmonth(i)
            Next

            For i As Short = 0 To 12
                fget1.fd(8, i + 52 + 10000) = rri(i)
                fget1.fd(8, i + 65 + 10000) = sdi(i) '130729
            Next

            ' The six entries of each station list sit at 10100..10105 and 10110..10115, the flags
            ' and counters at 10300..10305, and the radiation statistics and SHF at 10400..10407.
            For i As Short = 0 To 5
                fget1.fd(8, i + 100 + 10000) = Val(NearestStationGh(i))
                fget1.fd(8, i + 110 + 10000) = Val(NearestStationTa(i))
            Next
            fget1.fd(8, 10300) = NStatGhFlag
            fget1.fd(8, 10301) = NStatTaFlag
            fget1.fd(8, 10302) = snowdaysMorning
            fget1.fd(8, 10303) = snmax
            fget1.fd(8, 10304) = IZRM
            fget1.fd(8, 10305) = IZZone
            fget1.fd(8, 10400) = gh_trend
            fget1.fd(8, 10401) = gh_variability
            fget1.fd(8, 10402) = gh_quality
            fget1.fd(8, 10403) = gh_endperiod
            fget1.fd(8, 10404) = gh_duration
            fget1.fd(8, 10405) = gh_dist_nearest_stats
            fget1.fd(8, 10406) = tt_dist_nearest_stats
            fget1.fd(8, 10407) = SHF

            '************************************************************************
            ftrans = fget1

        Catch ex As Exception
            ftrans = fget1
            Exit Try

        End Try
        Return ftrans
    End Function

    '''' <summary>
    '''' Compute hourly time series. Only the error code is returned. Minimum function with all parameters to use from DLL
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>error code, 0 if successful</returns>
    Public Function get_meteo_gk4_h(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
                                 ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short,
                                  ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short,
                                    ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short,
                                    ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                    ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                     ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal codex As String) As Short
        ' Runs the same setup and calculate_x as the table-returning functions but hands back only
        ' a status: 0 on success, 13 for a wrong codex, or the value of StatusFromException when
        ' the import or the calculation fails. The computed series remain in the module fields
        ' after the call.
        Dim fget0 As Short
        option_tmy3 = False

        Try

            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517

            If codex <> "YOUR-ACCESS-CODE" Then
                fget0 = 13 '130517 codex 
                Throw New System.Exception("13")
            End If    '130517 codex
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If
            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            ' A non-numeric ID makes CLng throw while fget0 is still 0, so the outer handler
            ' reports -999.
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            IZRMProv = CShort(izrmX)

            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1 '130522
            ' The accepted ranges match the hourly table functions: gen_varianteX 0..7,
            ' temp_varianteX 0..5.
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0   '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            TL_varied = tlvar : If tlmo(12) <= 0.5 Then Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude) Else tli = tlmo

            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX
            ''********************************
            check_importmon_variables(Impdata)
            If SIndex > 100 Then
                If stypt <= 0 Then STyp = 3
                read_wmonr()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex : STypProv = STyp

            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                Try
                    ' Here an import failure is converted through StatusFromException, not through
                    ' Fix(ex.Message) as in the table functions.
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    fget0 = StatusFromException(ex)
                    Return fget0 '180514
                End Try
            End If

            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            ' fget0 moves to 0 only once setup has passed; the calculation below may still replace
            ' it.
            fget0 = 0
            Try
                ' Only calculate_x runs here; no plane sweep, minute generation or copy follows.
                calculate_x()  '180607

            Catch ex As Exception
                fget0 = StatusFromException(ex)
            End Try

            ' This Return inside the Try ends the normal path; the outer handler's Return is
            ' reached only after a setup failure.
            Return fget0

        Catch ex As Exception
            ' A failure in setup returns -999, unless code 13 was set first.
            If fget0 = 0 Then fget0 = -999
            Return fget0
        End Try
    End Function

    '''' <summary>
    '''' Compute hourly time series. Only hourly table returned
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name of horizon file in the output directory</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>hourly data in 0..28 and 30, periods, monthly values and settings in 29</returns>
    Public Function get_meteo_gk4_ho(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
                                 ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short,
                                  ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short,
                                  ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                    ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                  ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal astol As Boolean, ByVal codex As String) As mnd_class1.f8784_31s
        ' Hourly table of 31 rows by 8784 columns. Rows 0..28 and 30 hold one column per hour of
        ' the year; row 29 holds the status at column 0, the period years at columns 1..4, then
        ' monthly values and settings from column 10 onward.
        Dim fget1 As New mnd_class1.f8784_31s, ftrans As mnd_class1.f8784_31s
        option_tmy3 = False

        Try
            fget1.Initialize()
            For i As Long = 0 To 29
                For j As Long = 0 To 8783
                    fget1.fd(i, j) = -999
                Next
            Next i

            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517
            '130517 codex 
            If codex <> "YOUR-ACCESS-CODE" Then
                ' The status lives at fd(29,0), the first cell of the settings row, rather than in
                ' a data row.
                fget1.fd(29, 0) = 13 '130517
                Throw New System.Exception("13")
            End If    '1130920
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            IZRMProv = CShort(izrmX)
            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1  '130522
            ' The accepted option ranges are the same as in get_meteo_pvscout, gen_varianteX 0..7
            ' and temp_varianteX 0..5.
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0  '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            TL_varied = tlvar : If tlmo(12) <= 0.5 Then Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude) Else tli = tlmo

            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX
            ''********************************
            check_importmon_variables(Impdata)
            ' As in the other station-based functions, an ID above 100 reads the station record
            ' and a non-positive stypt sets STyp 3 first.
            If SIndex > 100 Then
                If stypt <= 0 Then STyp = 3
                read_wmonr()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex : STypProv = STyp

            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                Try
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    ' An import failure stores Fix(ex.Message) at fd(29,0) and returns; a message
                    ' that is not numeric makes Fix throw, and the outer handler returns the table
                    ' with -999 there.
                    fget1.fd(29, 0) = Fix(ex.Message)
                    Return fget1 '180514
                End Try
            End If
            '*****************************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    ' Here horname is a file name relative to outputdir and is joined by plain
                    ' concatenation, so outputdir must end with a path separator; "out\" with
                    ' "h.hor" becomes "out\h.hor".
                    Dim fw As String = outputdir & horname '090719
                    HoriChoose(fw) '130328
                End If
            End If
            '*****************************************
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(29, 0) = 0
            Try
                ' A failure in calculate_x records its status at fd(29,0) and the copy loop below
                ' still runs on whatever the module arrays hold.
                calculate_x()  '180607
                '*************************************************************************
            Catch ex As Exception
                fget1.fd(29, 0) = StatusFromException(ex)
            End Try
            '*************************************************************************
            Dim ya As Long
            Dim i31(12) As Single : i31(12) = 0
            ya = -1

            ' ya starts at -1 and is raised before each hour, so a 365-day year fills columns
            ' 0..8759 and a 366-day year 0..8783. SetDay and SetHour run before each copy, and
            ' every array is read at dofy and hi except snt, which takes the running index ya.
            For monx As Short = 0 To 11
                i31(monx) = 0
                dpm = CShort(DaysPerMonth(monx)) : i31(monx) = 0
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monx + 1, sy(monx + 1))
                    SetDay(dofy)

                    For hi = 0 To 23
                        SetHour(hi, True)
                        ya = ya + 1
                        fget1.fd(0, ya) = ta(dofy, hi)
                        fget1.fd(1, ya) = prs(dofy, hi)
                        fget1.fd(2, ya) = rh(dofy, hi)
                        fget1.fd(3, ya) = ppt(dofy, hi)
                        fget1.fd(4, ya) = ff(dofy, hi)
                        fget1.fd(5, ya) = ffx(dofy, hi)
                        fget1.fd(6, ya) = dd(dofy, hi)
                        fget1.fd(7, ya) = tsurf(dofy, hi)
                        fget1.fd(8, ya) = bew(dofy, hi)
                        fget1.fd(9, ya) = Gh(dofy, hi)
                        fget1.fd(10, ya) = dh(dofy, hi)
                        fget1.fd(11, ya) = Bm(dofy, hi)
                        ' GkHel entries 1..4 go to result rows 12..15, with dofy and hi as the
                        ' remaining indices.
                        fget1.fd(12, ya) = GkHel(1, dofy, hi)
                        fget1.fd(13, ya) = GkHel(2, dofy, hi)
                        fget1.fd(14, ya) = GkHel(3, dofy, hi)
                        fget1.fd(15, ya) = GkHel(4, dofy, hi)
                        ' rhody is indexed by day alone, so all 24 hours of a day carry the same
                        ' value in row 16.
                        fget1.fd(16, ya) = rhody(dofy)
                        fget1.fd(17, ya) = ird(dofy, hi)
                        fget1.fd(18, ya) = irv(dofy, hi)
                        fget1.fd(19, ya) = ehx(dofy, hi)
                        fget1.fd(20, ya) = td(dofy, hi)
                        fget1.fd(21, ya) = epy(dofy, hi)
                        fget1.fd(22, ya) = mx(dofy, hi)
                        fget1.fd(23, ya) = tatf(dofy, hi)
                        fget1.fd(24, ya) = Gkh(dofy, hi)
                        fget1.fd(25, ya) = Dkh(dofy, hi)
                        fget1.fd(26, ya) = BMh(dofy, hi)
                        fget1.fd(27, ya) = sd(dofy, hi)
                        fget1.fd(28, ya) = snt(ya)
                        fget1.fd(30, ya) = albedo(dofy, hi)
                    Next hi
                Next dofm
                i31(monx) = i31(monx) / (dpm * 24)
                i31(12) = i31(12) + i31(monx)
            Next monx

            i31(12) = i31(12) / 12

            ' The period years fill fd(29,1) to fd(29,4) under the same station-type rules as the
            ' other tables.
            If STyp = 3 Or STyp = 10 Then
                fget1.fd(29, 1) = beginnPT : fget1.fd(29, 2) = endPT : fget1.fd(29, 3) = beginnPG : fget1.fd(29, 4) = endPG
            ElseIf STyp = 5 Then
                If Period_Adaption = 0 Then fget1.fd(29, 1) = 1961 : fget1.fd(29, 2) = 1990 : fget1.fd(29, 3) = beginnPG : fget1.fd(29, 4) = endPG Else fget1.fd(29, 1) = 2000 : fget1.fd(29, 2) = 2009 : fget1.fd(29, 3) = beginnPG : fget1.fd(29, 4) = endPG '130810/130729    
            Else
                fget1.fd(29, 1) = beginnPT : fget1.fd(29, 2) = endPT : fget1.fd(29, 3) = beginnPG : fget1.fd(29, 4) = endPG '130729
            End If

            '**************************
            For i As Short = 0 To 12
                ' Monthly blocks of 13 sit in row 29 at columns 10..22 for ddi and 23..35 for rdi;
                ' the next loop puts ghhmonth at 114..126 and dhhmonth at 127..139, and the
                ' columns in between stay -999.
                fget1.fd(29, 10 + i) = ddi(i)
                fget1.fd(29, 23 + i) = rdi(i)
            Next

            For i As Short = 0 To 12
                fget1.fd(29, 114 + i) = ghhmonth(i)
                fget1.fd(29, 127 + i) = dhhmonth(i)
            Next

            For i As Short = 0 To 5
                ' The station lists take columns 200..211, the flags and counters 300..305, and
                ' the radiation statistics and SHF 400..407; get_meteo_spectral uses the same
                ' column layout in its row 20.
                fget1.fd(29, 200 + i) = Val(NearestStationGh(i))
                fget1.fd(29, 206 + i) = Val(NearestStationTa(i))
            Next
            fget1.fd(29, 300) = NStatGhFlag
            fget1.fd(29, 301) = NStatTaFlag
            fget1.fd(29, 302) = snowdaysMorning
            fget1.fd(29, 303) = snmax
            fget1.fd(29, 304) = IZRM
            fget1.fd(29, 305) = IZZone
            fget1.fd(29, 400) = gh_trend
            fget1.fd(29, 401) = gh_variability
            fget1.fd(29, 402) = gh_quality
            fget1.fd(29, 403) = gh_endperiod
            fget1.fd(29, 404) = gh_duration
            fget1.fd(29, 405) = gh_dist_nearest_stats
            fget1.fd(29, 406) = tt_dist_nearest_stats
            fget1.fd(29, 407) = SHF
            '************************************************************************

            ftrans = fget1
            If outpath.Length > 0 Then
            End If

        Catch ex As Exception
            ftrans = fget1
            Exit Try

        End Try
        Return ftrans
    End Function


    '''' <summary>
    '''' Compute hourly time series. Returns a table with G0,Dh,Ta 
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>hourly Gh,Bm,Dh,Ta,Td, UV and wind data, the monthly values of UV and the meteo settings in 20</returns>
    Public Function get_meteo_spectral(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
                                 ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short,
                                  ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short,
                                  ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                    ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                  ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal codex As String) As mnd_class1.f8784_21s
        ' Hourly table of 21 rows by 8784 columns. Rows 0..5 and 7..18 take hourly series; row 20
        ' holds the status at column 0, the period years at 1..4, ten monthly blocks from column
        ' 10 and station settings from 200. Rows 6 and 19 are not written and keep -999.
        Dim fget1 As New mnd_class1.f8784_21s, ftrans As mnd_class1.f8784_21s
        option_tmy3 = False

        Try
            fget1.Initialize()
            For i As Long = 0 To 20
                For j As Long = 0 To 8783
                    fget1.fd(i, j) = -999
                Next
            Next i

            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517

            If codex <> "YOUR-ACCESS-CODE" Then
                ' A wrong codex writes 13 at fd(20,0) and throws, so the caller sees 13 there and
                ' -999 in every other cell.
                fget1.fd(20, 0) = 13 '130517 codex 
                Throw New System.Exception("13")
            End If    '1130920
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            IZRMProv = CShort(izrmX)
            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1  '130522
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0   '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            ' The tlmo rule is the same as in the other entry points: index 12 at or below 0.5
            ' triggers the TLxx_scs call.
            TL_varied = tlvar : If tlmo(12) <= 0.5 Then Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude) Else tli = tlmo

            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX
            ''********************************
            check_importmon_variables(Impdata)
            If SIndex > 100 Then
                If stypt <= 0 Then STyp = 3
                read_wmonr()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex : STypProv = STyp

            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX  '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                Try
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    ' The status cell for an import failure is fd(20,0) in this table.
                    fget1.fd(20, 0) = Fix(ex.Message)
                    Return fget1 '180514
                End Try
            End If
            '*****************************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(20, 0) = 0
            Try
                ' calculate_x runs for the caller's plane; the UV and PAR arrays copied below are
                ' read after it, whether or not it finished.
                calculate_x()  '180607
                '*************************************************************************
            Catch ex As Exception
                fget1.fd(20, 0) = StatusFromException(ex)
            End Try

            Dim id0h As Long
            Dim monx As Short

            ' id0h starts at -1 and is raised before each write, so the first hour goes to column
            ' 0. Unlike the gk4_ho loop, SetDay and SetHour are not called here; the values are
            ' read straight from the arrays at dofy and hi.
            id0h = -1
            For monx = 0 To 11
                dpm = CShort(DaysPerMonth(monx))
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monx + 1, sy(monx + 1))
                    For hi = 0 To 23
                        id0h = id0h + 1
                        fget1.fd(0, id0h) = Gh(dofy, hi)
                        fget1.fd(1, id0h) = Bm(dofy, hi)
                        fget1.fd(2, id0h) = dh(dofy, hi)
                        fget1.fd(3, id0h) = ta(dofy, hi)
                        fget1.fd(4, id0h) = td(dofy, hi)
                        fget1.fd(5, id0h) = bew(dofy, hi)
                        fget1.fd(7, id0h) = gcuva(dofy, hi)
                        fget1.fd(8, id0h) = gcuvb(dofy, hi)
                        fget1.fd(9, id0h) = gcuve(dofy, hi)
                        fget1.fd(10, id0h) = Guva(dofy, hi)
                        fget1.fd(11, id0h) = guvb(dofy, hi)
                        fget1.fd(12, id0h) = guve(dofy, hi)
                        fget1.fd(13, id0h) = dd(dofy, hi)
                        fget1.fd(14, id0h) = ff(dofy, hi)
                        fget1.fd(15, id0h) = ghpar(dofy, hi)
                        fget1.fd(16, id0h) = duva(dofy, hi)
                        fget1.fd(17, id0h) = guvi(dofy, hi)
                        fget1.fd(18, id0h) = Gkh(dofy, hi)
                    Next hi
                Next dofm

            Next monx

            ' The period years go to fd(20,1)..fd(20,4) by the same station-type rules as the
            ' other tables.
            If STyp = 3 Or STyp = 10 Then
                fget1.fd(20, 1) = beginnPT : fget1.fd(20, 2) = endPT : fget1.fd(20, 3) = beginnPG : fget1.fd(20, 4) = endPG
            ElseIf STyp = 5 Then

                If Period_Adaption = 0 Then fget1.fd(20, 1) = 1961 : fget1.fd(20, 2) = 1990 : fget1.fd(20, 3) = beginnPG : fget1.fd(20, 4) = endPG Else fget1.fd(20, 1) = 2000 : fget1.fd(20, 2) = 2009 : fget1.fd(20, 3) = beginnPG : fget1.fd(20, 4) = endPG '130810/130729
            Else
                fget1.fd(20, 1) = beginnPT : fget1.fd(20, 2) = endPT : fget1.fd(20, 3) = beginnPG : fget1.fd(20, 4) = endPG
            End If
            ' Ten monthly blocks of 13 fill row 20 from column 10 to 139 without gaps: ddi, rdi,
            ' ghmonth, DhMonth, rri, sdi, ffi, Guvemm, ghhmonth, dhhmonth. Guvemm(12), the
            ' thirteenth entry of its block, sits at 101 + 12 = 113.
            For i As Short = 0 To 12
                fget1.fd(20, 10 + i) = ddi(i)
                fget1.fd(20, 23 + i) = rdi(i)
                fget1.fd(20, 36 + i) = ghmonth(i)
                fget1.fd(20, 49 + i) = DhMonth(i)
                fget1.fd(20, 62 + i) = rri(i)
                fget1.fd(20, 75 + i) = sdi(i)
                fget1.fd(20, 88 + i) = ffi(i)
                fget1.fd(20, 101 + i) = Guvemm(i)
                fget1.fd(20, 114 + i) = ghhmonth(i)
                fget1.fd(20, 127 + i) = dhhmonth(i)
            Next

            For i As Short = 0 To 5
                ' Station lists and settings use columns 200..211, 300..305 and 400..407, matching
                ' the gk4_ho layout.
                fget1.fd(20, 200 + i) = Val(NearestStationGh(i))
                fget1.fd(20, 206 + i) = Val(NearestStationTa(i))
            Next
            fget1.fd(20, 300) = NStatGhFlag
            fget1.fd(20, 301) = NStatTaFlag
            fget1.fd(20, 302) = snowdaysMorning
            fget1.fd(20, 303) = snmax
            fget1.fd(20, 304) = IZRM
            fget1.fd(20, 305) = IZZone
            fget1.fd(20, 400) = gh_trend
            fget1.fd(20, 401) = gh_variability
            fget1.fd(20, 402) = gh_quality
            fget1.fd(20, 403) = gh_endperiod
            fget1.fd(20, 404) = gh_duration
            fget1.fd(20, 405) = gh_dist_nearest_stats
            fget1.fd(20, 406) = tt_dist_nearest_stats
            fget1.fd(20, 407) = SHF

            '************************************************************************
            ftrans = fget1

        Catch ex As Exception
            ftrans = fget1

            Exit Try

        End Try
        Return ftrans
    End Function

    '''' <summary>
    '''' Compute hourly time series. Returns table n1,n2
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>gn1 and gn2 in hourly resolution</returns>
    Public Function get_meteo_tiltmove(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
                                 ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short,
                                 ByVal tlvar As Boolean, ByVal tlmo() As Single,
                                 ByVal horname As String, ByVal scenario As Short,
                                 ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                    ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                  ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal codex As String) As mnd_class1.f8784_2s
        ' Returns gn1 in row 0 and gn2 in row 1 for every hour of the year. Before calculate_x it
        ' forces Formattyp to 5 and sets ParamX(32), whatever format the caller passed. The status
        ' shares fd(1,0) with the first hour of row 1.
        Dim fget1 As New mnd_class1.f8784_2s, ftrans As mnd_class1.f8784_2s

        option_tmy3 = False

        Try
            fget1.Initialize()
            For i As Long = 0 To 1
                For j As Long = 0 To 8783
                    fget1.fd(i, j) = -999
                Next
            Next i

            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517
            If codex <> "YOUR-ACCESS-CODE" Then
                ' The status cell of this table is fd(1,0); the copy loop below never overwrites
                ' it.
                fget1.fd(1, 0) = 13 '130517 codex 
                Throw New System.Exception("13")
            End If    '1130920
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            IZRMProv = CShort(izrmX)
            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1 '130522
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0  '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            TL_varied = tlvar
            ' Same tlmo rule as elsewhere, written as a block If: index 12 at or below 0.5 calls
            ' TLxx_scs, otherwise tli takes tlmo.
            If tlmo(12) <= 0.5 Then
                Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            Else
                tli = tlmo
            End If
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX
            ''********************************
            check_importmon_variables(Impdata)
            If SIndex > 100 Then
                If stypt <= 0 Then STyp = 3
                read_wmonr()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex : STypProv = STyp

            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                Try
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    ' An import failure stores Fix(ex.Message) at fd(1,0) and returns before any
                    ' hourly value is written.
                    fget1.fd(1, 0) = Fix(ex.Message)
                    Return fget1 '180514
                End Try
            End If
            '*****************************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(1, 0) = 0
            Try
                ' Formattyp is overwritten after the caller's format was stored, so the caller's
                ' value is seen only by calls made before this point. ParamX(32) is not reset
                ' after the run, so it stays 1 for later calls into the module.
                Formattyp = 5 '130409 Multiformat 
                ParamX(32) = 1 ' format 5 runs TiltMove (gn1, gn2) only when this flag is set
                calculate_x()  '180607
                '************************************************
            Catch ex As Exception
                fget1.fd(1, 0) = StatusFromException(ex)
            End Try

            Dim id8760 As Long
            Dim monx As Short
            ' id8760 starts at 0 and is raised after each write, which gives the same columns
            ' 0..8783 as the other hourly loops. Row 1, column 0 keeps the status, so gn2 of the
            ' first hour is not written.
            id8760 = 0
            For monx = 0 To 11
                dpm = CShort(DaysPerMonth(monx))
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monx + 1, sy(monx + 1))
                    For hi = 0 To 23
                        fget1.fd(0, id8760) = gn1(dofy, hi)
                        If id8760 > 0 Then fget1.fd(1, id8760) = gn2(dofy, hi)
                        id8760 = id8760 + 1
                    Next hi
                Next dofm

            Next monx

            '************************************************************************
            ftrans = fget1

        Catch ex As Exception
            ftrans = fget1
            Exit Try

        End Try
        Return ftrans
    End Function

    '''' <summary>
    '''' Compute hourly time series. Minimum function with all parameters to use from DLL
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>error code, 0 if successful</returns>
    Public Function get_meteo_h(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
                                 ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short,
                                 ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short,
                                 ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                    ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                 ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal codex As String) As Short
        ' Status-only variant like get_meteo_gk4_h: same setup, calculate_x, and 0, 13, -999 or a
        ' StatusFromException code as the result. The one difference in the shown setup is that
        ' temp_varianteX is accepted up to 6.
        Dim fget0 As Short

        option_tmy3 = False

        Try
            '***********************************
            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517
            ' A wrong codex sets fget0 to 13 before throwing; the outer handler keeps any non-zero
            ' value, so 13 reaches the caller.
            If codex <> "YOUR-ACCESS-CODE" Then
                fget0 = 13 '130517 codex 
                Throw New System.Exception("13")
            End If    '1130920
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            '' set to automatic altitude if out of range like npadat
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)

            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            IZRMProv = CShort(izrmX)
            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1 '130522 MN6 SUY & DRY
            ' temp_varianteX 6 is kept here, while every other entry point in this module maps 6
            ' to 0.
            If temp_varianteX >= 0 And temp_varianteX <= 6 Then tempvariante = temp_varianteX Else tempvariante = 0 '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            TL_varied = tlvar
            ' tlmo must still have at least 13 elements; otherwise the index read throws into the
            ' outer handler, which returns -999.
            If tlmo(12) <= 0.5 Then Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude) Else tli = tlmo
            '''''''''''''''''''
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX
            check_importmon_variables(impdata)

            ' The station type and lookup follow the same order as in the table functions, so a
            ' status-only call leaves the module in the same state.
            If SIndex > 100 Then
                If stypt <= 0 Then STyp = 3
                read_wmonr()
            Else
                If STyp = 0 Then STyp = 5
            End If
            SIndexProv = SIndex : STypProv = STyp

            '***********************************
            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                Try
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    ' StatusFromException converts the import failure here, as in get_meteo_gk4_h.
                    fget0 = StatusFromException(ex)
                    Return fget0 '180514
                End Try
            End If
            '*****************************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget0 = 0
            Try
                ' Only calculate_x runs; its failure replaces the 0 in fget0 with the converted
                ' status.
                calculate_x()  '180607
                '*************************************************************
            Catch ex As Exception
                fget0 = StatusFromException(ex)
            End Try

            Return fget0


        Catch ex As Exception
            ' A failure in setup returns -999, unless code 13 was set first.
            If fget0 = 0 Then fget0 = -999
            Exit Try

        End Try
        Return fget0
    End Function

    '''' <summary>
    '''' Compute hourly time series.
    '''' </summary>
    '''' <param name="ID">Station index</param>
    '''' <param name="name">Name of location (max 30 chars)</param>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="tisys">Timesystem [0:summertime, 1:standardtime, 2:UTC]</param>
    '''' <param name="Horshave">Acknowledge horizonline [True/False]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="stypt">Station type [1:dry, 2or3:wee, 3:area, 5:avg, 7:est]</param>
    '''' <param name="tlvar">Linke-turbidity variable [True/False]</param>
    '''' <param name="tlmo">Linke turbidity values (13) [0...12]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="yearxX">Year dimension</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>hourly Gh, Dh and Ta; code in 3,0</returns>
    Public Function get_meteo_short(ByVal ID As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal Impdata As mnd_class1.impdata, ByVal datapath As String, ByVal outpath As String,
                                 ByVal tisys As Short, ByVal Horshave As Boolean, ByVal inclin As Short, ByVal azim As Short,
                                 ByVal albedoF As Single, ByVal stypt As Short, ByVal format As Short,
                                 ByVal tlvar As Boolean, ByVal tlmo() As Single, ByVal horname As String, ByVal scenario As Short,
                                 ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                 ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                  ByVal Ta_WiMoX As Short, ByVal Ta_SoMoX As Short, ByVal Gh_WiMoX As Short, ByVal Gh_SoMoX As Short, ByVal Ta_extrX As Short, ByVal gh_extrX As Short, ByVal Ta_yearX As Short, ByVal Gh_yearX As Short, ByVal randomseedX As Short, ByVal imphname As String, ByVal yearxX As Short, ByVal izrmX As Single, ByVal codex As String) As mnd_class1.f8764_4s
        ' Short hourly run through calculate_xs, returning Gh, dh and ta in rows 0..2 and the
        ' status at fd(3,0). It calls neither check_importmon_variables nor read_wmonr, so STyp
        ' keeps the value from stypt or an earlier call, and the import flags from the previous
        ' run stay in place.
        Dim fget1 As New mnd_class1.f8764_4s, ftrans As mnd_class1.f8764_4s

        option_tmy3 = False

        Try
            fget1.Initialize()
            ' Rows 0..3 are preset over 8784 columns; the copy loop writes rows 0..2 only, and row
            ' 3 holds just the status.
            For i As Long = 0 To 3
                For j As Long = 0 To 8783
                    fget1.fd(i, j) = -999
                Next
            Next i

            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517
            If codex <> "YOUR-ACCESS-CODE" Then
                ' A wrong codex writes 13 at fd(3,0) and throws into the outer handler.
                fget1.fd(3, 0) = 13 '130517 codex 
                Throw New System.Exception("13")
            End If    '1130920
            If stypt > 0 And stypt < 200 Then
                STyp = stypt
                If STyp = 2 Then STyp = 3 '130902
            End If

            If format > 0 And format < 200 Then
                Formattyp = format
            End If
            Monatsname_dll()
            DayNrofMonth_dll()
            SIndex = CLng(ID)
            SName = name

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            IZRMProv = CShort(izrmX)
            SHHIF = Horshave
            timesys = tisys
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1  '130522 
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0  '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            TL_varied = tlvar
            If tlmo(12) <= 0.5 Then Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude) Else tli = tlmo
            '***************************
            Ta_WiMo = Ta_WiMoX
            Ta_SoMo = Ta_SoMoX
            Gh_WiMo = Gh_WiMoX
            Gh_SoMo = Gh_SoMoX
            Ta_extr = Ta_extrX
            gh_extr = gh_extrX
            Ta_year = Ta_yearX
            Gh_year = Gh_yearX
            RandomSeed = randomseedX

            '***********************************
            SIndexProv = SIndex : STypProv = STyp
            '**********************************
            yearx = yearxX
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            ' Without a station lookup, STyp 3 or 10 keeps whatever period years the fields hold
            ' from an earlier call; other types above 3 take the fixed years.
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '********************************
            If imphname.Length > 0 Then
                Try
                    Import_hourly_values(imphname)
                Catch ex As Exception
                    fget1.fd(3, 0) = Fix(ex.Message)
                    Return fget1 '180514
                End Try
            End If
            '*****************************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(3, 0) = 0
            Try
                ' calculate_xs is used here instead of calculate_x.
                calculate_xs()  '180607
                '******************************
            Catch ex As Exception
                fget1.fd(3, 0) = StatusFromException(ex)
            End Try
            Dim id8760 As Long
            Dim monx As Short
            ' id8760 starts at -1, so the first hour goes to column 0. SetDay is called per day,
            ' but SetHour is not called in this loop.
            id8760 = -1
            For monx = 0 To 11
                dpm = CShort(DaysPerMonth(monx))
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monx + 1, sy(monx + 1))
                    SetDay(dofy)
                    For hi = 0 To 23
                        id8760 = id8760 + 1
                        fget1.fd(0, id8760) = Gh(dofy, hi)
                        fget1.fd(1, id8760) = dh(dofy, hi)
                        fget1.fd(2, id8760) = ta(dofy, hi)
                    Next hi
                Next dofm

            Next monx

            ftrans = fget1

        Catch ex As Exception
            ftrans = fget1
            Exit Try

        End Try
        Return ftrans
    End Function

    '''' <summary>
    '''' Compute hourly time series.
    '''' </summary>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>code in 0, yearly Gh, Dh, Ta, rh and Bm in 1..5</returns>
    Public Function get_meteo_short_year(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String,
                                  ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal horname As String, ByVal scenario As Short,
                                  ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                  ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                   ByVal randomseedX As Short, ByVal codex As String) As mnd_class1.pa5
        ' Location-only run with fixed defaults (STyp 5, year 2005, IZRMProv -30, Formattyp 1, no
        ' time-system or horizon flag) through calculate_xs. It returns the status in fd(0) and,
        ' in fd(1)..fd(5), index 12 of five monthly arrays.
        Dim fget1 As New mnd_class1.pa5, ftrans As mnd_class1.pa5

        option_tmy3 = False
        ' These defaults are set before the Try, so they apply even when the codex check fails,
        ' and they replace whatever an earlier call left in the shared fields.
        timesys = 0 : SHHIF = False
        SIndex = 0 : SName = "test" : Fix_Albedo = -999
        STyp = 5 : Formattyp = 1
        TL_varied = True
        Tilt_model = 0 : diffuse_model = 0 : tempvariante = 0
        yearx = 2005 : IZRMProv = -30 : gen_variante = 1
        Period_Adaption = 1 : Period_AdaptionR = 1

        Try
            fget1.Initialize()
            ' Only indices 0..4 are preset to -999; fd(5) receives a value only from the copy at
            ' the end.
            For i As Long = 0 To 4
                fget1.fd(i) = -999
            Next
            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517
            If codex <> "YOUR-ACCESS-CODE" Then
                fget1.fd(0) = 13 '130517 codex 
                Throw New System.Exception("13")
            End If    '1130920
            Monatsname_dll()
            DayNrofMonth_dll()

            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1  '130522
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0  '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            '**************************
            Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            ' All monthly and yearly adjustments are switched off with 0 for this mode.
            Ta_WiMo = 0 : Ta_SoMo = 0 : Gh_WiMo = 0 : Gh_SoMo = 0
            Ta_extr = 0 : gh_extr = 0 : Ta_year = 0 : Gh_year = 0
            RandomSeed = randomseedX
            ' No station lookup or import is done, so SIndex 0 and STyp 5 remain; with STyp 5 and
            ' no scenario, the block below picks the fixed period years.
            SIndexProv = SIndex : STypProv = STyp
            '*******************************
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '*****************************************
            HorPt = 0
            ' Horizon handling is the same as in the station-based functions: "auto" computes it,
            ' "-999" or an empty name skips it.
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(0) = 0
            Try
                ' A failure in calculate_xs writes its status to fd(0) and the copy below still
                ' runs.
                calculate_xs()  '180607
                '**********************************************
            Catch ex As Exception
                fget1.fd(0) = StatusFromException(ex)
            End Try
            '5 temp data for MN8
            If SHF = True Then
                ' Index 12 of each monthly array is what this function reports as the yearly
                ' value. SHF selects the ghhmonth, dhhmonth and BmhMonth set; otherwise ghi,
                ' DhMonth and BmMonth are used, with tti and rhi in both branches.
                fget1.fd(1) = ghhmonth(12) : fget1.fd(2) = dhhmonth(12) : fget1.fd(3) = tti(12) : fget1.fd(4) = rhi(12) : fget1.fd(5) = BmhMonth(12)
            Else
                fget1.fd(1) = ghi(12) : fget1.fd(2) = DhMonth(12) : fget1.fd(3) = tti(12) : fget1.fd(4) = rhi(12) : fget1.fd(5) = BmMonth(12)
            End If
            ftrans = fget1

        Catch ex As Exception
            ftrans = fget1
            Exit Try

        End Try
        Return ftrans
    End Function


    '''' <summary>
    '''' Compute hourly time series.
    '''' </summary>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <param name="calc_short">1 for short time mode, otherwise hourly resolution</param>
    '''' <returns>code in 0,0; monthly and yearly Gh, Dh, Ta, rh, Bm and Gk in 1..6,0..12</returns>
    Public Function get_meteo_short_month(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String,
                                  ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal horname As String, ByVal scenario As Short,
                                  ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                  ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                   ByVal randomseedX As Short, ByVal codex As String, ByVal calc_short As Short) As mnd_class1.f14_7s
        ' Like get_meteo_short_year but reports all 13 entries of six series. Row 0 holds the
        ' status at column 0, and rows 1..6 hold entries 0..12 of each series, the first twelve
        ' for the months and the thirteenth at index 12.
        Dim fget1 As New mnd_class1.f14_7s, ftrans As mnd_class1.f14_7s

        option_tmy3 = False
        timesys = 0 : SHHIF = False
        SIndex = 0 : SName = "test" : Fix_Albedo = -999
        STyp = 5 : Formattyp = 1
        TL_varied = True
        Tilt_model = 0 : diffuse_model = 0 : tempvariante = 0
        yearx = 2005 : IZRMProv = -30 : gen_variante = 1
        Period_Adaption = 1 : Period_AdaptionR = 1

        Try
            fget1.Initialize()
            ' Rows 0..6 by columns 0..12 start at -999; row 0 is written only at column 0.
            For i As Long = 0 To 6
                For j As Long = 0 To 12
                    fget1.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517
            If codex <> "YOUR-ACCESS-CODE" Then
                fget1.fd(0, 0) = 13 '130517 codex 
                ' A wrong codex writes 13 at fd(0,0) and throws; the defaults set before the Try
                ' are already in the shared fields by then.
                Throw New System.Exception("13")
            End If    '1130920

            Monatsname_dll()
            DayNrofMonth_dll()
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = lage
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1 '130522
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0  '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If
            ' TLxx_scs is called unconditionally, as in get_meteo_short_year.
            Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            Ta_WiMo = 0 : Ta_SoMo = 0 : Gh_WiMo = 0 : Gh_SoMo = 0
            Ta_extr = 0 : gh_extr = 0 : Ta_year = 0 : Gh_year = 0
            RandomSeed = randomseedX
            SIndexProv = SIndex : STypProv = STyp
            '*******************************
            sy = FillSYTable(ImportDataStartMonth, yearx)

            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            ' With STyp fixed at 5 and no scenario, this block always applies; a positive scenario
            ' instead pins the years to yearx, 2005 here.
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '*****************************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(0, 0) = 0
            Try
                'set parameter calc_short=0 if hourly resolution needed. otherwise short time mode
                If calc_short = 1 Then calculate_xs() Else calculate_x() '180607
            Catch ex As Exception
                fget1.fd(0, 0) = StatusFromException(ex)
            End Try
            ' SHF, left by the calculation, chooses which monthly set fills rows 1, 2 and 5 and
            ' the fallback of row 6.
            If SHF Then
                For i As Short = 0 To 12
                    fget1.fd(1, i) = ghhmonth(i) : fget1.fd(2, i) = dhhmonth(i)
                    fget1.fd(3, i) = tti(i) : fget1.fd(4, i) = rhi(i) : fget1.fd(5, i) = BmhMonth(i)
                    ' Row 6 takes gkmonth only while FlNeigDeg is above 0; inclin 0, or an
                    ' out-of-range inclin stored as 0, gives the horizontal series from row 1
                    ' again.
                    fget1.fd(6, i) = If(FlNeigDeg > 0, gkmonth(i), ghhmonth(i))
                Next
            Else
                For i As Short = 0 To 12
                    fget1.fd(1, i) = ghi(i) : fget1.fd(2, i) = DhMonth(i)
                    fget1.fd(3, i) = tti(i) : fget1.fd(4, i) = rhi(i) : fget1.fd(5, i) = BmMonth(i)
                    fget1.fd(6, i) = If(FlNeigDeg > 0, gkmonth(i), ghi(i))
                Next
            End If
            ftrans = fget1

        Catch ex As Exception
            ftrans = fget1
            Exit Try

        End Try
        Return ftrans
    End Function


    '''' <summary>
    '''' Compute hourly time series.
    '''' </summary>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="lage">Surrounding type [1 .. 3]</param>
    '''' <param name="inclin">Inclination of plane [0 .. 90]</param>
    '''' <param name="azim">Azimuth angle of plane [-180 .. +180]</param>
    '''' <param name="albedoF">fix albedo value [0.05 .. 0.9]</param>
    '''' <param name="horname">Name horizon file including path</param>
    '''' <param name="scenario">Scenario compuation</param>
    '''' <param name="period_TTX">Choose period</param>
    '''' <param name="randomseedX">Initial value for Monte-Carlo Simulation</param>
    '''' <returns>code in 0,0; hourly Gh and Ta in 0..1,j; monthly Gh and Ta and the altitude in 3,j</returns>
    Public Function get_meteo_short_hour(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal lage As Short, ByVal datapath As String, ByVal outpath As String,
                                  ByVal inclin As Short, ByVal azim As Short, ByVal albedoF As Single, ByVal horname As String, ByVal scenario As Short,
                                  ByVal period_TTX As Short, ByVal period_GHX As Short, ByVal tilt_modelX As Short, ByVal diffuse_modelX As Short,
                                     ByVal gen_varianteX As Short, ByVal temp_varianteX As Short,
                                   ByVal randomseedX As Short, ByVal codex As String) As mnd_class1.f8763_4s
        ' Location-only hourly run through calculate_xs with the same defaults as
        ' get_meteo_short_year. Row 0 holds Gkh or Gh per hour starting at column 1, row 1 ta, row
        ' 3 the 13 monthly entries of the radiation series, tti at 13..25 and the altitude used at
        ' 26; fd(0,0) is the status.
        Dim fget1 As New mnd_class1.f8763_4s, ftrans As mnd_class1.f8763_4s

        option_tmy3 = False
        timesys = 0 : SHHIF = False
        SIndex = 0 : SName = "test" : Fix_Albedo = -999
        STyp = 5 : Formattyp = 1
        TL_varied = True
        Tilt_model = 0 : diffuse_model = 0 : tempvariante = 0
        yearx = 2005 : IZRMProv = -30 : gen_variante = 1
        Period_Adaption = 1 : Period_AdaptionR = 1

        Try
            fget1.Initialize()
            ' The -999 fill covers columns 0..8762 of rows 0..3; row 2 is not written later and
            ' keeps -999 there.
            For i As Long = 0 To 3
                For j As Long = 0 To 8762
                    fget1.fd(i, j) = -999
                Next
            Next
            datadir = datapath
            If outpath.Length > 3 Then outputdir = outpath Else outputdir = datadir
            If userdir = "" Then userdir = datapath '130517
            If codex <> "YOUR-ACCESS-CODE" Then
                fget1.fd(0, 0) = 13 '130517 codex 
                Throw New System.Exception("13")
            End If    '1130920

            Monatsname_dll()
            DayNrofMonth_dll()
            latitude = lat
            longitude = lon
            altitude = alt
            ' A missing altitude comes from AltitudeX here rather than Get_Altitude, and a result
            ' below 5 forces lage to 3 before lokalProv is set; a looked-up altitude of 2 gives
            ' lage 3 whatever was passed.
            If altitude <= -999 Then
                altitude = AltitudeX(datadir, latitude, longitude, True) '181122
                If altitude < 5 Then lage = 3
            End If
            ' The time-zone rule is the same as elsewhere: below -12 the zone is computed and
            ' copied into IZzoneProv.
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone

            lokalProv = lage
            '********************************
            If azim >= -180 And azim <= 180 Then FlAziDeg = azim Else FlAziDeg = 0.0#
            If inclin >= 0 And inclin <= 90 Then FlNeigDeg = inclin Else FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            If gen_varianteX >= 0 And gen_varianteX <= 7 Then gen_variante = gen_varianteX Else gen_variante = 1 '130522
            If temp_varianteX >= 0 And temp_varianteX <= 5 Then tempvariante = temp_varianteX Else tempvariante = 0  '080827 Original 0 or 1; 1 Meteonorm 4!
            '********************************
            If albedoF >= 0 And albedoF <= 1 Then
                Fix_Albedo = albedoF
                If Fix_Albedo < 0.05 Then Fix_Albedo = 0.05
                If Fix_Albedo > 0.9 Then Fix_Albedo = 0.9
            Else
                Fix_Albedo = -999
            End If

            Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            Ta_WiMo = 0 : Ta_SoMo = 0 : Gh_WiMo = 0 : Gh_SoMo = 0
            Ta_extr = 0 : gh_extr = 0 : Ta_year = 0 : Gh_year = 0
            RandomSeed = randomseedX
            SIndexProv = SIndex : STypProv = STyp
            '*******************************
            sy = FillSYTable(ImportDataStartMonth, yearx)
            If scenario <= 0 Then
                scenX = 0
                If period_GHX >= 0 And period_GHX <= 1 Then Period_AdaptionR = period_GHX Else Period_AdaptionR = 1 '130810  
                If period_TTX >= 0 And period_TTX <= 1 Then Period_Adaption = period_TTX Else Period_Adaption = 1   '130810 MN6
            Else
                scenX = scenario '130704 MN7 scenario for calculation
                Period_AdaptionR = 1 '130814
                Period_Adaption = 1
                beginnPG = yearx : endpg = yearx '130704 MN7
                beginnPT = yearx : endPT = yearx '130704 MN7
            End If
            If scenario <= 0 And STyp > 3 And STyp <> 10 Then
                If Period_Adaption = 0 Then beginnPT = 1961 : endPT = 1990 Else beginnPT = 2000 : endPT = 2009 '130810
                If Period_AdaptionR = 0 Then beginnPG = 1981 : endPg = 1990 Else beginnPG = 1991 : endpg = 2010 '130810
            End If
            '********************************
            If diffuse_modelX >= 0 Then diffuse_model = diffuse_modelX  '130820
            If tilt_modelX >= 0 Then Tilt_model = tilt_modelX '130819
            set_location_params_dll()
            '*****************************************
            HorPt = 0
            If horname.Length > 0 Then
                If horname = "auto" Then
                    calc_horizonline()
                ElseIf horname <> "-999" Then
                    HoriChoose(horname)
                End If
            End If
            If SHFGT5 = False Or HorPt = 0 Then tasasu_num()  '130328
            fget1.fd(0, 0) = 0
            Try
                ' calculate_xs runs for the chosen plane; a failure records its status and the
                ' copy still follows.
                calculate_xs()  '180607
                '******************************
            Catch ex As Exception
                fget1.fd(0, 0) = StatusFromException(ex)
            End Try

            ' id0h starts at 1 and is raised after each write, because column 0 of row 0 is the
            ' status. A 365-day year therefore fills columns 1..8760.
            Dim id0h As Long = 1


            For monx As Short = 0 To 11
                dpm = CShort(DaysPerMonth(monx))
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(monx + 1, sy(monx + 1))
                    For hi = 0 To 23
                        ' SHF does not change inside the loop, so one series, Gkh or Gh, fills the
                        ' whole row.
                        If SHF Then fget1.fd(0, id0h) = Gkh(dofy, hi) Else fget1.fd(0, id0h) = Gh(dofy, hi)
                        fget1.fd(1, id0h) = ta(dofy, hi)
                        id0h = id0h + 1
                    Next hi
                Next dofm
            Next monx

            For monx As Short = 0 To 12
                ' The monthly radiation series follows the same SHF choice as the hourly row,
                ' ghhmonth or ghi, with its 13 entries at columns 0..12.
                If SHF Then fget1.fd(3, monx) = ghhmonth(monx) Else fget1.fd(3, monx) = ghi(monx)
                fget1.fd(3, monx + 13) = tti(monx)

            Next


            ' The altitude actually used, possibly from AltitudeX, is returned so the caller can
            ' see a looked-up value.
            fget1.fd(3, 26) = altitude

            ftrans = fget1


        Catch ex As Exception
            ftrans = fget1
            Exit Try

        End Try
        Return ftrans
    End Function

    '''' <summary>
    '''' Read the station data for SIndex from the database.
    '''' </summary>
    Friend Sub read_wmonr()
        ' Loads one station's metadata for SIndex through DbHelper, choosing the table by STyp: 3
        ' or 10, 1, or 8; any other STyp reads nothing. It overwrites the name, position, location
        ' type, time zone, period years and Param flags. Failures inside the Try are rethrown as
        ' an exception with the message "101"; the connection setup sits outside that handler and
        ' keeps its own exception.
        If userdir = "" Then userdir = datadir '130517
        Dim dbHelper = New MN8.Shared.DataLayer.DbHelper(New MN8.Shared.DataLayer.ConnectionFactory(datadir).GetConnection, True)
        Try
            Dim sqlstring As String, dr0 As SQLite.SQLiteDataReader
            ' Every matching row is applied in turn, so with several matches the last one wins,
            ' and with none the fields keep their earlier values.
            If STyp = 3 Or STyp = 10 Then
                sqlstring = "SELECT * FROM mn80xt_stations WHERE wmonr = " & SIndex & " and (STypdb = 3 or STypdb = 10)"
                dr0 = dbHelper.GetReader(sqlstring)

                While dr0.Read
                    SName = dr0.Item("snamedb")
                    latitude = dr0.Item("lat")
                    longitude = dr0.Item("lon")
                    altitude = dr0.Item("alt")
                    lokalProv = dr0.Item("lokaldb") '130409
                    ' izzonedb from this table is negated before use, while the other two tables
                    ' take it unchanged; a stored -1 becomes 1.
                    IZzoneProv = -dr0.Item("izzonedb")
                    ' Period_Adaption 0 takes the stored tyearbeg and tyearend, any other value
                    ' fixes 2000..2009; Period_AdaptionR 0 picks the g1 year pair and any other
                    ' value the g2 pair.
                    If Period_Adaption = 0 Then
                        beginnPT = dr0.Item("tyearbeg")
                        endPT = dr0.Item("tyearend")
                    Else
                        beginnPT = 2000
                        endPT = 2009
                    End If
                    If Period_AdaptionR = 0 Then
                        beginnPG = dr0.Item("g1yearbeg") '990709
                        endPG = dr0.Item("g1yearend")
                    Else
                        beginnPG = dr0.Item("g2yearbeg")
                        endPG = dr0.Item("g2yearend")
                    End If
                    ' Thirteen yn_ columns fill Param(0)..Param(12) in the order shown.
                    Param(0) = dr0.Item("yn_ta1")
                    Param(1) = dr0.Item("yn_gh1")
                    Param(2) = dr0.Item("yn_ff1")
                    Param(3) = dr0.Item("yn_dd")
                    Param(4) = dr0.Item("yn_rr1")
                    Param(5) = dr0.Item("yn_sd")
                    Param(6) = dr0.Item("yn_td1")
                    Param(7) = dr0.Item("yn_rd")
                    Param(8) = dr0.Item("yn_ta2")
                    Param(9) = dr0.Item("yn_gh2")
                    Param(10) = dr0.Item("yn_ff2")
                    Param(11) = dr0.Item("yn_rr2")
                    Param(12) = dr0.Item("yn_td2")
                End While
            Else
                If STyp = 1 Then
                    sqlstring = "SELECT * FROM DRY_Stations WHERE SIndexdb = " & SIndex
                    dr0 = dbHelper.GetReader(sqlstring)
                    While dr0.Read

                        SName = dr0.Item("snamedb")
                        latitude = dr0.Item("lat")
                        longitude = dr0.Item("lon")
                        altitude = dr0.Item("alt")
                        lokalProv = dr0.Item("lokaldb") '130409
                        IZzoneProv = dr0.Item("izzonedb")
                        'MN7000/1 Read begin
                        SKuerzel = dr0.Item("Skuerzeldb")
                        ' MetBasdb holds a span whose first four characters are the start year and
                        ' last four the end year, converted implicitly to Short; both pairs get
                        ' the same span. A value of "1981-1990" makes both pairs 1981..1990, and
                        ' text that is not numeric there throws and becomes "101".
                        beginnPT = Left(dr0.Item("MetBasdb"), 4)
                        endPT = Right(dr0.Item("MetBasdb"), 4)
                        beginnPG = Left(dr0.Item("MetBasdb"), 4)
                        endPG = Right(dr0.Item("MetBasdb"), 4)
                        ' A span ending before 1995 sets Param 0, 1, 2 and 6 and clears 8, 9, 10
                        ' and 12; a later end does the reverse. Param(4) and Param(11) are 0
                        ' either way, and Param(3), Param(5) and Param(7) are fixed after the If.
                        If endPT < 1995 Then
                            Param(0) = 1 : Param(1) = 1 : Param(2) = 1 : Param(4) = 0 : Param(6) = 1 : Param(8) = 0 : Param(9) = 0 : Param(10) = 0 : Param(11) = 0 : Param(12) = 0
                        Else
                            Param(0) = 0 : Param(1) = 0 : Param(2) = 0 : Param(4) = 0 : Param(6) = 0 : Param(8) = 1 : Param(9) = 1 : Param(10) = 1 : Param(11) = 0 : Param(12) = 1
                        End If
                        Param(3) = 1 : Param(5) = 0 : Param(7) = 0
                    End While
                ElseIf STyp = 8 Then
                    sqlstring = "SELECT * FROM mn70_tmy3 WHERE wmonr = " & SIndex & ""
                    dr0 = dbHelper.GetReader(sqlstring)
                    While dr0.Read

                        SName = dr0.Item("snamedb")
                        latitude = dr0.Item("lat")
                        longitude = dr0.Item("lon")
                        altitude = dr0.Item("alt")
                        ' Rows from mn70_tmy3 get lokalProv 0, fixed period years 2000..2009 and
                        ' 1991..2010, and one fixed set of Param flags.
                        lokalProv = 0 '130409
                        IZzoneProv = dr0.Item("izzonedb")

                        beginnPT = 2000
                        endPT = 2009
                        beginnPG = 1991
                        endPG = 2010
                        Param(0) = 0 : Param(1) = 0 : Param(2) = 0 : Param(3) = 1 : Param(4) = 0 : Param(5) = 0 : Param(6) = 0 : Param(7) = 0
                        Param(8) = 1 : Param(9) = 1 : Param(10) = 1 : Param(11) = 0 : Param(12) = 1
                    End While
                End If
            End If
        Catch ex As Exception
            ' Callers see only the message "101"; the text of the caught exception is not carried
            ' over.
            Dim s As String = ex.Message
            Throw New System.Exception("101")
        End Try
    End Sub

    '''' <summary>
    '''' Compute the hourly solar position over a year.
    '''' </summary>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="IZRMX">Iterationzeitebene</param>
    '''' <param name="yearXX">Jahrauswahl</param>
    '''' <param name="acknowledgeTimeReference">beziehe uf UTC=0 or local time = 1</param>
    '''' <returns>Azs in 0,j and hs in 1,j</returns>
    Public Function get_solar_position(ByVal lat, ByVal lon, ByVal alt, ByVal tzone, ByVal IZRMX, ByVal yearXX, ByVal acknowledgeTimeReference) As mnd_class1.get_sp_data

        ' Computes Azs and hs for each hour of yearXX at the given place, after SetYear,
        ' SetLocation and SetMeteo have run in that order; no access code is checked. The
        ' arguments are untyped, so Visual Basic converts them when they are assigned. Row 0 of
        ' the result holds Azs and row 1 holds hs, one column per hour.
        Dim ihs As Short
        Dim igetsun As New mnd_class1.get_sp_data, fgetsun As mnd_class1.get_sp_data
        igetsun.Initialize()

        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
        igetsun.Initialize()
        ' Unlike the meteo functions, the time zone goes straight into IZZone, and IZzoneProv is
        ' not touched.
        If tzone >= -12 Then IZZone = tzone Else IZZone = calc_timezone(datadir, latitude, longitude)
        yearx = CShort(yearXX)
        sy = FillSYTable(ImportDataStartMonth, yearx)
        ' IZRS is IZRM divided by 60, so IZRMX -30 gives IZRM -30 and IZRS -0.5.
        IZRM = CShort(IZRMX)
        IZRS = IZRM / 60
        ' DGTORD is π/180, converting degrees to radians; 47° gives 0.8203.
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        ' These setup calls come after the year, the radians and IZRS are stored, and
        ' DayNrofMonth_dll precedes the DaysPerMonth reads in the loop.
        DayNrofMonth_dll()
        SetYear(yearx)
        SetLocation()
        SetMeteo()

        ' ihs is a Short; a 366-day year needs 24 * 366 = 8784 columns, indices 0..8783, well
        ' inside its range. acknowledgeTimeReference is passed to SetHour for every hour.
        ihs = 0
        For monx As Short = 0 To 11
            dpm = DaysPerMonth(monx)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(monx + 1, sy(monx + 1))
                SetDay(dofy)
                For hi = 0 To 23


                    SetHour(hi, acknowledgeTimeReference) '130909

                    igetsun.fd(0, ihs) = Azs
                    igetsun.fd(1, ihs) = hs

                    'hi_index needing for analysis!
                    ihs = ihs + 1
                Next hi

            Next dofm
        Next monx

        fgetsun = igetsun


        Return fgetsun
    End Function

    '''' <summary>
    '''' Compute the solar position over a year in 15 minutes resolution.
    '''' </summary>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="IZRMX">Iterationzeitebene</param>
    '''' <param name="yearXX">Jahrauswahl</param>
    '''' <param name="acknowledgeTimeReference">not used, the time reference is always UTC</param>
    '''' <returns>Azs in 0,j and hs in 1,j in 15 minutes resolution</returns>
    Public Function get_solar_position_15min(ByVal lat, ByVal lon, ByVal alt, ByVal tzone, ByVal IZRMX, ByVal yearXX, ByVal acknowledgeTimeReference) As mnd_class1.get_sp_data15

        ' Same as get_solar_position but with 96 steps per day. ihs is a UShort, so the 96 * 366 =
        ' 35136 steps of a 366-day year stay inside 0..65535, which a Short could not hold.
        Dim ihs As UShort
        Dim igetsun As New mnd_class1.get_sp_data15, fgetsun As mnd_class1.get_sp_data15

        igetsun.Initialize()

        latitude = lat
        longitude = lon
        altitude = alt
        If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
        igetsun.Initialize()
        If tzone >= -12 Then IZZone = tzone Else IZZone = calc_timezone(datadir, latitude, longitude)
        yearx = CShort(yearXX)
        sy = FillSYTable(ImportDataStartMonth, yearx)
        IZRM = CShort(IZRMX)
        IZRS = IZRM / 60
        latrad = latitude * DGTORD
        lonrad = longitude * DGTORD
        DayNrofMonth_dll()
        SetYear(yearx)
        SetLocation()
        SetMeteo()

        ihs = 0
        For monx As UShort = 0 To 11
            dpm = DaysPerMonth(monx)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(monx + 1, sy(monx + 1))
                SetDay(dofy)
                For hi = 0 To 95


                    ' hi / 4 is floating division in Visual Basic, so hi 37 passes 9.25; SetHour
                    ' receives False at every step here.
                    SetHour(hi / 4, False) '130909  quarter-hour-wise

                    igetsun.fd(0, ihs) = Azs
                    igetsun.fd(1, ihs) = hs
                    ihs = ihs + 1
                Next hi

            Next dofm
        Next monx

        fgetsun = igetsun


        Return fgetsun
    End Function

    ''' <summary>
    ''' Reads eleven rows of monthly import values, twelve months each, with -999 meaning missing,
    ''' into the import arrays and flags. Rows 0..5 switch on when at least imp_min months are
    ''' present, keeping present months and -999 for the rest; row 6 needs all twelve months, and
    ''' rows 7..10 are taken only when all 48 cells are present. Each index 12 entry written is the
    ''' plain mean of the twelve months.
    ''' </summary>
    Public Sub check_importmon_variables(ByVal impdataX As mnd_class1.impdata)
        ' Every imp_ flag of a row is cleared first, so a row that falls short of the threshold
        ' switches off an import left by an earlier call.
        imp_gh = False : imp_ghd = False
        Dim ix1 As Short = 0
        For mon As Short = 0 To 11
            ' A month counts as present when its value is above -999. With values in only three
            ' months, ix1 is 3, which meets imp_min, so ghi_imp keeps those three months and gets
            ' -999 for the other nine.
            If impdataX.fd(0, mon) > -999 Then ix1 = ix1 + 1
        Next

        If ix1 >= imp_min Then
            imp_gh = True
            For mon As Short = 0 To 11
                If impdataX.fd(0, mon) > -999 Then ghi_imp(mon) = impdataX.fd(0, mon) Else ghi_imp(mon) = -999 'input monthly Gh
            Next
        Else
            For mon As Short = 0 To 11
                ghi_imp(mon) = -999
            Next
        End If

        imp_ta = False : imp_tad = False
        Dim ix2 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(1, mon) > -999 Then ix2 = ix2 + 1
        Next
        ' The ta row follows the same threshold rule as the Gh row: tti_imp keeps present months
        ' and -999 elsewhere, or is all -999 when too few are present.
        If ix2 >= imp_min Then
            imp_ta = True
            For mon As Short = 0 To 11
                If impdataX.fd(1, mon) > -999 Then tti_imp(mon) = impdataX.fd(1, mon) Else tti_imp(mon) = -999
            Next 'input monthly ta
        Else
            For mon As Short = 0 To 11
                tti_imp(mon) = -999
            Next
        End If

        imp_ff = False : imp_ffd = False
        Dim ix3 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(2, mon) > -999 Then ix3 = ix3 + 1
        Next

        If ix3 >= imp_min Then
            imp_ff = True

            For mon As Short = 0 To 11
                If impdataX.fd(2, mon) > -999 Then ffi_imp(mon) = impdataX.fd(2, mon) Else ffi_imp(mon) = -999
            Next 'input monthly ffm
        Else
            For mon As Short = 0 To 11
                ffi_imp(mon) = -999
            Next
        End If

        imp_td = False : imp_tdd = False
        Dim ix4 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(3, mon) > -999 Then ix4 = ix4 + 1
        Next
        ' Rows 2, 3 and 4 repeat the same pattern for ffi_imp, tdi_imp and rri_imp, each with its
        ' own counter and flag.
        If ix4 >= imp_min Then
            imp_td = True

            For mon As Short = 0 To 11
                If impdataX.fd(3, mon) > -999 Then tdi_imp(mon) = impdataX.fd(3, mon) Else tdi_imp(mon) = -999
            Next 'input td
        Else
            For mon As Short = 0 To 11
                tdi_imp(mon) = -999
            Next
        End If

        imp_rr = False : imp_rrd = False
        Dim ix5 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(4, mon) > -999 Then ix5 = ix5 + 1
        Next

        If ix5 >= imp_min Then
            imp_rr = True
            For mon As Short = 0 To 11
                If impdataX.fd(4, mon) > -999 Then rri_imp(mon) = impdataX.fd(4, mon) Else rri_imp(mon) = -999
            Next 'input monthly rr
        Else
            For mon As Short = 0 To 11
                rri_imp(mon) = -999
            Next
        End If

        imp_rd = False
        Dim ix6 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(5, mon) > -999 Then ix6 = ix6 + 1
        Next

        ' rdi_imp follows the same threshold rule; imp_rd has no second flag to clear, unlike the
        ' rows above.
        If ix6 >= imp_min Then
            imp_rd = True

            For mon As Short = 0 To 11
                If impdataX.fd(5, mon) > -999 Then rdi_imp(mon) = impdataX.fd(5, mon) Else rdi_imp(mon) = -999
            Next 'input rd
        Else
            For mon As Short = 0 To 11
                rdi_imp(mon) = -999
            Next
        End If

        imp_dh = False
        Dim ix7 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(6, mon) > -999 Then ix7 = ix7 + 1
        Next
        ' Row 6 is all or nothing: eleven present months leave imp_dh False and dhi untouched.
        ' With all twelve, dhi(12) becomes their mean, so twelve values summing to 600 give 50,
        ' and STyp becomes 7 unless it is 6.
        If ix7 = 12 Then
            dhi(12) = 0
            imp_dh = True
            For mon As Short = 0 To 11
                dhi(mon) = impdataX.fd(6, mon) : dhi(12) = dhi(12) + dhi(mon) 'input dh
            Next
            dhi(12) = dhi(12) / 12
            If STyp <> 6 Then STyp = 7
        End If
        ' dhimp mirrors imp_dh after the decision, whether or not row 6 was taken.
        dhimp = imp_dh

        '****************************************************************************
        'generated from bt and bf if no tddmin or Td yearly is available  distribution
        imp_tdist = False
        ' ix100 counts present cells across rows 7..10, four per month, so only a complete set
        ' reaches 48. One missing cell leaves imp_tdist False and tddmin, tddmax, thmini and
        ' thmaxi as an earlier call left them.
        Dim ix100 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(7, mon) > -999 Then ix100 = ix100 + 1
            If impdataX.fd(8, mon) > -999 Then ix100 = ix100 + 1
            If impdataX.fd(9, mon) > -999 Then ix100 = ix100 + 1
            If impdataX.fd(10, mon) > -999 Then ix100 = ix100 + 1
        Next
        If ix100 = 48 Then
            imp_tdist = True : tddmin(12) = 0 : tddmax(12) = 0 : thmini(12) = 0 : thmaxi(12) = 0
            For mon As Short = 0 To 11
                tddmin(mon) = impdataX.fd(7, mon) : tddmin(12) = tddmin(12) + tddmin(mon)
                tddmax(mon) = impdataX.fd(8, mon) : tddmax(12) = tddmax(12) + tddmax(mon)
                thmini(mon) = impdataX.fd(9, mon) : thmini(12) = thmini(12) + thmini(mon)
                thmaxi(mon) = impdataX.fd(10, mon) : thmaxi(12) = thmaxi(12) + thmaxi(mon)
            Next
            ' Each index 12 entry becomes the mean of its twelve months; twelve tddmin values
            ' summing to -60 give -5.
            tddmin(12) = tddmin(12) / 12
            tddmax(12) = tddmax(12) / 12
            thmini(12) = thmini(12) / 12
            thmaxi(12) = thmaxi(12) / 12
        End If
    End Sub

    ''' <summary>
    ''' Variant for a four-row import: row 0 fills ghi_imp, row 2 fills tti_imp and row 3 fills
    ''' ffi_imp by the imp_min rule, and row 1 fills dhi only when all twelve months are present.
    ''' The td, rr, rd and distribution imports are switched off without reading anything.
    ''' </summary>
    Public Sub check_importmon_variables_short(ByVal impdataX As mnd_class1.impdata4)
        imp_gh = False : imp_ghd = False
        Dim ix1 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(0, mon) > -999 Then ix1 = ix1 + 1
        Next

        If ix1 >= imp_min Then
            imp_gh = True
            For mon As Short = 0 To 11
                If impdataX.fd(0, mon) > -999 Then ghi_imp(mon) = impdataX.fd(0, mon) Else ghi_imp(mon) = -999 'input monthly Gh
            Next
        Else
            For mon As Short = 0 To 11
                ghi_imp(mon) = -999
            Next
        End If

        imp_ta = False : imp_tad = False
        Dim ix2 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(2, mon) > -999 Then ix2 = ix2 + 1
        Next
        If ix2 >= imp_min Then
            imp_ta = True
            For mon As Short = 0 To 11
                If impdataX.fd(2, mon) > -999 Then tti_imp(mon) = impdataX.fd(2, mon) Else tti_imp(mon) = -999
            Next 'input monthly ta
        Else
            For mon As Short = 0 To 11
                tti_imp(mon) = -999
            Next
        End If

        imp_ff = False : imp_ffd = False
        Dim ix3 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(3, mon) > -999 Then ix3 = ix3 + 1
        Next

        If ix3 >= imp_min Then
            imp_ff = True

            For mon As Short = 0 To 11
                If impdataX.fd(3, mon) > -999 Then ffi_imp(mon) = impdataX.fd(3, mon) Else ffi_imp(mon) = -999
            Next 'input monthly ffm
        Else
            For mon As Short = 0 To 11
                ffi_imp(mon) = -999
            Next
        End If

        ' Only the flags are cleared here; tdi_imp, rri_imp and rdi_imp keep their earlier
        ' contents.
        imp_td = False : imp_tdd = False
        imp_rr = False : imp_rrd = False
        imp_rd = False
        imp_dh = False
        Dim ix7 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(1, mon) > -999 Then ix7 = ix7 + 1
        Next
        ' As in check_importmon_variables, a complete dh row sets dhi(12) to the mean of the
        ' twelve months and turns any STyp other than 6 into 7.
        If ix7 = 12 Then
            dhi(12) = 0
            imp_dh = True
            For mon As Short = 0 To 11
                dhi(mon) = impdataX.fd(1, mon) : dhi(12) = dhi(12) + dhi(mon) 'input dh
            Next
            dhi(12) = dhi(12) / 12
            If STyp <> 6 Then STyp = 7
        End If
        dhimp = imp_dh

        '****************************************************************************
        imp_tdist = False

    End Sub

    ''' <summary>
    ''' Like check_importmon_variables_short, but row 3 holds a monthly value that is turned into
    ''' tdi_imp through TdfRH together with the same month's tti_imp. The ff, rr, rd and
    ''' distribution imports are switched off, and row 1 fills dhi only when complete.
    ''' </summary>
    Public Sub check_importmon_variables_short_rh(ByVal impdataX As mnd_class1.impdata4)
        imp_gh = False : imp_ghd = False
        Dim ix1 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(0, mon) > -999 Then ix1 = ix1 + 1
        Next

        If ix1 >= imp_min Then
            imp_gh = True
            For mon As Short = 0 To 11
                If impdataX.fd(0, mon) > -999 Then ghi_imp(mon) = impdataX.fd(0, mon) Else ghi_imp(mon) = -999 'input monthly Gh
            Next
        Else
            For mon As Short = 0 To 11
                ghi_imp(mon) = -999
            Next
        End If

        ' The ta row has to be processed before row 3, because every converted month needs tti_imp
        ' of that month.
        imp_ta = False : imp_tad = False
        Dim ix2 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(2, mon) > -999 Then ix2 = ix2 + 1
        Next
        If ix2 >= imp_min Then
            imp_ta = True
            For mon As Short = 0 To 11
                If impdataX.fd(2, mon) > -999 Then tti_imp(mon) = impdataX.fd(2, mon) Else tti_imp(mon) = -999
            Next 'input monthly ta
        Else
            For mon As Short = 0 To 11
                tti_imp(mon) = -999
            Next
        End If

        imp_td = False : imp_tdd = False
        Dim ix4 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(3, mon) > -999 Then ix4 = ix4 + 1
        Next
        ' A month whose tti_imp is -50 or lower, which includes the -999 of a missing month, gets
        ' -999 instead of a conversion. A month with tti_imp 12 and a row-3 value of 70 stores
        ' TdfRH(12, 70).
        If ix4 >= imp_min Then
            imp_td = True

            For mon As Short = 0 To 11
                If impdataX.fd(3, mon) > -999 Then
                    Dim rhx As Single = impdataX.fd(3, mon) : If tti_imp(mon) > -50 Then tdi_imp(mon) = TdfRH(tti_imp(mon), rhx) Else tdi_imp(mon) = -999 'input Tdew
                Else
                    tdi_imp(mon) = -999
                End If
            Next 'input rh
        Else
            For mon As Short = 0 To 11
                tdi_imp(mon) = -999
            Next
        End If

        imp_ff = False : imp_ffd = False
        imp_rr = False : imp_rrd = False
        imp_rd = False
        imp_dh = False
        Dim ix7 As Short = 0
        For mon As Short = 0 To 11
            If impdataX.fd(1, mon) > -999 Then ix7 = ix7 + 1
        Next
        ' The complete-row rule for dh is the same as in the other two import readers.
        If ix7 = 12 Then
            dhi(12) = 0
            imp_dh = True
            For mon As Short = 0 To 11
                dhi(mon) = impdataX.fd(1, mon) : dhi(12) = dhi(12) + dhi(mon) 'input dh
            Next
            dhi(12) = dhi(12) / 12
            If STyp <> 6 Then STyp = 7
        End If
        dhimp = imp_dh

        '****************************************************************************
        imp_tdist = False

    End Sub

    '''' <summary>
    '''' Write to f.fd(0,j) Gh and f.fd(1,j) rr, j = 1..13; code in f.fd(0,0)
    '''' </summary>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="datapath">Name of data directory with subdirectory data</param>
    '''' <param name="codex">Codenumber as identity control</param>
    '''' <returns>12 monthly data over year</returns>
    Public Function get_meteo_ghrr_mon(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal datapath As String, ByVal codex As String) As mnd_class1.f14_2s
        ' Monthly ghi and rri for a location from calculate_xsgr_mon, with fixed defaults: year
        ' 2010, STyp 5, inclination and azimuth 0, no horizon, seed 0. Row 0 carries the status at
        ' column 0 and the 13 ghi entries at 1..13; row 1 carries the 13 rri entries at 1..13.
        ' Setup failures return early with Return instead of throwing.
        Dim fget1 As New mnd_class1.f14_2s, ftrans As mnd_class1.f14_2s


        Dim ifs As Short = 0

        option_tmy3 = False
        timesys = 0 : SHHIF = False
        SIndex = 0 : SName = "test" : Fix_Albedo = -999
        STyp = 5 : Formattyp = 1
        TL_varied = True
        Tilt_model = 0 : diffuse_model = 0 : tempvariante = 0
        yearx = 2010 : IZRMProv = -30 : gen_variante = 1
        Period_Adaption = 1 : Period_AdaptionR = 1

        Try
            fget1.Initialize()

            For i As Long = 0 To 1
                For j As Long = 0 To 13
                    fget1.fd(i, j) = -999
                Next
            Next

            datadir = datapath
            If userdir = "" Then userdir = datapath '130517
            outputdir = datadir
            ' The codex check comes before the file check here, so a wrong codex reports 13 even
            ' when the database file is missing; get_meteo_ttrr_mon checks in the opposite order.
            If codex <> "YOUR-ACCESS-CODE" Then
                fget1.fd(0, 0) = 13 '130517 codex 
                Return fget1
            End If    '1130920
            ' userdir and the file name are joined by plain concatenation, so userdir must end
            ' with a path separator for the file to be found. A userdir set by an earlier call is
            ' used even when datapath differs.
            If Not IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                fget1.fd(0, 0) = 12 '130517
                Return fget1
            End If

            Monatsname_dll()
            DayNrofMonth_dll()
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            ' ifs is 0, so lokalProv is 0 whatever an earlier call stored.
            lokalProv = ifs
            SHHIF = False
            timesys = 0
            FlAziDeg = 0.0#
            FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            gen_variante = 1
            tempvariante = 0
            Fix_Albedo = -999
            TL_varied = True
            Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            Ta_WiMo = 0 : Ta_SoMo = 0 : Gh_WiMo = 0 : Gh_SoMo = 0
            Ta_extr = 0 : gh_extr = 0 : Ta_year = 0 : Gh_year = 0
            RandomSeed = 0
            SIndexProv = SIndex : STypProv = STyp
            ' sy is filled directly here instead of through FillSYTable: every entry becomes 1
            ' when yearx is divisible by 4 and not 2100, otherwise 0. With yearx fixed at 2010,
            ' 2010 Mod 4 is 2 and all fourteen entries become 0.
            If yearx Mod 4 = 0 And yearx <> 2100 Then
                For i30x As Long = 0 To 13
                    sy(i30x) = 1
                Next
            Else
                For i30x As Long = 0 To 13
                    sy(i30x) = 0

                Next

            End If
            ' The periods are fixed at 2000..2009 and 1991..2010 without the scenario or
            ' station-type branches of the other functions.
            Period_AdaptionR = 1 : Period_Adaption = 1
            beginnPT = 2000 : endpt = 2009
            beginnPG = 1991 : endpg = 2010
            set_location_params_dll()

            ' The status turns 0 only after every setup step has passed; a later calculation
            ' failure replaces it.
            fget1.fd(0, 0) = 0
            Try

                calculate_xsgr_mon()  '180607

            Catch ex As Exception
                fget1.fd(0, 0) = StatusFromException(ex)
            End Try

            ' ghi and rri indices 0..12 move one column to the right, leaving column 0 of row 0
            ' for the status and column 0 of row 1 at -999.
            For i As Short = 0 To 12
                fget1.fd(0, i + 1) = ghi(i)
                fget1.fd(1, i + 1) = rri(i)
            Next

            Return fget1

        Catch ex As Exception

            ftrans = fget1

            Return fget1

        End Try

    End Function

    '''' <summary>
    '''' Write to f.fd(0,j) Ta and f.fd(1,j) rr, j = 1..13; code in f.fd(0,0)
    '''' </summary>
    '''' <param name="lat">Latitude [-90 .. +90]</param>
    '''' <param name="lon">Longitude [-180 .. +180]</param>
    '''' <param name="alt">Altitude [-1000 .. 9000]</param>
    '''' <param name="tzone">Timezone [-12 .. +14]</param>
    '''' <param name="datapath">Name of data directory with subdirectory data</param>
    '''' <param name="codex">Codenumber as identity control</param>
    '''' <returns>12 monthly data over year</returns>
    Public Function get_meteo_ttrr_mon(ByVal lat As Single, ByVal lon As Single, ByVal alt As Single, ByVal tzone As Single, ByVal datapath As String, ByVal codex As String) As mnd_class1.f14_2s
        ' Same shape as get_meteo_ghrr_mon but runs calculate_xstr_mon and returns tti in row 0
        ' and rri in row 1. yearx is 2005 here, and sy comes from FillSYTable rather than the
        ' inline leap-year rule.
        Dim fget1 As New mnd_class1.f14_2s, ftrans As mnd_class1.f14_2s


        Dim ifs As Short = 0

        option_tmy3 = False
        timesys = 0 : SHHIF = False
        SIndex = 0 : SName = "test" : Fix_Albedo = -999
        STyp = 5 : Formattyp = 1
        TL_varied = True
        Tilt_model = 0 : diffuse_model = 0 : tempvariante = 0
        yearx = 2005 : IZRMProv = -30 : gen_variante = 1
        Period_Adaption = 1 : Period_AdaptionR = 1

        Try
            fget1.Initialize()

            For i As Long = 0 To 1
                For j As Long = 0 To 13
                    fget1.fd(i, j) = -999
                Next
            Next

            datadir = datapath
            If userdir = "" Then userdir = datapath '130517
            outputdir = datadir
            ' The database file is checked before the codex, so a missing file reports 12 even
            ' when the codex is also wrong.
            If Not IO.File.Exists(userdir & "meteonorm8_small.sqlite") Then
                fget1.fd(0, 0) = 12 '130517
                Return fget1
            End If
            If codex <> "YOUR-ACCESS-CODE" Then
                fget1.fd(0, 0) = 13 '130517 codex 
                Return fget1
            End If    '130517 codex 
            Monatsname_dll()
            DayNrofMonth_dll()
            latitude = lat
            longitude = lon
            altitude = alt
            If altitude <= -999 Then altitude = Get_Altitude(latitude, longitude, Nothing)
            If tzone >= -12 Then IZzoneProv = tzone Else IZZone = calc_timezone(datadir, latitude, longitude) : IZzoneProv = IZZone
            lokalProv = ifs
            SHHIF = False
            timesys = 0
            FlAziDeg = 0.0#
            FlNeigDeg = 0.0#
            check_orientation()
            '********************************
            gen_variante = 1
            tempvariante = 0
            Fix_Albedo = -999
            TL_varied = True
            Dim tlx As Single = TLxx_scs(datadir, 12, latitude, longitude, altitude)
            Ta_WiMo = 0 : Ta_SoMo = 0 : Gh_WiMo = 0 : Gh_SoMo = 0
            Ta_extr = 0 : gh_extr = 0 : Ta_year = 0 : Gh_year = 0
            RandomSeed = 0
            SIndexProv = SIndex : STypProv = STyp
            ' FillSYTable gets ImportDataStartMonth as it stands from earlier calls, since this
            ' function does not read any import.
            sy = FillSYTable(ImportDataStartMonth, yearx)
            Period_AdaptionR = 1 : Period_Adaption = 1
            beginnPT = 2000 : endpt = 2009
            beginnPG = 1991 : endpg = 2010
            set_location_params_dll()
            '***************************************
            fget1.fd(0, 0) = 0

            Try

                calculate_xstr_mon()  '180607

            Catch ex As Exception
                fget1.fd(0, 0) = StatusFromException(ex)
            End Try

            ' Columns 1..13 receive indices 0..12, as in get_meteo_ghrr_mon; the status stays at
            ' fd(0,0).
            For i As Short = 0 To 12
                fget1.fd(0, i + 1) = tti(i)
                fget1.fd(1, i + 1) = rri(i)
            Next

            Return fget1

        Catch ex As Exception

            ftrans = fget1

            Return fget1

        End Try

    End Function


End Module
