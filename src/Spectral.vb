' Computes hourly, daily, monthly and annual UV irradiance for one site in three stages. UVA_c and
' UVB_c build clear-sky global and diffuse values for UVA, UVB and the "e" series from
' daily-interpolated turbidity, water vapour and ozone. UV_allsky then scales these clear-sky
' values with measured global and diffuse irradiance. Tilt_UVallsky and Tilt_UVbllsky project the
' all-sky values onto a tilted plane. Every routine shares the loop variables m, dofy, hi and dpm
' and the sun geometry set by Declination/Sonnenwinkel or SetDay/SetHour, so those calls must run
' before each hour is computed. Missing values are marked -999, and averages need minimum counts
' of valid days and months.
Imports System
Imports Microsoft.VisualBasic
Imports System.Math
Imports mnd_70.spectral
Imports mnd_70.Turbidity
Imports mnd_70.Sonne
Imports mnd_70.globaldefinitions

Module spectral

#Region " Variables"
    ''' <summary>
    ''' Month index 0 to 11, used as the loop counter by every routine here; because it is module
    ''' level, calling one routine from inside another's month loop would overwrite it.
    ''' </summary>
    Private m As Int16
    ''' <summary>
    ''' Daily turbidity coefficient from BeX, set once per day and read by every hourly formula of
    ''' that day.
    ''' </summary>
    Private beta As Single
    ''' <summary>
    ''' Fixed at 1 and used as the water-vapour value of the reference curve that is blended when ba
    ''' is below 1.
    ''' </summary>
    Private wvt As Single
    ''' <summary>
    ''' Fraction of clear-sky UVA that is diffuse, kept within 0 to 1 before it multiplies the
    ''' global value.
    ''' </summary>
    Private percdcuva As Single
    ''' <summary>
    ''' Upper bounds of the eight sky-clearness bins searched by Tilt_UVA and Tilt_UVB; filled in
    ''' ascending order by InitTilt.
    ''' </summary>
    Private Epsilons(7) As Single
    ''' <summary>
    ''' Per-bin coefficients of the two brightening factors: row 0 is the constant, row 1 multiplies
    ''' ds and row 2 multiplies Zs; column ig matches bin ig of Epsilons.
    ''' </summary>
    Private F1(2, 7), F2(2, 7) As Single
    ''' <summary>
    ''' Hourly tilted diffuse UVA by day (0 to 365) and hour (0 to 23), and the daily mean of tilted
    ''' diffuse UVA.
    ''' </summary>
    Private duvi(365, 23), Duvid(365) As Single

#End Region

#Region " UVA clear sky modelling "
    ''' <summary>
    ''' Computes clear-sky global and diffuse UVA for every hour of the year. The 24 hourly values,
    ''' night hours included as zeros, are averaged into a daily mean. Daily means are averaged over
    ''' dpm into monthly means, and the twelve monthly means go into index 12 with equal weight.
    ''' </summary>
    Sub UVA_c()
        Dim UVa As Single
        Dim i, tlMonth, iii, j, wvMonth, wvNext, k, tlPrev, wvPrev, tlNext As Single
        Dim muair, rayoptdcorr, rayoptdcorrm, zweig, hshp As Single
        Dim ba As Single
        Dim wv_alpha As Single
        Dim tlDay, bn, lmuair, F, G, fg, eg, dayang As Single
        ' Pressure factor for the air mass: 1 at Altitude 0, about 0.89 at 1000 (exp(-0.1185)).
        muair = Exp(-Altitude / 8435.5)
        gcuvam(12) = 0 : dcuvam(12) = 0
        wv_alpha = wv_scs(datadir, 12, latitude, longitude, Altitude)
        For m = 0 To 11
            gcuvam(m) = 0 : dcuvam(m) = 0
            ' tli and wvdbi hold twelve monthly values; the previous and next months wrap around,
            ' so January borrows from December and December from January.
            tlMonth = tli(m) : wvMonth = wvdbi(m)
            If m > 0 Then
                tlPrev = tli(m - 1) : wvPrev = wvdbi(m - 1)
            Else
                tlPrev = tli(11) : wvPrev = wvdbi(11)
            End If
            If m < 11 Then
                tlNext = tli(m + 1) : wvNext = wvdbi(m + 1)
            Else
                tlNext = tli(0) : wvNext = wvdbi(0)
            End If
            dpm = DaysPerMonth(m)
            For dofm = 0 To dpm - 1
                ' tnr indexed with m + 1 gives the day-of-year offset at which month m starts,
                ' with sy selecting the row, so dofy runs across the whole year.
                dofy = dofm + tnr(m + 1, sy(m + 1))
                gcuvad(dofy) = 0 : dcuvad(dofy) = 0
                If dofm >= 15 Then
                    ' Linear interpolation between mid-month values: day 15 takes the month value
                    ' exactly, earlier days lean towards the previous month and later days towards
                    ' the next. For example, dofm = 0 after a 30-day month gives
                    ' tlMonth - 15/30*(tlMonth - tlPrev), the midpoint of the two months. tnr must
                    ' hold an entry for index m + 2, up to 13.
                    tlDay = (dofm - 15) / (tnr(m + 2, sy(m + 2)) - tnr(m + 1, sy(m + 1))) * (tlNext - tlMonth) + tlMonth
                    ba = (dofm - 15) / (tnr(m + 2, sy(m + 2)) - tnr(m + 1, sy(m + 1))) * (wvNext - wvMonth) + wvMonth
                Else
                    tlDay = (dofm - 15) / (tnr(m + 1, sy(m + 1)) - tnr(m, sy(m))) * (tlMonth - tlPrev) + tlMonth
                    ba = (dofm - 15) / (tnr(m + 1, sy(m + 1)) - tnr(m, sy(m))) * (wvMonth - wvPrev) + wvMonth
                End If
                ' ba is scaled by 10 before BeX and the G branch, so the ba >= 1 test below
                ' corresponds to an interpolated value of 0.1.
                ba = ba * 10
                beta = BeX(tlDay, ba)
                ' Sets the declination that Sonnenwinkel reads, so it must run before the hour
                ' loop of each day.
                Declination(dofy)
                ' Day angle in radians, for example dofy = 0 gives 2π/365.25 ≈ 0.0172.
                dayang = (dofy + 1) * TWOPI / 365.25

                For hi = 0 To 23
                    ' Sets hs and the other sun-position values for hour hi; hs is compared in
                    ' radians and converted with RDTODG where degrees are needed.
                    Sonnenwinkel(hi, True)
                    ' Hours with elevation up to 0.01 rad are treated as night and give zero
                    ' irradiance.
                    If hs > 0.01 Then
                        ' Refraction-corrected elevation; at hs = 0 it adds 0.061359 × 0.1594 ≈
                        ' 0.0098 rad.
                        rayoptdcorr = hs + 0.061359 * (0.1594 + 1.123 * hs + 0.065656 * hs ^ 2) / (1 + 28.9344 * hs + 277.3971 * hs ^ 2)
                        ' Air mass times the pressure factor; at 90° elevation the correction term
                        ' is about 0.0003, so the air mass is close to 1 and zweig ≈ muair. The
                        ' value carried forward in rayoptdcorrm is this pressure-corrected air
                        ' mass.
                        zweig = muair / (Sin(rayoptdcorr) + 0.50572 * (RDTODG * rayoptdcorr + 6.07995) ^ (-1.6364))
                        rayoptdcorrm = 1 / (Sin(rayoptdcorr) + 0.50572 * (RDTODG * rayoptdcorr + 6.07995) ^ (-1.6364))
                        rayoptdcorrm = zweig
                        ' The eccentricity factor 1 + 0.03344 cos(dayang − 0.048869) lies between
                        ' 0.96656 and 1.03344; it is divided out here and multiplied back in when
                        ' gcuva is formed.
                        bn = (Gcs(dofy, hi) / (1 + 0.03344 * Cos(dayang - 0.048869)))
                        ' Base-10 logarithm of the air mass: 0 at air mass 1, 0.301 at air mass 2.
                        lmuair = Log(rayoptdcorrm) / Log(10)
                        F = (1.4204 * beta ^ 2 - 0.8327 * beta - 0.059) * lmuair ^ 2 + _
                        (1.6438 * beta ^ 2 - 1.1201 * beta - 0.1677) * lmuair + (-0.5685 * beta ^ 2 - 0.0831 * beta + 0.9325)
                        ' For ba from 0 to 1, the else branch blends the curve evaluated at wvt =
                        ' 1 linearly towards 1, so G stays continuous at ba = 1.
                        If ba >= 1 Then
                            G = (0.0019 * ba - 0.0292 * ba - 0.1213 + 0.2234 * beta ^ 2 - 0.1843 * beta + 0.0279) * _
                            lmuair + (0.00136 * ba ^ 2 - 0.02615 * ba + 0.9249 - 0.095 * beta ^ 2 + 0.0016 * beta + 0.0035)
                        Else
                            wvt = 1
                            ' Below ba = 1 the value computed at wvt = 1 blends linearly towards
                            ' 1, so G = 1 at ba = 0.
                            G = ba * ((0.0019 * wvt - 0.0292 * wvt - 0.1213 + 0.2234 * beta ^ 2 - 0.1843 * beta + 0.0279) * _
                            lmuair + (0.00136 * wvt ^ 2 - 0.02615 * wvt + 0.9249 - 0.095 * beta ^ 2 + 0.0016 * beta + 0.0035)) + (1 - ba)
                        End If
                        fg = bn / G
                        ' Cubic in log air mass whose coefficients are quadratic in beta; it is
                        ' floored at zero so gcuva cannot turn negative.
                        eg = -0.1063 * beta ^ 2 - 0.0052 * beta + 0.0529 + (0.4188 * beta ^ 2 - 0.1048 * beta - 0.0383) * lmuair + _
                        (-0.5725 * beta ^ 2 + 0.24 * beta + 0.0083) * lmuair ^ 2 + (0.225 * beta ^ 2 - 0.153 * beta + 0.0069) * lmuair ^ 3
                        If eg < 0 Then eg = 0
                        gcuva(dofy, hi) = fg * eg * (1 + 0.03344 * Cos(dayang - 0.048869))
                        ' Diffuse share of clear-sky UVA, a cubic in log air mass, clamped to 0 to
                        ' 1 on the next lines.
                        percdcuva = (-6.91 * beta ^ 2 + 7.324 * beta - 1.1277) * lmuair ^ 3 + (17.583 * beta ^ 2 - 15.283 * beta + _
                        1.702) * lmuair ^ 2 + (-8.5013 * beta ^ 2 + 6.1183 * beta + 0.1009) * lmuair + (-2.4475 * beta ^ 2 + 2.001 * beta + 0.304)
                        If percdcuva > 1 Then percdcuva = 1
                        If percdcuva < 0 Then
                            percdcuva = 0
                        Else
                            percdcuva = percdcuva
                        End If
                        ' At low sun all UVA counts as diffuse; for example beta = 0.1 gives a
                        ' threshold of 5 + 2.5 = 7.5°.
                        If hs * RDTODG <= 5 + 25 * beta Then percdcuva = 1
                        dcuva(dofy, hi) = gcuva(dofy, hi) * percdcuva
                    Else
                        ' Night hours are stored as zeros and still enter the sums, so the daily
                        ' mean is taken over the full 24 hours.
                        gcuva(dofy, hi) = 0 : dcuva(dofy, hi) = 0
                    End If
                    gcuvad(dofy) = gcuvad(dofy) + gcuva(dofy, hi) : dcuvad(dofy) = dcuvad(dofy) + dcuva(dofy, hi)
                Next
                gcuvad(dofy) = gcuvad(dofy) / 24 : dcuvad(dofy) = dcuvad(dofy) / 24
                gcuvam(m) = gcuvam(m) + gcuvad(dofy) : dcuvam(m) = dcuvam(m) + dcuvad(dofy)
            Next
            ' Monthly mean over all days of the month; every day contributes, since the clear-sky
            ' model has no missing days.
            gcuvam(m) = gcuvam(m) / dpm : dcuvam(m) = dcuvam(m) / dpm
            gcuvam(12) = gcuvam(12) + gcuvam(m) : dcuvam(12) = dcuvam(12) + dcuvam(m)
        Next
        gcuvam(12) = gcuvam(12) / 12 : dcuvam(12) = dcuvam(m) / 12


    End Sub
    ''' <summary>
    ''' Computes clear-sky UVB (gcuvb/dcuvb) and the "e" series (gcuve/dcuve) hour by hour, with the
    ''' same day loop, interpolation and averaging as UVA_c. Ozone from O3dbi is also interpolated
    ''' daily and enters both series through the ratio DEB.
    ''' </summary>
    Sub UVB_c()
        Dim UVb As Single
        Dim i, tlMonth, o3Month, j, wvMonth, tlPrev, k, kk, wvPrev, o3Prev As Single
        Dim muair, rayoptdcorr, rayoptdcorrm, zweig, hshp As Single
        Dim ba As Single
        Dim GGCB, GDCB, GBnCB, GDnCB, GBhCB, GDhCB, F, Feb, d, G1, G2, G3, Ebnvis, Ebhvis, Ebgvis, Ednvis, Edhvis, Edgvis As Single
        Dim sinhsp, mr, mrm As Single
        Dim a1bb, a2bb, a3bb As Single
        Dim b1eb, b2eb, b3eb As Single
        Dim a1b, a2b, a3b As Single
        Dim b1e, b2e, b3e As Single
        Dim DEB As Single
        Dim rb0, rb1, rb2 As Single
        Dim BXX, alpha_angstr As Single
        Dim O3M, O3MM As Single
        Dim tlNext, wvNext, o3Next, tlDay As Single
        Dim lmr, fb1, fb2, fb4, fe4, RSEB, PSEB, lbm, dayang As Single
        muair = Exp(-Altitude / 8435.5)
        gcuvbm(12) = 0 : dcuvbm(12) = 0
        gcuvem(12) = 0 : dcuvem(12) = 0
        BXX = wv_scs(datadir, 12, latitude, longitude, Altitude)
        O3MM = O3X(12, latitude, longitude)
        For m = 0 To 11
            gcuvbm(m) = 0 : dcuvbm(m) = 0
            gcuvem(m) = 0 : dcuvem(m) = 0
            ' Ozone follows the same monthly wrap-around and mid-month interpolation as turbidity
            ' and water vapour.
            tlMonth = tli(m) : wvMonth = wvdbi(m) : o3Month = O3dbi(m)
            If m > 0 Then
                tlPrev = tli(m - 1) : wvPrev = wvdbi(m - 1) : o3Prev = O3dbi(m - 1)
            Else
                tlPrev = tli(11) : wvPrev = wvdbi(11) : o3Prev = O3dbi(11)
            End If
            If m < 11 Then
                tlNext = tli(m + 1) : wvNext = wvdbi(m + 1) : o3Next = O3dbi(m + 1)
            Else
                tlNext = tli(0) : wvNext = wvdbi(0) : o3Next = O3dbi(0)
            End If
            dpm = DaysPerMonth(m)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                gcuvbd(dofy) = 0 : dcuvbd(dofy) = 0
                gcuved(dofy) = 0 : dcuved(dofy) = 0
                If dofm >= 15 Then
                    tlDay = (dofm - 15) / (tnr(m + 2, sy(m + 2)) - tnr(m + 1, sy(m + 1))) * (tlNext - tlMonth) + tlMonth
                    ba = (dofm - 15) / (tnr(m + 2, sy(m + 2)) - tnr(m + 1, sy(m + 1))) * (wvNext - wvMonth) + wvMonth
                    O3M = (dofm - 15) / (tnr(m + 2, sy(m + 2)) - tnr(m + 1, sy(m + 1))) * (o3Next - o3Month) + o3Month
                Else
                    tlDay = (dofm - 15) / (tnr(m + 1, sy(m + 1)) - tnr(m, sy(m))) * (tlMonth - tlPrev) + tlMonth
                    ba = (dofm - 15) / (tnr(m + 1, sy(m + 1)) - tnr(m, sy(m))) * (wvMonth - wvPrev) + wvMonth
                    O3M = (dofm - 15) / (tnr(m + 1, sy(m + 1)) - tnr(m, sy(m))) * (o3Month - o3Prev) + o3Month
                End If
                ba = ba * 10
                beta = BeX(tlDay, ba)
                Declination(dofy)
                dayang = (dofy + 1) * TWOPI / 365.25
                For hi = 0 To 23
                    Sonnenwinkel(hi, True)
                    If hs > 0.01 Then
                        rayoptdcorr = hs + 0.061359 * (0.1594 + 1.123 * hs + 0.065656 * hs ^ 2) / (1 + 28.9344 * hs + 277.3971 * hs ^ 2)
                        ' mr is the air mass without the pressure factor, and all UVB and "e"
                        ' formulas below use mr or its logarithm lmr.
                        mr = (1 / ((Math.Sin(rayoptdcorr) + 0.50572 * (RDTODG * rayoptdcorr + 6.07995) ^ (-1.6364))))
                        rayoptdcorrm = muair / ((Math.Sin(rayoptdcorr) + 0.50572 * (RDTODG * rayoptdcorr + 6.07995) ^ (-1.6364)))
                        a1b = Gcs(dofy, hi) * (1 + 0.03344 * Cos(dayang - 0.048869))
                        lmr = Math.Log(mr) / Log(10)
                        ' Same water-vapour blend as in UVA_c: rb1 equals 1 at ba = 0 and joins
                        ' the first branch at ba = 1.
                        If ba >= 1 Then
                            rb1 = (0.0019 * ba - 0.0292 * ba - 0.1213 + 0.2234 * beta ^ 2 - 0.1843 * beta + 0.0279) * _
                           lmr + (0.00136 * ba ^ 2 - 0.02615 * ba + 0.9249 - 0.095 * beta ^ 2 + 0.0016 * beta + 0.0035)
                        Else
                            wvt = 1
                            rb2 = (0.0019 * wvt - 0.0292 * wvt - 0.1213 + 0.2234 * beta ^ 2 - 0.1843 * beta + 0.0279) * _
                            lmr + (0.00136 * wvt ^ 2 - 0.02615 * wvt + 0.9249 - 0.095 * beta ^ 2 + 0.0016 * beta + 0.0035)
                            rb1 = ba * rb2 + (1 - ba)
                        End If
                        fb1 = a1b / rb1
                        RSEB = -0.61 * beta ^ 2 - 0.257 * beta - 2.4677 + (4.545 * beta ^ 2 - 2.0955 * beta - 1.4001) * lmr + _
                        (-8.835 * beta ^ 2 + 6.0345 * beta - 0.1998) * lmr ^ 2 + (3.5287 * beta ^ 2 - 4.2328 * beta + 0.584) * lmr ^ 3
                        ' Ten to the power of a cubic in lmr; with beta = 0 and lmr = 0, RSEB =
                        ' −2.4677 and PSEB ≈ 0.0034.
                        PSEB = 10 ^ RSEB
                        ' rb0 uses separate coefficient sets above and below 15° elevation, each
                        ' quadratic in exp(−mr).
                        If hs * RDTODG > 15 Then
                            rb0 = -0.000025 * beta ^ 2 - 0.00001 * beta + 0.000038 + (0.000812 * beta ^ 2 - 0.000487 * beta + 0.000146) * Math.Exp(-mr) + (-0.002538 * beta ^ 2 - 0.000372 * beta + 0.001379) * Math.Exp(-mr) ^ 2
                        Else
                            rb0 = -0.000013 * beta ^ 2 - 0.000037 * beta + 0.000028 + (-0.000475 * beta ^ 2 + 0.006295 * beta + 0.001479) * Math.Exp(-mr) + (0.213275 * beta ^ 2 - 0.252975 * beta - 0.04088) * Math.Exp(-mr) ^ 2
                        End If
                        ' Inverse of a smoothed sine of elevation; the 0.00692 term keeps it
                        ' finite at sunrise, where sinhs = 0 gives about 12.06, and it is about 1
                        ' with the sun overhead.
                        sinhsp = 1.00346 / Math.Sqrt(sinhs ^ 2 + 0.00692)
                        lbm = Math.Log(sinhsp) / Math.Log(10)
                        ' Ozone normalised so that O3M = 300 gives DEB = 1.
                        DEB = O3M / 300
                        ' At DEB = 1 the coefficients sum to 1.0000, 0.0001 and 0.0001, so fb2 ≈ 1
                        ' at the reference ozone for any elevation.
                        fb2 = 0.3357 * DEB ^ 2 - 1.2984 * DEB + 1.9627 + (1.4198 * DEB ^ 2 - 4.2814 * DEB + 2.8617) * lbm + (-0.2542 * DEB ^ 2 + 1.0208 * DEB - 0.7665) * lbm ^ 2
                        gcuvb(dofy, hi) = fb1 * PSEB * fb2 / (1 + 0.03344 * Cos(dayang - 0.048869))
                        ' At DEB = 1 the coefficients sum to exactly 1, 0 and 0, so a2b = 1
                        ' regardless of sinhsp.
                        a2b = 1.6425 * DEB ^ 2 - 4.8207 * DEB + 4.1782 + (-0.1471 * DEB ^ 2 + 0.4699 * DEB - 0.3228) * sinhsp + (0.0076 * DEB ^ 2 - 0.0262 * DEB + 0.0186) * sinhsp ^ 2
                        gcuve(dofy, hi) = fb1 * rb0 * a2b / (1 + 0.03344 * Cos(dayang - 0.048869))
                        ' Diffuse share of UVB, quadratic in mr itself rather than in its
                        ' logarithm; it is clamped to 0 to 1 and forced to 1 below 9 + 25·beta
                        ' degrees.
                        fb4 = (0.045 * beta ^ 2 - 0.121 * beta - 0.0269) * mr ^ 2 + (-0.24 * beta ^ 2 + 0.2255 * beta + 0.2983) * mr + (-1.9625 * beta ^ 2 + 1.771 * beta + 0.1608)
                        If fb4 > 1 Then fb4 = 1
                        If fb4 < 0 Then
                            fb4 = 0
                        Else
                            fb4 = fb4
                        End If
                        If hs * RDTODG <= 9 + 25 * beta Then fb4 = 1
                        dcuvb(dofy, hi) = gcuvb(dofy, hi) * fb4
                        ' Diffuse share for the "e" series, cubic in lmr; it uses the 5 + 25·beta
                        ' low-sun threshold of the UVA model.
                        fe4 = -1.855 * beta ^ 2 + 1.7415 * beta + 0.4237 + (-9.075 * beta ^ 2 + 4.613 * beta + 0.401) * lmr + (24.304 * beta ^ 2 - 15.442 * beta + 1.1425) * lmr ^ 2 + (-13.42 * beta ^ 2 + 9.1145 * beta + -0.9172) * lmr ^ 3
                        If fe4 > 1 Then fe4 = 1
                        If fe4 < 0 Then
                            fe4 = 0
                        Else
                            fe4 = fe4
                        End If
                        If hs * RDTODG <= 5 + 25 * beta Then fe4 = 1
                        dcuve(dofy, hi) = gcuve(dofy, hi) * fe4
                    Else
                        gcuvb(dofy, hi) = 0 : dcuvb(dofy, hi) = 0
                        gcuve(dofy, hi) = 0 : dcuve(dofy, hi) = 0
                    End If
                    gcuvbd(dofy) = gcuvbd(dofy) + gcuvb(dofy, hi) : dcuvbd(dofy) = dcuvbd(dofy) + dcuvb(dofy, hi)
                    gcuved(dofy) = gcuved(dofy) + gcuve(dofy, hi) : dcuved(dofy) = dcuved(dofy) + dcuve(dofy, hi)
                Next
                gcuvbd(dofy) = gcuvbd(dofy) / 24 : dcuvbd(dofy) = dcuvbd(dofy) / 24
                gcuvbm(m) = gcuvbm(m) + gcuvbd(dofy) : dcuvbm(m) = dcuvbm(m) + dcuvbd(dofy)
                gcuved(dofy) = gcuved(dofy) / 24 : dcuved(dofy) = dcuved(dofy) / 24
                gcuvem(m) = gcuvem(m) + gcuved(dofy) : dcuvem(m) = dcuvem(m) + dcuved(dofy)
            Next
            gcuvbm(m) = gcuvbm(m) / dpm : dcuvbm(m) = dcuvbm(m) / dpm
            gcuvbm(12) = gcuvbm(12) + gcuvbm(m) : dcuvbm(12) = dcuvbm(12) + dcuvbm(m)
            gcuvem(m) = gcuvem(m) / dpm : dcuvem(m) = dcuvem(m) / dpm
            gcuvem(12) = gcuvem(12) + gcuvem(m) : dcuvem(12) = dcuvem(12) + dcuvem(m)
        Next
        gcuvbm(12) = gcuvbm(12) / 12
        dcuvbm(12) = dcuvbm(12) / 12
        gcuvem(12) = gcuvem(12) / 12
        dcuvem(12) = dcuvem(12) / 12
    End Sub

    ''' <summary>
    ''' Turns one hour's horizontal global Ghu and diffuse Dhu into tilted-plane global and diffuse
    ''' values in guvi and duvi at the current dofy and hi. It needs InitTilt to have filled the
    ''' tables and SetDay/SetHour to have set sinhs, Zs, cosHs, Azs and the plane's orientation
    ''' values.
    ''' </summary>
    Public Sub Tilt_UVA(ByVal Ghu, ByVal Dhu)
        Dim F1av, F2av, c, ds As Single
        Dim zks, sks, ks, dhdsi2, zdhs, ch, ge, di, dds, ily, gds, dgd As Single
        Dim i, ii, ig As Int16
        ' An hour with no positive global or diffuse gives zero output; this also keeps Dhu from
        ' being a divisor in ch.
        If Ghu <= 0 Or Dhu <= 0 Then
            guvi(dofy, hi) = 0
            duvi(dofy, hi) = 0
            Exit Sub
        End If
        ' Beam irradiance normal to the sun; when the sun is at or below the horizon the next line
        ' replaces it with 0.
        dhdsi2 = (Ghu - Dhu) / sinhs
        If sinhs <= 0 Then dhdsi2 = 0
        zdhs = sinhs
        c = 1.041 * Zs ^ 3
        ' Clearness ratio: 1 when there is no beam. For example, with beam equal to Dhu and c =
        ' 1.041 (Zs = 1), ch = 3.041/2.041 ≈ 1.49.
        ch = (1 + dhdsi2 / Dhu + c) / (1 + c)
        ' Sky brightness: diffuse from gdif scaled by air mass am and divided by I0 of the day.
        ds = gdif(dofy, hi) * am / I0(dofy)
        ig = 0
        ' Picks the first bin whose upper bound exceeds ch, or bin 7 if none does; ch = 1.49
        ' passes 1.065 and 1.23, stops at 1.5, and gives ig = 2.
        Do While ig < 7 And ch >= Epsilons(ig)
            ig += 1
        Loop
        F1av = F1(0, ig) + F1(1, ig) * ds + F1(2, ig) * Zs
        F2av = F2(0, ig) + F2(1, ig) * ds + F2(2, ig) * Zs
        ' Cosine of the sun's incidence angle on the plane, clamped to 0 to 1 so a sun behind the
        ' plane adds no beam or circumsolar part.
        ks = sinhs * cosflneig + cosHs * sinflneig * Cos(Azs - flazi)
        If ks > 1 Then ks = 1
        If ks < 0 Then ks = 0
        sks = ks
        ' Floors the elevation sine so the ratio sks/zdhs cannot exceed about 11.5 near the
        ' horizon.
        If zdhs < 0.087 Then zdhs = 0.087
        If sinhs <= 0 Then
            ily = 0 : gds = 0 : dgd = Ghu
        Else
            ily = Dhu * F1av * (sks / zdhs) : gds = dhdsi2 * sks : dgd = Ghu
        End If
        ' Diffuse on the plane is the sum of three parts. The first is the sky part, weighted by
        ' rdiso and reduced by the circumsolar share and brightened by F2av times the tilt sine.
        ' The second is the ground part, albedo rhouva times rriso times global. The third is the
        ' circumsolar part ily.
        di = (rdiso * (1 - F1av) + F2av * sinflneig) * Dhu + rhouva(dofy) * rriso * dgd + ily
        ge = gds + di
        guvi(dofy, hi) = ge
        duvi(dofy, hi) = di

    End Sub
    ''' <summary>
    ''' Same computation as Tilt_UVA, using the same albedo rhouva, but writes guvib and duvib; any
    ''' change to one routine has to be made in both.
    ''' </summary>
    Public Sub Tilt_UVB(ByVal Ghu, ByVal Dhu)
        Dim F1av, F2av, c, ds As Single
        Dim zks, sks, ks, dhdsi2, zdhs, ch, ge, di, dds, ily, gds, dgd As Single
        Dim i, ii, ig As Int16
        If Ghu <= 0 Or Dhu <= 0 Then
            guvib(dofy, hi) = 0
            duvib(dofy, hi) = 0
            Exit Sub
        End If
        dhdsi2 = (Ghu - Dhu) / sinhs
        If sinhs <= 0 Then dhdsi2 = 0
        zdhs = sinhs
        c = 1.041 * Zs ^ 3
        ch = (1 + dhdsi2 / Dhu + c) / (1 + c)
        ds = gdif(dofy, hi) * am / I0(dofy)
        ig = 0
        Do While ig < 7 And ch >= Epsilons(ig)
            ig += 1
        Loop
        F1av = F1(0, ig) + F1(1, ig) * ds + F1(2, ig) * Zs
        F2av = F2(0, ig) + F2(1, ig) * ds + F2(2, ig) * Zs
        ks = sinhs * cosflneig + cosHs * sinflneig * Cos(Azs - flazi)
        If ks > 1 Then ks = 1
        If ks < 0 Then ks = 0
        sks = ks
        If zdhs < 0.087 Then zdhs = 0.087
        If sinhs <= 0 Then
            ily = 0 : gds = 0 : dgd = Ghu
        Else
            ily = Dhu * F1av * (sks / zdhs) : gds = dhdsi2 * sks : dgd = Ghu
        End If
        di = (rdiso * (1 - F1av) + F2av * sinflneig) * Dhu + rhouva(dofy) * rriso * dgd + ily
        ge = gds + di
        guvib(dofy, hi) = ge
        duvib(dofy, hi) = di


    End Sub

    ''' <summary>
    ''' Fills the clearness bounds and brightening coefficients used by Tilt_UVA and Tilt_UVB; both
    ''' tilted drivers call it first, so the tables are set before any hour is tilted.
    ''' </summary>
    Public Sub InitTilt()
        Epsilons(0) = 1.065
        Epsilons(1) = 1.23
        Epsilons(2) = 1.5
        Epsilons(3) = 1.95
        Epsilons(4) = 2.8
        Epsilons(5) = 4.5
        Epsilons(6) = 6.2
        ' The last bound is never tested: the bin search stops at ig = 7, so bin 7 takes every ch
        ' from 6.2 upward.
        Epsilons(7) = 10
        F1(0, 0) = -0.008
        F1(0, 1) = 0.13
        F1(0, 2) = 0.33
        F1(0, 3) = 0.568
        F1(0, 4) = 0.873
        F1(0, 5) = 1.132
        F1(0, 6) = 1.06
        F1(0, 7) = 0.678
        F1(1, 0) = 0.588
        F1(1, 1) = 0.683
        F1(1, 2) = 0.487
        F1(1, 3) = 0.187
        F1(1, 4) = -0.392
        F1(1, 5) = -1.237
        F1(1, 6) = -1.6
        F1(1, 7) = -0.327
        F1(2, 0) = -0.062
        F1(2, 1) = -0.151
        F1(2, 2) = -0.221
        F1(2, 3) = -0.295
        F1(2, 4) = -0.362
        F1(2, 5) = -0.412
        F1(2, 6) = -0.359
        F1(2, 7) = -0.25
        F2(0, 0) = -0.06
        F2(0, 1) = -0.019
        F2(0, 2) = 0.055
        F2(0, 3) = 0.109
        F2(0, 4) = 0.226
        F2(0, 5) = 0.288
        F2(0, 6) = 0.264
        F2(0, 7) = 0.156
        F2(1, 0) = 0.072
        F2(1, 1) = 0.066
        F2(1, 2) = -0.064
        F2(1, 3) = -0.152
        F2(1, 4) = -0.462
        F2(1, 5) = -0.823
        F2(1, 6) = -1.127
        F2(1, 7) = -1.377
        F2(2, 0) = -0.022
        F2(2, 1) = -0.029
        F2(2, 2) = -0.026
        F2(2, 3) = -0.014
        F2(2, 4) = 0.001
        F2(2, 5) = 0.056
        F2(2, 6) = 0.131
        F2(2, 7) = 0.251
    End Sub
    ''' <summary>
    ''' Derives all-sky hourly UV for all three series from the clear-sky arrays and the measured
    ''' Gh, dh, Gcs and gdif. UVA_c and UVB_c must have run first. The hourly values are then
    ''' averaged into daily, monthly and annual means, and Guvemm holds the mean daily maximum of
    ''' the clear-sky "e" values.
    ''' </summary>
    Public Sub UV_allsky()
        Dim ds, FBe, FB4 As Single
        Dim ii As Int16
        Dim FB5, m0, m1 As Int16
        ' Daily maximum of clear-sky "e" values over the hours handled, starting at -999.
        Dim maxuvs(365) As Single

        m1 = 0
        Guvam(12) = 0 : duvam(12) = 0 : guvbm(12) = 0 : duvbm(12) = 0 : guvem(12) = 0 : duvem(12) = 0
        Guvemm(12) = 0
        For m = 0 To 11
            Guvam(m) = 0 : duvam(m) = 0
            guvbm(m) = 0 : duvbm(m) = 0 : guvem(m) = 0 : duvem(m) = 0
            Guvemm(m) = 0

            m0 = 0
            dpm = DaysPerMonth(m)
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                maxuvs(dofy) = -999
                ' ghdm(dofy) > 0 marks a day with data, 0 a day that counts as all zero, and a
                ' negative value a missing day.
                If ghdm(dofy) > 0 Then
                    guvad(dofy) = 0 : duvad(dofy) = 0 : guvbd(dofy) = 0 : duvbd(dofy) = 0 : guved(dofy) = 0 : duved(dofy) = 0
                    Declination(dofy)
                    ii = 0
                    For hi = 0 To 23
                        ' ii is incremented on every one of the 24 hours, so the daily sums are
                        ' divided by 24.
                        ii += 1
                        Sonnenwinkel(hi, True)
                        If hs > 0.01 And Gh(dofy, hi) > 0 And dh(dofy, hi) > 0 And Gcs(dofy, hi) > 0 Then

                            ' FBe is 8 times the share of clear-sky beam missing from the
                            ' measurement: a measured beam equal to clear-sky gives 0 and no beam
                            ' gives 8. It is clamped to 0 to 8.
                            FBe = 8 * (1 - (Gh(dofy, hi) - dh(dofy, hi)) / (Gcs(dofy, hi) - gdif(dofy, hi)))
                            If FBe > 8 Then FBe = 8
                            If FBe < 0 Then FBe = 0
                            ' Modifier examples: FBe = 0 gives 1, FBe = 5 gives about 1.09, and
                            ' FBe = 8 gives 1.3444; the result is then kept within 0 to 1.5.
                            If FBe <= 5 Then
                                FB4 = 1 + 0.0539 * FBe - 0.007 * FBe ^ 2
                            Else
                                FB4 = 1.8796 - 0.3045 * FBe + 0.0297 * FBe ^ 2
                            End If
                            If FB4 > 1.5 Then FB4 = 1.5
                            If FB4 < 0 Then FB4 = 0
                            ' All-sky global is the clear-sky value times the measured-to-clear
                            ' global ratio times FB4; for example, a ratio of 0.5 at FBe = 8 gives
                            ' 0.672 of clear-sky.
                            Guva(dofy, hi) = FB4 * (Gh(dofy, hi) / Gcs(dofy, hi)) * gcuva(dofy, hi)
                            guvb(dofy, hi) = FB4 * (Gh(dofy, hi) / Gcs(dofy, hi)) * gcuvb(dofy, hi)
                            guve(dofy, hi) = FB4 * (Gh(dofy, hi) / Gcs(dofy, hi)) * gcuve(dofy, hi)
                            ' Diffuse is global minus the clear-sky direct UV scaled by the
                            ' measured-to-clear beam ratio, the same ratio that defines FBe.
                            duva(dofy, hi) = Guva(dofy, hi) - (Gh(dofy, hi) - dh(dofy, hi)) * (gcuva(dofy, hi) - dcuva(dofy, hi)) / (Gcs(dofy, hi) - gdif(dofy, hi))
                            duvb(dofy, hi) = guvb(dofy, hi) - (Gh(dofy, hi) - dh(dofy, hi)) * (gcuvb(dofy, hi) - dcuvb(dofy, hi)) / (Gcs(dofy, hi) - gdif(dofy, hi))
                            duve(dofy, hi) = guve(dofy, hi) - (Gh(dofy, hi) - dh(dofy, hi)) * (gcuve(dofy, hi) - dcuve(dofy, hi)) / (Gcs(dofy, hi) - gdif(dofy, hi))
                            If gcuve(dofy, hi) > maxuvs(dofy) Then
                                maxuvs(dofy) = gcuve(dofy, hi)

                            End If
                        Else
                            ' Gh below -5 or negative Gcs flags the hour as missing; night and
                            ' other non-positive hours give zeros instead.
                            If Gh(dofy, hi) < -5 Or Gcs(dofy, hi) < 0 Then
                                Guva(dofy, hi) = -999 : duva(dofy, hi) = -999 : guvb(dofy, hi) = -999 : duvb(dofy, hi) = -999
                                guve(dofy, hi) = -999 : duve(dofy, hi) = -999
                            Else
                                Guva(dofy, hi) = 0 : duva(dofy, hi) = 0 : guvb(dofy, hi) = 0 : duvb(dofy, hi) = 0
                                guve(dofy, hi) = 0 : duve(dofy, hi) = 0
                            End If
                        End If
                        guvad(dofy) = guvad(dofy) + Guva(dofy, hi) : duvad(dofy) = duvad(dofy) + duva(dofy, hi)
                        guvbd(dofy) = guvbd(dofy) + guvb(dofy, hi) : duvbd(dofy) = duvbd(dofy) + duvb(dofy, hi)
                        guved(dofy) = guved(dofy) + guve(dofy, hi) : duved(dofy) = duved(dofy) + duve(dofy, hi)
                    Next
                    If ii > 2 Then
                        guvad(dofy) = guvad(dofy) / ii : duvad(dofy) = duvad(dofy) / ii
                        guvbd(dofy) = guvbd(dofy) / ii : duvbd(dofy) = duvbd(dofy) / ii
                        guved(dofy) = guved(dofy) / ii : duved(dofy) = duved(dofy) / ii
                        m0 += 1
                        Guvam(m) = Guvam(m) + guvad(dofy) : duvam(m) = duvam(m) + duvad(dofy)
                        guvbm(m) = guvbm(m) + guvbd(dofy) : duvbm(m) = duvbm(m) + duvbd(dofy)
                        guvem(m) = guvem(m) + guved(dofy) : duvem(m) = duvem(m) + duved(dofy)
                        Guvemm(m) = Guvemm(m) + maxuvs(dofy)
                    Else
                        guvad(dofy) = -999 : duvad(dofy) = -999 : guvbd(dofy) = -999 : duvbd(dofy) = -999
                        guved(dofy) = -999 : duved(dofy) = -999
                    End If
                Else
                    ' A day with ghdm = 0 is stored as zeros and counts towards the month; any
                    ' other non-positive ghdm makes the whole day -999.
                    If ghdm(dofy) = 0 Then
                        guvad(dofy) = 0 : duvad(dofy) = 0 : guvbd(dofy) = 0 : duvbd(dofy) = 0
                        guved(dofy) = 0 : duved(dofy) = 0

                        m0 += 1
                        For hi = 0 To 23
                            Guva(dofy, hi) = 0 : duva(dofy, hi) = 0 : guvb(dofy, hi) = 0 : duvb(dofy, hi) = 0
                            guve(dofy, hi) = 0 : duve(dofy, hi) = 0
                        Next
                    Else
                        guvad(dofy) = -999 : duvad(dofy) = -999 : guvbd(dofy) = -999 : duvbd(dofy) = -999
                        guved(dofy) = -999 : duved(dofy) = -999

                        For hi = 0 To 23
                            Guva(dofy, hi) = -999 : duva(dofy, hi) = -999 : guvb(dofy, hi) = -999 : duvb(dofy, hi) = -999
                            guve(dofy, hi) = -999 : duve(dofy, hi) = -999
                        Next
                    End If
                End If
            Next
            ' A month needs more than 20 counted days and is averaged over those days, not over
            ' dpm; otherwise it is -999.
            If m0 > 20 Then
                Guvam(m) = Guvam(m) / m0 : duvam(m) = duvam(m) / m0
                guvbm(m) = guvbm(m) / m0 : duvbm(m) = duvbm(m) / m0 : guvem(m) = guvem(m) / m0 : duvem(m) = duvem(m) / m0
                Guvemm(m) = Guvemm(m) / m0
                m1 += 1
                Guvam(12) = Guvam(12) + Guvam(m) : duvam(12) = duvam(12) + duvam(m)
                guvbm(12) = guvbm(12) + guvbm(m) : duvbm(12) = duvbm(12) + duvbm(m) : guvem(12) = guvem(12) + guvem(m) : duvem(12) = duvem(12) + duvem(m)
                Guvemm(12) = Guvemm(12) + Guvemm(m)
            Else
                Guvam(m) = -999 : duvam(m) = -999
                guvbm(m) = -999 : duvbm(m) = -999 : guvem(m) = -999 : duvem(m) = -999
                Guvemm(m) = -999
            End If

        Next
        ' The annual value is the unweighted mean of the valid months and needs more than 10 of
        ' them.
        If m1 > 10 Then
            Guvam(12) = Guvam(12) / m1
            duvam(12) = duvam(12) / m1
            guvbm(12) = guvbm(12) / m1
            duvbm(12) = duvbm(12) / m1
            guvem(12) = guvem(12) / m1
            duvem(12) = duvem(12) / m1
            Guvemm(12) = Guvemm(12) / m1
        Else
            Guvam(12) = -999
            duvam(12) = -999
            guvbm(12) = -999
            duvbm(12) = -999
            duvbm(12) = -999
            guvem(12) = -999
            duvem(12) = -999
            Guvemm(12) = -999
        End If

    End Sub
    ''' <summary>
    ''' Projects the all-sky UVA from UV_allsky onto the tilted plane hour by hour through Tilt_UVA.
    ''' The hourly results are averaged into daily, monthly and annual means in Guvid/Duvid and
    ''' Guvim/Duvim. SetAlbedoN, SetDay and SetHour supply the albedo and geometry that Tilt_UVA
    ''' reads, so their order here must be kept.
    ''' </summary>
    Public Sub Tilt_UVallsky()
        Dim sm, m1, m0 As Int16

        InitTilt()
        m1 = 0
        Guvim(12) = 0 : Duvim(12) = 0

        SetAlbedoN()

        For m = 0 To 11
            dpm = DaysPerMonth(m)
            Guvim(m) = 0 : Duvim(m) = 0 : m0 = 0

            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                SetDay(dofy)
                Guvid(dofy) = 0 : Duvid(dofy) = 0 : sm = 0
                For hi = 0 To 23
                    SetHour(hi, True)
                    ' An hour is used when any of the three all-sky series holds a usable value;
                    ' otherwise the tilted hour is -999 and left out of the day.
                    If (Guva(dofy, hi) >= 0 Or guvb(dofy, hi) >= 0 Or guve(dofy, hi) > 0) Then

                        If Guva(dofy, hi) > 0 Or guvb(dofy, hi) > 0 Or guve(dofy, hi) >= 0 Then
                            Tilt_UVA(Guva(dofy, hi), duva(dofy, hi))
                        Else
                            guvi(dofy, hi) = 0 : duvi(dofy, hi) = 0

                        End If
                        ' sm counts every used hour, zero-valued ones included, and the daily mean
                        ' divides by sm.
                        Guvid(dofy) = Guvid(dofy) + guvi(dofy, hi) : Duvid(dofy) = Duvid(dofy) + duvi(dofy, hi) : sm += 1
                    Else
                        guvi(dofy, hi) = -999 : duvi(dofy, hi) = -999
                    End If
                Next
                ' A day needs more than 4 used hours; its mean then enters the month and counts in
                ' m0.
                If sm > 4 Then
                    Guvid(dofy) = Guvid(dofy) / sm : Duvid(dofy) = Duvid(dofy) / sm

                    Guvim(m) = Guvim(m) + Guvid(dofy) : Duvim(m) = Duvim(m) + Duvid(dofy)
                    m0 += 1
                Else
                    Guvid(dofy) = -999 : Duvid(dofy) = -999
                End If

            Next

            ' A month needs more than 25 valid days, a stricter test than in UV_allsky; February
            ' needs at least 26 of its days.
            If m0 > 25 Then
                Guvim(m) = Guvim(m) / m0
                Duvim(m) = Duvim(m) / m0

                Guvim(12) = Guvim(12) + Guvim(m) : Duvim(12) = Duvim(12) + Duvim(m)
                m1 += 1
            Else
                Guvim(m) = -999 : Duvim(m) = -999
            End If
        Next

        ' The annual value is the mean of the valid monthly means and needs more than 10 of them.
        If m1 > 10 Then
            Guvim(12) = Guvim(12) / m1 : Duvim(12) = Duvim(12) / m1
        Else
            Guvim(12) = -999 : Duvim(12) = -999
        End If
    End Sub

    ''' <summary>
    ''' Same driver as Tilt_UVallsky but tilts the all-sky UVB through Tilt_UVB into guvib/duvib,
    ''' with the same hour, day, month and year thresholds. Hours are selected with the same test
    ''' across all three series.
    ''' </summary>
    Public Sub Tilt_UVbllsky()
        Dim sm, m1, m0 As Int16

        InitTilt()
        m1 = 0
        guvibm(12) = 0 : duvibm(12) = 0

        SetAlbedoN()

        For m = 0 To 11
            dpm = DaysPerMonth(m)
            guvibm(m) = 0 : duvibm(m) = 0 : m0 = 0

            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                SetDay(dofy)
                guvibd(dofy) = 0 : duvibd(dofy) = 0 : sm = 0
                For hi = 0 To 23
                    SetHour(hi, True)
                    If (Guva(dofy, hi) >= 0 Or guvb(dofy, hi) >= 0 Or guve(dofy, hi) > 0) Then

                        If Guva(dofy, hi) > 0 Or guvb(dofy, hi) > 0 Or guve(dofy, hi) >= 0 Then
                            Tilt_UVB(guvb(dofy, hi), duvb(dofy, hi))
                        Else
                            guvib(dofy, hi) = 0 : duvib(dofy, hi) = 0

                        End If
                        guvibd(dofy) = guvibd(dofy) + guvib(dofy, hi) : duvibd(dofy) = duvibd(dofy) + duvib(dofy, hi) : sm += 1
                    Else
                        guvib(dofy, hi) = -999 : duvib(dofy, hi) = -999
                    End If
                Next
                If sm > 4 Then
                    guvibd(dofy) = guvibd(dofy) / sm : duvibd(dofy) = duvibd(dofy) / sm
                    guvibm(m) = guvibm(m) + guvibd(dofy) : duvibm(m) = duvibm(m) + duvibd(dofy)
                    m0 += 1
                Else
                    guvibd(dofy) = -999 : duvibd(dofy) = -999
                End If

            Next

            If m0 > 25 Then
                guvibm(m) = guvibm(m) / m0
                duvibm(m) = duvibm(m) / m0

                guvibm(12) = guvibm(12) + guvibm(m) : duvibm(12) = duvibm(12) + duvibm(m)
                m1 += 1
            Else
                guvibm(m) = -999 : duvibm(m) = -999
            End If
        Next

        If m1 > 10 Then
            guvibm(12) = guvibm(12) / m1 : duvibm(12) = duvibm(12) / m1
        Else
            guvibm(12) = -999 : duvibm(12) = -999
        End If
    End Sub

#End Region
End Module
