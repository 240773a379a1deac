' Three routines fill the shared minute array ghmi from hourly global irradiance Gh for a whole
' year. ktmin_gen4 draws each minute's clearness index from a transition table, chosen by a
' half-day variability class, and repeats whole half days until the minute mean matches the hourly
' mean. ktmin_gen6 instead picks stored one-hour kt profiles by clearness, solar elevation and sky
' type. Both read a table from datadir first and rely on SetDay and Sonnenwinkel leaving sun
' geometry (sinhs, hs, sunpart) in shared state before each use, and both accumulate mean minute
' values in ghmonth. ktmin_gen5 hands all hourly values to MinuteSplitter and copies its minute
' series back, and every failure is rethrown as an exception with message "4".
Option Strict Off
Option Explicit On

Imports PVModelling.MinuteSplitter

Partial Module mngen

#Region "MINMOD"

    ''' <summary>
    ''' Reads transition weights ktc2(speed, previous kt class, next kt class), then walks every day
    ''' in two blocks of 12 hours. Each block gets a variability class, and minute kt values are
    ''' then drawn hour by hour while altk holds the last drawn kt. The block is generated again
    ''' until its minute mean is close to the mean of its 12 hourly values.
    ''' </summary>
    Public Sub ktmin_gen4()
        'creates minute values from hourly radiation values using a kt-model
        'data: monthly means of kt-values from hour to minute values

        Dim w, k, h1 As Short
        Dim sum, altk, r, sum2, phs, Bh, kt As Single
        Dim ktc(59), h(59), kh(59), HiFi(59), nmin(59), Beammi(59) As Single
        Dim dia As Single
        Dim minint(59) As Short
        Dim id(59) As Short
        Dim lf(8, 8), mf(8, 8), lup(8, 8), mup(8, 8) As Single
        Dim DHp, ff As Single
        Dim Fh(299), fh2(299) As Single
        Dim speed As Short
        Dim txt As Short, ress As Long
        Dim lzf, mzf, lzu, mzu As Single
        Dim ktc2(2, 74, 74) As Single
        Dim pa As Single
        Dim month, i, j, j1, d As Short
        Dim inci, inccount As Short
        Dim dsum, df, da As Single
        Dim nz, ra, vf, Beam0, sunminsum As Single
        Dim kta, ktmax As Single
        'READ kt's from File


        txt = FreeFile()
        Try
            ' The file must supply 3 × 75 × 75 values, read in the order speed, previous class,
            ' next class; a short or unreadable file surfaces as exception "4".
            FileOpen(txt, globaldefinitions.datadir & "tag_call_minmod_all_ESRA_wld.txt", OpenMode.Input, OpenAccess.Read)
            For w = 0 To 2
                For k = 0 To 74
                    For h1 = 0 To 74
                        Input(txt, ktc2(w, k, h1))
                    Next h1
                Next k
            Next w
            FileClose(txt)
        Catch
            FileClose(txt)
            Throw New Exception("4")
        End Try


        Try
            Call SetAlbedoN()
            sum = 0
            pa = 0
            ' Index 12 holds the annual figure; only ghmonth is filled later in this routine, and
            ' the other three arrays are just reset.
            globaldefinitions.gkmonth(12) = 0
            globaldefinitions.ghmonth(12) = 0
            globaldefinitions.DhMonth(12) = 0
            globaldefinitions.BmMonth(12) = 0
            Dim fitScore As Single = 0
            ' altk starts at 0.5 on each call and is then carried across all hours, days and
            ' months of the year.
            altk = 0.5
            For month = 0 To 11
                'calculation with year-numbers

                globaldefinitions.gkmonth(month) = 0
                globaldefinitions.ghmonth(month) = 0
                globaldefinitions.DhMonth(month) = 0
                globaldefinitions.BmMonth(month) = 0
                dpm = DaysPerMonth(month)
                For dofm = 0 To dpm - 1
                    '1.     Day loop
                    'calculation for each day

                    dofy = dofm + tnr(month + 1, sy(month + 1))

                    Call SetDay(dofy)

                    Beam0 = I0(dofy)
                    sunminsum = 0

                    ' j = 0 covers hours 0–11 and j = 1 covers hours 12–23; each half day is
                    ' classified, generated and checked on its own.
                    For j = 0 To 1
                        dsum = 0
                        df = 0
                        da = 0
                        inci = 0
                        inccount = 0
                        For i = 0 To 11
                            'sum of gh standing for a half of a day
                            dsum = dsum + Gh(dofy, j * 12 + i)

                            ' Only hours with positive clear-sky irradiance count toward the mean
                            ' clearness df, and da averages the absolute change of Gh/Gcs between
                            ' consecutive hours where both are positive. The hour > 0 guard keeps
                            ' hour 0 from reading hour -1, while hour 12 still compares with hour
                            ' 11.
                            If Gcs(dofy, j * 12 + i) > 0 Then
                                df = df + Gh(dofy, j * 12 + i) / Gcs(dofy, j * 12 + i)
                                inccount = inccount + 1
                                If j * 12 + i > 0 AndAlso Gcs(dofy, j * 12 + i - 1) > 0 Then
                                    da = da + Math.Abs(Gh(dofy, j * 12 + i) / Gcs(dofy, j * 12 + i) - Gh(dofy, j * 12 + i - 1) / Gcs(dofy, j * 12 + i - 1))
                                    inci = inci + 1
                                End If
                            End If
                        Next i

                        ' dsum becomes the mean hourly Gh of the half day, with dark hours
                        ' included; it is the target the minute mean is checked against.
                        dsum = dsum / 12.0
                        If inccount > 0 Then df = df / inccount Else df = 0

                        If inci > 0 Then da = da / inci Else da = 0

                        ' Picks the table slice. For example, df 0.3 and da 0.1 give 0.3 > 0.1, so
                        ' speed 0. df 0.9 and da 0.05 give -0.3, which is not above 0.05, but
                        ' -0.62 + 0.72 = 0.10 ≥ 0.05, so speed 2. df 0.5 and da 0.2 fail both
                        ' tests, so speed 1.
                        If 0.6 - df > da Then
                            speed = 0
                        ElseIf -0.62 + 0.8 * df >= da Then
                            speed = 2
                        Else
                            speed = 1
                        End If

                        ' With no positive clear-sky hour in the block, df is 0 and every minute
                        ' of the block is zeroed instead.
                        If df > 0 Then
                            sum = 0
                            fitScore = 0
                            ress = 0
                            ' fitScore is 1 minus the relative error of the minute mean against the
                            ' hourly mean. The acceptance bar drops by 0.004 per retry, e.g. 0.8
                            ' after 25 tries, and the loop stops after 100 tries.
                            Do While fitScore < 0.9 - ress * 0.004 And ress < 100
                                sum = 0
                                For j1 = 0 To 11
                                    '2.     Hour loop
                                    'calculation for each hour

                                    hi = j * 12 + j1
                                    Call Sonnenwinkel(hi, True)

                                    ' The hourly sine is saved in phs before the minute calls
                                    ' overwrite the shared sun values, so each minute can later be
                                    ' scaled by its own elevation relative to the hour.
                                    phs = sinhs

                                    Taup = td(dofy, hi)

                                    If Gh(dofy, hi) > 0 And hs > 0 Then
                                        kta = 0.05
                                        ktmax = 1.4
                                        For i = 0 To 59
                                            '3.     Minute loop
                                            'calculation for each minute

                                            Call Sonnenwinkel(CSng(hi + i / 60), False)

                                            ' Minutes with no sun (sinhs·sunpart ≤ 0) are skipped
                                            ' and keep whatever ghmi already held.
                                            If sinhs * sunpart > 0 Then
                                                'nicht ordentlich kodiert
                                                nz = Fix(altk / 0.02)
                                                If nz > 74 Then nz = 74
                                                If nz < 0 Then nz = 0
                                                r = 0
                                                ra = Rnd()

                                                '  Position identifizieren
                                                For d = 0 To 74
                                                    ' Row weights are summed until they pass the uniform
                                                    ' draw ra, so d is the first next class whose
                                                    ' running total exceeds ra. If the row never exceeds
                                                    ' ra, d ends at 75 after the loop, which gives 1.51,
                                                    ' and the clamp lowers that to ktmax 1.4.
                                                    r = r + ktc2(speed, nz, d)
                                                    If r > ra Then
                                                        Exit For
                                                    End If
                                                Next d
                                                ' Class d maps to its bin centre (for example, d =
                                                ' 20 gives 0.41) and is then kept within 0.05–1.4.
                                                ktc(i) = d * 0.02 + 0.01
                                                If ktc(i) > ktmax Then ktc(i) = ktmax
                                                If ktc(i) < kta Then ktc(i) = kta

                                                If sinhs > 0 And phs > 0 Then
                                                    ' Scaling the hourly clear-sky value by the
                                                    ' sine-elevation ratio gives a minute reference. The
                                                    ' result is capped at Beam0·sinhs·sunpart, and ktc
                                                    ' is recomputed from the capped value so the next
                                                    ' draw starts from the kt actually used.
                                                    vf = Gcs(dofy, hi) * (sinhs / phs) * sunpart * 1.0F
                                                    ghmi(dofy, hi * 60 + i) = ktc(i) * vf
                                                    If ghmi(dofy, hi * 60 + i) > Beam0 * sinhs * sunpart Then
                                                        ghmi(dofy, hi * 60 + i) = Beam0 * sinhs * sunpart
                                                        ktc(i) = ghmi(dofy, hi * 60 + i) / vf
                                                    End If
                                                Else
                                                    ' When the hourly sine is not positive but the
                                                    ' minute sine is, the hourly clear-sky value is used
                                                    ' without elevation scaling.
                                                    If sinhs > 0 Then
                                                        vf = Gcs(dofy, hi) * sunpart * 1.0F
                                                        ghmi(dofy, hi * 60 + i) = ktc(i) * vf
                                                    Else
                                                        ghmi(dofy, hi * 60 + i) = 0
                                                        dhmi(dofy, hi * 60 + i) = 0
                                                        gkmi(dofy, hi * 60 + i) = 0
                                                    End If
                                                End If
                                                ' sum gathers every minute value of the block;
                                                ' dividing it by 720 (12 hours × 60 minutes) makes
                                                ' it comparable with dsum.
                                                sum = sum + ghmi(dofy, hi * 60 + i)

                                                If Math.Abs(ktc(i) - altk) > 0.5 Then
                                                    altk = altk
                                                End If
                                                ' Each positive kt becomes the seed for the next
                                                ' minute's draw.
                                                If ktc(i) > 0 Then
                                                    altk = ktc(i)
                                                End If
                                            End If

                                        Next i
                                        ' The last written minute of this hour seeds the first draw of the
                                        ' next hour, so the chain runs on across hours, half days
                                        ' and days.
                                        If sinhs * sunpart > 0 Then altk = ktc(59)
                                    Else
                                        ' Hours without positive Gh, or with the sun down at the
                                        ' hour, are zeroed in all three minute arrays.
                                        For i = 0 To 59
                                            ghmi(dofy, hi * 60 + i) = 0
                                            dhmi(dofy, hi * 60 + i) = 0
                                            gkmi(dofy, hi * 60 + i) = 0
                                        Next i
                                    End If
                                Next j1
                                sum = sum / 720
                                If dsum > 0 Then
                                    ' For example, a minute mean of 270 against an hourly mean of
                                    ' 300 gives 1 − 30/300 = 0.9.
                                    fitScore = 1 - Math.Abs((sum - dsum)) / dsum
                                Else
                                    fitScore = 1
                                End If
                                ' ress counts attempts. The loop ends on a fit above the falling
                                ' bar or after 100 blocks, and the last attempt stays in ghmi.
                                ress = ress + 1
                            Loop
                        Else
                            sum = 0
                            For j1 = 0 To 11
                                hi = j * 12 + j1
                                For i = 0 To 59
                                    ghmi(dofy, hi * 60 + i) = 0
                                    dhmi(dofy, hi * 60 + i) = 0
                                    gkmi(dofy, hi * 60 + i) = 0
                                Next i
                            Next j1
                        End If

                        If sum > 0 Then
                            ' A block that ended below 0.9 is scaled by dsum/sum. Each sunlit
                            ' minute is then clamped to between kta and ktmax times
                            ' Beam0·sinhs·sunpart, so scaling cannot push a minute outside the kt
                            ' range, and dark minutes become 0. Both branches add the block's
                            ' minutes to ghmonth.
                            If fitScore < 0.9 Then
                                sum2 = 0
                                For j1 = 0 To 11
                                    hi = j * 12 + j1
                                    For i = 0 To 59
                                        Call Sonnenwinkel(CSng(hi + i / 60), False)
                                        If sinhs > 0 Then
                                            ghmi(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i) * (dsum / sum)
                                            If ghmi(dofy, hi * 60 + i) < Beam0 * sinhs * sunpart * kta Then ghmi(dofy, hi * 60 + i) = Beam0 * sinhs * sunpart * kta
                                            If ghmi(dofy, hi * 60 + i) > Beam0 * sinhs * sunpart * ktmax Then ghmi(dofy, hi * 60 + i) = Beam0 * sinhs * sunpart * ktmax
                                            sum2 = sum2 + ghmi(dofy, hi * 60 + i)
                                            ghmonth(month) = ghmonth(month) + ghmi(dofy, hi * 60 + i)
                                        Else
                                            ghmi(dofy, hi * 60 + i) = 0
                                        End If
                                    Next i
                                Next j1
                                sum2 = sum2 / 720
                            Else
                                For j1 = 0 To 11
                                    hi = j * 12 + j1
                                    For i = 0 To 59
                                        ghmonth(month) = ghmonth(month) + ghmi(dofy, hi * 60 + i)
                                    Next i
                                Next j1
                            End If ' fitScore > .9
                        End If  ' sum > 0
                    Next j
                Next dofm
                ' ghmonth(month) becomes the mean minute value over every minute of the month,
                ' dark ones included, and the annual entry later ends as the plain mean of the
                ' twelve monthly means.
                ghmonth(month) = ghmonth(month) / (dpm * 24 * 60)
                ghmonth(12) = ghmonth(12) + ghmonth(month)
            Next month

            ghmonth(12) = ghmonth(12) / 12
        Catch ex As Exception
            '4
            Dim s As String = ex.Message
            ' FileClose with no arguments closes every file opened with FileOpen. Any error here
            ' is reported only as exception "4", and the caught message is dropped.
            FileClose()
            Throw New Exception("4")
        End Try

    End Sub

    ''' <summary>
    ''' Builds one flat list of 24 hourly Gh values per day, month by month, passes it and the site
    ''' data to MinuteSplitter, and copies the returned minute series into ghmi. ghmonth and the
    ''' other monthly totals are not changed here.
    ''' </summary>
    Public Sub ktmin_gen5()
        'creates minute values from hourly radiation values using the minute splitter model

        Dim clb = New MinuteSplitter
        Dim li = New LocationInfo(latitude, longitude, IZZone, altitude)
        clb.SetLocationInfo(li)

        Dim allinput = New List(Of Double)
        Dim month, i As Short

        For month = 0 To 11
            dpm = DaysPerMonth(month)
            For dofm = 0 To dpm - 1  ' annual
                dofy = dofm + tnr(month + 1, sy(month + 1))
                ' hi, dofy and dpm are shared module variables, so this loop leaves them at their
                ' last values.
                For hi = 0 To 23
                    allinput.Add(Gh(dofy, hi))
                Next hi
            Next dofm
        Next month

        Try
            clb.SetInputData(allinput)

            Dim allActual = New List(Of Double)
            For Each o In clb.Run()
                allActual.Add(o)
            Next

            For month = 0 To 11
                dpm = DaysPerMonth(month)
                For dofm = 0 To dpm - 1  ' annual
                    dofy = dofm + tnr(month + 1, sy(month + 1))
                    For hi = 0 To 23
                        For i = 0 To 59
                            ' The result is read at dofy·1440 + hi·60 + i. The copy therefore
                            ' relies on dofy numbering days from 0 in the same order the hourly
                            ' values were appended, and on Run returning 1440 values per input
                            ' day; a shorter result raises an exception that is reported as "4".
                            ghmi(dofy, hi * 60 + i) = allActual(dofy * 24 * 60 + hi * 60 + i)
                        Next
                    Next hi
                Next dofm
            Next month

        Catch ex As Exception
            '4
            Dim s As String = ex.Message
            FileClose()
            Throw New Exception("4")
        End Try

    End Sub

    ''' <summary>
    ''' Reads 3000 stored one-hour profiles of minute kt values. For every sunlit hour it picks a
    ''' profile class from clearness, solar elevation and sky type, then tries random profiles from
    ''' that class until the minute mean fits the hourly Gh and the profile passes a continuity
    ''' check. It scales the minutes if they still differ by more than 2 %, and accumulates monthly
    ''' mean minute values.
    ''' </summary>
    Public Sub ktmin_gen6()
        'creates minute values from hourly radiation values using a kt-model & measured daily profiles

        ' Load arrays

        Dim w, k, tim As Short
        Dim n1 As Short
        Dim zv, j As Short

        Dim txt As Short
        ' Read values from ktmin_all_ESRA_WLD.txt
        Dim arr(2999, 59) As Single

        txt = FreeFile()
        Try
            FileOpen(txt, globaldefinitions.datadir & "ktmin_all_ESRA_WLD.txt", OpenMode.Input, OpenAccess.Read)
            n1 = -1
            ' Row n1 runs in the same order as the later index kT1·300 + hsClass·60 + SkyType·20 +
            ' profile: 10 kt classes × 5 elevation classes × 3 sky types × 20 profiles. Each line
            ' is tab-separated; the first three fields are skipped and fields 3–62 give the 60
            ' minute values. A line with fewer fields raises an exception that is reported as "4".
            For w = 0 To 9
                For k = 0 To 4
                    For tim = 0 To 2
                        For zv = 0 To 19
                            n1 += 1
                            Dim ln As Object = LineInput(txt)
                            Dim words
                            words = ln.Split(ControlChars.Tab)
                            For j = 0 To 59
                                arr(n1, j) = Val(words(j + 3))
                            Next j
                        Next zv
                    Next tim
                Next k
            Next w
            FileClose(txt)

        Catch
            FileClose(txt)
            Throw New Exception("4")
        End Try
        Try

            ' prepares all three storages in hourly and minute values
            Dim month As Short
            Dim cs As Single
            Dim Gb As Single
            Dim daysum As Single
            Dim i As Short

            Dim sf As Single
            Dim ci As Short
            Dim ciA As Single
            Dim cj As Short
            Dim cjA As Single
            Dim ckt As Short
            Dim ckts As Short
            Dim ckb As Short
            Dim ckbs As Short
            Dim cktA As Single

            Dim ktr As Single

            Dim fitScore As Single

            Dim hFib As Single

            Dim ghmiMean As Single

            Dim ktP As Single
            Dim flagGood As Boolean

            Dim profileNr As Single
            Dim SkyType As Short
            Dim hsClass As Short
            Dim kT1 As Short
            Dim mA As Single
            Dim phiM As Single
            Dim cs1 As Single
            Dim ktMinute As Single
            Dim ktLow As Single
            Dim Beam0, kta, ktmax As Single

            Call SetAlbedoN()
            ghmiMean = 0
            gkmonth(12) = 0
            ghmonth(12) = 0
            DhMonth(12) = 0
            BmMonth(12) = 0
            ' Every minute kt taken from a profile is bounded to the range 0.05 to 1.4.
            kta = 0.05
            ktmax = 1.4
            For month = 0 To 11
                'calculation with year-numbers

                gkmonth(month) = 0
                ghmonth(month) = 0
                DhMonth(month) = 0
                BmMonth(month) = 0

                dpm = DaysPerMonth(month)

                For dofm = 0 To dpm - 1  ' calculation with year-numbers

                    dofy = dofm + tnr(month + 1, sy(month + 1))

                    Call SetDay(dofy)

                    Beam0 = I0(dofy)

                    ' Hours where Gh, hs or Gcs is not positive are not written at all, so their
                    ' ghmi minutes keep earlier contents and add nothing to ghmonth.
                    For hi = 0 To 23
                        Call Sonnenwinkel(hi, True)
                        Taup = td(dofy, hi)

                        ckts = 0

                        If Gh(dofy, hi) > 0 And hs > 0 And Gcs(dofy, hi) > 0 Then

                            ' The sky type comes from ff: below 2 gives 0, 2 up to but not
                            ' including 6 gives 1, and 6 or more gives 2.
                            If ff(dofy, hi) < 2 Then
                                SkyType = 0
                            ElseIf ff(dofy, hi) >= 2 And ff(dofy, hi) < 6 Then
                                SkyType = 1
                            Else
                                SkyType = 2
                            End If

                            ' The kt class uses steps of 0.1; for example, Gh 380 over Gcs 700
                            ' gives 0.543, which becomes class 5. The elevation class is Int(hs /
                            ' 0.31416); for example, hs 0.7 gives 2. Both are clamped.
                            kT1 = CShort(Int(Gh(dofy, hi) / Gcs(dofy, hi) / 0.1))
                            If kT1 < 0 Then kT1 = 0
                            If kT1 > 9 Then kT1 = 9

                            hsClass = CShort(Int(hs / 0.31416))
                            If hsClass < 0 Then hsClass = 0
                            If hsClass > 4 Then hsClass = 4

                            ' A zero in profile 4 at minute 10 counts as a class with no
                            ' stored profiles. The class is then shifted step by step in elevation
                            ' and kt toward a filled one.
                            If arr(kT1 * 300 + hsClass * 60 + SkyType * 20 + 4, 10) = 0 Then
                                ' vicinity profiles not yet available
                                ' search for the nearest
                                If hsClass < 2 Then hsClass += 1
                                ' Each further step is taken only while the class is still empty,
                                ' and a step moves a class only while it is below its limit:
                                ' elevation below 2 and then below 3, kt below 5, 6 and 9. After
                                ' these steps the class is used as it stands.
                                If arr(kT1 * 300 + hsClass * 60 + SkyType * 20 + 4, 10) = 0 Then
                                    If kT1 < 5 Then kT1 += 1
                                    If arr(kT1 * 300 + hsClass * 60 + SkyType * 20 + 4, 10) = 0 Then
                                        If kT1 < 6 Then kT1 += 1
                                        If arr(kT1 * 300 + hsClass * 60 + SkyType * 20 + 4, 10) = 0 Then
                                            If hsClass < 3 Then hsClass += 1
                                            If arr(kT1 * 300 + hsClass * 60 + SkyType * 20 + 4, 10) = 0 Then
                                                If kT1 < 9 Then kT1 += 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ckts = 0
                            fitScore = 0
                            flagGood = True

                            ' Allows up to 30 attempts. The fit bar drops by 0.004 per attempt,
                            ' and any attempt flagged bad is repeated regardless of its fit.
                            While (fitScore < 0.9 - ckts * 0.004 Or Not (flagGood)) And ckts < 30

                                ' Int(Rnd()*20) gives a profile from 0 to 19 within the chosen
                                ' class.
                                profileNr = Int(Rnd() * 20)

                                ghmiMean = 0
                                mA = 0 : ktLow = 2

                                For i = 0 To 59
                                    Call Sonnenwinkel(CSng(hi + i / 60), False)
                                    ' Only minutes with the sun up are written. ghmiMean still
                                    ' divides by 60, so dark minutes count as zero and are left as
                                    ' they were.
                                    If sinhs > 0 Then
                                        ktMinute = arr(CInt(kT1 * 300 + hsClass * 60 + SkyType * 20 + profileNr), i)
                                        If ktMinute < kta Then ktMinute = kta
                                        If ktMinute > ktmax Then ktMinute = ktmax
                                        If ktMinute > mA Then mA = ktMinute
                                        If ktMinute < ktLow Then ktLow = ktMinute

                                        ' The minute value is the profile kt times the minute
                                        ' clear-sky value gcsmi, while mA and ktLow track the
                                        ' highest and lowest kt of the attempt.
                                        ghmi(dofy, hi * 60 + i) = ktMinute * gcsmi(dofy, hi * 60 + i)

                                        ghmiMean += ghmi(dofy, hi * 60 + i)
                                    End If
                                Next i

                                ckts += 1 ' loop counter
                                ghmiMean /= 60

                                If Gh(dofy, hi) > 0 Then
                                    fitScore = 1 - Math.Abs(ghmiMean - Gh(dofy, hi)) / Gh(dofy, hi)
                                Else
                                    fitScore = 1
                                End If
                                flagGood = True
                                ' minimal kt > 0.3 if clouds
                                If hi > 0 Then
                                    ' This check applies when this hour and the previous hour both
                                    ' have clear-sky values above 20 and the profile is nearly
                                    ' flat (range below 0.2). The attempt is then rejected if its
                                    ' last sunlit kt differs from phiM by more than 0.3. phiM
                                    ' keeps the last kt of the previous attempt, which for an
                                    ' hour's first attempt comes from the earlier hour, so level
                                    ' profiles cannot jump at hour boundaries.
                                    If Gcs(dofy, hi) > 20 And Gcs(dofy, hi - 1) > 20 And (mA - ktLow < 0.2) Then
                                        If Math.Abs(phiM - ktMinute) > 0.3 Then flagGood = False   ' Bad results. excluded.
                                    End If
                                End If
                                phiM = ktMinute

                            End While

                            Gb = 0
                            If Gh(dofy, hi) > 0 And ghmiMean > 0 Then
                                'normalize GhMi to the hourly value Gh
                                If Math.Abs((ghmiMean - Gh(dofy, hi)) / Gh(dofy, hi)) > 0.02 Then
                                    Gb = 0
                                    For i = 0 To 59
                                        Call Sonnenwinkel(CSng(hi + i / 60), False)
                                        If sinhs > 0 Then
                                            ghmi(dofy, hi * 60 + i) = ghmi(dofy, hi * 60 + i) * (Gh(dofy, hi) / ghmiMean)
                                            If ghmi(dofy, hi * 60 + i) < Beam0 * sinhs * sunpart * kta Then ghmi(dofy, hi * 60 + i) = Beam0 * sinhs * sunpart * kta
                                            If ghmi(dofy, hi * 60 + i) > Beam0 * sinhs * sunpart * ktmax Then ghmi(dofy, hi * 60 + i) = Beam0 * sinhs * sunpart * ktmax

                                            Gb += ghmi(dofy, hi * 60 + i)
                                            ghmonth(month) += ghmi(dofy, hi * 60 + i)
                                        Else
                                            ghmi(dofy, hi * 60 + i) = 0
                                        End If
                                    Next i

                                    Gb /= 60
                                Else
                                    For i = 0 To 59
                                        ghmonth(month) += ghmi(dofy, hi * 60 + i)
                                    Next i
                                End If
                            End If
                        End If
                    Next hi

                Next dofm

                ' This gives the mean minute value over every minute of the month, and the annual
                ' entry ends as the mean of the twelve monthly means.
                ghmonth(month) /= (dpm * 24 * 60)
                ghmonth(12) = ghmonth(12) + ghmonth(month)

            Next month

            ghmonth(12) /= 12

        Catch ex As Exception
            '4
            Dim s As String = ex.Message
            ' Closes every open file and reports any failure only as exception "4".
            FileClose()
            Throw New Exception("4")
        End Try
    End Sub

#End Region

End Module
