' Generates one-minute global horizontal irradiance for each sunlit hour of a year from the hourly
' values Gh, storing it in ghmi, with monthly and annual means in ghmonth. Four 8x8 parameter
' tables are read first and looked up by daily and hourly clearness class. Each sunlit hour then
' gets a first-order autoregressive series of clearness fluctuations added to a ramp between
' neighbouring hourly clearness indices. The hour is redrawn until its minute mean is close to Gh,
' then rescaled if it is still more than 2% off. Sonnenwinkel sets the shared values sinhs, hs and
' sunpart, so it must be called for the exact time before they are read.
Imports System.Math

Partial Module mngen


    Sub ktmin_gen2()
        '*****************************************
        'Bestimmung der Tages- oder Stundenwerte der Sonnen- und Himmelsstrahlungsenergie
        '*****************************************
        Dim i, j, m As Short
        Dim k As Short
        Dim l, Kt As Short
        Dim pm As Short


        Dim esp, AR1, gen, rk, KTK, KTK1, KTO, KTO1 As Single
        Dim GO0, RK1Last, Stinp, xertest, arg, KTDI As Single
        Dim ghf As Single
        Dim ghc As Single
        Dim fu, c As Single
        Dim pp As Single
        Dim sckt1 As Single
        Dim design As Single
        Dim RK1(59), argx(59) As Single            'sind jetzt 1 Minutenwerte

        Dim ktmz(8, 8), ktstdz(8, 8), ktsig1z(8, 8), ktsp1mz(8, 8) As Single


        Try
            l = FreeFile()
            Try
                FileOpen(l, DataDir & "acsd_all4_mes_c.txt", OpenMode.Input, OpenAccess.Read)
                ' The file holds 32 rows of 8 values: rows 0-7 fill ktmz, 8-15 ktstdz, 16-23
                ' ktsig1z and 24-31 ktsp1mz. Within a row the first index advances, so the first
                ' index is the daily class and the row within its block is the hourly class,
                ' matching the later lookups (l, Kt).
                For m = 0 To 31
                    If m >= 0 And m <= 7 Then
                        For k = 0 To 7
                            Input(l, ktmz(k, m))
                        Next
                    End If
                    If m >= 8 And m <= 15 Then
                        For k = 0 To 7
                            Input(l, ktstdz(k, m - 8))
                        Next
                    End If
                    If m >= 16 And m <= 23 Then
                        For k = 0 To 7
                            Input(l, ktsig1z(k, m - 16))
                        Next
                    End If
                    If m >= 24 And m <= 31 Then
                        For k = 0 To 7
                            Input(l, ktsp1mz(k, m - 24))
                        Next
                    End If
                Next
                FileClose(l)


            Catch
                ' If reading fails, the file is still closed and the tables keep what was read so
                ' far, with zeros elsewhere; the clamps applied later still bound each parameter.
                FileClose(l)
            End Try

            KTK = 0
            SetAlbedoN()

            c = 0.0
            ' Index 12 holds the annual value and 0-11 the months; gkmonth, DhMonth and BmMonth
            ' are only reset here, never filled.
            gkmonth(12) = 0
            ghmonth(12) = 0
            DhMonth(12) = 0
            BmMonth(12) = 0

            For pm = 0 To 11
                gkmonth(pm) = 0
                ghmonth(pm) = 0
                DhMonth(pm) = 0
                BmMonth(pm) = 0
                dpm = DaysPerMonth(pm)

                For dofm = 0 To dpm - 1
                    dofy = dofm + tnr(pm + 1, sy(pm + 1))

                    SetDay(dofy)

                    GO0 = I0(dofy)
                    ' RK1Last carries the last autoregressive value from one hour into the next,
                    ' so the fluctuation series is continuous within a day; resetting it here
                    ' starts each day without memory.
                    RK1Last = 0

                    For hi = 0 To 23
                        Sonnenwinkel(hi, True)
                        Taup = td(dofy, hi)

                        ' Hours with no irradiance, or with the sun below the horizon at the full
                        ' hour, are skipped: their minute entries are left as they were and add
                        ' nothing to ghmonth.
                        If Gh(dofy, hi) > 0 And hs > 0 Then

                            ' KTO is the hourly clearness index, Gh divided by the
                            ' extraterrestrial horizontal irradiance GO0*sinhs*sunpart.
                            KTO = Gh(dofy, hi) / (GO0 * sinhs * sunpart)

                            If hi > 0 And hi < 23 Then


                                ' The next hour's index is needed for the ramp in the second
                                ' half-hour. Sonnenwinkel is then called again for hi because the
                                ' code below reads sinhs and sunpart for the current hour.
                                Sonnenwinkel(hi + 1, True)
                                If sunpart > 0 Then
                                    KTK1 = Gh(dofy, hi + 1) / (GO0 * sinhs * sunpart)
                                Else
                                    KTK1 = 0
                                End If


                                ' KTK is zeroed once, not per day, so the first middle hour of a
                                ' day ramps from the last middle hour of the previous day.
                                KTO1 = KTK
                                KTK = KTO
                                Sonnenwinkel(hi, True)

                            Else
                                ' At hours 0 and 23 no neighbour is used, so the ramp is flat at
                                ' KTO.
                                KTK1 = KTO
                                KTO1 = KTO
                            End If

                            '---------------------------------------------
                            l = Int((ktdy(dofy) + 0.05) * 10) - 1
                            ' Adding 0.05 rounds to the nearest tenth. For example, ktdy=0.52
                            ' gives Int(5.7)-1=4 and KTO=0.3 gives Int(3.5)-1=2; the clamps map
                            ' everything into 0..7.
                            l = Max(l, 0)
                            l = Min(l, 7)

                            Kt = Int((KTO + 0.05) * 10) - 1
                            Kt = Max(Kt, 0)
                            Kt = Min(Kt, 7)

                            pp = ktmz(l, Kt)
                            AR1 = ktstdz(l, Kt)

                            '----------------------------------------
                            'Auswahl des design spell
                            design = 1.1
                            ' pp is the weight of the previous minute in the recurrence below; it
                            ' is raised 10% and kept within 0.4 to 0.98.
                            pp = design * pp
                            pp = Min(pp, 0.98)
                            pp = Max(pp, 0.4)

                            ' gen is 1, so scaling AR1 for mid-range KTO leaves it unchanged.
                            gen = 1.0

                            If KTO > 0.2 And KTO < 0.7 Then
                                AR1 = AR1 * gen
                            End If

                            AR1 = Min(AR1, 0.5)
                            AR1 = Max(AR1, 0.002)

                            ' AR1 scales each random step and is also capped at the day's
                            ' clearness index.
                            AR1 = Min(AR1, ktdy(dofy))

                            ''''''''''''''''''''''''''''''''''''''''''''''
                            esp = ktsp1mz(l, Kt)
                            ' esp and sckt1 are the upper and lower limits on each minute's
                            ' clearness value fu.
                            esp = Min(esp, 1)
                            esp = Max(esp, 0.4)

                            sckt1 = ktsig1z(l, Kt)
                            sckt1 = Min(sckt1, 0.5)
                            sckt1 = Max(sckt1, 0.02)
                            '----------------------------------

                            rk = Sqrt(1 - pp ^ 2)

                            Stinp = 1 / sinhs

                            j = 0
                            ghc = -899
                            ' A pass is accepted when the hourly mean is within 5% or 1 unit of
                            ' Gh, after MAXREP passes within 10% or 2, and after 100 passes within
                            ' 20% or 3. After 200 passes the loop stops regardless. The start
                            ' value -899 forces at least one pass.
                            Do Until Abs(ghc / Gh(dofy, hi) - 1) < 0.05 Or Abs(ghc - Gh(dofy, hi)) < 1 Or _
                                     (j > MAXREP And (Abs(ghc / Gh(dofy, hi) - 1) < 0.1 Or Abs(ghc - Gh(dofy, hi)) < 2)) Or _
                                     (j > 100 And (Abs(ghc / Gh(dofy, hi) - 1) < 0.2 Or Abs(ghc - Gh(dofy, hi)) < 3)) Or j > 200
                                ' Each pass redraws all 60 minutes with new random numbers.
                                ghc = 0

                                i = 0
                                Do
                                    ' The / operator divides in floating point, so minute i falls
                                    ' at hour hi + i/60.
                                    Sonnenwinkel(hi + i / 60, False)
                                    '-------------------------------------------------
                                    If sinhs > 0 Then

                                        xertest = Rnd()
                                        ' For a uniform x from Rnd, (x^0.135-(1-x)^0.135)/0.1975
                                        ' approximates a standard normal deviate; x=0.5 gives 0.
                                        ' The factor rk=Sqrt(1-pp^2) keeps the spread of RK1 near
                                        ' AR1; with pp=0.98, rk is about 0.199.
                                        arg = AR1 * rk * ((xertest ^ 0.135) - ((1 - xertest) ^ 0.135)) / 0.1975

                                        If i > 0 Then
                                            RK1(i) = pp * RK1(i - 1) + arg
                                        Else
                                            ' The first minute continues the series from the last
                                            ' value of the previous hour. RK1Last is reset to 0 each
                                            ' day.
                                            RK1(i) = pp * RK1Last + arg
                                        End If

                                        '------------------------------------------------
                                        If i < 30 Then
                                            ' At minute 0, KTDI lies midway between KTO1 and KTO.
                                            ' At minute 30 it equals KTO, and at minute 59 it is
                                            ' KTO+29/60*(KTK1-KTO), nearly midway to the next
                                            ' hour.
                                            KTDI = (i - 30) / 60 * (KTO - KTO1) + KTO
                                        Else
                                            KTDI = (i - 30) / 60 * (KTK1 - KTO) + KTO
                                        End If


                                        fu = RK1(i) + KTDI

                                        If fu < sckt1 Then fu = sckt1
                                        If fu > esp Then fu = esp

                                        ' CShort rounds the clamped clearness times this minute's
                                        ' extraterrestrial horizontal irradiance to a whole
                                        ' number.
                                        ghmi(dofy, hi * 60 + i) = CShort(fu * (GO0 * sinhs * sunpart))
                                    Else
                                        ghmi(dofy, hi * 60 + i) = 0
                                        dhmi(dofy, hi * 60 + i) = 0
                                        gkmi(dofy, hi * 60 + i) = 0
                                    End If
                                    ghc = ghc + ghmi(dofy, hi * 60 + i)

                                    i = i + 1
                                Loop Until i >= 60
                                ' Dark minutes count as zero in this 60-minute mean, as they do in
                                ' an hourly mean.
                                ghc = ghc / 60
                                j = j + 1
                            Loop



                            ' After the loop i is 60, so this takes minute 59's value.
                            RK1Last = RK1(i - 1)


                            'hier wurde das Sonnenteil ermittelt


                            If Gh(dofy, hi) > 0 And ghc > 0 Then
                                ' For example, with Gh=400 and ghc=420 each sunlit minute is
                                ' multiplied by about 0.952 and then clamped to the same bounds.
                                ' Clamping and rounding can leave the mean slightly off Gh.
                                If Abs((ghc - Gh(dofy, hi)) / (Gh(dofy, hi))) > 0.02 Then
                                    ghf = 0
                                    i = 0
                                    Do
                                        Sonnenwinkel(hi + i / 60, False)
                                        '-------------------------------------------------
                                        If sinhs > 0 Then
                                            '-------------------------------------------------------------
                                            ghmi(dofy, hi * 60 + i) = CShort(ghmi(dofy, hi * 60 + i) * (Gh(dofy, hi) / ghc))


                                            If ghmi(dofy, hi * 60 + i) < GO0 * sinhs * sunpart * sckt1 Then _
                                                ghmi(dofy, hi * 60 + i) = CShort(GO0 * sinhs * sunpart * sckt1)

                                            If ghmi(dofy, hi * 60 + i) > GO0 * sinhs * sunpart * esp Then _
                                                ghmi(dofy, hi * 60 + i) = CShort(GO0 * sinhs * sunpart * esp)

                                            ghf = ghf + ghmi(dofy, hi * 60 + i)

                                            ghmonth(pm) = ghmonth(pm) + ghmi(dofy, hi * 60 + i)

                                        Else
                                            ghmi(dofy, hi * 60 + i) = 0
                                        End If
                                        i = i + 1
                                    Loop Until i >= 60
                                    ghf = ghf / 60
                                Else
                                    For i = 0 To 59
                                        ghmonth(pm) = ghmonth(pm) + ghmi(dofy, hi * 60 + i)
                                    Next
                                End If
                            End If
                        End If

                    Next
                Next
                ' Dividing by every minute of the month, dark ones included, gives the mean per
                ' minute; a 30-day month divides by 43200.
                ghmonth(pm) = ghmonth(pm) / (dpm * 24 * 60)
                ghmonth(12) = ghmonth(12) + ghmonth(pm)

            Next
            ' The annual value is the plain mean of the twelve monthly means, not weighted by
            ' days.
            ghmonth(12) = ghmonth(12) / 12

        Catch ex As Exception
            ' Any error is replaced by an exception whose message is "4", so callers do not see
            ' the original detail.
            Throw New Exception("4")
        End Try

    End Sub


End Module
