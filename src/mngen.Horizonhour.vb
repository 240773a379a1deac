' Computes hourly irradiance for day dofy and hour hi into shared module arrays, and finds a
' psychrometric temperature by a stepped search. Both Sub routines run the same calculation. Each
' bins a ratio kap against the E thresholds, takes that column of the a and b tables, and derives
' a weight Erbc. It then sums the direct term, the Erbc-weighted term and the remaining diffuse
' into gk. They read module state such as sinhs, Zs, ktp, am, I0, rdiso, rriso, dofy and hi, so
' these must hold the current hour's values before either is called.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Module mngen
    ''' <summary>
    ''' Same calculation as Horizonhour, but it also stores gk in ghhori and gk − dirk in dhhori.
    ''' Parameters are untyped and ByVal, so reassigning beam here never changes the caller's value.
    ''' </summary>
    Public Sub HorizonhourHorizonMode(ByVal Gh, ByVal DH, ByVal beam, ByVal rhox)
        Dim Erb, Erbc, Erhop, Erci, ks, cite, Erdif As Single
        Dim E() As Single = New Single(7) {}
        Dim a(,) As Single = New Single(2, 7) {}
        Dim b(,) As Single = New Single(2, 7) {}
        Dim kap As Single
        Dim k As Single
        Dim rb As Single

        E(0) = 1.065
        E(1) = 1.23
        E(2) = 1.5
        E(3) = 1.95
        E(4) = 2.8
        E(5) = 4.5
        E(6) = 6.2
        E(7) = 10
        a(0, 0) = -0.008
        a(0, 1) = 0.13
        a(0, 2) = 0.33
        a(0, 3) = 0.568
        a(0, 4) = 0.873
        a(0, 5) = 1.132
        a(0, 6) = 1.06
        a(0, 7) = 0.678
        a(1, 0) = 0.588
        a(1, 1) = 0.683
        a(1, 2) = 0.487
        a(1, 3) = 0.187
        a(1, 4) = -0.392
        a(1, 5) = -1.237
        a(1, 6) = -1.6
        a(1, 7) = -0.327
        a(2, 0) = -0.062
        a(2, 1) = -0.151
        a(2, 2) = -0.221
        a(2, 3) = -0.295
        a(2, 4) = -0.362
        a(2, 5) = -0.412
        a(2, 6) = -0.359
        a(2, 7) = -0.25
        b(0, 0) = -0.06
        b(0, 1) = -0.019
        b(0, 2) = 0.055
        b(0, 3) = 0.109
        b(0, 4) = 0.226
        b(0, 5) = 0.288
        b(0, 6) = 0.264
        b(0, 7) = 0.156
        b(1, 0) = 0.072
        b(1, 1) = 0.066
        b(1, 2) = -0.064
        b(1, 3) = -0.152
        b(1, 4) = -0.462
        b(1, 5) = -0.823
        b(1, 6) = -1.127
        b(1, 7) = -1.377
        b(2, 0) = -0.022
        b(2, 1) = -0.029
        b(2, 2) = -0.026
        b(2, 3) = -0.014
        b(2, 4) = 0.001
        b(2, 5) = 0.056
        b(2, 6) = 0.131
        b(2, 7) = 0.251
        ' Non-positive Gh or DH zeroes this hour's outputs. difk is written only in this branch.
        ' Keeping DH > 0 in the other branch keeps beam / DH finite.
        If Gh <= 0 Or DH <= 0 Then
            dirk = 0
            difk = 0
            gk = 0
            BMh(dofy, hi) = 0
            Gkh(dofy, hi) = 0
            Dkh(dofy, hi) = 0
        Else
            If sinhs <= 0 Then beam = 0
            ks = sinhs
            cite = ktp * Zs ^ 3
            ' kap grows with beam relative to DH. With beam = 0 it is exactly 1, which falls in
            ' bin 0.
            kap = (1 + beam / DH + cite) / (1 + cite)

            Erb = DH * am / I0(dofy)

            k = 0
            ' Finds the first threshold above kap, capped at 7. For kap = 2.0 it passes 1.065,
            ' 1.23, 1.5 and 1.95, then stops at 2.8, so k = 4. Any kap ≥ 6.2 gives k = 7, so E(7)
            ' is never compared.
            While k < 7 And kap >= E(k)
              k = k + 1
            End While
            Erbc = a(0, k) + a(1, k) * Erb + a(2, k) * Zs
            Erci = b(0, k) + b(1, k) * Erb + b(2, k) * Zs
            CosTheta = sinhs
            If CosTheta > 1 Then CosTheta = 1
            If CosTheta < 0 Then CosTheta = 0
            Erhop = CosTheta
            ' Erhop stays clamped to [0, 1] while ks is floored. Erhop / ks is therefore 1 for
            ' sinhs in [0.087, 1]. Below that it shrinks, e.g. 0.05 / 0.087 ≈ 0.57, and it is 0
            ' once sinhs ≤ 0.
            If ks < 0.087 Then ks = 0.087

            ' SunShine is evaluated at the hour's midpoint, hi + 0.5. Its result scales both the
            ' direct term and Erdif.
            rb = SunShine(hi + 0.5, dofy)
            Erdif = DH * Erbc * rb * Erhop / ks
            ' dirk is formed before beam is scaled by rb, so rb enters dirk once, as in
            ' Horizonhour.
            dirk = beam * Erhop * rb
            beam = beam * rb
            ' With rhox·rriso = 0.2 the sum is multiplied by 1 / 0.8 = 1.25. The Erbc share of DH
            ' goes through Erdif, and only the remaining 1 − Erbc share is weighted by rdiso.
            gk = (dirk + rdiso * (1 - Erbc) * DH + Erdif) / (1 - rhox * rriso)
            ghhori(dofy, hi) = gk
            Gkh(dofy, hi) = gk
            Dkh(dofy, hi) = gk - dirk
            dhhori(dofy, hi) = gk - dirk
            BMh(dofy, hi) = beam
        End If
    End Sub
    ''' <summary>
    ''' Writes only Gkh, Dkh and BMh (and dirk, gk); ghhori and dhhori are left untouched.
    ''' </summary>
    Public Sub Horizonhour(ByVal Gh, ByVal DH, ByVal beam, ByVal rhox)
        Dim Erb, Erbc, Erhop, Erci, ks, cite, Erdif As Single
        Dim E() As Single = New Single(7) {}
        Dim a(,) As Single = New Single(2, 7) {}
        Dim b(,) As Single = New Single(2, 7) {}
        Dim kap As Single
        Dim k As Single
        Dim rb As Single

        E(0) = 1.065
        E(1) = 1.23
        E(2) = 1.5
        E(3) = 1.95
        E(4) = 2.8
        E(5) = 4.5
        E(6) = 6.2
        E(7) = 10
        a(0, 0) = -0.008
        a(0, 1) = 0.13
        a(0, 2) = 0.33
        a(0, 3) = 0.568
        a(0, 4) = 0.873
        a(0, 5) = 1.132
        a(0, 6) = 1.06
        a(0, 7) = 0.678
        a(1, 0) = 0.588
        a(1, 1) = 0.683
        a(1, 2) = 0.487
        a(1, 3) = 0.187
        a(1, 4) = -0.392
        a(1, 5) = -1.237
        a(1, 6) = -1.6
        a(1, 7) = -0.327
        a(2, 0) = -0.062
        a(2, 1) = -0.151
        a(2, 2) = -0.221
        a(2, 3) = -0.295
        a(2, 4) = -0.362
        a(2, 5) = -0.412
        a(2, 6) = -0.359
        a(2, 7) = -0.25
        b(0, 0) = -0.06
        b(0, 1) = -0.019
        b(0, 2) = 0.055
        b(0, 3) = 0.109
        b(0, 4) = 0.226
        b(0, 5) = 0.288
        b(0, 6) = 0.264
        b(0, 7) = 0.156
        b(1, 0) = 0.072
        b(1, 1) = 0.066
        b(1, 2) = -0.064
        b(1, 3) = -0.152
        b(1, 4) = -0.462
        b(1, 5) = -0.823
        b(1, 6) = -1.127
        b(1, 7) = -1.377
        b(2, 0) = -0.022
        b(2, 1) = -0.029
        b(2, 2) = -0.026
        b(2, 3) = -0.014
        b(2, 4) = 0.001
        b(2, 5) = 0.056
        b(2, 6) = 0.131
        b(2, 7) = 0.251
        If Gh <= 0 Or DH <= 0 Then
            dirk = 0
            difk = 0
            gk = 0
            BMh(dofy, hi) = 0
            Gkh(dofy, hi) = 0
            Dkh(dofy, hi) = 0
        Else
            If sinhs <= 0 Then beam = 0
            ks = sinhs
            cite = ktp * Zs ^ 3
            kap = (1 + beam / DH + cite) / (1 + cite)
            Erb = DH * am / I0(dofy)
            k = 0
            While k < 7 And kap >= E(k)
              k = k + 1
            End While
            Erbc = a(0, k) + a(1, k) * Erb + a(2, k) * Zs
            Erci = b(0, k) + b(1, k) * Erb + b(2, k) * Zs
            CosTheta = sinhs
            If CosTheta > 1 Then CosTheta = 1
            If CosTheta < 0 Then CosTheta = 0
            Erhop = CosTheta
            If ks < 0.087 Then ks = 0.087

            ' Same midpoint factor as in HorizonhourHorizonMode, so the two routines give
            ' identical gk for identical state.
            rb = SunShine(hi + 0.5, dofy)
            Erdif = DH * Erbc * rb * Erhop / ks
            dirk = beam * Erhop * rb
            beam = beam * rb
            gk = (dirk + rdiso * (1 - Erbc) * DH + Erdif) / (1 - rhox * rriso)
            Gkh(dofy, hi) = gk
            Dkh(dofy, hi) = gk - dirk
            BMh(dofy, hi) = beam
        End If
    End Sub
    ''' <summary>
    ''' Returns a temperature between tdx and tax found on a 0.1-degree grid. ep is evaluated
    ''' repeatedly, so its cost scales with tax − tdx.
    ''' </summary>
    Public Function Tpsychro(ByVal tax As Single, ByVal tdx As Single, ByVal prsx As Single) As Single
        'iteratively calculate the psychrometric temperature from air and dewpoint temperatures
        Dim tpsypriori As Single
        Dim vpsypriori As Single
        Dim opsy As Single
        Dim kpsy As Single
        Dim bkpsy As Single
        Dim rtpsy As Single
        Dim odpsy As Single
        Dim epsych As Single
        Dim edew As Single

        ' When the dew point is at or above the air temperature, the search is skipped and tax is
        ' returned unchanged.
        If tdx < tax Then
            tpsypriori = 0.125 * (tax - tdx)
            vpsypriori = tax - 9.8 * tpsypriori
            kpsy = 0.622 * ep(tax) / (prsx - ep(tax))
            bkpsy = 9.8 * (1 + 8711 * kpsy / (tax + 273.15)) / (1 + 1.35 * 10 ^ 7 * kpsy / (tax + 273.15) ^ 2)
            edew = ep(tdx)
            ' Steps down from tax toward tdx. The loop stops at the first point where the
            ' psychrometric expression drops below edew = ep(tdx).
            For opsy = tax To tdx Step -0.1
                odpsy = ep(opsy)
                epsych = odpsy - prsx * (tax - opsy) * 0.00066 * (1 + 0.00115 * opsy)
                If epsych < edew Then Exit For
            Next
            ' Compares the residual at the stopping point with one evaluated at opsy + 0.1, and
            ' keeps the grid point with the smaller gap.
            If Abs(epsych - edew) < Abs(ep(opsy + 0.1) - prsx * (tax - opsy + 0.1) * 0.00066 * (1 + 0.00115 * (opsy + 0.1)) - edew) Then
                rtpsy = opsy
            Else
                rtpsy = opsy + 0.1
            End If
            ' If the loop ran to the end without crossing, opsy sits one step below tdx, and this
            ' clamp pulls the result back to tdx.
            If rtpsy < tdx Then rtpsy = tdx
            If rtpsy > tax Then rtpsy = tax
            Return rtpsy
        End If
        Return tax
    End Function
End Module
