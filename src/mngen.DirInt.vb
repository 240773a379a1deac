' Two functions estimate an hour's direct (beam) irradiance from the global irradiance, solar
' zenith angle and dew point of the current hour and its two neighbours, using the site altitude
' from GlobalDefinitions. Each one computes a clearness index and an airmass for every usable
' slot. It then derives a base beam fraction df from polynomials in the current clearness and
' airmass. Next it bins corrected clearness, zenith, hour-to-hour variability and dew point, and
' uses those bins to select or interpolate a factor from CM. DirIndex repeats DirInt's steps with
' a capped corrected clearness and also builds a clear-sky counterpart from GlobalDefinitions.Gcs.
' Throughout, values below -990 mark missing inputs.
Imports System.Math

Partial Module mngen


    ''' <summary>
    ''' Returns INull * df * Esk. It returns 0 when the current global value is below 1, the current
    ''' zenith exceeds pi/2, B*m3 exceeds 500 or df is negative. Index 1 of each triple is the hour
    ''' being evaluated; slots 0 and 2 only feed the variability measure dz and may be passed below
    ''' -990 when absent. Angles are in radians.
    ''' </summary>
    Function DirInt(ByVal G3a As Single, ByVal G3b As Single, ByVal G3c As Single, ByVal Z3a As Single, ByVal Z3b As Single, ByVal Z3c As Single, ByVal TD As Single, ByVal INull As Single) As Single
        ' Function returns the direct irradiance based on hourly measurements at
        ' at three irradiance levels
        ' G3 - irradiance levels
        ' Z3 - sun zenith angle, zenith is the reference
        ' TD - dew point temperatures - optional
        ' INull - extaterrestrial irradiance in top of the atmosphere

        Dim G3(3), Z3(3) As Single
        ' The triple is copied into arrays so the per-slot loop can index it; only slots 0 to 2
        ' are used.
        G3(0) = G3a
        G3(1) = G3b
        G3(2) = G3c
        Z3(0) = Z3a
        Z3(1) = Z3b
        Z3(2) = Z3c

        Dim k, kk As Single
        Dim dz, a, m3, g1, A1, A2, B, df, Td3 As Single
        Dim ii, iFirst, iLast, jjj, iii, mmm, nnn As Short
        Dim cz, ctd, fz, ftz, ftd, ftdz, fwn, fpp, upp, dwn, fmp, fmn, fpz, fpw, Esk As Single

        ' These are bin edges and interpolation nodes. Tb bins corrected clearness, Ta1 bins
        ' zenith degrees, Tws bins variability dz, TdLimits bins the dew-point water value. Ta2
        ' and Alfa are the zenith and water nodes used only when interpolating between the two
        ' highest clearness bins.
        Static Tb() As Single = {0.24, 0.4, 0.56, 0.7, 0.8, 1.0}
        Static Ta1() = {25.0, 40.0, 55.0, 70.0, 80.0, 90.0}
        Static Tws() = {0.015, 0.035, 0.07, 0.15, 0.3, 1.0}
        Static TdLimits() = {1.0, 2.0, 3.0, 1.0E+33}
        Static Ta2() = {19.0, 32.5, 47.5, 62.5, 75.0, 82.5}
        Static Alfa() = {0.75, 1.5, 2.5, 3.5}

        Dim cosZ(2), G(2), m(2), ktPrime(2), csi(2) As Single

        'Test application range
        If G3(1) < 1.0 Or Z3(1) > Math.PI / 2.0 Then Return 0.0

        ' Altitude is divided by 1000 to give kilometres. At sea level a is 1, and at 1000 m it is
        ' about 0.888, which shortens the effective airmass m*a in the ktPrime formula.
        a = Exp(-0.1184 * (GlobalDefinitions.altitude / 1000.0F)) 'parameter for converting of the ground airmass to a specific altitude in kms
        'Calculate ground airmass for Link's turbidity
        iFirst = 0
        iLast = 2
        ' A missing neighbour narrows the loop to the valid slots and gets the -999 ktPrime
        ' sentinel tested later; its csi stays 0.
        If G3(0) < -990.0 Or Z3(0) < -990.0 Then
            iFirst = 1
            ktPrime(0) = -999.0
        End If
        If G3(2) < -990.0 Or Z3(2) < -990.0 Then
            iLast = 1
            ktPrime(2) = -999.0
        End If
        For ii = iFirst To iLast
            cosZ(ii) = Cos(Z3(ii))
            ' With the sun below the horizon in a slot, ktPrime gets the -999 sentinel while G, m
            ' and csi keep their default 0.
            If cosZ(ii) < 0.0 Then
                ktPrime(ii) = -999.0
            Else
                csi(ii) = Z3(ii) * RDTODG ' convert rad to degree
                ' The clearness index is global over extraterrestrial horizontal irradiance, with
                ' cosZ floored at 0.065 to bound the ratio near the horizon.
                G(ii) = G3(ii) / (INull * Math.Max(0.065, cosZ(ii)))
                ' Airmass is computed from cosZ and zenith degrees and capped at 15.25; at 60
                ' degrees cosZ is 0.5 and m is about 1.99.
                m(ii) = Min(15.25, 1 / (cosZ(ii) + 0.15 * (93.9 - csi(ii)) ^ -1.253))
                ' Dividing by a term that falls as the altitude-scaled airmass grows gives the
                ' corrected clearness used for all the binning below.
                ktPrime(ii) = G(ii) / (1.031 * Exp(-1.4 / (0.9 + 9.4 / (m(ii) * a))) + 0.1) 'clearness corrected for the Kasten airmass, for Link's turbidity
            End If
        Next ii

        ' From here only the current slot's airmass and its plain clearness G(1) feed the base
        ' beam fraction.
        m3 = m(1)
        g1 = G(1)
        ' Piecewise cubic fits in g1, split at 0.6, give the terms of df = k - (A1 +
        ' A2*exp(B*m3)).
        If (g1 <= 0.6) Then
            A1 = 0.512 + g1 * (-1.56 + g1 * (2.286 - g1 * 2.22))
            A2 = (0.37 + 0.962 * g1)
            B = -0.28 + g1 * (0.932 - g1 * 2.048)
        Else
            A1 = -5.743 + g1 * (21.77 + g1 * (-27.49 + g1 * 11.56))
            A2 = (41.4 + g1 * (-118.5 + g1 * (66.05 + g1 * 31.9)))
            B = -47.01 + g1 * (184.2 + g1 * (-222.0 + g1 * 73.81))
        End If
        ' Expanded, k = 0.866 - 0.122*m3 + 0.0121*m3^2 - 0.000653*m3^3 + 0.000014*m3^4.
        kk = 0.0121 + m3 * (-0.000653 + m3 * 0.000014)
        k = 0.866 + m3 * (-0.122 + m3 * kk)
        ' This keeps Exp(B*m3) from overflowing; such inputs yield 0.
        If B * m3 > 500.0F Then
            Return 0.0
        End If
        df = k - (A1 + A2 * Exp(B * m3))
        ' A negative base beam fraction yields 0 rather than a negative beam.
        If df < 0.0 Then
            Return 0.0
        End If

        'Determine zenith angle difference
        If (ktPrime(0) < -990.0 And ktPrime(2) < -990.0) Then
            mmm = 6
        Else
            If ktPrime(0) < -990.0 Or csi(0) >= 85.0 Then
                dz = Abs(ktPrime(2) - ktPrime(1))
            Else
                If ktPrime(2) < -990.0 Or csi(2) >= 85.0 Then
                    dz = Abs(ktPrime(1) - ktPrime(0))
                Else
                    dz = (Abs(ktPrime(1) - ktPrime(0)) + Abs(ktPrime(2) - ktPrime(1))) / 2.0
                End If
            End If
            mmm = 0
            ' mmm counts the Tws edges at or below dz, capped at 5; dz = 0.05 passes 0.015 and
            ' 0.035 but not 0.07, giving 2.
            Do While mmm < 5 And dz >= Tws(mmm)
                mmm += 1
            Loop
        End If
        'Determine Link Turbidity
        jjj = 0
        ' jjj bins ktPrime(1) against Tb into 0 to 5, and iii bins the zenith in degrees against
        ' Ta1. For 40 degrees iii stops at 2, because 40 >= 40 but 40 < 55.
        Do While jjj < 5 And ktPrime(1) >= Tb(jjj)
            jjj = jjj + 1
        Loop
        iii = 0
        Do While iii < 6 And csi(1) >= Ta1(iii)
            iii = iii + 1
        Loop
        'Determine Water Vapour
        If TD < -990.0 Then
            nnn = 4
        Else
            Td3 = Exp(-0.075 + 0.07 * TD)
            nnn = 1
            Do While nnn < 3 And Td3 >= TdLimits(nnn)
                nnn = nnn + 1
            Loop
        End If
        ' For ktPrime of 0.7 or more the factor is interpolated instead of read directly. cz ramps
        ' the weight of bin 5 from 0 at ktPrime 0.75 to 1 at 0.82, so ktPrime 0.785 gives cz = ctd
        ' = 0.5.
        If jjj >= 4 Then
            If ktPrime(1) >= 0.75 Then
                cz = Min(1, (ktPrime(1) - 0.75) / 0.07)
            Else
                cz = 0.0
            End If
            ctd = 1.0 - cz
            ' Zenith weights use the Ta2 nodes. If csi(1) lies below Ta2(iii), the lower node
            ' moves down one; fz then weights node iii and ftz weights iii+1. For 40 degrees iii
            ' becomes 1 and fz = (47.5-40)/(47.5-32.5) = 0.5, while at either end fz is 1.
            fwn = csi(1) - Ta2(iii)
            If fwn >= 0.0 Then
                If iii = 5 Then
                    fz = 1.0F
                Else
                    fz = (Ta2(iii + 1) - csi(1)) / (Ta2(iii + 1) - Ta2(iii))
                End If
            Else
                If iii = 0 Then
                    fz = 1.0F
                Else
                    iii -= 1
                    fz = (Ta2(iii + 1) - csi(1)) / (Ta2(iii + 1) - Ta2(iii))
                End If
            End If
            ftz = 1.0 - fz
            ' The water weights follow the same scheme on Alfa. A missing dew point gives ftd = 1,
            ' and TD = 15 (Td3 about 2.65, nnn 2) gives ftd = (3.5-2.65)/(3.5-2.5), about 0.85.
            If nnn = 4 Then
                ftd = 1.0F
            Else
                fpp = Td3 - Alfa(nnn)
                If fpp >= 0.0F Then
                    If nnn = 3 Then
                        ftd = 1.0F
                    Else
                        ftd = (Alfa(nnn + 1) - Td3) / (Alfa(nnn + 1) - Alfa(nnn))
                    End If
                Else
                    If nnn = 0 Then
                        ftd = 1.0F
                    Else
                        nnn -= 1
                        ftd = (Alfa(nnn + 1) - Td3) / (Alfa(nnn + 1) - Alfa(nnn))
                    End If
                End If
            End If
            ftdz = 1.0 - ftd
            ' Each term blends clearness bins 5 and 4 with cz and ctd, and Min holds the upper
            ' zenith and water indices at 5 and 4. Esk then combines the terms by the zenith
            ' weights and after that by the water weights.
            upp = cz * CM(5, Min(5, iii + 1), mmm, nnn) + ctd * CM(4, Min(5, iii + 1), mmm, nnn)
            dwn = cz * CM(5, iii, mmm, nnn) + ctd * CM(4, iii, mmm, nnn)
            fmp = cz * CM(5, Min(5, iii + 1), mmm, Min(4, nnn + 1)) + ctd * CM(4, Min(5, iii + 1), mmm, Min(4, nnn + 1))
            fmn = cz * CM(5, iii, mmm, Min(4, nnn + 1)) + ctd * CM(4, iii, mmm, Min(4, nnn + 1))
            fpz = fz * dwn + ftz * upp
            fpw = fz * fmn + ftz * fmp
            Esk = ftd * fpz + ftdz * fpw
        Else
            ' Below clearness bin 4, the CM entry at the four bin indices is used directly.
            Esk = CM(jjj, iii, mmm, nnn)
        End If
        ' The beam estimate scales extraterrestrial irradiance by the base fraction and the
        ' factor.
        Return INull * df * Esk

    End Function

    ''' <summary>
    ''' Follows DirInt step for step, except that the cosZ floor is 0.0521791, the airmass term uses
    ''' 93.885 and ktPrime is capped at 0.82. It also forms a clear-sky counterpart from
    ''' GlobalDefinitions.Gcs for the current dofy and hi. Cases DirInt returns 0 for leave the
    ''' function value at 0 here.
    ''' </summary>
    Function DirIndex(ByVal G3a As Single, ByVal G3b As Single, ByVal G3c As Single, ByVal Z3a As Single, ByVal Z3b As Single, ByVal Z3c As Single, ByVal TD As Single, ByVal INull As Single, ByVal TL As Single) As Single
        ' Function returns the DirIndex index based on hourly measurements at
        ' at three irradiance levels
        ' G3 - irradiance levels
        ' Z3 - sun zenith angle, zenith is the reference
        ' TD - dew point temperatures - optional
        ' INull - extaterrestrial irradiance in top of the atmosphere

        Dim G3(2), Z3(2) As Single
        G3(0) = G3a
        G3(1) = G3b
        G3(2) = G3c
        Z3(0) = Z3a
        Z3(1) = Z3b
        Z3(2) = Z3c

        Dim k, kk As Single
        Dim dz, a, m3, g1, A1, A2, B, df, Td3 As Single
        Dim ii, iFirst, iLast, jjj, iii, mmm, nnn As Short
        Dim cz, ctd, fz, ftz, ftd, ftdz, fwn, fpp, upp, dwn, fmp, fmn, fpz, fpw, Esk As Single
        Dim GcsNow, Itl, CS2, Esk2, EskClear, direct, directClear, fbiDebug As Single
        Dim kkk, lll As Short

        Static Tb() As Single = {0.24, 0.4, 0.56, 0.7, 0.8, 1.0}
        Static Ta1() = {25.0, 40.0, 55.0, 70.0, 80.0, 90.0}
        Static Tws() = {0.015, 0.035, 0.07, 0.15, 0.3, 1.0}
        Static TdLimits() = {1.0, 2.0, 3.0, 1.0E+33}
        Static Ta2() = {19.0, 32.5, 47.5, 62.5, 75.0, 82.5}
        Static Alfa() = {0.75, 1.5, 2.5, 3.5}

        Dim cosZ(2), G(2), m(2), ktPrime(2), csi(2) As Single

        'Test application range
        If G3(1) < 1.0 Or Z3(1) > Math.PI / 2.0 Then
            DirIndex = 0.0
        Else
            a = Exp(-0.1184 * (GlobalDefinitions.altitude / 1000.0F)) 'parameter for converting of the ground airmass to a specific altitude in kms
            'Calculate ground airmass for Link's turbidity
            iFirst = 0
            iLast = 2
            If G3(0) < -990.0 Or Z3(0) < -990.0 Then
                iFirst = 1
                ktPrime(0) = -999.0
            End If
            If G3(2) < -990.0 Or Z3(2) < -990.0 Then
                iLast = 1
                ktPrime(2) = -999.0
            End If
            For ii = iFirst To iLast
                cosZ(ii) = Cos(Z3(ii))
                If cosZ(ii) < 0.0 Then
                    ktPrime(ii) = -999.0
                Else
                    csi(ii) = Z3(ii) * RDTODG ' convert rad to degree
                    G(ii) = G3(ii) / (INull * Math.Max(0.0521791, cosZ(ii)))
                    m(ii) = Min(15.25, 1 / (cosZ(ii) + 0.15 * (93.885 - csi(ii)) ^ -1.253))
                    ktPrime(ii) = G(ii) / (1.031 * Exp(-1.4 / (0.9 + 9.4 / (m(ii) * a))) + 0.1) 'clearness corrected for the Kasten airmass, for Link's turbidity
                    ' The cap keeps ktPrime at most 0.82, the point where the clearness blend cz
                    ' reaches 1.
                    If ktPrime(ii) > 0.82 Then ktPrime(ii) = 0.82
                End If
            Next ii

            m3 = m(1)
            g1 = G(1)
            ' The clear-sky global value is raised to at least the measured current value, so Itl,
            ' sharing G(1)'s denominator, is never below G(1).
            GcsNow = GlobalDefinitions.Gcs(GlobalDefinitions.dofy, GlobalDefinitions.hi)
            If GcsNow < G3b Then
                GcsNow = G3b
            End If
            If (g1 <= 0.6) Then
                A1 = 0.512 + g1 * (-1.56 + g1 * (2.286 - g1 * 2.22))
                A2 = (0.37 + 0.962 * g1)
                B = -0.28 + g1 * (0.932 - g1 * 2.048)
            Else
                A1 = -5.743 + g1 * (21.77 + g1 * (-27.49 + g1 * 11.56))
                A2 = (41.4 + g1 * (-118.5 + g1 * (66.05 + g1 * 31.9)))
                B = -47.01 + g1 * (184.2 + g1 * (-222.0 + g1 * 73.81))
            End If
            Itl = GcsNow / (INull * Math.Max(0.0521791, cosZ(1)))
            CS2 = Itl * ktPrime(1) / G(1)
            kk = 0.0121 + m3 * (-0.000653 + m3 * 0.000014)
            k = 0.866 + m3 * (-0.122 + m3 * kk)
            If B * m3 > 500.0F Then
                DirIndex = 0.0
            Else
                df = k - (A1 + A2 * Exp(B * m3))
                If df < 0.0 Then
                    DirIndex = 0.0
                Else
                    ' Esk2 evaluates the same df polynomials with the clear-sky clearness Itl in
                    ' place of g1, reusing k from the current airmass.
                    If (Itl <= 0.6) Then
                        A1 = 0.512 + Itl * (-1.56 + Itl * (2.286 - Itl * 2.222))
                        A2 = (0.37 + 0.962 * Itl)
                        B = -0.28 + Itl * (0.932 - Itl * 2.048)
                    Else
                        A1 = -5.743 + Itl * (21.77 + Itl * (-27.49 + Itl * 11.56))
                        A2 = (41.4 + Itl * (-118.5 + Itl * (66.05 + Itl * 31.9)))
                        B = -47.01 + Itl * (184.2 + Itl * (-222.0 + Itl * 73.81))
                    End If
                    Esk2 = k - (A1 + A2 * Exp(B * m3))

                    'Determine zenith angle difference
                    If (ktPrime(0) < -990.0 And ktPrime(2) < -990.0) Then
                        ' kkk is the variability index for the clear-sky factor: 6 when both
                        ' neighbours are missing, otherwise 0.
                        mmm = 6
                        kkk = 6
                    Else
                        If ktPrime(0) < -990.0 Or csi(0) >= 85.0 Then
                            dz = Abs(ktPrime(2) - ktPrime(1))
                        Else
                            If ktPrime(2) < -990.0 Or csi(2) >= 85.0 Then
                                dz = Abs(ktPrime(1) - ktPrime(0))
                            Else
                                dz = (Abs(ktPrime(1) - ktPrime(0)) + Abs(ktPrime(2) - ktPrime(1))) / 2.0
                            End If
                        End If
                        mmm = 0
                        Do While mmm < 5 And dz >= Tws(mmm)
                            mmm += 1
                        Loop
                        kkk = 0
                    End If
                    'Determine Link Turbidity
                    jjj = 0
                    Do While jjj < 5 And ktPrime(1) >= Tb(jjj)
                        jjj = jjj + 1
                    Loop
                    lll = 5
                    iii = 0
                    Do While iii < 6 And csi(1) >= Ta1(iii)
                        iii = iii + 1
                    Loop
                    'Determine Water Vapour
                    If TD < -990.0 Then
                        nnn = 4
                    Else
                        Td3 = Exp(-0.075 + 0.07 * TD)
                        nnn = 1
                        Do While nnn < 3 And Td3 >= TdLimits(nnn)
                            nnn = nnn + 1
                        Loop
                    End If
                    If jjj >= 4 Then
                        If ktPrime(1) >= 0.75 Then
                            cz = Min(1, (ktPrime(1) - 0.75) / 0.07)
                        Else
                            cz = 0.0
                        End If
                        ctd = 1.0 - cz
                        fwn = csi(1) - Ta2(iii)
                        If fwn >= 0.0 Then
                            If iii = 5 Then
                                fz = 1.0F
                            Else
                                fz = (Ta2(iii + 1) - csi(1)) / (Ta2(iii + 1) - Ta2(iii))
                            End If
                        Else
                            If iii = 0 Then
                                fz = 1.0F
                            Else
                                iii -= 1
                                fz = (Ta2(iii + 1) - csi(1)) / (Ta2(iii + 1) - Ta2(iii))
                            End If
                        End If
                        ftz = 1.0 - fz
                        If nnn = 4 Then
                            ftd = 1.0F
                        Else
                            fpp = Td3 - Alfa(nnn)
                            If fpp >= 0.0F Then
                                If nnn = 3 Then
                                    ftd = 1.0F
                                Else
                                    ftd = (Alfa(nnn + 1) - Td3) / (Alfa(nnn + 1) - Alfa(nnn))
                                End If
                            Else
                                If nnn = 0 Then
                                    ftd = 1.0F
                                Else
                                    nnn -= 1
                                    ftd = (Alfa(nnn + 1) - Td3) / (Alfa(nnn + 1) - Alfa(nnn))
                                End If
                            End If
                        End If
                        ftdz = 1.0 - ftd
                        upp = cz * CM(5, Min(5, iii + 1), mmm, nnn) + ctd * CM(4, Min(5, iii + 1), mmm, nnn)
                        dwn = cz * CM(5, iii, mmm, nnn) + ctd * CM(4, iii, mmm, nnn)
                        fmp = cz * CM(5, Min(5, iii + 1), mmm, Min(4, nnn + 1)) + ctd * CM(4, Min(5, iii + 1), mmm, Min(4, nnn + 1))
                        fmn = cz * CM(5, iii, mmm, Min(4, nnn + 1)) + ctd * CM(4, iii, mmm, Min(4, nnn + 1))
                        fpz = fz * dwn + ftz * upp
                        fpw = fz * fmn + ftz * fmp
                        Esk = ftd * fpz + ftdz * fpw
                    Else
                        Esk = CM(jjj, iii, mmm, nnn)
                        ' The clear-sky factor reads clearness bin 5 with the same zenith and
                        ' water indices.
                        EskClear = CM(5, iii, kkk, nnn)
                    End If
                    ' direct is the same product DirInt returns, while directClear applies the
                    ' clear-sky fraction Esk2 and factor EskClear.
                    direct = INull * df * Esk
                    directClear = INull * Esk2 * EskClear
                    DirIndex = direct / directClear
                    If DirIndex > 1.0# Then DirIndex = 1.0#
                    fbiDebug = (GlobalDefinitions.Gcs(GlobalDefinitions.dofy, GlobalDefinitions.hi) - GlobalDefinitions.gdif(GlobalDefinitions.dofy, GlobalDefinitions.hi)) / GlobalDefinitions.sinhs
                    DirIndex = direct
                End If
            End If
        End If

    End Function

End Module
