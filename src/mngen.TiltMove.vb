' Derives, month by month, the hourly irradiance on two moving planes from horizontal global and
' diffuse data. gn1 is for a plane turned east or west toward the sun's side and tilted by at most
' 45°; gn2 is for a plane tilted 90° minus the solar elevation at the solar azimuth. Each hour
' first gets a beam value, taken from measured diffuse or, where diffuse is missing, from a
' decomposition model fed by the previous, current and next hour. Both planes are then evaluated
' with the selected tilt model after SetPlane. Monthly and annual means land in Gn1Month and
' Gn2Month, with index 12 for the year and -999 where too few hours were counted. SetDay and
' SetHour must run before any read of hs, sinhs, Azs or Zs.
Imports System.Data.SQLite
Imports System.Math
Imports MN8.Shared
Imports mndx = PVModelling.MinuteSplitter

Partial Module mngen

#Region "TILT"

    ''' <summary>
    ''' Works entirely on module-level state. It reads Gh, dh, td, I0, Gcs and rhody per day and
    ''' hour, overwrites dh and Bm where beam is capped, derived or rescaled, and fills gn1, gn2,
    ''' Gn1Month and Gn2Month. Gkh, Dkh and BMh serve only as scratch for the tilt models and end
    ''' each hour holding the values they had before it.
    ''' </summary>
    Public Sub TiltMove()

        ' Declaration of variables
        Dim m As Short
        Dim hsg, mszg, hshg As String
        Dim mszl As String
        Dim Aziges As String

        ' Counts of hours with Gh above -5: per month in 0..11 and for the whole year in 12. Short
        ' holds up to 32767, more than a year's 8784 hours.
        Dim SMcount(0 To 12) As Short
        Dim Aziorg As Single, Neigorg As Single
        Dim TiltRD As Single, TiltIK As Single
        Dim i As Single

        Dim SumDif As Single
        ' Copies of the plane orientation on entry. They are written back and applied again after
        ' the month loop, once all per-hour SetPlane calls are done.
        Dim diFlAziDeg As Single = FlAziDeg
        Dim diFlNeigDeg As Single = FlNeigDeg

        Dim BmcTerm, cBmc, BmhTerm, cBmh, aazTerm As Single

        Dim bhImp As Single

        ' Stored as its reciprocal, 1/0.3 ≈ 3.333, which is the form the Smin formula subtracts
        ' the cosine from.
        dim azismin as Single = 0.3
        azismin = 1.0F / azismin

        ' Sliding three-hour window for the decomposition models: index 0 is the previous hour, 1
        ' the current and 2 the next, with SoalLast holding the matching Zs. The -999 start means
        ' the first hour of the year has no previous value.
        Dim GhLast(2) As Double
        Dim SoalLast(2) As Double

        GhLast(0) = -999
        GhLast(1) = -999
        GhLast(2) = -999
        SoalLast(0) = -999
        SoalLast(1) = -999
        SoalLast(2) = -999
        ' Taup starts as -999 and is set per hour only in the branch that derives beam from
        ' global.
        Taup = -999

        ' Definition für Neigungswinkel und Azimutwinkel
        '-----------------------------------------
        If SHF Or (SHHF And Not SHHIF And Not GhMaxF) Then
            ' hsg is "hor" when SHF is set, or when SHHF is set without SHHIF or GhMaxF. GhMaxF
            ' alone gives "max", and anything else gives an empty string.
            hsg = "hor"
        ElseIf GhMaxF Then
            hsg = "max"
        Else
            hsg = ""
        End If
        ' Same rule as hsg but without the SHF case, so SHF alone leaves mszg empty.
        If SHHF And Not SHHIF And Not GhMaxF Then
            mszg = "hor"
        ElseIf GhMaxF Then
            mszg = "max"
        Else
            mszg = ""
        End If

        ' mszl copies mszg, except that "max" becomes "min".
        If mszg = "max" Then
            mszl = "min"
        Else
            mszl = mszg
        End If

        ' StraMonIndex 1 or 4 selects "H_"; any other value gives "G_".
        If Not (StraMonIndex = 1 Or StraMonIndex = 4) Then
            Aziges = "G_"
        Else
            Aziges = "H_"
        End If

        ' Deklarationsteil für Anisotropiemodell
        Dim Y0(0 To 7) As Single
        ' Eight ascending bounds from 1.065 to 10. Each column of ab_groesser and ab_kleiner below
        ' holds three coefficients for the bin with the same index.
        Y0(0) = 1.065
        Y0(1) = 1.23
        Y0(2) = 1.5
        Y0(3) = 1.95
        Y0(4) = 2.8
        Y0(5) = 4.5
        Y0(6) = 6.2
        Y0(7) = 10
        Dim ab_groesser(0 To 2, 0 To 7) As Single
        Dim ab_kleiner(0 To 2, 0 To 7) As Single

        ab_groesser(0, 0) = -0.008
        ab_groesser(0, 1) = 0.13
        ab_groesser(0, 2) = 0.33
        ab_groesser(0, 3) = 0.568
        ab_groesser(0, 4) = 0.873
        ab_groesser(0, 5) = 1.132
        ab_groesser(0, 6) = 1.06
        ab_groesser(0, 7) = 0.678
        ab_groesser(1, 0) = 0.588
        ab_groesser(1, 1) = 0.683
        ab_groesser(1, 2) = 0.487
        ab_groesser(1, 3) = 0.187
        ab_groesser(1, 4) = -0.392
        ab_groesser(1, 5) = -1.237
        ab_groesser(1, 6) = -1.6
        ab_groesser(1, 7) = -0.327
        ab_groesser(2, 0) = -0.062
        ab_groesser(2, 1) = -0.151
        ab_groesser(2, 2) = -0.221
        ab_groesser(2, 3) = -0.295
        ab_groesser(2, 4) = -0.362
        ab_groesser(2, 5) = -0.412
        ab_groesser(2, 6) = -0.359
        ab_groesser(2, 7) = -0.25
        ab_kleiner(0, 0) = -0.06
        ab_kleiner(0, 1) = -0.019
        ab_kleiner(0, 2) = 0.055
        ab_kleiner(0, 3) = 0.109
        ab_kleiner(0, 4) = 0.226
        ab_kleiner(0, 5) = 0.288
        ab_kleiner(0, 6) = 0.264
        ab_kleiner(0, 7) = 0.156
        ab_kleiner(1, 0) = 0.072
        ab_kleiner(1, 1) = 0.066
        ab_kleiner(1, 2) = -0.064
        ab_kleiner(1, 3) = -0.152
        ab_kleiner(1, 4) = -0.462
        ab_kleiner(1, 5) = -0.823
        ab_kleiner(1, 6) = -1.127
        ab_kleiner(1, 7) = -1.377
        ab_kleiner(2, 0) = -0.022
        ab_kleiner(2, 1) = -0.029
        ab_kleiner(2, 2) = -0.026
        ab_kleiner(2, 3) = -0.014
        ab_kleiner(2, 4) = 0.001
        ab_kleiner(2, 5) = 0.056
        ab_kleiner(2, 6) = 0.131
        ab_kleiner(2, 7) = 0.251

        ' Everything runs inside one Try, so a failure in any hour ends the whole routine.
        Try
            ' Index 12 collects annual sums, so it is zeroed once before the months, while indices
            ' 0..11 are zeroed per month.
            Gn1Month(12) = 0
            Gn2Month(12) = 0
            SMcount(12) = 0

            ' Runs once before the loops, ahead of every tilt-model call that reads rhody(dofy).
            SetAlbedoN()

            ' ================================================================================================
            ' Monatsschleife 
            For m = 0 To 11

                SMcount(m) = 0
                ' Gh BMh  Dkh und Gkh Monatsmittel
                Gn1Month(m) = 0
                Gn2Month(m) = 0
                ' SumDif restarts each month because the rescaling after the day loop compares it
                ' with that month's dhi(m).
                SumDif = 0

                ' ================================================================================================
                ' Tagesschleife

                For dofy = tnr(m + 1, sy(m + 1)) + 1 - 1 To tnr(m + 2, sy(m + 2)) - 1
                    ' Day indices run from month m's tnr entry to one before month m+1's entry, so
                    ' consecutive months cover the days without gap or overlap. SetDay must come
                    ' first so the hourly solar state belongs to this day.
                    SetDay(dofy)

                    ' Stundenschleife 
                    ' ------------------------------------------------------------------------------------------------

                    For hi = 0 To 23

                        '  Bestimmung Neigung und Orientierung anhand von Meßwerten
                        '  --------------------------------------------------------------------------------------------
                        If dh(dofy, hi) > -5 Or STyp = 1 Then

                            ' ---------------------------------------- Bmc -----------------------------------------------

                            SetHour(hi, True)

                            ' Bmcmax bestimmen WMO
                            bhImp = Beam_max(sinhs)
                            ' This branch keeps the measured diffuse; with STyp 1 it is taken even
                            ' when dh is -5 or less. Beam normal follows from Gh = dh + Bm·sinhs,
                            ' so Gh 600, dh 100 and sinhs 0.5 give 1000. With no global, or the
                            ' sun at or below the horizon, beam is 0 and dh stays as measured.
                            If Gh(dofy, hi) > 0 And sinhs > 0 Then
                                BmcTerm = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                            Else
                                BmcTerm = 0
                            End If
                            ' The beam is capped at Beam_max(sinhs), and dh is raised so the
                            ' closure still holds. If the cap in the example were 900, dh becomes
                            ' 600 − 900·0.5 = 150.
                            If BmcTerm > bhImp Then
                                BmcTerm = bhImp
                                dh(dofy, hi) = Gh(dofy, hi) - BmcTerm * sinhs
                            End If
                            ' Bm keeps the capped beam, and BmcTerm is the same value passed to
                            ' both tilt calls below.
                            Bm(dofy, hi) = BmcTerm

                            ' Ausrichtung anhand von Meßwerten für aktuelles Datum berechnen
                            If hs <= 0 Then
                                ' With the sun at or below the horizon, both moving planes get 0
                                ' and no plane or tilt model is touched.
                                gn1(dofy, hi) = 0
                                gn2(dofy, hi) = 0
                            Else

                                ' The first plane faces −90 when Azs is negative and +90
                                ' otherwise, so it turns toward the sun's half of the sky.
                                Dim skyAzimuth As Single
                                If Azs < 0 Then
                                    skyAzimuth = -90
                                Else
                                    skyAzimuth = 90
                                End If
                                Dim skyTilt As Single
                                ' Tilt in degrees is atan(tan(zenith angle)·cos(plane azimuth −
                                ' sun azimuth)), with hs and Azs in radians. For example, hs 45°
                                ' and Azs −30° give atan(1·cos(−60°)) = atan(0.5) ≈ 26.6°. hs 30°
                                ' and Azs 60° give atan(1.732·0.866) ≈ 56.3°, which the clamp
                                ' below cuts to 45°.
                                skyTilt = CSng(RDTODG * ATan(Tan(PI / 2 - hs) * Cos(skyAzimuth * DGTORD - Azs)))
                                If skyTilt < 0 Then skyTilt = skyTilt + 90
                                'Hilfsweise
                                If skyTilt < 0 Then skyTilt = 0
                                ' After folding and clamping, the tilt lies in 0..45 degrees.
                                If skyTilt > 45 Then skyTilt = 45

                                ' Abstand von FlNeig zur horizontalen Ebene bestimmen
                                If skyTilt > 0 Then
                                    Dim Smin As Single
                                    ' Smin, in radians, is an elevation limit that grows with the
                                    ' tilt and with sin|Azs|, written as cos(π/2 − |Azs|). A tilt
                                    ' of 30° gives atan(0.5 / (3.333 − 0.866)) ≈ 11.46°. With
                                    ' |Azs| at 90° the factor is 1, so Smin ≈ 0.2 rad, and any sun
                                    ' lower than about 11.5° drops the plane back to horizontal.
                                    Smin = CSng(Abs(Atan(Sin(skyTilt * DGTORD) / (azismin - Cos(skyTilt * DGTORD))) * RDTODG) * Cos(1.5707961 - Abs(Azs)) * DGTORD)

                                    If hs < Smin Then
                                        skyTilt = 0
                                    End If
                                End If

                                'Orientierung anhand von Messwerten
                                SetPlane(skyTilt, skyAzimuth)
                                ' The plane has just changed, so with SHF set rdiso is recomputed
                                ' from horizont for it and rriso becomes its complement. Both must
                                ' be current before the tilt call.
                                If SHF Then
                                    rdiso = horizont.RdZZ_numint()
                                    rriso = 1 - rdiso
                                End If

                                Dim sgkSv As Single
                                Dim sdkSv As Single
                                Dim bmhSv As Single

                                ' The tilt call's result is read from Gkh(dofy, hi) right after
                                ' it. Saving Gkh, Dkh and BMh here and restoring them afterwards
                                ' leaves those cells as they were, so the second plane starts from
                                ' the same state.
                                sgkSv = Gkh(dofy, hi)
                                sdkSv = Dkh(dofy, hi)
                                bmhSv = BMh(dofy, hi)

                                ' Tilt_model 0..3 picks the routine, each fed the same global,
                                ' diffuse, beam, SHF flag and rhody(dofy). Any other value runs
                                ' none, and gn1 then takes the unchanged Gkh.
                                Select Case Tilt_model ' <- Tiltmodel
                                    Case 0
                                        TiltPerez(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 1
                                        tilthay(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 2
                                        tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 3
                                        tiltskart(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                End Select

                                gn1(dofy, hi) = Gkh(dofy, hi)
                                Gkh(dofy, hi) = sgkSv
                                Dkh(dofy, hi) = sdkSv
                                BMh(dofy, hi) = bmhSv

                                ' Ausrichtung auf Südhorizont für aktuelles Datum berechnen
                                SetPlane(90 - RDTODG * hs, RDTODG * Azs)
                                ' The plane just set has a tilt of 90° minus the solar elevation
                                ' at the solar azimuth, both converted to degrees, so hs 30° gives
                                ' a 60° tilt. Its result, read and restored the same way, becomes
                                ' gn2.
                                If SHF Then
                                    rdiso = horizont.RdZZ_numint()
                                    rriso = 1 - rdiso
                                End If

                                sgkSv = Gkh(dofy, hi)
                                sdkSv = Dkh(dofy, hi)
                                bmhSv = BMh(dofy, hi)

                                Select Case Tilt_model
                                    Case 0
                                        TiltPerez(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 1
                                        tilthay(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 2
                                        tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 3
                                        tiltskart(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                End Select

                                gn2(dofy, hi) = Gkh(dofy, hi)
                                Gkh(dofy, hi) = sgkSv
                                Dkh(dofy, hi) = sdkSv
                                BMh(dofy, hi) = bmhSv
                            End If

                        ElseIf Gh(dofy, hi) < -9 Then

                            ' Global below -9 marks the whole hour missing. Gh turns to -999, so
                            ' the counting test below skips the hour, and gn1 and gn2 are not
                            ' written for it.
                            Gh(dofy, hi) = -999
                            dh(dofy, hi) = -999
                            Bm(dofy, hi) = -999
                            BmcTerm = -999
                            Gk = -999
                            DirK = -999
                            DifK = -999

                        Else

                            ' Here diffuse is missing but global is usable, so beam is derived
                            ' from global. The next hour's global and Zs are read first by moving
                            ' the solar state forward one hour.
                            Select Case hi

                                Case 0 To 22
                                    SetHour(hi + 1, True)

                                    GhLast(2) = Gh(dofy, hi + 1)
                                    SoalLast(2) = Zs

                                Case 23
                                    ' For hour 23 the next value is hour 0 of the following day,
                                    ' so the day is advanced to get Zs and set back to dofy right
                                    ' after.
                                    SetDay(dofy + 1)
                                    SetHour(0, True)

                                    ' On the last day, hour 0 of the same day stands in for the
                                    ' next day's value.
                                    If dofy < tnr(13, sy(13)) - 1 Then
                                        GhLast(2) = Gh(dofy + 1, 0)
                                    Else
                                        GhLast(2) = Gh(dofy, 0)
                                    End If
                                    SoalLast(2) = Zs

                                    SetDay(dofy)

                            End Select

                            ' Peeking at the next hour changed the solar state, so it is set back
                            ' to this hour before Zs, sinhs, hs and Azs are used.
                            SetHour(hi, True)

                            ' GhLast(1) is this hour's global; GhLast(0) was left by the previous
                            ' iteration.
                            GhLast(1) = Gh(dofy, hi)
                            SoalLast(1) = Zs

                            ' Ausreisser wegen vermtl. "-125-Treiber"
                            If td(dofy, hi) < -200 Then
                                ' td below -200 is passed to the models as -999, the same marker
                                ' used on entry.
                                Taup = -999
                            Else
                                Taup = td(dofy, hi)
                            End If

                            ' Modell für Berechnung der direkten Strahlung feststellen
                            Select Case diffuse_model
                                Case 0
                                    ' diffuse_model 0 and 1 use the full three-hour window plus
                                    ' Taup and I0. Model 2 uses the window without Taup, and model
                                    ' 3 uses only the current hour with Gcs.
                                    BmcTerm = DirInt2(GhLast(0), GhLast(1), GhLast(2), SoalLast(0), _
                                                      SoalLast(1), SoalLast(2), Taup, I0(dofy))
                                Case 1
                                    BmcTerm = Dir_aus(GhLast(0), GhLast(1), GhLast(2), SoalLast(0), _
                                                      SoalLast(1), SoalLast(2), Taup, I0(dofy))
                                Case 2
                                    BmcTerm = dirskart(GhLast(0), GhLast(1), GhLast(2), SoalLast(0), _
                                                       SoalLast(1), SoalLast(2), I0(dofy))
                                Case 3
                                    BmcTerm = Dir_eng(GhLast(1), SoalLast(1), I0(dofy), Gcs(dofy, hi))
                            End Select

                            ' Plausibilitätsüberprüfung für relatives Sonnenscheinverhältnis
                            ' Bmc(max)  nach WMO 

                            bhImp = Beam_max(sinhs)

                            ' Same cap as in the measured-diffuse branch.
                            If BmcTerm > bhImp Then BmcTerm = bhImp

                            ' Here dh is always recomputed from the capped beam, so Gh = dh +
                            ' Bm·sinhs holds for every derived hour. For example, Gh 400, Bm 500
                            ' and sinhs 0.6 give dh 100.
                            dh(dofy, hi) = CSng(GhLast(1) - BmcTerm * sinhs)
                            Bm(dofy, hi) = BmcTerm

                            ' From here the two moving planes are evaluated exactly as in the
                            ' measured-diffuse branch, now with the derived dh and beam.
                            If hs <= 0 Then
                                gn1(dofy, hi) = 0
                                gn2(dofy, hi) = 0
                            Else

                                Dim skyAzimuth As Single
                                If Azs < 0 Then
                                    skyAzimuth = -90
                                Else
                                    skyAzimuth = 90
                                End If
                                Dim skyTilt As Single
                                skyTilt = CSng(RDTODG * ATan(Tan(PI / 2 - hs) * Cos(skyAzimuth * DGTORD - Azs)))
                                If skyTilt < 0 Then skyTilt = skyTilt + 90
                                'Hilfsweise
                                If skyTilt < 0 Then skyTilt = 0
                                If skyTilt > 45 Then skyTilt = 45

                                ' Abstand von FlNeig zur horizontalen Ebene bestimmen
                                If skyTilt > 0 Then
                                    Dim Smin As Single
                                    Smin = CSng(Abs(Atan(Sin(skyTilt * DGTORD) / (azismin - Cos(skyTilt * DGTORD))) * RDTODG) * Cos(1.5707961 - Abs(Azs)) * DGTORD)

                                    If hs < Smin Then
                                        skyTilt = 0
                                    End If
                                End If

                                'Orientierung anhand von Messwerten
                                SetPlane(skyTilt, skyAzimuth)
                                If SHF Then
                                    rdiso = horizont.RdZZ_numint()
                                    rriso = 1 - rdiso
                                End If

                                Dim sgkSv As Single
                                Dim sdkSv As Single
                                Dim bmhSv As Single

                                sgkSv = Gkh(dofy, hi)
                                sdkSv = Dkh(dofy, hi)
                                bmhSv = BMh(dofy, hi)

                                Select Case Tilt_model
                                    Case 0
                                        TiltPerez(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 1
                                        tilthay(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 2
                                        tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 3
                                        tiltskart(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                End Select

                                gn1(dofy, hi) = Gkh(dofy, hi)
                                Gkh(dofy, hi) = sgkSv
                                Dkh(dofy, hi) = sdkSv
                                BMh(dofy, hi) = bmhSv

                                ' Ausrichtung auf Südhorizont für aktuelles Datum berechnen
                                SetPlane(90 - RDTODG * hs, RDTODG * Azs)
                                If SHF Then
                                    rdiso = horizont.RdZZ_numint()
                                    rriso = 1 - rdiso
                                End If

                                sgkSv = Gkh(dofy, hi)
                                sdkSv = Dkh(dofy, hi)
                                bmhSv = BMh(dofy, hi)

                                Select Case Tilt_model
                                    Case 0
                                        TiltPerez(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 1
                                        tilthay(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 2
                                        tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    Case 3
                                        tiltskart(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                End Select

                                gn2(dofy, hi) = Gkh(dofy, hi)
                                Gkh(dofy, hi) = sgkSv
                                Dkh(dofy, hi) = sdkSv
                                BMh(dofy, hi) = bmhSv
                            End If

                        End If

                        ' Only hours with Gh above -5 are counted. SumDif sums dh and feeds the
                        ' diffuse rescaling below.
                        If Gh(dofy, hi) > -5 Then

                            SMcount(m) = SMcount(m) + 1
                            Gn1Month(m) = Gn1Month(m) + gn1(dofy, hi)
                            Gn2Month(m) = Gn2Month(m) + gn2(dofy, hi)
                            SMcount(12) = SMcount(12) + 1
                            SumDif = SumDif + dh(dofy, hi)
                        End If

                        ' The shift into the previous-hour slot runs for every hour, missing ones
                        ' included, so an hour after a missing hour sees -999 as its predecessor.
                        GhLast(0) = Gh(dofy, hi)
                        SoalLast(0) = Zs

                    Next hi
                Next dofy

                ' Korrektur hh-Skalierung
                If STyp = 7 And dhimp Then
                    ' With STyp 7 and dhimp set, the month's mean diffuse is compared with dhi(m).
                    ' If the difference rounds to a nonzero whole value, every hour of the month
                    ' is rescaled. For example, dhi 60 against a mean of 50 gives fh = 1.2, so
                    ' each dh grows by 20%.
                    If Abs(Round(dhi(m) - SumDif / SMcount(m), 0)) > 0.5 Then
                        Dim fh As Object = dhi(m) / (SumDif / SMcount(m))
                        ' The month sums are rebuilt in the pass below, while SMcount(m) and
                        ' SMcount(12) keep the counts from the first pass.
                        Gn1Month(m) = 0
                        Gn2Month(m) = 0
                        For dofy = tnr(m + 1, sy(m + 1)) + 1 - 1 To tnr(m + 2, sy(m + 2)) - 1
                            SetDay(dofy)
                            For hi = 0 To 23
                                SetHour(hi, True)
                                ' The scaled diffuse yields a new beam by the same closure. The
                                ' beam is capped as before, and dh is lowered to match when the
                                ' cap applies.
                                dh(dofy, hi) = CSng(dh(dofy, hi) * fh)
                                'Bmc
                                'Bmcmax bestimmen WMO
                                Bm(dofy, hi) = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                                bhImp = Beam_max(sinhs)
                                If Bm(dofy, hi) > bhImp Then
                                    Bm(dofy, hi) = bhImp
                                    dh(dofy, hi) = Gh(dofy, hi) - Bm(dofy, hi) * sinhs
                                End If
                                ' The capped beam feeds the same two-plane evaluation as in the
                                ' first pass.
                                BmcTerm = Bm(dofy, hi)
                                If hs <= 0 Then
                                    gn1(dofy, hi) = 0
                                    gn2(dofy, hi) = 0
                                Else
                                    Dim skyAzimuth As Single
                                    If Azs < 0 Then
                                        skyAzimuth = -90
                                    Else
                                        skyAzimuth = 90
                                    End If
                                    Dim skyTilt As Single
                                    skyTilt = CSng(RDTODG * ATan(Tan(PI / 2 - hs) * Cos(skyAzimuth * DGTORD - Azs)))
                                    If skyTilt < 0 Then skyTilt = skyTilt + 90
                                    'Hilfsweise
                                    If skyTilt < 0 Then skyTilt = 0
                                    If skyTilt > 45 Then skyTilt = 45
                                    ' Abstand von FlNeig zur horizontalen Ebene bestimmen
                                    If skyTilt > 0 Then
                                        Dim Smin As Single
                                        Smin = CSng(Abs(Atan(Sin(skyTilt * DGTORD) / (azismin - Cos(skyTilt * DGTORD))) * RDTODG) * Cos(1.5707961 - Abs(Azs)) * DGTORD)
                                        If hs < Smin Then
                                            skyTilt = 0
                                        End If
                                    End If
                                    ' Ausrichtung anhand von Meßwerten
                                    SetPlane(skyTilt, skyAzimuth)
                                    If SHF Then
                                        rdiso = horizont.RdZZ_numint()
                                        rriso = 1 - rdiso
                                    End If
                                    Dim sgkSv As Single = Gkh(dofy, hi)
                                    Dim sdkSv As Single = Dkh(dofy, hi)
                                    Dim bmhSv As Single = BMh(dofy, hi)
                                    Select Case Tilt_model
                                        Case 0
                                            TiltPerez(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                        Case 1
                                            tilthay(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                        Case 2
                                            tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                        Case 3
                                            tiltskart(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    End Select
                                    gn1(dofy, hi) = Gkh(dofy, hi)
                                    Gkh(dofy, hi) = sgkSv
                                    Dkh(dofy, hi) = sdkSv
                                    BMh(dofy, hi) = bmhSv
                                    ' Ausrichtung auf Südhorizont für aktuelles Datum berechnen
                                    SetPlane(90 - RDTODG * hs, RDTODG * Azs)
                                    If SHF Then
                                        rdiso = horizont.RdZZ_numint()
                                        rriso = 1 - rdiso
                                    End If
                                    sgkSv = Gkh(dofy, hi)
                                    sdkSv = Dkh(dofy, hi)
                                    bmhSv = BMh(dofy, hi)
                                    Select Case Tilt_model
                                        Case 0
                                            TiltPerez(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                        Case 1
                                            tilthay(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                        Case 2
                                            tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                        Case 3
                                            tiltskart(Gh(dofy, hi), dh(dofy, hi), BmcTerm, SHF, rhody(dofy))
                                    End Select
                                    gn2(dofy, hi) = Gkh(dofy, hi)
                                    Gkh(dofy, hi) = sgkSv
                                    Dkh(dofy, hi) = sdkSv
                                    BMh(dofy, hi) = bmhSv
                                End If
                                ' Only hours with Gh above -5 add to the rebuilt sums, matching
                                ' the first pass.
                                If Gh(dofy, hi) > -5 Then
                                    Gn1Month(m) = Gn1Month(m) + gn1(dofy, hi)
                                    Gn2Month(m) = Gn2Month(m) + gn2(dofy, hi)
                                End If
                            Next hi
                        Next dofy
                    End If
                End If

                ' --------------------------------------------- Gk --------------------------------------------

                Gn1Month(12) = Gn1Month(12) + Gn1Month(m)
                Gn2Month(12) = Gn2Month(12) + Gn2Month(m)

                ' This month's totals were added to index 12 before the division below, so the
                ' annual slot stays a sum of hourly values. A month gets a mean only with more
                ' than 18 counted hours per day on average, so 31 days need at least 559 hours;
                ' otherwise it is -999.
                If SMcount(m) > Sonne.DaysPerMonth(m) * 18 Then
                    Gn1Month(m) = Gn1Month(m) / SMcount(m)
                    Gn2Month(m) = Gn2Month(m) / SMcount(m)
                Else
                    Gn1Month(m) = -999
                    Gn2Month(m) = -999
                End If

            Next m
            ' Monatsschleife Ende ==============================================================================

            If SMcount(12) > 7884 Then
                ' The year gets a mean only with more than 7884 counted hours in total. Months
                ' marked -999 still contributed their hourly sums to it.
                Gn1Month(12) = Gn1Month(12) / SMcount(12)
                Gn2Month(12) = Gn2Month(12) / SMcount(12)
            Else
                Gn1Month(12) = -999
                Gn2Month(12) = -999
            End If

            ' The entry orientation is written back and applied, with rdiso and rriso refreshed
            ' when SHF is set. This leaves the plane set from the values held before the routine
            ' ran.
            FlAziDeg = diFlAziDeg
            FlNeigDeg = diFlNeigDeg

            'Ausrichtung auf Südhorizont 2 (h_global_tilt) holen
            SetPlane(FlNeigDeg, FlAziDeg)
            If SHF Then
                rdiso = horizont.RdZZ_numint()
                rriso = 1 - rdiso
            End If

            ' --------------------------------------------------
        Catch ex As Exception
            ' Any failure is rethrown as a new Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Sub

#End Region


End Module
