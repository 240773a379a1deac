' Splits minute-resolution global horizontal irradiance into beam and diffuse parts for every
' daylight minute of a year, then optionally transposes them to a tilted or horizon-shaded plane
' and builds monthly and annual means. Each hour is processed in two passes: the first calls
' DirInt_min on a three-minute window and caps the resulting beam, and the second derives a 0 to 8
' index, recomputes the beam and hands the minute to Tilt_minute_Perez_Horizon_Mode. Results go
' into shared module arrays indexed by day of year and minute of day. SetDay and SetHour must run
' before each day and minute so the sun-position values read afterwards match.
Imports System.Math

Partial Module mngen
    Sub diffuse_dirint_horizon_mode()
        '-------------------------------------------------------------------------------
        'Berechnet wird die Diffusstrahlung und Globalstrahlung (minutenweise)
        '-------------------------------------------------------------------------------
        'Return:     DhMonth(i), BmMonth(i), gkmonth(i), DkMonth(i) (i=0..11): Mittelwerte
        '            Monate, (12): Jahresmittel

        Dim i As Short
        Dim m As Short
        ' Passed unchanged to every DirInt_min call.
        Dim ZW0 As Single = -999
        Dim Go As Single


        Dim l(2) As Single  'Tesa
        Dim Zsm(2) As Single  'Tesa
        Dim m1 As Single
        Dim beqTemp As Single
        Dim csTemp As Single
        Dim sum_dhs As Single

        ' Holds the capped beam value per day and minute, 0..365 by 0..1439, so the second pass
        ' can hand it to the tilt routine.
        Dim dssred(365, 1439) As Single
        '--------------------------------------------------------------------------------


        DhMonth(12) = 0.0#  'DhMonth: Summen über Monat
        BmMonth(12) = 0.0#
        gkmonth(12) = 0.0#
        DkMonth(12) = 0.0#
        If SHF Then
            dhhmonth(12) = 0.0#
            BmhMonth(12) = 0.0#
            ghhmonth(12) = 0.0#
        End If

        Try
            For m = 0 To 11
                DhMonth(m) = 0.0#
                BmMonth(m) = 0.0#
                gkmonth(m) = 0.0#
                DkMonth(m) = 0.0#
                If SHF Then
                    dhhmonth(m) = 0.0#
                    BmhMonth(m) = 0.0#
                    ghhmonth(m) = 0.0#
                End If
                ' The day-of-year offset from tnr plus the day within the month gives the first
                ' index of every minute array.
                dpm = DaysPerMonth(m)
                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    SetDay(dofy)
                    Go = I0(dofy)
                    For hi = 0 To 23
                        sum_dhs = 0.0
                        For i = 0 To 59
                            ' The code reads sinhs, and later hs and ws, right after this call, so
                            ' it has to run for each minute before those values are used.
                            SetHour(hi + i / 60#, False)
                            If sinhs > 0 Then
                                ' Minute 0 of the day has no predecessor, so the current minute
                                ' stands in for it.
                                If hi * 60 + i - 1 >= 0 Then
                                    l(0) = ghmi(dofy, hi * 60 + i - 1)
                                Else
                                    l(0) = ghmi(dofy, hi * 60 + i)
                                End If
                                l(1) = ghmi(dofy, hi * 60 + i)
                                ' Minute 1439 likewise reuses itself as its own successor.
                                If hi * 60 + i + 1 < 1440 Then
                                    l(2) = ghmi(dofy, hi * 60 + i + 1)
                                Else
                                    l(2) = ghmi(dofy, hi * 60 + i)
                                End If
                                Zs = Acos(sinhs)
                                Zsm(0) = Zs
                                Zsm(1) = Zs
                                ' The same zenith is passed for all three window positions rather
                                ' than one per minute.
                                Zsm(2) = Zs
                                If ghmi(dofy, hi * 60 + i) > 0 Then
                                    m1 = DirInt_min(l(0), l(1), l(2), Zsm(0), Zsm(1), Zsm(2), ZW0, Go)
                                    ' Diffuse is whatever the beam leaves of the global value on
                                    ' the horizontal plane.
                                    dhmi(dofy, hi * 60 + i) = l(1) - m1 * sinhs
                                    If m1 > 0 Then
                                        ' The beam cap starts at 1.3 times the hourly
                                        ' clear-sky-minus-diffuse difference, turned into a normal
                                        ' value by dividing by sinhs.
                                        beqTemp = 1.3 * (Gcs(dofy, hi) - gdif(dofy, hi)) / sinhs
                                        ' If that cap would leave less than 30 percent of the
                                        ' hourly diffuse, it is lowered so exactly that share
                                        ' remains, or set to zero when the global value cannot
                                        ' even cover it.
                                        If ghmi(dofy, hi * 60 + i) - beqTemp * sinhs < 0.3 * gdif(dofy, hi) Then
                                            If 0.3 * gdif(dofy, hi) < ghmi(dofy, hi * 60 + i) Then
                                                beqTemp = (ghmi(dofy, hi * 60 + i) - 0.3 * gdif(dofy, hi)) / sinhs
                                            Else
                                                beqTemp = 0.0
                                            End If
                                        End If
                                        ' The beam is cut only if it exceeds the cap, and diffuse
                                        ' is recomputed so global still equals diffuse plus beam
                                        ' times sinhs.
                                        If m1 > beqTemp Then
                                            m1 = beqTemp
                                            dhmi(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i) - m1 * sinhs
                                        End If
                                    End If
                                    dssred(dofy, hi * 60 + i) = m1
                                Else
                                    ' Daylight minutes with no global value get zero diffuse,
                                    ' tilted and beam entries.
                                    dhmi(dofy, hi * 60 + i) = 0
                                    gkmi(dofy, hi * 60 + i) = 0
                                    dkmi(dofy, hi * 60 + i) = 0
                                    dssred(dofy, hi * 60 + i) = 0.0
                                End If


                                sum_dhs = sum_dhs + dhmi(dofy, hi * 60 + i)
                            End If
                        Next i
                        sum_dhs = sum_dhs / 60
                        For i = 0 To 59
                            SetHour(hi + i / 60#, False)
                            If sinhs > 0 Then
                                'Correct Total Irradiation on Horizontal Surface
                                'Wenn DirekteStrahlung negativ Null setzen
                                If ghmi(dofy, hi * 60 + i) > 0 Then
                                    Dim bnm As Single = (1 - dhmi(dofy, hi * 60 + i) / ghmi(dofy, hi * 60 + i)) / (1 - gdif(dofy, hi) / Gcs(dofy, hi))   ' "Joe function", relationship between Joe-function and clearness index
                                    ' The index is 8 times sqrt((1 - bnm) / 0.825), rounded; for
                                    ' example bnm 0.5 gives 8 times sqrt(0.606), about 6.23, so 6.
                                    ' At bnm 1 or above it is 0.
                                    bnm = 1.15 * bnm

                                    If bnm < 1 Then
                                        bemi(dofy, hi * 60 + i) = Round(8 * Sqrt((1 - bnm) / 0.825), 0)
                                    Else
                                        bemi(dofy, hi * 60 + i) = 0
                                    End If

                                    ' Clamped to 0..8, since bnm below 1 - 0.825 would give more
                                    ' than 8.
                                    If bemi(dofy, hi * 60 + i) > 8 Then bemi(dofy, hi * 60 + i) = 8
                                    If bemi(dofy, hi * 60 + i) < 0 Then bemi(dofy, hi * 60 + i) = 0
                                    ' Below sinhs 0.01 the division would blow up the beam value,
                                    ' so it is taken as zero.
                                    If sinhs > 0.01 Then
                                        m1 = (ghmi(dofy, hi * 60 + i) - dhmi(dofy, hi * 60 + i)) / sinhs
                                    Else
                                        m1 = 0
                                    End If
                                    ' Transposition runs for any tilted plane, or for a horizontal
                                    ' plane when SHF is set; otherwise the horizontal values are
                                    ' copied straight to the tilted ones.
                                    If FlNeigDeg > 0 Or (FlNeigDeg = 0 And SHF) Then
                                        If Cos(hs) > 0 Then
                                            ' The solar azimuth cosine is clamped to -1..1 before
                                            ' Acos, and the sign of ws decides the side of south.
                                            csTemp = (sinPhicosDec * Cos(ws) - CosPhiSinDec) / Cos(hs)
                                        Else
                                            csTemp = -1
                                        End If
                                        If csTemp > 1 Then csTemp = 1
                                        If csTemp < -1 Then csTemp = -1
                                        Azs = Sign(ws) * Acos(csTemp)
                                        'Hinzufügen indirekte Strahlung
                                        Tilt_minute_Perez_Horizon_Mode(ghmi(dofy, hi * 60 + i), dhmi(dofy, hi * 60 + i), dssred(dofy, hi * 60 + i), SHF, rhody(dofy), hi + i / 60)
                                        gknhmi(dofy, hi * 60 + i) = gkmin
                                        gkmi(dofy, hi * 60 + i) = gkminHori
                                        dkmihori(dofy, hi * 60 + i) = dkminHori
                                        dkmi(dofy, hi * 60 + i) = dkmin

                                        ' The unshaded horizontal global and diffuse are saved
                                        ' before ghmi and dhmi are overwritten with the values
                                        ' returned by the tilt routine.
                                        ghminohori(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i)
                                        ghmi(dofy, hi * 60 + i) = ghmin
                                        ghmihori(dofy, hi * 60 + i) = ghminhori
                                        dhminohori(dofy, hi * 60 + i) = dhmi(dofy, hi * 60 + i)
                                        dhmi(dofy, hi * 60 + i) = dhmin
                                        dhmihori(dofy, hi * 60 + i) = dhminhori
                                    Else
                                        ghminohori(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i)
                                        dhminohori(dofy, hi * 60 + i) = dhmi(dofy, hi * 60 + i)
                                        gkmi(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i)
                                        dkmi(dofy, hi * 60 + i) = dhmi(dofy, hi * 60 + i)
                                    End If
                                Else
                                    dhmi(dofy, hi * 60 + i) = 0
                                    gkmi(dofy, hi * 60 + i) = 0
                                    dkmi(dofy, hi * 60 + i) = 0
                                    m1 = 0
                                End If

                                ' The sums include only daylight minutes, but the division below
                                ' uses every minute, so night counts as zero.
                                DhMonth(m) += dhmi(dofy, hi * 60 + i)
                                BmMonth(m) += m1
                                gkmonth(m) += gkmi(dofy, hi * 60 + i)
                                DkMonth(m) += dkmi(dofy, hi * 60 + i)
                                If SHF Then
                                    dhhmonth(m) += dhmi(dofy, hi * 60 + i)
                                    ghhmonth(m) += ghmi(dofy, hi * 60 + i)
                                    ' bnmin is a module value; it is not assigned in this routine.
                                    BmhMonth(m) += bnmin
                                End If
                                sum_dhs += dhmi(dofy, hi * 60 + i)
                            End If
                        Next i
                    Next hi
                Next dofm

                ' Dividing by all minutes of the month gives the mean, for example 31 times 24
                ' times 60, or 44640, for a 31-day month.
                DhMonth(m) /= dpm * 24 * 60
                gkmonth(m) /= dpm * 24 * 60
                DkMonth(m) /= dpm * 24 * 60
                BmMonth(m) /= dpm * 24 * 60
                If SHF Then
                    dhhmonth(m) /= dpm * 24 * 60
                    BmhMonth(m) /= dpm * 24 * 60
                    ghhmonth(m) /= dpm * 24 * 60
                End If
                ' The annual slot adds the monthly means, so each month weighs the same regardless
                ' of its length.
                gkmonth(12) += gkmonth(m)
                DkMonth(12) += DkMonth(m)
                DhMonth(12) += DhMonth(m)
                BmMonth(12) += BmMonth(m)
                If SHF Then
                    dhhmonth(12) += dhhmonth(m)
                    BmhMonth(12) += BmhMonth(m)
                    ghhmonth(12) += ghhmonth(m)
                End If
            Next m
            ' After the loop m is 12, so these lines turn the sum of monthly means into their
            ' plain average.
            DhMonth(m) /= 12
            gkmonth(m) /= 12
            DkMonth(m) /= 12
            BmMonth(m) /= 12
            If SHF Then
                dhhmonth(m) /= 12
                BmhMonth(m) /= 12
                ghhmonth(m) /= 12
            End If

        Catch e As Exception
            ' Any failure is rethrown as a new exception carrying only the original message.
            Dim Message As String = e.Message
            Throw New Exception(Message)
        End Try

    End Sub
End Module
