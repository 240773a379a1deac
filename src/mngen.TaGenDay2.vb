' Builds a year of daily ambient temperatures in taday from the monthly statistics in rdt, or in
' rdtF when it is present. Each month's block of values is shifted onto the tti monthly means.
' This gives seven distribution points tdm, the bounds thmini/thmaxi and the parameters of a
' random walk. For each month, a Gauss-driven walk sets the order of the days, a piecewise-linear
' profile through the tdm points supplies the values, and each day receives the value of its rank
' unless imp_tad keeps imported temperatures. In January (positive latrad) or July (otherwise) the
' coldest four-day spell is pulled toward tamin, and each month's extremes go to minti and maxti.
Option Strict Off
Option Explicit On

Imports MN8.Shared

Partial Module mngen

    ''' <summary>
    ''' Besides taday, it writes tdm, thmini, thmaxi, dpmm to dpmmx, minti and maxti, and also
    ''' tddmin/tddmax unless imp_tdist is set; dtti, dofy and dofm are module variables and keep the
    ''' last values set here.
    ''' </summary>
    Sub TaGenDay2()        ' generates ambient temperature day-by-day
        Static ci() As Short = New Short(0 To 36) {}
        Dim dp As Single            ' daily temperature-pattern component
        Dim gh_hdm As Single        ' mean daily temperature-pattern component for both days
        Dim gh_hnm As Single
        Dim tmh As Single
        Dim amm As Single
        Dim tsum, tdd, tav, tcor, tm, dt, tlim As Single
        Dim gh_hd1, gh_hd2, gh_hn1, gh_hn2 As Single
        Dim ndm As Short
        Dim istation As Short
        Dim n As Short
        Dim imm As Short
        Dim rdpd As String
        Dim tamin As Single
        Dim tad As Single
        Dim i_random As Single
        Dim tci() As Single = New Single(0 To 12) {}
        Dim on_ave() As Single = New Single(0 To 12) {}
        Dim nr_ts() As Single = New Single(0 To 743) {}
        Dim file_aptad As Short = FreeFile()
        Dim map_ave() As Single = New Single(0 To 12) {}, tmpm1() As Single = New Single(0 To 12) {}, tmpm2() As Single = New Single(0 To 12) {}
        Dim gh_h2() As Single = New Single(0 To 12) {}, gh_h3() As Single = New Single(0 To 12) {}, gh_n1() As Single = New Single(0 To 12) {}
        Dim gh_nn() As Single = New Single(0 To 12) {}, gh_h1() As Single = New Single(0 To 12) {}, gh_hdn() As Single = New Single(0 To 12) {}
        Dim tcd() As Single = New Single(0 To 12) {}

        ' Allow dynamic random numbers
        Select Case RandomSeed
            Case 0, 1
                ' A negative argument reseeds Rnd, so each RandomSeed gives a repeatable sequence.
                ' Seeds 0 and 1 share one sequence. Above 10, seed 11 uses -0.064.
                i_random = Rnd(-0.153)
            Case 2
                i_random = Rnd(-0.253)
            Case 3
                i_random = Rnd(-0.353)
            Case 4
                i_random = Rnd(-0.453)
            Case 5
                i_random = Rnd(-0.553)
            Case 6
                i_random = Rnd(-0.653)
            Case 7
                i_random = Rnd(-0.753)
            Case 8
                i_random = Rnd(-0.853)
            Case 9
                i_random = Rnd(-0.953)
            Case 10
                i_random = Rnd(-0.053)
            ' Negative RandomSeed values match no Case, so Rnd is not reseeded for them.
            Case Is > 10
                i_random = Rnd(-0.053 - RandomSeed * 0.001)
        End Select

        rdpd = CStr(CLng(rdt(0)))

        ' save original data set rdt
        Dim j_rdt(0 To 332) As Single
        j_rdt = rdt.Clone

        ' use alternative data set if available
        If rdtF(0) > 0 Then rdt = rdtF.Clone

        ' rdt holds 26 values per month: offsets 4 to 10 are the seven tdm points, 11 the mean, 12
        ' and 13 tddmin/tddmax, 14 and 15 the bounds, 16 to 19 the walk parameters, 20 map_ave and
        ' 25 to 29 the dpm group, with annual values at 316 to 318. For February (imm = 1) the
        ' mean is rdt(37) and tdm(0, 1) comes from rdt(30).
        For imm = 0 To 11
            on_ave(imm) = rdt(12 + imm * 26 - 1)
            ' dtti is the month's offset between the data set mean and tti, and every temperature
            ' read for the month is lowered by it: a mean of 12 against a tti of 10 moves a
            ' station value of 15 to 13.
            dtti = rdt(12 + imm * 26 - 1) - tti(imm)
            map_ave(imm) = rdt(21 + imm * 26 - 1)
            If Not imp_tdist Then tddmin(imm) = rdt(13 + imm * 26 - 1)
            If Not imp_tdist Then tddmax(imm) = rdt(14 + imm * 26 - 1)

            For istation = 0 To 6
                tdm(istation, imm) = rdt(4 + istation + imm * 26) - dtti
            Next istation

            ' set thmini
            If thmini(imm) < -998 Or Not imp_tdist Then
                thmini(imm) = rdt(15 + imm * 26 - 1) - dtti
            End If
            ' Unless thmini is at least 0.5 below tdm(0), the lowest point is rebuilt by mirroring
            ' the step from tdm(1) to tdm(2): with 2 and 5 it becomes 2 - 3 = -1. It is then
            ' raised to thmini if needed, and tdm(1) is kept just above thmini.
            If thmini(imm) > tdm(0, imm) - 0.5 Then
                tdm(0, imm) = tdm(1, imm) - (tdm(2, imm) - tdm(1, imm))
                If tdm(0, imm) < thmini(imm) Then tdm(0, imm) = thmini(imm)
                If tdm(1, imm) < thmini(imm) Then tdm(1, imm) = thmini(imm) + 0.1
            End If
            ' set thmaxi
            If thmaxi(imm) < -998 Or Not imp_tdist Then
                thmaxi(imm) = rdt(16 + imm * 26 - 1) - dtti

                ' This 0.5 is added before the tdm(6) check below, and only when thmaxi is
                ' reloaded from rdt.
                If latitude > 30 Then
                    If imm = 6 Then thmaxi(imm) = thmaxi(imm) + 0.5
                End If
                If latitude < -30 Then
                    If imm = 0 Then thmaxi(imm) = thmaxi(imm) + 0.5
                End If
            End If
            ' This mirrors the lower end: unless thmaxi is at least 0.5 above tdm(6), tdm(6) is
            ' extrapolated from tdm(4) and tdm(5), and both are capped at or just below thmaxi.
            If thmaxi(imm) < tdm(6, imm) + 0.5 Then
                tdm(6, imm) = tdm(5, imm) + (tdm(5, imm) - tdm(4, imm))
                If tdm(6, imm) > thmaxi(imm) Then tdm(6, imm) = thmaxi(imm)
                If tdm(5, imm) > thmaxi(imm) Then tdm(5, imm) = thmaxi(imm) - 0.1
            End If

            ' This second 0.5 comes after the check and whatever imp_tdist is, so a bound reloaded
            ' above ends 1.0 over the data set value in that month.
            If latitude > 30 Then
                If imm = 6 Then thmaxi(imm) = thmaxi(imm) + 0.5
                If imm = 0 Then thmini(imm) = thmini(imm) - 0
            End If
            If latitude < -30 Then
                If imm = 0 Then thmaxi(imm) = thmaxi(imm) + 0.5
                If imm = 6 Then thmini(imm) = thmini(imm) - 0
            End If
            ' The four walk parameters are read without the dtti shift and serve below as per-day
            ' drift and noise scales.
            gh_hdn(imm) = rdt(17 + imm * 26 - 1)
            gh_nn(imm) = rdt(18 + imm * 26 - 1)
            gh_h1(imm) = rdt(19 + imm * 26 - 1)
            gh_n1(imm) = rdt(20 + imm * 26 - 1)
        Next imm

        ' The annual values set the extremes of the two key months. With positive latrad, rdt(317)
        ' can lower January's tdm(0) and rdt(318) can raise July's tdm(6); otherwise the roles of
        ' the two months swap. tamin always uses the offset of the month whose minimum was set.
        If latrad > 0 Then
            dtti = on_ave(0) - (tti(0) + tcd(0))
            If rdt(317) - dtti < tdm(0, 0) Then
                tdm(0, 0) = rdt(317) - dtti
            End If

            tamin = rdt(316) - dtti

            dtti = on_ave(6) - (tti(6) + tcd(6))
            If rdt(318) - dtti > tdm(6, 6) Then
                tdm(6, 6) = rdt(318) - dtti
            End If
        Else
            dtti = on_ave(6) - (tti(6) + tcd(6))
            If rdt(318) - dtti < tdm(0, 6) Then
                tdm(0, 6) = rdt(318) - dtti
            End If

            tamin = rdt(316) - dtti

            dtti = on_ave(0) - (tti(0) + tcd(0))
            If rdt(317) - dtti > tdm(6, 0) Then
                tdm(6, 0) = rdt(317) - dtti
            End If
        End If

        For imm = 0 To 11
            ' Here the offset is taken against tdi, so dpmm becomes tdi(imm) and the other four
            ' values keep their distance from it: data 5 and tdi 3 give dtti 2, and a data value
            ' of 8 becomes 6.
            dtti = rdt(25 + imm * 26) - tdi(imm)
            dpmm(imm) = rdt(25 + imm * 26) - dtti
            dpmi(imm) = rdt(26 + imm * 26) - dtti
            dpmx(imm) = rdt(27 + imm * 26) - dtti
            dpmmi(imm) = rdt(28 + imm * 26) - dtti
            dpmmx(imm) = rdt(29 + imm * 26) - dtti
        Next imm

        For imm = 0 To 11
            tci(imm) = tti(imm) + tcd(imm)
        Next imm
        ' Month 11 looks ahead to tci(12), so the wrap makes December's drift target the midpoint
        ' of December and January.
        tci(12) = tci(0)

        For imm = 0 To 11   'total of 12 months
            ndm = Sonne.DaysPerMonth(imm)
            tsum = 0
            For dofm = 0 To ndm - 1
                ' The month's first index in taday comes from tnr and sy, and every later
                ' per-month loop computes the same index.
                dofy = dofm + tnr(imm + 1, sy(imm + 1))

                ' With imported data the walk still runs and its result is overwritten at the end
                ' of the step, so the same number of Gauss draws is made either way.
                If imp_tad Then
                    tad = taday(dofy)
                End If
                ' Today's parameters are picked only on days where ghdm is at least 1 and above
                ' 0.8 of GHmaxDy. On other days gh_hd2 and gh_hn2 keep the previous choice, across
                ' month boundaries too. The h1/n1 pair is used when ghdm exceeds half of ghi(imm).
                If ghdm(dofy) >= 1 And ghdm(dofy) > 0.8 * GHmaxDy(dofy) Then
                    If ghdm(dofy) > 0.5 * ghi(imm) Then
                        gh_hd2 = gh_h1(imm) / 24
                        gh_hn2 = gh_n1(imm) / 24
                    Else
                        gh_hd2 = gh_hdn(imm) / 24
                        gh_hn2 = gh_nn(imm) / 24
                    End If
                End If

                ' Day 0 has no previous day, so gh_hdm and gh_hnm keep their earlier values, which
                ' are zero on the first pass.
                If dofy > 0 Then
                    If ghdm(dofy - 1) > 0.5 * ghi(imm) Then
                        gh_hd1 = gh_h1(imm) / 24
                        gh_hn1 = gh_n1(imm) / 24
                    Else
                        gh_hd1 = gh_hdn(imm) / 24
                        gh_hn1 = gh_nn(imm) / 24
                    End If

                    gh_hdm = (gh_hd2 + gh_hd1) / 2
                    gh_hnm = (gh_hn2 + gh_hn1) / 2
                End If

                ' Dividing by 24 above and multiplying by 24 below cancel out, so the daily step
                ' is the drift plus a Gauss draw times the noise scale: gh_h1 = 2.4 chosen on both
                ' days with a draw of 0 gives a step of 2.4. Days with no ghdm get no drift.
                If ghdm(dofy) > 0 Then
                    dp = gh_hdm + Gauss() * gh_hnm
                Else
                    dp = Gauss() * gh_hnm
                End If

                If dofy > 0 Then
                    taday(dofy) = taday(dofy - 1) + dp * 24
                Else
                    ' The walk starts on day 0 at the midpoint of December's and January's tti.
                    taday(dofy) = (tti(11) + tti(0)) / 2.0
                End If

                If imp_tad Then taday(dofy) = tad

            Next dofm

            ' After the loop dofm equals ndm and dofy is the last day, so tav is how far the walk
            ' ends from the midpoint of this month's and next month's tci. Any excess beyond tlim
            ' is spread as a ramp: tav = 5, tlim = 2 and ndm = 30 give tdd = 0.1, so day k drops
            ' by 0.1k and the last day by 2.9.
            If Not imp_tad Then
                tav = taday(dofy - 1) - (tci(imm) + tci(imm + 1)) / 2

                ' The tolerance doubles to 4 when the two months differ by more than 4 or the
                ' noise scale exceeds 3.
                If System.Math.Abs(tci(imm) - tci(imm + 1)) > 4 Or gh_hnm > 3 Then
                    tlim = 4
                Else
                    tlim = 2
                End If

                If System.Math.Abs(tav) > tlim Then
                    If tav > tlim Then
                        tdd = (tav - tlim) / dofm
                    Else
                        tdd = (tav + tlim) / dofm
                    End If

                    tsum = 0
                    For dofm = 0 To ndm - 1
                        dofy = dofm + tnr(imm + 1, sy(imm + 1))
                        ' adjust for tav difference
                        taday(dofy) -= tdd * dofm
                        tsum += taday(dofy)
                        tcor = 0
                    Next dofm
                End If
            End If

            amm = 50
            tmh = -90
            Dim tmp(30) As Single
            ' tmp is a profile through the seven tdm points, read by rank. For 31 days they sit at
            ' positions 0, 2, 5, 15, 25, 28 and 30, with linear interpolation between them and
            ' plain means at 1 and 29. A 30-day month uses 0, 2, 5, 15, 24, 27 and 29; shorter
            ' months use 0, 2, 5, 14, 23, 25 and the last day.
            tmp(0) = tdm(0, imm)
            tmp(ndm - 1) = tdm(6, imm)

            For dofm = 0 To ndm - 1
                dofy = dofm + tnr(imm + 1, sy(imm + 1))

                If dofm = 1 Then tmp(dofm) = (tdm(0, imm) + tdm(1, imm)) / 2
                If dofm = 2 Then tmp(dofm) = tdm(1, imm)
                ' For example, position 3 gets two thirds of tdm(1) and one third of tdm(2).
                If dofm > 2 And dofm < 5 Then tmp(dofm) = tdm(1, imm) * ((5 - dofm) / 3) + tdm(2, imm) * ((dofm - 2) / 3)
                If dofm = 5 Then tmp(dofm) = tdm(2, imm)

                If ndm > 29 Then
                    If dofm > 5 And dofm < 15 Then tmp(dofm) = tdm(2, imm) * ((15 - dofm) / 10) + tdm(3, imm) * ((dofm - 5) / 10)
                    If dofm = 15 Then tmp(dofm) = tdm(3, imm)
                    If ndm = 31 Then
                        If dofm > 15 And dofm < 25 Then tmp(dofm) = tdm(3, imm) * ((25 - dofm) / 10) + tdm(4, imm) * ((dofm - 15) / 10)
                        If dofm = 25 Then tmp(dofm) = tdm(4, imm)
                        If dofm > 25 And dofm < 28 Then tmp(dofm) = tdm(4, imm) * ((28 - dofm) / 3) + tdm(5, imm) * ((dofm - 25) / 3)
                        If dofm = 28 Then tmp(dofm) = tdm(5, imm)
                        If dofm = 29 Then tmp(dofm) = (tdm(5, imm) + tdm(6, imm)) / 2
                    Else
                        If dofm > 15 And dofm < 24 Then tmp(dofm) = tdm(3, imm) * ((24 - dofm) / 9) + tdm(4, imm) * ((dofm - 15) / 9)
                        If dofm = 24 Then tmp(dofm) = tdm(4, imm)
                        If dofm > 24 And dofm < 27 Then tmp(dofm) = tdm(4, imm) * ((27 - dofm) / 3) + tdm(5, imm) * ((dofm - 24) / 3)
                        If dofm = 27 Then tmp(dofm) = tdm(5, imm)
                        If dofm = 28 Then tmp(dofm) = (tdm(5, imm) + tdm(6, imm)) / 2
                    End If
                Else
                    If dofm > 5 And dofm < 14 Then tmp(dofm) = tdm(2, imm) * ((14 - dofm) / 9) + tdm(3, imm) * ((dofm - 5) / 9)
                    If dofm = 14 Then tmp(dofm) = tdm(3, imm)
                    If dofm > 14 And dofm < 23 Then tmp(dofm) = tdm(3, imm) * ((23 - dofm) / 9) + tdm(4, imm) * ((dofm - 14) / 9)
                    If dofm = 23 Then tmp(dofm) = tdm(4, imm)
                    If dofm = 24 Then tmp(dofm) = (tdm(4, imm) + tdm(5, imm)) * 0.5
                    If dofm = 25 Then tmp(dofm) = tdm(5, imm)
                    If dofm = 26 Then tmp(dofm) = (tdm(5, imm) + tdm(6, imm)) / 2
                End If

            Next dofm

            Dim tsorted(ndm - 1) As Single
            Dim order(ndm - 1) As Short

            For n = 0 To ndm - 1
                dofy = n + tnr(imm + 1, sy(imm + 1))
                tsorted(n) = taday(dofy)
                order(n) = n
            Next n

            ' Sorting the walk values with order as a companion array gives, for each rank, the
            ' day that holds it. Walk values 3, 1, 2 give order 1, 2, 0, so day 1 receives tmp(0),
            ' day 2 tmp(1) and day 0 tmp(2). The walk thus sets only the sequence of the days,
            ' while tdm sets their values.
            Array.Sort(tsorted, order)

            If Not imp_tad Then
                For dofm = 0 To ndm - 1
                    ' The next month's walk steps from whatever taday(dofy - 1) holds at that
                    ' time, including values rewritten here.
                    taday(order(dofm) + tnr(imm + 1, sy(imm + 1))) = tmp(dofm)
                Next dofm
            End If

            Dim jj, c As Short
            Dim smin, tshift As Single
            ' This runs only for January with positive latrad, or for July otherwise, the month
            ' whose offset gave tamin.
            If (imm = 0 And latrad > 0) Or (imm = 6 And latrad < 0) Then
                jj = 0
                Dim tavg4(30) As Single
                smin = 100
                If imm = 6 Then
                    ' taday is indexed directly by day of year here, with July taken to start at
                    ' 181 and January at 0. The windows end at ndm - 1, so each set of four days
                    ' lies inside the month.
                    c = 181
                Else
                    c = 0
                End If
                For n = 0 + c To ndm - 4 + c
                    tavg4(n - c) = (taday(n) + taday(n + 1) + taday(n + 2) + taday(n + 3)) / 4
                    ' determine day of lowest 4-day average
                    If tavg4(n - c) < smin Then
                        smin = tavg4(n - c)
                        jj = n
                    End If
                Next n

                ' A positive tshift means the coldest spell is warmer than tamin. A shift of at
                ' most 0.25, or of exactly 1, leaves the month unchanged. Between 0.25 and 1 only
                ' the four days move; above 1, four neighbouring days are also raised by the same
                ' amount to offset the change.
                tshift = smin - tamin

                If Not imp_tad Then
                    If System.Math.Abs(tshift) > 0.25 And System.Math.Abs(tshift) < 1 Then
                        For n = 0 To 3
                            If latrad > 0 Then
                                ' Days already at the month's lowest tdm point are not moved, and
                                ' moved days are not allowed below it.
                                If tdm(0, 0) <> taday(n + jj) Then
                                    taday(n + jj) -= tshift
                                End If
                                If taday(n + jj) < tdm(0, 0) Then taday(n + jj) = tdm(0, 0)
                            Else
                                If tdm(0, 6) <> taday(n + jj) Then
                                    taday(n + jj) -= tshift
                                End If
                                If taday(n + jj) < tdm(0, 6) Then taday(n + jj) = tdm(0, 6)
                            End If
                        Next n
                    Else
                        If System.Math.Abs(tshift) > 1 Then

                            If latrad > 0 Then
                                For n = 0 To 3
                                    If tdm(0, 0) <> taday(n + jj) Then
                                        taday(n + jj) -= tshift
                                    End If
                                    If taday(n + jj) < tdm(0, 0) Then taday(n + jj) = tdm(0, 0)
                                Next n

                                ' The offsetting days are the four before the spell if it starts
                                ' after day 15 of the month, otherwise the four after it, and they
                                ' are capped at that month's tdm(6).
                                If jj > 15 Then
                                    For n = 0 To 3
                                        If taday(n + jj - 4) <> tdm(6, 0) Then
                                            taday(n + jj - 4) += tshift
                                        End If
                                        If taday(n + jj - 4) > tdm(6, 0) Then taday(n + jj - 4) = tdm(6, 0)
                                    Next n
                                Else
                                    For n = 0 To 3
                                        If taday(n + jj + 4) <> tdm(6, 0) Then
                                            taday(n + jj + 4) += tshift
                                        End If
                                        If taday(n + jj + 4) > tdm(6, 0) Then taday(n + jj + 4) = tdm(6, 0)
                                    Next n
                                End If
                            Else
                                For n = 0 To 3
                                    If tdm(0, 6) <> taday(n + jj) Then
                                        taday(n + jj) -= tshift
                                    End If
                                    If taday(n + jj) < tdm(0, 6) Then taday(n + jj) = tdm(0, 6)
                                Next n

                                ' 196 is 181 + 15, the same mid-month test applied to July.
                                If jj > 196 Then
                                    For n = 0 To 3
                                        If taday(n + jj - 4) <> tdm(6, 6) Then
                                            taday(n + jj - 4) += tshift
                                        End If
                                        If taday(n + jj - 4) > tdm(6, 6) Then taday(n + jj - 4) = tdm(6, 6)
                                    Next n
                                Else
                                    For n = 0 To 3
                                        If taday(n + jj + 4) <> tdm(6, 6) Then
                                            taday(n + jj + 4) += tshift
                                        End If
                                        If taday(n + jj + 4) > tdm(6, 6) Then taday(n + jj + 4) = tdm(6, 6)
                                    Next n
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The start values act as bounds: a month whose days all lie above 40 reports a minti
            ' of 40, and one whose days all lie below -50 reports a maxti of -50.
            tmh = -50
            amm = 40
            tsum = 0
            tm = 0
            dt = 0

            For dofm = 0 To ndm - 1
                dofy = tnr(imm + 1, sy(imm + 1)) + dofm
                If taday(dofy) > tmh Then tmh = taday(dofy)
                If taday(dofy) < amm Then amm = taday(dofy)
                tsum += taday(dofy)
            Next dofm

            ' store max and min values found for the current month
            minti(imm) = amm
            maxti(imm) = tmh
        Next imm

        rdt = j_rdt.Clone

    End Sub
End Module
