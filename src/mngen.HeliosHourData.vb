' Generates minute-resolution irradiance for one hour and fills per-plane hourly irradiance
' tables. ktmin_gen6_selhours first models clear-sky irradiance for each minute of the hour. It
' then classes the hour by its clearness ratio, sun height and wind, and draws a matching
' minute-index profile from a table read from file. Finally it rescales that profile to the hour's
' mean. Each HeliosHourData routine walks a fixed set of plane orientations, sets the plane with
' SetPlane, calls HeliosTiltHour and copies Gkh into one slot of the module-wide GkHel array. All
' routines share module-level state such as dofy, hi, hs, sinhs, sunpart and the plane angles, so
' SetDay and Sonnenwinkel must run before values that depend on them are read.
Imports System.Math
Imports mn8.Shared

Partial Module mngen


    ''' <summary>
    ''' Month, day and hour are 1-based. fd(0) returns the ratio of ghi to the modelled clear-sky
    ''' hourly mean, capped at 1.2, and fd(1..60) hold minutes 0..59. ghi and Linke are ByRef and
    ''' may change for the caller: Linke below 1 becomes 2, and ghi is cut to 1.2 times the
    ''' clear-sky mean or to 0. When ghi or hs is not positive, fd(0) is 0, because the local
    ''' UnterschiedRelativ defaults to 0, and fd(1..60) stay -999.
    ''' </summary>
    Public Function ktmin_gen6_selhours(ByRef month As Int16, ByRef day As Int16, ByRef hour As Int16, ByRef ghi As Single, ByRef dewpoint As Single, ByRef windspeed As Single, ByRef Linke As Single) As mnd_class1.f61s
        Dim co, t As Short
        Dim AusstrahlungH_aW(59) As Single
        Dim DatenKTMIN_ESRA(2999, 59) As Single
        Dim aa, i, j, k, l, mo As Short
        Dim bf, bg, bh As Single
        Dim bi, bj, bk, bl, bm As Object
        Dim bn, bo, bu, c5 As Single
        Dim UnterschiedRelativ As Single
        Dim summe_hindex, summe_kihindex As Single
        Dim rndv, kimin, Max_Wiederholung As Single
        Dim kimax As Single
        Dim dummy As Single

        Dim mtktt As mnd_class1.f61s
        mtktt = New mnd_class1.f61s
        mtktt.Initialize()

        ' All 61 slots start as -999, and any minute never written keeps that marker.
        i = 0
        Do
            mtktt.fd(i) = -999
            i += 1
        Loop Until i > 60

        If Linke < 1 Then Linke = 2

        rndv = Rnd(-0.153)    'negativ und kleiner 1, um jedesmalige gleiche Zufallszahlen zu erhalten!
        ' Rnd with a negative argument reseeds so the same sequence follows. RandomSeed 0..10
        ' picks one of ten fixed seeds, and larger values give -0.053 - RandomSeed*0.001 (12 gives
        ' -0.065). A negative RandomSeed matches no Case and keeps the seed from the line above.
        Select Case RandomSeed
            Case 0, 1
                rndv = Rnd(-0.153)
            Case 2
                rndv = Rnd(-0.253)
            Case 3
                rndv = Rnd(-0.353)
            Case 4
                rndv = Rnd(-0.453)
            Case 5
                rndv = Rnd(-0.553)
            Case 6
                rndv = Rnd(-0.653)
            Case 7
                rndv = Rnd(-0.753)
            Case 8
                rndv = Rnd(-0.853)
            Case 9
                rndv = Rnd(-0.953)
            Case 10
                rndv = Rnd(-0.053)
            Case Is > 10
                rndv = Rnd(CSng(-0.053 - RandomSeed * 0.001))
        End Select

        ' FreeFile supplies an unused file number, and the whole table is read again on every
        ' call.
        aa = FreeFile()
        Try
            ' The file holds 10 ratio intervals x 5 sun-height classes x 3 wind classes x 20
            ' repetitions. Each row has three skipped values, then 60 minute indices. A read error
            ' gives error 4.
            FileOpen(aa, datadir & "ktmin_all_ESRA_WLD.txt", OpenMode.Input, OpenAccess.Read)

            ' k runs 0..2999, so the loop nesting t, co, i, j fixes the row layout that the class
            ' selection below indexes into.
            k = -1
            For t = 0 To 9
                For co = 0 To 4
                    For i = 0 To 2
                        For j = 0 To 19
                            k += 1
                            For l = 0 To 2
                                Input(aa, dummy)
                            Next

                            For l = 0 To 59
                                Input(aa, DatenKTMIN_ESRA(k, l))
                            Next
                        Next
                    Next
                Next
            Next
            FileClose(aa)
        Catch
            FileClose(aa)
            Throw New Exception("4")
        End Try


        Try
            SetAlbedoN()

            summe_hindex = 0
            Dim minalbedohmin As Single = 0.05
            Dim maxalbedohmin As Single = 1.4

            ' mo, dofm and hi are zero-based forms of the inputs, and dofy adds the value tnr
            ' gives for that month so SetDay and the sun routines get a day of year.
            mo = month - 1
            dofm = day - 1
            dofy = dofm + tnr(mo + 1, sy(mo + 1))
            hi = hour - 1
            SetDay(dofy)
            ' hx0 is read before Sonnenwinkel and hxmo after it, both from I0 for the same day.
            ' hxmo drives the clear-sky model, and hx0 sets the clamping bounds in the final
            ' scaling.
            Dim hx0 As Single = I0(dofy)
            Sonnenwinkel(hi, True)
            Dim hxmo As Single = I0(dofy)
            ' c5 is the pressure ratio from site altitude with scale height 8435.5: 1 at altitude
            ' 0, about 0.75 at 2427.
            c5 = CSng(Exp(-altitude / 8435.5))
            Taup = dewpoint
            i = 0


            ' hs here is the value set by Sonnenwinkel(hi, True), the start of the hour.
            If ghi > 0 And hs > 0 Then
                Dim temptypwind As Int16
                ' The caller's wind speed picks the class: 0 below 2, 1 from 2 to under 6, else 2.
                If windspeed < 2 Then
                    temptypwind = 0
                Else
                    If windspeed >= 2 And windspeed < 6 Then
                        temptypwind = 1
                    Else
                        temptypwind = 2
                    End If
                End If

                ' Minute j uses the sun position at hi + j/60. Minutes with sinhs at or below 0.01
                ' add nothing but still count in the division by 60.
                Dim summe_modell_min As Single = 0
                j = 0
                Do
                    Sonnenwinkel(hi + j / 60, False)
                    If sinhs > 0.01 Then
                        ' bh is hs in radians with a refraction term, bf is the relative air mass
                        ' at bh, and bg is the same air mass scaled by c5.
                        bh = CSng(hs + 0.061359 * (0.1594 + 1.123 * hs + 0.065656 * hs ^ 2) / (1 + 28.9344 * hs + 277.3971 * hs ^ 2))
                        bg = CSng(c5 / (Sin(bh) + 0.50572 * (RDTODG * bh + 6.07995) ^ (-1.6364)))
                        bf = CSng(1 / (Sin(bh) + 0.50572 * (RDTODG * bh + 6.07995) ^ (-1.6364)))
                        Dim bpINV As Single
                        ' bpINV is 1 at c5 = 1, bpINV2 at 0.75 and bpINV4 at 0.5 or below, blended
                        ' linearly in between. For example, c5 0.875 gives 0.5*1 + 0.5*bpINV2.
                        ' Altitudes below 5 use 1.
                        If altitude < 5 Then
                            bpINV = 1
                        Else
                            Dim bpINV0 As Single = 1
                            Dim bpINV2 As Single = CSng(1.248174 - 0.011997 * bf + 0.00037 * bf ^ 2)
                            Dim bpINV4 As Single = CSng(1.68219 - 0.03059 * bf + 0.00089 * bf ^ 2)
                            If c5 >= 0.75 Then
                                Dim PrH2 As Single = CSng((c5 - 0.75) / 0.25)
                                Dim PrH0 As Single = CSng((1 - c5) / 0.25)
                                bpINV = bpINV0 * PrH2 + bpINV2 * PrH0
                            Else
                                If c5 >= 0.5 Then
                                    Dim PrH4 As Single = CSng((c5 - 0.5) / 0.25)
                                    Dim PrH2 As Single = CSng((0.75 - c5) / 0.25)
                                    bpINV = bpINV2 * PrH4 + bpINV4 * PrH2
                                Else
                                    bpINV = bpINV4
                                End If
                            End If
                        End If

                        ' bo is the inverse of bpINV times an optical-thickness function of air
                        ' mass: a quartic below 20, linear from 20 up.
                        If bf < 20 Then
                            bo = CSng(1 / (bpINV * (6.625928 + 1.92969 * bf - 0.170073 * bf ^ 2 + 0.011517 * bf ^ 3 - 0.000285 * bf ^ 4)))
                        Else
                            bo = CSng(1 / (bpINV * (10.4 + 0.718 * bf)))
                        End If
                        ' The beam term falls exponentially with Linke, bg and bo, scaled by hxmo
                        ' and sunpart.
                        bn = CSng(hxmo * (Exp(-Linke * 0.8662 * bg * bo)) * sunpart)
                        ' bm, bi, bj and bk are quadratics in Linke. bi is raised so that bi*bm is
                        ' at least 0.002, and bl is the diffuse angular factor in sinhs.
                        bm = -0.015843 + 0.030543 * Linke + 0.0003797 * Linke ^ 2
                        bi = 0.26463 - 0.061581 * Linke + 0.0031408 * Linke ^ 2
                        If bi * bm < 0.002 Then
                            bi = 0.002 / bm
                        End If
                        bj = 2.0402 + 0.018945 * Linke - 0.011161 * Linke ^ 2
                        bk = -1.3025 + 0.039231 * Linke + 0.0085079 * Linke ^ 2
                        bl = bi + bj * sinhs + bk * sinhs ^ 2
                        bu = CSng(hxmo * bm * bl * sunpart)
                        ' Minute global irradiance is beam times sinhs plus diffuse, floored at
                        ' the diffuse part so a negative beam term cannot pull it lower.
                        AusstrahlungH_aW(j) = bn * sinhs + bu
                        If AusstrahlungH_aW(j) < bu Then
                            AusstrahlungH_aW(j) = bu
                        End If
                        summe_modell_min += AusstrahlungH_aW(j)
                    End If
                    j += 1
                Loop Until j > 59

                summe_modell_min = summe_modell_min / 60
                If summe_modell_min > 0 Then
                    ' For example, ghi 700 on a clear-sky mean of 500 gives 1.4, so the ratio
                    ' becomes 1.2 and ghi becomes 600.
                    UnterschiedRelativ = ghi / summe_modell_min
                    If UnterschiedRelativ > 1.2 Then
                        UnterschiedRelativ = 1.2
                        ghi = summe_modell_min * UnterschiedRelativ
                    End If
                Else
                    UnterschiedRelativ = 0
                    ghi = 0
                End If

                ' Clearness interval in steps of 0.1, clamped to 0..9: a ratio of 0.55 gives 5,
                ' and 1.2 gives 12, clamped to 9.
                Dim typIntervall As Int16 = CShort(Int(ghi / summe_modell_min / 0.1))
                If typIntervall < 0 Then typIntervall = 0
                If typIntervall > 9 Then typIntervall = 9
                ' hs still holds the elevation from the last Sonnenwinkel call (minute 59), in
                ' steps of 0.31416 rad clamped to 0..4. For example, hs 0.5 gives class 1.
                Dim typhs As Int16 = CShort(Int(hs / 0.31416))
                If typhs < 0 Then typhs = 0
                If typhs > 4 Then typhs = 4

                ' The row index follows the read order: interval*300 + sun class*60 + wind
                ' class*20 + repetition (0..19), e.g. 3, 2, 1 and 4 give row 1044. A zero in
                ' minute column 10 of repetition 4 marks a class as empty, and the class is
                ' then shifted step by step.
                If DatenKTMIN_ESRA(typIntervall * 300 + typhs * 60 + temptypwind * 20 + 4, 10) = 0 Then
                    ' Each fallback step raises the sun class or interval only below its own
                    ' limit, so a class already at that limit is tested again unchanged.
                    If typhs < 2 Then typhs += 1
                    If DatenKTMIN_ESRA(typIntervall * 300 + typhs * 60 + temptypwind * 20 + 4, 10) = 0 Then
                        If typIntervall < 5 Then typIntervall += 1
                        If DatenKTMIN_ESRA(typIntervall * 300 + typhs * 60 + temptypwind * 20 + 4, 10) = 0 Then
                            If typIntervall < 6 Then typIntervall += 1
                            If DatenKTMIN_ESRA(typIntervall * 300 + typhs * 60 + temptypwind * 20 + 4, 10) = 0 Then
                                If typhs < 3 Then typhs += 1
                                If DatenKTMIN_ESRA(typIntervall * 300 + typhs * 60 + temptypwind * 20 + 4, 10) = 0 Then
                                    If typhs < 3 Then typIntervall += 1
                                End If
                            End If
                        End If
                    End If
                End If

                i = 0
                Max_Wiederholung = 0
                Dim test As Boolean = True
                ' The loop allows up to 30 tries. After try i the score must reach 0.9 - i*0.004,
                ' so 0.896 after the first. If the limit ends the loop, the last draw is kept, not
                ' the best one.
                While (Max_Wiederholung < 0.9 - i * 0.004 Or Not test) And i < 30
                    ' Rnd() continues the seeded sequence, so the same RandomSeed and inputs
                    ' repeat the same repetitions 0..19.
                    rndv = Int(Rnd() * 20)

                    summe_hindex = 0
                    kimax = 0
                    kimin = 2

                    j = 0
                    Do
                        Sonnenwinkel(hi + j / 60, False)
                        ' Only minutes with hs above 0.01 are written, and the rest keep -999 yet
                        ' count in the division by 60. Each index is clamped to 0.05..1.4 and
                        ' multiplied by Gcsmi for this day and minute of day hi*60 + j.
                        If hs > 0.01 Then
                            summe_kihindex = DatenKTMIN_ESRA(typIntervall * 300 + typhs * 60 + temptypwind * 20 + rndv, j)
                            If summe_kihindex < minalbedohmin Then summe_kihindex = minalbedohmin
                            If summe_kihindex > maxalbedohmin Then summe_kihindex = maxalbedohmin
                            If summe_kihindex > kimax Then kimax = summe_kihindex
                            If summe_kihindex < kimin Then kimin = summe_kihindex
                            mtktt.fd(j + 1) = summe_kihindex * Gcsmi(dofy, hi * 60 + j)
                            summe_hindex += mtktt.fd(j + 1)
                        End If
                        j += 1
                    Loop Until j > 59

                    i += 1
                    summe_hindex /= 60
                    If ghi > 0 Then
                        ' For example, a mean of 360 against ghi 400 scores 0.9, which passes
                        ' after the first try.
                        Max_Wiederholung = 1 - Abs(summe_hindex - ghi) / ghi
                    Else
                        Max_Wiederholung = 1
                    End If
                End While

                Dim korfact As Single = 0
                ' If the kept draw is more than 2% off, each minute with sinhs above 0 is scaled
                ' by ghi/mean. It is then clamped between 0.05 and 1.4 times hx0*sinhs*sunpart,
                ' and other minutes become 0. Because of the clamping, the hourly mean can still
                ' differ from ghi.
                If ghi > 0 And summe_hindex > 0 Then
                    If (Abs((summe_hindex - ghi) / ghi) > 0.02) Then
                        korfact = 0
                        j = 0
                        Do
                            Sonnenwinkel(hi + j / 60, False)
                            If sinhs > 0 Then
                                mtktt.fd(j + 1) = mtktt.fd(j + 1) * (ghi / summe_hindex)
                                If mtktt.fd(j + 1) < hx0 * sinhs * sunpart * minalbedohmin Then mtktt.fd(j + 1) = hx0 * sinhs * sunpart * minalbedohmin
                                If mtktt.fd(j + 1) > hx0 * sinhs * sunpart * maxalbedohmin Then mtktt.fd(j + 1) = hx0 * sinhs * sunpart * maxalbedohmin
                                korfact += mtktt.fd(j + 1)
                            Else
                                mtktt.fd(j + 1) = CSng(0)
                            End If
                            j += 1
                        Loop Until j > 59
                        korfact /= 60
                    End If
                End If

            End If

            ' fd(0) carries the clearness ratio back with the 60 minute values.
            mtktt.fd(0) = UnterschiedRelativ

            Return mtktt
        Catch ex As Exception
            Dim Fehler As String = ex.Message
            ' FileClose with no argument closes every open file. Any failure is rethrown with the
            ' same message "4" as a read error, and the original message is not passed on.
            FileClose()
            Throw New Exception("4")
        End Try
    End Function

    ''' <summary>
    ''' Fills GkHel for four walls at azimuth -90, 0, 90 and 180, plus the horizontal. The work is
    ''' skipped when STyp is 1, SHF is off and both probe cells of GkHel are at least -990. GkHel is
    ''' not resized here, so it must already hold slot 4, day 365 and hour 23.
    ''' </summary>
    Public Sub HeliosHourData4()
        Static phiA(4) As Single
        Dim i As Short
        Dim c8 As Short

        phiA(0) = -90
        phiA(1) = 0
        phiA(2) = 90
        phiA(3) = CShort(180)
        phiA(4) = CShort(0)

        If STyp <> 1 Or SHF Or GkHel(1, 90, 12) < -990 Or GkHel(2, 270, 14) < -990 Then

            c8 = 0
            Do

                If c8 < 4 Then
                    FlNeigDeg = 90
                Else
                    FlNeigDeg = 0
                End If
                FlAziDeg = phiA(c8)
                SetPlane(FlNeigDeg, FlAziDeg)

                ' With SHF set, rdiso comes from RdZZ_numint for the current plane and rriso is
                ' its complement.
                If SHF Then
                    rdiso = (RdZZ_numint())
                    rriso = 1 - rdiso
                End If

                ' Albedo is set only for format types 24 and 36. Between latitudes -35 and 35,
                ' walls get 0.25 and the horizontal 0.2. Elsewhere the azimuth 0 wall gets 0.25
                ' north and 0.1 south, the 180 wall the reverse, and the ±90 walls 0.175.
                If Formattyp = 24 Or Formattyp = 36 Then
                    If latitude > -35 And latitude < 35 Then
                        If c8 < 4 Then
                            Fix_Albedo = 0.25
                        Else
                            Fix_Albedo = 0.2
                        End If
                    Else
                        Select Case c8
                            Case 0
                                Fix_Albedo = CSng(0.175)
                            Case 1
                                If latitude > 0 Then Fix_Albedo = CSng(0.25) Else Fix_Albedo = CSng(0.1)
                            Case 2
                                Fix_Albedo = CSng(0.175)
                            Case 3
                                If latitude > 0 Then Fix_Albedo = CSng(0.1) Else Fix_Albedo = CSng(0.25)
                            Case 4
                                Fix_Albedo = 0.2
                        End Select
                    End If
                End If

                HeliosTiltHour()

                ' The walls c8 0..3 land in slots 1..4 and the horizontal pass (c8 4) in slot 0.
                i = c8 + 1
                If i = 5 Then i = 0

                dofy = 0
                Do
                    hi = 0
                    Do

                        ' All 366 days by 24 hours are copied, with negative values stored as 0.
                        ' Only the horizontal pass also fills DkHel and BnHel.
                        If Gkh(dofy, hi) >= 0 Then
                            GkHel(i, dofy, hi) = Gkh(dofy, hi)
                        Else
                            GkHel(i, dofy, hi) = 0
                        End If
                        If c8 = 4 Then
                            DkHel(dofy, hi) = Dkh(dofy, hi)
                            BnHel(dofy, hi) = BMh(dofy, hi)
                        End If

                        hi += 1
                    Loop Until hi > 23
                    dofy += 1
                Loop Until dofy > 365

                c8 += 1
            Loop Until c8 > 4
        End If
    End Sub

    ''' <summary>
    ''' Nine planes: eight walls in 45-degree steps from -135 to 180, and the horizontal pass at c8
    ''' 8 with the never-assigned phiA(8), which is 0. ReDim clears GkHel to nine slots, and the
    ''' c8+1 shift with 9 wrapping to 0 puts the horizontal in slot 0.
    ''' </summary>
    Public Sub HeliosHourData8()
        Static phiA(8) As Single
        Dim i As Short
        Dim c8 As Short

        phiA(0) = -135
        phiA(1) = -90
        phiA(2) = -45
        phiA(3) = 0
        phiA(4) = 45
        phiA(5) = 90
        phiA(6) = 135
        phiA(7) = 180

        If STyp <> 1 Or SHF Or GkHel(1, 90, 12) < -990 Or GkHel(2, 270, 14) < -990 Then
            ReDim GkHel(8, 365, 24)

            c8 = 0
            Do

                If c8 < 8 Then
                    FlNeigDeg = 90
                Else
                    FlNeigDeg = 0
                End If
                FlAziDeg = phiA(c8)
                SetPlane(FlNeigDeg, FlAziDeg)

                If SHF Then
                    rdiso = (RdZZ_numint())
                    rriso = 1 - rdiso
                End If

                ' The Cases go by index c8. Outside the ±35 band, indices 5..8 match none and keep
                ' the previous pass's Fix_Albedo, while inside it c8 4..7 get 0.2.
                If Formattyp = 24 Then
                    If latitude > -35 And latitude < 35 Then
                        If c8 < 4 Then
                            Fix_Albedo = 0.25
                        Else
                            Fix_Albedo = 0.2
                        End If
                    Else
                        Select Case c8
                            Case 0
                                Fix_Albedo = CSng(0.175)
                            Case 1
                                If latitude > 0 Then Fix_Albedo = CSng(0.25) Else Fix_Albedo = CSng(0.1)
                            Case 2
                                Fix_Albedo = CSng(0.175)
                            Case 3
                                If latitude > 0 Then Fix_Albedo = CSng(0.1) Else Fix_Albedo = CSng(0.25)
                            Case 4
                                Fix_Albedo = 0.2
                        End Select
                    End If
                End If

                HeliosTiltHour()

                i = c8 + 1
                If i = 9 Then i = 0

                dofy = 0
                Do
                    hi = 0
                    Do

                        If Gkh(dofy, hi) >= 0 Then
                            GkHel(i, dofy, hi) = Gkh(dofy, hi)
                        Else
                            GkHel(i, dofy, hi) = 0
                        End If
                        If c8 = 8 Then
                            DkHel(dofy, hi) = Dkh(dofy, hi)
                            BnHel(dofy, hi) = BMh(dofy, hi)
                        End If

                        hi += 1
                    Loop Until hi > 23
                    dofy += 1
                Loop Until dofy > 365

                c8 += 1
            Loop Until c8 > 8
        End If
    End Sub

    ''' <summary>
    ''' Seventeen planes: sixteen walls at azimuth -180 + (c8+1)*22.5, from -157.5 to 180 (c8 7
    ''' gives 0), and the horizontal at c8 16 using the unassigned phiA(16), which is 0. Slots shift
    ''' by one, with 17 wrapping to 0.
    ''' </summary>
    Public Sub HeliosHourData16()

        Static phiA(16) As Single
        Dim i As Short
        Dim c8 As Short

        For c8 = 0 To 15
            phiA(c8) = -180 + (c8 + 1) * 22.5
        Next

        If STyp <> 1 Or SHF Or GkHel(1, 90, 12) < -990 Or GkHel(2, 270, 14) < -990 Then
            ReDim GkHel(16, 365, 24)

            c8 = 0
            Do

                If c8 < 16 Then
                    FlNeigDeg = 90
                Else
                    FlNeigDeg = 0
                End If
                FlAziDeg = phiA(c8)
                SetPlane(FlNeigDeg, FlAziDeg)

                If SHF Then
                    rdiso = (RdZZ_numint())
                    rriso = 1 - rdiso
                End If

                ' As in the eight-plane routine, outside the ±35 band indices 5..16 match no Case
                ' and keep the previous Fix_Albedo.
                If Formattyp = 24 Then
                    If latitude > -35 And latitude < 35 Then
                        If c8 < 4 Then
                            Fix_Albedo = CSng(0.25)
                        Else
                            Fix_Albedo = CSng(0.2)
                        End If
                    Else
                        Select Case c8
                            Case 0
                                Fix_Albedo = CSng(0.175)
                            Case 1
                                If latitude > 0 Then Fix_Albedo = CSng(0.25) Else Fix_Albedo = CSng(0.1)
                            Case 2
                                Fix_Albedo = CSng(0.175)
                            Case 3
                                If latitude > 0 Then Fix_Albedo = CSng(0.1) Else Fix_Albedo = CSng(0.25)
                            Case 4
                                Fix_Albedo = CSng(0.2)
                        End Select
                    End If
                End If

                HeliosTiltHour()

                i = c8 + 1
                If i = 17 Then i = 0

                dofy = 0
                Do
                    hi = 0
                    Do

                        If Gkh(dofy, hi) >= 0 Then
                            GkHel(i, dofy, hi) = Gkh(dofy, hi)
                        Else
                            GkHel(i, dofy, hi) = 0
                        End If
                        If c8 = 16 Then
                            DkHel(dofy, hi) = Dkh(dofy, hi)
                            BnHel(dofy, hi) = BMh(dofy, hi)
                        End If

                        hi += 1
                    Loop Until hi > 23
                    dofy += 1
                Loop Until dofy > 365

                c8 += 1
            Loop Until c8 > 16
        End If
    End Sub

    ''' <summary>
    ''' 153 tilted planes, indexed 0..152: nine azimuths from -90 to 90 in 22.5-degree steps times
    ''' seventeen tilts from 5 to 85. The slot equals the plane index, and this routine has no
    ''' albedo setting and no DkHel or BnHel copy.
    ''' </summary>
    Public Sub HeliosHourData154()
        Static phiA(152) As Single
        Static flneigA(152) As Single
        Dim i, g, c8 As Short

        g = 0
        ' Here i is the azimuth step and c8 the tilt in degrees. i is reused below as the plane
        ' index.
        For i = 0 To 8
            For c8 = 5 To 85 Step 5
                phiA(g) = CSng(-90 + i * 22.5)
                ' flneigA holds the tilt in degrees, and g = azimuth index*17 + tilt step, e.g. g =
                ' 20 is azimuth -67.5 with tilt 20.
                flneigA(g) = c8
                g += 1
            Next
        Next

        If STyp <> 1 Or SHF Or GkHel(1, 90, 12) < -990 Or GkHel(2, 270, 14) < -990 Then
            ReDim GkHel(152, 365, 24)

            i = 0
            Do

                FlNeigDeg = flneigA(i)
                FlAziDeg = phiA(i)
                SetPlane(FlNeigDeg, FlAziDeg)

                If SHF Then
                    rdiso = (RdZZ_numint())
                    rriso = 1 - rdiso
                End If

                HeliosTiltHour()

                dofy = 0
                Do
                    hi = 0
                    Do

                        ' Negative Gkh values are stored as 0 for all 366 days by 24 hours of each
                        ' plane.
                        If Gkh(dofy, hi) >= 0 Then
                            GkHel(i, dofy, hi) = Gkh(dofy, hi)
                        Else
                            GkHel(i, dofy, hi) = 0
                        End If

                        hi += 1
                    Loop Until hi > 23
                    dofy += 1
                Loop Until dofy > 365

                i += 1
            Loop Until i > 152
        End If
    End Sub

End Module
