' Derives monthly and annual bounds around the local means in ghiori and ttiori, and loads
' per-region monthly zonal means from text files into the module arrays ffi, rri, rdi and sdi.
' ReadStatistics takes one of two paths for each quantity. If the nearest station reported after
' gh_smm_interpolate or tt_smm_interpolate is within 1500 km, it uses that station's statistics in
' rdyG and rdyT. Otherwise it uses the regional record in Extreme.rdm. The zonalmean_ routines
' read triples of code, region and value, keep those for the region MNReg, shift them six months
' when latitude is not positive, and write -999 when a read fails. All of these routines share
' state through module fields: datadir, MNReg, latitude, the local mean arrays and the output
' arrays.
Partial Public Module InterPolation


#Region "ReadStatistics"

    ''' <summary>
    ''' Fills gh10n/gh10x and ti10n/ti10x for indices 0 to 11 as monthly lower and upper bounds,
    ''' with index 12 as their average. It then publishes the annual bounds and tt_sdx. The station
    ''' test and the regional test use the same 1500 km limit and the same distance value, so
    ''' exactly one branch runs for each quantity.
    ''' </summary>
    Friend Sub ReadStatistics()
        Dim ghmin, ghmax As Single
        Dim TTImin, TTImax As Single ' lokale min en max
        Dim infile, nn2, i2, i1, max1, rec3, reg As Int16
        Dim ttmin, ttmax As Single
        Dim statstring As String
        Dim firstyear As Boolean = True
        Dim rechfld(12) As Single
        Dim deviation_d_gh, sumgauss As Single
        Dim deviation_d_tt As Single
        Dim SDX As Single

        ' SDX stays -999 unless the tt station branch runs, so a regional fallback publishes
        ' tt_sdx as -999.
        SDX = -999
        Call gh_smm_interpolate()
        If nearestdist_gh <= 1500 Then  ' afstand tot meetstation <= 1500 km
            gh10x(12) = 0 : gh10n(12) = 0
            For i1 = 0 To 11
                If rdyG(i1 + 6) > 0 Then
                    ' Scales the station's lower and upper monthly values by the ratio to its own
                    ' monthly mean. For example, ghiori=100, rdyG(6)=120 and rdyG(54)=96 give
                    ' gh10n=80. A station mean of zero or less falls back to ±20%.
                    gh10n(i1) = ghiori(i1) * rdyG(i1 + 48 + 6) / rdyG(i1 + 6)
                    gh10x(i1) = ghiori(i1) * rdyG(i1 + 60 + 6) / rdyG(i1 + 6)
                Else
                    gh10n(i1) = ghiori(i1) * 0.8
                    gh10x(i1) = ghiori(i1) * 1.2
                End If
                gh10x(12) = gh10x(12) + gh10x(i1)
                gh10n(12) = gh10n(12) + gh10n(i1)
            Next
            gh10x(12) /= 12 : gh10n(12) /= 12
            ' Annual bounds use the same ratio method with rdyG(107) and rdyG(108) over rdyG(102),
            ' and fall back to ±10%.
            If rdyG(102) > 0 Then
                ghmin = ghiori(12) * rdyG(107) / rdyG(102)
                ghmax = ghiori(12) * rdyG(108) / rdyG(102)
            Else
                ghmin = ghiori(12) * 0.9
                ghmax = ghiori(12) * 1.1
            End If
            ' Unless Gh_year is 1, every month takes the annual ratio instead of its own, and
            ' index 12 is rebuilt as the new average.
            If Gh_year <> 1 Then
                gh10n(12) = 0 : gh10x(12) = 0
                For i1 = 0 To 11
                    If rdyG(102) > 0 Then
                        gh10n(i1) = ghiori(i1) * rdyG(107) / rdyG(102)
                        gh10x(i1) = ghiori(i1) * rdyG(108) / rdyG(102)
                    Else
                        gh10n(i1) = ghiori(i1) * 0.9
                        gh10x(i1) = ghiori(i1) * 1.1
                    End If
                    gh10n(12) += gh10n(i1)
                    gh10x(12) += gh10x(i1)
                Next
                gh10n(12) /= 12
                gh10x(12) /= 12
            End If

            ' Prefers rdyG(118) and then rdyG(116), treating -50 or less as missing. The trend is
            ' dropped when the end year in rdyG(120) is before 1995.
            If rdyG(118) > -50 Then
                gh_trend = rdyG(118)
            Else
                If rdyG(116) > -50 Then
                    gh_trend = rdyG(116)
                Else
                    gh_trend = -999
                End If
            End If
            If rdyG(120) < 1995 Then
                gh_trend = -999
            End If
            gh_variability = rdyG(104)
            ' Quality is accepted only when it is strictly between 0 and 20; any other value
            ' becomes -999.
            If rdyG(127) > 0 And rdyG(127) < 20 Then
                gh_quality = rdyG(127)
            Else
                gh_quality = -999
            End If
            ' periodiek en trend_jaartal toevoegen
            If rdyG(120) > 1950 Then
                ' CShort rounds the Single to the nearest whole number (ties to even) and throws
                ' if the value lies outside the Int16 range.
                gh_endperiod = CShort(rdyG(120))
            Else
                gh_endperiod = -999
            End If
            If rdyG(121) > 2 Then
                gh_duration = CShort(rdyG(121))
            Else
                gh_duration = -999
            End If
            gh_dist_nearest_stats = CShort(nearestdist_gh)
            statstring = "wmo nr = " + nearestwmo_gh
            If Formattyp = 24 Then
            End If
        Else
            ' Beyond 1500 km only trend, variability and quality get the -999 sentinel here; the
            ' bounds come from the regional block further down.
            gh_trend = -999 : gh_variability = -999 : gh_quality = -999
        End If
        ' The M copies are taken after both branches, so they always equal the final unmodulated
        ' values.
        gh_trendM = gh_trend ' gemoduleerde trend
        gh_variabilityM = gh_variability ' gemoduleerde variabiliteit
        gh_qualityM = gh_quality ' gemoduleerde kwaliteit

        Call tt_smm_interpolate()

        If nearestdist_tt <= 1500 Then
            ti10x(12) = 0 : ti10n(12) = 0
            For i1 = 0 To 11
                ' The value 1.282 is the standard normal 90% quantile, so ±1.282 times rdyT(20+i)
                ' brackets the 10th and 90th percentiles. The result is then clamped to the
                ' station's own min/max offsets shifted to the local mean. Example: ttiori=10,
                ' rdyT(8)=12, rdyT(20)=2 and rdyT(32)=9 give ti10n=7.436 against ttmin=7, so no
                ' clamp applies.
                ti10n(i1) = ttiori(i1) - 1.282 * rdyT(i1 + 12 + 8)
                ti10x(i1) = ttiori(i1) + 1.282 * rdyT(i1 + 12 + 8)
                ' begrens op basis van resp ttmin en ttmax
                ttmin = ttiori(i1) - (rdyT(i1 + 8) - rdyT(i1 + 24 + 8))
                ttmax = ttiori(i1) - (rdyT(i1 + 8) - rdyT(i1 + 36 + 8))
                If (ti10n(i1) < ttmin) Then ti10n(i1) = ttmin
                If (ti10x(i1) > ttmax) Then ti10x(i1) = ttmax
                ti10x(12) += ti10x(i1) : ti10n(12) += ti10n(i1)
            Next
            ti10x(12) /= 12 : ti10n(12) /= 12
            ' Annual bounds shift the local annual mean by the station's mean-to-lower and
            ' mean-to-upper differences.
            TTImin = ttiori(12) - (rdyT(4) - rdyT(6))
            TTImax = ttiori(12) - (rdyT(4) - rdyT(7))

            ' Unless Ta_year is 1, every month gets the annual offsets rather than the percentile
            ' band.
            If Ta_year <> 1 Then
                ti10x(12) = 0 : ti10n(12) = 0
                For i1 = 0 To 11
                    ti10n(i1) = ttiori(i1) - (rdyT(4) - rdyT(6))
                    ti10x(i1) = ttiori(i1) - (rdyT(4) - rdyT(7))
                    ti10x(12) += ti10x(i1) : ti10n(12) += ti10n(i1)
                Next
                ti10x(12) /= 12 : ti10n(12) /= 12
            End If

            ' The width between rdyT(6) and rdyT(7) divided by 2×1.282 gives a standard deviation,
            ' if those two values bound the 10–90% range. Example: rdyT(6)=8 and rdyT(7)=13 give
            ' 5/2.564 ≈ 1.95.
            SDX = (rdyT(4) - rdyT(6) - (rdyT(4) - rdyT(7))) / 2.564

            If Formattyp = 24 Then
            End If
            tt_dist_nearest_stats = CShort(nearestdist_tt)
        End If

        If nearestdist_gh > 1500 Then
            infile = CShort(FreeFile())
            ' Each 52-byte record holds 13 Singles: the region code, then 12 monthly values,
            ' matching rechfld(0..12). This gh block scans records 1–32.
            FileOpen(infile, datadir + "Extreme.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 52)
            max1 = 0
            nn2 = 1
            rec3 = 0
            ' Regions below 100 are read from region 303.
            If MNReg < 100 Then
                reg = 303
            Else
                reg = MNReg
            End If
            ' The loop stops at the matching region or after 32 records; without a match, rechfld
            ' keeps the last record read.
            While (rec3 <> reg) And nn2 <= 32
                FileGet(infile, rechfld, nn2 + max1)
                rec3 = CShort(rechfld(0))
                nn2 += 1
            End While
            FileClose(infile)

            gh10x(12) = 0 : gh10n(12) = 0
            If latitude > 0 Then
                For i1 = 0 To 11
                    ' Here the regional values act as percentages of the local mean. Example:
                    ' ghiori=50 and rechfld=20 give 50×(1±0.2564), which is 62.82 and 37.18. Lower
                    ' bounds are floored at 2.
                    gh10x(i1) = ghiori(i1) * (1 + 1.282 * rechfld(i1 + 1) / 100)
                    gh10n(i1) = ghiori(i1) * (1 - 1.282 * rechfld(i1 + 1) / 100)
                    If gh10n(i1) < 2 Then gh10n(i1) = 2
                    gh10x(12) += gh10x(i1) : gh10n(12) += gh10n(i1)
                Next
            Else
                For i1 = 0 To 11
                    ' When latitude is not positive, month i1 reads the regional value six months
                    ' away; for example, i1=8 uses index 2.
                    i2 = i1 + 6 : If i2 > 11 Then i2 = i1 - 6
                    gh10x(i1) = ghiori(i1) * (1 + 1.282 * rechfld(i2 + 1) / 100)
                    gh10n(i1) = ghiori(i1) * (1 - 1.282 * rechfld(i2 + 1) / 100)
                    If gh10n(i1) < 2 Then gh10n(i1) = 2
                    gh10x(12) += gh10x(i1) : gh10n(12) += gh10n(i1)
                Next
            End If
            gh10x(12) /= 12 : gh10n(12) /= 12
            ' gewogen verdeling voor het hele jaar
            sumgauss = 0
            For i1 = 0 To 11
                ' In this single-line If, the wrap test runs only inside the southern shift. Each
                ' term is relative to the local month mean, and a zero ghiori makes the Single sum
                ' infinite.
                i2 = i1 : If latitude <= 0 Then i2 = i1 + 6 : If i2 > 11 Then i2 = i1 - 6
                sumgauss += rechfld(i2 + 1) / ghiori(i1)
            Next
            sumgauss /= 12
            ' Example: a mean relative value of 0.5 gives deviation_d_gh = 0.015 + 0.1555 =
            ' 0.1705.
            deviation_d_gh = 0.015 + 0.311 * sumgauss
            If Gh_year <> 1 Then
                gh10x(12) = 0 : gh10n(12) = 0
                For i1 = 0 To 11
                    ' Every month gets the same factor, 1 ± 1.282 × deviation_d_gh ×
                    ' ghiori(12)/100, so the monthly bounds stay proportional to the monthly
                    ' means.
                    gh10x(i1) = ghiori(i1) * (1 + 1.282 * deviation_d_gh * ghiori(12) / 100)
                    gh10n(i1) = ghiori(i1) * (1 - 1.282 * deviation_d_gh * ghiori(12) / 100)
                    If gh10n(i1) < 2 Then gh10n(i1) = 2
                    gh10x(12) += gh10x(i1) : gh10n(12) += gh10n(i1)
                Next
                gh10x(12) /= 12 : gh10n(12) /= 12
            End If
            ' The annual bounds use the same factor, without the floor of 2 applied to the monthly
            ' values.
            ghmin = ghiori(12) * (1 - 1.282 * deviation_d_gh * ghiori(12) / 100)
            ghmax = ghiori(12) * (1 + 1.282 * deviation_d_gh * ghiori(12) / 100)
            gh_dist_nearest_stats = -999
        End If

        If nearestdist_tt > 1500 Then
            infile = CShort(FreeFile())
            FileOpen(infile, datadir + "Extreme.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 52)
            ' With max1=31 this tt block scans records 32–63 of the same file.
            max1 = 31
            nn2 = 1
            rec3 = 0
            If MNReg < 100 Then
                reg = 303
            Else
                reg = MNReg
            End If
            While (rec3 <> reg) And nn2 <= 32
                FileGet(infile, rechfld, nn2 + max1)
                rec3 = CShort(rechfld(0))
                nn2 += 1
            End While
            FileClose(infile)
            ' TT
            ti10x(12) = 0 : ti10n(12) = 0
            If latitude > 0 Then
                For i1 = 0 To 11
                    ' For temperature, the regional values are absolute offsets rather than
                    ' percentages.
                    ti10x(i1) = ttiori(i1) + 1.282 * rechfld(i1 + 1)
                    ti10n(i1) = ttiori(i1) - 1.282 * rechfld(i1 + 1)
                    ti10x(12) += ti10x(i1) : ti10n(12) += ti10n(i1)
                Next
            Else
                For i1 = 0 To 11
                    i2 = i1 + 6 : If i2 > 11 Then i2 = i1 - 6
                    ti10x(i1) = ttiori(i1) + 1.282 * rechfld(i2 + 1)
                    ti10n(i1) = ttiori(i1) - 1.282 * rechfld(i2 + 1)
                    ti10x(12) += ti10x(i1) : ti10n(12) += ti10n(i1)
                Next
            End If
            ti10x(12) /= 12 : ti10n(12) /= 12
            ' gewogen verdeling voor het hele jaar
            sumgauss = 0
            ' The months are not shifted here, and need no shift, because the average over all
            ' twelve is the same in any order.
            For i1 = 0 To 11
                sumgauss += rechfld(i1 + 1)
            Next
            sumgauss /= 12
            ' Example: a mean regional value of 3 gives deviation_d_tt = 1.29, so the bounds are
            ' ±1.654 around each monthly mean.
            deviation_d_tt = 0.18 + 0.37 * sumgauss
            If Ta_year <> 1 Then
                ti10x(12) = 0 : ti10n(12) = 0
                If latitude > 0 Then
                    For i1 = 0 To 11
                        ti10x(i1) = ttiori(i1) + 1.282 * deviation_d_tt
                        ti10n(i1) = ttiori(i1) - 1.282 * deviation_d_tt
                        ti10x(12) += ti10x(i1) : ti10n(12) += ti10n(i1)
                    Next
                Else
                    For i1 = 0 To 11
                        i2 = i1 + 6 : If i2 > 11 Then i2 = i1 - 6
                        ti10x(i1) = ttiori(i1) + 1.282 * deviation_d_tt
                        ti10n(i1) = ttiori(i1) - 1.282 * deviation_d_tt
                        ti10x(12) += ti10x(i1) : ti10n(12) += ti10n(i1)
                    Next
                End If
                ti10x(12) /= 12 : ti10n(12) /= 12
            End If
            TTImin = ttiori(12) - 1.282 * deviation_d_tt
            TTImax = ttiori(12) + 1.282 * deviation_d_tt
            tt_dist_nearest_stats = -999
        End If
        ' Copies the working values to the module outputs.
        gh_10ymin = ghmin : gh_10ymax = ghmax : tt_10ymin = TTImin : tt_10ymax = TTImax : tt_sdx = SDX

    End Sub

#End Region

#Region "zonalmean_ff"

    ''' <summary>
    ''' Reads 12 blocks of 31 triples, one block per month index in file order. Only entries whose
    ''' region equals MNReg are stored, and ffi(12) accumulates their sum.
    ''' </summary>
    Friend Sub zonalmean_ff()
        'reads the zonal mean-values from a file
        Dim infile2 As Int16 = CShort(FreeFile())
        ffi(12) = 0
        Dim i1, j1, i2, iicode, indreg As Int16
        Dim ffly As Single

        Try
            FileOpen(infile2, datadir + "zonalmean_ff.txt", OpenMode.Input)
            For i1 = 0 To 11
                For j1 = 0 To 30
                    Input(infile2, iicode) : Input(infile2, indreg) : Input(infile2, ffly)
                    If indreg = MNReg Then
                        If latitude > 0 Then
                            ffi(i1) = ffly
                            ffi(12) += ffi(i1)
                        Else
                            ' Southern positions wrap by 12, so file month 7 lands in index 1.
                            i2 = i1 + 6 : If i2 > 11 Then i2 = i2 - 12
                            ffi(i2) = ffly
                            ffi(12) += ffi(i2)
                        End If
                    End If
                Next j1
            Next i1
            FileClose(infile2)
            ' Without any match, ffi(12) stays 0 and the division leaves 0. The -999 reset runs
            ' only when the sum is -100 or lower, as when matched entries hold -999.
            If ffi(12) > -100 Then
                ffi(12) /= 12
            Else ' Geen enkele waarde gevonden
                For i1 = 0 To 11 : ffi(i1) = -999 : Next
            End If
        Catch ex As Exception
            Dim Message As String
            Message = ex.Message
            FileClose(infile2)
            For i1 = 0 To 11 : ffi(i1) = -999 : Next
            Throw New Exception(Message)
        End Try
    End Sub

#End Region

#Region "zonalmean_rr"

    ''' <summary>
    ''' Works like zonalmean_ff, but each value is rounded by CShort, and rri(12) keeps the
    ''' twelve-month total instead of dividing it by 12.
    ''' </summary>
    Friend Sub zonalmean_rr()
        'reads the zonal mean-values from a file
        Dim infile2 As Int16 = CShort(FreeFile())
        rri(12) = 0
        Dim i1, j1, i2, iicode, indreg As Int16
        Dim rry As Single
        Try
            FileOpen(infile2, datadir + "zonalmean_rr.txt", OpenMode.Input)
            For i1 = 0 To 11
                For j1 = 0 To 30
                    Input(infile2, iicode) : Input(infile2, indreg) : Input(infile2, rry)
                    If indreg = MNReg Then
                        If latitude > 0 Then
                            rri(i1) = CShort(rry)
                            rri(12) += rri(i1)
                        Else
                            i2 = i1 + 6 : If i2 > 11 Then i2 = i2 - 12
                            rri(i2) = CShort(rry)
                            rri(12) += rri(i2)
                        End If
                    End If
                Next j1
            Next i1
            FileClose(infile2)
            ' An unmatched region leaves the sum at 0, which keeps the zero months; only a sum
            ' below -100 triggers the -999 reset.
            If rri(12) < -100 Then  ' Geen enkele waarde gevonden
                For i1 = 0 To 11 : rri(i1) = -999 : Next
            End If
        Catch ex As Exception
            Dim Message As String
            Message = ex.Message
            FileClose(infile2)
            For i1 = 0 To 11 : rri(i1) = -999 : Next
            Throw New Exception(Message)
        End Try
    End Sub

#End Region

#Region "zonalmean_rd"

    Friend Sub zonalmean_rd()
        'reads the zonal mean-values from a file
        Dim infile2 As Int16 = CShort(FreeFile())
        rdi(12) = 0
        Dim i1, j1, i2, iicode, indreg As Int16
        Dim rry As Single
        Try
            FileOpen(infile2, datadir + "zonalmean_rd.txt", OpenMode.Input)
            For i1 = 0 To 11
                For j1 = 0 To 30
                    Input(infile2, iicode) : Input(infile2, indreg) : Input(infile2, rry)
                    ' Region 102 takes the values listed under region 101; all other regions match
                    ' on MNReg itself.
                    If MNReg = 102 Then 'canada
                        If indreg = 101 Then
                            If latitude > 0 Then
                                rdi(i1) = rry
                                rdi(12) += rdi(i1)
                            Else
                                i2 = i1 + 6 : If i2 > 11 Then i2 = i2 - 12
                                rdi(i2) = rry
                                rdi(12) += rdi(i2)
                            End If
                        End If
                    Else
                        If indreg = MNReg Then
                            If latitude > 0 Then
                                rdi(i1) = rry
                                rdi(12) += rdi(i1)
                            Else
                                i2 = i1 + 6 : If i2 > 11 Then i2 = i2 - 12
                                rdi(i2) = rry
                                rdi(12) += rdi(i2)
                            End If
                        End If
                    End If
                Next j1
            Next i1
            FileClose(infile2)
            If rdi(12) < -100 Then  ' Geen enkele waarde gevonden
                For i1 = 0 To 11 : rdi(i1) = -999 : Next
            End If
        Catch ex As Exception
            Dim Message As String
            Message = ex.Message
            FileClose(infile2)
            For i1 = 0 To 11 : rdi(i1) = -999 : Next
            Throw New Exception(Message)
        End Try
    End Sub

#End Region

#Region "zonalmean_sd"

    Friend Sub zonalmean_sd()
        'reads the zonal mean-values from a file
        Dim infile2 As Int16 = CShort(FreeFile())
        ' sdi(12) holds the total of the stored months, and each value is rounded by CShort before
        ' it is stored.
        sdi(12) = 0
        Dim i1, j1, i2, iicode, indreg As Int16
        Dim sdy As Single
        Try
            FileOpen(infile2, datadir + "zonalmean_sd.txt", OpenMode.Input)
            For i1 = 0 To 11
                For j1 = 0 To 30
                    Input(infile2, iicode) : Input(infile2, indreg) : Input(infile2, sdy)
                    ' Region 102 reads entries for region 101, and region 104 reads entries for
                    ' region 103; all other regions match directly.
                    If MNReg = 102 Then 'canada
                        If indreg = 101 Then
                            If latitude > 0 Then
                                sdi(i1) = CShort(sdy)
                                sdi(12) += sdi(i1)
                            Else
                                i2 = i1 + 6 : If i2 > 11 Then i2 = i2 - 12
                                sdi(i2) = CShort(sdy)
                                sdi(12) += sdi(i2)
                            End If
                        End If
                    ElseIf MNReg = 104 Then 'north canada
                        If indreg = 103 Then
                            If latitude > 0 Then
                                sdi(i1) = CShort(sdy)
                                sdi(12) += sdi(i1)
                            Else
                                i2 = i1 + 6 : If i2 > 11 Then i2 = i2 - 12
                                sdi(i2) = CShort(sdy)
                                sdi(12) += sdi(i2)
                            End If
                        End If
                    Else
                        If indreg = MNReg Then
                            If latitude > 0 Then
                                sdi(i1) = CShort(sdy)
                                sdi(12) += sdi(i1)
                            Else
                                i2 = i1 + 6 : If i2 > 11 Then i2 = i2 - 12
                                sdi(i2) = CShort(sdy)
                                sdi(12) += sdi(i2)
                            End If
                        End If
                    End If
                Next j1
            Next i1
            FileClose(infile2)
            ' As in the other readers, the -999 reset applies only when the total is below -100,
            ' not when no entry matched.
            If sdi(12) < -100 Then  ' Geen enkele waarde gevonden
                For i1 = 0 To 11 : sdi(i1) = -999 : Next
            End If
        Catch ex As Exception
            Dim Message As String
            Message = ex.Message
            FileClose(infile2)
            ' Clears every month to -999 and rethrows only the message, as the other readers do.
            For i1 = 0 To 11 : sdi(i1) = -999 : Next
            Throw New Exception(Message)
        End Try
    End Sub

#End Region

End Module
