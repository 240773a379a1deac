' Fills in hourly beam and diffuse irradiance for a year from global horizontal data, converts
' each hour to the tilted plane when the tilt angle is positive, and builds monthly and annual
' means. Hours with measured diffuse split global directly, while hours without it derive beam
' from a chosen decomposition model using the previous, current and next hour's global and Zs.
' SetDay and SetHour set the sun values (sinhs, Zs) that the computations read, so each model call
' must follow a SetHour for the hour it describes. Results go into shared arrays indexed by day of
' year and hour, and monthly sums go into arrays whose index 12 holds the year.
Partial Module mngen

    Public Sub TiltHourDataHorizonMode()
        ' validHours counts the accumulated hours for each month at indexes 0 to 11 and for the
        ' whole year at index 12.
        Dim month As Short, BmaxV As Single, validHours(12) As Short, BmV As Single
        Try
            Dim Ug, Bg, Tg As Single
            ' ghw and anw hold global and Zs for the previous, current and next hour at indexes 0,
            ' 1 and 2; starting at -999 means the first hour of the year has no previous hour.
            Dim ghw(2), anw(2) As Double
            ghw(0) = -999
            ghw(1) = -999
            ghw(2) = -999
            anw(0) = -999
            anw(1) = -999
            anw(2) = -999
            Taup = -999
            ' Index 12 is zeroed once here and not in the month loop, because it collects the sums
            ' of all months.
            ghmonth(12) = 0
            DhMonth(12) = 0
            BmMonth(12) = 0
            gkmonth(12) = 0
            gknhmonth(12) = 0
            DkNhMonth(12) = 0
            DkMonth(12) = 0
            BmhMonth(12) = 0
            ghhmonth(12) = 0
            dhhmonth(12) = 0
            bkmonth(12) = 0
            validHours(12) = 0

            Call SetAlbedoN()
            For month = 0 To 11
                ghmonth(month) = 0
                DhMonth(month) = 0
                BmMonth(month) = 0
                gkmonth(month) = 0
                gknhmonth(month) = 0
                DkNhMonth(month) = 0
                DkMonth(month) = 0
                BmhMonth(month) = 0
                ghhmonth(month) = 0
                dhhmonth(month) = 0
                bkmonth(month) = 0
                validHours(month) = 0
                dpm = DaysPerMonth(month)
                For dofm = 0 To dpm - 1
                    ' dofy is the row used in every day-by-hour array; tnr supplies the month's
                    ' offset, and the same table gives the last day of the year at hour 23 below.
                    dofy = dofm + tnr(month + 1, sy(month + 1))
                    ' SetDay must run before SetHour so that the hour's sun values refer to this
                    ' day.
                    Call SetDay(dofy)
                    For hi = 0 To 23
                        'Beam und Diffus

                        If dh(dofy, hi) > -5 Then
                            ' A diffuse value above -5 counts as measured, so global is split
                            ' directly; sinhs and the beam cap are only valid after this SetHour
                            ' call.
                            Call SetHour(hi, True)
                            BmaxV = Beam_max(sinhs)
                            ' With no global, or with the sun at or below the horizon, beam is
                            ' zero, which also avoids dividing by a zero or negative sinhs.
                            If Gh(dofy, hi) > 0 And sinhs > 0 Then
                                BmV = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                            Else
                                BmV = 0
                            End If

                            ' Capping the beam keeps global fixed and moves the excess into
                            ' diffuse. Example: Gh 500, dh 100 and sinhs 0.5 give a beam of 800;
                            ' with a cap of 700 the beam becomes 700 and dh becomes 500 - 350 =
                            ' 150.
                            If BmV > BmaxV Then
                                BmV = BmaxV
                                dh(dofy, hi) = Gh(dofy, hi) - BmV * sinhs
                            End If
                            Bm(dofy, hi) = BmV

                            'Perez Modell Umrechnen
                            If FlNeigDeg > 0 Then
                                ' Tilt_model selects the transposition; a value outside 0 to 3
                                ' calls none of them.
                                Select Case Tilt_model
                                    Case 0 'Perez
                                        Call TiltPerezHorizonMode(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                    Case 1 'HAY
                                        Call tilthay(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                    Case 2 'Gueymard
                                        Call tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                    Case 3 'Skartveit
                                        Call tiltskart(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                End Select
                            Else
                                ' For a horizontal plane the tilted arrays are plain copies of the
                                ' horizontal values.
                                Gkh(dofy, hi) = Gh(dofy, hi)
                                Dkh(dofy, hi) = dh(dofy, hi)
                                BMh(dofy, hi) = BmV
                            End If

                        Else
                            ' Global below -9 marks a missing hour, and every value for it becomes
                            ' -999, so the averaging step skips it and the next hour sees -999 as
                            ' its previous global.
                            If Gh(dofy, hi) < -9 Then 'Fehler
                                Gh(dofy, hi) = -999
                                dh(dofy, hi) = -999
                                Bm(dofy, hi) = -999
                                BMh(dofy, hi) = -999
                                Gkh(dofy, hi) = -999
                                Dkh(dofy, hi) = -999
                                BmV = -999
                                Bg = -999
                                Ug = -999
                                Tg = -999
                            Else
                                ' Without a usable diffuse value, beam is estimated from global
                                ' alone, which needs the next hour's global and Zs in addition to
                                ' the previous ones.
                                If Gh(dofy, hi) > 0 Then
                                    Select Case hi
                                        Case 0 To 22
                                            'Interpolation
                                            Call SetHour(hi + 1, True)
                                            ' SetHour has moved to the next hour at this point, so
                                            ' Zs belongs to hour hi + 1.
                                            ghw(2) = Gh(dofy, hi + 1)
                                            anw(2) = Zs
                                        Case 23
                                            ' At hour 23 the next hour is hour 0 of the next day.
                                            ' On the last day, hour 0 of the same day is used.
                                            ' SetDay is reset to dofy afterwards.
                                            Call SetDay(dofy + 1)
                                            Call SetHour(0, True)
                                            If dofy < tnr(13, sy(13)) - 1 Then
                                                ghw(2) = Gh(dofy + 1, 0)
                                            Else
                                                ghw(2) = Gh(dofy, 0)
                                            End If
                                            anw(2) = Zs
                                            Call SetDay(dofy)
                                    End Select
                                    ' SetHour must be restored to the current hour, because the
                                    ' step above left sinhs and Zs pointing at the next hour, and
                                    ' anw(1), Beam_max and the tilt call all read them.
                                    Call SetHour(hi, True)
                                    ghw(1) = Gh(dofy, hi)
                                    anw(1) = Zs
                                    ' A td below -200 is treated as missing and is passed on as
                                    ' -999.
                                    If td(dofy, hi) < -200 Then
                                        Taup = -999
                                    Else
                                        Taup = td(dofy, hi)
                                    End If

                                    ' diffuse_model values 0 to 2 use all three hours, while 3
                                    ' uses only the current hour together with Gcs for this hour;
                                    ' any other value leaves BmV as it was from the previous hour.
                                    Select Case diffuse_model
                                        Case 0 'mit Interpolation
                                            BmV = DirInt2(ghw(0), ghw(1), ghw(2), anw(0), anw(1), anw(2), Taup, I0(dofy))

                                        Case 1
                                            BmV = Dir_aus(ghw(0), ghw(1), ghw(2), anw(0), anw(1), anw(2), Taup, I0(dofy))
                                        Case 2
                                            BmV = dirskart(ghw(0), ghw(1), ghw(2), anw(0), anw(1), anw(2), I0(dofy))
                                        Case 3
                                            BmV = Dir_eng(ghw(1), anw(1), I0(dofy), Gcs(dofy, hi))
                                    End Select

                                    BmaxV = Beam_max(sinhs)
                                    If BmV > BmaxV Then BmV = BmaxV
                                    Bm(dofy, hi) = BmV
                                    ' Diffuse is whatever global the capped beam does not explain,
                                    ' so dh + Bm * sinhs equals Gh. Example: Gh 300, beam 400 and
                                    ' sinhs 0.5 give dh 100.
                                    dh(dofy, hi) = ghw(1) - BmV * sinhs

                                    'Perez Modell Umrechnen
                                    If FlNeigDeg > 0 Then
                                        Select Case Tilt_model
                                            Case 0 'Perez
                                                Call TiltPerezHorizonMode(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                            Case 1 'HAY
                                                Call tilthay(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                            Case 2 'Gueymard
                                                Call tiltgueymard(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                            Case 3 'Skartveit
                                                Call tiltskart(Gh(dofy, hi), dh(dofy, hi), BmV, SHF, rhody(dofy))
                                        End Select
                                    Else
                                        dh(dofy, hi) = dh(dofy, hi)
                                        Bm(dofy, hi) = BmV
                                        Gkh(dofy, hi) = Gh(dofy, hi)
                                        Dkh(dofy, hi) = dh(dofy, hi)
                                        BMh(dofy, hi) = Bm(dofy, hi)
                                    End If

                                Else 'Gh<=0
                                    ' Night or zero global, and any global from -9 to 0, yields
                                    ' zero for every component.
                                    dh(dofy, hi) = 0
                                    Bm(dofy, hi) = 0
                                    Gkh(dofy, hi) = 0
                                    Dkh(dofy, hi) = 0
                                    BMh(dofy, hi) = 0
                                End If
                            End If
                        End If
                        ' Only hours with global above -5 enter the sums, and night hours with
                        ' zero global count as valid, so the means cover all valid hours and not
                        ' just daylight.
                        If Gh(dofy, hi) > -5 Then
                            'MonatsMittel
                            ghmonth(month) = ghmonth(month) + Gh(dofy, hi)
                            DhMonth(month) = DhMonth(month) + dh(dofy, hi)
                            BmMonth(month) = BmMonth(month) + Bm(dofy, hi)
                            gkmonth(month) = gkmonth(month) + Gkh(dofy, hi)
                            gknhmonth(month) = gknhmonth(month) + Gknh(dofy, hi)
                            DkNhMonth(month) = DkNhMonth(month) + Dknh(dofy, hi)
                            ghhmonth(month) = ghhmonth(month) + ghhori(dofy, hi)
                            dhhmonth(month) = dhhmonth(month) + dhhori(dofy, hi)
                            DkMonth(month) = DkMonth(month) + Dkh(dofy, hi)
                            BmhMonth(month) = BmhMonth(month) + BMh(dofy, hi)
                            validHours(month) = validHours(month) + 1
                            validHours(12) = validHours(12) + 1
                            ' bkz is this hour's tilted beam times sinhs, and bkmonth sums it just
                            ' like the other components.
                            bkz(dofy, hi) = BMh(dofy, hi) * sinhs
                            bkmonth(month) = bkmonth(month) + bkz(dofy, hi)
                        End If
                        ' This hour becomes the previous hour for the next step, across day and
                        ' month boundaries, whether it was modelled, measured or night.
                        Call SetHour(hi, True)
                        ' A missing hour stores -999 here, and the decomposition models receive
                        ' that as the previous value for the following hour.
                        ghw(0) = Gh(dofy, hi)
                        anw(0) = Zs
                    Next
                Next
                ' Raw sums are added into index 12 before the month is averaged, so the yearly
                ' mean weights every valid hour equally and still includes months that fail their
                ' own test.
                ghmonth(12) = ghmonth(12) + ghmonth(month)
                ghhmonth(12) = ghhmonth(12) + ghhmonth(month)
                dhhmonth(12) = dhhmonth(12) + dhhmonth(month)
                DhMonth(12) = DhMonth(12) + DhMonth(month)
                BmMonth(12) = BmMonth(12) + BmMonth(month)
                gkmonth(12) = gkmonth(12) + gkmonth(month)
                gknhmonth(12) = gknhmonth(12) + gknhmonth(month)
                DkNhMonth(12) = DkNhMonth(12) + DkNhMonth(month)
                DkMonth(12) = DkMonth(12) + DkMonth(month)
                BmhMonth(12) = BmhMonth(12) + BmhMonth(month)
                bkmonth(12) = bkmonth(12) + bkmonth(month)
                ' A month needs more than 18 valid hours per calendar day on average, or its means
                ' become -999. For a 30-day month that is more than 540 of 720 hours.
                If validHours(month) > Sonne.DaysPerMonth(month) * 18 Then
                    ghmonth(month) = ghmonth(month) / validHours(month)
                    ghhmonth(month) = ghhmonth(month) / validHours(month)
                    dhhmonth(month) = dhhmonth(month) / validHours(month)
                    DhMonth(month) = DhMonth(month) / validHours(month)
                    BmMonth(month) = BmMonth(month) / validHours(month)
                    gkmonth(month) = gkmonth(month) / validHours(month)
                    gknhmonth(month) = gknhmonth(month) / validHours(month)
                    DkNhMonth(month) = DkNhMonth(month) / validHours(month)
                    DkMonth(month) = DkMonth(month) / validHours(month)
                    BmhMonth(month) = BmhMonth(month) / validHours(month)
                    bkmonth(month) = bkmonth(month) / validHours(month)
                Else
                    ghmonth(month) = -999
                    ghhmonth(month) = -999
                    dhhmonth(month) = -999
                    DhMonth(month) = -999
                    BmMonth(month) = -999
                    gkmonth(month) = -999
                    gknhmonth(month) = -999
                    DkNhMonth(month) = -999
                    DkMonth(month) = -999
                    BmhMonth(month) = -999
                    bkmonth(month) = -999
                End If
            Next
            ' The year needs more than 7884 valid hours in total; this test is separate from the
            ' monthly ones, so a year can pass while some months are -999.
            If validHours(12) > 7884 Then
                ghmonth(12) = ghmonth(12) / validHours(12)
                ghhmonth(12) = ghhmonth(12) / validHours(12)
                dhhmonth(12) = dhhmonth(12) / validHours(12)
                DhMonth(12) = DhMonth(12) / validHours(12)
                BmMonth(12) = BmMonth(12) / validHours(12)
                gkmonth(12) = gkmonth(12) / validHours(12)
                gknhmonth(12) = gknhmonth(12) / validHours(12)
                DkNhMonth(12) = DkNhMonth(12) / validHours(12)
                DkMonth(12) = DkMonth(12) / validHours(12)
                BmhMonth(12) = BmhMonth(12) / validHours(12)
                bkmonth(12) = bkmonth(12) / validHours(12)
            Else
                ghmonth(12) = -999
                ghhmonth(12) = -999
                dhhmonth(12) = -999
                DhMonth(12) = -999
                BmMonth(12) = -999
                gkmonth(12) = -999
                gknhmonth(12) = -999
                DkNhMonth(12) = -999
                DkMonth(12) = -999
                BmhMonth(12) = -999
                bkmonth(12) = -999
            End If
        Catch ex As Exception
            ' Any error is rethrown as a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Sub

End Module
