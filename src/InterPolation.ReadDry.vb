' Reads a year of hourly weather data from a fixed-record binary file into the module's
' day-by-hour arrays, then derives daily and monthly summaries. ReadDry takes 1460 records of 216
' bytes, four per day, each holding six hours of 18 Short fields, so each day fills hours 0 to 23.
' While reading it tracks daily temperature extremes, precipitation sums and wind direction from
' the wind components. Afterwards it rebuilds monthly temperature means and extremes, monthly and
' yearly mixing-ratio means, daily means and rain-day counts in shared module arrays.
' winddir_proportion is called once these are filled, and SGF is set last.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SQLite



Partial Public Module InterPolation


    Friend Sub ReadDry(ByVal Filenamein As String)

        Dim i As Short
        Dim d As Short
        ' 108 Shorts make exactly 216 bytes, matching the record length given to FileOpen, so one
        ' FileGet fills one record; Static keeps the buffer between calls.
        Static Temp(107) As Short
        Dim FileN As Short
        Dim j As Short
        Dim k As Short
        Dim m As Short
        Dim Daten As Single

        FileN = FreeFile()

        ' lesen aller Daten in FileIn für = 1 bis JahrEnde - JahrBeg + 1
        Try
            ' Random access with a 216-byte record length lets FileGet address records by the
            ' 1-based number k.
            FileOpen(CInt(FileN), (Filenamein), OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 216)

            'Feld für taglichen mittelwert und Jahressumme von Gh;
            For m = 0 To 12
                ' Index 12 holds the yearly value, so the loop also clears it; minima start high
                ' and maxima low so the first real value replaces them.
                rdi(m) = 0
                minti(m) = 50 : maxti(m) = -80
                tamindm(m) = 0 : tamaxdm(m) = 0
                mxmon(m) = 0
            Next m

            ' Dateien zeitselektiv lesen
            k = 0
            d = -1
            ' Four records per day over 365 days.
            While k < 1460
                k += 1
                ' Records 1, 5, 9 and so on start a new day: d advances and i restarts at 0, so
                ' record k = 6 holds day 1, hours 6 to 11.
                If k Mod 4 = 1 Then
                    d += 1 : i = 0 : taday(d) = 0 : ghdm(d) = 0
                    m = 0
                    ' Picks the month from the day index by cumulative day counts; d = 45 falls to
                    ' Is <= 59 and gives m = 1.
                    Select Case d
                        Case Is <= 31
                            m = 0
                        Case Is <= 59
                            m = 1
                        Case Is <= 90
                            m = 2
                        Case Is <= 120
                            m = 3
                        Case Is <= 151
                            m = 4
                        Case Is <= 181
                            m = 5
                        Case Is <= 212
                            m = 6
                        Case Is <= 243
                            m = 7
                        Case Is <= 273
                            m = 8
                        Case Is <= 304
                            m = 9
                        Case Is <= 334
                            m = 10
                        Case Is <= 366
                            m = 11
                    End Select
                    If d > 0 Then
                        ' Daten still holds the precipitation summed over the preceding day; a
                        ' total above 10 adds one rain day to rdi(m).
                        If Daten > 10 Then rdi(m) = rdi(m) + 1
                        ' Temperatur im Jahr:
                        If taminday(d) < minti(m) Then minti(m) = taminday(d)
                        If tamaxday(d) > maxti(m) Then maxti(m) = tamaxday(d)
                        tamindm(m) += taminday(d)
                        tamaxdm(m) += tamaxday(d)
                    End If ' endif: d > 0 then...
                    Daten = 0
                    ' Reset so the day's first hourly temperature replaces both extremes.
                    taminday(d) = 60 : tamaxday(d) = -80
                End If
                FileGet(CInt(FileN), Temp, k, False, False)
                For j = 0 To 5
                    ' Field n of hour j sits at Temp(n + j*18 - 1); the temperature (n = 3) of j =
                    ' 2 is Temp(38). Fields divided by 10 are stored in tenths.
                    FFE(d, i) = CDbl(Temp(1 + j * 18 - 1)) / 10
                    'ist nord-Süd - Windkomponente
                    FFN(d, i) = CDbl(Temp(2 + j * 18 - 1)) / 10
                    'ist Ost-West - Windkomponente
                    ta(d, i) = CDbl(Temp(3 + j * 18 - 1)) / 10
                    rh(d, i) = CDbl(Temp(4 + j * 18 - 1)) / 10
                    prs(d, i) = CDbl(Temp(5 + j * 18 - 1)) / 10
                    ppt(d, i) = CDbl(Temp(6 + j * 18 - 1))
                    Gh(d, i) = Temp(7 + j * 18 - 1)
                    ' Negative global radiation is clamped to zero, while GkHel(0) below still
                    ' takes the raw field.
                    If Gh(d, i) < 0 Then Gh(d, i) = 0
                    'gh bezeichnet Globalstrahlung
                    sd(d, i) = Temp(8 + j * 18 - 1)
                    'ist die Sonnenscheindauer
                    ff(d, i) = CDbl(Temp(9 + j * 18 - 1)) / 10
                    'ist Windgeschwindigkeit
                    td(d, i) = CDbl(Temp(10 + j * 18 - 1)) / 10
                    'ist Taupunkttemperatur
                    tatf(d, i) = CDbl(Temp(11 + j * 18 - 1)) / 10
                    'ist Trockeneinttemperatur (vom feuchten Termometer gemessen!)
                    bew(d, i) = Temp(12 + j * 18 - 1)
                    'ist Bewölkungsgrad

                    ' - felder für GKHelligkeit(s.EA-Kollekt.)ist GK-horizontal
                    GkHel(0, d, i) = Temp(7 + j * 18 - 1)
                    GkHel(1, d, i) = Temp(13 + j * 18 - 1)
                    'transmissionsgrad unbewölkt
                    GkHel(2, d, i) = Temp(14 + j * 18 - 1)
                    'max. transmissionsgrad
                    GkHel(3, d, i) = Temp(15 + j * 18 - 1)
                    'optische Masse (Gh600 / Gh0)
                    GkHel(4, d, i) = Temp(16 + j * 18 - 1)
                    'Horizontbeschattung
                    dh(d, i) = Temp(17 + j * 18 - 1)
                    'Direktstrahlung Horizont =Globalstrahlung Horizont-Diffusstrahlung
                    Bm(d, i) = Temp(18 + j * 18 - 1)
                    'ist diffuse Besonnung "d=Dach" "m=Mauer"

                    ' Globalstrahlung geht als KH in die Rechnung ein
                    DkHel(d, i) = dh(d, i)
                    BnHel(d, i) = Bm(d, i)

                    ' Hourly sums; the division by 24 further down turns them into daily means.
                    taday(d) += ta(d, i)
                    ghdm(d) += Gh(d, i)
                    ' Tätliche Extremtemperatur suchen:
                    If ta(d, i) < taminday(d) Then taminday(d) = ta(d, i)
                    If ta(d, i) > tamaxday(d) Then tamaxday(d) = ta(d, i)
                    Daten += ppt(d, i)
                    ' Windrichtung aus den Komponenten berechnen
                    If FFE(d, i) > 0 Then
                        ' RDTODG is degrees per radian; FFE = 1 and FFN = 1 give 90 - 45 = 45
                        ' degrees.
                        dd(d, i) = (90 - System.Math.Atan(FFN(d, i) / FFE(d, i)) * RDTODG)
                    ElseIf FFE(d, i) < 0 Then
                        ' A negative FFE shifts by 270 instead; FFE = -1, FFN = 1 gives 270 + 45 =
                        ' 315 degrees.
                        dd(d, i) = (270 - System.Math.Atan(FFN(d, i) / FFE(d, i)) * RDTODG)
                    ElseIf FFN(d, i) > 0 Then
                        ' If both components are zero but ff is not, no branch matches and dd
                        ' keeps its earlier value.
                        dd(d, i) = 360
                    ElseIf FFN(d, i) < 0 Then
                        dd(d, i) = 180
                    ElseIf ff(d, i) = 0 Then
                        dd(d, i) = 0
                    End If
                    i += 1
                Next j
            End While
            ' The last day has no following day start, so its precipitation total is counted here.
            If Daten > 10 Then rdi(m) = rdi(m) + 1
            FileClose(CInt(FileN))
        Catch ex As Exception
            Dim errMsg As String = ex.Message
            FileClose(CInt(FileN))
            ' The file is closed first; the original message is dropped and only 104 reaches the
            ' caller.
            Throw New Exception("104")
        End Try


        ' mittlere mox Temp. im Monat rechnen
        For m = 0 To 11
            ' Monthly figures from the read loop are discarded and rebuilt from each day's
            ' extremes over the month's actual days.
            tamindm(m) = 0 : tamaxdm(m) = 0 : minti(m) = 50 : maxti(m) = -50

            For dofm = 0 To Sonne.DaysPerMonth(m) - 1
                ' The month's first day index comes from tnr, and dofm counts on from it.
                d = dofm + tnr(m + 1, sy(m + 1))
                If taminday(d) < minti(m) Then : minti(m) = taminday(d) : End If
                If tamaxday(d) > maxti(m) Then : maxti(m) = tamaxday(d) : End If
                tamindm(m) += taminday(d) : tamaxdm(m) += tamaxday(d)

                '... mittlere Luftfeuchte wird durch abfrage der Routine bestimmt ...
                For hi = 0 To 23 : mx(d, hi) = 622 * ep(td(d, hi)) / (prs(d, hi) - ep(td(d, hi)))
                    'mittlere mox Temp
                    mxmon(m) += mx(d, hi)
                Next hi
            Next dofm
            'mittlere mox Temp berechnen
            tamindm(m) = tamindm(m) / Sonne.DaysPerMonth(m)
            tamaxdm(m) = tamaxdm(m) / Sonne.DaysPerMonth(m)

            ' mxmon(m) summed 622·ep(td)/(prs − ep(td)) over every hour of the month, so dividing
            ' by 24 times the day count gives the monthly mean; mxmon(12) collects the twelve
            ' means.
            mxmon(m) /= 24 * Sonne.DaysPerMonth(m) : mxmon(12) += mxmon(m)
        Next m

        ' The yearly value is the plain mean of the monthly means, not weighted by days.
        mxmon(12) /= 12

        '... mittlere Temperatur am Tag in K mitteln
        For d = 0 To 365
            taday(d) /= 24 : ghdm(d) /= 24
        Next d

        rdi(12) = 0

        ' rdi(12) becomes the yearly count of rain days.
        For m = 0 To 11 : rdi(12) = rdi(12) + rdi(m) ' Summe Jahr
        Next m


        ' Runs after dd is filled for every hour read.
        winddir_proportion()

        ' Reached only when reading and summarising finish; a failed read throws before this.
        SGF = True

    End Sub

End Module
