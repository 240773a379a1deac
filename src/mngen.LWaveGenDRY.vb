' Builds hourly sky ratios and longwave radiation terms for the twelve months of a year, then
' reduces them to daily, monthly and annual means. One pass per month first stores, for daytime
' hours, the ratio of Gh (or Gkh) to I0(dofy)*sinhs*sunpart. It then fills the night hours by
' linear interpolation between neighbouring days' edge values and copies all 24 hours into the
' year-long ktx and kty. A second pass combines ktx with ta, td, bew, Gh and ff to derive surface
' temperature, the ird, iru and irv fluxes, net balance, sky temperature, emissivity and
' precipitable water. Throughout, -999 marks a missing value and is propagated instead of being
' averaged.
Imports mnd_70.globaldefinitions

Partial Module mngen
#Region "Generating of longwave radiation terms"
    ''' <summary>
    ''' Calculates long wave sky and surface radiation from precipitable water
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LWaveGenDRY()
        ' e and epsilong are scratch values. They first hold interpolation endpoints from skyep2,
        ' and later e holds a partial longwave term.
        Dim epsilong, e, k1, k2, k3, k4, k5, k6, sr0rad, fs As Single
        Dim dayz, h1, t1, dz As Short
        Dim irday As Short
        Dim sh() As Short
        Dim sr() As Short
        Dim skyeps(,) As Single
        Dim skyep2(,) As Single

        ' Rows 1..31 hold the days of the month. Row 0 and row t1+1 are padding copies of the
        ' first and last day, so the night interpolation can always look one day back and one day
        ' ahead.
        ReDim sh(32)
        ReDim sr(32)
        ReDim skyeps(32, 23)
        ReDim skyep2(32, 23)

        ' Slot 12 of each monthly array collects the annual value. It must start at zero because
        ' each valid month adds to it below.
        rbilmon(12) = 0
        irdmon(12) = 0
        irvmon(12) = 0
        irumon(12) = 0
        tsi(12) = 0
        tskymon(12) = 0
        precwmon(12) = 0

        ' Calc of prec. water and IRD
        dz = 0
        Do
            dayz = dz
            t1 = DaysPerMonth(dz)
            For dofm = 0 To t1 - 1
                ' dofy, built from dofm plus the tnr offset, indexes every year-long hourly array
                ' used here.
                dofy = dofm + tnr(dz + 1, sy(dz + 1))
                h1 = 0

                ' Declination and Sonnenwinkel are called before hs and sinhs are read, so those
                ' values belong to this day and hour.
                Call Declination(dofy)

                For hi = 0 To 23
                    Call Sonnenwinkel(hi, True)
                    ' And binds tighter than Or, so an hour counts when hs > 0.0873, or when
                    ' latitude > 60 and hs > 0.01.
                    If (hs > 0.0873 Or latitude > 60 And hs > 0.01) Then
                        h1 = h1 + 1
                        If Gh(dofy, hi) <> -999 Then
                            If SHF Then
                                ' With SHF set, skyeps uses Gkh, while skyep2 always uses Gh.
                                skyeps(dofm + 1, hi) = Gkh(dofy, hi) / (I0(dofy) * sinhs * sunpart)
                            Else
                                skyeps(dofm + 1, hi) = Gh(dofy, hi) / (I0(dofy) * sinhs * sunpart)
                            End If
                            skyep2(dofm + 1, hi) = Gh(dofy, hi) / (I0(dofy) * sinhs * sunpart)
                        Else
                            skyeps(dofm + 1, hi) = -999
                            skyep2(dofm + 1, hi) = -999
                        End If
                        ' After the hour loop, sh holds the day's first qualifying hour and sr the
                        ' last. A day with none keeps whatever those rows held before.
                        If (h1 = 1) Then sh(dofm + 1) = hi
                        sr(dofm + 1) = hi
                    End If
                Next
            Next
            ' Row 0 receives day 1's first daytime value in column sr(1), and row t1+1 receives
            ' day t1's value in column sh(t1). The first and last days therefore interpolate
            ' toward their own edge value and stay flat across that night gap.
            sr(0) = sr(1)
            sh(t1 + 1) = sh(t1)
            skyeps(0, sr(0)) = skyeps(1, sh(1))
            skyeps(t1 + 1, sh(t1 + 1)) = skyeps(t1, sh(t1))
            skyep2(0, sr(0)) = skyep2(1, sh(1))
            skyep2(t1 + 1, sh(t1 + 1)) = skyep2(t1, sh(t1))

            For dofm = 0 To t1 - 1
                dofy = dofm + tnr(dz + 1, sy(dz + 1))

                skyeps(0, sr(0)) = skyeps(1, sh(1))
                skyeps(t1 + 1, sh(t1 + 1)) = skyeps(t1, sh(t1))
                skyep2(0, sr(0)) = skyep2(1, sh(1))
                skyep2(t1 + 1, sh(t1 + 1)) = skyep2(t1, sh(t1))

                ' k1/k5 are today's first daytime values, k2/k6 today's last, k3/epsilong the
                ' previous day's last, and k4/e the next day's first. The row indices dofm+1±1
                ' select the neighbouring days.
                k1 = skyeps(dofm + 1, sh(dofm + 1))
                k2 = skyeps(dofm + 1, sr(dofm + 1))
                k3 = skyeps(dofm - 1 + 1, sr(dofm - 1 + 1))
                k4 = skyeps(dofm + 1 + 1, sh(dofm + 1 + 1))
                k5 = skyep2(dofm + 1, sh(dofm + 1))
                k6 = skyep2(dofm + 1, sr(dofm + 1))
                e = skyep2(dofm + 1 + 1, sh(dofm + 1 + 1))
                epsilong = skyep2(dofm - 1 + 1, sr(dofm - 1 + 1))

                For hi = 0 To 23
                    ' Hours before the first daytime hour run linearly from the previous day's
                    ' last value to today's first. Example: previous sr = 18, today's sh = 6 and
                    ' hi = 2 give weight (24-18+2)/(24-18+6) = 8/12, so the result is k3 +
                    ' 0.667*(k1-k3).
                    If (hi < sh(dofm + 1)) Then
                        If (k1 = -999 Or k3 = -999) Then
                            skyeps(dofm + 1, hi) = -999
                            skyep2(dofm + 1, hi) = -999
                        Else
                            skyeps(dofm + 1, hi) = System.Math.Round((k1 - k3) * ((24 - sr(dofm - 1 + 1) + hi) / (24 - sr(dofm - 1 + 1) + sh(dofm + 1))) + k3, 3)
                            skyep2(dofm + 1, hi) = System.Math.Round((k5 - epsilong) * ((24 - sr(dofm - 1 + 1) + hi) / (24 - sr(dofm - 1 + 1) + sh(dofm + 1))) + epsilong, 3)
                        End If
                    End If

                    ' Hours after the last daytime hour run from today's last value toward the
                    ' next day's first. For example, sr = 18, next sh = 6 and hi = 21 give weight
                    ' 3/12. A -999 at either endpoint marks the whole gap as missing.
                    If (hi > sr(dofm + 1)) Then
                        If (k4 = -999 Or k2 = -999) Then
                            skyeps(dofm + 1, hi) = -999
                            skyep2(dofm + 1, hi) = -999
                        Else
                            skyeps(dofm + 1, hi) = System.Math.Round((k4 - k2) * ((hi - sr(dofm + 1)) / (24 - sr(dofm + 1) + sh(dofm + 1 + 1))) + k2, 3)
                            skyep2(dofm + 1, hi) = System.Math.Round((e - k6) * ((hi - sr(dofm + 1)) / (24 - sr(dofm + 1) + sh(dofm + 1 + 1))) + k6, 3)
                        End If
                    End If

                    ' Daytime hours keep their computed ratios. The second pass reads ktx, so it
                    ' depends on this copy.
                    ktx(dofy, hi) = skyeps(dofm + 1, hi)
                    kty(dofy, hi) = skyep2(dofm + 1, hi)
                Next
            Next

            tsi(dz) = 0
            tskymon(dz) = 0
            irumon(dz) = 0
            irdmon(dz) = 0
            irvmon(dz) = 0
            rbilmon(dz) = 0
            precwmon(dz) = 0
            ' irday counts valid hours over the whole month, and h1 counts them for one day.
            irday = 0

            For dofm = 0 To t1 - 1
                dofy = dofm + tnr(dz + 1, sy(dz + 1))
                irudy(dofy) = 0
                irddy(dofy) = 0
                irvdy(dofy) = 0
                rbildy(dofy) = 0
                h1 = 0
                precwday(dofy) = 0

                For hi = 0 To 23
                    If ta(dofy, hi) <> -999 Then
                        ' An hour is used only when every input is present. Because ktx must not
                        ' be -999, night hours next to a missing daytime ratio are dropped too.
                        If Gh(dofy, hi) <> -999 And bew(dofy, hi) > -1 And td(dofy, hi) > -100 And
                           ktx(dofy, hi) > -999 Then
                            ' This is blackbody emission at ta converted to kelvin, using 5.67e-8
                            ' as the constant. It feeds the scratch term e below.
                            sr0rad = 0.0000000567 * (ta(dofy, hi) + 273.15) ^ 4
                            ' Surface temperature is ta plus an offset damped exponentially by ff.
                            ' With Gh > 0 the offset grows with absorbed Gh*(1-rhody); otherwise
                            ' it is a cubic in bew.
                            If Gh(dofy, hi) > 0 Then
                                tsurf(dofy, hi) = ta(dofy, hi) + (0.015 * (1 - rhody(dofy)) * Gh(dofy, hi) - 0.7) *
                                                  System.Math.Exp(-0.09 * ff(dofy, hi))
                            Else
                                tsurf(dofy, hi) = ta(dofy, hi) + (0.0006 * bew(dofy, hi) ^ 3 - 0.037 * bew(dofy, hi) ^ 2 +
                                                  0.376 * bew(dofy, hi) - 4.7) * System.Math.Exp(-0.218 * ff(dofy, hi))
                            End If

                            ' Surface temperature is zero wehn snow surface
                            If calc_snow_flag Then
                                ' With snow modelling on, a positive snta caps tsurf at 0. Without
                                ' it, tti(dz) below -3 for the month does the same.
                                If snta(dofy, hi) > 0 Then
                                    If tsurf(dofy, hi) > 0 Then tsurf(dofy, hi) = 0
                                End If
                            Else
                                If tti(dz) < -3 Then
                                    If tsurf(dofy, hi) > 0 Then tsurf(dofy, hi) = 0
                                End If
                            End If

                            iru(dofy, hi) = 0.0000000567 * (tsurf(dofy, hi) + 273.15) ^ 4 ' Langwellige Abstrahlung vom Boden
                            ' ird, irv and ehx are computed only when the stored value is
                            ' negative, so values filled in beforehand are kept. Here ird comes
                            ' from an effective temperature raised to the fourth power, and a
                            ' larger ktx lowers it.
                            If ird(dofy, hi) < 0 Then
                                fs = ep(td(dofy, hi))
                                ird(dofy, hi) = 0.0000000567 * (94 + 12.6 * System.Math.Log((100 * fs)) - 13 * ktx(dofy, hi) + 0.341 *
                                                (ta(dofy, hi) + 273.15)) ^ 4
                            End If

                            ' Net balance adds the absorbed shortwave Gh*(1-rhody) to incoming
                            ' minus outgoing longwave.
                            rbil(dofy, hi) = ird(dofy, hi) - iru(dofy, hi) + Gh(dofy, hi) * (1 - rhody(dofy)) ' RBILO

                            ' e is reused here as half of ird plus a bew-weighted fraction of
                            ' sr0rad. It feeds irv, which also takes half of iru.
                            e = ird(dofy, hi) * 0.5 +
                                0.031 * (1 - bew(dofy, hi) / 8 * (0.7067 + 0.00822 * ta(dofy, hi))) * sr0rad

                            ' This inverts the fourth-power law to turn ird into a temperature.
                            ' For example, ird = 300 gives about 269.7 K, which is about -3.4 °C.
                            tsky(dofy, hi) = (ird(dofy, hi) / 0.0000000567) ^ 0.25 - 273.15

                            If irv(dofy, hi) < 0 Then irv(dofy, hi) = e + 0.5 * iru(dofy, hi)

                            ' With c = bew/8, the emissivity blends the cloud term 0.84*c with a
                            ' td-dependent clear part. For example, bew = 0 and td = 10 give 0.8.
                            If ehx(dofy, hi) < 0 Then
                                ' Effective Emissivity of Clouds EPSILON
                                ehx(dofy, hi) = (1 - 0.84 * bew(dofy, hi) / 8) * (0.75 + 0.005 * td(dofy, hi)) +
                                                0.84 * bew(dofy, hi) / 8
                            End If

                            ' Niederschlagbares Wasser (mm) PRECW
                            precw(dofy, hi) = 10 * System.Math.Exp(-0.075 + 0.07 * td(dofy, hi))
                            ' precw grows exponentially with td: td = 10 gives 10*exp(0.625),
                            ' about 18.7 mm. It and the fluxes are summed into both day and month
                            ' totals.
                            precwday(dofy) += precw(dofy, hi)
                            precwmon(dz) += precw(dofy, hi)

                            irdmon(dz) += ird(dofy, hi)
                            irumon(dz) += iru(dofy, hi)
                            irvmon(dz) += irv(dofy, hi)
                            rbilmon(dz) += rbil(dofy, hi)

                            tsi(dz) += tsurf(dofy, hi)

                            irday = irday + 1
                            irddy(dofy) += ird(dofy, hi)
                            irudy(dofy) += iru(dofy, hi)
                            irvdy(dofy) += irv(dofy, hi)
                            rbildy(dofy) += rbil(dofy, hi)
                            tskymon(dz) += tsky(dofy, hi)
                            h1 += 1

                        Else
                            ' Rejected hours set the main outputs to -999 so the averages and
                            ' later readers can skip them.
                            ird(dofy, hi) = -999
                            irv(dofy, hi) = -999
                            iru(dofy, hi) = -999
                            rbil(dofy, hi) = -999
                            tsurf(dofy, hi) = -999
                            precw(dofy, hi) = -999
                        End If
                    Else
                        ird(dofy, hi) = -999
                        irv(dofy, hi) = -999
                        iru(dofy, hi) = -999
                        rbil(dofy, hi) = -999
                        tsurf(dofy, hi) = -999
                        precw(dofy, hi) = -999
                    End If
                Next
                ' A daily mean needs at least 19 valid hours; otherwise the day is marked -999.
                ' tsky and tsurf are summed only per month, not per day.
                If (h1 > 18) Then
                    irddy(dofy) = irddy(dofy) / h1
                    irudy(dofy) = irudy(dofy) / h1
                    irvdy(dofy) = irvdy(dofy) / h1
                    rbildy(dofy) = rbildy(dofy) / h1
                    precwday(dofy) = precwday(dofy) / h1
                Else
                    irddy(dofy) = -999
                    irudy(dofy) = -999
                    irvdy(dofy) = -999
                    rbildy(dofy) = -999
                    precwday(dofy) = -999
                End If
            Next

            ' A monthly mean needs more than 18 valid hours per day on average, for example over
            ' 540 hours in a 30-day month. Its divisor is all valid hours of the month, not the
            ' number of daily means.
            If (irday > t1 * 18) Then
                irdmon(dz) = irdmon(dz) / irday
                irumon(dz) = irumon(dz) / irday
                irvmon(dz) = irvmon(dz) / irday
                rbilmon(dz) = rbilmon(dz) / irday
                tskymon(dz) = tskymon(dz) / irday
                tsi(dz) = tsi(dz) / irday
                precwmon(dz) = precwmon(dz) / irday

                ' Slot 12 sums the monthly means. These checks keep a -999 set by an earlier
                ' failed month from being overwritten.
                If Not irdmon(12) = -999 Then irdmon(12) = irdmon(12) + irdmon(dz)
                If Not irvmon(12) = -999 Then irvmon(12) = irvmon(12) + irvmon(dz)

                If Not irumon(12) = -999 Then irumon(12) = irumon(12) + irumon(dz)

                If Not rbilmon(12) = -999 Then rbilmon(12) = rbilmon(12) + rbilmon(dz)
                If Not tskymon(12) = -999 Then tskymon(12) += tskymon(dz)
                If Not tsi(12) = -999 Then tsi(12) += tsi(dz)
                If Not precwmon(12) = -999 Then precwmon(12) += precwmon(dz)
            Else
                irdmon(dz) = -999
                irvmon(dz) = -999
                irumon(dz) = -999
                rbilmon(dz) = -999
                tsi(dz) = -999
                tskymon(dz) = -999
                precwmon(dz) = -999

                ' A single invalid month invalidates every annual value for the rest of the year.
                irumon(12) = -999
                irvmon(12) = -999
                irdmon(12) = -999
                rbilmon(12) = -999
                tsi(12) = -999
                tskymon(12) = -999
                precwmon(12) = -999
            End If
            dz = dz + 1
        Loop Until dz = 12

        ' The annual value is the plain mean of the twelve monthly means, whatever the length of
        ' each month.
        if not tsi(12) = -999 then tsi(12) = tsi(12)/12
        if not irdmon(12) = -999 then  irdmon(12) = irdmon(12)/12
        if not irvmon(12) = -999 then  irvmon(12) = irvmon(12)/12
        if not irumon(12) = -999 then  irumon(12) = irumon(12)/12
        if not rbilmon(12) = -999 then  rbilmon(12) = rbilmon(12)/12
        if not tskymon(12) = -999 then  tskymon(12) = tskymon(12)/12
        if not precwmon(12) = -999 then  precwmon(12) = precwmon(12)/12
    End Sub
#End Region

End Module
