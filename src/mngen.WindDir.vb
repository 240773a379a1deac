' Builds an hourly wind direction for every day of the year from the wind-rose file, using the
' shared position lonrad, latrad and altitude. It first finds the nearest station record. It then
' blends that record's January and July eight-sector frequencies into twelve monthly roses. Each
' month's hours are assigned sectors by ranking an autocorrelated random series, so each sector
' tends to fill runs of neighbouring hours. The directions go into dd by day of year and hour.
Option Strict Off

Partial Module mngen

    Public Sub WindDir()
        'calculates & generates hour-of-the day wind direction time series
        Dim nb, datac, i, j, k, mindistrec As Short
        Dim t As Long
        Dim dist!, mindist!
        Dim filinp!(22), dirjan!(7), dirjul!(7), dirm!(12, 7), replace!
        Dim dirmr!(7)
        Dim g1!, g2!, lond1!, latd1!, alt1!, sinr1!, cosr1!, sino!, coso!, sinod!, cosod!, sinoc!, cosoc!, chordl!, sectangle!, rab!
        Dim shr1, shr2, newpos, mmm As Short
        Dim maxper!, sumper!

        Try
            nb = FreeFile()
            ' Each record holds 23 four-byte singles.
            FileOpen(nb, datadir & "windroses.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 23 * 4) 'noch oeffnen
            datac = 0
            mindist = 20000.0
            mindistrec = 0
            dist = 10000.0
            ' Scanning stops at end of file or once a record is within 5 units of weighted
            ' distance.
            Do While Not EOF(nb) And dist > 5
                datac += 1
                FileGet(nb, filinp, datac)
                lond1 = DGTORD * filinp(2)           'longitude in radiants
                latd1 = DGTORD * filinp(1)      'latitude in radiants
                alt1 = filinp(3)
                ' Only records within 30 degrees in both longitude and latitude are measured, and
                ' an all-zero position marks an empty record.
                If Math.Abs(lond1 - lonrad) * RDTODG < 30 And Math.Abs(latd1 - latrad) * RDTODG < 30 And Not (lond1 = 0 And latd1 = 0 And alt1 = 0) Then
                    sinr1 = Math.Sin(lond1) : cosr1 = Math.Cos(lond1)
                    sinod = Math.Sin(lonrad) : cosod = Math.Cos(lonrad)
                    sino = Math.Sin(latd1) : coso = Math.Cos(latd1)
                    sinoc = Math.Sin(latrad) : cosoc = Math.Cos(latrad)
                    chordl = Math.Sqrt((coso * sinr1 - cosoc * sinod) ^ 2 + (coso * cosr1 - cosoc * cosod) ^ 2 + (sino - sinoc) ^ 2)
                    ' Central angle recovered from the chord length on the unit sphere.
                    sectangle = 2 * Math.Asin(chordl / 2)
                    If sectangle < 0 Then sectangle = -sectangle
                    If sectangle > Math.PI / 2 Then sectangle = sectangle - Math.PI / 2
                    ' Latitude gaps are penalised: 10 degrees apart near the equator (sines about
                    ' 0) gives rab = 1 + 0.3*10*1 = 4.
                    rab = 1 + 0.3 * Math.Abs(latrad - latd1) * RDTODG * (1 + (sino + sinoc) / 2)
                    ' Arc length in km on a 6378 km radius, combined with a fifth of the altitude
                    ' difference.
                    dist = rab * Math.Sqrt((sectangle * 6378.0!) ^ 2 + (0.2 * (alt1 - altitude)) ^ 2)
                    If dist < mindist Then mindist = dist : mindistrec = datac
                End If
            Loop
            ' With no candidate in range, the first record is used.
            If mindistrec = 0 Then mindistrec = 1
            FileGet(nb, filinp, mindistrec)
            FileClose(nb)
        Catch e As Exception
            Dim msg$ = e.Message
            ' Sets the shared failure flag and rethrows only the message.
            NotPossFlag = -1 : FileClose(nb)
            Throw New Exception(msg)
        End Try
        t = CLng(filinp(0))
        ' January sectors are fields 5 to 12 and July sectors are fields 14 to 21.
        For i = 0 To 7 : dirjan(i) = filinp(5 + i) : dirjul(i) = filinp(5 + i + 9) : Next i
        For j = 0 To 11
            ' Linear blend by distance from July: j=6 is pure July, j=0 pure January, and April
            ' (j=3) half of each.
            g1 = 1 - Math.Abs(j + 1 - 7) / 6 : g2 = Math.Abs(j + 1 - 7) / 6
            sumper = 0 : maxper = 0
            mmm = 1
            For i = 0 To 7
                dirm(j, i) = dirjan(i) * g2 + dirjul(i) * g1
                sumper += dirm(j, i)
                If dirm(j, i) > maxper Then maxper = dirm(j, i) : mmm = i
            Next i
            ' Totals outside 98 to 102 are rescaled to 100, and the largest sector mmm is found
            ' again.
            If sumper < 98 Or sumper > 102 Then
                maxper = 0 : mmm = 1
                For i = 0 To 7
                    dirm(j, i) = dirm(j, i) * 100 / sumper
                    If dirm(j, i) > maxper Then maxper = dirm(j, i) : mmm = i
                Next i
            End If
            If shfgt15 Then
                sumper = 0
                For i = 0 To 7
                    ' Sector i gets 12.5*(hh7(8)/hh7(i))^1.5, so smaller hh7 entries get larger
                    ' shares, and non-positive entries use hh7(8)/2; all eight are then scaled to
                    ' sum to 100.
                    If hh7(i) > 0 Then dirm(j, i) = 12.5 * (hh7(8) / hh7(i)) ^ 1.5 Else dirm(j, i) = 12.5 * (hh7(8) / 2) ^ 1.5
                    sumper += dirm(j, i)
                Next i
                For i = 0 To 7 : dirm(j, i) = dirm(j, i) * (100.0 / sumper) : Next i
            End If
            If (STyp = 1 Or STyp = 2 Or STyp = 3 Or STyp = 10) And mindist > 10 And Not shfgt15 Then
                'Shift directions based on location
                sumper = mmm * 45 - 12.5 - ddi(j)
                If sumper > 180 Then sumper = sumper - 360
                If sumper < -180 Then sumper = 360 + sumper
                shr1 = CShort(Fix(sumper / 45))
                ' Copied first so the rotation reads unshifted values.
                For i = 0 To 7 : dirmr(i) = dirm(j, i) : Next i
                If Math.Abs(shr1) > 0 Then
                    For i = 0 To 7
                        shr2 = i - shr1
                        If shr2 > 7 Then shr2 = shr2 - 8
                        If shr2 > 7 Then shr2 = shr2 - 8
                        If shr2 < 0 Then shr2 = shr2 + 8
                        dirm(j, shr2) = dirmr(i)
                    Next i
                End If
            End If
        Next j
        ' A negative argument reseeds Rnd, so the following Rnd sequence repeats on every run.
        replace = Rnd(-4.153)
        For j = 0 To 11
            Dim tt As Short, r!(), rsort!(), wztp%(), wz(), maxwz!
            tt = DaysPerMonth(j)
            ReDim r(tt * 24), rsort(tt * 24), wztp%(tt * 24), wz(tt * 24)
            r(0) = 0.0!
            For i = 1 To tt * 24 - 1 : r(i) = 0.914 * r(i - 1) + Gauss() : Next i
            maxwz = -10
            rsort(0) = 10
            ' Selection sort, descending: wztp(i) is the hour index of the i-th largest r.
            For i = 0 To tt * 24 - 1
                For k = 0 To tt * 24 - 1
                    If i > 0 Then
                        If r(k) > maxwz And r(k) < rsort(i - 1) Then
                            maxwz = r(k) : newpos = k
                        End If
                    Else
                        If r(k) > maxwz Then
                            maxwz = r(k) : newpos = k
                        End If
                    End If
                Next k
                rsort(i) = maxwz : wztp%(i) = newpos : maxwz = -10
            Next i
            For i = 0 To tt * 24 - 1
                ' Example: with 720 hours and dirm(j,0)=10, ranks 0 to 71 (the 72 highest-r hours)
                ' get sector 0.
                maxper = (100.0 * (i / (tt * 24)) + 0.5 / (tt * 24))
                k = -1 : sumper = 0
                While sumper < maxper And k < 7
                    k = k + 1 : sumper = sumper + dirm(j, k)
                End While
                If i > 1 Then
                    ' Jitter in degrees, autocorrelated over rank order rather than time.
                    wz(i) = 0.914 * wz(i - 1) + 8.0! * Gauss()
                Else
                    wz(i) = 0
                End If
                dofm = Int(wztp%(i) / 24)
                ' tnr supplies the month's day-of-year offset.
                dofy = dofm + tnr(j + 1, sy(j + 1))
                hi = wztp%(i) - dofm * 24
                ' Sector k is centred at k*45-12.5 degrees.
                dd(dofy, hi) = k * 45 - 12.5 + Math.Round(wz(i), 1)
                If dd(dofy, hi) < 0 Then dd(dofy, hi) = dd(dofy, hi) + 360
                If dd(dofy, hi) > 360 Then dd(dofy, hi) = dd(dofy, hi) - 360
            Next i
        Next j
        ' Runs once all twelve months have filled dd.
        winddir_proportion()
    End Sub


End Module
