' Splits hourly global irradiance into diffuse and beam parts for each month of the year, then
' builds monthly and yearly averages from them. DiffuseBeam2HorizonMode walks every day and hour
' of each month. It takes measured diffuse where present and otherwise estimates the beam with the
' model chosen by diffuse_model. It then optionally rescales a month's diffuse toward dhiori and
' finally divides the sums by valid-hour counts. AddHourToMonthSumsHorizonMode adds one hour to
' the sums and uses the shared dofy and hi that the main loop sets. Slot 12 of every monthly array
' holds the yearly value.
Imports System.Math
Partial Module mngen

    Public Sub DiffuseBeam2HorizonMode()

        Dim iGMD As Short
        Dim Maxi As Single
        Dim Sum As Single

        Dim kh(12) As Short 'this array takes the number of valid hourly values in each month
        Dim BiSum As Single
        Dim BmValue As Single
        Dim Bh As Single

        Try
            ' Three-hour window for the beam models: index 0 is the previous hour, 1 the current
            ' and 2 the next. -999 marks a missing value. Index 0 is declared outside the month
            ' loop, so it carries over from the last hour of the previous month.
            Dim Ghdummy(2) As Double
            Dim Zsdummy(2) As Double
            Ghdummy(0) = -999
            Ghdummy(1) = -999
            Ghdummy(2) = -999
            Zsdummy(0) = -999
            Zsdummy(1) = -999
            Zsdummy(2) = -999
            Taup = -999
            ' Slot 12 gathers year totals, so it must start at zero before any month is added.
            ghmonth(12) = 0
            DHMonth(12) = 0
            BmMonth(12) = 0
            gkmonth(12) = 0
            DkMonth(12) = 0
            BmhMonth(12) = 0
            bkmonth(12) = 0
            ghhmonth(12) = 0
            DhhMonth(12) = 0
            kh(12) = 0
            SetAlbedoN()
            iGMD = 0
            Do
                ghmonth(iGMD) = 0
                DHMonth(iGMD) = 0
                BmMonth(iGMD) = 0
                gkmonth(iGMD) = 0
                DkMonth(iGMD) = 0
                bkmonth(iGMD) = 0
                BmhMonth(iGMD) = 0
                ghhmonth(iGMD) = 0
                DhhMonth(iGMD) = 0
                kh(iGMD) = 0
                ' The "+1 - 1" cancels, so each month covers days from tnr(iGMD+1, ...) up to one
                ' before tnr(iGMD+2, ...).
                For dofy = tnr(iGMD + 1, sy(iGMD + 1)) + 1 - 1 To tnr(iGMD + 2, sy(iGMD + 2)) - 1
                    SetDay(dofy)
                    Dim Reihe As Short = 0

                    For hi = 0 To 23
                        ' A diffuse value above -5 counts as measured, so the beam is derived from
                        ' it rather than modelled.
                        If dh(dofy, hi) > -5 Then
                            SetHour(hi, True)
                            Maxi = Beam_max(sinhs)
                            ' Example: Gh 500, dh 100 and sinhs 0.5 give a beam of 800. If
                            ' Beam_max returns 700, the beam becomes 700 and dh is raised to 500 -
                            ' 350 = 150, which keeps Gh = dh + beam·sinhs.
                            If Gh(dofy, hi) > 0 And sinhs > 0 Then
                                BmValue = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                            Else
                                BmValue = 0
                            End If
                            If BmValue > Maxi Then
                                BmValue = Maxi
                                dh(dofy, hi) = Gh(dofy, hi) - BmValue * sinhs
                            End If
                            Bm(dofy, hi) = BmValue
                            If SHF Then
                                HorizonhourHorizonMode(Gh(dofy, hi), dh(dofy, hi), BmValue, rhody(dofy))
                            End If
                        Else
                            ' Global below -9 marks the whole hour as missing, so Gh, dh and Bm
                            ' all become -999 and the hour is never counted.
                            If Gh(dofy, hi) < -9 Then
                                Gh(dofy, hi) = -999
                                dh(dofy, hi) = -999
                                Bm(dofy, hi) = -999
                                BmValue = -999
                                BiSum = -999
                                Sum = -999
                                Bh = -999
                            Else
                                ' Looks ahead to the next hour's Gh and Zs. For hour 23 this reads
                                ' hour 0 of the next day. On the last day it falls back to hour 0 of
                                ' the same day.
                                Select Case hi
                                    Case 0 To 22
                                        SetHour(hi + 1, True)
                                        Ghdummy(2) = Gh(dofy, hi + 1)
                                        Zsdummy(2) = Zs
                                    Case 23
                                        SetDay(dofy + 1)
                                        SetHour(0, True)
                                        If dofy < tnr(13, sy(13)) - 1 Then
                                            Ghdummy(2) = Gh(dofy + 1, 0)
                                        Else
                                            Ghdummy(2) = Gh(dofy, 0)
                                        End If
                                        Zsdummy(2) = Zs
                                        SetDay(dofy)
                                End Select
                                ' Restores the current hour after the look-ahead. This matters
                                ' because Zs and sinhs must belong to this hour for the window and
                                ' for Beam_max.
                                SetHour(hi, True)
                                Ghdummy(1) = Gh(dofy, hi)
                                Zsdummy(1) = Zs
                                ' A td below -200 is passed to the models as -999.
                                If td(dofy, hi) < -200 Then
                                    Taup = -999
                                Else
                                    Taup = td(dofy, hi)
                                End If
                                Select Case diffuse_model

                                    Case 0 'Dirint2
                                        BmValue = DirInt2(CSng(Ghdummy(0)), CSng(Ghdummy(1)), CSng(Ghdummy(2)), CSng(Zsdummy(0)), CSng(Zsdummy(1)), CSng(Zsdummy(2)), Taup, I0(dofy))

                                    Case 1  'Aus - Diffint
                                        BmValue = Dir_aus(CSng(Ghdummy(0)), CSng(Ghdummy(1)), CSng(Ghdummy(2)), CSng(Zsdummy(0)), CSng(Zsdummy(1)), CSng(Zsdummy(2)), Taup, I0(dofy))

                                    Case 2  'Skartveit
                                        BmValue = dirskart(CSng(Ghdummy(0)), CSng(Ghdummy(1)), CSng(Ghdummy(2)), CSng(Zsdummy(0)), CSng(Zsdummy(1)), CSng(Zsdummy(2)), I0(dofy))

                                    Case 3 'engerer
                                        ' This model uses only the current hour, plus Gcs for the
                                        ' same hour, rather than the three-hour window.
                                        BmValue = Dir_eng(CSng(Ghdummy(1)), CSng(Zsdummy(1)), I0(dofy), Gcs(dofy, hi))
                                End Select
                                Maxi = Beam_max(sinhs)
                                If BmValue > Maxi Then
                                    BmValue = Maxi
                                End If
                                ' Diffuse is the remainder after the clamped beam, so global,
                                ' diffuse and beam stay consistent.
                                dh(dofy, hi) = CSng(Ghdummy(1) - BmValue * sinhs)
                                Bm(dofy, hi) = BmValue
                                If SHF Then
                                    Call HorizonhourHorizonMode(Gh(dofy, hi), dh(dofy, hi), BmValue, rhody(dofy))
                                Else
                                    BMh(dofy, hi) = Bm(dofy, hi)
                                End If
                            End If
                        End If

                        ' Only hours with global above -5 enter the sums and counts.
                        If Gh(dofy, hi) > -5 Then
                            AddHourToMonthSumsHorizonMode(iGMD, kh)
                            If SHF Then
                                Reihe += 1
                            End If
                        End If
                        ' Shifts the current hour into the "previous" slot. Zs here always belongs
                        ' to hour hi, because SetHour(hi) ran last unless Gh was set to -999.
                        Ghdummy(0) = Gh(dofy, hi)
                        If Gh(dofy, hi) = -999 Then
                            Zsdummy(0) = -999
                        Else
                            Zsdummy(0) = Zs
                        End If

                    Next hi
                Next dofy
                'monthly correction of the diffuse radiation (improve monthly means)
                If dhiori(iGMD) > 0 And DHMonth(iGMD) > 0 And kh(iGMD) > 18 Then
                    ' Ratio of the reference diffuse mean to the computed mean. Example: dhiori 60
                    ' against 5000 over 100 hours (mean 50) gives Bias 1.2. This step runs only
                    ' when more than 18 hours were counted.
                    Dim Bias As Single
                    Bias = dhiori(iGMD) / (DHMonth(iGMD) / kh(iGMD))
                    ' Only a deviation above 3% triggers the rescale and recount. Otherwise the
                    ' sums from the first pass stand.
                    If Abs(1 - Bias) > 0.03 Then
                        ghmonth(iGMD) = 0
                        DHMonth(iGMD) = 0
                        BmMonth(iGMD) = 0
                        bkmonth(iGMD) = 0
                        BmhMonth(iGMD) = 0
                        ghhmonth(iGMD) = 0
                        DhhMonth(iGMD) = 0
                        ' Removes this month's hours from the year count, because the second pass
                        ' adds them again through AddHourToMonthSumsHorizonMode.
                        kh(12) -= kh(iGMD)
                        kh(iGMD) = 0
                        For dofy = tnr(iGMD + 1, sy(iGMD + 1)) + 1 - 1 To tnr(iGMD + 2, sy(iGMD + 2)) - 1
                            SetDay(dofy)
                            For hi = 0 To 23
                                SetHour(hi, True)
                                ' Only positive diffuse is scaled, for example 100 becoming 120
                                ' with Bias 1.2. It is then capped at global. Bm is recomputed
                                ' only when sinhs is above 0; otherwise the earlier beam stays.
                                If dh(dofy, hi) > 0 Then
                                    dh(dofy, hi) = dh(dofy, hi) * Bias
                                    If dh(dofy, hi) > Gh(dofy, hi) Then
                                        dh(dofy, hi) = Gh(dofy, hi)
                                    End If
                                    If sinhs > 0 Then
                                        Bm(dofy, hi) = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                                    End If
                                End If
                                If Gh(dofy, hi) > -5 Then
                                    If SHF Then
                                        BmValue = Bm(dofy, hi)
                                        HorizonhourHorizonMode(Gh(dofy, hi), dh(dofy, hi), BmValue, rhody(dofy))
                                    End If
                                    AddHourToMonthSumsHorizonMode(iGMD, kh)
                                End If
                            Next hi
                        Next dofy
                    End If
                End If
                ' Year totals take the month sums before they are turned into averages.
                ghmonth(12) += ghmonth(iGMD)
                DHMonth(12) += DHMonth(iGMD)
                BmMonth(12) += BmMonth(iGMD)
                bkmonth(12) += bkmonth(iGMD)
                BmhMonth(12) += BmhMonth(iGMD)
                ' A month is averaged only with more than days·18 valid hours. A 31-day month
                ' needs at least 559; below that, the month's values become -999.
                If kh(iGMD) > DaysPerMonth(iGMD) * 18 Then
                    ghmonth(iGMD) /= kh(iGMD)
                    DHMonth(iGMD) /= kh(iGMD)
                    BmMonth(iGMD) /= kh(iGMD)
                    bkmonth(iGMD) /= kh(iGMD)
                    BmhMonth(iGMD) /= kh(iGMD)
                Else
                    ghmonth(iGMD) = -999
                    DHMonth(iGMD) = -999
                    BmMonth(iGMD) = -999
                    bkmonth(iGMD) = -999
                    BmhMonth(iGMD) = -999
                End If
                If SHF Then
                    ghhmonth(12) += ghhmonth(iGMD)
                    DhhMonth(12) += DhhMonth(iGMD)
                    If kh(iGMD) > DaysPerMonth(iGMD) * 18 Then  'days*18 for one hour value per month
                        ghhmonth(iGMD) /= kh(iGMD)
                        DhhMonth(iGMD) /= kh(iGMD)
                    Else
                        ghhmonth(iGMD) = -999
                        DhhMonth(iGMD) = -999
                    End If
                End If
                iGMD += 1
            Loop While iGMD <= 11
            ' The yearly average needs more than 7884 valid hours; otherwise it is -999.
            If kh(12) > 7884 Then
                ghmonth(12) /= kh(12)
                DHMonth(12) /= kh(12)
                BmMonth(12) /= kh(12)
                bkmonth(12) /= kh(12)
                BmhMonth(12) /= kh(12)
            Else
                ghmonth(12) = -999
                DHMonth(12) = -999
                BmMonth(12) = -999
                bkmonth(12) = -999
                BmhMonth(12) = -999
            End If
            If SHF Then
                If kh(12) > 7884 Then
                    ghhmonth(12) /= kh(12)
                    DhhMonth(12) /= kh(12)
                Else
                    ghhmonth(12) = -999
                    DhhMonth(12) = -999
                End If
            End If
        Catch ex As Exception
            ' Rethrows as a plain Exception that carries only the original message.
            Dim msg As String = ex.Message
            Throw New Exception(msg)
        End Try

    End Sub

    ''' <summary>
    ''' Adds hour hi of day dofy to the sums of month and to its hour count in hours (slot 12
    ''' counts the year). With SHF the horizon values make up the horizontal sums and the beam.
    ''' </summary>
    Private Sub AddHourToMonthSumsHorizonMode(month As Short, hours() As Short)
        ' The hours array is the caller's kh, so these increments update its counts directly.
        ghmonth(month) = ghmonth(month) + Gh(dofy, hi)
        DHMonth(month) = DHMonth(month) + dh(dofy, hi)
        BmMonth(month) = BmMonth(month) + Bm(dofy, hi)
        hours(month) += 1
        hours(12) += 1
        If SHF Then
            ghhmonth(month) = ghhmonth(month) + ghhori(dofy, hi)
            DhhMonth(month) = DhhMonth(month) + dhhori(dofy, hi)
            BmhMonth(month) = BmhMonth(month) + BMh(dofy, hi)
            ' With SHF the beam part is taken from Gkh - Dkh; without it, from Gh - dh. Either
            ' value is stored in bkz and then summed into bkmonth.
            bkz(dofy, hi) = Gkh(dofy, hi) - Dkh(dofy, hi)
        Else
            BmhMonth(month) = BmhMonth(month) + Bm(dofy, hi)
            bkz(dofy, hi) = Gh(dofy, hi) - dh(dofy, hi)
        End If
        bkmonth(month) = bkmonth(month) + bkz(dofy, hi)
    End Sub
End Module
