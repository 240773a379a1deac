' Adjusts the module's shared monthly climate arrays, each with slots 0 to 11 for months and slot
' 12 for the annual value, in two independent steps. calc_cchange2 keeps the current values as a
' baseline in the *90 arrays, reads three future offsets per month for tt, rr and gh from an Rcp
' source under datadir, and blends them into tti, rri and ghi according to yearx. It then derives
' tdi and rdi from those results. handle_extremes saves tti and ghi into ttiori and ghiori, then,
' depending on Ta_extr and gh_extr, overwrites whole years or single seasons with the ti10n/ti10x
' or gh10n/gh10x values and recomputes dew points for changed months.
Partial Public Module InterPolation

    ''' <summary>
    ''' Interpolates each month piecewise-linearly in yearx: 2010 to 2030 scales offset 0, 2030 to
    ''' 2055 moves from offset 0 to offset 1, and 2055 to 2100 moves from offset 1 to offset 2. The
    ''' pieces meet at 2030 and 2055. For a year above 2100 no branch applies, so months keep their
    ''' baseline values.
    ''' </summary>
    Friend Sub calc_cchange2()
        '     Purpose: setup for linear interpolation between .00 and .50
        '              & setup of monthly values for .25 (Winter+Summer)
        Dim m As Short, rcp As MN8.Shared.Helper.Rcp

        ' Baseline copy includes slot 12; rr90 and rd90 are also the reference for the rain-day
        ' change below, which starts from rdi's own unchanged value.
        For m = 0 To 12
            tt90(m) = tti(m)
            gh90(m) = ghi(m)
            rr90(m) = rri(m)
            rd90(m) = rdi(m)
            td90(m) = tdi(m)
        Next

        ' The Rcp reader is built from the IPCC folder under datadir and queried for the current
        ' scenario and site.
        Dim path As String = IO.Path.Combine(datadir, "IPCC")
        rcp = New MN8.Shared.Helper.Rcp(path)
        Dim scen As MN8.Shared.Types.FutureScenarios = scenX

        ' Each result is indexed (period, month); periods 0, 1 and 2 are the offsets reached at
        ' 2030, 2055 and 2100.
        tt_fut = rcp.GetFutureData("tt", scen, latitude, longitude)
        rr_fut = rcp.GetFutureData("rr", scen, latitude, longitude)
        gh_fut = rcp.GetFutureData("gh", scen, latitude, longitude)

        ' Annual slots are zeroed because the loop accumulates into them; month slots keep their
        ' old values until overwritten.
        rri(12) = 0
        tti(12) = 0
        tdi(12) = 0
        ghi(12) = 0
        rdi(12) = 0
        For m = 0 To 11
            Dim tl As Short
            Select Case m
                Case 0, 1, 12
                    tl = 0
                Case 2, 3, 4
                    tl = 1
                Case 5, 6, 7
                    tl = 2
                Case 8, 9, 10
                    tl = 3
            End Select
            ' Example for yearx 2020: tti(m) = tt90(m) + tt_fut(0, m) * 10 / 20, i.e. half of the
            ' first offset. For 2040 it is the first offset plus 0.4 times the step to the second.
            If yearx <= 2030 Then tti(m) = tt90(m) + tt_fut(0, m) * (yearx - 2010) / 20.0F
            If yearx > 2030 And yearx <= 2055 Then tti(m) = tt90(m) + tt_fut(0, m) + (tt_fut(1, m) - tt_fut(0, m)) * (yearx - 2030) / 25.0F
            If yearx > 2055 And yearx <= 2100 Then tti(m) = tt90(m) + tt_fut(1, m) + (tt_fut(2, m) - tt_fut(1, m)) * (yearx - 2055) / 25.0F

            tti(12) += tti(m)
            ' CShort rounds the blended precipitation to a whole number, so rri holds integral
            ' values and rri(12) becomes an annual sum, not a mean.
            If yearx <= 2030 Then rri(m) = CShort(rr90(m) + rr_fut(0, m) * (yearx - 2010) / 20.0F)
            If yearx > 2030 And yearx <= 2055 Then rri(m) = CShort(rr90(m) + rr_fut(0, m) + (rr_fut(1, m) - rr_fut(0, m)) * (yearx - 2030) / 25.0F)
            If yearx > 2055 And yearx <= 2100 Then rri(m) = CShort(rr90(m) + rr_fut(1, m) + (rr_fut(2, m) - rr_fut(1, m)) * (yearx - 2055) / 25.0F)
            rri(12) += rri(m)
            If yearx <= 2030 Then ghi(m) = gh90(m) + gh_fut(0, m) * (yearx - 2010) / 20.0F
            If yearx > 2030 And yearx <= 2055 Then ghi(m) = gh90(m) + gh_fut(0, m) + (gh_fut(1, m) - gh_fut(0, m)) * (yearx - 2030) / 25.0F
            If yearx > 2055 And yearx <= 2100 Then ghi(m) = gh90(m) + gh_fut(1, m) + (gh_fut(2, m) - gh_fut(1, m)) * (yearx - 2055) / 25.0F
            ' Radiation is held between 20 % and 90 % of gcsi for the month; the upper limit is
            ' tested last, so it wins if gcsi is negative.
            If ghi(m) < gcsi(m) * 0.2 Then ghi(m) = gcsi(m) * 0.2
            If ghi(m) > gcsi(m) * 0.9 Then ghi(m) = gcsi(m) * 0.9
            ghi(12) += ghi(m)

            ' Dew point is recomputed from the new temperature with the unchanged rhi, so relative
            ' humidity stays fixed while temperature shifts.
            tdi(m) = TdfRH(tti(m), rhi(m))
            tdi(12) += tdi(m)
            ' Every unit of precipitation change moves rdi by 0.04, e.g. 25 more gives one more
            ' day; rdi(m) still holds its baseline here, so the change is applied once.
            rdi(m) += 0.04 * (rri(m) - rr90(m)) 'Slater&Gent (2016, JGR, figure 9, p.1892)
            ' Limits apply in order: at least 10 % of the baseline, at least 1 when rri exceeds
            ' 10, and at most the days in the month, which overrides the others.
            If rdi(m) < 0.1 * rd90(m) Then rdi(m) = CSng(0.1 * rd90(m))
            If rdi(m) < 1 And rri(m) > 10 Then rdi(m) = 1
            If rdi(m) > Sonne.DaysPerMonth(m) Then rdi(m) = CSng(Sonne.DaysPerMonth(m))
            rdi(12) += rdi(m)
        Next

        ' Temperature, dew point and radiation become annual means; rri(12) and rdi(12) stay
        ' annual totals.
        tti(12) /= 12.0F
        tdi(12) /= 12.0F
        ghi(12) /= 12.0F
    End Sub

    ''' <summary>
    ''' Overwrites tti and ghi with statistical values selected by Ta_year/Gh_year and the seasonal
    ''' settings. It works on whatever calc_cchange2 or earlier steps left in the arrays.
    ''' </summary>
    Friend Sub handle_extremes()
        Dim m As Short
        'save original values, since the following functions will change the values
        Dim t2_bkup(12) As Single
        ' ttiori and ghiori keep all 13 values from before any replacement below.
        Array.Copy(tti, ttiori, 13)
        Array.Copy(ghi, ghiori, 13)
        'Retrieve statistical values from DB
        ReadStatistics()
        'result from ReadStatistical is saved in ti10?
        'modify tti, if Ta_extr>0
        If Ta_extr > 0 Then
            ' Backup lets the dew-point loop find which months actually changed.
            Array.Copy(tti, t2_bkup, 13)
            ' Ta_year 0 or 2 replaces all 13 slots, annual value included, from ti10n or ti10x;
            ' any value other than 0, 1 or 2 leaves tti unchanged.
            If Ta_year <> 1 Then ' Typjahr oder IPCC-Feld
                Select Case Ta_year
                    Case 0
                        Array.Copy(ti10n, tti, 13)
                    Case 2 ' Jahresextremwert
                        Array.Copy(ti10x, tti, 13)
                End Select
            Else  ' alteration for selected month(s)
                ' Per-season mode: mode 0 takes ti10n, 1 keeps the current month, 2 takes ti10x,
                ' and slot 12 is rebuilt as the mean of the twelve results. North of the equator
                ' months 0-2 and 9-11 follow Ta_WiMo and 3-8 Ta_SoMo; at latitude 0 or below the
                ' roles swap. Example: latitude 48, Ta_WiMo 2, Ta_SoMo 1 gives January ti10x(0)
                ' and July its own value.
                tti(12) = 0.0F
                If latitude > 0 Then
                    For m = 0 To 2
                        Select Case Ta_WiMo
                            Case 0
                                tti(m) = ti10n(m)
                                tti(12) += ti10n(m)
                            Case 1
                                tti(12) += tti(m)
                            Case 2
                                tti(m) = ti10x(m)
                                tti(12) += ti10x(m)
                        End Select
                    Next m
                    For m = 3 To 8
                        Select Case Ta_SoMo
                            Case 0
                                tti(m) = ti10n(m)
                                tti(12) += ti10n(m)
                            Case 1
                                tti(12) += tti(m)
                            Case 2
                                tti(m) = ti10x(m)
                                tti(12) += ti10x(m)
                        End Select
                    Next m
                    For m = 9 To 11
                        Select Case Ta_WiMo
                            Case 0
                                tti(m) = ti10n(m)
                                tti(12) += ti10n(m)
                            Case 1
                                tti(12) += tti(m)
                            Case 2
                                tti(m) = ti10x(m)
                                tti(12) += ti10x(m)
                        End Select
                    Next m
                Else
                    For m = 0 To 2
                        Select Case Ta_SoMo
                            Case 0
                                tti(m) = ti10n(m)
                                tti(12) += ti10n(m)
                            Case 1
                                tti(12) += tti(m)
                            Case 2
                                tti(m) = ti10x(m)
                                tti(12) += ti10x(m)
                        End Select
                    Next m
                    For m = 3 To 8
                        Select Case Ta_WiMo
                            Case 0
                                tti(m) = ti10n(m)
                                tti(12) += ti10n(m)
                            Case 1
                                tti(12) += tti(m)
                            Case 2
                                tti(m) = ti10x(m)
                                tti(12) += ti10x(m)
                        End Select
                    Next m
                    For m = 9 To 11
                        Select Case Ta_SoMo
                            Case 0
                                tti(m) = ti10n(m)
                                tti(12) += ti10n(m)
                            Case 1
                                tti(12) += tti(m)
                            Case 2
                                tti(m) = ti10x(m)
                                tti(12) += ti10x(m)
                        End Select
                    Next m
                End If
                tti(12) /= 12.0F
            End If
            ' Only changed months get a new dew point, but the annual mean is rebuilt over all
            ' twelve.
            tdi(12) = 0.0F
            For m = 0 To 11
                If t2_bkup(m) <> tti(m) Then
                    ' A value below -990 means rhi is unset; it is derived as 100 times ep of the
                    ' old dew point over ep of the old temperature, so this must run before tdi(m)
                    ' is overwritten.
                    If rhi(m) < -990 Then rhi(m) = 100.0F * ep(tdi(m)) / ep(t2_bkup(m))
                    tdi(m) = TdfRH(tti(m), rhi(m))
                End If
                tdi(12) += tdi(m)
            Next m
            tdi(12) /= 12.0F
        End If

        '   Ersetzen der Monatsmittel der Globalstrahlung durch 10-jährige oder 50-jährige Werte
        If gh_extr > 0 Then
            ' SGF is cleared whenever radiation replacement is active, even if the selection modes
            ' leave ghi unchanged.
            SGF = False
            ' Same selection scheme as temperature, using Gh_year, Gh_WiMo, Gh_SoMo and
            ' gh10n/gh10x; no dependent quantity is recomputed afterwards.
            If Gh_year <> 1 Then
                Select Case Gh_year
                    Case 0
                        Array.Copy(gh10n, ghi, 13)
                    Case 2 ' Jahresextremwert
                        Array.Copy(gh10x, ghi, 13)
                End Select
            Else
                ' Slot 12 becomes the mean of the twelve chosen monthly radiation values.
                ghi(12) = 0.0F
                If latitude > 0 Then
                    For m = 0 To 2
                        Select Case Gh_WiMo
                            Case 0
                                ghi(m) = gh10n(m)
                                ghi(12) += gh10n(m)
                            Case 1
                                ghi(12) += ghi(m)
                            Case 2
                                ghi(m) = gh10x(m)
                                ghi(12) += gh10x(m)
                        End Select
                    Next m
                    For m = 3 To 8
                        Select Case Gh_SoMo
                            Case 0
                                ghi(m) = gh10n(m)
                                ghi(12) += gh10n(m)
                            Case 1
                                ghi(12) += ghi(m)
                            Case 2
                                ghi(m) = gh10x(m)
                                ghi(12) += gh10x(m)
                        End Select
                    Next m
                    For m = 9 To 11
                        Select Case Gh_WiMo
                            Case 0
                                ghi(m) = gh10n(m)
                                ghi(12) += gh10n(m)
                            Case 1
                                ghi(12) += ghi(m)
                            Case 2
                                ghi(m) = gh10x(m)
                                ghi(12) += gh10x(m)
                        End Select
                    Next m
                Else
                    For m = 0 To 2
                        Select Case Gh_SoMo
                            Case 0
                                ghi(m) = gh10n(m)
                                ghi(12) += gh10n(m)
                            Case 1
                                ghi(12) += ghi(m)
                            Case 2
                                ghi(m) = gh10x(m)
                                ghi(12) += gh10x(m)
                        End Select
                    Next m
                    For m = 3 To 8
                        Select Case Gh_WiMo
                            Case 0
                                ghi(m) = gh10n(m)
                                ghi(12) += gh10n(m)
                            Case 1
                                ghi(12) += ghi(m)
                            Case 2
                                ghi(m) = gh10x(m)
                                ghi(12) += gh10x(m)
                        End Select
                    Next m
                    For m = 9 To 11
                        Select Case Gh_SoMo
                            Case 0
                                ghi(m) = gh10n(m)
                                ghi(12) += gh10n(m)
                            Case 1
                                ghi(12) += ghi(m)
                            Case 2
                                ghi(m) = gh10x(m)
                                ghi(12) += gh10x(m)
                        End Select
                    Next m
                End If
                ghi(12) /= 12.0F
            End If
        End If
    End Sub

End Module
