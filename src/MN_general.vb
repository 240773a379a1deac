' Builds yearly solar, temperature and PV arrays day by day, hour by hour and minute by minute,
' and looks up city tables and latitude/longitude boxes. All routines read and write shared
' module-level arrays and counters (dofy, hi, dpm, tnr, sy, Sonne) instead of passing results
' back. dofy and hi double as loop variables, so Dir_eng, which reads Gh and builds its time term
' from dofy and hi, must run while the caller has them set. calc_pv and calc_pv_min read hourly
' ta, Gh and Gkh and, for minutes, ghmi and gkmi, which must be filled beforehand.
' ttdistr_ip_future instead fills rdtF from database rows by distance-weighting several stations.
Partial Module mngen


'#######################################################################################################################
    Sub ttdistr_ip_future(ByVal RadiusF As Single, ByVal nnF As Int16, ByVal urban_city As String, ByVal stadist1 As Single, ByVal stadist2 As Single, ByVal stadist3 As Single, ByVal stadist4 As Single, ByVal stadist5 As Single, ByVal stadist6 As Single, ByVal staname1 As String, ByVal staname2 As String, ByVal staname3 As String, ByVal staname4 As String, ByVal staname5 As String, ByVal staname6 As String)
        'ttdistr_ip interpoliert zwischen tages- und stationswerten im RDT file für Dateien: distr_xxxx_ur raum- und tageweise
        Dim sa, i, j As Int16
        Dim arg1, argu As String
        Dim rowa, rowb As DataRow()
        ' Packing the six names and distances into arrays lets the loops below index station sa;
        ' only the first nnF entries are read.
        Dim staname(6) As String
        Dim stadist(6) As Single
        staname(0) = staname1
        staname(1) = staname2
        staname(2) = staname3
        staname(3) = staname4
        staname(4) = staname5
        staname(5) = staname6
        stadist(0) = stadist1
        stadist(1) = stadist2
        stadist(2) = stadist3
        stadist(3) = stadist4
        stadist(4) = stadist5
        stadist(5) = stadist6
        Dim strSQL, strSQLb As String
        Dim stadistr As Single
        ' Per station it holds the 329 values later written to rdtF(4..332): row a Feld7–Feld162
        ' at 4–159, row b Feld7–Feld166 at 160–319, ttub1–ttub12 at 320–331 and ttuby at 332.
        Dim val(6, 332) As Single
        Dim zform As Single
        Dim strSQL0607 As String = ""
        Dim strSQL0608 As String = ""
        Dim zerr(4) As String
        Dim cityPart As String = ""

        ' Only letters, digits and underscores from urban_city reach the table-name suffix.
        ' Nothing gives an empty suffix.
        If urban_city IsNot Nothing Then
            For Each ch As Char In urban_city
                If Char.IsLetterOrDigit(ch) Or ch = "_"c Then cityPart &= ch
            Next
        End If

        ' Scenarios 1 and 2 read the r45 table pair and any other scenX reads the r85 pair. Each
        ' pair has a daily table (ua) and a 00UTC table (ub).
        If scenX = 1 Or scenX = 2 Then
            strSQL = "SELECT * FROM distr_4655_r45_ua" & cityPart
            strSQLb = "SELECT * FROM distr_4655_r45_ub" & cityPart
        Else
            strSQL = "SELECT * FROM distr_4655_r85_ua" & cityPart
            strSQLb = "SELECT * FROM distr_4655_r85_ub" & cityPart
        End If
        Dim dataa As Object = cityDbHelper.GetDataTable(strSQL, "stations")
        Dim datab As Object = cityDbHelper.GetDataTable(strSQLb, "stations")
        Dim centr As Boolean
        Dim weightSum, F1i As Single

        For sa = 0 To nnF - 1
            ' The filter puts the station name into the expression unquoted, so it must be text
            ' that DataTable.Select can compare with wmonr, such as a number.
            strSQL = "wmonr = " + staname(sa)
            arg1 = strSQL
            argu = "wmonr DESC"
            rowa = dataa.Select(arg1, argu, DataViewRowState.CurrentRows)
            rowb = datab.Select(arg1, argu, DataViewRowState.CurrentRows)
            If rowa.Length > 0 Then
                ' Only the first station supplies the identity and position fields rdtF(0..3). The
                ' interpolated fields start at index 4.
                If sa = 0 Then
                    rdtF(0) = rowa(0)("wmonr"): rdtF(1) = rowa(0)("lon"): rdtF(2) = rowa(0)("lat"): rdtF(3) = rowa(0)("alt")
                End If
                j = 4
                For i = 7 To 162    'vom Tagesdatensatz übernommen (bis ta0)
                    val(sa, j) = rowa(0)("Feld" + CStr(i))
                    j += 1
                Next i
                For i = 7 To 166      'zumindest vom 00UTC-Datensatz bis prec
                    val(sa, j) = rowb(0)("Feld" + CStr(i))
                    j += 1
                Next i
                For i = 1 To 12      'ttub vom 00UTC-Datensatz
                    val(sa, j) = rowb(0)("ttub" + CStr(i))
                    j += 1
                Next i
                val(sa, j) = rowb(0)("ttuby")  'ttuby vom 00UTC-Datensatz
            End If
        Next sa
        ' Inverse-distance weights use d = distance/RadiusF and weight (1−d)²/d². For example,
        ' RadiusF 100 with stations at 20 and 50 gives d 0.2 → 16 and d 0.5 → 1, so weightSum is
        ' 17 and the shares are 16/17 and 1/17. A station at d = 1 gets weight 0.
        centr = False
        weightSum = 0.0
        For sa = 0 To nnF - 1
            stadistr = stadist(sa) / RadiusF
            ' A zero distance would divide by zero, so the loop stops at the first co-located
            ' station and keeps its index in i. That station's values are then copied without
            ' weighting.
            If stadistr = 0 Then
                centr = True
                i = sa
                Exit For
            End If
            weightSum += (1 - stadistr) ^ 2 / stadistr ^ 2
        Next sa

        ' Each weight is divided by weightSum so that the shares of the nnF stations add up to 1
        ' for every index from 4 to 332.
        For j = 4 To 333 - 1
            F1i = 0
            For sa = 0 To nnF - 1
                If centr Then Exit For
                stadistr = stadist(sa) / RadiusF
                zform = (1 - stadistr) ^ 2 / stadistr ^ 2 / weightSum
                F1i += val(sa, j) * zform
            Next sa
            If centr Then F1i = val(i, j)
            rdtF(j) = F1i
        Next j
    End Sub

'#######################################################################################################################
    Friend Function variability(ByVal G3a As Single, ByVal G3b As Single, ByVal G3c As Single, ByVal Z3a As Single, ByVal Z3b As Single, ByVal Z3c As Single, ByVal C3a As Single, ByVal C3b As Single, ByVal C3c As Single) As Single
        'zur Berechnung eines Variabilitätsindex um einen Punkt P (bei G3b/Z3b und im Zeitpunkt der minimalen Zenitdistanz C2b) aus den Werten bei P und den ihn umgebenden Zeitpunkten G3a,c/Z3a,c/C2a,c
        ' berechne 30min Variabilitätsindex
        Dim rs3(2), rz3(2), rc3(2), rsi(2) As Single
        Dim i As Int16
        Dim variabilind As Single

        rs3(0) = G3a
        rs3(1) = G3b
        rs3(2) = G3c
        rz3(0) = Z3a
        rz3(1) = Z3b
        rz3(2) = Z3c
        rc3(0) = C3a
        rc3(1) = C3b
        rc3(2) = C3c

        ' A point with G3b below 1 or a zenith angle over π/2 gets index 0, and no ratios are
        ' formed.
        If rs3(1) < 1 Or rz3(1) > System.Math.PI / 2 Then
            variabilind = 0.0
        Else
            For i = 0 To 2
                ' Each G value is divided by the matching C value. A non-positive C marks that
                ' instant as missing with the sentinel −999, which the tests below catch by
                ' comparing below −998 or −990.
                If rc3(i) > 0 Then
                    rsi(i) = rs3(i) / rc3(i)
                Else
                    rsi(i) = -999
                End If
            Next i

            ' Both neighbours missing gives 0. One missing, or at a zenith of 85° or more
            ' (RDTODG converts rad to degrees), gives a one-sided difference. Otherwise it is
            ' the RMS of both steps: ratios 0.8, 0.6, 0.9 give √((0.04+0.09)/2) ≈ 0.255.
            If rsi(0) < -998 And rsi(2) < -998 Then
                variabilind = 0.0
            ElseIf rsi(0) < -998 Or rz3(0) * RDTODG >= 85 Then
                variabilind = System.Math.Abs(rsi(2) - rsi(1))
            ElseIf rsi(2) < -990 Or rz3(2) * RDTODG >= 85 Then
                variabilind = System.Math.Abs(rsi(1) - rsi(0))
            Else
                variabilind = System.Math.Sqrt(((rsi(1) - rsi(0)) ^ 2 + (rsi(2) - rsi(1)) ^ 2) / 2)
            End If
        End If
        Return variabilind
    End Function

'#######################################################################################################################
    Public Sub sd_astronom_gen()
        Dim m As Int16

        ' sda(12) collects the yearly total of the twelve monthly sums.
        sda(12) = 0
        For m = 0 To 11
            dpm = CShort(Sonne.DaysPerMonth(m))
            sda(m) = 0
            For dofm = 0 To dpm - 1
                ' dofy is the real day of year here only to set ktdmax to 1.02 for every day. It
                ' is then replaced by the month's day 15, so every day of a month uses that one
                ' day's astronomical values.
                dofy = dofm + tnr(m + 1, sy(m + 1))
                ktdmax(dofy) = 1.02
                dofy = CShort(15 + tnr(m + 1, sy(m + 1)))
                Sonne.SetDay(dofy)               'astronom. Werte errechnen
                ' VB's And binds tighter than Or, so the result is 24 h when d and latitude share
                ' a sign and Wss() is 0. Otherwise it is 24·Wss()/π; for example, Wss() = π/2
                ' gives 12 h.
                If globaldefinitions.d > 0 And globaldefinitions.latitude > 0 And Sonne.Wss() = 0 Or globaldefinitions.d < 0 And globaldefinitions.latitude < 0 And Sonne.Wss() = 0 Then
                    sdaday(dofy) = 24
                Else
                    sdaday(dofy) = 24 * (Sonne.Wss() / System.Math.PI)  'gewichtete sols
                End If
                ' Adding the mid-month value dpm times makes sda(m) equal dpm times that day's
                ' value, e.g. 31 × 12 = 372 h.
                sda(m) += sdaday(dofy)
            Next dofm
            sda(12) += sda(m)
        Next m
    End Sub

'#######################################################################################################################
    Public Sub calc_pv()
        'berechnet stündliche, tägliche und monatliche PV-Potential PV
        Dim m As Int16
        Dim tz, dTz As Single

        pvm(12) = 0
        For m = 0 To 11
            pvm(m) = 0
            dpm = CShort(Sonne.DaysPerMonth(m))
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                pvd(dofy) = 0
                For hi = 0 To 23
                    ' With SHF set or a tilt above zero the module uses Gkh, or Gknh in horizon
                    ' mode without SHF. Otherwise plain Gh is used. The positive-value test in the
                    ' first branch always checks Gkh, even when Gknh is converted.
                    If SHF Or FlNeigDeg > 0 Then
                        If Gkh(dofy, hi) > 0 Then
                            If HorizonMode Then    'HORIZON
                                If SHF Then
                                    ' Module temperature is irradiance times TempCoefficient plus
                                    ' air temperature, and output falls by ModuleAlpha per degree
                                    ' above 25. For example, G 800, coefficient 0.03 and ta 20
                                    ' give tz 44; with alpha 0.004 that gives dTz 0.924, and with
                                    ' ratio 0.8 pv ≈ 591.
                                    tz = Gkh(dofy, hi) * TempCoefficient + ta(dofy, hi)
                                    dTz = (1 - (tz - 25) * ModuleAlpha)
                                    pv(dofy, hi) = Gkh(dofy, hi) * PerformanceRatio * dTz
                                Else
                                    tz = Gknh(dofy, hi) * TempCoefficient + ta(dofy, hi)
                                    dTz = (1 - (tz - 25) * ModuleAlpha)
                                    pv(dofy, hi) = Gknh(dofy, hi) * PerformanceRatio * dTz
                                End If
                            Else   'NORMALMODE
                                tz = Gkh(dofy, hi) * TempCoefficient + ta(dofy, hi)
                                dTz = (1 - (tz - 25) * ModuleAlpha)
                                pv(dofy, hi) = Gkh(dofy, hi) * PerformanceRatio * dTz
                            End If
                        Else
                            pv(dofy, hi) = 0
                        End If
                    Else  'Aufruf durch TMYwind und RDTwind
                        If Gh(dofy, hi) > 0 Then
                            tz = Gh(dofy, hi) * TempCoefficient + ta(dofy, hi)
                            dTz = (1 - (tz - 25) * ModuleAlpha)
                            pv(dofy, hi) = Gh(dofy, hi) * PerformanceRatio * dTz
                        Else
                            pv(dofy, hi) = 0
                        End If
                    End If
                    ' pvpa repeats each hourly, daily and monthly value scaled by
                    ' ModuleEfficiency.
                    pvpa(dofy, hi) = pv(dofy, hi) * ModuleEfficiency
                    pvd(dofy) += pv(dofy, hi)
                Next hi
                ' Dividing by 24 makes pvd the day's mean hourly value, with night hours counted
                ' as zero.
                pvd(dofy) /= 24
                pvpad(dofy) = pvd(dofy) * ModuleEfficiency
                pvm(m) += pvd(dofy)
            Next dofm
            ' pvm(m) is a sum of daily means, so dividing by dpm gives the month's mean before
            ' UnitkWh converts it using the month and its day count.
            pvm(m) = UnitkWh(pvm(m) / dpm, m, dpm)
            pvpam(m) = pvm(m) * ModuleEfficiency
            pvm(12) += pvm(m)
        Next m
        ' Dividing by 1 leaves pvm(12) as the plain sum of the twelve converted monthly values.
        pvm(12) /= 1
        pvpam(12) = pvm(12) * ModuleEfficiency

    End Sub


'#######################################################################################################################
    Public Sub calc_pv_min()
        'temp_calc berechnet stündliche Temperaturwerte tami(),stündlile PV tami, normierte Stundensumme im Modul gkmi() flächenbezogen in W/m2
        Dim m As Int16
        Dim i As Int16
        Dim tz, dTz As Single
        Dim zihk, zihg, zihb As Single
        Dim fl, gk, gk2 As Single
        Dim dhtami As Single = 0

        ' fl, gk and gk2 are running means that carry over from minute to minute and from day to
        ' day. They start at 0, so they ramp up during the first day's first hour.
        fl = 0
        gk = 0
        gk2 = 0
        zihg = 0

        pvm(12) = 0
        For m = 0 To 11
            pvm(m) = 0
            dpm = CShort(Sonne.DaysPerMonth(m))
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                pvd(dofy) = 0

                For hi = 0 To 23
                    ' The hourly pv and pvpa cells are cleared, and the minute results go to pvmi
                    ' only.
                    pv(dofy, hi) = 0
                    pvpa(dofy, hi) = 0

                    ' zihk and zihb are the next and previous hourly temperatures, taken from the
                    ' neighbouring day across midnight. At the first and last day of the year the
                    ' current hour is used instead.
                    If hi < 23 Then
                        zihk = ta(dofy, hi + 1)
                    Else
                        If dofy < tnr(13, sy(13)) - 1 Then
                            zihk = ta(dofy + 1, 0)    'naechste zeitl. Stunde in K
                        Else
                            zihk = ta(dofy, hi)    'naechste zeitl. Stunde in K
                        End If
                    End If
                    If hi > 0 Then
                        zihb = ta(dofy, hi - 1)   'vorhergehende zeitl. Stunde in K
                    Else
                        If dofy > 0 Then
                            zihb = ta(dofy - 1, 23)   'vorhergehende zeitl. Stunde in K
                        Else
                            zihb = ta(dofy, hi)   'vorhergehende zeitl. Stunde in K
                        End If
                    End If
                    For i = 0 To 59
                        'always triangular interpolation: use of 1 hour before and after
                        fl = fl + ghmi(dofy, hi * 60 + i) / 60
                        ' fl is a 60-minute running mean: each minute adds ghmi/60 and removes the
                        ' value 60 minutes back. Before minute 60 that value lies in the previous
                        ' day at index 1440 + i − 60. On day 0 nothing is removed.
                        If hi * 60 + i > 59 Then
                            fl = fl - ghmi(dofy, hi * 60 + i - 60) / 60
                        Else
                            If dofy > 0 Then
                                fl = fl - ghmi(dofy - 1, 24 * 60 + i - 60) / 60
                            End If
                        End If
                        ' gk repeats the same running mean with a 30-minute window, and gk2 below
                        ' with a 5-minute window.
                        gk = gk + ghmi(dofy, hi * 60 + i) / 30
                        If hi * 60 + i > 29 Then
                            gk = gk - ghmi(dofy, hi * 60 + i - 30) / 30
                        Else
                            If dofy > 0 Then
                                gk = gk - ghmi(dofy - 1, 24 * 60 + i - 30) / 30
                            End If
                        End If
                        gk2 = gk2 + ghmi(dofy, hi * 60 + i) / 5
                        If hi * 60 + i > 4 Then
                            gk2 = gk2 - ghmi(dofy, hi * 60 + i - 5) / 5
                        Else
                            If dofy > 0 Then
                                gk2 = gk2 - ghmi(dofy - 1, 24 * 60 + i - 5) / 5
                            End If
                        End If
                        ' zihg weights the 5-minute mean 0.75 and the current minute 0.25 to give
                        ' the irradiance that heats the module.
                        zihg = gk2 * 0.75 + ghmi(dofy, hi * 60 + i) * 0.25

                        ' Each hourly temperature is placed at minute 30. At i = 0 the value lies
                        ' midway to the previous hour, at i = 30 it equals ta(dofy, hi), and at i
                        ' = 59 it has moved 29/60 of the way to the next hour.
                        If i < 30 Then     'hier toggeln die Werte vazilli und dhtami()
                            tami(dofy, hi * 60 + i) = (i - 30) / 60 * (ta(dofy, hi) - zihb) + ta(dofy, hi)  'Temperatur in 1-Minuten-Schritten gegeneinander interpoliert
                        Else
                            tami(dofy, hi * 60 + i) = (i - 30) / 60 * (zihk - ta(dofy, hi)) + ta(dofy, hi)  'Temperatur in 1-Minuten-Schritten gegeneinander interpoliert
                        End If

                        ' The hour is passed unrounded, e.g. 10.5 at i = 30, before hs is tested.
                        Sonne.SetHour(hi + i / 60, False)    'we need nonrounded hours
                        If hs > 0 Then
                            ' Adds 0.005 times the gap between the 30- and 60-minute means; for
                            ' example, gk 600 and fl 500 raise the temperature by 0.5.
                            dhtami = (gk - fl) * 0.005    'Berücksichtigung der Erderwärmung nach Hansen 1988
                            tami(dofy, hi * 60 + i) += dhtami
                        End If

                        'berechnung der Stundensumme des pv-Moduls
                        If SHF Or FlNeigDeg > 0 Then 'SHF simultanes HF-Ausschneiden Variabel; ansonsten werden die Standard-HF herangezogen
                            ' The minute result is gated on the hour's Gkh, or Gh in the other
                            ' branch, rather than on the minute value, so every minute of a zero
                            ' hour gets 0.
                            If Gkh(dofy, hi) > 0 Then
                                tz = zihg * TempCoefficient + tami(dofy, hi * 60 + i)  'toggelt die Werte vazilli und dhtami()
                                dTz = (1 - (tz - 25) * ModuleAlpha)
                                pvmi(dofy, hi * 60 + i) = gkmi(dofy, hi * 60 + i) * PerformanceRatio * dTz
                            Else
                                pvmi(dofy, hi * 60 + i) = 0
                            End If
                        Else
                            If Gh(dofy, hi) > 0 Then
                                tz = zihg * TempCoefficient + tami(dofy, hi * 60 + i)  'toggelt die Werte vazilli und dhtami()
                                dTz = (1 - (tz - 25) * ModuleAlpha)
                                pvmi(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i) * PerformanceRatio * dTz
                            Else
                                pvmi(dofy, hi * 60 + i) = 0
                            End If
                        End If

                    Next i
                Next hi
            Next dofm
        Next m

    End Sub

'#######################################################################################################################
    Public Function Dir_eng(ByVal G3b As Single, ByVal Z3b As Single, ByVal INull As Single, ByVal Eghc As Single) As Single
        ''####################################
        'Parameterisation von Reindl (inkl. mehrseitigen Bewoelkung)
        'INull = direct beam Strahlungssumme bei senkrechter Einstrahlung am oberen Atmosphaerenrand in W/m2.
        'Z3b zenith angle (rad)    Eghc = daily or monthly sum of the global radiation irradiated on a (horizontal or inlined) plane (W/m2)
        Dim pn, dn, wn, psiD, Kt As Double
        Dim pv2, eps, Durchg As Double
        Dim Ahz, aldirr, ahhjd As Single
        ' timede is built from the shared hi at call time, so hi must already hold the hour being
        ' evaluated.
        Dim timede As Single = hi + TimeOffSet - IZRS - 12
        If G3b < 1 Or Z3b > System.Math.PI / 2 Then
            Dir_eng = 0.0
        Else
            ' Ahz compares G3b with the top-of-atmosphere value on a horizontal plane, INull·cos
            ' Z3b.
            Ahz = G3b / (INull * System.Math.Cos(Z3b)) 'atmosphaerische Transmissionsrate der direkt Einstrahlung fuer horizontale Flaechen
            pn = 0.0042336
            dn = -3.7912
            wn = 7.5479
            eps = -0.00136   'corrected with Matlab
            psiD = -5.3146
            pv2 = 0.003148   'corrected with Matlab
            Kt = 1.7073

            ' Durchg is positive only when G3b exceeds Eghc, and 0 otherwise.
            Durchg = System.Math.Max(0, 1 - Eghc / G3b)

            aldirr = dn + wn * Ahz + eps * timede + pv2 * (System.Math.PI / 2 - hs) + psiD * (G3b / Eghc - Ahz)
            ' ahhjd is a logistic curve in aldirr running between pn and 1, raised by Kt·Durchg.
            ' For example, aldirr 0 gives about 0.502 plus that term.
            ahhjd = pn + (1 - pn) / (1 + System.Math.Exp(aldirr)) + Kt * Durchg

            ' The result takes the share 1 − ahhjd of Gh at the shared dofy and hi, not of G3b,
            ' and divides it by cos Z3b.
            Dir_eng = (Gh(dofy, hi) - Gh(dofy, hi) * ahhjd) / System.Math.Cos(Z3b)
        End If
    End Function

    Sub calc_PrecW()
        'precw_calc berechnet stündliche Werte für precw.
        Dim m As Int16
        precwmon(12) = 0
        For m = 0 To 11
            dpm = CShort(Sonne.DaysPerMonth(m))
            precwmon(m) = 0
            For dofm = 0 To dpm - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                precwday(dofy) = 0
                For hi = 0 To 23
                    ' For example, td 10 gives 10·e^0.625 ≈ 18.7.
                    precw(dofy, hi) = 10 * System.Math.Exp(-0.075 + 0.07 * td(dofy, hi))
                    precwday(dofy) += precw(dofy, hi)
                    precwmon(m) += precw(dofy, hi)
                Next hi
                precwday(dofy) /= 24
            Next dofm
            ' Dividing the month's hourly sum by dpm·24 gives its mean hourly value.
            precwmon(m) /= (dpm * 24)
            precwmon(12) += precwmon(m)
        Next m
        ' The yearly value averages the twelve monthly means equally, without weighting by month
        ' length.
        precwmon(12) /= 12
    End Sub

#Region "Stadttabellen"

    ''' <summary>
    ''' The key must match exactly, including the leading underscore. Any other value, including
    ''' Nothing, falls through to distr_0817u.
    ''' </summary>
    Private Function GetUrbanCityBaseTable(ByVal urban_city As String)
        If urban_city = "_Prague" Then
            Return "distr_0716u"
        ElseIf urban_city = "_Berlin" Or urban_city = "_Bremen" Then
            Return "distr_0615u"
        ElseIf urban_city = "_Barcelona" Or urban_city = "_Bern" Or urban_city = "_Rome" Or urban_city = "_Vienna" Then
            Return "distr_8716u"
        Else
            Return "distr_0817u"
        End If
    End Function

    Public Function GetMaxLatLon(ByVal latitude As Single, ByVal longitude As Single)
        Dim SelectCase As Boolean = True
        ' Select Case True returns for the first true box, so each smaller box is tested before
        ' the larger one around it. For example, lat 50, lon 10 gives 13, and lat 60, lon 10
        ' misses the first box and gives 18. The bounds are strict, so a latitude of exactly 37
        ' also gives 18.
        Select Case SelectCase
            Case (latitude > 37 And latitude < 58 And longitude > -5 And longitude < 25)
                Return 13
            Case (latitude > 32 And latitude < 63 And longitude > -10 And longitude < 30)
                Return 18
            Case (latitude > 30 And latitude < 45 And longitude > -100 And longitude < -75)
                Return 15
            ' The two American boxes nest the same way, and any point outside all four boxes
            ' returns 45.
            Case (latitude > 25 And latitude < 50 And longitude > -105 And longitude < -70)
                Return 20
            Case Else
                Return 45
        End Select
    End Function

#End Region

End Module

Namespace Guid
Class NewGuid
End Class
End Namespace
