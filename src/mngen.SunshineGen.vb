' Fills the per-hour sunshine tables sd and sdhor, in minutes, for every day of the year. It sums
' them into monthly hours in sdic and sdich, with index 12 holding the year total. Variant 3
' counts full sunshine in every hour with positive hs. The other variants weight each hour by an
' exponential of kty and retune that weight month by month until the month total meets the target
' in sdi. If the tuning gives up, or the targets for months 3 and 9 are missing, a fallback picks
' per month the closest of seven linear ramps over Bm and fills missing sdi entries. SetDay and
' SetHour prepare the hs and ts values read here, and dpm, dofy, dofm and hi are shared module
' fields used as loop variables.
Imports MN8.Shared
Imports PVModelling.MinuteSplitter

Partial Module mngen


#Region "sunshine_Gen"
    Public Sub sunshine_Gen()
        'Berechnung der Sonnenscheindauer fuer alle nicht gefundenen Tage
        Dim d As Short, a2q As Single, a2w As Single, dr As Single, ktr As Single, ymax As Single, wsha As Single, sda As Single, shb2 As Single,
            lind As Single,
            zaehler As Short, dd As Single, dc As Single

        ' lind is the negative factor in the weight exp(lind·(ktr−ymax)²) and grows more negative
        ' with altitude; for example, altitude 1000 gives −11.607.
        lind = -(10.239 + 0.001368 * altitude)

        ' Index 12 of sdic and sdich collects the year total, so it is reset before any monthly
        ' sum is added.
        sdic(12) = 0 : sdich(12) = 0
        If gen_variante = 3 Then
            ' Variant 3 runs only when sdi(3) and sdi(9) are above the −900 missing marker;
            ' otherwise the monthly sums are left as they are and the year totals stay 0.
            If sdi(3) > -900 And sdi(9) > -900 Then
                ' With dr fixed at 1, every hour counts as fully sunny for the part of it that
                ' lies between the wsha limits.
                dr = 1
                For d = 0 To 11
                    dpm = DaysPerMonth(d)
                    dofy = tnr(d + 1, sy(d + 1))
                    ' SetDay is called once per month with the month's first day from tnr, so wsha
                    ' and the day state behind SetHour stay those of that day for every day of the
                    ' month.
                    Call SetDay(dofy)
                    wsha = Wss()
                    sdic(d) = 0 : sdich(d) = 0
                    For dofm = 0 To dpm - 1
                        dofy = dofm + tnr(d + 1, sy(d + 1))
                        For hi = 0 To 23
                            Call SetHour(hi, True)

                            If hs > 0 Then
                                ' The two angles are one hour apart, since 0.2617996 rad is π/12
                                ' per hour; sda is the minutes of that hour lying inside ±wsha.
                                a2q = (ts - 12.5) * 0.2617996037006378
                                a2w = (ts - 11.5) * 0.2617996037006378
                                ' Example: wsha 1.5, a2q −1.6 and a2w −1.336 give 60·0.164/0.2618
                                ' ≈ 37.5 minutes after the −wsha crossing.
                                If a2q < -wsha Then
                                    sda = 60 * (wsha + a2w) / 0.2617996
                                ElseIf a2w > wsha Then
                                    sda = 60 * (wsha - a2q) / 0.2617996
                                Else
                                    sda = 60
                                End If
                                ' With SHFGT5, sdhor is the horizont.SunShine factor at mid-hour
                                ' times 60 rather than sda, so the horizon series can differ from
                                ' sd even within a full hour.
                                If SHFGT5 Then
                                    shb2 = horizont.SunShine(hi + 0.5, dofy)
                                    sdhor(dofy, hi) = shb2 * 60 * dr
                                    sd(dofy, hi) = dr * sda
                                Else
                                    sd(dofy, hi) = dr * sda
                                    sdhor(dofy, hi) = sd(dofy, hi)
                                End If
                            End If

                            sdic(d) += sd(dofy, hi) 'Sonnenscheindauer Iststunden pro monat
                            sdich(d) += sdhor(dofy, hi)
                        Next hi
                    Next dofm

                    ' The sums are in minutes; dividing by 60 gives hours, the unit the targets in
                    ' sdi are compared in.
                    sdic(d) /= 60 'Umrechnung Minuten in Stunden pro Monat
                    sdich(d) /= 60

                    sdic(12) += sdic(d)
                    sdich(12) += sdich(d)
                Next d
            End If

        Else 'gen_variante 4.0 oder 4.1

            ' The same sdi(3)/sdi(9) check gates the tuning; if either target is missing, the Else
            ' sets zaehler to 121 so the fallback handles the whole year.
            If sdi(3) > -900 And sdi(9) > -900 Then
            For d = 0 To 11
                dpm = DaysPerMonth(d)
                dofy = tnr(d + 1, sy(d + 1))
                Call SetDay(dofy)
                wsha = Wss()

                ' zaehler counts tuning passes for this month; ymax restarts at 0.75 each month,
                ' but lind keeps any scaling from earlier months.
                zaehler = 0
                ymax = 0.75
                Do
                    sdic(d) = 0 : sdich(d) = 0
                    zaehler = zaehler + 1

                    For dofm = 0 To dpm - 1
                        dofy = dofm + tnr(d + 1, sy(d + 1))
                        For hi = 0 To 23
                            Call SetHour(hi, True)

                            ktr = kty(dofy, hi)

                            ' The weight dr is 0 for ktr ≤ 0.1 and 1 above ymax, and in between it
                            ' decays with the distance below ymax: ktr 0.55, ymax 0.75 and lind
                            ' −10.239 give exp(−0.41) ≈ 0.66, about 40 of 60 minutes.
                            If ktr <= 0.1 Then
                                dr = 0
                            ElseIf ktr > ymax Then
                                dr = 1
                            Else
                                dr = Math.Exp(lind * ((ktr - ymax) ^ 2))
                            End If

                            If hs > 0 Then

                                a2q = (ts - 12.5) * 0.2617996037006378
                                a2w = (ts - 11.5) * 0.2617996037006378
                                If a2q < -wsha Then
                                    sda = 60 * (wsha + a2w) / 0.2617996
                                ElseIf a2w > wsha Then
                                    sda = 60 * (wsha - a2q) / 0.2617996
                                Else
                                    sda = 60
                                End If
                                If SHFGT5 Then
                                    shb2 = horizont.SunShine(hi + 0.5, dofy)
                                    sdhor(dofy, hi) = shb2 * 60 * dr
                                    sd(dofy, hi) = dr * sda
                                Else
                                    sd(dofy, hi) = dr * sda
                                    sdhor(dofy, hi) = sd(dofy, hi)
                                End If
                            Else
                                ' Hours with non-positive hs get no sunshine in this variant.
                                sd(dofy, hi) = 0
                                sdhor(dofy, hi) = 0
                            End If

                            ' Clamping keeps every entry within 0 to 60 minutes before it is
                            ' summed.
                            If sd(dofy, hi) < 0 Then sd(dofy, hi) = 0
                            If sd(dofy, hi) > 60 Then sd(dofy, hi) = 60

                            If sdhor(dofy, hi) < 0 Then sdhor(dofy, hi) = 0
                            If sdhor(dofy, hi) > 60 Then sdhor(dofy, hi) = 60


                            sdic(d) += sd(dofy, hi) 'Sonnenscheindauer Iststunden pro monat
                            sdich(d) += sdhor(dofy, hi)
                        Next hi
                    Next dofm

                    sdic(d) /= 60 'Umrechnung Minuten in Stunden pro Monat
                    sdich(d) /= 60

                    ' While ymax stays inside 0.66–0.92 it is tuned first. Raising it lowers dr
                    ' for every ktr below it, so a month total above sdi raises ymax (by 0.02 if
                    ' over by more than half, else 0.01), and a total below sdi lowers it.
                    If ymax > 0.66 And ymax < 0.92 Then
                        If sdic(d) > sdi(d) Then
                            If sdic(d) > (sdi(d) * 1.5) Then
                                ymax = ymax + 0.02
                            Else
                                ymax = ymax + 0.01
                            End If
                        Else
                            If (sdic(d) * 1.5) < sdi(d) Then
                                ymax = ymax - 0.02
                            Else
                                ymax = ymax - 0.01
                            End If
                        End If
                    Else
                        ' Once ymax leaves that band, lind is scaled instead: ×1.05 makes it more
                        ' negative and dr smaller, while ×0.95 does the reverse. Leaving the −60
                        ' to −6 band ends the search by setting zaehler to 121.
                        If lind > -60 And lind < -6 Then
                            If sdic(d) > sdi(d) Then
                                lind = lind * 1.05
                            Else
                                lind = lind * 0.95
                            End If
                        Else
                            zaehler = 121
                        End If
                    End If

                    ' The stop test accepts a month within 5 hours or 5 % of sdi during the first
                    ' 49 passes, and within 10 hours or 10 % afterwards; more than 120 passes also
                    ' stops it.
                    If zaehler < 50 Then
                        dc = 5
                        dd = 0.05
                    Else
                        dc = 10
                        dd = 0.1
                    End If
                Loop Until Math.Abs(sdic(d) - sdi(d)) < dc Or Math.Abs(1 - (sdi(d) / sdic(d))) < dd Or zaehler > 120
                ' A month that reaches the pass limit ends this loop, so later months are not
                ' summed here and the whole year goes to the fallback.
                If zaehler > 120 Then Exit For

                If sdic(12) <> -999 Then
                    sdic(12) += sdic(d)
                End If
                If sdich(12) <> -999 Then
                    sdich(12) += sdich(d)
                End If
            Next d
            Else
                zaehler = 121
            End If

            ' Fallback: for each month, seven candidate minute tables are built from Bm, each a
            ' linear ramp from 0 below a lower bound to 60 at an upper bound. The one whose month
            ' total is nearest sdi may replace sd.
            If zaehler > 120 Then ' Alternativ-Algorithmus
                Dim sde As Single(,), sdf As Single(,), sdg As Single(,), sdh As Single(,),
                    sdj As Single(,), sdk As Single(,), sdm As Single(,),
                    p0 As Single, p1 As Single, p2 As Single, p3 As Single, p4 As Single, p5 As Single, p6 As Single,
                    vslw(6) As Single, vsli(6) As Short, sdst As Single

                ' The candidate arrays are indexed by day of month (0–30) and hour, so the same
                ' arrays serve every month.
                ReDim sde(30, 23)
                ReDim sdf(30, 23)
                ReDim sdg(30, 23)
                ReDim sdh(30, 23)
                ReDim sdj(30, 23)
                ReDim sdk(30, 23)
                ReDim sdm(30, 23)

                ' The year totals are reset because the aborted tuning loop may already have added
                ' some months to them.
                sdic(12) = 0 : sdich(12) = 0

                For d = 0 To 11
                    dpm = DaysPerMonth(d)
                    p0 = 0 : p1 = 0 : p2 = 0 : p3 = 0 : p4 = 0 : p5 = 0 : p6 = 0
                    For dofm = 0 To dpm - 1
                        dofy = dofm + tnr(d + 1, sy(d + 1))
                        For hi = 0 To 23
                            ' Example for Bm 120: sde gets 60, sdf 42 and sdg 12, while the four
                            ' higher ramps give 0.
                            If Bm(dofy, hi) < 50 Then
                                sde(dofm, hi) = 0
                            ElseIf Bm(dofy, hi) < 100 Then
                                sde(dofm, hi) = 60 * (Bm(dofy, hi) - 50) / 50
                            Else
                                sde(dofm, hi) = 60
                            End If

                            If Bm(dofy, hi) < 50 Then
                                sdf(dofm, hi) = 0
                            ElseIf Bm(dofy, hi) < 150 Then
                                sdf(dofm, hi) = 60 * (Bm(dofy, hi) - 50) / 100
                            Else
                                sdf(dofm, hi) = 60
                            End If
                            If Bm(dofy, hi) < 100 Then
                                sdg(dofm, hi) = 0
                            ElseIf Bm(dofy, hi) < 200 Then
                                sdg(dofm, hi) = 60 * (Bm(dofy, hi) - 100) / 100
                            Else
                                sdg(dofm, hi) = 60
                            End If
                            If Bm(dofy, hi) < 150 Then
                                sdh(dofm, hi) = 0
                            ElseIf Bm(dofy, hi) < 250 Then
                                sdh(dofm, hi) = 60 * (Bm(dofy, hi) - 150) / 100
                            Else
                                sdh(dofm, hi) = 60
                            End If
                            If Bm(dofy, hi) < 200 Then
                                sdj(dofm, hi) = 0
                            ElseIf Bm(dofy, hi) < 300 Then
                                sdj(dofm, hi) = 60 * (Bm(dofy, hi) - 200) / 100
                            Else
                                sdj(dofm, hi) = 60
                            End If
                            If Bm(dofy, hi) < 250 Then
                                sdk(dofm, hi) = 0
                            ElseIf Bm(dofy, hi) < 350 Then
                                sdk(dofm, hi) = 60 * (Bm(dofy, hi) - 250) / 100
                            Else
                                sdk(dofm, hi) = 60
                            End If
                            If Bm(dofy, hi) < 200 Then
                                sdm(dofm, hi) = 0
                            ElseIf Bm(dofy, hi) < 400 Then
                                sdm(dofm, hi) = 60 * (Bm(dofy, hi) - 200) / 200
                            Else
                                sdm(dofm, hi) = 60
                            End If

                            p0 += sde(dofm, hi)
                            p1 += sdf(dofm, hi)
                            p2 += sdg(dofm, hi)
                            p3 += sdh(dofm, hi)
                            p4 += sdj(dofm, hi)
                            p5 += sdk(dofm, hi)
                            p6 += sdm(dofm, hi)
                        Next hi
                    Next dofm

                    ' p0 to p6 become month hours, comparable with sdi(d).
                    p0 /= 60
                    p1 /= 60
                    p2 /= 60
                    p3 /= 60
                    p4 /= 60
                    p5 /= 60
                    p6 /= 60

                    If sdi(d) > -999 Then
                        vslw(0) = Math.Abs(p0 - sdi(d))
                        vslw(1) = Math.Abs(p1 - sdi(d))
                        vslw(2) = Math.Abs(p2 - sdi(d))
                        vslw(3) = Math.Abs(p3 - sdi(d))
                        vslw(4) = Math.Abs(p4 - sdi(d))
                        vslw(5) = Math.Abs(p5 - sdi(d))
                        vslw(6) = Math.Abs(p6 - sdi(d))
                        vsli(0) = 1
                        vsli(1) = 2
                        vsli(2) = 3
                        vsli(3) = 4
                        vsli(4) = 5
                        vsli(5) = 6
                        vsli(6) = 7

                        ' Array.Sort orders vsli by the matching errors in vslw, so vsli(0) names
                        ' the closest ramp (1 = sde … 7 = sdm) and vslw(0) holds its error.
                        Array.Sort(vslw, vsli)

                    Else
                        ' Without a target, the second ramp, sdf, is chosen, and vslw is not
                        ' refilled for this month.
                        vsli(0) = 2
                    End If

                    ' sdst keeps the month total from before the fallback. The chosen ramp
                    ' replaces sd only if it comes closer to sdi; otherwise the existing sd values
                    ' are kept and only summed again.
                    sdst = sdic(d)

                    sdic(d) = 0 : sdich(d) = 0

                    For dofm = 0 To dpm - 1
                        dofy = dofm + tnr(d + 1, sy(d + 1))
                        For hi = 0 To 23
                            If vslw(0) < Math.Abs(sdst - sdi(d)) Then
                                If vsli(0) = 1 Then sd(dofy, hi) = sde(dofm, hi)
                                If vsli(0) = 2 Then sd(dofy, hi) = sdf(dofm, hi)
                                If vsli(0) = 3 Then sd(dofy, hi) = sdg(dofm, hi)
                                If vsli(0) = 4 Then sd(dofy, hi) = sdh(dofm, hi)
                                If vsli(0) = 5 Then sd(dofy, hi) = sdj(dofm, hi)
                                If vsli(0) = 6 Then sd(dofy, hi) = sdk(dofm, hi)
                                If vsli(0) = 7 Then sd(dofy, hi) = sdm(dofm, hi)
                            End If

                            If SHFGT5 Then
                                shb2 = horizont.SunShine(hi + 0.5, dofy)
                                ' Here sdhor is sd scaled by the horizont factor, unlike the
                                ' tuning branches, which scale 60 minutes; without SHFGT5, sdhor
                                ' is not written and sdich sums sd directly.
                                sdhor(dofy, hi) = shb2 * sd(dofy, hi)
                                sdich(d) += sdhor(dofy, hi)
                            Else
                                sdich(d) += sd(dofy, hi)
                            End If
                            sdic(d) += sd(dofy, hi)
                        Next hi
                    Next dofm

                    sdic(d) /= 60 'Umrechnung Minuten in Stunden pro Monat
                    sdich(d) /= 60
                    sdic(12) += sdic(d)
                    sdich(12) += sdich(d)
                    ' Missing month targets (−999) are filled with the computed hours,
                    ' horizon-corrected when SHFGT5 is set; CShort rounds them to a whole number
                    ' of hours.
                    If sdi(d) < -998 Then
                        If SHFGT5 Then
                            sdi(d) = CShort(sdich(d))
                        Else
                            sdi(d) = CShort(sdic(d))
                        End If
                        ' For the first filled month a missing year value starts from that month
                        ' rather than adding to -999.
                        If sdi(12) = -999 Then
                            sdi(12) = sdi(d)
                        Else
                            sdi(12) += sdi(d)
                        End If
                    End If
                Next d
            End If
        End If
    End Sub
#End Region

End Module
