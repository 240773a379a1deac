' Builds a year of hourly weather from monthly means, working on shared global and module arrays
' where -999 marks a missing value and slot 12 of a monthly array holds the annual value. Entry
' routines call reset_params to clear hourly arrays, then a chain_interpolation routine to fill
' monthly means from station reads or interpolation (leaving SIF at -1). An optional calculate7_v,
' _v2 or _v3 perturbation follows, then Calculate7 or a reduced variant. ttsd_interpolate and
' ghsd_interpolate supply the seasonal coefficients the perturbations use, and the adapt_stol
' routines rescale hourly radiation by rank matching. Failures surface as exceptions with short
' code messages.
Imports MN8.Shared.DataLayer

Module Chain_algorithms
    ''' <summary>
    ''' Lag-one coefficient for the monthly temperature anomaly: calculate7_v weights the previous
    ''' anomaly by actm and the new random part by Sqrt(1 - actm^2), which keeps the spread of the
    ''' anomaly near sdtt. ttsd_interpolate sets it from column ttac; when that routine falls back
    ''' to defaults, actm keeps whatever it held before, 0 if no lookup ever succeeded.
    ''' </summary>
    Dim actm As Single
    ''' <summary>
    ''' Seasonal coefficient sets with four slots: 0 for months 0, 1 and 11, 1 for months 2-4, 2 for
    ''' months 5-7 and 3 for months 8-10, as mapped in the calculate7_v routines. ttsd_interpolate
    ''' fills offMm, facMm, sdRMm and sdTMm, and ghsd_interpolate fills offGMm, facGMm and sdGMm.
    ''' Both fall back to fixed values when their lookup fails, so they run before the perturbation
    ''' loops that read these arrays.
    ''' </summary>
    Dim offMm(3), facMm(3), sdRMm(3), sdTMm(3), offGMm(3), facGMm(3), sdGMm(3) As Single
    ''' <summary>
    ''' Built when the module is first used, with a connection that ConnectionFactory opens for
    ''' datadir, so datadir must already be set at that point; both station interpolation routines
    ''' below load their tables through it.
    ''' </summary>
    Private ReadOnly dbHelper As New DbHelper(New ConnectionFactory(datadir).GetConnection, True)


    ''' <summary>
    ''' Clears the hourly and per-minute arrays for every day the month loops reach. Measured and
    ''' derived series get -999 (missing), while counters and shaded parts get 0, so the generators
    ''' start from a known state. For STyp 6, the import flags imp_ta, imp_td, imp_dh, imp_Gh and
    ''' imp_ff keep their imported series. Monthly means and SIF are not touched, which lets
    ''' calculate_x rerun Calculate7 on the same monthly values after each reset.
    ''' </summary>
    Sub reset_params()
        Dim i As Short
        Dim spalte As Short
        Dim un As Short = 0
        For month As Short = 0 To 11
            ' dofy is the month's day-of-year offset from tnr plus the day in the month; an offset
            ' of 31 with dofm 1 gives dofy 32. Every day loop in this module uses the same lookup,
            ' so all hourly arrays share one day index.
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                For hi = 0 To 23
                    ' The test equals Not (STyp = 6 And imp_ta): an import flag protects its
                    ' series only for STyp 6, and for any other STyp imported values are cleared
                    ' as well. The same pattern guards td and rh, dh, Gh and ff below.
                    If (STyp <> 6 Or (STyp = 6 And Not imp_ta)) Then ta(dofy, hi) = -999
                    If (STyp <> 6 Or (STyp = 6 And Not imp_td)) Then
                        td(dofy, hi) = -999
                        rh(dofy, hi) = -999
                    End If
                    If (STyp <> 6 Or (STyp = 6 And Not imp_dh)) Then dh(dofy, hi) = -999
                    If (STyp <> 6 Or (STyp = 6 And Not imp_Gh)) Then Gh(dofy, hi) = -999
                    ' wet, unlike the measured series, restarts at 0 rather than -999, as do the
                    ' snow and shading sums further down.
                    wet(dofy, hi) = 0
                    epy(dofy, hi) = -999
                    mx(dofy, hi) = -999
                    precw(dofy, hi) = -999
                    If (STyp <> 6 Or (STyp = 6 And Not imp_ff)) Then
                        ff(dofy, hi) = -999
                        ffx(dofy, hi) = -999
                    End If
                    tgrd(dofy, hi) = -999
                    GKh(dofy, hi) = -999
                    ' The horizon arrays are reset only in HorizonMode; there the direction,
                    ' sunshine and Dkh series return to -999 while the horizon-shaded sums restart
                    ' at 0.
                    If HorizonMode Then
                        dd(dofy, hi) = -999
                        sd(dofy, hi) = -999
                        Dkh(dofy, hi) = -999
                        ghhori(dofy, hi) = 0
                        Gknh(dofy, hi) = 0
                        dhhori(dofy, hi) = 0
                        Dknh(dofy, hi) = 0
                    End If
                    ' GkHel has five layers, 0 to 4, each cleared for every hour.
                    For i = 0 To 4
                        GkHel(i, dofy, hi) = -999
                    Next i

                    'PVmodule
                    If Formattyp = 98 Or Formattyp = 102 Then
                        ' Minute arrays are reset only for Formattyp 98 and 102. The minute index
                        ' hi * 60 + m runs from 0 to 1439 within a day, so hour 13 minute 5 lands
                        ' at 785.
                        For m As Short = 0 To 59
                            ghmi(dofy, hi * 60 + m) = 0
                            dhmi(dofy, hi * 60 + m) = 0
                            dkmi(dofy, hi * 60 + m) = 0
                            gkmi(dofy, hi * 60 + m) = 0
                            pvmi(dofy, hi * 60 + m) = 0
                            bemi(dofy, hi * 60 + m) = 0
                            If HorizonMode Then
                                ' ghminoHori:wird sp~ter eingetragen
                                ghminoHori(dofy, hi * 60 + m) = 0

                                'Abschattung
                                ghmiHori(dofy, hi * 60 + m) = 0
                                gknhmi(dofy, hi * 60 + m) = 0

                                'Ausrichtung und Simulation horizontseitige Abschattung
                                dhminoHori(dofy, hi * 60 + m) = 0
                                dhmiHori(dofy, hi * 60 + m) = 0

                                'Ausrichtung
                                DKmiHori(dofy, hi * 60 + m) = 0
                            End If
                        Next m
                    End If
                    ' snt is one-dimensional and indexed by the running hour counter un, so its
                    ' order follows the month, day and hour loops; with 365 days in the month
                    ' loops un ends at 8760.
                    snt(un) = 0
                    snta(dofy, hi) = 0
                    dsls(dofy, hi) = 0
                    ghpar(dofy, hi) = 0
                    un = un + 1
                Next hi
                ' rrday holds one value per day and is only reset in HorizonMode.
                If HorizonMode Then
                    rrday(dofy) = 0
                End If
            Next dofm
            ' Each month records the yearx in force when the reset ran.
            ydry(month) = yearx
        Next month

        ' SGF is cleared at the end of every reset.
        SGF = False
    End Sub

    ''' <summary>
    ''' Resets the arrays an hourly import fills, for every one of the 366 day slots (0 to 365) and
    ''' 24 hours, regardless of STyp or import flags. It also resets the 13 monthly slots, annual
    ''' slot 12 included. Here snt runs over 366 * 24 = 8784 entries.
    ''' </summary>
    Sub reset_params_import_hour()

        Dim i, spa As Short
        Dim un As Short = 0
        For dofy = 0 To 365
            For hi = 0 To 23
                Gh(dofy, hi) = -999
                dh(dofy, hi) = -999
                ta(dofy, hi) = -999
                td(dofy, hi) = -999
                Bm(dofy, hi) = -999
                ff(dofy, hi) = -999
                ppt(dofy, hi) = -999
                snt(un) = 0
                un = un + 1
            Next hi
        Next dofy

        For month As Short = 0 To 12
            ghi(month) = -999
            dhi(month) = -999
            bni(month) = -999
            tdi(month) = -999
            tti(month) = -999
            ffi(month) = -999
            rri(month) = -999
        Next month

        ' SIF = 0 marks the monthly means as not computed, so the next chain_interpolation call
        ' enters its station and interpolation branch again instead of skipping it as it does at
        ' -1.
        SIF = 0
        SGF = False

    End Sub

    ''' <summary>
    ''' Sets the receiving plane from FlNeigDeg and FlAziDeg. When SHF is set, it recomputes rdiso
    ''' from RdZZ_numint and sets rriso to its complement, so the two sum to 1, for example 0.3 and
    ''' 0.7. It then clears Gkh and Dkh when the noon samples below call for it.
    ''' </summary>
    Sub check_orientation()
        Call SetPlane(FlNeigDeg, FlAziDeg)
        If SHF Then
            rdiso = RdZZ_numint()
            rriso = 1 - rdiso
        End If
        ' Two samples decide this, day 1 and day 180 at hour 12. When both are positive, every Gkh
        ' and Dkh value of days 0 to 365 is set to 0.
        If Gkh(1, 12) > 0 And Gkh(180, 12) > 0 Then
            ' Projection is fuzzy, it's now surface of wall instate of roof --- snowcalculation out
            For hi = 0 To 23
                Gkh(0, hi) = 0
            Next hi
            For dofy = 0 To 365
                For hi = 0 To 23
                    Gkh(dofy, hi) = 0
                    Dkh(dofy, hi) = 0
                Next hi
            Next dofy

        End If
    End Sub

    ''' <summary>
    ''' Has an empty body, so calls to it have no effect.
    ''' </summary>
    Sub Message_FewStat()
    End Sub

    ''' <summary>
    ''' Builds a minute histogram of gkmi over the year. For each minute with the sun above the
    ''' horizon, bin gkmi - 1 gets +1 in column spalte and in column 166, and column 165 gains the
    ''' hour's ta plus 30 * gkmi / 1000. Declination is called once per day before Sonnenwinkel is
    ''' evaluated for each minute of that day.
    ''' </summary>
    Sub addup_solarschmiede(spalte As Short)

        Dim un As Short
        Dim i As Short
        Dim j As Short

        'figure out which days of year correspond which months
        Try

            For month As Short = 0 To 11
                dpm = DaysPerMonth(month)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(month + 1, sy(month + 1))
                    Call Declination(dofy)

                    For hi = 0 To 23

                        For i = 0 To 59

                            ' Sonnenwinkel takes decimal hours, so minute 30 of hour 9 is 9.5; the
                            ' elevation it produces is read back from hs.
                            Call Sonnenwinkel(hi + i / 60, False)
                            If hs > 0 Then 'solarelevation angle >0
                                ' j is a Short, so the Single result is rounded on assignment.
                                ' gkmi 0 and 1 both end in bin 0, anything from 1231 up ends in
                                ' bin 1229, and gkmi 500 gives bin 499.
                                j = gkmi(dofy, hi * 60 + i) - 1
                                If j < 0 Then j = 0
                                If j > 1229 Then j = 1229

                                hist_schmiede(spalte, j) += 1 ' statistial study/ minutes in table
                                ' Columns 165 and 166 are shared by every spalte and every call,
                                ' so they accumulate across calls. With gkmi 500 and ta 12 this
                                ' adds 12 + 15 = 27.
                                hist_schmiede(165, j) += ta(dofy, hi) + 30 * gkmi(dofy, hi * 60 + i) / 1000
                                hist_schmiede(166, j) += 1
                            End If

                        Next i

                    Next hi

                Next dofm

            Next month

        Catch ex As Exception
            Dim errte As String = ex.Message
            ' The exception is rethrown with the same message and the caught one as its inner
            ' exception.
            Throw New Exception(ex.Message, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Fills the monthly means ghi, tti, ffi, ddi, rri, sdi, tdi, rhi and rdi for the site, with
    ''' months in slots 0-11 and the annual value in slot 12. DRY types read a DRY file. Station
    ''' types 2, 3, 8 and 10 read each quantity from a station when its Param switch is on and
    ''' interpolate it otherwise. Remaining types interpolate what is not imported. Imported monthly
    ''' values then override, SIF is set to -1, and the climate change, extremes or statistics steps
    ''' follow.
    ''' </summary>
    Sub chain_interpolation7()


        'here stick chain 7 interpolation

        Dim spa As Short
        Dim bynull As Boolean
        ' Default reference period for the nearest Gh years and a satellite share of 0; the DRY
        ' branch below replaces the period.
        nearestGh_y1 = 1991
        nearestGh_y2 = 2010
        Gh_share_satellite = 0

        If STyp = 1 Then 'DRY Method
            ' DRYNr below 23 uses DRYm and ReadDry with the 1981-1990 period. From 23 up, ReadDry3
            ' is used, sunshine is interpolated, and the period depends on longitude: 1988-2007
            ' above -20, otherwise 1991-2005.
            If DRYNr < 23 Then
                Call DRYm()
                Call ReadDry(drypath)
                nearestGh_y1 = 1981
                nearestGh_y2 = 1990
            Else
                Call ReadDry3(drypath)
                Call SdInterPolGeo()
                If longitude > -20 Then
                    nearestGh_y1 = 1988
                    nearestGh_y2 = 2007
                Else
                    nearestGh_y1 = 1991
                    nearestGh_y2 = 2005
                End If
                Gh_share_satellite = 0
                ' Rain and rain-day means are interpolated only when the DRY file left the annual
                ' rain slot negative.
                If rri(12) < 0 Then
                    Call RRInterPolGeo()
                    Call RDInterPolGeo()
                End If
            End If
        Else
            'Here it seems to me that the stations data are only read in and then compared to zero
            If SIF <> -1 Then
                If STyp = 2 Or STyp = 3 Or STyp = 8 Or STyp = 10 Then
                    ' And binds tighter than Or, so this reads (Param(1) = 1 And Period_AdaptionR
                    ' = 0) Or (Param(9) = 1 And Period_AdaptionR = 1), then And Not SHHIF.
                    ' Radiation uses Period_AdaptionR; the quantities below use Period_Adaption,
                    ' with Param(0..7) for period 0 and Param(8..12) for period 1.
                    If (Param(1) = 1 And Period_AdaptionR = 0 Or Param(9) = 1 And Period_AdaptionR = 1) And Not SHHIF Then
                        ' The second ReadSta argument selects the quantity. The blocks below pair
                        ' 1 with GHi2, 3 with TTi2, 4 with FFi2, 5 with DDi2, 6 with RRi2, 7 with
                        ' Sdi2, 8 with TDi2, 9 with Rdi2 and 10 with Dhi2, each read from column
                        ' 1.
                        Call ReadSta(1, 1)
                        bynull = False
                        For month As Short = 0 To 12
                            ghi(month) = GHi2(month, 1)
                            ' A single month, or the annual value, at the -999 marker is enough to
                            ' discard the whole station set and interpolate Gh instead.
                            If ghi(month) < -998 Then bynull = True
                        Next month
                        If bynull Then
                            ' option_tmy3 selects the _tmy3usa interpolation variant wherever both
                            ' exist in this routine.
                            If option_tmy3 Then 'fill missing values with triangulation
                                Call GhInterPolGeo_tmy3usa()
                            Else
                                Call GhInterPolGeo() 'Station kann ld_lon oder ld_lat -Absch~tzungen enthalten
                            End If
                        End If
                    Else
                        If option_tmy3 Then
                            Call GhInterPolGeo_tmy3usa() 'triangulation
                        Else
                            Call GhInterPolGeo()
                        End If
                    End If
                    If (Param(0) = 1 And Period_Adaption = 0 Or Param(8) = 1 And Period_Adaption = 1) Then
                        spa = 1
                        Call ReadSta(spa, 3)
                        ' All 13 slots are copied, so the station's annual value replaces the
                        ' previous one too.
                        For month As Short = 0 To 12
                            tti(month) = TTi2(month, spa)
                        Next month
                    Else
                        If option_tmy3 Then
                            Call TaInterPolGeo_tmy3usa()
                        Else
                            Call TaInterPolGeo()
                        End If
                    End If
                    If (Param(2) = 1 And Period_Adaption = 0 Or Param(10) = 1 And Period_Adaption = 1) Then
                        spa = 1
                        Call ReadSta(spa, 4)
                        For month As Short = 0 To 12
                            ffi(month) = FFi2(month, spa)
                        Next month
                    Else
                        If option_tmy3 Then
                            Call FFInterPolGeo_tmy3usa()
                        Else
                            Call FFInterPolGeo()
                        End If
                    End If
                    If Param(3) = 1 Then
                        spa = 1
                        Call ReadSta(spa, 5)
                        For month As Short = 0 To 12
                            ddi(month) = DDi2(month, spa)
                        Next month
                    Else
                        Call DDInterPolGeo()
                    End If
                    If (Param(4) = 1 And Period_Adaption = 0 Or Param(11) = 1 And Period_Adaption = 1) Then
                        spa = 1
                        Call ReadSta(spa, 6)
                        For month As Short = 0 To 12
                            rri(month) = RRi2(month, spa)
                        Next month
                    Else
                        Call RRInterPolGeo()
                    End If
                    ' Sunshine uses Param(5) alone, with no period alternative, and is
                    ' interpolated whenever SHHIF is set.
                    If Param(5) = 1 And Not SHHIF Then
                        spa = 1
                        Call ReadSta(spa, 7)
                        For month As Short = 0 To 12
                            sdi(month) = Sdi2(month, spa)
                        Next month
                    Else
                        Call SdInterPolGeo()
                    End If
                    If (Param(6) = 1 And Period_Adaption = 0 Or Param(12) = 1 And Period_Adaption = 1) Then
                        spa = 1
                        Call ReadSta(spa, 8)
                        For month As Short = 0 To 12
                            tdi(month) = TDi2(month, spa)
                            ' Relative humidity comes from the station dew point and tti, so the
                            ' temperature block above has to run first.
                            rhi(month) = rhcalc(tdi(month), tti(month))
                        Next month
                    Else
                        If option_tmy3 Then
                            Call TdInterPolGeo_tmy3usa()
                        Else
                            Call TdInterPolGeo() 'rh, td
                        End If
                    End If
                    If Not imp_rd Then
                        If Param(7) = 1 Then
                            spa = 1
                            Call ReadSta(spa, 9)
                            For month As Short = 0 To 12
                                rdi(month) = Rdi2(month, spa)
                            Next
                        Else
                            Call RDInterPolGeo()
                        End If
                    End If
                    ' STyp 8 additionally reads the diffuse monthly means and keeps an unchanged
                    ' copy in dhiori.
                    If STyp = 8 Then
                        spa = 1
                        Call ReadSta(spa, 10)
                        For month As Short = 0 To 12
                            dhi(month) = Dhi2(month, spa)
                            dhiori(month) = dhi(month)
                        Next month
                    End If
                    ' STYP 2 - Statistnd umrechnen
                    If (STyp = 10 And Not imp_Gh) Then
                        If option_tmy3 Then
                            Call GhInterPolGeo_tmy3usa()
                        Else
                            Call GhInterPolGeo()
                        End If
                    End If

                    ' Fallback pass: any quantity whose annual slot is still negative after the
                    ' reads is interpolated. Temperature uses -990 because a real annual mean can
                    ' be below 0, so only the -999 marker triggers it.
                    If ghi(12) < 0 Then 'recalc only if values are missing
                        If option_tmy3 Then
                            Call GhInterPolGeo_tmy3usa()
                        Else
                            Call GhInterPolGeo()
                        End If
                    End If
                    If tti(12) < -990 Then
                        If option_tmy3 Then
                            Call TaInterPolGeo_tmy3usa()
                        Else
                            Call TaInterPolGeo()
                        End If
                    End If
                    If ffi(12) < 0 Then
                        If option_tmy3 Then
                            Call FFInterPolGeo_tmy3usa()
                        Else
                            Call FFInterPolGeo()
                        End If
                    End If
                    If rhi(12) < 0 Then
                        If option_tmy3 Then 'rh, td
                            Call TdInterPolGeo_tmy3usa()
                        Else
                            Call TdInterPolGeo()
                        End If
                    End If
                    If rri(12) < 0 Then
                        Call RRInterPolGeo()
                    End If
                    If sdi(12) < 0 Then
                        Call SdInterPolGeo()
                    End If
                    If rdi(12) < 0 Then Call RDInterPolGeo()
                    If ddi(12) < 0 Then Call DDInterPolGeo()

                Else
                    'Daily monthly measured values 7.005
                    If Not (imp_Gh And STyp = 6) Then
                        If imp_Gh Then
                            bynull = False
                            For month As Short = 0 To 12
                                If ghi_imp(month) < -100 Then bynull = True
                            Next month
                        Else
                            bynull = True
                        End If
                        If bynull Then
                            If option_tmy3 Then
                                Call GhInterPolGeo_tmy3usa()
                            Else
                                Call GhInterPolGeo()
                            End If
                            Call GHmaxMaxEsra2()
                        Else
                            Call GHmaxMaxEsra3()
                        End If
                    End If
                    ' Same rule as for Gh: temperature is interpolated when not imported, or when
                    ' any tti_imp month is below -100.
                    If Not (imp_ta And STyp = 6) Then 'new 7002
                        bynull = False
                        If imp_ta Then
                            For month As Short = 0 To 12
                                If tti_imp(month) < -100 Then bynull = True
                            Next month
                        Else
                            bynull = True
                        End If
                        If bynull Then
                            If option_tmy3 Then
                                Call TaInterPolGeo_tmy3usa()
                            Else
                                Call TaInterPolGeo()
                            End If
                        End If
                    End If
                    ' Dew point is interpolated only when it is not imported.
                    If Not (imp_td And STyp = 6) Then
                        If option_tmy3 Then
                            If Not imp_td Then Call TdInterPolGeo_tmy3usa()
                        Else
                            If Not imp_td Then Call TdInterPolGeo() 'rh, td
                        End If
                    End If
                    If Not (imp_ff And STyp = 6) Then 'new 7002
                        bynull = False
                        If imp_ff Then
                            For month As Short = 0 To 12
                                If ffi_imp(month) < -100 Then bynull = True
                            Next month
                        Else
                            bynull = True
                        End If
                        If bynull Then
                            If option_tmy3 Then
                                Call FFInterPolGeo_tmy3usa()
                            Else
                                Call FFInterPolGeo()
                            End If
                        End If
                    End If
                    ' Wind direction is interpolated unless STyp 6 supplies it by import.
                    If Not (imp_dd And STyp = 6) Then
                        Call DDInterPolGeo()
                    End If
                    ' The condition reduces to Not imp_rr, so rain is interpolated whenever it is
                    ' not imported, for any STyp; the rain-day line follows the same pattern.
                    If Not (imp_rr And STyp = 6) And Not imp_rr Then Call RRInterPolGeo()
                    If Not (imp_rd And STyp = 6) And Not imp_rd Then Call RDInterPolGeo()
                    ' Sunshine is interpolated unconditionally in this branch.
                    Call SdInterPolGeo()
                End If
            End If
        End If

        ' Imported monthly means override the computed ones. Months above -999 replace the
        ' computed value, missing months keep it, and the annual slot is the plain mean of all 12.
        ' Imported January to November with a -999 December therefore averages in the computed
        ' December.
        If imp_gh Then
            ghi(12) = 0
            For month As Short = 0 To 11
                If ghi_imp(month) > -999 Then ghi(month) = ghi_imp(month)
                ghi(12) += ghi(month)
            Next
            ghi(12) /= 12
        End If

        If imp_ta Then
            tti(12) = 0
            For month As Short = 0 To 11
                If tti_imp(month) > -999 Then tti(month) = tti_imp(month)
                tti(12) += tti(month)
            Next
            tti(12) /= 12
        End If

        If imp_ff Then
            ffi(12) = 0
            For month As Short = 0 To 11
                If ffi_imp(month) > -999 Then ffi(month) = ffi_imp(month)
                ffi(12) += ffi(month)
            Next
            ffi(12) /= 12
        End If

        If imp_td Then
            tdi(12) = 0
            For month As Short = 0 To 11
                If tdi_imp(month) > -999 Then tdi(month) = tdi_imp(month)
                tdi(12) += tdi(month)
            Next
            tdi(12) /= 12
        Else
            ' With temperature imported but dew point not, tdi(12) below -50 means no dew point
            ' was produced yet (it is still -999), so it is interpolated now.
            If imp_ta And tdi(12) < -50 Then 'tdi would remain -999
                If option_tmy3 Then
                    If Not imp_td Then Call TdInterPolGeo_tmy3usa()
                Else
                    If Not imp_td Then Call TdInterPolGeo()
                End If
            End If
        End If

        ' Rain and rain days keep the 12-month sum in slot 12, not a mean, which matches how
        ' calculate7_v builds rri(12) and rdi(12).
        If imp_rr Then
            rri(12) = 0
            For month As Short = 0 To 11
                If rri_imp(month) > -999 Then rri(month) = rri_imp(month)
                rri(12) += rri(month)
            Next
        End If

        If imp_rd Then
            rdi(12) = 0
            For month As Short = 0 To 11
                If rdi_imp(month) > -999 Then rdi(month) = rdi_imp(month)
                rdi(12) += rdi(month)
            Next
        End If

        ' Marks the monthly means as complete; later calls skip the station and interpolation part
        ' until SIF changes.
        SIF = -1

        ' Climate-change scaling is applied to the finished monthly means.
        If scenX > 0 Then Call calc_cchange2()

        ' When extremes are requested, handle_extremes alters the means, and GHmaxMaxEsra2 runs
        ' again for Gh extremes. Otherwise all 13 tti and ghi values, annual slot included, are
        ' saved to ttiori and ghiori before ReadStatistics.
        If gh_extr > 0 Or Ta_extr > 0 Then
            Call handle_extremes()

            If gh_extr > 0 Then Call GHmaxMaxEsra2()
        Else
            Array.Copy(tti, ttiori, 13)
            Array.Copy(ghi, ghiori, 13)
            Call ReadStatistics()
        End If

    End Sub

    ''' <summary>
    ''' Grid version of chain_interpolation7 that fills only the Gh monthly means. It uses DRY files
    ''' for STyp 1 and station Gh or interpolation for STyp 2, 3, 8 and 10. Other types get
    ''' interpolation plus GHmaxMaxEsra2 unless STyp 6 imports Gh. It sets no nearest-year period
    ''' and applies no imported overrides, but ends with the same SIF, climate-change and extremes
    ''' steps.
    ''' </summary>
    Sub chain_interpolation7xsg()
        'chain for grid calculations - radiation not measured

        If STyp = 1 Then 'DRY Method
            If DRYNr < 23 Then
                Call DRYm() ' --> stationsdistanzen und Werte, auf geographische l~nge und ~nderung der Zeiten der Tage, an denen man misst
                Call ReadDry(drypath)
            Else
                Call ReadDry3(drypath)
            End If
        Else
            'Here it seems to me that the stations data are only read in and then compared to zero
            If SIF <> -1 Then
                If STyp = 2 Or STyp = 3 Or STyp = 8 Or STyp = 10 Then
                    If (Param(1) = 1 And Period_AdaptionR = 0 Or Param(9) = 1 And Period_AdaptionR = 1) And Not SHHIF Then
                        Call ReadSta(1, 1)
                        Dim month As Short
                        Dim bynull As Boolean = False
                        For month = 0 To 12
                            ghi(month) = GHi2(month, 1)
                            If ghi(month) < -998 Then bynull = True
                        Next month
                        If bynull Then
                            If option_tmy3 Then 'fill missing values with triangulation
                                Call GhInterPolGeo_tmy3usa()
                            Else
                                Call GhInterPolGeo() 'Station kann ld_lon oder ld_lat -Absch~tzungen enthalten
                            End If
                        End If
                    Else
                        If option_tmy3 Then
                            Call GhInterPolGeo_tmy3usa() 'triangulation
                        Else
                            Call GhInterPolGeo()
                        End If
                    End If
                Else
                    'Daily monthly measured values 7.005
                    If Not (imp_Gh And STyp = 6) Then
                        If option_tmy3 Then
                            Call GhInterPolGeo_tmy3usa()
                        Else
                            Call GhInterPolGeo()
                        End If
                        Call GHmaxMaxEsra2()
                    End If
                End If
            End If
        End If

        SIF = -1

        If scenX > 0 Then Call calc_cchange2()

        If gh_extr > 0 Or Ta_extr > 0 Then
            Call handle_extremes()

            If gh_extr > 0 Then Call GHmaxMaxEsra2()
        Else
            Array.Copy(tti, ttiori, 13)
            Array.Copy(ghi, ghiori, 13)
            Call ReadStatistics()
        End If

    End Sub

    ''' <summary>
    ''' Grid version for Gh and rain only. Gh is handled as in chain_interpolation7xsg. For station
    ''' types, rri comes from station quantity 6 or interpolation; for other types it is
    ''' interpolated when rain is not imported.
    ''' </summary>
    Sub chain_interpolation7xsgr()
        'chain for grid calculations - radiation not measured and rain only

        If STyp = 1 Then 'DRY Method
            If DRYNr < 23 Then
                Call DRYm() ' --> stationsdistanzen und Werte, auf geographische l~nge und ~nderung der Zeiten der Tage, an denen man misst
                Call ReadDry(drypath)
            Else
                Call ReadDry3(drypath)
            End If
        Else
            If SIF <> -1 Then
                If STyp = 2 Or STyp = 3 Or STyp = 8 Or STyp = 10 Then
                    If (Param(1) = 1 And Period_AdaptionR = 0 Or Param(9) = 1 And Period_AdaptionR = 1) And Not SHHIF Then
                        Call ReadSta(1, 1)
                        Dim month As Short
                        Dim bynull As Boolean = False
                        For month = 0 To 12
                            ghi(month) = GHi2(month, 1)
                            If ghi(month) < -998 Then bynull = True
                        Next month
                        If bynull Then
                            If option_tmy3 Then 'fill missing values with triangulation
                                Call GhInterPolGeo_tmy3usa()
                            Else
                                Call GhInterPolGeo() 'Station kann ld_lon oder ld_lat -Absch~tzungen enthalten
                            End If
                        End If
                    Else
                        If option_tmy3 Then
                            Call GhInterPolGeo_tmy3usa() 'triangulation
                        Else
                            Call GhInterPolGeo()
                        End If
                    End If
                    ' Same rain period switch as the full chain: Param(4) with Period_Adaption 0,
                    ' or Param(11) with Period_Adaption 1.
                    If Param(4) = 1 And Period_Adaption = 0 Or Param(11) = 1 And Period_Adaption = 1 Then
                        Call ReadSta(1, 6)
                        For month As Short = 0 To 12
                            rri(month) = RRi2(month, 1)
                        Next month
                    Else
                        Call RRInterPolGeo()
                    End If
                Else
                    'Daily monthly measured values 7.005
                    If Not (imp_Gh And STyp = 6) Then
                        If option_tmy3 Then
                            Call GhInterPolGeo_tmy3usa()
                        Else
                            Call GhInterPolGeo()
                        End If
                        Call GHmaxMaxEsra2()
                    End If
                    If Not (imp_rr And STyp = 6) And Not imp_rr Then
                        Call RRInterPolGeo()
                    End If
                End If
            End If
        End If

        SIF = -1

        If scenX > 0 Then Call calc_cchange2()

        If gh_extr > 0 Or Ta_extr > 0 Then
            Call handle_extremes()

            If gh_extr > 0 Then Call GHmaxMaxEsra2()
        Else
            Array.Copy(tti, ttiori, 13)
            Array.Copy(ghi, ghiori, 13)
            Call ReadStatistics()
        End If

    End Sub

    ''' <summary>
    ''' Grid version for temperature and rain only: tti from station quantity 3 or interpolation,
    ''' and rri as in chain_interpolation7xsgr. Gh is not filled here, which is why
    ''' calculate7_ipxstr checks tti instead of ghi.
    ''' </summary>
    Sub chain_interpolation7xstr()

        If STyp = 1 Then 'DRY Method
            If DRYNr < 23 Then
                Call DRYm() ' --> stationsdistanzen und Werte, auf geographische l~nge und ~nderung der Zeiten der Tage, an denen man misst
                Call ReadDry(drypath)
            Else
                Call ReadDry3(drypath)
            End If
        Else
            If SIF <> -1 Then
                If STyp = 2 Or STyp = 3 Or STyp = 8 Or STyp = 10 Then
                    ' Same temperature period switch as the full chain: Param(0) with
                    ' Period_Adaption 0, or Param(8) with Period_Adaption 1.
                    If (Param(0) = 1 And Period_Adaption = 0 Or Param(8) = 1 And Period_Adaption = 1) Then
                        Dim spa As Short
                        spa = 1
                        Call ReadSta(spa, 3)
                        For month As Short = 0 To 12
                            tti(month) = TTi2(month, 1)
                        Next month
                    Else
                        If option_tmy3 Then
                            Call TaInterPolGeo_tmy3usa()
                        Else
                            Call TaInterPolGeo()
                        End If
                    End If
                    If Param(4) = 1 And Period_Adaption = 0 Or Param(11) = 1 And Period_Adaption = 1 Then
                        Call ReadSta(1, 6)
                        For month As Short = 0 To 12
                            rri(month) = RRi2(month, 1)
                        Next month
                    Else
                        Call RRInterPolGeo()
                    End If
                Else
                    'Daily monthly measured values 7.005
                    If Not (imp_ta And STyp = 6) Then
                        If option_tmy3 Then
                            Call TaInterPolGeo_tmy3usa()
                        Else
                            Call TaInterPolGeo()
                        End If
                    End If
                    If Not (imp_rr And STyp = 6) And Not imp_rr Then
                        Call RRInterPolGeo()
                    End If
                End If
            End If
        End If

        SIF = -1


        If scenX > 0 Then Call calc_cchange2()

        If gh_extr > 0 Or Ta_extr > 0 Then
            Call handle_extremes()

            If gh_extr > 0 Then Call GHmaxMaxEsra2()
        Else
            Array.Copy(tti, ttiori, 13)
            Array.Copy(ghi, ghiori, 13)
            Call ReadStatistics()
        End If


    End Sub


    ''' <summary>
    ''' Runs the full monthly chain and rejects the site, throwing message 1, when NotPossFlag is
    ''' set or no month has ghi above 0.
    ''' </summary>
    Sub calculate7_ip()

        Dim i As Short

        chain_interpolation7()

        ' md stays True only when all 12 monthly Gh values are 0 or negative, for example when all
        ' are still at -999; the annual slot is not checked.
        Dim md As Boolean = True
        For month As Short = 0 To 11
            If ghi(month) > 0 Then md = False
        Next

        If NotPossFlag Or md Then
            Throw New Exception("1")
        End If

    End Sub


    ''' <summary>
    ''' Same rejection rule after the Gh-only grid chain.
    ''' </summary>
    Sub calculate7_ipxsg()

        Dim i As Short

        chain_interpolation7xsg()

        Dim md As Boolean = True
        For month As Short = 0 To 11
            If ghi(month) > 0 Then md = False
        Next

        If NotPossFlag Or md Then
            Throw New Exception("1")
        End If

    End Sub

    ''' <summary>
    ''' Same rejection rule after the Gh-and-rain grid chain.
    ''' </summary>
    Sub calculate7_ipxsgr()

        Dim i As Short

        chain_interpolation7xsgr()

        Dim md As Boolean = True
        For month As Short = 0 To 11
            If ghi(month) > 0 Then md = False
        Next

        If NotPossFlag Or md Then
            Throw New Exception("1")
        End If

    End Sub

    ''' <summary>
    ''' Temperature-only grid chain; the site is rejected when every monthly tti is -100 or lower,
    ''' which the -999 marker satisfies.
    ''' </summary>
    Sub calculate7_ipxstr()

        Dim i As Short

        chain_interpolation7xstr()

        Dim md As Boolean = True
        For month As Short = 0 To 11
            If tti(month) > -100 Then md = False
        Next

        If NotPossFlag Or md Then
            Throw New Exception("1")
        End If

    End Sub


    ''' <summary>
    ''' Generates the hourly year from the monthly means. It covers radiation (daily and hourly
    ''' clearness, beam and diffuse), temperature, wind, rain, humidity, snow, tilted-plane values,
    ''' longwave, sky luminance and sunshine, then Formattyp-specific output and calc_pv. Steps
    ''' report failure through NotPossFlag, which is turned into an exception with a short code.
    ''' </summary>
    Sub Calculate7()
        Try


            ' CM_read reads the table named by CMTabName, so the name is set first.
            CMTabName = datadir + "cmtable.rdm"

            Call CM_read()

            calc_snow_flag = False


            ' gen_variante 3 takes its own radiation and temperature path: GHmaxMain, the cloud
            ' factor, the diffuse split, the cloud factor again, then TaGenDayCs and TaGenHourCs.
            ' The later radiation and temperature blocks exclude variant 3.
            If gen_variante = 3 Then

                Call GHmaxMain()


                Call CloudFactor()

                If Not (STyp = 6 And imp_dh) Then
                    If HorizonMode Then
                        Call DiffuseBeam2HorizonMode()
                    Else
                        Call DiffuseBeam2()
                    End If
                End If

                If NotPossFlag = True Then Throw New Exception("5")

                Call CloudFactor()

                Call TaGenDayCs()
                Call TaGenHourCs()

            Else 'normal generation module:


                GhMaxF = False
                ' And binds tighter than Or. Daily clearness is generated for STyp other than 1
                ' and 6 (in variant 6 only when a noon sample is missing), or for STyp 6 when
                ' neither hourly nor daily Gh is imported.
                If Not STyp = 6 And Not STyp = 1 And
                    (Not gen_variante = 6 Or ta(182, 12) < -50 Or Gh(90, 12) <= 0 Or ff(182, 12) < 0) Or
                    STyp = 6 And Not imp_Gh And Not imp_Ghd Then
                    Call KTdGenCs()
                    If NotPossFlag Then Throw New Exception("2")
                End If
            End If

            ' gen_variante 0 uses KThGenSODA_mp; every other variant uses KThGenSODA_mp_v2,
            ' subject to the variant-6 test below.
            If gen_variante = 0 Then 'langes"Best Model"
                'newly (7.004) new--------------------
                'KTdGen umrechnen auf KT (Gh) Summe = KTd

                'bei hybrid: dr~ber noch KTbd berechnen
                'den Tag zuf~llig ausw~hlen
                Call KThGenSODA_mp()

                'new ende-----------------------------
            Else
                ' Recurring variant-6 test. A step is skipped only when gen_variante is 6 and the
                ' noon samples hold data: ta(182, 12) at least -50, Gh(90, 12) above 0 and ff(182,
                ' 12) at least 0. Otherwise the step runs. Not applies to the comparison as a
                ' whole, i.e. Not (gen_variante = 6).
                If Not gen_variante = 6 Or
                ta(182, 12) < -50 Or Gh(90, 12) <= 0 Or ff(182, 12) < 0 Then
                    Call KThGenSODA_mp_v2()
                End If
            End If
            ' DRY files (STyp 1) and variant 3 skip the hourly radiation split here.
            If STyp <> 1 And gen_variante <> 3 Then

                ' STyp 6 with hourly Gh imported but no daily Gh import keeps the imported hours.
                If Not (STyp = 6 And imp_Gh And Not imp_Ghd) Then

                    If Not gen_variante = 6 Or
                        ta(182, 12) < -50 Or Gh(90, 12) <= 0 Or ff(182, 12) < 0 Then
                        Call KThGenSODA_hv_v2()
                    End If

                    If NotPossFlag = True Then Throw New Exception("3")
                End If

                ' Diffuse and beam are derived unless STyp 6 imports diffuse; HorizonMode selects
                ' the horizon-aware version, as it does everywhere in this routine.
                If Not (STyp = 6 And imp_dh) Then
                    If HorizonMode Then
                        Call DiffuseBeam2HorizonMode()
                    Else
                        Call DiffuseBeam2()
                    End If
                End If

                If NotPossFlag = True Then Throw New Exception("5")

                Call CloudFactor()

            End If

            ' Non-DRY sites generate temperature, wind, rain and humidity; DRY sites only derive
            ' diffuse and, depending on location, cloud factor and rain.
            If Not (STyp = 1) Then

                ' Temperature is generated unless STyp 6 imports hourly ta without a daily import,
                ' or variant 3 has already made it; in those cases only td_minmax runs.
                ' tempvariante 0 selects TaGenDay2, and any other value selects TaGenDay3.
                If Not (STyp = 6 And imp_ta And Not imp_tad) And gen_variante <> 3 Then
                    If tempvariante = 0 Then
                        If Not gen_variante = 6 Or
                            ta(182, 12) < -50 Or Gh(90, 12) <= 0 Then
                            Call TaGenDay2()
                        End If
                    Else
                        If Not gen_variante = 6 Or
                            ta(182, 12) < -50 Or Gh(90, 12) <= 0 Then
                            Call TaGenDay3()
                        End If
                    End If

                    If Not gen_variante = 6 Or
                        ta(182, 12) < -50 Or Gh(90, 12) <= 0 Then
                        Call TaGenHour2()
                    End If
                Else
                    Call td_minmax()
                End If

                If NotPossFlag = True Then Throw New Exception("6")

                If Not (STyp = 6 And imp_ff And Not imp_ffd) Then
                    ' In variant 6, wind is regenerated only when the ta sample is missing or all
                    ' three noon wind samples (days 90, 182 and 270) are 0 or below; wind
                    ' direction below uses the same rule on dd.
                    If Not gen_variante = 6 Or
                        ta(182, 12) < -50 Or
                        ff(182, 12) <= 0 And ff(90, 12) <= 0 And ff(270, 12) <= 0 Then
                        Call WindGen()
                    End If
                End If


                If Not (STyp = 6 And imp_dd) Then
                    If Not gen_variante = 6 Or
                        ta(182, 12) < -50 Or
                        dd(182, 12) <= 0 And dd(90, 12) <= 0 And dd(270, 12) <= 0 Then
                        Call WindDir()
                    End If
                End If

                If NotPossFlag = True Then
                    Throw New Exception("Generation of hourly wind values failed")
                End If

                ' Rain, wet/dry and humidity depend on temperature, so all four noon samples on
                ' days 0, 100, 200 and 300 must be above -80, otherwise these steps are skipped.
                If ta(0, 12) > -80 And ta(100, 12) > -80 And
                    ta(200, 12) > -80 And ta(300, 12) > -80 Then

                    ' Imported hourly rain without a daily import is kept; wetdry and HumidGen run
                    ' in either case.
                    If Not (STyp = 6 And imp_rr And Not imp_rrd) Then
                        Call rainmaker()
                    End If

                    Call wetdry()
                    If NotPossFlag = True Then Throw New Exception("8")

                    Call HumidGen()
                    If NotPossFlag = True Then Throw New Exception("Generation of hourly humidity values failed")
                End If
            Else
                ' DRY branch: with SHF the diffuse split runs, otherwise monthly mean diffuse
                ' values are used.
                If SHF Then
                    If HorizonMode Then
                        Call DiffuseBeam2HorizonMode()
                    Else
                        Call DiffuseBeam2()
                    End If
                Else
                    Call calc_diffuse_monmean()
                End If
                ' For longitude below -50 or above 100, cloud factor and rain are always
                ' generated. Elsewhere only DRY files with DRYNr 23 or more get the cloud factor,
                ' and rain only when nation_europe returns 49.
                If longitude < -50 Or longitude > 100 Then
                    Call CloudFactor()
                    Call rainmaker()
                Else
                    If Not DRYNr < 23 Then
                        Call CloudFactor()
                        If nation_europe(latitude, longitude, datadir) = 49 Then Call rainmaker()
                    End If
                End If
            End If

            calc_snow_flag = False
            ' Snow is modelled only when annual rain exceeds 200 and the annual mean temperature
            ' exceeds -8. Otherwise every hour of snta and snt and every snowmon is set to -999,
            ' with snt_i stepping in the same month, day and hour order as in reset_params.
            If rri(12) > 200 And tti(12) > -8 Then
                Call calc_snow()
            Else
                Dim snt_i As Short = 0
                For month As Short = 0 To 11
                    For dofm = 0 To DaysPerMonth(month) - 1
                        dofy = dofm + tnr(month + 1, sy(month + 1))
                        For hi = 0 To 23
                            snta(dofy, hi) = -999
                            snt(snt_i) = -999 'snow station
                            snt_i += 1
                        Next hi
                    Next dofm
                    snowmon(month) = -999
                Next month
            End If 'hier damit bei Hochgebirge der Schnee dann trotzdem kommt

            ' Tilted planes get the tilt conversion; horizontal ones with SHF get the diffuse
            ' split again instead.
            If FlNeigDeg > 0 Then
                If HorizonMode Then
                    Call TiltHourDataHorizonMode()
                Else
                    Call TiltHourData()
                End If
            Else
                If SHF Then
                    If HorizonMode Then
                        Call DiffuseBeam2HorizonMode()
                    Else
                        Call DiffuseBeam2()
                    End If
                End If
            End If

            ' DRY files with irdmon(3) > 0 and bgi(3) >= 0 use LWaveGenDRY; any other DRY file
            ' runs LWaveGen and then calc_PrecW, and non-DRY sites run LWaveGen alone.
            If STyp <> 1 Then
                Call LWaveGen()
            Else
                If irdmon(3) > 0 And bgi(3) >= 0 Then
                    Call LWaveGenDRY()
                Else
                    Call LWaveGen()
                    Call calc_PrecW()
                End If
            End If

            Call SkyLuminance()

            ' call sd-module
            'Total global irradiance (Wh/m2) during daylight hours
            'Gh - on a horizontal surface	
            If STyp > 1 Or STyp = 1 And DRYNr > 23 Or SHFGT5 Then
                Call sunshine_Gen()
            End If
            Call sd_astronom_gen()


            If NotPossFlag = True Then Throw New Exception("11")

            ' Format-specific post-processing. Formattyp 98, 102 and any value not listed add
            ' nothing here, and calc_pv runs after the Select for every format.
            Select Case Formattyp

                Case 2
                    Call HeliosHourData4()
                Case 5 '8.0
                    ' For format 5, ParamX(32) or ParamX(38) adds moving-plane values and
                    ' ParamX(34) adds the UV series, tilted as well when FlNeigDeg is above 0.
                    If ParamX(32) > 0 Or ParamX(38) > 0 Then
                        Call TiltMove()
                    End If
                    If ParamX(34) > 0 Then
                        Call UVA_c()
                        Call UVB_c()
                        Call UV_allsky() 'in Soda_module

                        If FlNeigDeg > 0 Then
                            Call InitTilt()
                            Call Tilt_UVallsky()
                            Call Tilt_UVbllsky()

                        End If
                    End If

                Case 10
                    Call HeliosHourData4()
                Case 11
                    Call HeliosHourData4()
                Case 14
                    Call StOpHourdata()
                Case 17
                    'biomodel
                    Call UVA_c()
                    Call UVB_c()
                    Call UV_allsky() 'in Soda_module

                    If FlNeigDeg > 0 Then
                        Call InitTilt()
                        Call Tilt_UVallsky()
                        Call Tilt_UVbllsky()
                    End If

                Case 24, 36, 97
                    Call HeliosHourData4()
                Case 29
                    Call HeliosHourData4()
                Case 37
                    Call HeliosHourData16()
                Case 38
                    Call HeliosHourData154()
                Case 39
                    Call HeliosHourData24() 'prozess
                Case 96, 101, 115
                    Call UVA_c()
                    Call UVB_c()
                    Call UV_allsky() 'in Soda_module
                    If FlNeigDeg > 0 Then
                        Call InitTilt()
                        Call Tilt_UVallsky()
                        Call Tilt_UVbllsky()
                    End If

                Case 98

                Case 102 'PVModelling

            End Select
            Call calc_pv()


            ' After an extremes run, SIF returns to 0, so the next chain_interpolation call
            ' recomputes the monthly means instead of reusing the altered ones.
            If (gh_extr > 0 Or Ta_extr > 0) Then
                SIF = 0
            End If
        Catch ex As Exception
            Dim errte As String = ex.Message
            ' NotPossFlag is cleared before rethrowing, so the next run's flag checks do not fail
            ' on the old value; only the message is carried into the new exception.
            NotPossFlag = False
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reduced generation chain. Radiation and temperature are made as in Calculate7 but without
    ''' the variant-6 shortcuts or HorizonMode, then snow is marked missing for every hour, tilt is
    ''' applied and calc_pv runs. Wind, rain, humidity, longwave and the Formattyp steps are not
    ''' run.
    ''' </summary>
    Sub Calculate7s()
        Try

            CMTabName = datadir + "cmtable.rdm"

            Call CM_read()

            calc_snow_flag = False

            If gen_variante = 3 Then

                Call GHmaxMain()

                Call CloudFactor()

                Call TaGenDayCs()
                Call TaGenHourCs()

            Else 'normal generation module:


                GhMaxF = False
                If Not STyp = 6 And Not STyp = 1 Then
                    Call KTdGenCs()
                    If NotPossFlag Then Throw New Exception("2")
                End If
            End If

            If gen_variante = 0 Then 'langes"Best Model"
                'newly (7.004) new--------------------
                'KTdGen umrechnen auf KT (Gh) Summe = KTd

                'bei hybrid: dr~ber noch KTbd berechnen
                'den Tag zuf~llig ausw~hlen
                Call KThGenSODA_mp()

                'new ende-----------------------------
            Else
                Call KThGenSODA_mp_v2()
            End If
            If STyp <> 1 And gen_variante <> 3 Then
                ' Unlike Calculate7, any STyp 6 Gh import keeps the imported hours, whatever the
                ' daily import flag says.
                If Not (STyp = 6 And imp_Gh) Then

                    Call KThGenSODA_hv_v2()
                    If NotPossFlag = True Then Throw New Exception("3")
                End If

                If Not (STyp = 6 And imp_dh) Then Call DiffuseBeam2()

                If NotPossFlag = True Then Throw New Exception("5")

                Call CloudFactor()
            End If

            If Not (STyp = 1) Then

                ' Any STyp 6 temperature import skips temperature generation here, and td_minmax
                ' is not called as a substitute.
                If Not (STyp = 6 And imp_ta) Then
                    If tempvariante = 0 Then
                        Call TaGenDay2()
                    Else
                        Call TaGenDay3()
                    End If
                    Call TaGenHour2()

                End If

                If NotPossFlag = True Then Throw New Exception("6")

            Else
                ' l~t sich auf das Einzelstation beziehen, nicht unbedingt Abwandung falls Stationen aus anderem Land vorhanden sind
                If SHF Then
                    Call DiffuseBeam2()
                Else
                    Call calc_diffuse_monmean()
                End If
            End If

            ' Snow is never modelled in this chain; every hour and month is marked -999.
            Dim snt_i As Short = 0
            For month As Short = 0 To 11
                For dofm = 0 To DaysPerMonth(month) - 1
                    dofy = dofm + tnr(month + 1, sy(month + 1))
                    For hi = 0 To 23
                        snta(dofy, hi) = -999
                        snt(snt_i) = -999 'snow station
                        snt_i += 1
                    Next hi
                Next dofm
                snowmon(month) = -999
            Next month

            If FlNeigDeg > 0 Then
                Call TiltHourData()
            Else
                If SHF Then
                    Call DiffuseBeam2()
                End If
            End If

            Call calc_pv()

            If (gh_extr > 0 Or Ta_extr > 0) Then
                SIF = 0
            End If
        Catch ex As Exception
            Dim errte As String = ex.Message
            NotPossFlag = False
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Radiation-only grid chain: daily and hourly clearness, diffuse split, tilt for inclined
    ''' planes, then calc_pv. Every step runs unconditionally, and the failure codes match those of
    ''' Calculate7.
    ''' </summary>
    Sub Calculate7xsg()
        Try

            CMTabName = datadir + "cmtable.rdm"

            Call CM_read()

            calc_snow_flag = False


            Call KTdGenCs()
            If NotPossFlag Then Throw New Exception("2")

            'new (7.004) new--------------------
            'KTdGen umrechnen auf KT (Gh) Summe = KTd
            'bei hybrid: dr~ber noch KTbd berechnen
            'den Tag zuf~llig ausw~hlen
            Call KThGenSODA_mp_v2()

            'new ende-----------------------------

            Call KThGenSODA_hv_v2()

            If NotPossFlag = True Then Throw New Exception("3")

            Call DiffuseBeam2()

            If NotPossFlag = True Then Throw New Exception("5")

            If FlNeigDeg > 0 Then Call TiltHourData()

            Call calc_pv()

            If (gh_extr > 0 Or Ta_extr > 0) Then
                SIF = 0
            End If

        Catch ex As Exception
            Dim errte As String = ex.Message
            NotPossFlag = False
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Perturbs the monthly means into a random variant year. Temperature follows an autocorrelated
    ''' anomaly, rain follows the temperature anomaly plus noise, Gh follows the rain change plus
    ''' noise, dew point keeps the monthly humidity, and rain days follow rain. The last temperature
    ''' anomaly is written to rlast.tmp in outputdir and read back on the next call unless
    ''' RandomSeed is 1.
    ''' </summary>
    Sub calculate7_v()


        Dim i As Short

        Dim ttm(12), rrm(12), rdm(12), ghm(12), sprm As Single
        Dim mon As Short
        ' Winter spread factor: 1 minus 0.007 per year after 2001, but at least 0.8. yearx 2011
        ' gives 0.93, 2031 and later give 0.8, and years before 2001 give more than 1.
        Dim hfak As Single = 1 - 0.007 * (yearx - 2001)
        If hfak < 0.8 Then hfak = 0.8
        ' Rnd with a negative argument reseeds the generator, so each RandomSeed value gives a
        ' repeatable sequence; seeds outside 0 to 10 keep the -0.153 seed set here.
        sprm = Rnd(-0.153) 'Randomize
        Select Case RandomSeed
            Case 0, 1
                sprm = Rnd(-0.153) 'leading vlaue must be the same for each call to rnd in the random seed 1 (000'00)
            Case 2
                sprm = Rnd(-0.253)
            Case 3
                sprm = Rnd(-0.353)
            Case 4
                sprm = Rnd(-0.453)
            Case 5
                sprm = Rnd(-0.553)
            Case 6
                sprm = Rnd(-0.653)
            Case 7
                sprm = Rnd(-0.753)
            Case 8
                sprm = Rnd(-0.853)
            Case 9
                sprm = Rnd(-0.953)
            Case 10
                sprm = Rnd(-0.053)
        End Select

        ' The baseline monthly means, annual slot included, are kept so that every perturbation
        ' and limit refers to the unperturbed value.
        For month As Short = 0 To 12
            ttm(month) = tti(month)
            rrm(month) = rri(month)
            rdm(month) = rdi(month)
            ghm(month) = ghi(month)
        Next

        ' The seasonal coefficients are refreshed for the site before the loop reads them.
        Call ttsd_interpolate
        Call ghsd_interpolate

        ' Annual slots are rebuilt from the perturbed months inside the loop.
        tti(12) = 0
        rri(12) = 0
        ghi(12) = 0
        tdi(12) = 0
        rdi(12) = 0

        Dim tem, rrm1, ghm1, ghsdmonch As Single

        ' RandomSeed 1 starts the anomaly chain at 0. Other seeds continue from the value written
        ' by the previous call, and a missing or unreadable file leaves the anomaly at 0.
        If RandomSeed = 1 Then
            tem = 0
        Else
            Try

                Dim file As Short = FreeFile()
                FileOpen(file, outputdir + "rlast.tmp", OpenMode.Input)
                Input(file, tem)
                FileClose(file)
            Catch ex2 As Exception

            End Try
        End If

        For month As Short = 0 To 11
            ' Months map to seasons 0 (months 0, 1 and 11), 1 (2-4), 2 (5-7) and 3 (8-10), which
            ' index the seasonal coefficient arrays.
            Select Case month
                Case 0, 1, 11
                    mon = 0
                Case 2, 3, 4
                    mon = 1
                Case 5, 6, 7
                    mon = 2
                Case 8, 9, 10
                    mon = 3
            End Select

            Dim sdtt As Single
            Select Case mon
                Case 0
                    ' Only the winter season scales its temperature spread by hfak.
                    sdtt = sdTMm(mon) * hfak
                Case 1
                    sdtt = sdTMm(mon)
                Case 2
                    sdtt = sdTMm(mon) * (1 + (tti(month) - ttm(month)) * 0.05)
                Case 3
                    sdtt = sdTMm(mon) * (1 + (tti(month) - ttm(month)) * 0.05)
            End Select
            Dim x, y, taust As Single
            x = Rnd()
            ' Turns a uniform x into an approximately standard normal deviate: x = 0.5 gives 0,
            ' and x = 0.9 gives (0.9857 - 0.7328) / 0.1975, about 1.28.
            y = (x ^ 0.135 - (1 - x) ^ 0.135) / 0.1975
            ' Each month keeps the share actm of the previous anomaly; for month 0 that is the
            ' value from rlast.tmp. Example: sdtt 1.2, actm 0.5, y 1 and a previous anomaly of 0.4
            ' give 1.2 * 0.866 + 0.2, about 1.24.
            taust = sdtt * Math.Sqrt(1 - actm ^ 2) * y + actm * tem
            tem = taust
            tti(month) = ttm(month) + taust
            tti(12) += tti(month)

            x = Rnd()
            y = (x ^ 0.135 - (1 - x) ^ 0.135) / 0.1975
            ' Rain anomaly = season offset + season factor times the temperature anomaly + season
            ' spread times a new deviate.
            Dim rr As Single = offMm(mon) + facMm(mon) * taust + sdRMm(mon) * y
            rri(month) = rrm(month) + rr
            ' Rain stays between 10 % and 400 % of its baseline, so a baseline of 60 allows 6 to
            ' 240.
            If rri(month) < 0.1 * rrm(month) Then rri(month) = 0.1 * rrm(month) 'To 1 With lowest percentile value
            If rri(month) > 4 * rrm(month) Then rri(month) = 4 * rrm(month)
            rri(12) += rri(month)

            ' rrm1 and ghm1 are reused here as the two Gh terms. One part is tied to the rain
            ' change through offGMm and facGMm, and a random part has spread sdGMm; both are
            ' scaled by the current ghi.
            rrm1 = ghi(month) * (offGMm(mon) + facGMm(mon) * (rri(month) - rrm(month)))
            x = Rnd()
            y = (x ^ 0.135 - (1 - x) ^ 0.135) / 0.1975
            ghm1 = ghi(month) * sdGMm(mon) * y
            ghsdmonch = rrm1 + ghm1

            ghi(month) = ghm(month) + ghsdmonch
            ' Gh is held between 20 % and 90 % of gcsi for that month.
            If ghi(month) < gcsi(month) * 0.2 Then ghi(month) = gcsi(month) * 0.2
            If ghi(month) > gcsi(month) * 0.9 Then ghi(month) = gcsi(month) * 0.9
            ghi(12) += ghi(month)

            'tdhmon berechnen
            tdi(month) = TdfRH(tti(month), rhi(month))
            tdi(12) += tdi(month)

            ' Rain days move by 0.04 per unit of rain change plus a 20 % random part, then CInt
            ' rounds them. They are then limited to at least 10 % of the baseline and 1 % of rain,
            ' and to at most rain itself above 10 or three times rain at 10 or less. They are
            ' finally capped at the month length, so rri 8 allows up to 24 and then the month's
            ' day count.
            rrm1 = rdi(month) + 0.04 * (rri(month) - rrm(month))
            x = Rnd()
            y = (x ^ 0.135 - (1 - x) ^ 0.135) / 0.1975
            ghm1 = rdi(month) * 0.2 * y
            rdi(month) = CInt(rrm1 + ghm1)
            If rdi(month) < 0.1 * rdm(month) Then rdi(month) = 0.1 * rdm(month)
            If rdi(month) < 0.01 * rri(month) Then rdi(month) = 0.01 * rri(month)
            If rri(month) > 10 Then
                If rdi(month) > 1 * rri(month) Then rdi(month) = 1 * rri(month) 'average of 1 mm of rain / day
            Else
                If rdi(month) > 3 * rri(month) Then rdi(month) = 3 * rri(month)
            End If
            If rdi(month) > DaysPerMonth(month) Then rdi(month) = DaysPerMonth(month)
            rdi(12) += rdi(month)
        Next
        ' Temperature, dew point and Gh annual slots become means, while rain and rain days stay
        ' 12-month sums.
        tti(12) /= 12
        tdi(12) /= 12
        ghi(12) /= 12

        ' The final anomaly is saved for the next call; write errors are ignored.
        Try

            Dim file As Short = FreeFile()
            FileOpen(file, outputdir + "rlast.tmp", OpenMode.Output)
            PrintLine(file, tem)
            FileClose(file)

        Catch ex2 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deterministic alternative to calculate7_v. Each month is pushed up or down by a fixed sign
    ''' pattern that changes every two months, scaled by the seasonal spreads. RandomSeed 0 or 1
    ''' returns at once and leaves everything unchanged. Seed 2 saves the current means in ttio,
    ''' rrio, rdio and ghio and applies the pattern. Seed 3 applies the mirrored pattern to those
    ''' saved arrays, which only the seed-2 branch fills here.
    ''' </summary>
    Sub calculate7_v2()
        Dim i As Short

        Dim mon As Short
        Dim fx As Single
        Select Case RandomSeed
            Case 0, 1
                'leading vlaue must be the same for each call to rnd in the random seed 1 (000'00)
                Exit Sub
            Case 2
                fx = Rnd(-0.253)
                For month As Short = 0 To 12
                    ttio(month) = tti(month)
                    rrio(month) = rri(month)
                    rdio(month) = rdi(month)
                    ghio(month) = ghi(month)
                    rdio(month) = rdi(month)
                Next
            Case 3
                fx = Rnd(-0.353)
            Case 4
        End Select

        Call ttsd_interpolate
        Call ghsd_interpolate

        tti(12) = 0
        rri(12) = 0
        ghi(12) = 0
        tdi(12) = 0
        rdi(12) = 0

        ' Sign pattern by month: -1, -1, 1, 1, repeated three times over the year.
        Dim depth(11) As Single
        depth(0) = -1
        depth(1) = -1
        depth(2) = 1
        depth(3) = 1
        depth(4) = -1
        depth(5) = -1
        depth(6) = 1
        depth(7) = 1
        depth(8) = -1
        depth(9) = -1
        depth(10) = 1
        depth(11) = 1

        For month As Short = 0 To 11
            Select Case month
                Case 0, 1, 11
                    mon = 0
                Case 2, 3, 4
                    mon = 1
                Case 5, 6, 7
                    mon = 2
                Case 8, 9, 10
                    mon = 3
            End Select

            ' Seed 2 example: with depth -1 and sdGMm 0.08, Gh becomes 0.92 of the saved value,
            ' temperature drops by half of sdTMm and rain rises by half of sdRMm. Seed 3 reverses
            ' every sign, and other seeds change none of the three.
            If RandomSeed = 2 Then

                ghi(month) = ghio(month) * (1 + depth(month) * sdGMm(mon))

                tti(month) = ttio(month) + depth(month) * sdTMm(mon) * 0.5

                rri(month) = rrio(month) - depth(month) * sdRMm(mon) * 0.5

            ElseIf RandomSeed = 3 Then

                'negative Lawine
                ghi(month) = ghio(month) * (1 - depth(month) * sdGMm(mon))

                tti(month) = ttio(month) - depth(month) * sdTMm(mon) * 0.5

                rri(month) = rrio(month) + depth(month) * sdRMm(mon) * 0.5

            End If

            ' For every seed that reaches the loop, dew point is recomputed from rhi, and rain
            ' days shift by 0.04 per unit of change against the saved rain.
            tdi(month) = TdfRH(tti(month), rhi(month))

            rdi(month) = rdio(month) + 0.04 * (rri(month) - rrio(month))

            tti(12) += tti(month)
            ghi(12) += ghi(month)
            rri(12) += rri(month)
            tdi(12) += tdi(month)
            rdi(12) += rdi(month)
        Next
        ' Annual slots: means for temperature, dew point and Gh, and sums for rain and rain days.
        tti(12) /= 12
        tdi(12) /= 12
        ghi(12) /= 12

    End Sub

    ''' <summary>
    ''' Applies recorded monthly anomalies. It reads twelve consecutive records from
    ''' dm_anomalies319_sortC.txt in datadir, starting at the first record whose first field is at
    ''' least CInt(SName) and whose second is at least the global yearx. The seventh field is added
    ''' to the baseline temperature, and rain is scaled by field 4 / (field 4 - field 6). Gh and
    ''' rain days then follow rain as in calculate7_v.
    ''' </summary>
    Sub calculate7_v3()


        Dim i As Short

        Dim ttm(12), rrm(12), rdm(12), ghm(12), sprm As Single
        Dim mon As Short
        Dim s, y, x, rr, rrm1, ghm1, ghsdmonch As Single

        For month As Short = 0 To 12
            ttm(month) = tti(month)
            rrm(month) = rri(month)
            rdm(month) = rdi(month)
            ghm(month) = ghi(month)
        Next

        Call ttsd_interpolate
        Call ghsd_interpolate

        tti(12) = 0
        rri(12) = 0
        ghi(12) = 0
        tdi(12) = 0
        rdi(12) = 0

        ' The local dofy and yearx shadow the globals of the same names while reading; the global
        ' year is reached through globaldefinitions.yearx.
        Dim dofy, yearx As Short
        Dim anomact(11), anomrr(11) As Single
        Dim file As Short = FreeFile()
        Try

            yearx = 0
            FileOpen(file, datadir & "dm_anomalies319_sortC.txt", OpenMode.Input)
            ' Skips records until both key fields reach the target. If the file ends first, the
            ' reads for months 1 to 11 throw and the catch applies; a non-numeric SName also ends
            ' in the catch.
            Do While Not EOF(file) And (dofy < CInt(SName) Or yearx < globaldefinitions.yearx)
                Input(file, dofy)
                Input(file, yearx)
                Input(file, month)
                Input(file, rr)
                Input(file, rrm1)
                Input(file, ghm1)
                Input(file, anomact(0))
            Loop
            ' Rain factor = field 4 / (field 4 - field 6); values of 80 and 20 give 80 / 60, about
            ' 1.33.
            anomrr(0) = rr / (rr - ghm1)
            Dim hi As Short
            For hi = 1 To 11
                Input(file, dofy)
                Input(file, yearx) '_sortc 2
                Input(file, month) '_sortc 5
                Input(file, rr) '_sortc 17
                Input(file, rrm1) '_sortc 13
                Input(file, ghm1) '_sortc 21
                Input(file, anomact(hi)) '_sortc 25
                anomrr(hi) = rr / (rr - ghm1)
            Next hi
            FileClose(file)

        Catch ex2 As Exception
            FileClose(file)
            ' Without a full block of anomalies the year keeps its normals: no temperature
            ' anomaly and rain factor 1.
            For i = 0 To 11
                anomact(i) = 0 : anomrr(i) = 1
            Next
        End Try

        For month As Short = 0 To 11
            Select Case month
                Case 0, 1, 11
                    mon = 0
                Case 2, 3, 4
                    mon = 1
                Case 5, 6, 7
                    mon = 2
                Case 8, 9, 10
                    mon = 3
            End Select

            Dim sdtt As Single
            Select Case mon
                Case 0
                    sdtt = sdTMm(mon)
                Case 1
                    sdtt = sdTMm(mon)
                Case 2
                    sdtt = sdTMm(mon) * (1 + (tti(month) - ttm(month)) * 0.05)
                Case 3
                    sdtt = sdTMm(mon) * (1 + (tti(month) - ttm(month)) * 0.05)
            End Select

            ' anomact is added to the baseline temperature and anomrr scales the baseline rain.
            tti(month) = ttm(month) + anomact(month)
            tti(12) += tti(month)

            ' The scaled rain gets the same 10 % to 400 % limits as in calculate7_v.
            rri(month) = rrm(month) * anomrr(month)
            If rri(month) < 0.1 * rrm(month) Then rri(month) = 0.1 * rrm(month) 'To 1 With lowest percentile value
            If rri(month) > 4 * rrm(month) Then rri(month) = 4 * rrm(month)
            rri(12) += rri(month)

            ' Gh and rain days follow the same formulas and limits as in calculate7_v. Rnd is not
            ' reseeded in this routine, so the deviates depend on earlier Rnd calls.
            ghm1 = ghi(month) * (offGMm(mon) + facGMm(mon) * (rri(month) - rrm(month)))
            x = Rnd()
            y = (x ^ 0.135 - (1 - x) ^ 0.135) / 0.1975
            rrm1 = ghi(month) * sdGMm(mon) * y
            ghsdmonch = ghm1 + rrm1

            ghi(month) = ghm(month) + ghsdmonch
            If ghi(month) < gcsi(month) * 0.2 Then ghi(month) = gcsi(month) * 0.2
            If ghi(month) > gcsi(month) * 0.9 Then ghi(month) = gcsi(month) * 0.9
            ghi(12) += ghi(month)

            'tdhmon berechnen
            tdi(month) = TdfRH(tti(month), rhi(month))
            tdi(12) += tdi(month)

            rrm1 = rdi(month) + 0.04 * (rri(month) - rrm(month))
            x = Rnd()
            y = (x ^ 0.135 - (1 - x) ^ 0.135) / 0.1975
            ghm1 = rdi(month) * 0.2 * y
            rdi(month) = CInt(rrm1 + ghm1)
            If rdi(month) < 0.1 * rdm(month) Then rdi(month) = 0.1 * rdm(month)
            If rdi(month) < 0.01 * rri(month) Then rdi(month) = 0.01 * rri(month)
            If rri(month) > 10 Then
                If rdi(month) > 1 * rri(month) Then rdi(month) = 1 * rri(month) 'average of 1 mm of rain / day
            Else
                If rdi(month) > 3 * rri(month) Then rdi(month) = 3 * rri(month)
            End If
            If rdi(month) > DaysPerMonth(month) Then rdi(month) = DaysPerMonth(month)
            rdi(12) += rdi(month)
        Next
        tti(12) /= 12
        tdi(12) /= 12
        ghi(12) /= 12

    End Sub

    ''' <summary>
    ''' Main entry: monthly interpolation, optional perturbation, temperature distribution, then
    ''' Calculate7. For qualifying sites with RandomSeed 0, it runs Calculate7 with seeds 1 to 5 and
    ''' keeps the seed whose snowdaysMorning is closest to the mean of the runs. It then regenerates
    ''' with that seed and restores RandomSeed to 0.
    ''' </summary>
    Sub calculate_x() 'interpolation and generation

        Dim i As Short
        Dim mean_dev As Single
        Dim dev_m(4) As Single
        Dim np2 As Single = 500
        Dim np1 As Short
        Try
            ' In variant 6, the existing monthly and hourly state is kept when the noon samples
            ' hold data; otherwise the arrays are reset and the monthly chain reruns.
            If Not gen_variante = 6 Or
                ta(182, 12) < -50 Or Gh(90, 12) <= 0 Or ff(182, 12) < 0 Then
                Call reset_params()
                Call calculate7_ip()
            End If

            ' Perturbation routine by gen_variante: 4, 5 and 8 use random anomalies
            ' (calculate7_v), 9 the fixed pattern (calculate7_v2), and 10 recorded anomalies
            ' (calculate7_v3).
            If gen_variante = 4 Or gen_variante = 5 Or gen_variante = 8 Then
                Call calculate7_v()
            End If
            If gen_variante = 9 Then
                Call calculate7_v2()
            End If
            If gen_variante = 10 Then
                Call calculate7_v3()
            End If

            Dim tta As Single
            ' Winter mean temperature: months 0, 1, 2 and 11 for positive latitude, months 5 to 8
            ' otherwise, so latitude 0 counts as southern.
            If latitude > 0 Then
                tta = (tti(0) + tti(1) + tti(2) + tti(11)) / 4
            Else
                tta = (tti(6) + tti(7) + tti(8) + tti(5)) / 4
            End If

            Call ttdistr_interpolate()

            ' The seed search applies only with RandomSeed 0, Formattyp not 24 or 36, STyp above 1
            ' and not 6 or 8, annual rain above 100, winter mean below 8 and gen_variante not 4,
            ' 5, 6 or 8.
            If RandomSeed = 0 And Not Formattyp = 24 And Not Formattyp = 36 And Not STyp = 6 And rri(12) > 100 _
                And tta < 8 And STyp > 1 And Not STyp = 8 And gen_variante <> 4 And gen_variante <> 5 _
                And gen_variante <> 6 And gen_variante <> 8 Then
                Dim s1 As Short = 0
                For i = 1 To 5
                    RandomSeed = i
                    Call Calculate7()
                    dev_m(i - 1) = snowdaysMorning
                    mean_dev += dev_m(i - 1)
                    s1 += 1
                    ' reset_params clears only hourly arrays, so each run reuses the same monthly
                    ' means. Run 5 is not followed by a reset, so its result stays in place.
                    If i < 5 Then Call reset_params()
                    ' After three runs with at most 6 morning snow days each, the search stops
                    ' early and averages over those three runs only.
                    If i = 3 Then
                        If dev_m(i - 3) <= 6 And dev_m(i - 2) <= 6 And dev_m(i - 1) <= 6 Then
                            'no difference detected - quit
                            Exit For
                        End If
                    End If
                Next i
                mean_dev /= s1
                ' Picks the run nearest the mean. np2 starts at 500, so if every deviation is 500
                ' or more, seed 1 is chosen. Example: results of 10, 20, 30, 14 and 26 average 20,
                ' so seed 2 wins.
                For i = 1 To s1
                    If Math.Abs(dev_m(i - 1) - mean_dev) < np2 Then
                        np2 = Math.Abs(dev_m(i - 1) - mean_dev)
                        np1 = i - 1
                    End If
                Next
                RandomSeed = np1 + 1
                ' Seed 5 was the last run and its results are still in the arrays; any other
                ' choice is regenerated after a reset.
                If RandomSeed < 5 Then
                    Call reset_params()
                    Call Calculate7()
                End If
                RandomSeed = 0
            Else
                Call Calculate7()
            End If

        Catch ex As Exception
            Dim errte As String = ex.Message
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Reduced chain: reset, monthly interpolation, temperature distribution, the random
    ''' perturbation for variants 4, 5 and 8, then Calculate7s. Unlike calculate_x, the perturbation
    ''' runs after ttdistr_interpolate, and there is no seed search or variant-6 shortcut.
    ''' </summary>
    Sub calculate_xs() 'interpolation and generation

        Dim i As Short
        Dim dev_m(4) As Single
        Dim np2 As Single = 500
        Dim np1 As Short
        Try
            Call reset_params()
            Call calculate7_ip()
            Call ttdistr_interpolate()
            If gen_variante = 4 Or gen_variante = 5 Or gen_variante = 8 Then Call calculate7_v()
            Call Calculate7s()


        Catch ex As Exception
            Dim errte As String = ex.Message
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Grid chain for radiation: reset, the Gh-only monthly chain, temperature distribution, then
    ''' Calculate7xsg.
    ''' </summary>
    Sub calculate_xsg() 'interpolation and generation

        Dim i As Short
        Dim dev_m(4) As Single
        Dim np2 As Single = 500
        Dim np1 As Short
        Try
            Call reset_params()
            Call calculate7_ipxsg()
            Call ttdistr_interpolate()
            Call Calculate7xsg()


        Catch ex As Exception
            Dim errte As String = ex.Message
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Monthly means only: a reset and the Gh-only grid chain, with no hourly generation.
    ''' </summary>
    Sub calculate_xsg_mon() 'interpolation and generation
        'calculation of monthly values
        Dim i As Short
        Dim dev_m(4) As Single
        Dim np2 As Single = 500
        Dim np1 As Short
        Try

            Call reset_params()
            Call calculate7_ipxsg()


        Catch ex As Exception
            Dim errte As String = ex.Message
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Monthly means only: a reset and the Gh-and-rain grid chain.
    ''' </summary>
    Sub calculate_xsgr_mon() 'interpolation and generation
        'calculation of monthly values
        Dim i As Short
        Dim dev_m(4) As Single
        Dim np2 As Single = 500
        Dim np1 As Short
        Try

            Call reset_params()
            Call calculate7_ipxsgr()


        Catch ex As Exception
            Dim errte As String = ex.Message
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Monthly means only: a reset and the temperature-and-rain grid chain.
    ''' </summary>
    Sub calculate_xstr_mon() 'interpolation and generation
        'calculation of monthly values
        Dim i As Short
        Dim dev_m(4) As Single
        Dim np2 As Single = 500
        Dim np1 As Short
        Try

            Call reset_params()
            Call calculate7_ipxstr()


        Catch ex As Exception
            Dim errte As String = ex.Message
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Sets the seasonal temperature and rain coefficients (sdTMm, sdRMm, offMm, facMm) and actm
    ''' for the site from the stations of table ttsdac_9615. Within a latitude and longitude box it
    ''' measures an adjusted distance to each station. A station within 5 is used alone; otherwise
    ''' up to the six nearest stations inside maxdist are blended with inverse-distance weights. An
    ''' empty search widens once, and any failure falls back to fixed coefficients.
    ''' </summary>
    Sub ttsd_interpolate()
        Dim im, ims, ime, jmns, jmxe, m, k, e As Short
        Dim i, j As Short
        Dim msql, msql2, stort, stort2 As String
        Dim Rs3() As DataRow
        Dim actdis, mapdis, acsd, maxdist, mapw As Single
        Dim ly1, lx1, sx1, cx1, sx2, cx2, sy1, cy1, sy2, cy2, sa1, sla1 As Single
        Dim sb2 As Single
        Dim val_i(999), val_m(6) As Single
        Dim val_s(999), val_s2(6) As String
        Dim sdtmn(6, 4), sdrmn(6, 4), offmn(6, 4), facmn(6, 4) As Single 'einzeln
        Dim actm_s(6) As Single
        Dim sum1, sum2, sum3, sum4, gew As Single
        Dim sumw As Single = 0
        Dim sum5 As Single = 0

        Try

            ' The whole table is loaded once, and the later filters run in memory through
            ' DataTable.Select.
            Dim atab = dbHelper.GetDataTable("SELECT * FROM ttsdac_9615", "stations")

            msql = "SELECT * FROM ttsdac_9615"
            ' First search: stations closer than 1000 inside a box of latitude plus or minus 10
            ' degrees.
            maxdist = 1000
            jmns = CShort(latitude - 10)
            jmxe = CShort(latitude + 10)
            ' The longitude half-width grows with latitude to cover a similar distance: 10 /
            ' cos(latitude), rounded and capped at 179, so latitude 60 gives 20.
            If Math.Cos(latrad) > 0.01 Then
                mapw = Math.Round(10 / Math.Cos(latrad), 0)
                If mapw > 179 Then mapw = 179
            Else
                mapw = 179
            End If
wbr:
            ims = CShort(longitude - mapw)
            ime = CShort(longitude + mapw)
            ' A window crossing plus or minus 180 wraps. Longitude 175 with half-width 10 gives
            ' ims 165 and ime -175, and since ims > ime the filter takes lon > 165 or lon < -175.
            If ime > 180 Then ime = ime - 360
            If ims < -180 Then ims = ims + 360

            If ims > ime Then ' map passes +180 longitude
                msql = "lat > " & jmns & " and lat < " & jmxe & " and (lon > " & ims & " or lon < " & ime & ")"
            Else
                msql = "lat > " & jmns & " and lat < " & jmxe & " and lon > " & ims & " and lon < " & ime
            End If
            stort = msql
            stort2 = "wmonr DESC"

s1000:
            'search rows with primary key and bind to data row array and sort by given column
            Rs3 = atab.Select(stort, stort2, DataViewRowState.CurrentRows)

            ' i counts candidate stations; it restarts at 0 when the search widens and jumps back
            ' to wbr.
            i = 0
            If (Rs3.Length > 0) Then
s20:
                j = -1
s21:
                j += 1
                ' A null in column 4 gives the station the distance maxdist, which the strict <
                ' maxdist test below excludes.
                If Not IsDBNull(Rs3(j).Item(4)) Then

                    'Abstand
                    ly1 = DGTORD * CSng(Rs3(j)("lat"))
                    lx1 = DGTORD * CSng(Rs3(j)("lon"))
                    sx1 = Math.Sin(lx1)
                    cx1 = Math.Cos(lx1)

                    sx2 = Math.Sin(lonrad)
                    cx2 = Math.Cos(lonrad)

                    sy1 = Math.Sin(ly1)
                    cy1 = Math.Cos(ly1)

                    sy2 = Math.Sin(latrad)
                    cy2 = Math.Cos(latrad)

                    ' Chord between the two points on the unit sphere, turned into the central
                    ' angle by 2 * Asin(chord / 2).
                    sa1 = Math.Sqrt((cy1 * sx1 - cy2 * sx2) ^ 2 + (cy1 * cx1 - cy2 * cx2) ^ 2 +
                        (sy1 - sy2) ^ 2)
                    sa1 = 2 * Math.Asin(sa1 / 2)
                    If sa1 < 0 Then sa1 = -sa1
                    If sa1 > Math.PI / 2 Then sa1 = sa1 - Math.PI / 2 ' f~r amerikanische stationen notwendig
                    ' Latitude penalty: 1 + 0.1 * latitude difference in degrees * (1 + mean of
                    ' the two latitude sines). Two points 5 degrees apart near the equator give
                    ' 1.5.
                    sla1 = (1 + (0.1 * Math.Abs(latrad - ly1) * RDTODG * (1 + (sy1 + sy2) / 2)))
                    ' Distance = penalty * Sqrt((angle * 6378)^2 + (0.1 * altitude difference)^2),
                    ' so an altitude difference lengthens the horizontal distance.
                    sb2 = sla1 * Math.Sqrt((sa1 * 6378) ^ 2 + (0.1 * (Rs3(j)("alt") - altitude)) ^ 2)

                Else
                    sb2 = maxdist
                End If

In1:
                ' A station within 5 is taken as the site itself: its coefficients are copied
                ' directly and the routine returns without weighting.
                If sb2 <= 5 Then
                    'istwert:
                    val_s2(0) = CStr(Rs3(j)("wmonr"))
                    val_m(0) = sb2
                    actm = CSng(Rs3(j)("ttac"))
                    sdTMm(0) = CSng(Rs3(j)("ttsds1"))
                    sdTMm(1) = CSng(Rs3(j)("ttsds2"))
                    sdTMm(2) = CSng(Rs3(j)("ttsds3"))
                    sdTMm(3) = CSng(Rs3(j)("ttsds4"))
                    sdRMm(0) = CSng(Rs3(j)("rrsdsc1"))
                    sdRMm(1) = CSng(Rs3(j)("rrsdsc2"))
                    sdRMm(2) = CSng(Rs3(j)("rrsdsc3"))
                    sdRMm(3) = CSng(Rs3(j)("rrsdsc4"))
                    offMm(0) = CSng(Rs3(j)("regras1"))
                    offMm(1) = CSng(Rs3(j)("regras2"))
                    offMm(2) = CSng(Rs3(j)("regras3"))
                    offMm(3) = CSng(Rs3(j)("regras4"))
                    facMm(0) = CSng(Rs3(j)("regrbs1"))
                    facMm(1) = CSng(Rs3(j)("regrbs2"))
                    facMm(2) = CSng(Rs3(j)("regrbs3"))
                    facMm(3) = CSng(Rs3(j)("regrbs4"))
                    i = 1
                    Exit Sub

                ElseIf sb2 < maxdist And i < 1000 Then
s1:
                    i += 1
                    val_s(i - 1) = CStr(Rs3(j)("wmonr"))
                    val_i(i - 1) = sb2
                End If
                If j <> Rs3.Length - 1 Then GoTo s21
                GoTo s3

s2:
            End If
s3:
            ' With more than five candidates, they are sorted by distance and the nearest six are
            ' kept; with one to five, all are used in query order. With none, the search widens
            ' once to maxdist 4000 and latitude plus or minus 30, and a second empty result throws
            ' 102, which the catch turns into default coefficients.
            If i > 5 Then
                Dim vi_s(i - 1) As Single, vs_s(i - 1) As String
                Array.Copy(val_i, vi_s, i)
                Array.Copy(val_s, vs_s, i)
                Array.Sort(vi_s, vs_s)
                If i > 6 Then i = 6
                Array.Copy(vi_s, val_m, i)
                Array.Copy(vs_s, val_s2, i)
            ElseIf i > 0 Then
                Array.Copy(val_i, val_m, i)
                Array.Copy(val_s, val_s2, i)

            Else
                If maxdist < 4000 Then
                    maxdist = 4000
                    jmns = CShort(latitude - 30)
                    jmxe = CShort(latitude + 30)
                    If Math.Cos(latrad) > 0.01 Then
                        mapw = Math.Round(30 / Math.Cos(latrad), 0)
                        If mapw > 179 Then mapw = 179
                    Else
                        mapw = 179
                    End If
                    GoTo wbr
                Else
                    Throw New Exception("102")
                End If
            End If


            'now interpolate the station data

            For im = 0 To i - 1

                ' Each chosen station is looked up again by its wmonr to fetch its coefficients.
                msql2 = "wmonr = " & val_s2(im)
                msql = msql2
                stort = msql
                stort2 = "wmonr DESC"
                Rs3 = atab.Select(stort, stort2, DataViewRowState.CurrentRows)

                If Rs3.Length > 0 Then

                    actm_s(im) = CSng(Rs3(0)("ttac"))
                    sdtmn(im, 0) = CSng(Rs3(0)("ttsds1"))
                    sdtmn(im, 1) = CSng(Rs3(0)("ttsds2"))
                    sdtmn(im, 2) = CSng(Rs3(0)("ttsds3"))
                    sdtmn(im, 3) = CSng(Rs3(0)("ttsds4"))
                    sdrmn(im, 0) = CSng(Rs3(0)("rrsdsc1"))
                    sdrmn(im, 1) = CSng(Rs3(0)("rrsdsc2"))
                    sdrmn(im, 2) = CSng(Rs3(0)("rrsdsc3"))
                    sdrmn(im, 3) = CSng(Rs3(0)("rrsdsc4"))
                    offmn(im, 0) = CSng(Rs3(0)("regras1"))
                    offmn(im, 1) = CSng(Rs3(0)("regras2"))
                    offmn(im, 2) = CSng(Rs3(0)("regras3"))
                    offmn(im, 3) = CSng(Rs3(0)("regras4"))
                    facmn(im, 0) = CSng(Rs3(0)("regrbs1"))
                    facmn(im, 1) = CSng(Rs3(0)("regrbs2"))
                    facmn(im, 2) = CSng(Rs3(0)("regrbs3"))
                    facmn(im, 3) = CSng(Rs3(0)("regrbs4"))
                End If

            Next im

            ' calculate weights to multiply with monthly AC function values

            For im = 0 To i - 1
                ' Weight = (1 - d/maxdist)^2 / (d/maxdist)^2, normalised by sumw. Distances 100
                ' and 300 with maxdist 1000 give 81 and about 5.44, so weights of about 0.94 and
                ' 0.06. The return for distances of 5 or less keeps d/maxdist at 0.005 or more,
                ' which keeps the division finite.
                acsd = val_m(im) / maxdist
                sumw += (1 - acsd) ^ 2 / acsd ^ 2
            Next im

            ' interpolate the monthly values
            For m = 0 To 3
                sum1 = 0 : sum2 = 0 : sum3 = 0 : sum4 = 0
                For im = 0 To i - 1
                    acsd = val_m(im) / maxdist
                    gew = (1 - acsd) ^ 2 / acsd ^ 2 / sumw

                    sum1 += sdtmn(im, m) * gew
                    sum2 += sdrmn(im, m) * gew
                    sum3 += offmn(im, m) * gew
                    sum4 += facmn(im, m) * gew
                Next im
                sdTMm(m) = sum1
                sdRMm(m) = sum2
                offMm(m) = sum3
                facMm(m) = sum4
            Next m

            For im = 0 To i - 1
                acsd = val_m(im) / maxdist
                gew = (1 - acsd) ^ 2 / acsd ^ 2 / sumw
                sum5 += actm_s(im) * gew
            Next
            ' actm is blended with the same weights as the seasonal coefficients.
            actm = sum5

        Catch ex As Exception
            Dim message As String = ex.Message
            ' Fallback coefficients for all four seasons, used whenever the lookup fails; actm is
            ' left as it was.
            sdTMm(0) = 1.766 : sdRMm(0) = 29.671
            offMm(0) = 0 : facMm(0) = -0.002

            sdTMm(1) = 1.31 : sdRMm(1) = 31.447
            offMm(1) = 0 : facMm(1) = -2.77

            sdTMm(2) = 1.124 : sdRMm(2) = 37.214
            offMm(2) = 0 : facMm(2) = -6.391

            sdTMm(3) = 1.288 : sdRMm(3) = 34.987
            offMm(3) = 0 : facMm(3) = -2.143

        End Try

    End Sub

    ''' <summary>
    ''' Runs the same station search and weighting as ttsd_interpolate on table ghsdac_9605 to set
    ''' the Gh coefficients sdGMm, offGMm and facGMm. It starts at maxdist 2000 with latitude plus
    ''' or minus 20, widens once to 4000 and plus or minus 50, and throws 103 if still empty. The
    ''' catch then substitutes fixed coefficients.
    ''' </summary>
    Sub ghsd_interpolate()

        Dim im, ims, ime, jmns, jmxe, m, k, e As Short
        Dim i, j As Short
        Dim msql, msql2, stort, stort2, dg As String
        Dim Rs3() As DataRow
        Dim actdis, mapdis, acsd, maxdist, mapw As Single
        Dim ly1, lx1, sx1, cx1, sx2, cx2, sy1, cy1, sy2, cy2, sa1, sla1 As Single
        Dim sb2 As Single
        Dim val_i(999), val_m(6) As Single
        Dim val_s(999), val_s2(6) As String
        Dim sdgmn(6, 4), offgmn(6, 4), facgmn(6, 4) As Single 'einzeln
        Dim sum1, sum2, sum3, sum4, gew As Single
        Dim sumw As Single = 0
        Dim fak(12) As Single

        Dim dv As String

        Try

            Dim atab = dbHelper.GetDataTable("SELECT * FROM ghsdac_9605", "stations")

            msql = "SELECT * FROM ghsdac_9605"
            maxdist = 2000
            jmns = CShort(latitude - 20)
            jmxe = CShort(latitude + 20)
            If Math.Cos(latrad) > 0.01 Then
                ' The longitude half-width is 20 / cos(latitude), rounded and capped at 179.
                mapw = Math.Round(20 / Math.Cos(latrad), 0)
                If mapw > 179 Then mapw = 179
            Else
                mapw = 179
            End If
wbr:
            ims = CShort(longitude - mapw)
            ime = CShort(longitude + mapw)
            If ime > 180 Then ime = ime - 360
            If ims < -180 Then ims = ims + 360

            If ims > ime Then ' map passes +180 longitude
                msql = "lat > " & jmns & " and lat < " & jmxe & " and (lon > " & ims & " or lon < " & ime & ")"
            Else
                msql = "lat > " & jmns & " and lat < " & jmxe & " and lon > " & ims & " and lon < " & ime
            End If
            stort = msql
            stort2 = "wmonr DESC"

s1000:
            'search rows with primary key and bind to data row array and sort by given column
            Rs3 = atab.Select(stort, stort2, DataViewRowState.CurrentRows)

            i = 0
            If (Rs3.Length > 0) Then
s20:
                j = -1
s21:
                j += 1
                If Not IsDBNull(Rs3(j).Item(4)) Then

                    'Abstand
                    ly1 = DGTORD * CSng(Rs3(j)("lat"))
                    lx1 = DGTORD * CSng(Rs3(j)("lon"))
                    sx1 = Math.Sin(lx1)
                    cx1 = Math.Cos(lx1)

                    sx2 = Math.Sin(lonrad)
                    cx2 = Math.Cos(lonrad)

                    sy1 = Math.Sin(ly1)
                    cy1 = Math.Cos(ly1)

                    sy2 = Math.Sin(latrad)
                    cy2 = Math.Cos(latrad)

                    sa1 = Math.Sqrt((cy1 * sx1 - cy2 * sx2) ^ 2 + (cy1 * cx1 - cy2 * cx2) ^ 2 +
                        (sy1 - sy2) ^ 2)
                    sa1 = 2 * Math.Asin(sa1 / 2)
                    If sa1 < 0 Then sa1 = -sa1
                    If sa1 > Math.PI / 2 Then sa1 = sa1 - Math.PI / 2 ' f~r amerikanische stationen notwendig
                    sla1 = (1 + (0.1 * Math.Abs(latrad - ly1) * RDTODG * (1 + (sy1 + sy2) / 2)))
                    sb2 = sla1 * Math.Sqrt((sa1 * 6378) ^ 2 + (0.1 * (Rs3(j)("alt") - altitude)) ^ 2)

                Else
                    sb2 = maxdist
                End If

In1:
                ' As in ttsd_interpolate, a station within 5 supplies all coefficients directly
                ' and ends the routine.
                If sb2 <= 5 Then
                    'istwert:
                    val_s2(0) = CStr(Rs3(j)("wmonr"))
                    val_m(0) = sb2
                    sdGMm(0) = CSng(Rs3(j)("sdGMm1"))
                    sdGMm(1) = CSng(Rs3(j)("sdGMm2"))
                    sdGMm(2) = CSng(Rs3(j)("sdGMm3"))
                    sdGMm(3) = CSng(Rs3(j)("sdGMm4"))
                    offGMm(0) = CSng(Rs3(j)("offGMm1"))
                    offGMm(1) = CSng(Rs3(j)("offGMm2"))
                    offGMm(2) = CSng(Rs3(j)("offGMm3"))
                    offGMm(3) = CSng(Rs3(j)("offGMm4"))
                    facGMm(0) = CSng(Rs3(j)("facGMm1"))
                    facGMm(1) = CSng(Rs3(j)("facGMm2"))
                    facGMm(2) = CSng(Rs3(j)("facGMm3"))
                    facGMm(3) = CSng(Rs3(j)("facGMm4"))
                    i = 1
                    Exit Sub

                ElseIf sb2 < maxdist And i < 1000 Then
s1:
                    i += 1
                    val_s(i - 1) = CStr(Rs3(j)("wmonr"))
                    val_i(i - 1) = sb2
                End If
                If j <> Rs3.Length - 1 Then GoTo s21
                GoTo s3

s2:
            End If
s3:
            If i > 5 Then
                Dim vi_s(i - 1) As Single, vs_s(i - 1) As String
                Array.Copy(val_i, vi_s, i)
                Array.Copy(val_s, vs_s, i)
                Array.Sort(vi_s, vs_s)
                If i > 6 Then i = 6
                Array.Copy(vi_s, val_m, i)
                Array.Copy(vs_s, val_s2, i)
            ElseIf i > 0 Then
                Array.Copy(val_i, val_m, i)
                Array.Copy(val_s, val_s2, i)

            Else
                If maxdist < 4000 Then
                    maxdist = 4000
                    jmns = CShort(latitude - 50)
                    jmxe = CShort(latitude + 50)
                    If Math.Cos(latrad) > 0.01 Then
                        mapw = Math.Round(50 / Math.Cos(latrad), 0)
                        If mapw > 179 Then mapw = 179
                    Else
                        mapw = 179
                    End If
                    GoTo wbr
                Else
                    Throw New Exception("103")
                End If
            End If

            'now interpolate the station data

            For im = 0 To i - 1

                msql2 = "wmonr = " & val_s2(im)
                msql = msql2
                stort = msql
                stort2 = "wmonr DESC"
                Rs3 = atab.Select(stort, stort2, DataViewRowState.CurrentRows)

                If Rs3.Length > 0 Then

                    sdgmn(im, 0) = CSng(Rs3(0)("sdGMm1"))
                    sdgmn(im, 1) = CSng(Rs3(0)("sdGMm2"))
                    sdgmn(im, 2) = CSng(Rs3(0)("sdGMm3"))
                    sdgmn(im, 3) = CSng(Rs3(0)("sdGMm4"))
                    offgmn(im, 0) = CSng(Rs3(0)("offGMm1"))
                    offgmn(im, 1) = CSng(Rs3(0)("offGMm2"))
                    offgmn(im, 2) = CSng(Rs3(0)("offGMm3"))
                    offgmn(im, 3) = CSng(Rs3(0)("offGMm4"))
                    facgmn(im, 0) = CSng(Rs3(0)("facGMm1"))
                    facgmn(im, 1) = CSng(Rs3(0)("facGMm2"))
                    facgmn(im, 2) = CSng(Rs3(0)("facGMm3"))
                    facgmn(im, 3) = CSng(Rs3(0)("facGMm4"))
                End If

            Next im

            ' calculate weights to multiply with monthly AC function values

            For im = 0 To i - 1
                ' The weights follow ttsd_interpolate, but relative to maxdist 2000, or 4000 after
                ' widening.
                acsd = val_m(im) / maxdist
                sumw += (1 - acsd) ^ 2 / acsd ^ 2
            Next im

            For m = 0 To 3

                sum1 = 0 : sum2 = 0 : sum3 = 0 : sum4 = 0

                For im = 0 To i - 1
                    acsd = val_m(im) / maxdist
                    gew = (1 - acsd) ^ 2 / acsd ^ 2 / sumw
                    sum1 += sdgmn(im, m) * gew
                    sum2 += offgmn(im, m) * gew
                    sum3 += facgmn(im, m) * gew
                Next im
                sdGMm(m) = sum1
                offGMm(m) = sum2
                facGMm(m) = sum3
            Next m

        Catch ex As Exception
            Dim message As String = ex.Message
            sdGMm(0) = 0.0905
            offGMm(0) = 0
            facGMm(0) = -0.00185

            sdGMm(1) = 0.0795
            offGMm(1) = 0
            facGMm(1) = -0.001115

            sdGMm(2) = 0.067
            offGMm(2) = 0
            facGMm(2) = -0.00099

            sdGMm(3) = 0.083
            offGMm(3) = 0
            facGMm(3) = -0.001005

        End Try
    End Sub

    ''' <summary>
    ''' Rank-maps hourly radiation. gh1 and bm1 hold the series to adjust, and at each rank from
    ''' 4000 upward the gh1 value is multiplied by the ratio gh3 / gh2 at the same rank. The result
    ''' is put back at gh1's original hour, and the same is done for bm1 with bm3 / bm2. The mapped
    ''' series become Gh and Bm, with dh derived from them. All six input series are sorted in
    ''' place, so they no longer follow time order afterwards.
    ''' </summary>
    Sub adapt_stol_h()
        Dim bmratio, ghratio As Single
        Dim monm(12), dm(12), m1(12), bmm(12), bdm(12), bm1m(12), m2(12), bm2m(12) As Single
        Dim work As Single
        Dim weh, mon As Short
        Dim agh_sort(8783), abm_sort(8783) As Short
        Dim agh_sort_o(8783), abm_sort_o(8783) As Single
        weh = 0
        mon = 12
        monm(mon) = 0 : dm(mon) = 0 : m1(mon) = 0
        bmm(mon) = 0 : bdm(mon) = 0 : bm1m(mon) = 0

        For month As Short = 0 To 11
            monm(month) = 0 : dm(month) = 0 : m1(month) = 0
            bmm(month) = 0 : bdm(month) = 0 : bm1m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                For hi = 0 To 23
                    monm(month) += gh1(weh)
                    dm(month) += gh2(weh)
                    m1(month) += gh3(weh)
                    bmm(month) += bm1(weh)
                    bdm(month) += bm2(weh)
                    bm1m(month) += bm3(weh)
                    weh = weh + 1
                Next hi
            Next dofm
            ' Hourly sums become means over dpm * 24 hours, and slot 12 collects the mean of the
            ' twelve monthly means.
            monm(month) = monm(month) / (dpm * 24)
            dm(month) = dm(month) / (dpm * 24)
            m1(month) = m1(month) / (dpm * 24)
            bmm(month) = bmm(month) / (dpm * 24)
            bdm(month) = bdm(month) / (dpm * 24)
            bm1m(month) = bm1m(month) / (dpm * 24)
            monm(mon) = monm(mon) + monm(month)
            dm(mon) = dm(mon) + dm(month)
            m1(mon) = m1(mon) + m1(month)
            bmm(mon) = bmm(mon) + bmm(month)
            bdm(mon) = bdm(mon) + bdm(month)
            bm1m(mon) = bm1m(mon) + bm1m(month)
        Next month
        monm(mon) = monm(mon) / 12
        dm(mon) = dm(mon) / 12
        m1(mon) = m1(mon) / 12
        bmm(mon) = bmm(mon) / 12
        bdm(mon) = bdm(mon) / 12
        bm1m(mon) = bm1m(mon) / 12

        ' agh_sort and abm_sort start as 0..8783, so sorting gh1 and bm1 together with them
        ' records each hour's original position.
        For weh = 0 To 8783
            agh_sort(weh) = weh
            abm_sort(weh) = weh
        Next weh
        agh_sort_o = gh1.Clone
        abm_sort_o = bm1.Clone
        Array.Sort(gh1, agh_sort)
        Array.Sort(bm1, abm_sort)
        Array.Sort(gh2) 'ascending
        Array.Sort(bm2) 'ascending
        Array.Sort(gh3)
        Array.Sort(bm3) 'ascending
        ' Only ranks 4000 to 8783 are mapped. gh4 and bm4 keep their earlier contents at lower
        ' ranks and at any rank where gh2 or bm2 is 0. Example: gh1 380, gh2 400 and gh3 440 at
        ' one rank give 418.
        For weh = 4000 To 8783
            If gh2(weh) > 0 Then '% station values
                ghratio = gh3(weh) / gh2(weh)
                gh4(weh) = gh1(weh) * ghratio
            End If
            If bm2(weh) > 0 Then
                bmratio = bm3(weh) / bm2(weh)
                bm4(weh) = bm1(weh) * bmratio
            End If 'Beam (direct radiation)
        Next weh
        ' Sorting the position keys back into 0..8783 carries gh4 and bm4 into time order.
        Array.Sort(agh_sort, gh4)
        Array.Sort(abm_sort, bm4)

        weh = 0 : mon = 12 : m2(mon) = 0 : bm2m(mon) = 0
        For month As Short = 0 To 11
            m2(month) = 0 : bm2m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                ' SetDay and SetHour set sinhs for the hour, which the beam limit and dh use.
                Call SetDay(dofy)
                For hi = 0 To 23
                    Call SetHour(hi, True)
                    Gh(dofy, hi) = gh4(weh)
                    ' Gh is held between 8 % and 115 % of Gcs and beam between 0 and
                    ' Beam_max(sinhs). dh is Gh minus the horizontal beam while the sun is up, and
                    ' 0 otherwise.
                    If Gh(dofy, hi) < Gcs(dofy, hi) * 0.08 Then Gh(dofy, hi) = Gcs(dofy, hi) * 0.08
                    If Gh(dofy, hi) > Gcs(dofy, hi) * 1.15 Then Gh(dofy, hi) = Gcs(dofy, hi) * 1.15
                    Bm(dofy, hi) = bm4(weh)
                    If Bm(dofy, hi) < 0 Then
                        Bm(dofy, hi) = 0
                    Else
                        work = Beam_max(sinhs)
                        If Bm(dofy, hi) > work Then Bm(dofy, hi) = work
                    End If
                    If sinhs > 0 Then
                        dh(dofy, hi) = Gh(dofy, hi) - Bm(dofy, hi) * sinhs
                    Else
                        dh(dofy, hi) = 0
                    End If
                    weh = weh + 1
                    m2(month) = m2(month) + Gh(dofy, hi)
                    bm2m(month) = bm2m(month) + Bm(dofy, hi)
                Next hi
            Next dofm
            m2(month) = m2(month) / (dpm * 24)
            bm2m(month) = bm2m(month) / (dpm * 24)
            m2(mon) = m2(mon) + m2(month)
            bm2m(mon) = bm2m(mon) + bm2m(month)
        Next month
        m2(mon) = m2(mon) / 12
        bm2m(mon) = bm2m(mon) / 12
    End Sub

    ''' <summary>
    ''' Daily version of the rank mapping. The daily means of the three gh and three bm series are
    ''' ranked, and each day's target is its gh1 mean times the gh3 / gh2 ratio at the same rank.
    ''' Every hour of Gh and Bm is then scaled by target over original daily mean and limited as in
    ''' adapt_stol_h.
    ''' </summary>
    Sub adapt_stol_d()
        Dim monm(12), dm(12), m1(12), m2(12), m3(12), bmm(12), bdm(12), bm1m(12), bm2m(12), bm3m(12) As Single
        Dim work As Single
        Dim weh, hcount, mon As Short
        ' Day arrays have 366 slots; any slot the month loops do not reach stays 0 and is ranked
        ' as a zero day.
        Dim gh_sum_365(365), gh_sum_365_f(365), gh_sum_365_3(365), abm_sort_0(365), bm_sum_365(365), bm_sum_365_f(365), bm_sum_365_3(365), abm_sort_m(365) As Single
        Dim agh_sort(365), abm_sort(365) As Short
        Dim agh_sort_0o(365), abm_sort_0o(365), agh_sort_0(365), agh_sort_m(365) As Single
        weh = 0
        mon = 12
        monm(mon) = 0 : dm(mon) = 0 : m1(mon) = 0
        bmm(mon) = 0 : bdm(mon) = 0 : bm1m(mon) = 0

        For month As Short = 0 To 11
            monm(month) = 0 : dm(month) = 0 : m1(month) = 0
            bmm(month) = 0 : bdm(month) = 0 : bm1m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                gh_sum_365(dofy) = 0
                gh_sum_365_f(dofy) = 0
                gh_sum_365_3(dofy) = 0
                bm_sum_365(dofy) = 0
                bm_sum_365_f(dofy) = 0
                bm_sum_365_3(dofy) = 0
                For hi = 0 To 23
                    gh_sum_365(dofy) += gh1(weh)
                    gh_sum_365_f(dofy) += gh2(weh)
                    gh_sum_365_3(dofy) += gh3(weh)
                    bm_sum_365(dofy) += bm1(weh)
                    bm_sum_365_f(dofy) += bm2(weh)
                    bm_sum_365_3(dofy) += bm3(weh)
                    weh = weh + 1
                Next hi
                gh_sum_365(dofy) /= 24
                gh_sum_365_f(dofy) /= 24
                gh_sum_365_3(dofy) /= 24
                bm_sum_365(dofy) /= 24
                bm_sum_365_f(dofy) /= 24
                bm_sum_365_3(dofy) /= 24
                monm(month) += gh_sum_365(dofy)
                dm(month) += gh_sum_365_f(dofy)
                m1(month) += gh_sum_365_3(dofy)
                bmm(month) += bm_sum_365(dofy)
                bdm(month) += bm_sum_365_f(dofy)
                bm1m(month) += bm_sum_365_3(dofy)
            Next dofm
            monm(month) = monm(month) / dpm
            dm(month) = dm(month) / dpm
            m1(month) = m1(month) / dpm
            bmm(month) = bmm(month) / dpm
            bdm(month) = bdm(month) / dpm
            bm1m(month) = bm1m(month) / dpm
            monm(mon) = monm(mon) + monm(month)
            dm(mon) = dm(mon) + dm(month)
            m1(mon) = m1(mon) + m1(month)
            bmm(mon) = bmm(mon) + bmm(month)
            bdm(mon) = bdm(mon) + bdm(month)
            bm1m(mon) = bm1m(mon) + bm1m(month)
        Next month
        monm(mon) = monm(mon) / 12
        dm(mon) = dm(mon) / 12
        m1(mon) = m1(mon) / 12
        bmm(mon) = bmm(mon) / 12
        bdm(mon) = bdm(mon) / 12
        bm1m(mon) = bm1m(mon) / 12

        ' Index keys record each day's position before the daily means are sorted.
        For weh = 0 To 365
            agh_sort(weh) = weh
            abm_sort(weh) = weh
        Next weh
        agh_sort_0o = gh_sum_365.Clone
        abm_sort_0o = bm_sum_365.Clone
        Array.Sort(gh_sum_365, agh_sort)
        Array.Sort(bm_sum_365, abm_sort)
        Array.Sort(gh_sum_365_f) 'ascending
        Array.Sort(bm_sum_365_f) 'ascending
        Array.Sort(gh_sum_365_3)
        Array.Sort(bm_sum_365_3) 'ascending
        ' A rank whose reference mean (gh_sum_365_f or bm_sum_365_f) is 0 keeps a target of 0.
        For weh = 0 To 365
            If gh_sum_365_f(weh) > 0 Then '% station values
                agh_sort_0(weh) = gh_sum_365_3(weh) / gh_sum_365_f(weh)
                abm_sort_0(weh) = gh_sum_365(weh) * agh_sort_0(weh)
            End If
            If bm_sum_365_f(weh) > 0 Then
                agh_sort_m(weh) = bm_sum_365_3(weh) / bm_sum_365_f(weh)
                abm_sort_m(weh) = bm_sum_365(weh) * agh_sort_m(weh)
            End If ' beam
        Next weh
        ' Restores day order for the targets.
        Array.Sort(agh_sort, abm_sort_0) ' must be sorted to period order too.
        Array.Sort(abm_sort, abm_sort_m) ' must be sorted to period order too.

        mon = 12 : m2(mon) = 0 : bm2m(mon) = 0 : weh = 0 : hcount = 0
        For month As Short = 0 To 11
            m2(month) = 0 : bm2m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                Call SetDay(dofy)
                For hi = 0 To 23
                    Call SetHour(hi, True)
                    ' Hours of a day whose original daily mean is 0 get Gh 0 before the 8 % lower
                    ' limit is applied; beam follows the same rule below.
                    If agh_sort_0o(weh) > 0 Then
                        Gh(dofy, hi) = abm_sort_0(dofy) / agh_sort_0o(dofy) * Gh(dofy, hi)
                    Else
                        Gh(dofy, hi) = 0
                    End If
                    If Gh(dofy, hi) < Gcs(dofy, hi) * 0.08 Then Gh(dofy, hi) = 0.08 * Gcs(dofy, hi)
                    If Gh(dofy, hi) > Gcs(dofy, hi) * 1.15 Then Gh(dofy, hi) = 1.15 * Gcs(dofy, hi)
                    If abm_sort_0o(weh) > 0 Then
                        Bm(dofy, hi) = abm_sort_m(weh) / abm_sort_0o(weh) * Bm(dofy, hi)
                    Else
                        Bm(dofy, hi) = 0
                    End If
                    If Bm(dofy, hi) < 0 Then
                        Bm(dofy, hi) = 0
                    Else
                        work = Beam_max(sinhs)
                        If Bm(dofy, hi) > work Then Bm(dofy, hi) = work
                    End If
                    If sinhs > 0 Then
                        dh(dofy, hi) = Gh(dofy, hi) - Bm(dofy, hi) * sinhs
                    Else
                        dh(dofy, hi) = 0
                    End If
                    hcount = hcount + 1
                    m2(month) = m2(month) + Gh(dofy, hi)
                    bm2m(month) = bm2m(month) + Bm(dofy, hi)
                Next hi
                weh = weh + 1
            Next dofm
            m2(month) = m2(month) / (dpm * 24)
            bm2m(month) = bm2m(month) / (dpm * 24)
            m2(mon) = m2(mon) + m2(month)
            bm2m(mon) = bm2m(mon) + bm2m(month)
        Next month
        m2(mon) = m2(mon) / 12
        bm2m(mon) = bm2m(mon) / 12
        ' Stop breaks into an attached debugger at the end; without a debugger the line has no
        ' effect.
        If System.Diagnostics.Debugger.IsAttached Then Stop
    End Sub

    ''' <summary>
    ''' Daily ratios to GHmaxDy are written to a text file when a debugger is attached, then ranked and mapped so that each
    ''' day's hourly Gh and Bm are rescaled.
    ''' </summary>
    Sub adapt_stol_dx()
        Dim diff_peak As Single
        Dim monm(12), dm(12), m1(12), bmm(12), bdm(12), bm1m(12), m2(12), bm2m(12) As Single
        Dim work As Single
        Dim weh, mon, file As Short
        Dim gh_sum_365(365), gh_sum_365_f(365), gh_sum_365_3(365), bm_sum_365(365), bm_sum_365_f(365), bm_sum_365_3(365) As Single
        Dim agh_sort_0o_ofa(365), abm_sort_0o_ofa(365), agh_sort_0o_ofab(365) As Single
        Dim agh_sort_0(365), agh_sort_0o(365), abm_sort_0(365) As Single
        Dim agh_sort(365), abm_sort(365) As Short
        Dim sum_year_saon, sum_year_sghm As Single
        weh = 0
        mon = 12
        monm(mon) = 0 : dm(mon) = 0 : m1(mon) = 0
        bmm(mon) = 0 : bdm(mon) = 0 : bm1m(mon) = 0

        For month As Short = 0 To 11
            monm(month) = 0 : dm(month) = 0 : m1(month) = 0
            bmm(month) = 0 : bdm(month) = 0 : bm1m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                gh_sum_365(dofy) = 0
                gh_sum_365_f(dofy) = 0
                gh_sum_365_3(dofy) = 0
                bm_sum_365(dofy) = 0
                bm_sum_365_f(dofy) = 0
                bm_sum_365_3(dofy) = 0
                For hi = 0 To 23
                    gh_sum_365(dofy) += gh1(weh)
                    gh_sum_365_f(dofy) += gh2(weh)
                    gh_sum_365_3(dofy) += gh3(weh)
                    bm_sum_365(dofy) += bm1(weh)
                    bm_sum_365_f(dofy) += bm2(weh)
                    bm_sum_365_3(dofy) += bm3(weh)
                    weh = weh + 1
                Next hi
                gh_sum_365(dofy) /= 24
                gh_sum_365_f(dofy) /= 24
                gh_sum_365_3(dofy) /= 24
                bm_sum_365(dofy) /= 24
                bm_sum_365_f(dofy) /= 24
                bm_sum_365_3(dofy) /= 24
                monm(month) += gh_sum_365(dofy)
                dm(month) += gh_sum_365_f(dofy)
                m1(month) += gh_sum_365_3(dofy)
                bmm(month) += bm_sum_365(dofy)
                bdm(month) += bm_sum_365_f(dofy)
                bm1m(month) += bm_sum_365_3(dofy)
            Next dofm
            monm(month) = monm(month) / dpm
            dm(month) = dm(month) / dpm
            m1(month) = m1(month) / dpm
            bmm(month) = bmm(month) / dpm
            bdm(month) = bdm(month) / dpm
            bm1m(month) = bm1m(month) / dpm
            monm(mon) = monm(mon) + monm(month)
            dm(mon) = dm(mon) + dm(month)
            m1(mon) = m1(mon) + m1(month)
            bmm(mon) = bmm(mon) + bmm(month)
            bdm(mon) = bdm(mon) + bdm(month)
            bm1m(mon) = bm1m(mon) + bm1m(month)
        Next month
        monm(mon) = monm(mon) / 12
        dm(mon) = dm(mon) / 12
        m1(mon) = m1(mon) / 12
        bmm(mon) = bmm(mon) / 12
        bdm(mon) = bdm(mon) / 12
        bm1m(mon) = bm1m(mon) / 12

        For month As Short = 0 To 11

            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                ' Each day's three means are expressed as fractions of GHmaxDy, and a day with
                ' GHmaxDy 0 gets 0 in all three.
                If GHmaxDy(dofy) <> 0 Then
                    agh_sort_0o_ofa(dofy) = gh_sum_365(dofy) / GHmaxDy(dofy)
                    abm_sort_0o_ofa(dofy) = gh_sum_365_f(dofy) / GHmaxDy(dofy)
                    agh_sort_0o_ofab(dofy) = gh_sum_365_3(dofy) / GHmaxDy(dofy)
                Else
                    agh_sort_0o_ofa(dofy) = 0
                    abm_sort_0o_ofa(dofy) = 0
                    agh_sort_0o_ofab(dofy) = 0
                End If
            Next dofm
        Next month

        For weh = 0 To 365
            agh_sort(weh) = weh
            abm_sort(weh) = weh
        Next weh

        If System.Diagnostics.Debugger.IsAttached Then
            file = FreeFile()
            FileOpen(file, "P:\MN70_10_002\data\ktc_adapation_day.txt", OpenMode.Output)
            For weh = 0 To 365
                PrintLine(file, agh_sort_0o_ofa(weh), abm_sort_0o_ofa(weh), agh_sort_0o_ofab(weh))
            Next weh
            FileClose(file)
            Stop
        End If

        agh_sort_0 = gh_sum_365.Clone
        agh_sort_0o = agh_sort_0o_ofa.Clone

        ' Only the first ratio is ranked together with its day index; the other two are sorted on
        ' their own and paired with it by rank.
        Array.Sort(agh_sort_0o_ofa, agh_sort)
        Array.Sort(abm_sort_0o_ofa) 'ascending
        Array.Sort(agh_sort_0o_ofab) 'ascending
        For weh = 0 To 365
            If abm_sort_0o_ofa(weh) > 0 Then
                ' Target daily mean = GHmaxDy of the day at this rank * its ratio * (third /
                ' second ratio at this rank). Example: GHmaxDy 300, ratio 0.5, and others of 0.55
                ' and 0.5 give 300 * 0.5 * 1.1 = 165.
                diff_peak = agh_sort_0o_ofab(weh) / abm_sort_0o_ofa(weh)
                abm_sort_0(weh) = GHmaxDy(agh_sort(weh)) * agh_sort_0o_ofa(weh) * diff_peak
            End If
        Next weh
        ' Restores day order for the targets.
        Array.Sort(agh_sort, abm_sort_0) ' must be sorted to period order too.


        weh = 0 : mon = 12 : m2(mon) = 0 : bm2m(mon) = 0
        For month As Short = 0 To 11
            m2(month) = 0 : bm2m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                Call SetDay(dofy)
                For hi = 0 To 23
                    Call SetHour(hi, True)
                    ' Only hours with Gh above 0 are rescaled. Gh is scaled from its current
                    ' value, while Bm is rebuilt from bm1, both by target over original daily
                    ' mean.
                    If Gh(dofy, hi) > 0 Then
                        Gh(dofy, hi) = abm_sort_0(dofy) / agh_sort_0(dofy) * Gh(dofy, hi)
                        Bm(dofy, hi) = abm_sort_0(dofy) / agh_sort_0(dofy) * bm1(weh) + 0
                    End If
                    If Gh(dofy, hi) < Gcs(dofy, hi) * 0.08 Then Gh(dofy, hi) = Gcs(dofy, hi) * 0.08
                    If Gh(dofy, hi) > Gcs(dofy, hi) * 1.15 Then Gh(dofy, hi) = Gcs(dofy, hi) * 1.15
                    If Bm(dofy, hi) < 0 Then
                        Bm(dofy, hi) = 0
                    Else
                        work = Beam_max(sinhs)
                        If Bm(dofy, hi) > work Then Bm(dofy, hi) = work
                    End If
                    If sinhs > 0 Then
                        dh(dofy, hi) = Gh(dofy, hi) - Bm(dofy, hi) * sinhs
                    Else
                        dh(dofy, hi) = 0
                    End If
                    m2(month) = m2(month) + Gh(dofy, hi)
                    bm2m(month) = bm2m(month) + Bm(dofy, hi)
                    ' These sums track the mean hourly change against gh1 and bm1, divided by 8760
                    ' at the end.
                    sum_year_sghm += Gh(dofy, hi) - gh1(weh)
                    sum_year_saon += Bm(dofy, hi) - bm1(weh)
                    weh = weh + 1
                Next hi
            Next dofm
            m2(month) = m2(month) / (dpm * 24)
            bm2m(month) = bm2m(month) / (dpm * 24)
            m2(mon) = m2(mon) + m2(month)
            bm2m(mon) = bm2m(mon) + bm2m(month)
        Next month
        m2(mon) = m2(mon) / 12
        bm2m(mon) = bm2m(mon) / 12
        sum_year_sghm /= 8760
        sum_year_saon /= 8760
    End Sub

    ''' <summary>
    ''' Monthly version of the rank mapping. The 13 monthly means of each series, annual slot 12
    ''' included, are ranked, and each month's target is its gh1 mean times the gh3 / gh2 ratio at
    ''' the same rank. Every hour of the month is scaled by target over original mean, then limited
    ''' as in adapt_stol_h, and beam uses the bm series the same way.
    ''' </summary>
    Sub adapt_stol_m()
        Dim diff_fact1, diff_fact2 As Single
        Dim monm(12), dm(12), m1(12), bmm(12), bdm(12), bm1m(12), m2(12), bm2m(12) As Single
        Dim work As Single
        Dim weh, hcount, mon As Short
        Dim gh_sum_365(365), gh_sum_365_f(365), gh_sum_365_3(365), bm_sum_365(365), bm_sum_365_f(365), bm_sum_365_3(365) As Single
        Dim agh_sort_0(12), agh_sort_0oo(12), agh_sort_0oc(12), agh_sort_0o(12) As Single
        Dim abm_sort_0(12), abm_sort_0oo(12), abm_sort_0oc(12), abm_sort_0o(12) As Single
        Dim agh_sort(12), abm_sort(12) As Short
        Dim agh_sort_0o_ofa(12), abm_sort_0o_ofa(12) As Single
        weh = 0 : mon = 12
        monm(mon) = 0 : dm(mon) = 0 : m1(mon) = 0
        bmm(mon) = 0 : bdm(mon) = 0 : bm1m(mon) = 0

        For month As Short = 0 To 11
            monm(month) = 0 : dm(month) = 0 : m1(month) = 0
            bmm(month) = 0 : bdm(month) = 0 : bm1m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                gh_sum_365(dofy) = 0
                gh_sum_365_f(dofy) = 0
                gh_sum_365_3(dofy) = 0
                bm_sum_365(dofy) = 0
                bm_sum_365_f(dofy) = 0
                bm_sum_365_3(dofy) = 0
                For hi = 0 To 23

                    gh_sum_365(dofy) += gh1(weh)
                    gh_sum_365_f(dofy) += gh2(weh)
                    gh_sum_365_3(dofy) += gh3(weh)
                    bm_sum_365(dofy) += bm1(weh)
                    bm_sum_365_f(dofy) += bm2(weh)
                    bm_sum_365_3(dofy) += bm3(weh)
                    weh = weh + 1
                Next hi
                gh_sum_365(dofy) /= 24
                gh_sum_365_f(dofy) /= 24
                gh_sum_365_3(dofy) /= 24
                bm_sum_365(dofy) /= 24
                bm_sum_365_f(dofy) /= 24
                bm_sum_365_3(dofy) /= 24
                monm(month) += gh_sum_365(dofy)
                dm(month) += gh_sum_365_f(dofy)
                m1(month) += gh_sum_365_3(dofy)
                bmm(month) += bm_sum_365(dofy)
                bdm(month) += bm_sum_365_f(dofy)
                bm1m(month) += bm_sum_365_3(dofy)
            Next dofm
            monm(month) = monm(month) / dpm
            dm(month) = dm(month) / dpm
            m1(month) = m1(month) / dpm
            bmm(month) = bmm(month) / dpm
            bdm(month) = bdm(month) / dpm
            bm1m(month) = bm1m(month) / dpm
            monm(mon) = monm(mon) + monm(month)
            dm(mon) = dm(mon) + dm(month)
            m1(mon) = m1(mon) + m1(month)
            bmm(mon) = bmm(mon) + bmm(month)
            bdm(mon) = bdm(mon) + bdm(month)
            bm1m(mon) = bm1m(mon) + bm1m(month)
        Next month
        monm(mon) = monm(mon) / 12
        dm(mon) = dm(mon) / 12
        m1(mon) = m1(mon) / 12
        bmm(mon) = bmm(mon) / 12
        bdm(mon) = bdm(mon) / 12
        bm1m(mon) = bm1m(mon) / 12

        For weh = 0 To 12
            agh_sort(weh) = weh
            abm_sort(weh) = weh
        Next weh
        agh_sort_0o_ofa = monm.Clone
        abm_sort_0o_ofa = bmm.Clone
        agh_sort_0 = monm.Clone
        abm_sort_0 = bmm.Clone
        agh_sort_0oo = dm.Clone
        abm_sort_0oo = bdm.Clone
        agh_sort_0oc = m1.Clone
        abm_sort_0oc = bm1m.Clone
        ' The annual mean in slot 12 takes part in the ranking and occupies one rank among the
        ' months.
        Array.Sort(agh_sort_0, agh_sort)
        Array.Sort(abm_sort_0, abm_sort)
        Array.Sort(agh_sort_0oo) 'ascending
        Array.Sort(abm_sort_0oo) 'ascending
        Array.Sort(agh_sort_0oc)
        Array.Sort(abm_sort_0oc)

        For weh = 0 To 12
            If agh_sort_0oo(weh) > 0 Then
                diff_fact1 = agh_sort_0oc(weh) / agh_sort_0oo(weh)
                agh_sort_0o(weh) = agh_sort_0(weh) * diff_fact1
            End If
            If abm_sort_0oo(weh) > 0 Then
                diff_fact2 = abm_sort_0oc(weh) / abm_sort_0oo(weh)
                abm_sort_0o(weh) = abm_sort_0(weh) * diff_fact2
            End If

        Next weh

        Array.Sort(agh_sort, agh_sort_0o) ' must be sorted to period order too.
        Array.Sort(abm_sort, abm_sort_0o) ' must be sorted to period order too.

        mon = 12 : m2(mon) = 0 : bm2m(mon) = 0 : weh = 0 : hcount = 0
        For month As Short = 0 To 11
            m2(month) = 0 : bm2m(month) = 0
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                Call SetDay(dofy)
                For hi = 0 To 23
                    Call SetHour(hi, True)
                    ' A month whose original mean is 0 gets Gh 0 before the lower limit; Bm below
                    ' follows the same rule.
                    If agh_sort_0o_ofa(month) > 0 Then
                        Gh(dofy, hi) = agh_sort_0o(month) / agh_sort_0o_ofa(month) * Gh(dofy, hi)
                    Else
                        Gh(dofy, hi) = 0
                    End If
                    If Gh(dofy, hi) < Gcs(dofy, hi) * 0.08 Then Gh(dofy, hi) = 0.08 * Gcs(dofy, hi)
                    If Gh(dofy, hi) > Gcs(dofy, hi) * 1.15 Then Gh(dofy, hi) = 1.15 * Gcs(dofy, hi)
                    If abm_sort_0o_ofa(month) > 0 Then
                        Bm(dofy, hi) = abm_sort_0o(month) / abm_sort_0o_ofa(month) * Bm(dofy, hi)
                    Else
                        Bm(dofy, hi) = 0
                    End If
                    If Bm(dofy, hi) < 0 Then
                        Bm(dofy, hi) = 0
                    Else
                        work = Beam_max(sinhs)
                        If Bm(dofy, hi) > work Then Bm(dofy, hi) = work
                    End If
                    If sinhs > 0 Then
                        dh(dofy, hi) = Gh(dofy, hi) - Bm(dofy, hi) * sinhs
                    Else
                        dh(dofy, hi) = 0
                    End If
                    hcount = hcount + 1
                    m2(month) = m2(month) + Gh(dofy, hi)
                    bm2m(month) = bm2m(month) + Bm(dofy, hi)

                Next hi
                weh = weh + 1
            Next dofm
            m2(month) = m2(month) / (dpm * 24)
            bm2m(month) = bm2m(month) / (dpm * 24)
            m2(mon) = m2(mon) + m2(month)
            bm2m(mon) = bm2m(mon) + bm2m(month)
        Next month
        m2(mon) = m2(mon) / 12
        bm2m(mon) = bm2m(mon) / 12
    End Sub

    ''' <summary>
    ''' Derives tt_din from the daily mean temperatures in taday. taminsia is the lowest four-day
    ''' running mean, wrapping from day 364 to day 0 and rounded to 0.1. tsind is the lowest monthly
    ''' minti, capped at 50. tt_din = -6.003 + 0.711 * taminsia + 0.284 * tsind, so -10 and -15 give
    ''' -17.373.
    ''' </summary>
    Sub calc_normtemp()

        Dim deta, tact, mtemp3, mtemp4 As Single
        Dim dt(364), t3(364), t4(364), te As Single
        Dim taday_sort(364) As Short, t3_sort(364), t4_sort(364) As Single
        Dim month, po2 As Short
        Dim tsind As Single
        For dofy = 0 To 363
            ' dt is the two-day running mean of taday.
            dt(dofy) = (taday(dofy) + taday(dofy + 1)) / 2
        Next dofy
        t4(364) = (taday(364) + taday(0)) / 4

        For dofy = 0 To 361

            t4(dofy) = (taday(dofy) + taday(dofy + 1) + taday(dofy + 2) + taday(dofy + 3)) / 4
        Next dofy
        ' The last three windows wrap round to the start of the year, so each of days 0 to 364
        ' starts a four-day window.
        t4(362) = (taday(362) + taday(363) + taday(364) + taday(0)) / 4
        t4(363) = (taday(363) + taday(364) + taday(0) + taday(1)) / 4
        t4(364) = (taday(364) + taday(0) + taday(1) + taday(2)) / 4

        Array.Copy(t4, t4_sort, 365)

        ' After the ascending sort, element 0 holds the lowest four-day mean.
        Array.Sort(t4_sort, taday_sort)

        taminsia = CSng(Math.Round(t4_sort(0), 1))

        tact = taminsia

        Array.Copy(dt, t4_sort, 365)

        Array.Sort(t4_sort, taday_sort)

        mtemp4 = CSng(Math.Round(t4_sort(0), 1))
        tsind = 50
        For month = 0 To 11
            If tsind > minti(month) Then tsind = minti(month)
        Next month
        tt_din = -6.003 + 0.711 * tact + 0.284 * tsind
    End Sub
    ''' <summary>
    ''' For each day, the highest solar elevation among the 24 whole hours set by SetHour becomes
    ''' hs_meanD, and hs_meanM averages these over the month. hs_max starts at 0, so a day whose
    ''' hourly elevations are all negative counts as 0.
    ''' </summary>
    Sub calc_hs_mean()
        For month As Short = 0 To 11
            dpm = DaysPerMonth(month)
            hs_meanM(month) = 0
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(month + 1, sy(month + 1))
                Call SetDay(dofy)
                Dim hs_max As Single = 0
                For hi = 0 To 23 'calculate maximum of day
                    Call SetHour(hi, True)
                    If hs > hs_max Then hs_max = hs
                Next
                ' RDTODG converts radians to degrees.
                hs_meanD(dofy) = hs_max * RDTODG
                hs_meanM(month) += hs_meanD(dofy)
            Next
            hs_meanM(month) /= dpm
        Next
    End Sub

End Module
