' Splits each hour's global horizontal irradiance Gh into diffuse dh and beam normal Bm for the
' whole year, then builds monthly and yearly means in module arrays whose slot 12 holds the year.
' Hours that already have a diffuse value derive their beam from Gh and dh. Hours with only Gh get
' their beam from the model chosen by diffuse_model, fed with the previous, current and next
' hour's Gh and zenith. Each month whose mean diffuse differs from dhiori by more than 3% is
' rescaled and summed again. The code reads sinhs and Zs right after Sonne.SetDay and SetHour, so
' those calls must come first.
Option Strict Off
Option Explicit On
Imports System.Math
Imports enums

Partial Module mngen

    Public Sub DiffuseBeam2()
        Dim tagcount As Short
        Dim countstunden(12) As Short
        Dim bm0 As Single, bmE As Single
        Try
            Dim E0max As Single
            ' Slot 0 holds the previous hour, slot 1 the current hour and slot 2 the next hour,
            ' with -999 marking an unknown neighbour. These arrays are set only once, so slot 0
            ' carries over across day and month boundaries, and only the first hour of the year
            ' sees -999.
            Dim tau1(2) As Double, zenit(2) As Double
            tau1(0) = -999.0#
            tau1(1) = -999.0#
            tau1(2) = -999.0#
            zenit(0) = -999.0#
            zenit(1) = -999.0#
            zenit(2) = -999.0#
            Taup = -999.0#
            ' Slot 12 of every monthly array and of countstunden accumulates the year and is reset
            ' once here, while slots 0 to 11 are reset at the start of their month.
            ghmonth(12) = 0.0#
            DhMonth(12) = 0.0#
            BmMonth(12) = 0.0#
            gkmonth(12) = 0.0#
            DkMonth(12) = 0.0#
            BmhMonth(12) = 0.0#
            bkmonth(12) = 0.0#
            ghhmonth(12) = 0.0#
            dhhmonth(12) = 0.0#

            countstunden(12) = 0
            Sonne.SetAlbedoN()
            Dim prstd, prstd2 As Single
            Dim mo As Short
            For mo = 0 To 11
                ghmonth(mo) = 0.0#
                DhMonth(mo) = 0.0#
                BmMonth(mo) = 0.0#
                gkmonth(mo) = 0.0#
                DkMonth(mo) = 0.0#
                bkmonth(mo) = 0.0#
                BmhMonth(mo) = 0.0#
                ghhmonth(mo) = 0.0#
                dhhmonth(mo) = 0.0#
                countstunden(mo) = 0
                ' Days run from tnr of month mo+1 up to one before tnr of month mo+2, so
                ' consecutive months cover the day indices without overlap.
                For dofy = tnr(mo + 1, sy(mo + 1)) + 1 - 1 To tnr(mo + 2, sy(mo + 2)) - 1

                    Sonne.SetDay(dofy)
                    tagcount = 0
                    For hi = 0 To 23
                        ' An hour with a diffuse value above -5 keeps the measured split and needs
                        ' no model.
                        If dh(dofy, hi) > -5 Then
                            Sonne.SetHour(hi, True)
                            E0max = Sonne.Beam_max(sinhs)
                            If (Gh(dofy, hi) > 0 And sinhs > 0) Then
                                ' Beam normal is the horizontal beam Gh - dh divided by sinhs;
                                ' with Gh or sinhs not positive the beam is set to 0, which also
                                ' avoids dividing by a zero or negative sine.
                                bm0 = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                            Else
                                bm0 = 0
                            End If
                            ' Example: Gh 800, dh 100 and sinhs 0.5 give bm0 1400; with E0max 1000
                            ' the beam is clamped to 1000 and dh becomes 800 - 500 = 300, so Gh =
                            ' dh + Bm·sinhs still holds.
                            If bm0 > E0max Then 'harte Korrektur der neuen Aufteilung, wenn E0max überschritten wird. 
                                bm0 = E0max
                                dh(dofy, hi) = Gh(dofy, hi) - bm0 * sinhs
                            End If
                            Bm(dofy, hi) = bm0
                            'SHF
                            If SHF Then
                                Call Horizonhour(Gh(dofy, hi), dh(dofy, hi), bm0, rhody(dofy))
                            End If
                        Else
                            ' Without a usable diffuse value, a Gh below -9 marks a missing hour:
                            ' every component becomes -999, and the Gh > -5 test below leaves the
                            ' hour out of the sums.
                            If Gh(dofy, hi) < (-9) Then ' Nachttagsabfrage Monatsabfrage
                                Gh(dofy, hi) = -999.0#
                                dh(dofy, hi) = -999.0#
                                Bm(dofy, hi) = -999.0#
                                bm0 = -999.0#
                                bmE = -999.0#
                                prstd = -999.0#
                                prstd2 = -999.0#
                            Else

                                ' Looks up the following hour's Gh and zenith for the models; for
                                ' hour 23 the sun is moved to hour 0 of the next day and then set
                                ' back to dofy.
                                Select Case hi
                                    Case 0 To 22
                                        Sonne.SetHour(hi + 1, True)
                                        tau1(2) = Gh(dofy, hi + 1)
                                        zenit(2) = Zs
                                    Case 23
                                        Sonne.SetDay(dofy + 1)
                                        Sonne.SetHour(0, True)
                                        ' On the last day of the year there is no next day in Gh,
                                        ' so that day's own hour 0 is used instead, while the
                                        ' zenith still comes from day dofy + 1.
                                        If dofy < tnr(13, sy(13)) - 1 Then
                                            tau1(2) = Gh(dofy + 1, 0)
                                        Else
                                            tau1(2) = Gh(dofy, 0)
                                        End If
                                        zenit(2) = Zs
                                        Sonne.SetDay(dofy)
                                End Select
                                Sonne.SetHour(hi, True)
                                tau1(1) = Gh(dofy, hi)
                                zenit(1) = Zs

                                ' Values below -200 are passed on as -999, the same unknown marker
                                ' used for the neighbour hours.
                                If td(dofy, hi) < -200 Then
                                    Taup = -999
                                Else
                                    Taup = td(dofy, hi)
                                End If

                                ' Engerer uses only the current hour together with Gcs, while the
                                ' other three models also take the previous and next hour. If
                                ' diffuse_model matches no case, bm0 keeps its value from the
                                ' previous hour.
                                Select Case diffuse_model
                                    Case emdiffuseModel.Engerer
                                        bm0 = Dir_eng(tau1(1), zenit(1), Sonne.I0(dofy), Gcs(dofy, hi))
                                    Case emdiffuseModel.DIRINT2
                                        bm0 = DirInt2(tau1(0), tau1(1), tau1(2), zenit(0), zenit(1), zenit(2), Taup, Sonne.I0(dofy))
                                    Case emdiffuseModel.Dir_aus
                                        bm0 = Dir_aus(tau1(0), tau1(1), tau1(2), zenit(0), zenit(1), zenit(2), Taup, Sonne.I0(dofy))
                                    Case emdiffuseModel.DirIntSkart
                                        bm0 = dirskart(tau1(0), tau1(1), tau1(2), zenit(0), zenit(1), zenit(2), Sonne.I0(dofy))
                                End Select

                                ' Example: Gh 600, capped bm0 900 and sinhs 0.4 give dh = 600 -
                                ' 360 = 240.
                                E0max = Sonne.Beam_max(sinhs)
                                If bm0 > E0max Then bm0 = E0max
                                dh(dofy, hi) = tau1(1) - bm0 * sinhs
                                Bm(dofy, hi) = bm0
                                'SHF
                                If SHF Then
                                    Call Horizonhour(Gh(dofy, hi), dh(dofy, hi), bm0, rhody(dofy))
                                Else
                                    BMh(dofy, hi) = Bm(dofy, hi)
                                End If

                            End If
                        End If

                        'Zähler der auswertbaren Globalstrahlungswerte
                        If Gh(dofy, hi) > -5 Then
                            AddHourToMonthSums(mo, countstunden)
                            If SHF Then tagcount = tagcount + 1 'SHF

                        End If
                        ' This hour becomes the previous one for the next hour, whether it was
                        ' modelled or measured. Every hour except a missing one (Gh -999) has set
                        ' Zs to this hour above.
                        tau1(0) = Gh(dofy, hi)
                        zenit(0) = Zs
                    Next hi
                    If (SHF And tagcount > 20) Then
                    End If

                Next dofy
                'Erweiterung Kernaussage passt dir zu gh Sa 9.7.11, d-Korrektur Monatsweise
                If dhiori(mo) > 0 And DhMonth(mo) > 0 And countstunden(mo) > 18 Then
                    ' Example: dhiori 110 against a mean dh of 100 gives prstd 1.1; |1 - 1.1| =
                    ' 0.1 exceeds 0.03, so every positive dh of the month is scaled by 1.1.
                    prstd = dhiori(mo) / (DhMonth(mo) / countstunden(mo))
                    If Abs(1 - prstd) > 0.03 Then

                        ghmonth(mo) = 0.0#
                        DhMonth(mo) = 0.0#
                        BmMonth(mo) = 0.0#
                        bkmonth(mo) = 0.0#
                        BmhMonth(mo) = 0.0#
                        ghhmonth(mo) = 0.0#
                        dhhmonth(mo) = 0.0#
                        ' The month's hours are removed from the year count before the loop below
                        ' counts them again, so countstunden(12) remains the sum of the months.
                        countstunden(12) -= countstunden(mo)
                        countstunden(mo) = 0

                        For dofy = tnr(mo + 1, sy(mo + 1)) + 1 - 1 To tnr(mo + 2, sy(mo + 2)) - 1
                            Sonne.SetDay(dofy)
                            For hi = 0 To 23
                                Sonne.SetHour(hi, True)

                                ' Scaling then clamping at Gh keeps the beam from going negative.
                                ' Example: dh 200, Gh 210, prstd 1.1 gives 220, clamped to 210,
                                ' and Bm becomes 0. When sinhs is not positive, Bm keeps its
                                ' earlier value.
                                If dh(dofy, hi) > 0 Then
                                    dh(dofy, hi) = dh(dofy, hi) * prstd
                                    If dh(dofy, hi) > Gh(dofy, hi) Then
                                        dh(dofy, hi) = Gh(dofy, hi)
                                    End If
                                    If sinhs > 0 Then
                                        Bm(dofy, hi) = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                                    End If
                                    If SHF Then
                                        bm0 = Bm(dofy, hi)
                                        Call Horizonhour(Gh(dofy, hi), dh(dofy, hi), bm0, rhody(dofy))
                                    Else
                                        BMh(dofy, hi) = Bm(dofy, hi)
                                    End If
                                End If

                                'Zähler der auswertbaren Globalstrahlungswerte
                                If Gh(dofy, hi) > -5 Then
                                    AddHourToMonthSums(mo, countstunden)
                                End If
                            Next hi
                        Next dofy
                    End If
                End If
                'END Erweiterung Kernaussage passt dir zu gh Sa 9.7.11, d-Korrektur Monatsweise
                ghmonth(12) += ghmonth(mo)
                DhMonth(12) += DhMonth(mo)
                BmMonth(12) += BmMonth(mo)
                bkmonth(12) += bkmonth(mo)
                BmhMonth(12) += BmhMonth(mo)
                ' A month is averaged only if it has more than 18 counted hours per day, for
                ' example more than 558 when DaysPerMonth returns 31; otherwise its means become
                ' -999.
                If countstunden(mo) > Sonne.DaysPerMonth(mo) * 18 Then
                    ghmonth(mo) = ghmonth(mo) / countstunden(mo)
                    DhMonth(mo) = DhMonth(mo) / countstunden(mo)
                    BmMonth(mo) = BmMonth(mo) / countstunden(mo)
                    bkmonth(mo) = bkmonth(mo) / countstunden(mo)
                    BmhMonth(mo) = BmhMonth(mo) / countstunden(mo)
                Else
                    ghmonth(mo) = -999.0#
                    DhMonth(mo) = -999.0#
                    BmMonth(mo) = -999.0#
                    bkmonth(mo) = -999.0#
                    BmhMonth(mo) = -999.0#
                End If

                'Globalmittelwerte als SHF in Kanal 12 lagern   
                If SHF Then
                    ghhmonth(12) += ghhmonth(mo)
                    dhhmonth(12) += dhhmonth(mo)
                    If countstunden(mo) > Sonne.DaysPerMonth(mo) * 18 Then
                        ghhmonth(mo) = ghhmonth(mo) / countstunden(mo)
                        dhhmonth(mo) = dhhmonth(mo) / countstunden(mo)
                    Else
                        ghhmonth(mo) = -999.0#
                        dhhmonth(mo) = -999.0#
                    End If
                End If
            Next mo
            ' Yearly means need more than 7884 counted hours in total; otherwise the year slot
            ' becomes -999.
            If countstunden(12) > 7884 Then
                ghmonth(12) = ghmonth(12) / countstunden(12)
                DhMonth(12) = DhMonth(12) / countstunden(12)
                BmMonth(12) = BmMonth(12) / countstunden(12)

                bkmonth(12) = bkmonth(12) / countstunden(12)
                BmhMonth(12) = BmhMonth(12) / countstunden(12)
            Else
                ghmonth(12) = -999.0#
                DhMonth(12) = -999.0#
                BmMonth(12) = -999.0#
                bkmonth(12) = -999.0#
                BmhMonth(12) = -999.0#
            End If
            If SHF Then
                If countstunden(12) > 7884 Then
                    ghhmonth(12) = ghhmonth(12) / countstunden(12)
                    dhhmonth(12) = dhhmonth(12) / countstunden(12)
                Else
                    ghhmonth(12) = -999.0#
                    dhhmonth(12) = -999.0#
                End If
            End If
        Catch ex As Exception
            ' The error is rethrown as a plain Exception that carries only the message, so callers
            ' cannot catch it by its original type.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds hour hi of day dofy to the sums of month and to its hour count in hours (slot 12
    ''' counts the year).
    ''' </summary>
    Private Sub AddHourToMonthSums(month As Short, hours() As Short)
        ' The hour comes from the shared dofy and hi rather than from parameters, so this must be
        ' called inside the hour loop while they point at the hour being counted.
        ghmonth(month) = ghmonth(month) + Gh(dofy, hi)
        DhMonth(month) = DhMonth(month) + dh(dofy, hi)
        BmMonth(month) = BmMonth(month) + Bm(dofy, hi)
        hours(month) = hours(month) + 1
        ' Every call also counts the hour for the year, which is why the monthly correction
        ' subtracts a month's count before summing that month again.
        hours(12) = hours(12) + 1 'Jahreszähler
        ' With SHF the horizontal beam bkz comes from the horizon-corrected Gkh and Dkh filled by
        ' Horizonhour; otherwise it is simply Gh - dh.
        If SHF Then 'SHF
            ghhmonth(month) = ghhmonth(month) + Gkh(dofy, hi)
            dhhmonth(month) = dhhmonth(month) + Dkh(dofy, hi)
            BmhMonth(month) = BmhMonth(month) + BMh(dofy, hi)
            bkz(dofy, hi) = Gkh(dofy, hi) - Dkh(dofy, hi)
        Else
            BmhMonth(month) = BmhMonth(month) + Bm(dofy, hi)
            bkz(dofy, hi) = Gh(dofy, hi) - dh(dofy, hi)
        End If
        ' bkz is stored per hour and also added to the month, so bkmonth sums the same horizontal
        ' beam that the hour keeps.
        bkmonth(month) = bkmonth(month) + bkz(dofy, hi)
    End Sub

End Module
