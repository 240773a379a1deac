' Converts horizontal irradiance into irradiance on a tilted plane and classifies hours as wet or
' dry. The three tilt routines read sun geometry (sinhs, cosHs, Azs, Zs), plane orientation
' (cosflneig, sinflneig, flazi, FlNeigDeg) and dofy from shared module state, so callers must set
' these first. Results are written to shared fields rather than returned: dirk, difk and gk, the
' clamped minute values dkmin, gkmin, ghmin and dhmin, and the hourly arrays Gkh, Dkh and BMh.
' wetdry runs chronologically, because each hour's class depends on the classes already stored for
' earlier hours.
Imports MN8.Shared

Partial Module mngen

    ''' <summary>
    ''' Computes two variants in one call. The difk/dirk pair uses the unshaded sun, with
    ''' GetPlane_main factors. The *Hori pair applies the SunShine_min factor when MitHori is True,
    ''' or copies the unshaded values when it is False.
    ''' </summary>
    Public Sub Tilt_minute_Perez_Horizon_Mode(ByVal Gh As Single, ByVal DH As Single, ByVal beam As Single, ByVal MitHori As Boolean, ByVal rhox As Single, ByVal time As Single)

        ' Upper bin edges for Kdh. The bin index is the count of edges that Kdh reaches, capped at
        ' 7.
        Dim t1(7) As Single
        t1(0) = 1.065
        t1(1) = 1.23
        t1(2) = 1.5
        t1(3) = 1.95
        t1(4) = 2.8
        t1(5) = 4.5
        t1(6) = 6.2
        t1(7) = 10

        Dim KDh0 As Single

        ' Per-bin coefficients: column = bin, row 0 = constant, row 1 = factor on amx, row 2 =
        ' factor on Zs. F feeds F1x and f1 feeds F2x.
        Dim F(2, 7) As Single
        Dim f1(2, 7) As Single
        F(0, 0) = -0.008
        F(0, 1) = 0.13
        F(0, 2) = 0.33
        F(0, 3) = 0.568
        F(0, 4) = 0.873
        F(0, 5) = 1.132
        F(0, 6) = 1.06
        F(0, 7) = 0.678
        F(1, 0) = 0.588
        F(1, 1) = 0.683
        F(1, 2) = 0.487
        F(1, 3) = 0.187
        F(1, 4) = -0.392
        F(1, 5) = -1.237
        F(1, 6) = -1.6
        F(1, 7) = -0.327
        F(2, 0) = -0.062
        F(2, 1) = -0.151
        F(2, 2) = -0.221
        F(2, 3) = -0.295
        F(2, 4) = -0.362
        F(2, 5) = -0.412
        F(2, 6) = -0.359
        F(2, 7) = -0.25
        f1(0, 0) = -0.06
        f1(0, 1) = -0.019
        f1(0, 2) = 0.055
        f1(0, 3) = 0.109
        f1(0, 4) = 0.226
        f1(0, 5) = 0.288
        f1(0, 6) = 0.264
        f1(0, 7) = 0.156
        f1(1, 0) = 0.072
        f1(1, 1) = 0.066
        f1(1, 2) = -0.064
        f1(1, 3) = -0.152
        f1(1, 4) = -0.462
        f1(1, 5) = -0.823
        f1(1, 6) = -1.127
        f1(1, 7) = -1.377
        f1(2, 0) = -0.022
        f1(2, 1) = -0.029
        f1(2, 2) = -0.026
        f1(2, 3) = -0.014
        f1(2, 4) = 0.001
        f1(2, 5) = 0.056
        f1(2, 6) = 0.131
        f1(2, 7) = 0.251

        ' Without positive global and diffuse input, only dirk, difk and gk are zeroed; the min
        ' and Hori fields keep their previous values.
        If (Gh <= 0.0) Or (DH <= 0.0) Then
            dirk = 0.0
            difk = 0.0
            gk = 0.0
            Exit Sub
        End If
        ' With the sun at or below the horizon, beam is dropped so it adds nothing to Kdh or dirk.
        If sinhs <= 0.0 Then beam = 0.0

        Dim sinhss As Single
        sinhss = sinhs
        Dim k As Single
        k = ktp * Zs ^ 3

        Dim Kdh As Single
        ' Example: beam 300, DH 100 and k 0 give (1 + 3 + 0) / 1 = 4.
        Kdh = (1.0 + beam / DH + k) / (1.0 + k)
        Dim amx As Single
        amx = DH * am / I0(dofy)

        Dim ind As Single = 0.0
        ' With Kdh = 4 the loop passes the edges 1.065 through 2.8 and stops at 4.5, so ind = 5.
        ' Any Kdh of 10 or above ends at 7.
        While (ind < 7) And (Kdh >= t1(ind))
            ind = ind + 1
        End While

        Dim F1x As Single
        ' Example for bin 5 with amx 0.2 and Zs 1: 1.132 - 1.237*0.2 - 0.412*1 ≈ 0.473.
        F1x = F(0, ind) + F(1, ind) * amx + F(2, ind) * Zs
        Dim F2x As Single
        F2x = f1(0, ind) + f1(1, ind) * amx + f1(2, ind) * Zs

        ' Cosine of the angle between the sun direction and the plane normal, built from sun
        ' elevation, tilt and the azimuth difference.
        CosTheta = sinhs * cosflneig + cosHs * sinflneig * Math.Cos(Azs - flazi)
        Dim T As Single = RDTODG * Math.Acos(CosTheta)

        ' Clamping to 0..1 means a sun behind the plane gives no direct component and no
        ' circumsolar term.
        If CosTheta > 1 Then CosTheta = 1
        If CosTheta < 0 Then CosTheta = 0
        Dim K2 As Single = CosTheta


        Dim Kdh0Hori As Single
        Dim ghx As Single
        Dim b1 As Single
        ' Flooring the divisor keeps K2/sinhss at or below about 11.5 when the sun is low.
        If sinhss < 0.087 Then sinhss = 0.087

        ' Horizon shading: SunShine_min scales the beam and the circumsolar terms. The horizontal
        ' global is rebuilt from these shaded parts.
        If MitHori = True Then
            Dim Sunshine As Single
            Sunshine = SunShine_min((time), dofy)
            Kdh0Hori = (DH * F1x * Sunshine * K2 / sinhss)

            dirkHori = beam * K2 * Sunshine
            Dim rt As Single = beam * Sunshine

            Dim sinhsx As Single
            sinhsx = sinhs
            If sinhsx > 1 Then sinhsx = 1
            If sinhsx < 0 Then sinhsx = 0
            Dim Kdh00 = (DH * F1x * Sunshine * sinhsx / sinhss)
            b1 = (rt * sinhsx)

            Dim diffct As Single
            diffct = rdiso0 * (1.0 - F1x)

            ' The denominator accounts for repeated ground reflection. Before any clamping, dhmin
            ' equals diffct*DH + Kdh00.
            ghx = (b1 + diffct * DH + Kdh00) / (1 - rhox * RrIso0)
            ghmin = ghx
            dhmin = ghx * (1 - rhox * RrIso0) - b1

            bnmin = CShort(rt)


            ' Clamps are applied in this order: diffct capped at 1.5, then the ratio to Gh, then
            ' 1200. Example: Gh 1000 and ghx 1600 become 1500, then 1200.
            If ((ghx / Gh) > 1.5) Or (ghx > 1200) Or (ghx < 0.2 * Gh) Then

                If diffct > 1.5 Then
                    diffct = 1.5
                    ghx = (b1 + diffct * DH + Kdh00) / (1 - rhox * RrIso0)
                    If ghx < Gh Then ghx = Gh
                    ghmin = ghx
                    dhmin = ghx * (1 - rhox * RrIso0) - b1
                End If

                If (ghx / Gh > 1.5) Then
                    ghx = Gh * 1.5
                    ghmin = ghx
                    dhmin = ghx * (1 - rhox * RrIso0) - b1
                End If
                If (ghx / Gh < 0.2) Then
                    ghx = Gh * 0.2
                    ghmin = ghx
                    dhmin = ghx * (1 - rhox * RrIso0) - b1
                End If

                If (ghx > 1200) Then


                    ghx = 1200

                    ghmin = ghx
                    dhmin = ghx * (1 - rhox * RrIso0) - b1

                End If
            End If

            ' Unlike dhmin, dhminhori subtracts the beam directly from the clamped global without
            ' the reflection factor.
            ghminhori = ghx
            dhminhori = ghx - b1
        End If


        ' These values ignore horizon shading even when MitHori is True; only the Hori outputs
        ' carry the shading.
        Dim ghxd0 As Single
        If sinhs <= 0.0 Then
            KDh0 = 0.0
            dirk = 0.0
            ghxd0 = Gh

        Else

            KDh0 = (DH * F1x * (K2 / sinhss))
            dirk = beam * K2
            ghxd0 = Gh

        End If
        ' Without horizon mode, the Hori outputs mirror the unshaded ones, and ghx/b1 fall back to
        ' Gh and the horizontal beam.
        If MitHori = False Then
            dirkHori = dirk
            Kdh0Hori = KDh0
            ghx = Gh
            b1 = beam * sinhs
        End If

        Dim F1F2b() As Single
        ' Element 0 replaces rdiso, element 1 replaces rriso and element 2 replaces sinflneig in
        ' the unshaded difk formula below.
        F1F2b = GetPlane_main((FlNeigDeg), (FlAziDeg))
        Dim a As Single = F1F2b(0)
        Dim f2m As Single = F1F2b(1)
        Dim f2mh As Single = F1F2b(2)

        difk = (((a) * (1.0 - F1x) + F2x * f2mh) * DH) + (rhox * f2m * ghxd0) + KDh0
        difkHori = (((rdiso) * (1.0 - F1x) + F2x * sinflneig) * DH) + (rhox * rriso * ghx) + Kdh0Hori

        ' Floors the diffuse at 20% of horizontal diffuse, e.g. DH 100 gives at least 20.
        If difk < 0.2 * DH Then difk = 0.2 * DH


        ' CShort rounds to the nearest whole number and raises OverflowException outside
        ' -32768..32767.
        dkmin = CShort(difk)
        gkmin = CShort(dirk + difk)

        ' Example: Gh 500, dirk 0 and difk 30 give gkmin 30, which is below 50. gkmin then becomes
        ' 50, dkmin becomes 50, and the 10% and 1.5*DH checks then run in that order.
        If (gkmin > 1300) Or (gkmin < 0.1 * Gh) Then
            If gkmin / Gh < 0.1 Then gkmin = Gh * 0.1
            If gkmin > 1300 Then gkmin = 1300
            dkmin = CShort(gkmin - dirk)

            If dkmin < 0.1 * gkmin Then
                dkmin = CShort(0.1 * gkmin)
                gkmin = CShort(dirk + dkmin)
            End If
            If dkmin > 1.5 * DH Then
                dkmin = CShort(1.5 * DH)
                gkmin = CShort(dirk + dkmin)
            End If
        End If

        ' Same floor and clamp sequence as above, applied to the shaded pair.
        If difkHori < 0.2 * DH Then difkHori = CSng(0.2 * DH)


        dkminHori = CShort(difkHori)
        gkminHori = CShort(dirkHori + difkHori)
        If (gkminHori > 1300) Or (gkminHori < 0.1 * Gh) Then

            If gkminHori / Gh < 0.1 Then gkminHori = Gh * 0.1
            If gkminHori > 1300 Then gkminHori = 1300
            dkminHori = CShort(gkminHori - dirkHori)
            If dkminHori < 0.1 * gkminHori Then
                dkminHori = CShort(0.1 * gkminHori)
                gkminHori = CShort(dirkHori + dkminHori)
            End If
            If dkminHori > 1.5 * DH Then
                dkminHori = CShort(1.5 * DH)
                gkminHori = CShort(dirkHori + dkminHori)
            End If
        End If


        ' A horizontal plane reports the clamped plane values. Otherwise ghx and b1 are used, and
        ' they hold Gh and the unshaded horizontal beam when MitHori is False.
        If FlNeigDeg = 0.0 Then
            ghmin = gkminHori
            dhmin = dkminHori
        Else
            ghmin = ghx
            dhmin = ghx * (1 - rhox * RrIso0) - b1
        End If

    End Sub

    ''' <summary>
    ''' Single-output variant of the routine above. When MitHori is True, SunShine_min scales dirk,
    ''' beam and KDh0 directly. Ground reflection uses the rebuilt horizontal global ghxd0 instead
    ''' of Gh. The sky factors are rdiso, rriso and sinflneig rather than GetPlane_main.
    ''' </summary>
    Public Sub Tilt_minute_Perez(ByVal Gh As Single, ByVal DH As Single, ByVal beam As Single, ByVal MitHori As Boolean, ByVal rhox As Single, ByVal time As Single)

        Dim t1(7) As Single
        t1(0) = 1.065
        t1(1) = 1.23
        t1(2) = 1.5
        t1(3) = 1.95
        t1(4) = 2.8
        t1(5) = 4.5
        t1(6) = 6.2
        t1(7) = 10

        Dim KDh0 As Single

        Dim F(2, 7) As Single
        Dim f1(2, 7) As Single
        F(0, 0) = -0.008
        F(0, 1) = 0.13
        F(0, 2) = 0.33
        F(0, 3) = 0.568
        F(0, 4) = 0.873
        F(0, 5) = 1.132
        F(0, 6) = 1.06
        F(0, 7) = 0.678
        F(1, 0) = 0.588
        F(1, 1) = 0.683
        F(1, 2) = 0.487
        F(1, 3) = 0.187
        F(1, 4) = -0.392
        F(1, 5) = -1.237
        F(1, 6) = -1.6
        F(1, 7) = -0.327
        F(2, 0) = -0.062
        F(2, 1) = -0.151
        F(2, 2) = -0.221
        F(2, 3) = -0.295
        F(2, 4) = -0.362
        F(2, 5) = -0.412
        F(2, 6) = -0.359
        F(2, 7) = -0.25
        f1(0, 0) = -0.06
        f1(0, 1) = -0.019
        f1(0, 2) = 0.055
        f1(0, 3) = 0.109
        f1(0, 4) = 0.226
        f1(0, 5) = 0.288
        f1(0, 6) = 0.264
        f1(0, 7) = 0.156
        f1(1, 0) = 0.072
        f1(1, 1) = 0.066
        f1(1, 2) = -0.064
        f1(1, 3) = -0.152
        f1(1, 4) = -0.462
        f1(1, 5) = -0.823
        f1(1, 6) = -1.127
        f1(1, 7) = -1.377
        f1(2, 0) = -0.022
        f1(2, 1) = -0.029
        f1(2, 2) = -0.026
        f1(2, 3) = -0.014
        f1(2, 4) = 0.001
        f1(2, 5) = 0.056
        f1(2, 6) = 0.131
        f1(2, 7) = 0.251

        If (Gh <= 0.0) Or (DH <= 0.0) Then
            dirk = 0.0
            difk = 0.0
            gk = 0.0
            Exit Sub
        End If
        If sinhs <= 0.0 Then beam = 0.0

        Dim sinhss As Single
        sinhss = sinhs
        Dim k As Single
        k = ktp * Zs ^ 3

        Dim Kdh As Single
        Kdh = (1.0 + beam / DH + k) / (1.0 + k)
        Dim amx As Single
        amx = DH * am / I0(dofy)

        Dim ind As Single = 0.0
        While (ind < 7) And (Kdh >= t1(ind))
            ind = ind + 1
        End While

        Dim F1x As Single
        F1x = F(0, ind) + F(1, ind) * amx + F(2, ind) * Zs
        Dim F2x As Single
        F2x = f1(0, ind) + f1(1, ind) * amx + f1(2, ind) * Zs

        CosTheta = sinhs * cosflneig + cosHs * sinflneig * Math.Cos(Azs - flazi)
        Dim T As Single = RDTODG * Math.Acos(CosTheta)

        If CosTheta > 1 Then CosTheta = 1
        If CosTheta < 0 Then CosTheta = 0
        Dim K2 As Single = CosTheta

        Dim ghxd0 As Single
        ' b2 stays 0 unless MitHori is True. In that case the tilted-plane dhmin below reduces to
        ' ghxd0*(1 - rhox*RrIso0).
        Dim b2 As Single

        If sinhss < 0.087 Then sinhss = 0.087

        If MitHori = True Then

            Dim Sunshine As Single
            Sunshine = SunShine_min((time), dofy)
            KDh0 = (DH * F1x * Sunshine * K2 / sinhss)
            dirk = beam * K2 * Sunshine
            ' beam is scaled here so that bnmin and b2 use the shaded value.
            beam = beam * Sunshine

            Dim sinhsx As Single
            sinhsx = sinhs
            If sinhsx > 1 Then sinhsx = 1
            If sinhsx < 0 Then sinhsx = 0
            Dim b1 = DH * F1x * Sunshine
            b2 = (beam * sinhsx)
            Dim diffct As Single
            diffct = rdiso0 * (1.0 - F1x)

            ' Same reconstruction and clamp order as ghx in the horizon-mode routine, but b1 here
            ' omits the sinhsx/sinhss factor.
            ghxd0 = (b2 + diffct * DH + b1) / (1 - rhox * RrIso0)
            ghmin = ghxd0
            dhmin = ghxd0 * (1 - rhox * RrIso0) - b2
            bnmin = CShort(beam)
            If ((ghxd0 / Gh) > 1.5) Or (ghxd0 > 1200) Or (ghxd0 < 0.2 * Gh) Then
                If diffct > 1.5 Then
                    diffct = 1.5
                    ghxd0 = (b2 + diffct * DH + b1) / (1 - rhox * RrIso0)
                    If ghxd0 < Gh Then ghxd0 = Gh
                    ghmin = ghxd0
                    dhmin = ghxd0 * (1 - rhox * RrIso0) - b2
                End If
                If (ghxd0 / Gh > 1.5) Then
                    ghxd0 = Gh * 1.5
                    ghmin = ghxd0
                    dhmin = ghxd0 * (1 - rhox * RrIso0) - b2
                End If
                If (ghxd0 / Gh < 0.2) Then
                    ghxd0 = Gh * 0.2
                    ghmin = ghxd0
                    dhmin = ghxd0 * (1 - rhox * RrIso0) - b2
                End If
                If (ghxd0 > 1200) Then


                    ghxd0 = 1200

                    ghmin = ghxd0
                    dhmin = ghxd0 * (1 - rhox * RrIso0) - b2

                End If
            End If

        ElseIf sinhs <= 0.0 Then
            KDh0 = 0.0
            dirk = 0.0
            ghxd0 = Gh

        Else

            KDh0 = (DH * F1x * (K2 / sinhss))
            dirk = beam * K2
            ghxd0 = Gh

        End If

        ' KDh0 already includes Sunshine in horizon mode, so the circumsolar part vanishes when
        ' SunShine_min returns 0.
        difk = (((rdiso) * (1.0 - F1x) + F2x * sinflneig) * DH) + (rhox * rriso * ghxd0) + KDh0

        If difk < 0.2 * DH Then difk = 0.2 * DH

        dkmin = CShort(difk)
        gkmin = CShort(dirk + difk)

        If (gkmin > 1300) Or (gkmin < 0.1 * Gh) Then
            If gkmin / Gh < 0.1 Then gkmin = Gh * 0.1
            If gkmin > 1300 Then gkmin = 1300
            dkmin = CShort(gkmin - dirk)

            If dkmin < 0.1 * gkmin Then
                dkmin = CShort(0.1 * gkmin)
                gkmin = CShort(dirk + dkmin)
            End If
            If dkmin > 1.5 * DH Then
                dkmin = CShort(1.5 * DH)
                gkmin = CShort(dirk + dkmin)
            End If
        End If

        ' For a horizontal plane, the clamped plane values are reported. Otherwise the
        ' reconstructed horizontal global is reported.
        If FlNeigDeg = 0.0 Then
            ghmin = gkmin
            dhmin = dkmin
        Else
            ghmin = ghxd0
            dhmin = ghxd0 * (1 - rhox * RrIso0) - b2
        End If

    End Sub

    ''' <summary>
    ''' Hourly tilted-plane model that stores results per (dofy, hi) in Gkh, Dkh and BMh instead of
    ''' the minute fields.
    ''' </summary>
    Public Sub tiltskart(ByVal Gh As Single, ByVal DH As Single, ByVal beam As Single, ByVal MitHori As Boolean, ByVal rhox As Single)

        ' Zeroes both the shared outputs and this hour's array slots, so stale values cannot
        ' remain.
        If (Gh <= 0) Or (DH <= 0) Then
            dirk = 0.0
            difk = 0.0
            gk = 0.0
            BMh(dofy, hi) = 0.0
            Gkh(dofy, hi) = 0.0
            Dkh(dofy, hi) = 0.0
            Exit Sub
        End If

        Dim Kref As Single
        ' Ground reflection uses the unshaded Gh.
        Kref = rhox * rriso * Gh

        Dim b As Single

        CosTheta = sinhs * cosflneig + cosHs * sinflneig * Math.Cos(Azs - flazi)

        If CosTheta > 1 Then CosTheta = 1
        If CosTheta < 0 Then CosTheta = 0

        If MitHori = True Then

            Dim Sunshine As Single
            ' Samples horizon shading at mid-hour (hi + 0.5).
            Sunshine = horizont.SunShine(((hi) + 0.5), dofy)
            dirk = (beam * CosTheta * Sunshine)
            beam = beam * Sunshine
        ElseIf sinhs <= 0.0 Then
            dirk = 0.0
        Else
            dirk = beam * CosTheta
        End If

        ' Horizontal beam as a fraction of I0(dofy). It is capped at 1 below and weights the
        ' circumsolar part.
        b = (Gh - DH) / I0(dofy)

        Dim a As Single = Math.Min(b, 1.0)
        Dim cnotha As Single = 0.0
        ' Only a sun above the horizon contributes a circumsolar ratio; the 0.087 floor bounds it
        ' at low elevations.
        If sinhs > 0.0 Then cnotha = Math.Max((CosTheta / Math.Max(sinhs, 0.087)), 0.0)
        ' Nonzero only when a < 0.15; for example, a 0.05 gives 0.2.
        Dim cnothb As Single = Math.Max(0.3 - (2.0 * a), 0.0)

        ' cos²(tilt/2), i.e. (1 + cos tilt)/2. It equals 1 for a horizontal plane and 0.5 for a
        ' vertical one.
        Dim myCosTheta As Single = Math.Pow(Math.Cos(FlNeigDeg * DGTORD / 2), 2)

        Dim S0 As Single
        ' The three weights a, cnothb and 1 - a - cnothb sum to 1. For tilt 0 and sinhs ≥ 0.087,
        ' every factor is 1, so S0 = DH + Kref.
        S0 = DH * ((a * cnotha) + (cnothb * Math.Cos(FlNeigDeg * DGTORD)) + ((1.0 - a - cnothb) * myCosTheta)) + Kref
        gk = dirk + S0
        Gkh(dofy, hi) = gk
        Dkh(dofy, hi) = S0
        ' Stores the shaded beam in horizon mode, otherwise the beam as passed.
        BMh(dofy, hi) = beam

    End Sub

    ''' <summary>
    ''' Assigns each hour a wetness class: 1-3 from its own precipitation, or 0-2 for a dry hour
    ''' depending on how much rain fell before it relative to the drying irradiance since. The loops
    ''' reuse the shared dofy, hi, dofm and dpm, so their values change.
    ''' </summary>
    Public Sub wetdry()
        Dim PPeri As Single() = New Single(8784) {}
        Dim GhDry As Single() = New Single(8784) {}
        Dim k As Long
        Dim SumDry As Single
        Dim w(8784) As Single

        Dim WetHours As Long = 0
        Dim SumWet As Single
        Dim Rationsp As Single
        Dim hx As Short
        Dim ix As Short
        Dim monat As Short

        ' First pass flattens precipitation and Gh*(1 - rhody) into arrays indexed k = dofy*24 +
        ' hi, so look-backs can cross day boundaries.
        For monat = 0 To 11
            dpm = CShort(DaysPerMonth(monat))
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(monat + 1, sy(monat + 1))

                For hi = 0 To 23
                    k = dofy * 24 + hi
                    PPeri(k) = ppt(dofy, hi)
                    GhDry(k) = Gh(dofy, hi) * (1 - rhody(dofy))
                Next
            Next
        Next
        For monat = 0 To 11
            dpm = CShort(DaysPerMonth(monat))
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(monat + 1, sy(monat + 1))
                For hi = 0 To 23

                    k = dofy * 24 + hi

                    ' Classes by amount: 0.1 up to 1 gives 1, above 1 up to 5 gives 2, and above 5
                    ' gives 3.
                    If ppt(dofy, hi) >= 0.1 Then

                        wet(dofy, hi) = 1
                        If ppt(dofy, hi) > 1 And ppt(dofy, hi) <= 5 Then
                            wet(dofy, hi) = 2
                        End If
                        If ppt(dofy, hi) > 5 Then
                            wet(dofy, hi) = 3
                        End If

                        ' Cools the hour by 0.2 per precipitation unit, capped at 2. For example,
                        ' 4 gives 0.8 and 20 gives 2. Temperature is left unchanged only when STyp
                        ' is 6 and temperature generation for imported data is off.
                        Dim x1 As Single = ppt(dofy, hi) * 0.2
                        x1 = Math.Min(x1, 2)

                        If ((STyp <> 6) Or ((STyp = 6) And (generate_temperature_for_hourlyimportdata = True))) Then
                            ta(dofy, hi) -= x1
                        End If


                    Else

                        ' Dry hours with k ≤ 10 are not assigned and keep their existing wet
                        ' value.
                        If k > 10 Then
                            hx = 0
                            ' hx counts consecutive dry hours ending at k, including k itself, so
                            ' it is at least 1. A value of 11 means no precipitation in the last
                            ' 11 hours.
                            For ix = 0 To 10

                                If PPeri(k - ix) < 0.1 Then hx = ix + 1 Else Exit For
                            Next

                            If hx < 11 Then
                                SumWet = 0.0
                                ' Sums precipitation over up to 5 hours back from k - hx, stopping
                                ' at the first hour whose stored class w is 0.
                                For ix = 1 To 5
                                    If (k - hx - ix + 1) > 0 Then
                                        If w(k - hx - ix + 1) > 0 Then
                                            SumWet = SumWet + PPeri(k - hx - ix + 1)
                                        Else
                                            Exit For
                                        End If
                                    End If

                                Next

                                SumDry = 0.0
                                ' Drying irradiance summed over the hx hours before k.
                                For ix = 1 To hx
                                    SumDry = SumDry + GhDry(k - ix)
                                Next

                                ' Zero drying irradiance gives ratio 2, which classifies the hour
                                ' as 2.
                                If SumDry > 0 Then
                                    Rationsp = SumWet / SumDry
                                Else
                                    Rationsp = 2
                                End If

                                ' For example, SumWet 3 and SumDry 600 give 0.005, so the hour is
                                ' dry (0). SumWet 3 and SumDry 2 give 1.5, so it is class 2.
                                If Rationsp < 0.01 Then
                                    wet(dofy, hi) = 0
                                Else
                                    If Rationsp > 1 Then
                                        wet(dofy, hi) = 2
                                    Else
                                        wet(dofy, hi) = 1
                                    End If
                                End If
                            Else
                                wet(dofy, hi) = 0
                            End If
                        End If

                    End If

                    If wet(dofy, hi) > 0 Then WetHours = WetHours + 1


                    ' Stores the class so that later hours' look-back in w sees it.
                    w(k) = wet(dofy, hi)

                Next
            Next
        Next

    End Sub

End Module
