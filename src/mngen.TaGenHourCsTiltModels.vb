' Generates hourly air temperatures for each day of the year from daily means and irradiation. It
' also splits global irradiance into diffuse and direct parts, and transposes horizontal
' irradiance onto an inclined plane. The routines exchange data through module-level state rather
' than return values. TaGenHourCs fills ta, taminday, tamaxday and the monthly extremes. The tilt
' routines read solar-angle globals such as sinhs, hs and Azs together with dofy and hi, and write
' dirk, gk, the Gkh, Dkh and BMh arrays or the per-minute results. Those globals must therefore
' describe the current hour before a tilt routine runs.
Option Strict Off
Option Explicit On

Imports System.Math
Imports MN8.Shared
Imports RdmTools.LIB
Imports System.Data.SqlClient
Imports PVModelling.MinuteSplitter
Partial Module mngen


    ''' <summary>
    ''' Works in two passes. The first stores a daily minimum and maximum in Ta1 and Ta2. The second
    ''' builds an hourly curve for each day: it falls linearly through the night, rises with the
    ''' day's running irradiance ratio, is tilted toward the daily mean taday and is then clamped.
    ''' Each day starts from the previous day's hour-23 value in ta, so days must be processed in
    ''' year order.
    ''' </summary>
    Public Sub TaGenHourCs()
        Dim th1, th2 As Single
        Dim Tadmax(24), tadaytzs(24), Tadays(31, 24), Ta1(365), Ta2(365) As Single
        Dim TwoDays As Single
        Dim DaysN As Short
        Dim Month, RadLz As Short
        Dim ActTaMin, mtamin, mtamax, ActTaMax, VidTaMin, VidTaMax, VidTaDay As Single 'ActTa.. aktuell aus einem ...
        Dim dofyTaMin, dofyTaMax As Short
        Dim Sm0 As Single
        Dim VMon(13) As Single 'VMon(Pi-1) ... WinkelSonnentag am Monatsersten
        Dim HGH(23), mGHqm(23) As Single
        Dim dtPerGh, DT, TaDayMin, TaDayMax As Single
        Dim VI0, sr, sbp, S2, Erf, S3_maxstd As Single
        Dim S3p, mS3_max, J1 As Short
        Dim Vsrtg, maxdts, T2t4, taaysteig, tadaysbsamax1, T3rsmMax, S3u0, Tdyo1, tbsadaytoy, taabfs, tadaysta As Single
        Dim NF, S3pk, NFL As Short
        Dim a4s, b4s As Single
        Dim vstamin, Vsmint, Vsmaxt As Single

        For RadLz = 0 To 24
            Tadmax(RadLz) = 0
            tadaytzs(RadLz) = 0
        Next

        'nach momentanen Anpassungen ohne PG- Einfluss
        For Month = 0 To 11
            VMon(Month) = tti(Month)
        Next
        VMon(0) = tti(12)
        VMon(12) = tti(1)
        th1 = VMon(1)
        th2 = VMon(1) - 0.5


        ' The daily range scales with the day's irradiation: dtPerGh is the monthly range per unit
        ' of monthly ghi. For example, tddmax 12, tddmin 4 and ghi 100 give 0.08, so a day with
        ' ghdm 150 gets DT 12. A day without irradiation keeps a range of 1.
        For Month = 0 To 11
            DaysN = DaysPerMonth(Month)
            If ghi(Month) > 0 Then
                dtPerGh = (tddmax(Month) - tddmin(Month)) / ghi(Month)
            Else
                dtPerGh = 0
            End If


            ActTaMax = -100
            ActTaMin = 100
            For dofm = 0 To DaysN - 1
                ' dofy is the day of the year: the month's offset from tnr plus the day within the
                ' month.
                dofy = dofm + tnr(Month + 1, sy(Month + 1))

                If ghdm(dofy) > 0 And dtPerGh > 0 Then
                    DT = ghdm(dofy) * dtPerGh
                Else
                    DT = 1
                End If

                TaDayMin = taday(dofy) - DT / 2
                TaDayMax = taday(dofy) + DT / 2

                ' Each bound is clamped separately to the monthly limits thmini and thmaxi, so the
                ' stored range can be narrower than DT.
                If TaDayMin < thmini(Month) Then
                    TaDayMin = thmini(Month)
                End If
                If TaDayMax > thmaxi(Month) Then
                    TaDayMax = thmaxi(Month)
                End If


                ' With lokal 4, a day whose ktdy exceeds 0.4 gets its minimum raised by one degree
                ' before it is stored.
                If lokal = 4 And ktdy(dofy) > 0.4 Then
                    TaDayMin = TaDayMin + 1
                End If
                Ta1(dofy) = TaDayMin
                Ta2(dofy) = TaDayMax
                If Ta2(dofy) > ActTaMax Then
                    ActTaMax = Ta2(dofy)
                    dofyTaMax = dofy

                End If
                If Ta1(dofy) < ActTaMin Then
                    ActTaMin = Ta1(dofy)
                    dofyTaMin = dofy

                End If
            Next
        Next Month


        For Month = 0 To 11

            VidTaDay = 0
            DaysN = DaysPerMonth(Month)
            For dofm = 0 To DaysN - 1
                dofy = dofm + tnr(Month + 1, sy(Month + 1))

                ' Declination is called once per day, ahead of the hourly Sonnenwinkel calls whose
                ' angles are read below.
                Declination(dofy)
                Sm0 = Wss()
                VI0 = I0(dofy)

                S3_maxstd = 0
                sr = 0
                sbp = 0
                S2 = 0
                S3p = 0
                Erf = 0
                mS3_max = 0

                ' Over sunlit hours, HGH holds the running ratio of cumulative Gh to cumulative I0
                ' since sunrise, and S3_maxstd keeps its peak. mS3_max records the first sunlit
                ' hour, and mGHqm is the same running ratio against clear-sky Gcs.
                For RadLz = 0 To 23
                    Sonnenwinkel(RadLz, True)
                    If sinhs > 0 Then

                        S3p = S3p + 1
                        If S3p = 1 Then
                            mS3_max = RadLz
                        End If

                        sr = sr + Gh(dofy, RadLz)
                        sbp = sbp + VI0
                        S2 = S2 + Gcs(dofy, RadLz)
                        If sbp > 0 Then
                            HGH(RadLz) = sr / sbp
                        Else
                            HGH(RadLz) = 0
                        End If
                        If S2 > 0 Then
                            mGHqm(RadLz) = sr / S2
                        Else
                            mGHqm(RadLz) = 0
                        End If
                        If HGH(RadLz) > S3_maxstd Then
                            S3_maxstd = HGH(RadLz)
                        End If
                        J1 = RadLz
                    End If
                    a4s = 1
                    b4s = 1

                    tadaytzs(RadLz) = 0

                Next RadLz

                If J1 > 22 Then
                    J1 = 22
                End If
                ' Without any sunlit hour mS3_max stays 0; raising it to 3 also keeps the
                ' night-slope divisor away from zero.
                If mS3_max < 3 Then
                    mS3_max = 3
                End If
                Vsrtg = 0
                S3p = 0
                DT = Ta2(dofy) - Ta1(dofy)
                TaDayMin = Ta1(dofy)
                TaDayMax = Ta2(dofy)
                maxdts = -100
                NF = 0
                S3pk = 0
                NFL = 0
                For RadLz = 0 To 23
                    Sonnenwinkel(RadLz, True)
                    If RadLz = 0 Then

                        ' The night before sunrise starts from the previous day's hour-23
                        ' temperature, which chains the days together. Day 0 has no previous day,
                        ' so it starts 0.689 degrees per pre-sunrise hour above its minimum (b4s
                        ' is 1).
                        If dofy > 0 Then
                            T2t4 = ta(dofy - 1, 23)
                        Else
                            T2t4 = Ta1(0) + mS3_max * (0.231 + 0.458 * b4s)
                        End If

                        ' The slope reaches TaDayMin exactly at hour mS3_max - 1. For example,
                        ' T2t4 10, TaDayMin 4 and mS3_max 6 give -1 per hour, and hours 0 to 5
                        ' read 9, 8, 7, 6, 5 and 4.
                        taaysteig = (TaDayMin - T2t4) / mS3_max
                    End If

                    If hs < 0 Then

                        If RadLz <= 12 Then
                            tadaytzs(RadLz) = T2t4 + taaysteig * (RadLz + 1)
                        End If
                        ' tadaysbsamax1 keeps the last night value up to hour 13, so it holds the
                        ' temperature just before sunrise that the daytime rise starts from.
                        If RadLz <= 13 Then
                            tadaysbsamax1 = tadaytzs(RadLz)
                        End If

                        If RadLz > 12 Then
                            S3pk = S3pk + 1
                            ' The evening slope taabfs is fixed once, at the first night hour
                            ' after noon, and reused for the remaining hours.
                            If S3pk = 1 Then 'Minimumbereich normieren
                                T3rsmMax = 0.231 + 0.458 * a4s
                                ' The last day of the year has no next day in Ta1, so it takes the Else branch.
                                If dofy < tnr(13, sy(13)) - 1 Then
                                    Tdyo1 = Max(Ta1(dofy), Ta1(dofy + 1))
                                Else
                                    Tdyo1 = TaDayMin
                                End If
                                ' The slope aims at the next day's minimum by its sunrise hour,
                                ' over 24 - RadLz + mS3_max steps. tbsadaytoy is where that slope
                                ' puts hour 23. If that lies below the larger of today's and
                                ' tomorrow's minimum, the slope is redone to land on that value at
                                ' hour 23. For example, 15 degrees at hour 18, a next minimum of 5
                                ' and mS3_max 6 give a slope of -0.909 and hour 23 at 10.45, which
                                ' is kept.
                                If dofy < tnr(13, sy(13)) - 1 Then
                                    taabfs = -(tadaytzs(RadLz - 1) - Ta1(dofy + 1)) / (24 - RadLz + mS3_max)
                                    tbsadaytoy = tadaytzs(RadLz - 1) + taabfs * (23 - RadLz + 1)
                                    If tbsadaytoy < Tdyo1 Then
                                        taabfs = -(tadaytzs(RadLz - 1) - Tdyo1) / (23 - RadLz + 1)
                                    End If
                                Else
                                    ' On the year's last day the night falls at a fixed 0.689 per
                                    ' hour, limited so that hour 23 stays at or above TaDayMin.
                                    taabfs = -(0.231 + 0.458 * a4s)
                                    tbsadaytoy = tadaytzs(RadLz - 1) + taabfs * (23 - RadLz + 1)
                                    If tbsadaytoy < TaDayMin Then
                                        taabfs = -(tadaytzs(RadLz - 1) - TaDayMin) / (23 - RadLz + 1)
                                    End If
                                End If

                            End If
                            tadaytzs(RadLz) = tadaytzs(RadLz - 1) + taabfs
                        End If

                    Else
                        NF = NF + 1
                        If NF = 1 Then
                            ' T3rsmMax scales the running ratio so that the curve reaches TaDayMax
                            ' when HGH peaks at S3_maxstd. After the peak the curve falls 1.7
                            ' times as steeply per unit drop of HGH. For example, a base of 4,
                            ' TaDayMax 14 and S3_maxstd 0.5 give a rise of 20 per unit and a fall
                            ' of 34.
                            If S3_maxstd > 0 Then
                                T3rsmMax = (TaDayMax - tadaysbsamax1) / S3_maxstd
                                S3u0 = 1.7F * T3rsmMax
                            Else
                                T3rsmMax = 0
                                S3u0 = 0
                            End If

                        End If
                        ' NFL is a Short used as a flag: Not 0 is -1, which counts as true, before
                        ' the peak. Once NFL is -1, Not -1 is 0. The peak hour itself still takes
                        ' the rising branch, because NFL is set after it; later hours fall from
                        ' the highest value reached.
                        If Not NFL Then
                            tadaytzs(RadLz) = tadaysbsamax1 + T3rsmMax * HGH(RadLz)
                            If tadaytzs(RadLz) > maxdts Then
                                maxdts = tadaytzs(RadLz)
                            End If
                        Else
                            tadaytzs(RadLz) = maxdts + S3u0 * (HGH(RadLz) - S3_maxstd)
                            If tadaytzs(RadLz) > maxdts Then
                                maxdts = tadaytzs(RadLz)
                            End If
                        End If
                        If HGH(RadLz) = S3_maxstd Then NFL = -1
                        S3p = S3p + 1
                    End If
                    Vsrtg = Vsrtg + tadaytzs(RadLz)
                Next RadLz

                ' The tilt pulls the daily mean toward taday. Hour 0 is unchanged and hour h moves
                ' by tadaysta*h, so the mean moves by 11.5/12 of the gap. For example, a mean of
                ' 12 against taday 10 gives 0.1667 per hour, lowers hour 23 by 3.83 and leaves a
                ' mean near 10.08.
                Vsrtg = Vsrtg / 24
                tadaysta = (Vsrtg - taday(dofy)) / 12
                VidTaDay = Vsrtg - taday(dofy) + VidTaDay
                For RadLz = 0 To 23

                    ta(dofy, RadLz) = tadaytzs(RadLz) - tadaysta * RadLz
                    ' A value more than one degree beyond a monthly limit is set to the limit
                    ' itself; values inside that one-degree margin stay as they are.
                    If ta(dofy, RadLz) < thmini(Month) - 1 Then
                        ta(dofy, RadLz) = thmini(Month)
                    End If
                    If ta(dofy, RadLz) > thmaxi(Month) + 1 Then
                        ta(dofy, RadLz) = thmaxi(Month)
                    End If
                Next RadLz
            Next dofm

            VidTaMax = -50
            VidTaMin = 40
            vstamin = 0
            Vsmint = 0
            Vsmaxt = 0
            For dofm = 0 To DaysN - 1
                dofy = tnr(Month + 1, sy(Month + 1)) + dofm

                mtamin = 60
                mtamax = -80
                For RadLz = 0 To 23

                    If ta(dofy, RadLz) > VidTaMax Then VidTaMax = ta(dofy, RadLz)
                    If ta(dofy, RadLz) < VidTaMin Then VidTaMin = ta(dofy, RadLz)
                    If ta(dofy, RadLz) > mtamax Then mtamax = ta(dofy, RadLz)
                    If ta(dofy, RadLz) < mtamin Then mtamin = ta(dofy, RadLz)
                    vstamin = vstamin + ta(dofy, RadLz)

                Next RadLz
                taminday(dofy) = mtamin
                tamaxday(dofy) = mtamax
                Vsmint = mtamin + Vsmint
                Vsmaxt = mtamax + Vsmaxt
            Next dofm
            ' Dividing by DaysN gives monthly means of the daily minima and maxima gathered above.
            tamindm(Month) = Vsmint / DaysN
            tamaxdm(Month) = Vsmaxt / DaysN


            ' From the second month on, the join with the previous month's last day is smoothed
            ' when its hour 23 and the new day's hour 1 differ by 2 degrees or more. Hours 22 and
            ' 23 of the earlier day and hours 0 and 1 of the later day are placed on a line from
            ' the earlier hour-22 value, stepping by a fifth of the hour-21 to hour-2 difference.
            ' Hour 22 keeps its value.
            If Month > 0 Then
                If Abs(ta(tnr(Month + 1, sy(Month + 1)) - 1, 23) - ta(tnr(Month + 1, sy(Month + 1)) + 1 - 1, 1)) >= 2 Then
                    TwoDays = ta(tnr(Month + 1, sy(Month + 1)) - 1, 21) - ta(tnr(Month + 1, sy(Month + 1)) + 1 - 1, 2)
                    For RadLz = 22 To 23
                        ta(tnr(Month + 1, sy(Month + 1)) - 1, RadLz) = ta(tnr(Month + 1, sy(Month + 1)) - 1, 22) - TwoDays * ((RadLz - 22) / 5)
                    Next
                    For RadLz = 0 To 1
                        ta(tnr(Month + 1, sy(Month + 1)) + 1 - 1, RadLz) = ta(tnr(Month + 1, sy(Month + 1)) - 1, 22) - TwoDays * ((RadLz + 2) / 5)
                    Next

                End If

            End If

            minti(Month) = VidTaMin
            maxti(Month) = VidTaMax

        Next Month

    End Sub

    ''' <summary>
    ''' Estimates direct normal irradiance from three consecutive global samples G and zenith angles
    ''' Z in radians (previous, current, next), with INull as the extraterrestrial value. The
    ''' current clearness index km0(1) and the solar elevation select a diffuse fraction F, and the
    ''' neighbours add a variability correction. The result is G(1)*(1-F)/sin(elevation), floored at
    ''' 0.
    ''' </summary>
    Public Function dirskart(ByVal G3a As Single, _
                             ByVal G3b As Single, _
                             ByVal G3c As Single, _
                             ByVal Z3a As Single, _
                             ByVal Z3b As Single, _
                             ByVal Z3c As Single, _
                             ByVal INull As Single) As Single
        'muss Annahme der cosThetaz≥0.0521791 eingehalten werden. ansonsten -999 an Arraystelle
        Dim km0(2), cosz(2), M(2), I2(2), Zdgas(2), w(2), G(2), Z(2) As Single
        Dim delhz, rkm, wc, bcli, bcl, Gkm, azik, rhl, rm, Lb, delrh, F, azi, A1, x, bb, Fa As Double
        Dim i, [to], di As Short

        G(0) = G3a
        G(1) = G3b
        G(2) = G3c
        Z(0) = Z3a
        Z(1) = Z3b
        Z(2) = Z3c

        ' A current global value under 1, or a sun below the horizon, returns 0 before anything
        ' else is computed.
        If G(1) < 1 Or Z(1) > (pi / 2) Then
            Return 0
        End If

        rkm = Exp(-0.1184 * (globaldefinitions.altitude / 1000))

        i = 0
        [to] = 2

        ' i and [to] narrow the loop so that a neighbour flagged below -990 is never read; its I2
        ' of -999 is the marker the later checks test.
        If G(0) < -990 Or Z(0) < -990 Then
            i = 1
            I2(0) = -999
        End If
        If G(2) < -990 Or Z(2) < -990 Then
            [to] = 1
            I2(2) = -999
        End If

        For di = i To [to]
            cosz(di) = Cos(Z(di)) 'cosz...Cosinus Z ... Zenitwinkel
            If cosz(di) < 0 Then
                I2(di) = -999
            Else
                Zdgas(di) = Z(di) * RDTODG
                ' The cosine is floored at 0.0521791 (about 87 degrees zenith) so the clearness
                ' index stays finite near the horizon. The air mass M is capped at 15.25.
                km0(di) = G(di) / (INull * Max(cosz(di), 0.0521791))
                M(di) = Min(15.25, 1 / (cosz(di) + 0.15 * (93.885 - Zdgas(di)) ^ (-1.253)))

                I2(di) = km0(di) / (1.031 * Exp((-1.4 / (0.9 + 9.4 / (M(di) * rkm)))) + 0.1)
                If I2(di) > 0.82 Then
                    I2(di) = 0.82
                End If
            End If
        Next

        ' For example, a Z(1) of 60 degrees gives delhz 30, wc = 0.83 - 0.56*exp(-1.8), about
        ' 0.737, bcli about 0.700, and bcl = 0.07 + 0.046*60/33, about 0.154.
        delhz = RDTODG * ((pi / 2) - Z(1))  'Elevation Sonne
        wc = 0.83 - 0.56 * Exp(-0.06 * delhz)  'm_a   'wc..kmb Grenze
        bcli = 0.95 * wc
        bcl = 0.07 + 0.046 * (90 - delhz) / (delhz + 3)

        ' Gkm and rhl are half-cosine ramps, 0.5*(1 - cos(pi*t)). They rise from 0 where km0(1) is
        ' 0.22 to 1 where it reaches wc or bcli respectively.
        Gkm = 0.5 * (1 + Sin(pi * (km0(1) - 0.22) / (wc - 0.22) - pi / 2))
        If delhz < 1.4 Then
            bcl = 1
        End If
        azik = 0.81 ^ ((1 / Sin(delhz / RDTODG)) ^ 0.6)
        rhl = 0.5 * (1 + Sin(pi * (km0(1) - 0.22) / (bcli - 0.22) - pi / 2))

        rm = 1 - (1 - bcl) * (0.11 * Sqrt(rhl) + 0.15 * rhl + 0.74 * rhl ^ 2)

        ' Lb is where the hyperbolic branch of F hands over to the last branch. azi evaluates the
        ' hyperbolic branch at Lb, and the last branch gives exactly azi at km0(1) = Lb, so F is
        ' continuous there.
        Lb = (azik + rm * bcli / (1 - bcli)) / (1 + rm * bcli / (1 - bcli))

        For di = 0 To 2
            w(di) = km0(di) / wc
        Next

        ' With both neighbours, delrh is the RMS of the two steps of w. A neighbour that is
        ' missing or has a zenith of 85 degrees or more is dropped, and with both dropped no
        ' correction is added.
        If (I2(0) < -990 Or Zdgas(0) >= 85) And (I2(2) < -990 Or Zdgas(2) >= 85) Then
            delrh = 0
        ElseIf I2(0) < -990 Or Zdgas(0) >= 85 Then
            delrh = Abs(w(2) - w(1))
        ElseIf I2(2) < -990 Or Zdgas(2) >= 85 Then
            delrh = Abs(w(1) - w(0))
        Else
            delrh = Sqrt(((w(1) - w(0)) ^ 2 + (w(2) - w(1)) ^ 2) / 2)
        End If

        ' F is the diffuse fraction. At a clearness of 0.22 or below it is 1, which makes the
        ' returned value 0.
        If km0(1) <= 0.22 Then
            F = 1   'F&F1..Page 504,506
        ElseIf km0(1) <= bcli Then     'km=kh
            F = 1 - (1 - bcl) * (0.11 * Sqrt(Gkm) + 0.15 * Gkm + 0.74 * Gkm ^ 2)
        ElseIf km0(1) <= Lb Then
            F = rm * bcli * (1 - km0(1)) / (km0(1) * (1 - bcli))
        Else
            azi = rm * bcli * (1 - Lb) / (Lb * (1 - bcli))
            F = 1 - Lb * (1 - azi) / km0(1)    'Logarithmische Kurve aus 1
        End If

        ' The correction Fa is 0 at both ends of each interval (x of 0 or 1, bb of 0 or 1), so it
        ' adds no jumps. It lowers F between 0.14 and A1 and raises it above A1, growing with
        ' delrh.
        If delrh <= 0 Then
            F = F
        Else
            A1 = 0.56 - 0.32 * Exp(-0.06 * delhz) 'c_a.. A1..von der Tabelle Figure 7

            x = (km0(1) - 0.14) / (A1 - 0.14)
            bb = (km0(1) - A1) / 0.71
            If km0(1) > 0.14 And km0(1) <= A1 Then
                Fa = -3 * x ^ 2 * (1 - x) * delrh ^ 1.3
            ElseIf km0(1) > A1 And km0(1) <= (A1 + 0.71) Then
                Fa = 3 * bb * (1 - bb) ^ 2 * delrh ^ 0.6
            Else
                Fa = 0
            End If
            F = F + Fa
        End If

        ' For example, G(1) 600, F 0.3 and an elevation of 30 degrees give 600*0.7/0.5 = 840.
        dirskart = (G(1) - G(1) * F) / Sin(delhz * DGTORD)

        If dirskart < 0 Then dirskart = 0

    End Function

    ''' <summary>
    ''' Returns the diffuse part of a global value from a piecewise fit in the clearness index vm =
    ''' GHx/INull, and 0 for non-positive GHx. The pieces meet closely. At 0.22 both the linear
    ''' piece and the quartic give about 0.980. At 0.8 the quartic gives about 0.165, the constant
    ''' used above it.
    ''' </summary>
    Public Function differbs(ByVal GHx As Single _
                             , ByVal INull As Single) As Single
        Dim difm0 As Single
        Dim vm As Single
        If GHx > 0 Then vm = GHx / INull Else vm = 0

        If vm <= 0 Then
            difm0 = 0
        ElseIf vm <= 0.22 Then
            difm0 = GHx * (1 - 0.09 * vm)
        ElseIf vm > 0.22 And vm <= 0.8 Then
            difm0 = GHx * (0.95111 - 0.1604 * vm + 4.388 * vm ^ 2 - 16.638 * vm ^ 3 + 12.336 * vm ^ 4)
        ElseIf vm > 0.8 Then
            difm0 = 0.165 * GHx
        End If

        Return difm0

    End Function

    ''' <summary>
    ''' Uses its own fit. A clearness up to 0.2 yields no diffuse part at all, while just above 0.2
    ''' the quartic gives about 0.992 of GHx. Between 0.2 and 0.9 the result is capped at GHx. Above
    ''' 0.9 the fraction is frozen at its 0.9 value, about 0.365.
    ''' </summary>
    Public Function differbs_min(ByVal GHx As Single _
                                 , ByVal INull As Single) As Single
        Dim difm0 As Single
        Dim vm As Single
        If GHx > 0 Then vm = GHx / INull Else vm = 0

        If vm <= 0 Then
            difm0 = 0
        ElseIf vm <= 0.2 Then
            difm0 = 0
        ElseIf vm > 0.2 And vm <= 0.9 Then
            difm0 = GHx * (1.0369 - 0.8686 * vm + 6.6256 * vm ^ 2 - 19.7542 * vm ^ 3 + 13.9367 * vm ^ 4)
            If difm0 > GHx Then
                difm0 = GHx
            End If
        ElseIf vm > 0.9 Then
            Dim vmax As Single = 0.9
            difm0 = GHx * (1.0369 - 0.8686 * vmax + 6.6256 * vmax ^ 2 - 19.7542 * vmax ^ 3 + 13.9367 * vmax ^ 4)
        End If
        Return difm0

    End Function

    ''' <summary>
    ''' Transposes one hour's horizontal global Gh, diffuse DH and beam onto the inclined plane. It
    ''' writes dirk, gk and the Gkh, Dkh and BMh entries at (dofy, hi). The parameters have no type,
    ''' so under Option Strict Off they are Object and their arithmetic is late bound. Reassigning
    ''' beam changes only the local copy.
    ''' </summary>
    Public Sub tiltgueymard(ByVal Gh, ByVal DH, ByVal beam, ByVal MitHori, ByVal rhox)  'beam..bnt direkte Strahlung auf horizontal
        Dim faktorJ, RrK, omegaS, A1, B1, C1, D1, ffw, a, E1, Ff, Fk, rk, Dk, FW, DiffK As Single

        If Gh <= 0 Or DH <= 0 Then
            dirk = 0
            difk = 0
            gk = 0
            BMh(dofy, hi) = 0
            Gkh(dofy, hi) = 0
            Dkh(dofy, hi) = 0
        Else
            ' CosTheta is the cosine of the incidence angle on the plane. Clamping it at 0 removes
            ' direct light whenever the sun is behind the plane.
            CosTheta = sinhs * cosflneig + cosHs * sinflneig * Cos(Azs - flazi)


            If CosTheta > 1 Then CosTheta = 1
            If CosTheta < 0 Then CosTheta = 0

            ' With the horizon on, the shading factor at mid-hour (hi + 0.5) scales both the
            ' tilted direct part and the beam stored in BMh. Without it, only a sun below the
            ' horizon zeroes dirk.
            If MitHori Then

                faktorJ = horizont.SunShine(hi + 0.5, dofy)
                dirk = beam * CosTheta * faktorJ
                beam = beam * faktorJ
            Else
                If sinhs <= 0 Then
                    dirk = 0
                Else
                    dirk = beam * CosTheta
                End If

            End If


            RrK = rhox * RrIso * Gh


            ' omegaS is hs converted by RDTODG and divided by 100. A1 to D1 and a are polynomials
            ' in it that make E1 the exponential of a cubic in CosTheta plus a tilt term.
            omegaS = hs * 0.01 * RDTODG
            A1 = -0.897 - 3.364 * omegaS + 3.96 * omegaS ^ 2 - 1.909 * omegaS ^ 3
            B1 = 4.448 - 12.962 * omegaS + 34.601 * omegaS ^ 2 - 48.784 * omegaS ^ 3 + 27.511 * omegaS ^ 4
            C1 = -2.77 + 9.164 * omegaS - 18.876 * omegaS ^ 2 + 23.776 * omegaS ^ 3 - 13.014 * omegaS ^ 4
            D1 = 0.312 - 0.217 * omegaS - 0.805 * omegaS ^ 2 + 0.318 * omegaS ^ 3

            ffw = (1 - 0.2249 * sinflneig ^ 2 + 0.1231 * Sin(2 * FlNeigDeg * DGTORD) - 0.0342 * Sin(4 * FlNeigDeg * DGTORD)) / 0.7751
            a = 0.408 - 0.323 * omegaS + 0.384 * omegaS ^ 2 - 0.17 * omegaS ^ 3

            E1 = Exp(A1 + B1 * CosTheta + C1 * CosTheta ^ 2 + D1 * CosTheta ^ 3) + ffw * a

            ' Ff turns the ratio DH/Gh into an overcast weight Fk clamped to 0..1. Ratios up to
            ' about 0.2125 count as fully clear and about 0.970 or more as fully overcast. The two
            ' lines nearly meet at 0.227, giving 0.0966 against 0.0994.
            If DH / Gh <= 0.227 Then
                Ff = 6.6667 * (DH / Gh) - 1.4167    '=Fk..nach Angabe s.96
            Else
                Ff = 1.2121 * (DH / Gh) - 0.1758
            End If

            Fk = Max(Min(Ff, 1), 0)
            rk = 0.5 + Fk
            Dk = 2 * rk / (pi * (3 + 2 * rk))
            ' FW is the overcast weighting, and on a horizontal plane every term after the first
            ' vanishes, leaving FW at 1. DiffK blends E1 and FW by Fk and adds the ground
            ' reflection RrK.
            FW = Cos(FlNeigDeg * DGTORD / 2) ^ 2 + Dk * (sinflneig - FlNeigDeg * DGTORD * cosflneig - pi * Sin(FlNeigDeg * DGTORD / 2) ^ 2)
            DiffK = DH * ((1 - Fk) * E1 + Fk * FW) + RrK
            gk = dirk + DiffK

            Gkh(dofy, hi) = gk   'Ergebnis
            Dkh(dofy, hi) = DiffK
            BMh(dofy, hi) = beam
        End If

    End Sub
    ''' <summary>
    ''' Uses the same inputs, outputs and shading handling as tiltgueymard. The sky diffuse,
    ''' however, rests on the index VG = (Gh - DH)/I0(dofy): that share is projected like beam by
    ''' CosTheta/sinhs, and the rest is spread isotropically by cos²(tilt/2).
    ''' </summary>
    Public Sub tilthay(ByVal Gh As Single, ByVal DH As Single, ByVal beam As Single, ByVal MitHori As Boolean, ByVal rhox As Single)
        Dim RrK, DiffK As Single
        ' beam ... NUTZEN, 2017_09_06 .. beam ist f(ffaHori)
        If Gh <= 0 Or DH <= 0 Then
            dirk = 0
            difk = 0
            gk = 0
            BMh(dofy, hi) = 0
            Gkh(dofy, hi) = 0
            Dkh(dofy, hi) = 0

        Else

            CosTheta = sinhs * cosflneig + cosHs * sinflneig * Cos(Azs - flazi)

            If CosTheta > 1 Then CosTheta = 1
            If CosTheta < 0 Then CosTheta = 0

            If MitHori Then

                Dim VFFSB As Single = horizont.SunShine(hi + 0.5, dofy)
                dirk = beam * CosTheta * VFFSB
                beam = beam * VFFSB
            Else
                If sinhs <= 0 Then
                    dirk = 0
                Else
                    dirk = beam * CosTheta
                End If
            End If


            Dim VG As Single = (Gh - DH) / I0(dofy)
            Dim diff4 As Single = (1 - VG) * Cos(FlNeigDeg * DGTORD / 2) ^ 2
            Dim GamaS As Single = Acos(CosTheta) * RDTODG
            ' On a horizontal plane CosTheta equals sinhs, so diff4 = VG + (1 - VG) = 1 and the
            ' sky diffuse equals DH. The projected share is skipped once the clamped incidence
            ' angle reaches 90 degrees or the sun is down.
            If GamaS < 90 And sinhs > 0 Then
                diff4 = VG * CosTheta / sinhs + diff4
            End If
            RrK = rhox * RrIso * Gh
            DiffK = diff4 * DH + RrK
            gk = dirk + DiffK

            Gkh(dofy, hi) = gk   'Ergebnis
            Dkh(dofy, hi) = DiffK
            BMh(dofy, hi) = beam
        End If

    End Sub
    ''' <summary>
    ''' Per-minute variant that writes gkmin, dkmin and bnmin, using time for the horizon lookup.
    ''' With the horizon on, it first rebuilds the horizontal values ghmin and dhmin from the shaded
    ''' beam. It then bases the tilted ground reflection on ghmin instead of Gh.
    ''' </summary>
    Public Sub tilt_minute(ByVal Gh As Single, ByVal DH As Single, ByVal beam As Single, ByVal MitHori As Boolean, ByVal rhox As Single, ByVal time As Single)
        Dim VFFSB, RrK, DiffK As Single
        ' beam ... NUTZEN, 2017_09_06 .. beam ist f(ffaHori)
        If MitHori Then
            CosTheta = sinhs

            If CosTheta > 1 Then CosTheta = 1
            If CosTheta < 0 Then CosTheta = 0

            VFFSB = horizont.SunShine_min(time, dofy)
            dirk = beam * CosTheta * VFFSB
            beam = beam * VFFSB
            ' beam is already shaded at this point. rriso below is the same member as RrIso,
            ' because Visual Basic ignores case in identifiers; RrIso0 and rdiso0 are separate
            ' members.
            RrK = rhox * RrIso0 * (Gh - beam * CosTheta * (1 - VFFSB))
            DiffK = DH * rdiso0 + RrK
            ghmin = dirk + DiffK
            dhmin = DiffK
            RrK = rhox * rriso * ghmin

        Else
            RrK = rhox * RrIso * Gh

        End If

        ' Unlike the hourly routines, this form takes Cos(hs) where they use cosHs.
        CosTheta = sinhs * cosflneig + Cos(hs) * sinflneig * Cos(Azs - flazi)

        If CosTheta > 1 Then CosTheta = 1
        If CosTheta < 0 Then CosTheta = 0

        If MitHori Then
            dirk = beam * CosTheta
        Else
            If sinhs <= 0 Then
                dirk = 0
            Else
                dirk = beam * CosTheta
            End If
        End If


        ' VG1, which is VG capped at 1, weights the circumsolar share through Va. Vb = max(0.3 -
        ' 2*VG1, 0) weights a horizon share scaled by cos(tilt), and the remainder is isotropic.
        ' For example, VG1 0.1 gives Vb 0.1 and an isotropic weight of 0.8, and Vb is 0 from VG1
        ' 0.15 upward. On a horizontal plane with the sun up, the factor on DH is 1.
        Dim VG As Single = (Gh - DH) / I0(dofy)
        Dim VG1 As Single = Min(VG, 1)
        Dim Va As Single = If(sinhs > 0, Max(CosTheta / sinhs, 0), 0)
        Dim Vb As Single = Max(0.3 - 2 * VG1, 0)
        Dim diff4 As Single = Cos(FlNeigDeg * DGTORD / 2) ^ 2

        DiffK = DH * (VG1 * Va + Vb * Cos(FlNeigDeg * DGTORD) + (1 - VG1 - Vb) * diff4) + RrK
        gkmin = dirk + DiffK
        dkmin = DiffK
        bnmin = beam
    End Sub
End Module
