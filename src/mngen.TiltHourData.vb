' Splits hourly global horizontal irradiance into beam and diffuse parts, transposes them onto the
' tilted plane and reduces them to monthly and yearly means. TiltHourData walks every month, day
' and hour. Where diffuse is present it derives beam from it; otherwise it estimates beam with a
' selected diffuse model from the previous, current and next hour. A selected tilt model then
' fills the tilted arrays. The routines share module state: dofy and hi index every array, and
' sinhs and Zs are read right after Sonne.SetDay/SetHour, so those calls must come first.
Option Strict Off
Option Explicit On
Imports MN8.Shared

Partial Module mngen


    ''' <summary>
    ''' Results go to Bm, dh, Gkh, Dkh, BMh and bkz per hour and to the *Month arrays, where index
    ''' 12 holds the year; missing values are marked -999.
    ''' </summary>
    Public Sub TiltHourData()

        Dim deZ As Short
        Dim Manz(12) As Short, bsh As Single
        Dim bc As Single
        Try
            ' DN and Zs2 hold global irradiance and zenith for the previous (0), current (1) and
            ' next (2) hour; -999 marks "no previous hour" for the very first hour.
            Dim by As Single, counter As Single, da As Single, DN(2) As Double, Zs2(2) As Double
            DN(0) = -999.0
            DN(1) = -999.0
            DN(2) = -999.0
            Zs2(0) = -999.0
            Zs2(1) = -999.0
            Zs2(2) = -999.0
            Taup = -999.0!
            ghmonth(12) = 0.0!
            DhMonth(12) = 0.0!
            BmMonth(12) = 0.0!
            gkmonth(12) = 0.0!
            DkMonth(12) = 0.0!
            BmhMonth(12) = 0.0!
            Manz(12) = 0
            Call Sonne.SetAlbedoN()
            For deZ = 0 To 11
                ghmonth(deZ) = 0.0! : DhMonth(deZ) = 0.0! : BmMonth(deZ) = 0.0! : gkmonth(deZ) = 0.0! : DkMonth(deZ) = 0.0! : Manz(deZ) = 0
                dpm = Sonne.DaysPerMonth(deZ)
                For dofm = 0 To dpm - 1
                    ' The day index is dofm plus the month's start offset from tnr, so days of all
                    ' months share one Gh/dh row range.
                    dofy = dofm + tnr(deZ + 1, CInt(sy(deZ + 1)))
                    Call Sonne.SetDay(dofy)
                    For hi = 0 To 23
                        ' Diffuse above -5 counts as measured, so beam is derived from it instead
                        ' of estimated.
                        If dh(dofy, hi) > -5.0! Then
                            Call Sonne.SetHour(hi, True)
                            bsh = Sonne.Beam_max(sinhs)
                            If Gh(dofy, hi) > 0.0! And sinhs > 0.0! Then
                                ' Beam normal is the horizontal beam share divided by sin of sun
                                ' height; e.g. G=500, D=200, sinhs=0.5 gives bc=600.
                                bc = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                            Else
                                bc = 0.0!
                            End If
                            ' When bc exceeds the clear-sky maximum it is capped, and diffuse is
                            ' recomputed so G = D + B·sinhs still holds; with a cap of 550 the
                            ' example gives dh = 500 - 275 = 225.
                            If bc > bsh Then bc = bsh : dh(dofy, hi) = Gh(dofy, hi) - bc * sinhs
                            Bm(dofy, hi) = bc
                            ' Only a tilted plane runs a tilt model; a flat plane copies the
                            ' horizontal values into the tilted arrays.
                            If FlNeigDeg > 0.0! Then
                                'Tilt_model muss im Call bestimmt werden, weil
                                'in globaldefinitions hour_am und hour_pm auftreten
                                'welche von 0 bis 23 laufen und nicht 0 bis 12
                                'wie in der Sonne-Library
                                Select Case Tilt_model
                                    Case 0
                                        Call TiltPerez(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                    Case 1
                                        Call tilthay(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                    Case 2
                                        Call tiltgueymard(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                    Case 3
                                        Call tiltskart(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                End Select
                            Else
                                Gkh(dofy, hi) = Gh(dofy, hi)
                                Dkh(dofy, hi) = dh(dofy, hi)
                                BMh(dofy, hi) = bc
                            End If
                        Else
                            ' Gh below -9 marks the whole hour as missing; setting every output to
                            ' -999 keeps it out of the sums below, which need Gh > -5.
                            If Gh(dofy, hi) < -9.0! Then
                                Gh(dofy, hi) = -999.0! : dh(dofy, hi) = -999.0! : Bm(dofy, hi) = -999.0! : BMh(dofy, hi) = -999.0!
                                Gkh(dofy, hi) = -999.0! : Dkh(dofy, hi) = -999.0! : bc = -999.0! : counter = -999.0! : by = -999.0! : da = -999.0!
                            Else
                                ' Positive global without diffuse gets an estimated beam; any
                                ' other value here (night) gives zeros.
                                If Gh(dofy, hi) > 0.0! Then
                                    Select Case hi
                                        Case 0 To 22
                                            Call Sonne.SetHour(hi + 1, True)
                                            DN(2) = Gh(dofy, hi + 1)
                                            Zs2(2) = Zs
                                        Case 23
                                            Call Sonne.SetDay(dofy + 1)
                                            Call Sonne.SetHour(0, True)
                                            If dofy < tnr(13, sy(13)) - 1 Then DN(2) = Gh(dofy + 1, 0) Else DN(2) = Gh(dofy, 0)
                                            Zs2(2) = Zs
                                            Call Sonne.SetDay(dofy)
                                    End Select

                                    Call Sonne.SetHour(hi, True)
                                    DN(1) = Gh(dofy, hi)
                                    Zs2(1) = Zs
                                    ' Dew points td below -200 are passed on in Taup as missing (-999).
                                    If td(dofy, hi) < -200.0! Then Taup = -999.0! Else Taup = td(dofy, hi)
                                    ' Models 0 to 2 use the three-hour window and the dew point;
                                    ' model 3 uses only the current hour with Gcs.
                                    Select Case diffuse_model
                                        Case 0
                                            bc = DirInt2(DN(0), DN(1), DN(2), Zs2(0), Zs2(1), Zs2(2), Taup, Sonne.I0(dofy))
                                        Case 1
                                            bc = Dir_aus(DN(0), DN(1), DN(2), Zs2(0), Zs2(1), Zs2(2), Taup, Sonne.I0(dofy))
                                        Case 2
                                            bc = dirskart(DN(0), DN(1), DN(2), Zs2(0), Zs2(1), Zs2(2), Sonne.I0(dofy))
                                        Case 3
                                            bc = Dir_eng(CSng(DN(1)), Zs2(1), Sonne.I0(dofy), Gcs(dofy, hi))
                                    End Select
                                    ' The estimate is capped like the measured case, and diffuse
                                    ' is then the remainder of global.
                                    bsh = Sonne.Beam_max(sinhs)
                                    If bc > bsh Then bc = bsh
                                    Bm(dofy, hi) = bc
                                    dh(dofy, hi) = DN(1) - bc * sinhs
                                    If FlNeigDeg > 0.0! Then
                                        Select Case Tilt_model
                                            Case 0
                                                Call TiltPerez(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                            Case 1
                                                Call tilthay(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                            Case 2
                                                Call tiltgueymard(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                            Case 3
                                                Call tiltskart(Gh(dofy, hi), dh(dofy, hi), bc, SHF, rhody(dofy))
                                        End Select
                                    Else
                                        dh(dofy, hi) = dh(dofy, hi)
                                        Bm(dofy, hi) = bc
                                        Gkh(dofy, hi) = Gh(dofy, hi)
                                        Dkh(dofy, hi) = dh(dofy, hi)
                                        BMh(dofy, hi) = Bm(dofy, hi)
                                    End If
                                Else
                                    dh(dofy, hi) = 0.0! : Bm(dofy, hi) = 0.0! : Gkh(dofy, hi) = 0.0! : Dkh(dofy, hi) = 0.0! : BMh(dofy, hi) = 0.0!
                                End If
                            End If
                        End If
                        ' Only hours with valid global are summed and counted; Manz(12) counts
                        ' hours across the whole year.
                        If Gh(dofy, hi) > -5.0 Then
                            ghmonth(deZ) += Gh(dofy, hi) : DhMonth(deZ) += dh(dofy, hi) : BmMonth(deZ) += Bm(dofy, hi)
                            gkmonth(deZ) += Gkh(dofy, hi) : DkMonth(deZ) += Dkh(dofy, hi) : BmhMonth(deZ) += BMh(dofy, hi)
                            Manz(deZ) += 1 : Manz(12) += 1
                            ' bkz is the tilted beam value scaled by sin of sun height and is
                            ' summed into bkmonth.
                            bkz(dofy, hi) = BMh(dofy, hi) * sinhs
                            bkmonth(deZ) += bkz(dofy, hi)
                        End If
                        ' The current hour becomes the "previous" slot for the next pass. Because
                        ' DN(0) is not reset, the window carries across day and month borders.
                        Call Sonne.SetHour(hi, True)
                        DN(0) = Gh(dofy, hi)
                        Zs2(0) = Zs
                    Next hi
                Next dofm
                ' Year sums take the monthly sums before these are turned into means.
                ghmonth(12) += ghmonth(deZ) : DhMonth(12) += DhMonth(deZ) : BmMonth(12) += BmMonth(deZ) : gkmonth(12) += gkmonth(deZ) : DkMonth(12) += DkMonth(deZ)
                BmhMonth(12) += BmhMonth(deZ)
                bkmonth(12) += bkmonth(deZ)
                ' A month gets a mean only with more than 18 valid hours per day on average, e.g.
                ' over 558 for 31 days; otherwise it is set to -999.
                If Manz(deZ) > (Sonne.DaysPerMonth(deZ) * 18) Then
                    ghmonth(deZ) /= Manz(deZ) : DhMonth(deZ) /= Manz(deZ) : BmMonth(deZ) /= Manz(deZ) : gkmonth(deZ) /= Manz(deZ) : DkMonth(deZ) /= Manz(deZ)
                    BmhMonth(deZ) /= Manz(deZ)
                    bkmonth(deZ) /= Manz(deZ)
                Else
                    ghmonth(deZ) = -999.0! : DhMonth(deZ) = -999.0! : BmMonth(deZ) = -999.0! : gkmonth(deZ) = -999.0! : DkMonth(deZ) = -999.0!
                    BmhMonth(deZ) = -999.0!
                    bkmonth(deZ) = -999.0!
                End If
            Next deZ

            ' The year mean needs more than 7884 valid hours, otherwise all year values become
            ' -999.
            If Manz(12) > 7884 Then
                ghmonth(12) /= Manz(12) : DhMonth(12) /= Manz(12) : BmMonth(12) /= Manz(12) : gkmonth(12) /= Manz(12) : DkMonth(12) /= Manz(12) : BmhMonth(12) /= Manz(12)
                bkmonth(12) /= Manz(12)
            Else
                ghmonth(12) = -999.0! : DhMonth(12) = -999.0! : BmMonth(12) = -999.0! : gkmonth(12) = -999.0!
                DkMonth(12) = -999.0! : BmhMonth(12) = -999.0! : bkmonth(12) = -999.0!
            End If
        Catch ex As Exception
            ' Only the message is kept; the original exception type and stack trace are not passed
            ' on.
            Dim exMessage As String = ex.Message
            Throw New Exception(exMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Transposes one hour onto the plane using clearness bins with circumsolar and
    ''' horizon-brightening factors. With MitHori it also computes horizon-shaded values. Plain
    ''' results go to Gknh/Dknh and shaded results to Gkh/Dkh. Parameters are Object, so with Option
    ''' Strict Off the arithmetic below is late-bound.
    ''' </summary>
    Public Sub TiltPerezHorizonMode(ByVal Gh As Object, ByVal DH As Object, _
                        ByVal beam As Object, ByVal MitHori As Object, ByVal rhox As Object)
        Dim Aor As Single, lagr As Single, lage As Single, epsilon As Single
        Dim f1mu As Single, f2mu As Single, bhHori As Single, circHori As Single
        Dim ghHoriValue As Single, ThetaHori As Single, circFlat As Single, ghVal As Single

        ' The direct component uses the stored beam normal Bm, not the beam parameter, so horizon
        ' scaling of beam does not reach dirk.
        Dim beamNormal As Single = Bm(dofy, hi)

        Dim diffc(7) As Single
        diffc(0) = 1.065
        diffc(1) = 1.23
        diffc(2) = 1.5
        diffc(3) = 1.95
        diffc(4) = 2.8
        diffc(5) = 4.5
        diffc(6) = 6.2
        diffc(7) = 10

        ' Row 0 of each table is the constant, row 1 multiplies eht and row 2 multiplies Zs,
        ' giving f1mu from f00 and f2mu from f01.
        Dim f00(2, 7) As Single, f01(2, 7) As Single
        f00(0, 0) = -0.008
        f00(0, 1) = 0.13
        f00(0, 2) = 0.33
        f00(0, 3) = 0.568
        f00(0, 4) = 0.873
        f00(0, 5) = 1.132
        f00(0, 6) = 1.06
        f00(0, 7) = 0.678
        f00(1, 0) = 0.588
        f00(1, 1) = 0.683
        f00(1, 2) = 0.487
        f00(1, 3) = 0.187
        f00(1, 4) = -0.392
        f00(1, 5) = -1.237
        f00(1, 6) = -1.6
        f00(1, 7) = -0.327
        f00(2, 0) = -0.062
        f00(2, 1) = -0.151
        f00(2, 2) = -0.221
        f00(2, 3) = -0.295
        f00(2, 4) = -0.362
        f00(2, 5) = -0.412
        f00(2, 6) = -0.359
        f00(2, 7) = -0.25

        f01(0, 0) = -0.06
        f01(0, 1) = -0.019
        f01(0, 2) = 0.055
        f01(0, 3) = 0.109
        f01(0, 4) = 0.226
        f01(0, 5) = 0.288
        f01(0, 6) = 0.264
        f01(0, 7) = 0.156
        f01(1, 0) = 0.072
        f01(1, 1) = 0.066
        f01(1, 2) = -0.064
        f01(1, 3) = -0.152
        f01(1, 4) = -0.462
        f01(1, 5) = -0.823
        f01(1, 6) = -1.127
        f01(1, 7) = -1.377
        f01(2, 0) = -0.022
        f01(2, 1) = -0.029
        f01(2, 2) = -0.026
        f01(2, 3) = -0.014
        f01(2, 4) = 0.001
        f01(2, 5) = 0.056
        f01(2, 6) = 0.131
        f01(2, 7) = 0.251

        ' No global or no diffuse gives zero tilted output and an early exit; the horizon arrays
        ' keep their old values.
        If Gh <= 0.0 Or DH <= 0.0 Then
            dirk = 0.0! : difk = 0.0! : gk = 0.0!
            BMh(dofy, hi) = 0.0! : Gkh(dofy, hi) = 0.0! : Dkh(dofy, hi) = 0.0!
            Exit Sub
        End If


        If sinhs <= 0.0 Then beam = 0.0

        lage = sinhs
        Aor = CSng(ktp * (Zs ^ 3))
        ' E.g. beam 600, DH 200 and Aor 0 give epsilon 4, which passes the bounds up to 2.8 and
        ' stops at 4.5, so i = 5.
        epsilon = CSng((1.0 + (beam / DH) + Aor) / (1.0 + Aor))
        Dim eht As Single, fp As Single, xx As Single
        Dim i As Single

        eht = DH * am / Sonne.I0(dofy)

        i = 0
        Do While i < 7 And epsilon >= diffc(i)
            i += 1
        Loop

        'COMPUTE THE CORRECTION FACTORS TO THE CIRCUMSOLAR RADIATION

        f1mu = f00(0, i) + f00(1, i) * eht + f00(2, i) * Zs
        f2mu = f01(0, i) + f01(1, i) * eht + f01(2, i) * Zs

        ' Cosine of the incidence angle on the plane; clamping to 0..1 removes sun behind the
        ' plane.
        CosTheta = sinhs * cosflneig + cosHs * sinflneig * Math.Cos(Azs - flazi)
        If CosTheta > 1.0! Then CosTheta = 1.0!
        If CosTheta < 0.0! Then CosTheta = 0.0!
        lagr = CosTheta

        ' The floor on sun height keeps the circumsolar ratio lagr/lage bounded for a low sun.
        If lage < 0.087 Then lage = 0.087!
        If MitHori Then
            'Skydome solar obstructions

            ThetaHori = horizont.SunShine(hi + 0.5, dofy)

            circHori = DH * f1mu * ThetaHori * lagr / lage

            dirkHori = beam * lagr * ThetaHori

            'SCALING OF CIRCUMSOLAR SIZE TO HORIZON
            beam = beam * ThetaHori

            xx = sinhs
            If xx > 1 Then xx = 1
            If xx < 0 Then xx = 0
            circFlat = DH * f1mu * ThetaHori * xx / lage

            bhHori = beam * xx


            ghHoriValue = (bhHori + (rdiso0 * (1.0 - f1mu)) * DH + circFlat) / (1 - rhox * RrIso0)

            'SOLAR ENERGY COMING FROM AN UNIFORM CLOUDESS SKY AND FROM THE GROUND
            'INCLUDE CIRCUMSOLAR RADIATION WITH A RELATIVE SIZE SCALED TO THE HORIZON
            ghhori(dofy, hi) = ghHoriValue
            dhhori(dofy, hi) = ghHoriValue - bhHori

        End If

        'DIRECT COMPONENT
        If sinhs <= 0.0 Then
            ' With the sun down there is no circumsolar or direct part on the plane.
            fp = 0.0! : dirk = 0.0!
            ghVal = Gh
        Else
            fp = DH * f1mu * (lagr / lage)
            dirk = beamNormal * lagr
            ghVal = Gh
        End If

        Dim dummy, Fl_sin, Fl_cos As Single
        Dim wall() As Single

        'Aufruf der Funktionen mit der Berechnung der 3 Quadranten
        wall = GetPlane_main(FlNeigDeg, FlAziDeg)
        'Rückgabewerte in Variablen
        dummy = wall(0)
        ' wall(0) weights the isotropic diffuse, wall(2) weights the f2 term and wall(1) weights
        ' the ground-reflected global in difk below.
        Fl_sin = wall(1)
        Fl_cos = wall(2)

        'Jetzt geht es an die orientierten Werte
        difk = (dummy * (1.0 - f1mu) + f2mu * Fl_cos) * DH + rhox * Fl_sin * ghVal + fp

        ' The horizon variant uses the rdiso/rriso factors and the shaded horizontal global;
        ' without MitHori it is overwritten two lines down.
        difkHori = (rdiso * (1.0 - f1mu) + f2mu * sinflneig) * DH + rhox * rriso * ghHoriValue + circHori

        gk = dirk + difk
        gkHori = dirkHori + difkHori
        ' Without a horizon the horizon terms were never set, so the plain values are stored.
        If Not MitHori Then gkHori = gk : difkHori = difk

        'Rückschreiben der orientierten Strahlungswerte in globaldefinitions-Arrays
        Gknh(dofy, hi) = gk
        ' Gkh and Dkh get the horizon-shaded values, which equal the plain ones when MitHori is
        ' off.
        Gkh(dofy, hi) = gkHori
        Dknh(dofy, hi) = difk
        Dkh(dofy, hi) = difkHori
        BMh(dofy, hi) = beam
    End Sub

End Module
